''' <summary>
''' Reads the demo index and the demo files from the web server, through OnlineData and
''' FileDownload. A name that is not an absolute URI is taken relative to the demo folder, so
''' "index.txt" is the index in that folder.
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
    ''' A failed download is thrown to the caller.
    ''' </summary>
    Public Function GetIndexData() As List(Of Tuple(Of String, String, String))
        Dim lines() As String = New OnlineData(_url).GetFileData()
        If Not lines(0).StartsWith("OK,") Then Throw New Net.WebException(lines(0).Substring(5))
        Dim result As New List(Of Tuple(Of String, String, String))
        For Each line As String In lines.Skip(1)
            Dim parts() As String = line.Split(","c)
            If parts(0).Trim = "" Then Continue For
            result.Add(New Tuple(Of String, String, String)(parts(0).Trim,
                       If(parts.Length > 1, parts(1).Trim, parts(0).Trim), If(parts.Length > 2, parts(2).Trim, "")))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Downloads the demo file as raw bytes. A failed download is thrown to the caller.
    ''' </summary>
    Public Function GetStreamData() As Byte()
        Dim data() As Byte = New FileDownload(_url).GetContents()
        If data Is Nothing Then Throw New Net.WebException("Download failed: " & _url)
        Return data
    End Function

End Class
