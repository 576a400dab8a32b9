''' <summary>
''' Interaction logic for windowRegistration.xaml
''' </summary>
Partial Public Class windowRegistration
    Inherits System.Windows.Window

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Set by the Send button. The Closing handler also reads it to decide whether to rebuild Data.
    ''' </summary>
    Private _okPressed As Boolean
    ''' <summary>
    ''' Holds the bytes built by CombineData, and stays Nothing until Send is pressed.
    ''' </summary>
    Private _B() As Byte

    Public Property OkPressed() As Boolean
        Get
            Return _okPressed
        End Get
        Set(ByVal value As Boolean)
            _okPressed = value
        End Set
    End Property
    Public ReadOnly Property Data() As Byte()
        Get
            Return _B
        End Get
    End Property
    ''' <summary>
    ''' Builds Data before calling Close. Closing then builds it again from the same fields, because
    ''' OkPressed is now True.
    ''' </summary>
    Private Sub btnOK() Handles btnSend.Click
        OkPressed = True
        CombineData()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Leaves OkPressed False, so Closing skips CombineData and Data stays Nothing.
    ''' </summary>
    Private Sub btnExit() Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub CombineData()
        ' Tags and values are stored as separate strings in order and later joined with no
        ' separators. For example, a first name of Ann becomes <fName>Ann</fName>.
        Dim Holder As New ArrayList
        'Name
        Holder.Add("<fName>")
        Holder.Add(fName.Text)
        Holder.Add("</fName>")
        Holder.Add("<lName>")
        Holder.Add(lName.Text)
        Holder.Add("</lName>")
        'Email
        Holder.Add("<email>")
        Holder.Add(email.Text)
        Holder.Add("</email>")
        'Country
        Holder.Add("<Country>")
        Holder.Add(Country.Text)
        Holder.Add("</Country>")
        'City
        Holder.Add("<City>")
        Holder.Add(City.Text)
        Holder.Add("</City>")
        'CAD
        Holder.Add("<CAD>")
        Holder.Add(CAD.Text)
        Holder.Add("</CAD>")
        'Use
        Holder.Add("<Use>")
        Holder.Add(AppUse.Text)
        Holder.Add("</Use>")
        'OS - add -1 on failure
        Try
            Holder.Add("<OS>")
            Dim temp_OS As String = Environment.OSVersion.ToString
            ' IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one, so this reports the
            ' bitness of the process, not of the OS.
            If IntPtr.Size > 4 Then
                Holder.Add(temp_OS & " x64")
            Else
                Holder.Add(temp_OS & " x32")
            End If
            Holder.Add("</OS>")
        Catch ex As Exception
            ' The opening tag may already be in the list when the failure happens, so the text can
            ' read <OS>-1</OS>.
            Holder.Add("-1</OS>")
        End Try
        'Current Culture
        Try
            Holder.Add("<Culture>")
            Dim temp_Text As String = System.Globalization.CultureInfo.CurrentUICulture.ToString
            ' Format uses the current culture, so the appended sample shows that culture's decimal
            ' separator, for example =0,1 where a comma is used.
            Holder.Add(temp_Text & " =" & Format(0.1F, "0.0"))
            Holder.Add("</Culture>")
        Catch ex As Exception
            Holder.Add("-1</Culture>")
        End Try
        'User Name
        Try
            Holder.Add("<User>")
            Dim temp_User As String = Environment.UserName.ToString
            Holder.Add(temp_User)
            Holder.Add("</User>")
        Catch ex As Exception
            Holder.Add("-1</User>")
        End Try
        'Ram
        Try
            Holder.Add("<RAM>")
            Dim temp_RAM As ULong = My.Computer.Info.TotalPhysicalMemory
            Holder.Add(temp_RAM.ToString)
            Holder.Add("</RAM>")
        Catch ex As Exception
            Holder.Add("-1</RAM>")
        End Try
        'CPU count
        Try
            Holder.Add("<CPUS>")
            Dim temp_CPU As Integer = Environment.ProcessorCount
            Holder.Add(temp_CPU.ToString)
            Holder.Add("</CPUS>")
        Catch ex As Exception
            Holder.Add("-1</CPUS>")
        End Try

        Dim L As Integer = 0
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        'Get the length of the array
        For i = 0 To Holder.Count - 1
            ' Adds up the character counts of all entries. For example, <fName>, Ann and </fName>
            ' contribute 7+3+8=18.
            L = L + Len(Holder(i).ToString)
        Next

        ' The bound L is an upper index, so the buffer holds L+1 bytes and the last byte is never
        ' written and stays zero.
        Dim TempBuffer(L) As Byte
        k = 0
        For i = 0 To Holder.Count - 1
            For j = 1 To Len(Holder(i).ToString)
                ' Each character becomes one byte taken from Asc, and any code outside 0–255 is
                ' replaced by the code for a question mark.
                Dim code As Integer = Asc(Mid(Holder(i).ToString, j, 1))
                If code < 0 OrElse code > 255 Then code = Asc("?")
                TempBuffer(k) = CByte(code)
                k = k + 1
            Next
        Next
        _B = TempBuffer

    End Sub

    Private Sub windowRegistration_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If OkPressed Then
            CombineData()
        End If
    End Sub

End Class
