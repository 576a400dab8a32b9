' Reads proxy.txt from the application path and collects user= and pass= values. When both are
' present and not "null", it attaches them as a NetworkCredential to the system web proxy exposed
' by WebProxy. Any other outcome, including a read exception, leaves WebProxy as Nothing. The FTP
' members build an FtpWebRequest for a URI and report whether it has a proxy or which proxy URI
' would serve it.
Option Compare Text

Imports Microsoft.VisualBasic
Imports System

Public Class proxy
    Dim _fName As String
    Dim _credentials As String
    Dim _proxy As Net.IWebProxy

    Public Sub New()
        _fName = AppInfo.AppPath & "proxy.txt"

        If My.Computer.FileSystem.FileExists(_fName) Then
            Try
                Dim sr As New IO.StreamReader(_fName)
                Dim txt() As String = sr.ReadToEnd.Split({vbCrLf, vbLf, vbCr},
                                                         StringSplitOptions.RemoveEmptyEntries)
                sr.Close()
                sr.Dispose()

                Dim user As String = ""
                Dim pass As String = ""
                For Each l As String In txt
                    ' Text after the first '#' is ignored. For "user=bob", InStr gives 1, and Mid
                    ' from 6 yields "bob". A later line overwrites an earlier value, and a line
                    ' holding both keys sets only user.
                    Dim s() As String = l.Split({"#"c}, StringSplitOptions.None)
                    If s.Length >= 1 Then
                        If s(0).ToLower.Contains("user=") Then
                            user = Mid(s(0), InStr(s(0).ToLower, "user=", CompareMethod.Text) + 5)
                        ElseIf s(0).ToLower.Contains("pass=") Then
                            pass = Mid(s(0), InStr(s(0).ToLower, "pass=", CompareMethod.Text) + 5)
                        End If
                    End If
                Next

                If user = "" OrElse pass = "" Then
                    _proxy = Nothing
                    Exit Sub
                End If

                ' Either value written as "null" in any case turns the proxy off.
                If user.ToLower = "null" OrElse pass.ToLower = "null" Then
                    _proxy = Nothing
                    Exit Sub
                End If

                Dim cred As Net.ICredentials = New Net.NetworkCredential(user, pass)
                _proxy = Net.WebRequest.GetSystemWebProxy()
                _proxy.Credentials = cred
            Catch ex As Exception
                _proxy = Nothing
            End Try
        Else
            _proxy = Nothing
        End If
    End Sub

    Public ReadOnly Property WebProxy() As Net.IWebProxy
        Get
            Return _proxy
        End Get
    End Property

    Public ReadOnly Property HasFTPProxy(ByVal TestURI As Uri) As Boolean
        Get
            ' Assigning to FtpWebRequest only succeeds for ftp URIs.
            Dim ftpr As Net.FtpWebRequest = Net.WebRequest.Create(TestURI)
            ftpr.Method = "LIST"
            If ftpr.Proxy Is Nothing Then Return False
            Return True
        End Get
    End Property

    Public Function FTPProxy(ByVal TestURI As Uri) As Uri
        Dim ftpr As Net.FtpWebRequest = Net.WebRequest.Create(TestURI)
        ftpr.Method = "LIST"
        ' When the destination is bypassed, GetProxy returns the request URI itself.
        Return ftpr.Proxy.GetProxy(ftpr.RequestUri)
    End Function

    Public Function FTPProxy(ByVal TestURI As Uri, ByVal Request As Net.WebRequest) As Uri
        ' Uses the given request's own proxy and RequestUri.
        Return Request.Proxy.GetProxy(Request.RequestUri)
    End Function

End Class
