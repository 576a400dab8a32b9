Imports System.Net

''' <summary>
''' Reads the demo index and the demo files from the web server. A name that is not an absolute
''' URI is taken relative to the demo folder, so "index.txt" is the index in that folder.
''' </summary>
Public Class DemoFiles

    Private Const DemoLocation As String = "http://downloads.example/instep/_demo/"
    Private _url As String

    Public Sub New(ByVal File As String)
        If Uri.IsWellFormedUriString(File, UriKind.Absolute) Then
            _url = File
        Else
            _url = DemoLocation & File
        End If
    End Sub

    ''' <summary>
    ''' Reads the index, one demo per line as "file,title,flags" (the flags may be left out; blank
    ''' lines are skipped). Item1 is the file name, Item2 the menu title, Item3 the flag letters.
    ''' Download errors are thrown to the caller.
    ''' </summary>
    Public Function GetIndexData() As List(Of Tuple(Of String, String, String))
        Dim result As New List(Of Tuple(Of String, String, String))
        Dim data As String
        Using client As New WebClient
            client.Encoding = System.Text.Encoding.UTF8
            data = client.DownloadString(_url)
        End Using
        For Each line As String In data.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts() As String = line.Split(","c)
            If parts(0).Trim = "" Then Continue For
            ' A title holding commas keeps them: only the first and the last field are split off.
            Dim flags As String = If(parts.Length > 2, parts(parts.Length - 1).Trim, "")
            Dim title As String = If(parts.Length > 1, String.Join(",", parts, 1, Math.Max(1, parts.Length - 2)).Trim, parts(0).Trim)
            result.Add(New Tuple(Of String, String, String)(parts(0).Trim, title, flags))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Downloads the demo file as raw bytes. Download errors are thrown to the caller.
    ''' </summary>
    Public Function GetStreamData() As Byte()
        Using client As New WebClient
            Return client.DownloadData(_url)
        End Using
    End Function

End Class
