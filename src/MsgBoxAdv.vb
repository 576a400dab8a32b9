' Builds WPF rich-text pieces for a message box. SplitParagraphs breaks the message into lines
' and, for each line holding a URL scheme, asks GetHyperlinkText to cut it into before-link, link
' and after-link strings, which become three Runs. The link Run is coloured blue, carries the link
' text in its Tag and is wired to LaunchHyperlink, which starts a process from that Tag. Option
' Compare Text makes the string equality tests here case-insensitive.
Option Compare Text

Imports System.Windows

Public Class MsgBoxAdv
    Private _txt As String
    Private _rtf As Windows.Controls.RichTextBox
    Private _font As Windows.Media.FontFamily
    Private _allowHyperlinkAction As Boolean = True

    Public Enum Format
        Exclamation
    End Enum

    Public Sub New()

    End Sub

    Public Sub New(Message As String)

    End Sub

    Public Sub New(Message As String, Title As String)

    End Sub

    Public Sub New(Message As String, Title As String, Format As MsgBoxStyle)

    End Sub

    Private Sub Show()

    End Sub

    ''' <summary>
    ''' Returns the enum member's name, so MsgBoxResult.Yes gives "Yes".
    ''' </summary>
    Private Function GetButtonLabel(label As MsgBoxResult) As String
        Return label.ToString
    End Function

    ''' <summary>
    ''' The returned box always holds the same three fixed paragraphs.
    ''' </summary>
    Private Function StringToRichText(ByVal text As String) As Controls.RichTextBox
        Dim rtb As New Controls.RichTextBox
        Dim fd As New Documents.FlowDocument
        fd.Blocks.Add(New Documents.Paragraph(New Documents.Run("Paragraph 1")))
        fd.Blocks.Add(New Documents.Paragraph(New Documents.Run("Paragraph 2")))
        fd.Blocks.Add(New Documents.Paragraph(New Documents.Run("Paragraph 3")))
        rtb.Document = fd

        Return rtb
    End Function

    ''' <summary>
    ''' Returns a flat list: three Runs per line when UnderlineHyperlinks is True, one Run per line
    ''' otherwise.
    ''' </summary>
    Private Function SplitParagraphs(ByVal Text As String, Optional UnderlineHyperlinks As Boolean = True) As List(Of Documents.Run)
        Dim life As New List(Of Documents.Run)
        Dim i As Integer

        If UnderlineHyperlinks Then
            ' Blank lines vanish through RemoveEmptyEntries, so "a" & vbCrLf & vbCrLf & "b" yields
            ' just "a" and "b".
            Dim sr() As String = Text.Split(New String() {vbLf, vbCr, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim chunks() As String = {"", "", ""}

            For i = 0 To sr.Length - 1
                If InStr(sr(i), "http://", CompareMethod.Text) > 0 Then
                    chunks = GetHyperlinkText(sr(i), "http://", {" "})
                ElseIf InStr(sr(i), "https://", CompareMethod.Text) > 0 Then
                    chunks = GetHyperlinkText(sr(i), "https://", {" "})
                ElseIf InStr(sr(i), "ftp://", CompareMethod.Text) > 0 Then
                    chunks = GetHyperlinkText(sr(i), "ftp://", {" "})
                ElseIf InStr(sr(i), "mailto:", CompareMethod.Text) > 0 Then
                    chunks = GetHyperlinkText(sr(i), "mailto:", {" "})
                Else
                    chunks = {sr(i), "", ""}
                End If
                Dim a As New Documents.Run(chunks(0))
                Dim l As New Documents.Run(chunks(1))
                Dim b As New Documents.Run(chunks(2))

                ' Even an empty link Run, from a line without a scheme, is coloured and given the
                ' click handler.
                l.Foreground = New Media.SolidColorBrush(Media.Colors.Blue)
                l.Tag = chunks(1).ToString
                AddHandler l.MouseDown, AddressOf LaunchHyperlink

                life.Add(a)
                life.Add(l)
                life.Add(b)
            Next

        Else 'we shouldn't underline hyperlinks
            Dim sr() As String = Text.Split(New String() {vbLf, vbCr, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

            For i = 0 To sr.Length - 1       'load up the list with the data
                Dim chunk As New Documents.Run(sr(i))
                life.Add(chunk)
            Next

        End If

        Return life
    End Function

    Private Function GetHyperlinkText(ByVal Text As String, ByVal Identifier As String, ByVal termination() As String) As String()
        Dim data() As String
        Dim First As Integer
        Dim i As Integer
        Dim j As Integer
        Dim h As Integer
        Dim temp As String = ""

        First = InStr(Text, Identifier, CompareMethod.Text)
        ' SplitParagraphs only calls this after finding Identifier, so it always gets the
        ' three-element shape.
        If First = 0 Then Return {Text}

        'here we grab everything before the identifier
        Dim pre As String
        If First > 1 Then pre = Mid(Text, 1, First - 1) Else pre = ""

        Dim post As String
        For i = First To Text.Length
            Dim found As Boolean = True
            For j = 0 To termination.Length - 1
                If Mid(Text, i, 1) = termination(j) Then
                    found = False
                    Exit For
                End If
            Next
            ' h keeps the last position examined, so post starts at the terminator character.
            h = i
            If found Then
                temp &= Mid(Text, i, 1)
            Else
                Exit For
            End If
        Next
        ' When the link runs to the end, or the terminator is the final character, h equals
        ' Text.Length and post is empty.
        If h < Text.Length Then post = Mid(Text, h) Else post = ""

        data = {pre, temp, post}

        Return data
    End Function

    Private Sub LaunchHyperlink(sender As Object, e As Input.MouseButtonEventArgs)
        Dim l = TryCast(sender, Documents.Run)
        If l IsNot Nothing Then
            ' The Tag was set in SplitParagraphs to the link text, which is handed straight to the
            ' operating system to open.
            Process.Start(l.Tag.ToString)
        End If
    End Sub

End Class
