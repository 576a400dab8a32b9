Option Compare Text

Imports System.IO
Imports System.Net

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
''' <summary>
''' Wraps FtpWebRequest calls for one server URL and one credential set. Each call builds a new
''' request, so no session state is kept between calls.
''' </summary>
Public Class ftp

    Private _site As String = ""
    Private _user As String = ""
    Private _pass As String = ""
    Private _timeout As Integer = 5000
    ''' <summary>
    ''' Timeout Value in ms, default 5000
    ''' </summary>
    ''' <returns></returns>
    Public Property TimeOut As Integer
        Get
            ' The value is copied into each request when it is created, so a change affects only
            ' later calls.
            Return _timeout
        End Get
        Set(value As Integer)
            _timeout = value
        End Set
    End Property
    Public Sub New(ByVal Site As String, ByVal User As String, ByVal Pass As String)
        _site = Site
        _user = User
        _pass = Pass
    End Sub

    ''' <summary>
    ''' Uploads data to the FTP server pointed to in the class
    ''' </summary>
    ''' <param name="Data">An array of bytes contaning the file data encoded in the desired encoding.</param>
    ''' <param name="BinaryMode">true to transfer in Binary mode.  Otherwise, ASCII mode. Default value = true.</param>
    ''' <remarks></remarks>
    Public Sub Upload(ByVal Data As Byte(), Optional ByVal BinaryMode As Boolean = True)
        ' When site, user or password is empty, nothing is uploaded and the caller gets no
        ' exception or other signal.
        If _user = "" Or _site = "" Or _pass = "" Then
            Exit Sub
        End If
        ' The data goes to _site itself, so _site must be a full file URL here. TryUpload instead
        ' appends the folder and file name.
        Dim C As System.Net.FtpWebRequest = System.Net.WebRequest.Create(_site)

        C.Timeout = _timeout

        C.Credentials = New System.Net.NetworkCredential(_user, _pass)
        C.Method = System.Net.WebRequestMethods.Ftp.UploadFile
        C.UseBinary = BinaryMode


        Dim UpStream As IO.Stream = C.GetRequestStream
        Try
            UpStream.Write(Data, 0, Data.Length)
            UpStream.Close()
            UpStream.Dispose()
            C.GetResponse().Close()
        Catch
            C.Abort()
            Throw
        End Try

    End Sub
    Public Sub Upload(ByVal Str As String, Optional ByVal BinaryMode As Boolean = True)

        ' An empty string sends nothing and creates no file on the server.
        If Str = "" Then
            Exit Sub
        End If
        ' The string is encoded as UTF-8 without a byte order mark.
        Dim Bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Str)
        Call Upload(Bytes, BinaryMode)
    End Sub
    ''' <summary>
    ''' Attempts upload the desired data to the FTP server.  On an error, the function will return false.
    ''' </summary>
    ''' <param name="DataString">The string that is to be uploaded</param>
    ''' <param name="FileName">The name of the file we will create w/ the contents of the upload.</param>
    ''' <param name="FolderName">The name of folder on the FTP server that the file will be put into.</param>
    ''' <param name="ServerResponse">The server response to the command.  See System.Net.FtpStatusCode</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TryUpload(ByVal DataString As String, ByVal FileName As String, ByVal FolderName As String, ByRef ServerResponse As FtpStatusCode) As Boolean
        Dim DataBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(DataString)
        Return TryUpload(DataBytes, FileName, FolderName, ServerResponse)
    End Function

    ''' <summary>
    ''' Attempts upload the desired data to the FTP server.  On an error, the function will return false.
    ''' </summary>
    ''' <param name="DataBytes">The byte array that is to be uploaded</param>
    ''' <param name="FileName">The name of the file we will create w/ the contents of the upload.</param>
    ''' <param name="FolderName">The name of folder on the FTP server that the file will be put into.</param>
    ''' <param name="ServerResponse">The server response to the command.  See System.Net.FtpStatusCode</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TryUpload(ByVal DataBytes As Byte(), ByVal FileName As String, ByVal FolderName As String, ByRef ServerResponse As FtpStatusCode) As Boolean
        Dim HasFailed As Boolean = False
        Try


            Dim FTP As FtpWebRequest = Nothing
            Dim Stream As IO.Stream = Nothing

            Stream = Nothing

            Try
                FTP = TryCast(WebRequest.Create(_site & "/" & FolderName & "/" & FileName), _
                    System.Net.FtpWebRequest)

                If FTP Is Nothing Then
                    Return False
                End If

                Try
                    FTP.Abort()
                Catch ex As Exception
                    ' just in case, maybe connection should exist ? (unlikely)
                End Try

                Try
                    FTP = TryCast(WebRequest.Create(_site & "/" & FolderName & "/" & FileName), _
                                System.Net.FtpWebRequest)
                Catch ex As Exception
                End Try

                If FTP Is Nothing Then
                    Return False
                End If

                ' The timeout is in milliseconds and bounds the synchronous GetRequestStream and
                ' GetResponse calls.
                FTP.Timeout = _timeout

                FTP.Method = Net.WebRequestMethods.Ftp.UploadFile
                FTP.Credentials = New NetworkCredential(_user, _pass)
                FTP.UsePassive = True
                FTP.ContentLength = DataBytes.Length


                Stream = FTP.GetRequestStream()
                Stream.Write(DataBytes, 0, DataBytes.Length)
                Stream.Close()

                ' A failure while fetching the response makes the result False, and
                ' ServerResponse keeps whatever value the caller passed in.
                Try
                    Dim Response As System.Net.WebResponse = FTP.GetResponse()
                    ServerResponse = CType(Response, System.Net.FtpWebResponse).StatusCode
                    Response.Close()
                Catch ex As Exception
                    HasFailed = True
                End Try

                Try
                    If Not FTP Is Nothing Then
                        FTP.Abort()
                    End If
                Catch ex As Exception
                    ' nothing
                End Try
            Catch ex As Exception
                ' Errors while creating the request or writing the data also make the result
                ' False.
                HasFailed = True
            End Try

            Try
                If Stream IsNot Nothing Then
                    Stream.Dispose()
                End If

                If Stream IsNot Nothing Then
                    Stream = Nothing
                End If
            Catch ex As Exception

            End Try


            If FTP IsNot Nothing Then
                FTP = Nothing
            End If

        Catch ex As Exception
            HasFailed = True
        End Try

        Return Not HasFailed
    End Function


    ''' <summary>
    ''' Attempts to delete a file on a FTP server.
    ''' </summary>
    ''' <param name="FileName">The name of the file that we will delete.</param>
    ''' <param name="FolderName">Tha name of the folder that the file is located in on the FTP server.</param>
    ''' <param name="ServerResponse">The server response to the command.  See System.Net.FtpStatusCode</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TryDeleteFile(ByVal FileName As String, ByVal FolderName As String, ByRef ServerResponse As FtpStatusCode) As Boolean
        Dim FTP As System.Net.FtpWebRequest = Nothing

        Try
            FTP = TryCast(WebRequest.Create(_site & "/" & FolderName & "/" & FileName), System.Net.FtpWebRequest)

            If FTP Is Nothing Then
                Return False
            End If

            FTP.Timeout = _timeout

            FTP.Method = Net.WebRequestMethods.Ftp.DeleteFile
            FTP.Credentials = New NetworkCredential(_user, _pass)
            FTP.UsePassive = True


            ' A server refusal, such as a missing file, makes the method return False, and
            ' ServerResponse is not assigned.
            Try
                Dim Response As System.Net.WebResponse = FTP.GetResponse()
                ServerResponse = CType(Response, System.Net.FtpWebResponse).StatusCode
                Response.Close()
            Catch ex As Exception
                Return False
            End Try

            If FTP IsNot Nothing Then
                FTP = Nothing
            End If
        Catch ex As Exception
            Return False
        End Try


        Return True

    End Function

    Public Function Close(ByRef ServerResponse As FtpStatusCode) As Boolean
        Dim FTP As System.Net.FtpWebRequest = Nothing

        Try
            ' Close builds a fresh request and aborts it without sending a command, so
            ' ServerResponse is never assigned. If request creation throws, the function ends with
            ' no Return and yields False.
            FTP = TryCast(WebRequest.Create(_site), System.Net.FtpWebRequest)

            If FTP Is Nothing Then
                Return False
            End If

            Try
                FTP.KeepAlive = False
                FTP.Abort()

                Return True
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception

        End Try

    End Function
    Private Sub X_Download()

        Dim ft2 As Net.FtpWebRequest = WebRequest.Create(_site)

        ft2.Credentials = New Net.NetworkCredential(_user, _pass)
        ft2.KeepAlive = True
        ft2.Method = Net.WebRequestMethods.Ftp.ListDirectory
        ft2.Proxy = Nothing
        ft2.Timeout = _timeout

        Try
            Dim sr2 As New StreamReader(ft2.GetResponse.GetResponseStream)


            ' Splitting on LF and then trimming each entry also strips the CR that ends a CRLF
            ' line.
            Dim strContents() As String = sr2.ReadToEnd.Split(Chr(10))

            For Each I As String In strContents
                I = I.Trim
                If Not I = ".." And Not I = "." Then

                    ' The name is appended to _site with no separator, so _site must end in "/"
                    ' here.
                    Dim ft As Net.FtpWebRequest = WebRequest.Create(_site & I)
                    ft.Credentials = ft2.Credentials
                    ft.Timeout = _timeout
                    ft.KeepAlive = True
                    ft.Method = Net.WebRequestMethods.Ftp.DownloadFile
                    ft.Proxy = Nothing

                    Dim sr As New StreamReader(ft.GetResponse.GetResponseStream)

                    Dim strContents2 As String = sr.ReadToEnd()

                    sr.Close()

                End If
            Next

            sr2.Close()
            sr2.Dispose()
        Catch ex As Exception
            Throw ex
        End Try

        ft2.KeepAlive = False
    End Sub
    ''' <summary>
    ''' Returns a list of file names in a given path.
    ''' </summary>
    ''' <param name="FolderName">Path to the folder.</param>
    ''' <param name="QualifyingExtension">Filename extension, without the leading period, that we want to include.  ("txt" instead of ".txt")</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFileNames(ByVal FolderName As String, ByVal QualifyingExtension As String) As List(Of String)


        Dim Request As FtpWebRequest
        Dim Response As FtpWebResponse
        Dim ResponseStream As Stream
        Dim StreamReader As StreamReader
        Dim Str As String
        Dim StrParts As String
        Dim StrSeparateLines As String()
        Dim N As Integer
        Dim L As List(Of String)
        Dim Line As String

        ' The trailing "/" makes the request target the folder itself for the detailed listing.
        Request = WebRequest.Create(_site & "/" & FolderName & "/")
        Request.Method = WebRequestMethods.Ftp.ListDirectoryDetails
        Request.Proxy = Nothing
        Request.KeepAlive = True
        Request.Credentials = New NetworkCredential(_user, _pass)
        Request.Timeout = _timeout

        Request.UsePassive = True

        Response = Nothing

        Try
            Response = TryCast(Request.GetResponse(), FtpWebResponse)
        Catch ex As Exception
            ' Only a timeout triggers retries. Any other error leaves Response as Nothing, and the
            ' method returns Nothing.
            If TypeOf ex Is System.Net.WebException AndAlso DirectCast(ex, System.Net.WebException).Status = System.Net.WebExceptionStatus.Timeout Then
                ' Two retries follow. The first uses active mode with the default proxy, and the
                ' second uses passive mode with no proxy.
                For I As Integer = 0 To 1
                    Try
                        Request = WebRequest.Create(_site & "/" & FolderName & "/")
                        Request.Method = WebRequestMethods.Ftp.ListDirectoryDetails
                        If I > 0 Then
                            Request.Proxy = Nothing
                        End If
                        Request.KeepAlive = True
                        Request.Credentials = New NetworkCredential(_user, _pass)
                        Request.Timeout = _timeout

                        If I = 0 Then
                            Request.UsePassive = False
                        Else
                            Request.UsePassive = True
                        End If

                        Response = TryCast(Request.GetResponse(), FtpWebResponse)

                        If Not Response Is Nothing Then
                            Exit For
                        End If
                    Catch ex2 As Exception
                        Response = Nothing
                    End Try
                Next
            End If
        End Try

        ' Callers get Nothing, not an empty list, when no listing could be fetched, so they must
        ' check for both.
        If Response Is Nothing Then
            Return Nothing
        End If


        ResponseStream = Response.GetResponseStream()


        StreamReader = New StreamReader(ResponseStream)
        Try
            Str = StreamReader.ReadToEnd()
        Catch
            StreamReader.Close()
            Response.Close()
            Throw
        End Try

        StrParts = Response.StatusDescription

        ' Splitting on CR and LF separately with RemoveEmptyEntries handles both LF-only and CRLF
        ' listings.
        StrSeparateLines = Str.Split(New String() {Chr(10), Chr(13), vbCrLf}, StringSplitOptions.RemoveEmptyEntries)


        StreamReader.Close()
        Response.Close()

        L = New List(Of String)

        For N = 0 To StrSeparateLines.Length - 1

            Line = StrSeparateLines(N)


            ' The file name is taken as the last space-separated token of each detail line, so a
            ' name containing spaces keeps only its last word.
            Dim Parts() As String = Line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)

            ' Names no longer than QualifyingExtension plus one character are skipped. The end of
            ' the name is compared case-insensitively with QualifyingExtension, whatever its length.
            If Parts(Parts.Length - 1).Length > QualifyingExtension.Length + 1 Then
                If Parts(Parts.Length - 1).EndsWith(QualifyingExtension, StringComparison.OrdinalIgnoreCase) Then
                    L.Add(Parts(Parts.Length - 1))
                End If
            End If

        Next


        Return L

    End Function
    ''' <summary>
    ''' Returns contents of a specified file on the FTP server.
    ''' </summary>
    ''' <param name="FileLocation">The file name</param>
    ''' <param name="KeepAlive">True to keep the connection open.  False will close the connection.  Default is false.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFile(FileLocation As String, Optional KeepAlive As Boolean = False) As String

        Dim ReturnString As String
        Try

            ' FileLocation is a full URL and is not joined to _site. Only the stored credentials
            ' and timeout are reused.
            Dim ft As Net.FtpWebRequest = WebRequest.Create(FileLocation)
            ft.Credentials = New Net.NetworkCredential(_user, _pass)
            ft.KeepAlive = KeepAlive
            ft.Timeout = _timeout
            ft.Method = Net.WebRequestMethods.Ftp.DownloadFile
            ft.Proxy = Nothing

            ' StreamReader decodes the content as UTF-8 unless a byte order mark says otherwise.
            Dim resp As Net.WebResponse = ft.GetResponse
            Dim sr As New StreamReader(resp.GetResponseStream)

            Try
                ReturnString = sr.ReadToEnd()
            Finally
                sr.Close()
                resp.Close()
            End Try

        Catch ex As Exception
            Throw ex
        End Try

        Return ReturnString

    End Function

End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
