Option Compare Text

Imports LogicNP.CryptoLicensing
Imports System.Text
Imports System.Net
Imports System.IO

Partial Public Class windowTrialRequest0
    ''' <summary>
    ''' Runs a trial-license request window: two email boxes are checked as they are typed, and on
    ''' Submit the code hashes the email and this machine's code, tests the network, loads a ban
    ''' list and posts the user's details to a web form, retrying if the post fails. The private
    ''' fields carry state between steps: the hashes and their ".log" names, the FTP client and its
    ''' folder listings, the outcome in _stat, and the statStr trace that SubmitData writes to
    ''' trial_err.log. The hashes must be set before ValidateUser, UploadUserInfo or
    ''' GiveFeedbackToUser read them, and OpenFTP must run before any FTP call. GiveFeedbackToUser
    ''' turns the final _stat into a message. Failures inside helpers are reported remotely through
    ''' ContactErrorPage tags and do not stop the flow.
    ''' </summary>
    Private _fName As String = ""
    Private _lName As String = ""
    Private _eml As String = ""
    ''' <summary>
    ''' City and country start as "Null" and are replaced by cleaned text box values whenever a user
    ''' record is built.
    ''' </summary>
    Private _city As String = "Null"
    Private _country As String = "Null"
    ''' <summary>
    ''' Set in Submit to the upper-case email hash plus ".log", which is the file name ValidateUser
    ''' looks for in the "trialusr" listing.
    ''' </summary>
    Private _emailLog As String = ""
    Private _emailHash As String = ""
    ''' <summary>
    ''' Upper-case machine-code hash plus ".log", looked for in the "trialid" listing.
    ''' </summary>
    Private _idLog As String = ""
    Private _idHash As String = ""
    ''' <summary>
    ''' Total milliseconds spent by CheckNetworkAvailability. Submit doubles it to get the FTP
    ''' timeout, and OpenFTP raises any result below 2000 to 2000.
    ''' </summary>
    Private _nAccessTimeOut As Integer
    Private _ftp As ftp
    ''' <summary>
    ''' File names listed from the "trialusr" FTP folder by GetFTPData. Nothing until that call
    ''' succeeds, and ValidateUser and UploadUserInfo refuse to run while it is Nothing or empty.
    ''' </summary>
    Private _emls As List(Of String)
    Private _ids As List(Of String)
    ''' <summary>
    ''' Cached lines of the banned-address list. EmailAllowed downloads the list only while this is
    ''' Nothing.
    ''' </summary>
    Private _banned As List(Of String)
    ''' <summary>
    ''' Last outcome of a request step. Steps overwrite it as they go, and GiveFeedbackToUser picks
    ''' its message from whatever value is left.
    ''' </summary>
    Private _stat As Status
    Private _success As Boolean = False
    ''' <summary>
    ''' Step-by-step trace such as "Gather:OK1". It is only ever appended to and never cleared, so a
    ''' second attempt in the same window adds to the earlier trace.
    ''' </summary>
    Private statStr As String = ""

    ''' <summary>
    ''' Outcome codes for a request. GiveFeedbackToUser maps each code to a message and to a support
    ''' code from 1 to 8; PHPFail and Unknown both fall into its final case.
    ''' </summary>
    Private Enum Status
        'Request 1 successful
        Ok
        'Email Err
        DuplicateEmail
        'Email banned
        BannedEmail
        'ID Error
        DuplicateID
        'Network Error
        NetworkErr
        'FTP Error
        FTPErr
        'FTP User upload err
        UploadErr
        'PHPSendFail
        PHPFail
        'Unknown error
        Unknown
    End Enum

    ''' <summary>
    ''' True only after the web post in Submit succeeded. Cancel resets it to False, so callers can
    ''' test it after the window closes.
    ''' </summary>
    Public ReadOnly Property RequestOK As Boolean
        Get
            Return _success
        End Get
    End Property
    ''' <summary>
    ''' Reports the bound command as unavailable and marks the event handled, so a paste through
    ''' that binding cannot run.
    ''' </summary>
    Private Sub CommandBinding_CanExecutePaste(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = False
        e.Handled = True
    End Sub

    Private Sub CloseWithoutSending() Handles btnCancel.Click
        _success = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Runs only while the button is enabled and both boxes pass the email check. The button is
    ''' disabled and relabelled during the send, because Submit runs synchronously on the UI thread.
    ''' If Submit reports errors, the accumulated trace overwrites trial_err.log in the application
    ''' folder. The window closes only on success; otherwise the button is restored so the user can
    ''' try again.
    ''' </summary>
    Private Sub SubmitData() Handles btnSubmit.Click
        If btnSubmit.IsEnabled Then
            If CheckIfEmailCouldBeValid(txtemail1.Text) AndAlso CheckIfEmailCouldBeValid(txtEmail2.Text) Then
                btnSubmit.IsEnabled = False

                Dim btnStr As String = btnSubmit.Content.ToString()
                btnSubmit.Content = "Sending"

                Dim HasE As Boolean
                Submit(HasE)
                If HasE Then
                    ' StreamWriter opened on a plain path replaces any existing file, so the log
                    ' holds only the latest statStr.
                    Dim fileOut As New StreamWriter(AppInfo.AppPath & "trial_err.log")
                    fileOut.WriteLine(statStr)
                    fileOut.Close()
                    fileOut.Dispose()
                End If

                btnSubmit.Content = btnStr
                btnSubmit.IsEnabled = True
                If _success Then Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A malformed first address turns its box salmon and blocks Submit. A valid one that differs
    ''' from the second box re-runs the second box's handler, so the second box's colour and the
    ''' button state follow edits made to the first box.
    ''' </summary>
    Private Sub Email1TextUpdated(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtemail1.TextChanged
        Try
            If Not CheckIfEmailCouldBeValid(txtemail1.Text) Then
                txtemail1.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.LightSalmon)
                btnSubmit.IsEnabled = False
            Else
                If Me.txtEmail2.Text <> Me.txtemail1.Text Then
                    Me.txtemail1.Background = Nothing
                    btnSubmit.IsEnabled = False
                    Email2TextUpdated(Nothing, Nothing)
                Else
                    Me.txtemail1.Background = Nothing
                End If
            End If
        Catch ex As Exception
            ContactErrorPage("trial_req_email1")
        End Try
    End Sub
    ''' <summary>
    ''' An empty second box on a form whose first box is also empty exits without highlighting.
    ''' Submit is enabled only in the last branch, when the two boxes match exactly and both pass
    ''' the format check.
    ''' </summary>
    Private Sub Email2TextUpdated(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtEmail2.TextChanged
        Try
            If txtEmail2.Text = "" Then
                If txtemail1.Text = "" Then Exit Sub
                txtEmail2.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.LightSalmon)
                btnSubmit.IsEnabled = False
            End If
            If Not CheckIfEmailCouldBeValid(txtEmail2.Text) Then
                txtEmail2.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.LightSalmon)
                btnSubmit.IsEnabled = False
            Else
                If Me.txtEmail2.Text <> Me.txtemail1.Text Then
                    txtEmail2.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.LightSalmon)
                    btnSubmit.IsEnabled = False
                Else
                    txtEmail2.Background = Nothing
                    If CheckIfEmailCouldBeValid(txtemail1.Text) AndAlso CheckIfEmailCouldBeValid(txtEmail2.Text) Then btnSubmit.IsEnabled = True
                End If
            End If
        Catch ex As Exception
            ContactErrorPage("trial_req_email2")
        End Try
    End Sub
    Private Function CheckIfEmailCouldBeValid(Email As String) As Boolean
        Try
            If Email = "" Then Return False
            Dim tmp() As String = Me.txtemail1.Text.Split(New String() {"@"}, StringSplitOptions.RemoveEmptyEntries)
            If tmp.Length <> 2 Then Return False
            If tmp(1).Length < 3 OrElse tmp(0).Length < 1 Then Return False
            If InStr(tmp(1), ".", CompareMethod.Text) = 0 Then Return False
            Dim sides() As String = tmp(1).Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries)
            If sides.Length < 2 Then Return False
            Return True
        Catch ex As Exception
            ContactErrorPage("trial_req_emailval")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clicking either label opens the address held in AppInfo. The enter and leave handlers swap
    ''' the window cursor to a hand pointer and back so the labels look like links.
    ''' </summary>
    Private Sub FAQ_Clicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Process.Start(AppInfo.FAQsLocation)
    End Sub
    Private Sub FAQ_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblFaqs.MouseEnter
        Me.Cursor = System.Windows.Input.Cursors.Hand
    End Sub
    Private Sub FAQ_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblFaqs.MouseLeave
        Me.Cursor = Nothing
    End Sub

    Private Sub Priv_Clicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Process.Start(AppInfo.PRIVLocation)
    End Sub
    Private Sub Priv_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblPriv.MouseEnter
        Me.Cursor = System.Windows.Input.Cursors.Hand
    End Sub
    Private Sub Priv_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblPriv.MouseLeave
        Me.Cursor = Nothing
    End Sub
    ''' <summary>
    ''' Opens a hyperlink's target from its RequestNavigate event. Any failure to start the handler
    ''' is ignored.
    ''' </summary>
    Private Sub support_Clicked(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        Try
            Process.Start(e.Uri.AbsoluteUri)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Chooses a message from _stat and a support code eNum. Every status except Ok offers a Yes/No
    ''' prompt to write to support. Ok shows an information box and leaves res at No, so no email is
    ''' drafted.
    ''' </summary>
    Private Sub GiveFeedbackToUser()
        Dim res As MsgBoxResult = MsgBoxResult.No
        Dim [eNum] As Integer = -1
        Select Case _stat
            Case Status.DuplicateEmail
                [eNum] = 1
                res = MsgBox("A trial License with your ID has already been delivered." & vbNewLine &
                             "Contact Support?", MsgBoxStyle.YesNo, "License already issued")
            Case Status.BannedEmail
                [eNum] = 2
                res = MsgBox("Your email address may not be used (it is on a list of banned emails). If you feel this is in error, please contact support." & vbNewLine &
                             "Create and send email to support?", MsgBoxStyle.YesNo, "License request denied")
            Case Status.DuplicateID
                [eNum] = 3
                res = MsgBox("A trial License with your ID has already been delivered." & vbNewLine &
                             "Create and send email to support?", MsgBoxStyle.YesNo, "License already issued")
            Case Status.FTPErr
                [eNum] = 4
                res = MsgBox("The network reported an error. Please try again." & vbNewLine &
                           "If this issue persists, please contact support" & vbNewLine &
                             "Create and send email to support?", MsgBoxStyle.YesNo, "Network Error")
            Case Status.NetworkErr
                [eNum] = 5
                res = MsgBox("The network reported an error. Please try again." & vbNewLine &
                             "If this issue persists, please contact support" & vbNewLine &
                             "Create and send email to support?", MsgBoxStyle.YesNo, "Network Error")
            Case Status.UploadErr
                [eNum] = 6
                res = MsgBox("The network reported an error. Please try again." & vbNewLine &
                             "If this issue persists, please contact support" & vbNewLine &
                             "Create and send email to support?", MsgBoxStyle.YesNo, "Network Error")
            Case Status.Ok
                [eNum] = 7
                MsgBox("Request Successfully Submitted." & vbNewLine &
                        "You should receive an email within the next 5 minutes." & vbNewLine & vbNewLine &
                        "                               !!! PLEASE !!!" & vbNewLine &
                        " - Check your Spam folder if you do not receive it." & vbNewLine &
                        " - If you encounter issues, please first check the online Help files" & vbNewLine &
                        "   available online through the Help menu within the application," & vbNewLine &
                        "   before sending an email to support." _
                       , MsgBoxStyle.Information, "License Issued")
            Case Else
                [eNum] = 8
                res = MsgBox("An unknown error was detected." & vbNewLine &
                             "If this issue persists, please contact support" & vbNewLine &
                             "Create and send email to support?", MsgBoxStyle.YesNo, "Unknown Error")
        End Select

        ' On Yes, a mailto link is built whose body starts with "RequestFail@0", the code and "9".
        ' For example, FTPErr gives "RequestFail@049". The ID hash and the email hash follow on
        ' separate lines.
        If res = MsgBoxResult.Yes Then
            'EMail support
            Dim user, pass As String
            ' The hashes are recomputed here because this can run before Submit has set them. If
            ' GenerateUserHash returns Nothing for an address without exactly one "@", calling
            ' ToUpper throws, and fixed marker values are used instead.
            Try
                _emailHash = GenerateUserHash(txtemail1.Text).ToUpper
                _idHash = GenerateComputerIDHash(True).ToUpper
                user = _idHash
                pass = _emailHash
            Catch ex As Exception
                user = "AABB"
                pass = "1122"
            End Try
            Dim Bod As String = ""
            Dim emladdr As String = "Trial-Request-Failure"
            ' URL-encoded CR LF, so the mail client breaks the mailto body into lines.
            Dim lineB As String = "%0D%0A"
            Bod &= "RequestFail@0" & [eNum].ToString & "9"
            Bod &= lineB & user
            Bod &= lineB & pass
            Bod &= lineB & " "
            Bod &= lineB & "Please provide additional information or details such as error messages encountered:"

            Try
                Process.Start("mailto:" & AppInfo.SupportEmail & "?subject=" & emladdr &
                              "&body=" & Bod)
            Catch ex As Exception
                MsgBox(AppLang.Trans("Unable to open email editor, please do so manually"))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: email already listed, email banned, machine ID already listed,
    ''' then both listings must contain "null.log". Each rejection uploads a timestamped note to
    ''' "trialfail" tagged DE, BE or DP, whose upload result does not change the returned status.
    ''' Only when every check passes is the user record written, first under the email hash and then
    ''' under the ID hash.
    ''' </summary>
    Private Function ValidateUser(Optional AddlData As String = Nothing) As Boolean
        Try
            ' Both listings must already have been loaded by GetFTPData. Missing or empty listings
            ' count as an FTP error.
            If _emls Is Nothing OrElse _ids Is Nothing Then
                _stat = Status.FTPErr
                Return False
            End If
            If _emls.Count = 0 OrElse _ids.Count = 0 Then
                _stat = Status.FTPErr
                Return False
            End If

            _fName = CorrectStringEntries(Me.txtFName.Text)
            _lName = CorrectStringEntries(Me.txtLName.Text)
            _city = CorrectStringEntries(Me.txtCity.Text)
            _country = CorrectStringEntries(Me.txtCountry.Text)

            ' Five comma-separated fields. CorrectStringEntries turns commas in the typed values
            ' into ";", so the field count stays at five.
            Dim usrInfo As String = _fName & "," & _lName & "," & _city & "," & _country & "," & GetIPAddress()

            Dim uploadSuccess As Boolean = False
            ' UTC timestamp in the form YYYY_MMDD_HHMMSS, used as the file name for rejection
            ' notes.
            Dim TF As String = Now.ToUniversalTime.ToUniversalTime.Year.ToString &
                               "_" & Format(Now.ToUniversalTime.ToUniversalTime.Month, "00") & Format(Now.ToUniversalTime.ToUniversalTime.Day, "00") &
                               "_" & Format(Now.ToUniversalTime.ToUniversalTime.Hour, "00") & Format(Now.ToUniversalTime.ToUniversalTime.Minute, "00") &
                               Format(Now.ToUniversalTime.ToUniversalTime.Second, "00")

            If _emls.Contains(_emailLog) Then
                Dim retSta As System.Net.FtpStatusCode
                If _ftp.TryUpload("E: " & _emailHash & vbNewLine &
                                     "P: " & _idHash & vbNewLine &
                                     "DE:" & vbNewLine &
                                     AddlData, TF & ".log", "trialfail", retSta) Then retSta = Nothing
                _stat = Status.DuplicateEmail
                uploadSuccess = False
            Else
                If Not EmailAllowed(_eml) Then
                    Dim retSta As System.Net.FtpStatusCode
                    If _ftp.TryUpload("E: " & _emailHash & vbNewLine &
                                         "P: " & _idHash & vbNewLine &
                                         "BE:" & vbNewLine &
                                         AddlData, TF & ".log", "trialfail", retSta) Then retSta = Nothing
                    _stat = Status.BannedEmail
                    uploadSuccess = False
                Else
                    If _ids.Contains(_idLog) Then
                        Dim retSta As System.Net.FtpStatusCode
                        If _ftp.TryUpload("E: " & _emailHash & vbNewLine &
                                             "P: " & _idHash & vbNewLine &
                                             "DP:" & vbNewLine &
                                             AddlData, TF & ".log", "trialfail", retSta) Then retSta = Nothing
                        _stat = Status.DuplicateID
                        uploadSuccess = False
                    Else
                        ' A listing that lacks "null.log" is treated as incomplete, and nothing is
                        ' written.
                        If _emls.Contains("null.log") AndAlso _ids.Contains("null.log") Then
                            Dim retSta As System.Net.FtpStatusCode
                            If _ftp.TryUpload(usrInfo, _emailHash & ".log", "trialusr", retSta) Then
                                If _ftp.TryUpload(usrInfo, _idHash & ".log", "trialid", retSta) Then
                                    uploadSuccess = True
                                Else
                                    ' If the ID record fails, the email record just written is
                                    ' deleted again. A successful delete reports UploadErr; a
                                    ' failed delete reports FTPErr.
                                    If _ftp.TryDeleteFile(_emailHash & ".log", "trialusr", retSta) Then
                                        _stat = Status.UploadErr
                                    Else
                                        _stat = Status.FTPErr
                                    End If
                                    uploadSuccess = False
                                End If
                            Else
                                uploadSuccess = False
                                _stat = Status.UploadErr
                            End If
                        Else
                            uploadSuccess = False
                            _stat = Status.FTPErr
                        End If

                    End If
                End If
            End If
            Return uploadSuccess

        Catch ex As Exception
            ContactErrorPage("trial_req_usrvalidate")
            _stat = Status.UploadErr
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the cleaned user record to "trialusr" under the email hash and to "trialid" under the
    ''' ID hash. Either failed upload sets UploadErr, and exceptions are swallowed. Like
    ''' ValidateUser, it uploads nothing unless GetFTPData has already filled both listings.
    ''' </summary>
    Private Sub UploadUserInfo()
        Try
            If _emls Is Nothing OrElse _ids Is Nothing Then
                _stat = Status.FTPErr
                Exit Sub
            End If
            If _emls.Count = 0 OrElse _ids.Count = 0 Then
                _stat = Status.FTPErr
                Exit Sub
            End If

            _fName = CorrectStringEntries(Me.txtFName.Text)
            _lName = CorrectStringEntries(Me.txtLName.Text)
            _city = CorrectStringEntries(Me.txtCity.Text)
            _country = CorrectStringEntries(Me.txtCountry.Text)

            Dim usrInfo As String = _fName & "," & _lName & "," & _city & "," & _country & "," & GetIPAddress()


            Dim TF As String = Now.ToUniversalTime.ToUniversalTime.Year.ToString &
                               "_" & Format(Now.ToUniversalTime.ToUniversalTime.Month, "00") & Format(Now.ToUniversalTime.ToUniversalTime.Day, "00") &
                               "_" & Format(Now.ToUniversalTime.ToUniversalTime.Hour, "00") & Format(Now.ToUniversalTime.ToUniversalTime.Minute, "00") &
                               Format(Now.ToUniversalTime.ToUniversalTime.Second, "00")

            Dim retSta As System.Net.FtpStatusCode
            If Not _ftp.TryUpload(usrInfo, _emailHash & ".log", "trialusr", retSta) Then
                _stat = Status.UploadErr
            End If
            If Not _ftp.TryUpload(usrInfo, _idHash & ".log", "trialid", retSta) Then
                _stat = Status.UploadErr
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function EmailAllowed(EmailAddress As String) As Boolean
        Try
            Dim hasAccess As Boolean = False
            Dim i As Integer
            Dim allowed As Boolean = True
            Dim tmp As List(Of String)
            If _banned Is Nothing Then
                tmp = GetBannedEmails("http://www.vendorsite.example/instep/emailexcl.txt", hasAccess)
                If tmp IsNot Nothing Then _banned = tmp
            Else
                tmp = _banned
            End If
            If tmp Is Nothing Then
                If hasAccess Then Return True
            End If
            If tmp Is Nothing AndAlso Not hasAccess Then Return False

            For i = 0 To tmp.Count - 1
                If EmailAddress.ToLower.Contains(tmp(i)) Then
                    allowed = False
                    Exit For
                End If
            Next

            Return allowed
        Catch ex As Exception
            ContactErrorPage("trial_req_emailbanned")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' DataLoaded becomes True only when the download returned non-empty text. An empty download
    ''' still returns an empty list. Nothing is returned when no network is reported, the host does
    ''' not answer a ping within 5000 ms, or the download throws. Lines are split on CR LF, CR or LF
    ''' with blank lines dropped.
    ''' </summary>
    Private Function GetBannedEmails(Location As String, ByRef DataLoaded As Boolean) As List(Of String)
        Try
            DataLoaded = False
            Try
                If My.Computer.Network.IsAvailable Then
                    If My.Computer.Network.Ping("vendorsite.example", 5000) Then
                        Dim dl As New FileDownload(Location)
                        Dim contts As String = dl.GetStringContents()
                        If contts <> "" Then DataLoaded = True
                        Dim lines() As String = contts.Split(New String() {vbNewLine, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        Return New List(Of String)(lines)
                    Else
                        Return Nothing
                    End If

                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        Catch ex As Exception
            ContactErrorPage("trial_req_getbanned")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Makes five rounds. In each round where a network adapter is up, up to three hosts are pinged
    ''' in turn with 2000 ms timeouts, stopping at the first reply, and the round's time is stored.
    ''' It returns True if any round got a reply. IsAvailable only records that an adapter was up at
    ''' least once. The total elapsed time is saved in _nAccessTimeOut for the FTP timeout.
    ''' </summary>
    Private Function CheckNetworkAvailability(ByRef pingDurationsInMS() As Integer, ByRef IsAvailable As Boolean, ByRef Exception As Exception) As Boolean
        Try
            Dim swTot As New Stopwatch
            swTot.Start()
            Dim cnt As Integer = 0
            Dim result As Boolean = False
            ' ReDim replaces the caller's array with five zeroed slots, so rounds skipped for lack
            ' of an adapter report 0 ms.
            ReDim pingDurationsInMS(4)
            IsAvailable = False
            For i = 0 To 4
                'returns true/false if there is a network connection, IT DOES NOT CHECK FOR INTERNET CONNECTION!
                If My.Computer.Network.IsAvailable Then
                    Dim sw As New Stopwatch
                    sw.Start()
                    IsAvailable = True
                    If My.Computer.Network.Ping("vendorsite.example", 2000) Then
                        cnt += 1
                    ElseIf My.Computer.Network.Ping("backup.vendorsite.example", 2000) Then
                        cnt += 1
                    ElseIf My.Computer.Network.Ping("www.vendorsite.example", 2000) Then
                        cnt += 1
                    End If
                    sw.Stop()
                    If i < pingDurationsInMS.Length Then pingDurationsInMS(i) = CInt(sw.Elapsed.TotalMilliseconds)
                End If
            Next

            If cnt > 0 Then result = True
            swTot.Stop()
            Me._nAccessTimeOut = CInt(swTot.ElapsedMilliseconds)

            Return result
        Catch ex As Exception
            Exception = ex
            ContactErrorPage("trial_req_networktest")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates a new FTP client each call. The timeout is at least 2000 ms, so a fast network test
    ''' (for example 400 ms total, doubled to 800) still gives 2000 ms.
    ''' </summary>
    Private Sub OpenFTP(Optional ByVal TimeOut As Integer = 10000)
        Try
            _ftp = New ftp("ftp://files.vendorsite.example", "YOUR_FTP_USER", "YOUR_FTP_PASSWORD")
            _ftp.TimeOut = Math.Max(TimeOut, 2000)
        Catch ex As Exception
            ContactErrorPage("trial_req_ftpopen")
        End Try
    End Sub
    Private Sub CloseFTP()
        Try
            Dim retSta As System.Net.FtpStatusCode
            _ftp.Close(retSta)
        Catch ex As Exception
            ContactErrorPage("trial_req_ftpclose")
        End Try
    End Sub

    ''' <summary>
    ''' Lists ".log" names in "trialusr" and then "trialid", making up to three attempts each. A
    ''' listing counts as good only if it contains both "a.log" and "z.log". The returned pair is
    ''' the loop counters: 0 to 2 means the attempt that succeeded, and 3 means all three failed,
    ''' which is why SubmitFPTBased treats any value above 2 as failure. Whatever was last listed is
    ''' stored in _emls and _ids even when the check failed.
    ''' </summary>
    Private Function GetFTPData(ByRef ErrMsg As String) As Tuple(Of Integer, Integer)
        Try
            Dim retVal As Tuple(Of Integer, Integer)
            Dim iE, iID As Integer
            Dim sw As New Stopwatch
            sw.Start()

            Dim ForcedUpdateList As List(Of String) = Nothing
            Dim BannedIDs As List(Of String) = Nothing

            Dim eml As String = ""
            ' Opens a client with the default 10000 ms timeout if none exists yet.
            If _ftp Is Nothing Then OpenFTP()

            Dim grabSucc_E As Boolean = False
            Dim grabSucc_ID As Boolean = False

            For iE = 0 To 2
                Try
                    ForcedUpdateList = _ftp.GetFileNames("trialusr", "log")
                    If ForcedUpdateList.Count > 0 AndAlso ForcedUpdateList.Contains("a.log") AndAlso ForcedUpdateList.Contains("z.log") Then
                        grabSucc_E = True
                        Exit For
                    End If
                Catch ex As Exception
                    eml = ex.Message
                    grabSucc_E = False
                End Try
            Next

            For iID = 0 To 2
                Try
                    BannedIDs = _ftp.GetFileNames("trialid", "log")
                    If BannedIDs.Count > 0 AndAlso BannedIDs.Contains("a.log") AndAlso BannedIDs.Contains("z.log") Then
                        grabSucc_ID = True
                        Exit For
                    End If
                Catch ex As Exception
                    eml = ex.Message
                    grabSucc_ID = False
                End Try
            Next

            sw.Stop()
            Dim ms As Integer = CInt(sw.Elapsed.TotalMilliseconds)

            If Not grabSucc_E AndAlso Not grabSucc_ID Then 'Both need to have at least one good test.
                ErrMsg = "Unable to get files from Server0"
            ElseIf Not grabSucc_E AndAlso grabSucc_ID Then
                ErrMsg = "Unable to get files from Server1"
            ElseIf grabSucc_E AndAlso Not grabSucc_ID Then
                ErrMsg = "Unable to get files from Server2"
            End If
            ' The last exception message from either loop is appended to the error text.
            If eml <> "" Then ErrMsg &= ":" & eml
            _emls = ForcedUpdateList
            _ids = BannedIDs
            retVal = New Tuple(Of Integer, Integer)(iE, iID)
            Return retVal
        Catch ex As Exception
            ErrMsg = ex.Message
            ContactErrorPage("trial_req_getftp")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends to the status box. The Background-priority Invoke makes the dispatcher handle
    ''' pending work first, so the text is drawn while the UI thread stays busy inside Submit.
    ''' </summary>
    Private Sub StatusUpdate(Text As String, LineFeed As Boolean)
        Try
            Me.scrollStatus.ScrollToEnd()
            Me.txtStatus.Text &= Text
            If LineFeed Then Me.txtStatus.Text &= vbNewLine

            System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background,
                New Action(Function() Me.txtStatus.Text = Me.txtStatus.Text))
            Return
        Catch ex As Exception
            ContactErrorPage("trial_req_status")
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Active submit path. It gathers hashes, tests the network but carries on if that fails, opens
    ''' FTP, loads the ban list, attempts UploadUserInfo and then posts email, names, ID hash and IP
    ''' to the web form. A failed post is retried up to nine times, one second apart, and then a
    ''' backup record is left on FTP. HasErrors tells the caller to write the trace log; _stat
    ''' drives the final message.
    ''' </summary>
    Private Sub Submit(ByRef HasErrors As Boolean)
        Dim IP As String
        Try
            ' The IP lookup runs first and is reused for the post and the backup record. A failure
            ' only substitutes "null".
            IP = GetIPAddress()
        Catch ex As Exception
            IP = "null"
            'Continue
        End Try
        HasErrors = False

        Try
            StatusUpdate("Gathering Data...", False)
            statStr &= "Gather:"
            Try
                _eml = txtemail1.Text
                _fName = txtFName.Text
                ' GenerateUserHash returns Nothing for an address without exactly one "@", and
                ' ToUpper then throws into the Fail1 branch, which ends the attempt.
                _emailHash = GenerateUserHash(_eml).ToUpper
                _emailLog = _emailHash & ".log"
                _idHash = GenerateComputerIDHash(True).ToUpper
                _idLog = _idHash & ".log"
                StatusUpdate(" Done", True)
                statStr &= "OK1"
            Catch ex As Exception
                _stat = Status.Unknown
                StatusUpdate(" Fail", True)
                statStr &= "Fail1"
                HasErrors = True
                System.Threading.Thread.Sleep(2000)
                Exit Sub
            End Try

            StatusUpdate("Checking Network...", False)
            statStr &= vbNewLine & "Network:"
            Dim PingDurations(4) As Integer
            Dim HasAvailSignal As Boolean
            Dim netEx As Exception = Nothing
            If Not CheckNetworkAvailability(PingDurations, HasAvailSignal, netEx) Then
                StatusUpdate(" Fail", True)
                If Not HasAvailSignal Then
                    StatusUpdate("No Internet Connection available", True)
                    statStr &= "Fail2_NoInt"
                Else
                    If netEx IsNot Nothing Then
                        StatusUpdate("Exception: " & netEx.Message, True)
                        statStr &= "Fail2_Ex_" & netEx.Message.Replace(" ", "")
                    Else
                        Dim mean, i, tot As Integer
                        tot = 0
                        For i = 0 To PingDurations.Length - 1
                            tot += PingDurations(i)
                        Next
                        ' Integer mean over all five slots, including rounds left at 0 because no
                        ' adapter was up. For example, 300, 0, 0, 0 and 0 ms give 60.
                        mean = tot \ PingDurations.Length
                        StatusUpdate("Average Ping duration: " & CStr(mean), True)
                    End If
                End If
                StatusUpdate("Will attempt to continue...", True)
                _stat = Status.NetworkErr
                HasErrors = True
            End If

            StatusUpdate(" Done", True)
            statStr &= "OK2"

            Try
                ' Timeout is twice the time the network test took, with OpenFTP's 2000 ms floor.
                OpenFTP(_nAccessTimeOut * 2)
                StatusUpdate("Contacting Server...", False)
                statStr &= vbNewLine & "Server:"
            Catch ex As Exception
                StatusUpdate("Error opening transfer protocol...", True)
            End Try
            Dim banFail As Boolean = False
            statStr &= "Ban:"
            ' banFail is True only when list text was actually downloaded. An empty or missing
            ' list is logged as Fail4, but the attempt continues.
            _banned = GetBannedEmails("http://www.vendorsite.example/instep/emailexcl.txt", banFail)
            If Not banFail Then
                StatusUpdate(" Failed", True)
                StatusUpdate("Skipping (May cause issues)", True)
                statStr &= "Fail4"
                HasErrors = True
                System.Threading.Thread.Sleep(2000)
                'Other tests will work, no need to quit.
            End If

            '---------------------------------------------------------
            UploadUserInfo()
            StatusUpdate(" Done", True)
            statStr &= "OK4"
            ' A fixed True, so this path always goes on to the web post and the Fail5 branch below
            ' never runs.
            Const ValidationPassed As Boolean = True

            If Not ValidationPassed Then
                GiveFeedbackToUser()
                StatusUpdate(" Fail", True)
                HasErrors = True
                statStr &= "Fail5"
            Else
                statStr &= "OK5"

                Dim DT As New List(Of String)
                Dim VAL As New List(Of String)

                Try
                    DT.Add("usreml") : VAL.Add(_eml)
                    DT.Add("usrfrst") : VAL.Add(_fName)
                    DT.Add("usrlst") : VAL.Add(_lName)
                    DT.Add("hash") : VAL.Add(_idHash)
                    DT.Add("ip") : VAL.Add(IP)
                Catch ex As Exception
                    StatusUpdate("Unable to Parse data", True)
                    _stat = Status.Unknown
                    GiveFeedbackToUser()
                    Exit Sub
                End Try
                Dim uploaded As Boolean = False
                StatusUpdate("Sending Email...", False)
                statStr &= vbNewLine & "Send:"
                ' Counts as sent only when the server answers 200 and the final URL after
                ' redirects is the confirmation page given as the last argument.
                uploaded = PostToPHP("http://www.vendorsite.example/instep/trialLicSender.php", DT, VAL, "http://www.vendorsite.example/instep/instep_trial_lic.htm")
                If uploaded Then
                    StatusUpdate(" Done", True)
                    statStr &= "OK6-1"
                    _success = True
                    _stat = Status.Ok
                End If
                Dim i As Integer
                If Not uploaded Then
                    StatusUpdate("", True)
                    ' After a failed first post, up to nine retries are made with one-second
                    ' pauses. If all fail, i ends at 10.
                    For i = 1 To 9
                        System.Threading.Thread.Sleep(1000)
                        StatusUpdate("Retry... (" & i.ToString & " of 9", False)
                        uploaded = PostToPHP("http://www.vendorsite.example/instep/trialLicSender.php", DT, VAL, "http://www.vendorsite.example/instep/instep_trial_lic.htm")
                        If uploaded Then Exit For
                    Next
                End If
                If uploaded Then
                    statStr &= "OK6-" & i.ToString
                Else
                    statStr &= "Fail6"
                    HasErrors = True
                End If

                Dim rS As System.Net.FtpStatusCode
                ' When every post failed, the cleaned user record is saved to "trialfail" as
                ' "<email hash>_FAIL.log" and the status becomes PHPFail. The upload result is not
                ' checked.
                If Not uploaded Then
                    'Save backup file
                    _fName = CorrectStringEntries(Me.txtFName.Text)
                    _lName = CorrectStringEntries(Me.txtLName.Text)
                    _city = CorrectStringEntries(Me.txtCity.Text)
                    _country = CorrectStringEntries(Me.txtCountry.Text)
                    Dim usrInfo As String = _fName & "," & _lName & "," & _city & "," & _country & "," & IP
                    _ftp.TryUpload(usrInfo, _emailHash & "_FAIL.log", "trialfail", rS)
                    StatusUpdate(" Fail", True)
                    HasErrors = True
                    _stat = Status.PHPFail
                Else
                    StatusUpdate(" Done", True)
                    _success = True
                    _stat = Status.Ok
                End If

                GiveFeedbackToUser()
            End If
        Catch ex As Exception
            ContactErrorPage("trial_req_submit")
        End Try
    End Sub
    ''' <summary>
    ''' Stricter path that uses the FTP listings: network, listing or ban-list failure each end the
    ''' attempt. ValidateUser then checks duplicates and bans and writes the user records before the
    ''' web post. If every post fails, both records are deleted again, so a later attempt is not
    ''' rejected as a duplicate.
    ''' </summary>
    Private Sub SubmitFPTBased(ByRef HasErrors As Boolean)
        HasErrors = False

        Try
            StatusUpdate("Gathering Data...", False)
            statStr &= "Gather:"
            Try
                _eml = txtemail1.Text
                _fName = txtFName.Text
                _emailHash = GenerateUserHash(_eml).ToUpper
                _emailLog = _emailHash & ".log"
                _idHash = GenerateComputerIDHash(True).ToUpper
                _idLog = _idHash & ".log"
                StatusUpdate(" Done", True)
                statStr &= "OK1"
            Catch ex As Exception
                _stat = Status.Unknown
                StatusUpdate(" Fail", True)
                statStr &= "Fail1"
                HasErrors = True
                System.Threading.Thread.Sleep(2000)
                Exit Sub
            End Try

            StatusUpdate("Checking Network...", False)
            statStr &= vbNewLine & "Network:"
            Dim PingDurations(4) As Integer
            Dim HasAvailSignal As Boolean
            Dim netEx As Exception = Nothing
            If Not CheckNetworkAvailability(PingDurations, HasAvailSignal, netEx) Then
                StatusUpdate(" Fail", True)
                If Not HasAvailSignal Then
                    StatusUpdate("No Internet Connection available", True)
                    statStr &= "Fail2_NoInt"
                Else
                    If netEx IsNot Nothing Then
                        StatusUpdate("Exception: " & netEx.Message, True)
                        statStr &= "Fail2_Ex_" & netEx.Message.Replace(" ", "")
                    Else
                        Dim mean, i, tot As Integer
                        tot = 0
                        For i = 0 To PingDurations.Length - 1
                            tot += PingDurations(i)
                        Next
                        mean = tot \ PingDurations.Length
                        StatusUpdate("Average Ping duration: " & CStr(mean), True)
                    End If
                End If
                _stat = Status.NetworkErr
                HasErrors = True
                GiveFeedbackToUser()
                Exit Sub
            End If

            StatusUpdate(" Done", True)
            statStr &= "OK2"

            OpenFTP(_nAccessTimeOut * 2)
            StatusUpdate("Contacting Server...", False)
            statStr &= vbNewLine & "Server:"
            Dim eml As String = ""
            Dim FTData As Tuple(Of Integer, Integer) = GetFTPData(eml)
            ' An index of 3 means GetFTPData used all three attempts for that folder without
            ' getting a good listing.
            If FTData.Item1 > 2 OrElse FTData.Item2 > 2 Then
                StatusUpdate(" Fail", True)
                StatusUpdate(eml, True)
                statStr &= "Fail3"
                HasErrors = True
                _stat = Status.FTPErr
                GiveFeedbackToUser()
                Exit Sub
            Else
                statStr &= "OK3"
            End If
            Dim banFail As Boolean = False
            statStr &= "Ban:"
            _banned = GetBannedEmails("http://www.vendorsite.example/instep/emailexcl.txt", banFail)
            ' Unlike Submit, a ban list that did not load ends the attempt with no message box,
            ' and _stat is left as it was.
            If Not banFail Then
                StatusUpdate(" Failed", True)
                statStr &= "Fail4"
                HasErrors = True
                System.Threading.Thread.Sleep(2000)
                Exit Sub
            End If

            '---------------------------------------------------------
            StatusUpdate(" Done", True)
            statStr &= "OK4"
            StatusUpdate("Validating Request...", False)
            statStr &= vbNewLine & "Validate:"
            Dim ValidationPassed As Boolean = ValidateUser()
            ' This one address is let through even when ValidateUser rejected it.
            If _eml = "tester@mail.example" Then ValidationPassed = True

            If Not ValidationPassed Then
                GiveFeedbackToUser()
                StatusUpdate(" Fail", True)
                HasErrors = True
                statStr &= "Fail5"
            Else
                StatusUpdate(" Done", True)
                statStr &= "OK5"

                Dim DT As New List(Of String)
                Dim VAL As New List(Of String)

                Try
                    DT.Add("usreml") : VAL.Add(_eml)
                    DT.Add("usrfrst") : VAL.Add(_fName)
                    DT.Add("usrlst") : VAL.Add(_lName)
                Catch ex As Exception
                    StatusUpdate("Unable to Parse data", True)
                    _stat = Status.Unknown
                    GiveFeedbackToUser()
                    Exit Sub
                End Try
                Dim uploaded As Boolean = False
                StatusUpdate("Sending Email...", False)
                statStr &= vbNewLine & "Send:"
                uploaded = PostToPHP("http://www.vendorsite.example/instep/trialLicSender.php", DT, VAL, "http://www.vendorsite.example/instep/instep_trial_lic.htm")
                If uploaded Then
                    StatusUpdate(" Done", True)
                    statStr &= "OK6-1"
                    _success = True
                    _stat = Status.Ok
                End If
                Dim i As Integer
                If Not uploaded Then
                    StatusUpdate("", True)
                    For i = 1 To 9
                        StatusUpdate("Retry... (" & i.ToString & " of 9", False)
                        uploaded = PostToPHP("http://www.vendorsite.example/instep/trialLicSender.php", DT, VAL, "http://www.vendorsite.example/instep/instep_trial_lic.htm")
                        If uploaded Then Exit For
                    Next
                End If
                If uploaded Then
                    statStr &= "OK6-" & i.ToString
                Else
                    statStr &= "Fail6"
                    HasErrors = True
                End If

                Dim rS As System.Net.FtpStatusCode
                If Not uploaded Then
                    ' Undoes the records ValidateUser wrote, under the same hash names and
                    ' folders. The delete results are ignored.
                    _ftp.TryDeleteFile(_emailHash & ".log", "trialusr", rS)
                    _ftp.TryDeleteFile(_idHash & ".log", "trialid", rS)
                    StatusUpdate(" Fail", True)
                    HasErrors = True
                    _stat = Status.PHPFail
                Else
                    StatusUpdate(" Done", True)
                    _success = True
                    _stat = Status.Ok
                End If

                GiveFeedbackToUser()
            End If
        Catch ex As Exception
            ContactErrorPage("trial_req_submit")
        End Try
    End Sub
    ''' <summary>
    ''' Builds a URL-encoded body of name=value pairs taken in step, for example
    ''' "usreml=a%40b.c&amp;usrfrst=Ann". ParameterValue needs at least as many items as
    ''' ParameterName. The body is sent as ASCII in a form POST. True needs a 200 status and a final
    ''' response URI exactly equal to CheckTargetLoc. Any exception gives False and reports an error
    ''' tag.
    ''' </summary>
    Private Function PostToPHP(Host As String, ParameterName As List(Of String), ParameterValue As List(Of String), CheckTargetLoc As String) As Boolean
        Try
            Dim encoding As New System.Text.ASCIIEncoding

            Dim postData As String = ""
            Dim i As Integer

            For i = 0 To ParameterName.Count - 1
                If i > 0 Then postData &= "&"
                postData &= WebUtility.UrlEncode(ParameterName(i)) & "=" & WebUtility.UrlEncode(ParameterValue(i))
            Next i
            Dim data As Byte() = encoding.GetBytes(postData)

            Dim responseObject As WebResponse = Nothing

            Dim request As HttpWebRequest = CType(WebRequest.Create(Host), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = data.Length
            Dim streamWriter As Stream = request.GetRequestStream
            streamWriter.Write(data, 0, data.Length)

            Try
                ' Timeout is set before GetResponse, which waits up to 4000 ms for the answer.
                request.Timeout = 4000
                responseObject = request.GetResponse
                streamWriter.Close()
                streamWriter = Nothing
            Catch ex As Exception
                If streamWriter IsNot Nothing Then
                    Try
                        streamWriter.Close()
                        streamWriter = Nothing
                    Catch ex1 As Exception

                    End Try
                End If
            End Try

            ' ResponseUri is the address after any redirects, so a server that forwards to the
            ' confirmation page on success is what makes this return True.
            If responseObject IsNot Nothing Then
                Dim responseUri As String = CType(responseObject, HttpWebResponse).ResponseUri.AbsoluteUri
                If CType(responseObject, HttpWebResponse).StatusCode = HttpStatusCode.OK AndAlso responseUri = CheckTargetLoc Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ContactErrorPage("trial_req_submitphp")
            Return False
        End Try
    End Function
    Private Function GenerateUserHash(UserName As String) As String
        Try
            UserName = UserName.ToLower
            UserName = UserName.Replace(" ", "")

            Dim tmp() As String = UserName.Split(New String() {"@"}, StringSplitOptions.RemoveEmptyEntries)
            If tmp.Length <> 2 Then
                Return Nothing
            End If

            Dim i As Integer, bfr As String = ""
            For i = 0 To tmp(0).Length - 1
                bfr &= CharacterToHex(Mid(tmp(0), i + 1, 1))
            Next
            Dim bfr2 As String = ""
            For i = 0 To tmp(1).Length - 1
                bfr2 &= CharacterToHex(Mid(tmp(1), i + 1, 1))
            Next

            Return (bfr & "FF" & bfr2).ToLower
        Catch ex As Exception
            ContactErrorPage("trial_req_usrhash")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Takes the licensing library's machine code for this computer, pads it with NUL characters to
    ''' at least 23, and keeps the first 22 characters. With AsHex each of those 22 ASCII bytes
    ''' becomes two hex digits, giving 44 characters, and padding shows as "00". Without AsHex the
    ''' 22 characters are returned as they are.
    ''' </summary>
    Private Function GenerateComputerIDHash(Optional AsHex As Boolean = False) As String
        Try
            Dim ID As String = New LogicNP.CryptoLicensing.CryptoLicense().GetLocalMachineCodeAsString.ToString
            Dim retVal As String = ""
            ID = ID.PadRight(23, Chr(0))
            If AsHex Then
                Dim b As Byte() = System.Text.Encoding.ASCII.GetBytes(Mid(ID, 1, 22))
                For i = 0 To 21
                    Dim bfr As String = Hex(b(i))
                    If bfr.Length = 1 Then bfr = "0" & bfr
                    retVal &= bfr
                Next
            Else
                retVal = Mid(ID, 1, 22)
            End If
            Return retVal
        Catch ex As Exception
            ContactErrorPage("trial_req_idhash")
            Return Nothing
        End Try
    End Function

    Private Function GetIPAddress() As String
        Try
            Dim ipMan As New modWeb.IP_Data
            Dim ips As String = "0.0.0.0"

            If ipMan.TryGetIPAddress("http://bot.whatismyipaddress.com", ips) Then
                Return ips
            End If
            Return "999.999.999.999"
        Catch ex As Exception
            ContactErrorPage("trial_req_getip")
            Return "111.222.333.444" 'Continue
        End Try
    End Function
    ''' <summary>
    ''' Two-digit upper-case hex of the character's ANSI code, for example "a" gives "61". Codes
    ''' above 255 are clamped, so they all become "FF".
    ''' </summary>
    Private Function CharacterToHex(Character As String) As String
        Dim retStr As String = Hex(CByte(Math.Min(Asc(Character), 255)))
        If retStr.Length = 1 Then retStr = "0" & retStr
        Return retStr
    End Function
    ''' <summary>
    ''' Same clamp as the other overload, with optional lower-casing first, but without
    ''' zero-padding. For example, a line feed gives "A" here and "0A" from the string overload.
    ''' </summary>
    Private Function CharacterToHex(Character As Char, ToLower As Boolean) As String
        Dim val As Integer
        If ToLower Then
            val = Asc(CStr(Character).ToLower)
        Else
            val = Asc(CStr(Character))
        End If
        Return Hex(CByte(Math.Min(val, 255)))
    End Function
    ''' <summary>
    ''' Replaces commas with ";" so the text cannot add fields to a comma-separated record. Any
    ''' character outside codes 48 to 122 ("0" to "z") becomes "*" plus its hex code, for example
    ''' "New York" gives "New*20York". Codes below 17 get an extra "0". The result is cut to 64
    ''' characters.
    ''' </summary>
    Private Function CorrectStringEntries(Entry As String) As String
        Dim bfr As String = Entry.Replace(",", ";")
        Dim retStr As String = ""
        For i = 0 To bfr.Length - 1
            Dim val As Integer = Asc(Mid(bfr, i + 1, 1))
            If val < 48 OrElse val > 122 Then
                If val < 17 Then
                    retStr &= "*0" & Hex(val)
                Else
                    retStr &= "*" & Hex(val)
                End If
            Else
                retStr &= Mid(bfr, i + 1, 1)
            End If
        Next
        If retStr.Length > 64 Then retStr = Mid(retStr, 1, 64)
        Return retStr
    End Function
    ''' <summary>
    ''' Starts a background STA thread that downloads the error page named by the tag. The page text
    ''' is discarded, so the request itself is the report. Any failure is ignored, and the UI never
    ''' waits for it.
    ''' </summary>
    Private Sub ContactErrorPage(ErrorString As String)
        Try
            Dim th As New System.Threading.Thread(Sub(ByVal L)
                                                      CheckErrorHTML(L)
                                                  End Sub)
            th.SetApartmentState(System.Threading.ApartmentState.STA)
            th.IsBackground = True
            th.Start(ErrorString)
        Catch ex As Exception
        End Try
    End Sub
    Private Function CheckErrorHTML(Location As Object) As String
        Dim retstr As String = ""
        Try
            Dim Loc As String = Location.ToString
            Loc.Replace(" ", "")
            retstr = GetHTMLStringData(Loc)
        Catch ex As Exception

        End Try
        Return retstr
    End Function
    ''' <summary>
    ''' Builds the page address from the tag plus ".html" and downloads it, decoding the text as
    ''' Windows-1252. Exceptions pass to the caller, where CheckErrorHTML swallows them.
    ''' </summary>
    Function GetHTMLStringData(ErrorString As Object) As String
        Dim src As String = "http://www.vendorsite.example/instep/_err/" & CStr(ErrorString) & ".html"
        Dim w As New WebClient()
        w.Encoding = System.Text.Encoding.GetEncoding("Windows-1252")
        Return w.DownloadString(src)
    End Function

    ''' <summary>
    ''' Runs the first email check once on load, so an empty form starts with the first box
    ''' highlighted and Submit disabled.
    ''' </summary>
    Private Sub windowTrialRequest_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            Email1TextUpdated(txtemail1, Nothing)
        Catch ex As Exception

        End Try
    End Sub
End Class
