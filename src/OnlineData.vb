' Downloads remote resources with WebClient, either as lines of text or as raw bytes. OnlineData
' fetches its URL as one string and returns an array whose first entry is a status text and whose
' remaining entries are the lines. FileDownload shares one lazily created WebClient across its
' three methods, and every download overwrites a stored byte field.
Imports System.Net

Public Class OnlineData
    Private _url As String

    Public Sub New(ByVal URL As String)
        _url = URL
    End Sub
    Public Function GetFileData() As String()
        Dim res As String = ""
        Dim file() As String
        Dim out() As String
        Dim charLF(2) As Char
        charLF(0) = ControlChars.Cr
        charLF(1) = ControlChars.Cr
        charLF(2) = ControlChars.Lf

        Try
            Dim result As String
            Using webClient As New System.Net.WebClient
                result = webClient.DownloadString(_url) ' get the file
            End Using
            res = "OK," & result.Length

            ' Each CR or LF is a separator on its own, so CRLF line endings leave an empty entry
            ' between lines.
            file = result.Split(charLF) ' split into lines

            ' The array has one slot more than the lines, for the status: "a" & LF & "b" gives
            ' {"OK,3","a","b"}.
            ReDim out(file.Length)
            out(0) = res
            For t = 1 To file.Length
                out(t) = file(t - 1)
            Next
        Catch ex As Net.HttpListenerException
            ' On an exception the result is a single entry "FAIL," plus the message, so entry 0
            ' carries the status in every case.
            res = "FAIL," & ex.Message
            ReDim out(0)
            out(0) = res
        Catch ex2 As Exception
            res = "FAIL," & ex2.Message
            ReDim out(0)
            out(0) = res
        End Try
        Return out
    End Function

End Class

Public Class FileDownload

    Private _fileLoc As String
    Private _b() As Byte
    Private _client As Net.WebClient

    Public Sub New(ByVal File As String)
        _fileLoc = File
    End Sub

    Public Function GetContents() As Byte()
        If _client Is Nothing Then
            _client = New Net.WebClient
        End If
        ' The client is created before this check, so a Nothing location still leaves a client in
        ' place; download exceptions also give Nothing.
        If _fileLoc Is Nothing Then
            Return Nothing
        End If
        Try
            _b = _client.DownloadData(_fileLoc)
        Catch ex As Exception
            _b = Nothing
        End Try
        Return _b
    End Function

    Public Function GetStringContents() As String
        If _client Is Nothing Then
            _client = New Net.WebClient
        End If
        If _fileLoc Is Nothing Then
            Return Nothing
        End If
        Try
            _b = _client.DownloadData(_fileLoc)
        Catch ex As Exception
            _b = Nothing
        End Try
        If _b Is Nothing Then
            Return Nothing
        End If
        Dim i As Integer
        Dim outp As String = ""
        For i = 0 To _b.Length - 1
            ' Each byte becomes one character through Chr, with no text decoding.
            outp = outp & Chr(_b(i))
        Next
        Return outp
    End Function

    Public Function DownloadInProgress() As Boolean
        If _client Is Nothing Then
            _client = New Net.WebClient
        End If
        If _client.IsBusy = True Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
