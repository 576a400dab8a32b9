Option Compare Text

Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports System.Text

Partial Public Class windowTrialRequest
#Region "Constants"
    ''' <summary>
    ''' Address used by both the asynchronous lookup in GetIPAsync and the synchronous fallback in
    ''' GetIPAddress; its response text is taken as the public IP exactly as returned.
    ''' </summary>
    Private Const IP_BOT_ADDRESS = "http://bot.whatismyipaddress.com"
#End Region

#Region "Private Enums"
    ''' <summary>
    ''' Outcome written by Submit and GetKeyDirect and read by GiveFeedbackToUser, which picks the
    ''' message and the numeric code that goes into the support email.
    ''' </summary>
    Private Enum Status As Integer
        OK = 0
        GeneralFail = 1
        NetworkFail = 2
        KeyRequestFail = 3
        PHPSubmitFail = 4
    End Enum
#End Region

#Region "Private Fields"
    Private _fName As String = ""
    Private _lName As String = ""
    Private _eml As String = ""
    ''' <summary>
    ''' These start as "Null", but Submit overwrites them with the text box contents and turns empty
    ''' input into "_".
    ''' </summary>
    Private _city As String = "Null"
    Private _country As String = "Null"
    Private _idHash As String = ""
    ''' <summary>
    ''' _ip has no initializer, so it stays Nothing until GetIPAsyncComplete gets a non-empty reply
    ''' or the Loaded handler's catch sets it. VB string comparison treats Nothing as equal to "",
    ''' so Submit then replaces it with "_".
    ''' </summary>
    Private _ip As String
    ''' <summary>
    ''' Holds the downloaded license key. An empty value means no key, and SubmitData reports
    ''' success only when this is non-empty.
    ''' </summary>
    Private _key As String = ""

    ''' <summary>
    ''' Defaults to Status.OK (0). It is assigned only on failure paths and nothing here resets it,
    ''' so a status set during one attempt is still present on the next.
    ''' </summary>
    Private _stat As Status
    Private _success As Boolean = False
    ''' <summary>
    ''' Diagnostic trail that Submit and GetKeyDirect append to, for example "keyLen0key2L5key3L0"
    ''' when the first key fetch returns nothing. SubmitData writes it to trial_err.log when Submit
    ''' flags an error.
    ''' </summary>
    Private statStr As String = ""
    ''' <summary>
    ''' Ten-second guard for the asynchronous IP lookup; its Tick handler cancels the download.
    ''' </summary>
    Private dlTimer As DispatcherTimer
    ''' <summary>
    ''' WebClient of the pending IP lookup. GetIPAsyncComplete sets it to Nothing after a successful
    ''' reply, so a later Tick has nothing to cancel.
    ''' </summary>
    Private _wc As WebClient
    ''' <summary>
    ''' Cached result of the asynchronous lookup; GetIPAddress checks it before doing a synchronous
    ''' lookup.
    ''' </summary>
    Private _ipAddress As String = ""
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' True only when SubmitData saw no error flag and ended with a non-empty key. Callers read it
    ''' after the dialog closes.
    ''' </summary>
    Public ReadOnly Property RequestOK() As Boolean
        Get
            Return _success
        End Get
    End Property

    Public ReadOnly Property RequestKey() As String
        Get
            Return _key
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Builds the UI without starting a lookup here; the Loaded handler starts one when the window
    ''' loads.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Starts the IP lookup even when initWindow is False. If the window is later shown, the Loaded
    ''' handler starts another lookup, which replaces _wc and dlTimer.
    ''' </summary>
    Public Sub New(ByVal initWindow As Boolean)
        If initWindow = True Then
            InitializeComponent()
        End If

        GetIPAsync()
    End Sub

    ''' <summary>
    ''' Lets callers skip both UI initialization and the IP lookup, for example to use GetKeyDirect
    ''' or GenerateComputerIDHash without showing the window.
    ''' </summary>
    Public Sub New(ByVal initWindow As Boolean, ByVal getIP As Boolean)
        If initWindow = True Then
            InitializeComponent()
        End If

        If getIP = True Then
            GetIPAsync()
        End If
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Leaves RequestOK False so the caller sees the request as abandoned.
    ''' </summary>
    Private Sub CloseWithoutSending() Handles btnCancel.Click
        _success = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs the whole request synchronously on the UI thread. It disables the button, shows
    ''' "Processing", calls Submit, logs any error, restores the button, and closes only on success.
    ''' </summary>
    Private Sub SubmitData() Handles btnSubmit.Click
        Try
            ' FnName and FnPt record the current function and step, so an error report submitted
            ' from a catch shows how far execution got.
            AppErrs.FnName = "trialRequest"

            btnSubmit.IsEnabled = False
            Dim _oldCont As String = btnSubmit.Content.ToString
            btnSubmit.Content = "Processing"
            Dim _HasError As Boolean
            AppErrs.FnPt = 10
            Try
                ' Dispatches a no-op at Background priority and waits for it. This lets pending
                ' higher-priority work, such as rendering the "Processing" label, run before the
                ' blocking network calls begin.
                Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New Action(Function() btnSubmit.Content.ToString = btnSubmit.Content.ToString))
            Catch ex As Exception
                ContactErrorPage("trial_req_status")
            End Try

            AppErrs.FnPt = 20
            ' Submit sets _HasError through ByRef. It becomes True only when reading the form
            ' fields throws.
            Submit(_HasError)

            AppErrs.FnPt = 100
            If _HasError = True Then
                ' The log path is AppPath joined directly to the file name, so AppPath must end
                ' with a separator. The file is overwritten on every error.
                Dim _ofs As New System.IO.StreamWriter(AppInfo.AppPath & "trial_err.log")
                _ofs.WriteLine(statStr)
                _ofs.Close()
                _ofs.Dispose()
                _success = False
            Else
                ' Without an error flag, success still requires a key. GiveFeedbackToUser empties
                ' _key when the user cancels activation, which keeps this False.
                If Not _key = "" Then
                    _success = True
                Else
                    _success = False
                End If
            End If

            AppErrs.FnPt = 200
            btnSubmit.Content = _oldCont
            btnSubmit.IsEnabled = True
            ' On failure the window stays open with the button re-enabled, so the user can retry.
            If _success = True Then Me.Close()
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
        End Try
    End Sub

    Private Sub FAQ_Clicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Opens the configured location with the shell's default handler.
        Process.Start(AppInfo.FAQsLocation)
    End Sub

    Private Sub FAQ_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblFaqs.MouseEnter
        ' MouseLeave sets the cursor back to Nothing, which restores the inherited cursor.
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

    Private Sub support_Clicked(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        Try
            ' Exceptions from launching the link are swallowed, so a missing handler does not
            ' disturb the dialog.
            Process.Start(e.Uri.AbsoluteUri)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps _stat to a message box. For failure states, answering Yes opens a pre-filled support
    ''' email. For OK and PHPSubmitFail, it shows the issue notice and clears _key if the user
    ''' cancels.
    ''' </summary>
    Private Sub GiveFeedbackToUser()
        Dim _msgRes As MsgBoxResult = MsgBoxResult.No
        Dim _FailCode As Integer = -1

        ' Each case sets a distinct code, which the email later embeds.
        Select Case _stat
            Case Status.GeneralFail
                _FailCode = 11
                _msgRes = MsgBox("A general/unknown error occured." & vbCrLf &
                                 "Contact Support?", MsgBoxStyle.YesNo, "License request failed")
            Case Status.KeyRequestFail
                _FailCode = 12
                _msgRes = MsgBox("Requesting the license key failed. This is likely due to a network error. Please try again or contact Support." & vbCrLf &
                                 "Create and send email to support?", MsgBoxStyle.YesNo, "License request failed")
            Case Status.NetworkFail
                _FailCode = 14
                _msgRes = MsgBox("The network appears to be unable to contact the server. Please try again later or report the issue." & vbCrLf &
                                 "Create and send email to support?", MsgBoxStyle.YesNo, "Network Error detected")
            ' OK and PHPSubmitFail differ only in their code. No email follows from this branch,
            ' because _msgRes keeps its initial No.
            Case Status.PHPSubmitFail, Status.OK
                If _stat = Status.OK Then
                    _FailCode = 17
                Else
                    _FailCode = 13
                End If
                Dim _m As MsgBoxResult = MsgBox("A trial license key has been successfully downloaded and will now be activated." & vbCrLf &
                                                "The key will be valid for for 5 days with a session limit of 30 minutes." & vbCrLf &
                                                "Click OK to continue or CANCEL to do this later.", MsgBoxStyle.OkCancel, "License Issued")
                ' Clearing the key makes SubmitData treat the attempt as unsuccessful. RequestOK
                ' stays False and the window stays open.
                If _m = MsgBoxResult.Cancel Then
                    _key = ""
                    Return
                End If
            Case Else
                _FailCode = 18
                _msgRes = MsgBox("An unknown error was detected." & vbCrLf &
                                 "If this issue persists, please contact support" & vbCrLf &
                                 "Create and send email to support?", MsgBoxStyle.YesNo, "Unknown Error")
        End Select

        If _msgRes = MsgBoxResult.Yes Then
            Dim _ck As String
            Dim _cu As String
            ' An address without exactly one non-empty part on each side of "@" makes
            ' GenerateUserHash return Nothing, so ToUpper throws. Fixed placeholder strings are
            ' then used so the email can still be built.
            Try
                Dim _tuh As String = GenerateUserHash(txtemail1.Text).ToUpper
                _idHash = GenerateComputerIDHash(True).ToUpper()
                _ck = _idHash
                _cu = _tuh
            Catch ex As Exception
                _ck = "AABB"
                _cu = "1122"
            End Try

            Dim _mlM As String = ""
            Dim _mlSb As String = "Trial-Request-Failure"
            ' Percent-encoded CR LF, which produces line breaks inside the mailto body.
            Dim _bR As String = "%0D%0A"
            ' For example, _FailCode 14 yields the first body line "RequestFail@0149".
            _mlM &= "RequestFail" & "@" & "0" & _FailCode.ToString & "9"
            _mlM &= _bR & _ck
            _mlM &= _bR & _cu & _bR & " "
            _mlM &= _bR & "Please provide additional information or details such as error messages encountered:"
            Try
                ' Launches the default mail handler with the subject and body passed in the query
                ' string.
                Process.Start("mailto:" & AppInfo.SupportEmail & "?subject=" & _mlSb & "&body=" & _mlM)
            Catch ex As Exception
                MsgBox(AppLang.Trans("Unable to open email editor, please do so manually"))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Performs the same key download and server notification as Submit, but takes the posted
    ''' fields from the caller's dictionary and needs no form. It returns the key, and shows
    ''' feedback only on the retry path.
    ''' </summary>
    Public Function GetKeyDirect(ByVal Params As Dictionary(Of String, String)) As String
        AppErrs.FnName = "trialDirectSubmitFunc"
        Try
            Try
                AppErrs.FnPt = 1000
                ' An exception here is reported and leaves _key empty, which sends execution into
                ' the retry block below.
                _key = GetHTMLData("http://www.vendor.example/instep/trial23x.txt")

                AppErrs.FnPt = 2000
                statStr &= "keyLen" & Len(_key)

                AppErrs.FnPt = 3000
            Catch ex As Exception
                AppErrs.ErrEx = ex
                AppErrs.SubmitCurrentErrAsync()
                statStr &= "keyNull"
                _stat = Status.KeyRequestFail
                _key = ""
            End Try

            ' Retry path. The version file acts as a connectivity check, setting NetworkFail when
            ' it is empty, and then the key is fetched again. Whatever the retry yields, this path
            ' shows feedback and returns "". Exceptions here reach the outer catch.
            If _key = "" Then
                AppErrs.FnPt = 5001
                _key = GetHTMLData("http://www.vendor.example/instep/version.txt")

                AppErrs.FnPt = 5002
                statStr &= "key2L" & Len(_key)

                AppErrs.FnPt = 5003
                If _key = "" Then
                    _stat = Status.NetworkFail
                End If

                AppErrs.FnPt = 5004
                _key = GetHTMLData("http://www.vendor.example/instep/trial23x.txt")

                AppErrs.FnPt = 5005
                statStr &= "key3L" & Len(_key)

                AppErrs.FnPt = 5006
                If _key = "" Then
                    _stat = Status.KeyRequestFail
                End If

                AppErrs.FnPt = 5007
                GiveFeedbackToUser()
                Return ""
            End If

            statStr &= "OK5"

            Dim _uns As New List(Of String)
            Dim _uvs As New List(Of String)

            Try
                AppErrs.FnPt = 7000

                ' Dictionary order becomes the order of the posted fields. Keys are used as form
                ' names without escaping; only values are escaped in PostToPHP.
                For Each pp In Params
                    _uns.Add(pp.Key)
                    _uvs.Add(pp.Value)
                Next

                AppErrs.FnPt = 7001
            Catch ex As Exception
                AppErrs.ErrEx = ex
                AppErrs.SubmitCurrentErrAsync()
                _stat = Status.GeneralFail
            End Try

            statStr &= "OK6"
            AppErrs.FnPt = 8000
            ' The POST result is recorded only in statStr and FnPt; the key is returned whether or
            ' not the notification succeeded.
            Dim _re As Boolean = PostToPHP("http://www.vendor.example/instep/trialnotify.php", _uns, _uvs, "http://www.vendor.example/instep/instep_trial_lic.htm")

            ' Adds 1000 when the post succeeded, so 8001 becomes 9001 and error reports can
            ' distinguish the two outcomes.
            AppErrs.FnPt = 8001 + CInt(IIf(_re, 1000, 0))

            statStr &= "OK7_" & _re.ToString
            AppErrs.FnPt = 8002 + CInt(IIf(_re, 1000, 0))

            AppErrs.FnPt = 8003 + CInt(IIf(_re, 1000, 0))
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            statStr &= "FAIL"
            statStr &= "0"
        End Try

        Return _key
    End Function

    ''' <summary>
    ''' Reads the form, fetches the key with one retry, posts the user details, and then shows
    ''' feedback. HasErrors is set only when reading the form fails; other failures are recorded in
    ''' _stat and statStr.
    ''' </summary>
    Private Sub Submit(ByRef HasErrors As Boolean)
        HasErrors = False
        AppErrs.FnName = "trialSubmitFunc"
        Try
            Try
                AppErrs.FnPt = 1
                _eml = txtemail1.Text

                AppErrs.FnPt = 2
                _fName = txtFName.Text
                AppErrs.FnPt = 3
                _lName = txtLName.Text
                AppErrs.FnPt = 4
                _city = txtCity.Text
                AppErrs.FnPt = 5
                _country = txtCountry.Text

                AppErrs.FnPt = 6
                ' Each empty value gets the placeholder "_", so every posted field carries a
                ' non-empty value.
                If _eml = "" Then _eml = "_"
                If _fName = "" Then _fName = "_"
                If _lName = "" Then _lName = "_"
                If _city = "" Then _city = "_"
                If _country = "" Then _country = "_"
                If _ip = "" Then _ip = "_"
                If _idHash = "" Then _idHash = "_"
            Catch ex As Exception
                AppErrs.ErrEx = ex
                AppErrs.SubmitCurrentErrAsync()
                _stat = Status.GeneralFail
                statStr &= "Fail1"
                HasErrors = True
                ' Blocks the calling thread for two seconds before returning with the error flag
                ' set.
                System.Threading.Thread.Sleep(2000)
                Exit Sub
            End Try

            Try
                AppErrs.FnPt = 1000
                _key = GetHTMLData("http://www.vendor.example/instep/trial23x.txt")

                AppErrs.FnPt = 2000
                statStr &= "keyLen" & Len(_key)

                AppErrs.FnPt = 3000
            Catch ex As Exception
                AppErrs.ErrEx = ex
                AppErrs.SubmitCurrentErrAsync()
                statStr &= "keyNull"
                _stat = Status.KeyRequestFail
                _key = ""
            End Try

            ' Same retry as in GetKeyDirect. Exit Sub skips posting the user details and leaves
            ' HasErrors False, so SubmitData decides success from _key alone.
            If _key = "" Then
                AppErrs.FnPt = 5001
                _key = GetHTMLData("http://www.vendor.example/instep/version.txt")

                AppErrs.FnPt = 5002
                statStr &= "key2L" & Len(_key)

                AppErrs.FnPt = 5003
                If _key = "" Then
                    _stat = Status.NetworkFail
                End If

                AppErrs.FnPt = 5004
                _key = GetHTMLData("http://www.vendor.example/instep/trial23x.txt")

                AppErrs.FnPt = 5005
                statStr &= "key3L" & Len(_key)

                AppErrs.FnPt = 5006
                If _key = "" Then
                    _stat = Status.KeyRequestFail
                End If

                AppErrs.FnPt = 5007
                GiveFeedbackToUser()
                Exit Sub
            End If

            statStr &= "OK5"

            Dim _uns As New List(Of String)
            Dim _uvs As New List(Of String)

            Try
                AppErrs.FnPt = 7000

                ' Names and values are paired by index. PostToPHP relies on both lists having the
                ' same length and order.
                _uns.Add("usreml")
                _uvs.Add(_eml)
                _uns.Add("usrfrst")
                _uvs.Add(_fName)
                _uns.Add("usrlst")
                _uvs.Add(_lName)
                _uns.Add("hash")
                _uvs.Add(_idHash)
                _uns.Add("ip")
                _uvs.Add(_ip)
                _uns.Add("country")
                _uvs.Add(_country)
                _uns.Add("city")
                _uvs.Add(_city)

                AppErrs.FnPt = 7001
            Catch ex As Exception
                AppErrs.ErrEx = ex
                AppErrs.SubmitCurrentErrAsync()
                _stat = Status.GeneralFail
            End Try

            statStr &= "OK6"
            AppErrs.FnPt = 8000
            Dim _re As Boolean = PostToPHP("http://www.vendor.example/instep/trialnotify.php", _uns, _uvs, "http://www.vendor.example/instep/instep_trial_lic.htm")

            AppErrs.FnPt = 8001 + CInt(IIf(_re, 1000, 0))

            statStr &= "OK7_" & _re.ToString
            AppErrs.FnPt = 8002 + CInt(IIf(_re, 1000, 0))

            ' Runs whatever _re was. _stat holds whatever earlier steps left, OK when nothing
            ' failed, so the issued notice can appear even when the post returned False.
            GiveFeedbackToUser()

            AppErrs.FnPt = 8003 + CInt(IIf(_re, 1000, 0))
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            statStr &= "FAIL"
            ' Requests a server-side error page on a background thread; its content is not used
            ' here.
            ContactErrorPage("trial_req_submit")
            statStr &= "0"
        End Try
    End Sub

    ''' <summary>
    ''' Builds a url-encoded form body and POSTs it. It returns True only when the status is 200 and
    ''' the response URI, which follows redirects by default, equals CheckTargetLoc exactly.
    ''' </summary>
    Private Function PostToPHP(ByVal Host As String, ByVal ParameterName As List(Of String), ByVal ParameterValue As List(Of String),
                               ByVal CheckTargetLoc As String) As Boolean
        Try
            ' ASCII is enough for values after EscapeDataString. Any non-ASCII character in a name
            ' would be encoded as "?".
            Dim _en As Encoding = New ASCIIEncoding
            Dim _pss As String = ""
            For _tp = 0 To ParameterName.Count - 1 Step 1
                If _tp > 0 Then
                    _pss &= "&"
                End If

                ' For example, names {"usrfrst","city"} and values {"Ann","San Jose"} give
                ' "usrfrst=Ann&city=San%20Jose". A Nothing value is sent as empty.
                _pss &= ParameterName(_tp) & "=" & Uri.EscapeDataString(If(ParameterValue(_tp), ""))
            Next

            Dim _en1() As Byte = _en.GetBytes(_pss)
            Dim _respt As WebResponse = Nothing

            Dim _rq As HttpWebRequest = WebRequest.Create(Host)

            _rq.Method = "POST"
            _rq.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength must equal the number of bytes written to the request stream.
            _rq.ContentLength = _en1.Length

            Dim strm As Stream = _rq.GetRequestStream()
            strm.Write(_en1, 0, _en1.Length)

            Try
                ' Set after the request stream was opened, so the 10-second limit governs the
                ' GetResponse wait. GetRequestStream above used the default timeout.
                _rq.Timeout = 10000
                _respt = _rq.GetResponse()

                strm.Close()
                strm = Nothing
            Catch ex As Exception
                If strm IsNot Nothing Then
                    Try
                        strm.Close()
                        strm = Nothing
                    Catch ex2 As Exception
                    End Try
                End If
            End Try

            If _respt IsNot Nothing Then
                Dim _resp As HttpWebResponse = _respt
                Dim _u As String = _resp.ResponseUri.AbsoluteUri

                ' For example, a 200 reply that lands on CheckTargetLoc gives True; a 200 reply
                ' from any other page gives False.
                If _resp.StatusCode = HttpStatusCode.OK AndAlso (_u = CheckTargetLoc) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ContactErrorPage("trial_req_submitphp")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Synchronous download decoded as Windows-1252. Exceptions propagate, which is how Submit's
    ''' try blocks detect a failed fetch.
    ''' </summary>
    Public Function GetHTMLData(ByVal Location As String) As String
        Dim l As String = Location
        Dim wc As New WebClient()
        wc.Encoding = System.Text.Encoding.GetEncoding("Windows-1252")

        Return wc.DownloadString(l)
    End Function

    Private Function GenerateUserHash(ByVal UserName As String) As String
        Try
            UserName = UserName.ToLower()
            UserName = UserName.Replace(" ", "")
            Dim _spvs() As String = UserName.Split(New String() {"@"}, StringSplitOptions.RemoveEmptyEntries)
            ' RemoveEmptyEntries lets "a@@b" pass as two parts, while "a@b@c" and "@b" return
            ' Nothing.
            If _spvs.Length <> 2 Then Return Nothing

            Dim _i As Integer

            Dim _user1 As String = ""
            For _i = 0 To _spvs(0).Length - 1
                _user1 &= CharacterToHex(Mid(_spvs(0), _i + 1, 1))
            Next

            Dim _user2 As String = ""
            For _i = 0 To _spvs(1).Length - 1
                _user2 &= CharacterToHex(Mid(_spvs(1), _i + 1, 1))
            Next

            Return (_user1 & "FF" & _user2).ToLower
        Catch ex As Exception
            ContactErrorPage("trial_req_usrhash")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes the licensing library's local machine code, pads it with null characters to 23, and
    ''' keeps the first 22 characters. With AsHex it returns 44 hex digits of those ASCII bytes; for
    ''' example, a code "AB" yields "4142" followed by forty zeros.
    ''' </summary>
    Public Function GenerateComputerIDHash(Optional ByVal AsHex As Boolean = False) As String
        Try
            Dim _hSt As String = New LogicNP.CryptoLicensing.CryptoLicense().GetLocalMachineCodeAsString.ToString
            Dim _re As String = ""
            ' Padding guarantees that Mid and the 22-byte loop below never run past the end of a
            ' short code.
            _hSt = _hSt.PadRight(23, vbNullChar)

            If AsHex = True Then
                Dim _vs() As Byte = Text.ASCIIEncoding.ASCII.GetBytes(Mid(_hSt, 1, 22))
                For _i As Integer = 0 To 21
                    Dim _hx As String = Hex(_vs(_i))
                    If _hx.Length = 1 Then
                        _hx = "0" & _hx
                    End If

                    _re &= _hx
                Next
            Else
                _re = Mid(_hSt, 1, 22)
            End If

            Return _re
        Catch ex As Exception
            ContactErrorPage("trial_req_idhash")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts a non-blocking download and a 10-second timer that cancels it. Calling this again
    ''' replaces _wc and dlTimer, while handlers attached to the earlier objects remain.
    ''' </summary>
    Private Sub GetIPAsync()
        _wc = New WebClient()
        _wc.Encoding = System.Text.Encoding.GetEncoding("Windows-1252")
        AddHandler _wc.DownloadStringCompleted, AddressOf GetIPAsyncComplete

        dlTimer = New DispatcherTimer()
        dlTimer.Interval = New TimeSpan(0, 0, 10)
        AddHandler dlTimer.Tick, AddressOf CancelGetIPAsync
        dlTimer.Start()

        _wc.DownloadStringAsync(New Uri(IP_BOT_ADDRESS))
    End Sub

    Private Sub GetIPAsyncComplete(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs)
        ' On cancellation or error, _ip keeps its previous value.
        If e.Cancelled = True OrElse e.Error IsNot Nothing Then
            dlTimer.Stop()
            Return
        End If

        Dim _rs As String = e.Result

        ' The reply is stored verbatim, without trimming or validation, in both fields.
        If _rs <> "" Then
            _ipAddress = _rs
            _ip = _ipAddress
        End If

        _wc = Nothing
        dlTimer.Stop()
    End Sub

    Private Sub CancelGetIPAsync(sender As Object, e As EventArgs)
        ' Stopping the timer first means each lookup is cancelled at most once.
        dlTimer.Stop()

        If _wc IsNot Nothing Then
            _wc.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached asynchronous result if there is one. Otherwise it looks up the IP
    ''' synchronously through modWeb.IP_Data, returning fixed strings when the lookup reports
    ''' failure or throws.
    ''' </summary>
    Public Function GetIPAddress() As String
        Try
            If _ipAddress = "" Then
                Dim _wb As New modWeb.IP_Data
                ' This local shadows the field _ip, so a synchronous result is not cached in the
                ' field.
                Dim _ip As String = "0.0.0.0"
                If _wb.TryGetIPAddress(IP_BOT_ADDRESS, _ip) = True Then
                    Return _ip
                Else
                    Return "999.999.999.999"
                End If
            Else
                Return _ipAddress
            End If
        Catch ex As Exception
            Return "123.123.123.123"
        End Try
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Asc gives the ANSI code of a single character, capped at 255, returned as two upper-case hex
    ''' digits; "." becomes "2E". Callers pass one-character strings from Mid.
    ''' </summary>
    Private Function CharacterToHex(ByVal Character As String) As String
        Dim _i As Byte = Math.Min(Asc(Character), 255)
        Dim _ho As String = Hex(_i)
        If _ho.Length = 1 Then
            _ho = "0" & _ho
        End If

        Return _ho
    End Function

    ''' <summary>
    ''' Unlike the overload above, this one does not zero-pad: a tab (9) gives "9". It can
    ''' lower-case the character first.
    ''' </summary>
    Private Function CharacterToHex(ByVal Character As Char, ByVal ToLower As Boolean) As String
        Dim _i As Integer

        If ToLower Then
            _i = Asc(CStr(Character).ToLower())
        Else
            _i = Asc(CStr(Character))
        End If

        Return Hex(CByte(Math.Min(_i, 255)))
    End Function

    ''' <summary>
    ''' Replaces commas with semicolons, then escapes every character whose code lies outside
    ''' 48..122 as "*" plus hex, adding a "0" for codes below &amp;H11; a tab becomes "*09" and a
    ''' space "*20". The result is cut to 64 characters.
    ''' </summary>
    Private Function CorrectStringEntries(ByVal Entry As String) As String
        Dim _res As String = Entry.Replace(",", ";")

        Dim _ep As String = ""
        Dim _k As Integer
        For _k = 0 To _res.Length - 1 Step 1
            Dim _kp As Integer = Asc(Mid(_res, _k + 1, 1))
            If (_kp < 48 OrElse _kp > 122) Then
                If _kp < &H11 Then
                    _ep &= "*0" & Hex(_kp)
                Else
                    _ep &= "*" & Hex(_kp)
                End If
            Else
                _ep &= Mid(_res, _k + 1, 1)
            End If
        Next

        If _ep.Length > 64 Then
            _ep = Mid(_ep, 1, 64)
        End If

        Return _ep
    End Function

    ''' <summary>
    ''' Runs the fetch on a background STA thread so the caller is not blocked. IsBackground keeps
    ''' the thread from holding the process open, and start failures are swallowed.
    ''' </summary>
    Private Sub ContactErrorPage(ByVal ErrorString As String)
        Try
            Dim _ct As New System.Threading.Thread(Sub(a1)
                                                CheckErrorHTML(a1)
                                            End Sub)
            _ct.SetApartmentState(System.Threading.ApartmentState.STA)
            _ct.IsBackground = True
            _ct.Start(ErrorString)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the page text, or "" when the download fails; ContactErrorPage ignores this value.
    ''' </summary>
    Private Function CheckErrorHTML(ByVal Location As Object) As String
        Dim _retS As String = ""
        Try
            Dim _pLoc As String = Location.ToString()
            _pLoc.Replace(" ", "")

            _retS = GetHTMLStringData(_pLoc)
        Catch ex As Exception
        End Try

        Return _retS
    End Function

    ''' <summary>
    ''' Builds the page address by appending the error name and ".html" to a fixed error folder; the
    ''' result is returned without further processing.
    ''' </summary>
    Public Function GetHTMLStringData(ByVal ErrorString As Object) As String
        Dim l As String = "http://www.vendor.example/instep/_err/" & CStr(ErrorString) & ".html"
        Dim wc As New WebClient()
        wc.Encoding = System.Text.Encoding.GetEncoding("Windows-1252")

        Return wc.DownloadString(l)
    End Function

    ''' <summary>
    ''' Shows a wait cursor while the lookup starts and the machine hash is computed. The lookup
    ''' finishes later, so _ip can still be unset when the user submits.
    ''' </summary>
    Private Sub windowTrialRequest_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Cursor = System.Windows.Input.Cursors.Wait

        Try
            GetIPAsync()
        Catch ex As Exception
            _ip = "null"
        End Try

        Try
            ' GenerateComputerIDHash returns Nothing on failure, so ToUpper throws and the catch
            ' stores "null".
            _idHash = GenerateComputerIDHash(True).ToUpper()
        Catch ex As Exception
            _idHash = "null"
        End Try

        'END BUSY OPERATION
        Me.Cursor = Nothing
    End Sub

#End Region
End Class
