Option Compare Text

''' <summary>
''' Groups the nested types that work with the Onshape service: the OAuth login, the billing and
''' license checks, the HTTP request helper, the JSON wrapper, and the user and document models.
''' Several of them read the constants below.
''' </summary>
Public Class OnshapeData

#Region "Constants"
    ''' <summary>
    ''' Base address for every relative API folder. OnshapeRequest prepends it to paths that start
    ''' with "/", so it carries no trailing slash.
    ''' </summary>
    Public Const SERVER_PATH As String = "https://cad.onshape.com"
    ''' <summary>
    ''' Token endpoint root: RefreshTokens and GetTokens both append TOKEN_ADDRESS to it. AuthPath
    ''' spells out its authorization address in full instead of using this constant.
    ''' </summary>
    Public Const OAUTH_PATH As String = "https://oauth.onshape.com"
    ''' <summary>
    ''' Sent as client_id in the authorization URL and in both token requests; getAppInfo also uses
    ''' it to build the billing plans path.
    ''' </summary>
    Public Const CLIENT_ID As String = "YOUR_CLIENT_ID"
    ''' <summary>
    ''' Private to the outer class but reachable from the nested OAuth class, which sends it
    ''' URL-encoded in the form body of both token requests.
    ''' </summary>
    Private Const CLIENT_SECRET As String = "YOUR_CLIENT_SECRET"
#End Region

#Region "OAuth Implementation"
    ''' <summary>
    ''' Implement OAuth for Onshape
    ''' </summary>
    Public Class OnshapeOAuth
#Region "Constants"
        ''' <summary>
        ''' Loopback redirect address, which must agree in three places: the redirect_uri of the
        ''' authorization URL, the redirect_uri of the code exchange (OAuth requires the two to
        ''' match), and the HttpListener prefix built in Listen.
        ''' </summary>
        Private Const SERVER_URI As String = "http://localhost:9326"
        Private Const AUTH_ADDRESS As String = "/oauth/authorize"
        Private Const TOKEN_ADDRESS As String = "/oauth/token"
#End Region

#Region "Privates"
        ''' <summary>
        ''' Backing fields for the public properties. Every access goes through SyncLock oLocker
        ''' because DoAuthentication may run on tWorker while another thread reads Status or the
        ''' tokens.
        ''' </summary>
        Private strAuthCode As String
        Private strAccToken As String
        Private strRefToken As String
        ''' <summary>
        ''' Invoked only when IsLogging is True; the parameterless constructor leaves it Nothing.
        ''' </summary>
        Private LogWriter As Action(Of String)
        Private ooasStatus As OnshapeOAuthStatus
        Private IsLogging As Boolean
        ''' <summary>
        ''' Set only by AuthenticateThreading. In blocking mode it stays Nothing, which is the case
        ''' Abort reports as having no active thread.
        ''' </summary>
        Private tWorker As Threading.Thread
        Private oLocker As Object

#End Region

#Region "Class Methods and Properties"

#Region "Shared Stored AuthToken"
        ''' <summary>
        ''' Shared cache holding one access token for all callers of OAuthKey, separate from any
        ''' instance's own AccessToken. The empty initial value forces a browser login on the first
        ''' read; the date starts at type initialization.
        ''' </summary>
        Private Shared _oAuthKey As String = ""
        Private Shared _oAuthKeyDate As Date = Now
        ''' <summary>
        ''' Collects log lines from the shared logins only. It is cleared before each new login, so
        ''' it holds just the latest attempt.
        ''' </summary>
        Private Shared _oAuthLogMsg As New List(Of String)

        Private Shared Sub WriteLogItem(msg As String)
            _oAuthLogMsg.Add(msg)
        End Sub

        ''' <summary>
        ''' Reading this can block for a full browser login. Example: a key stored at minute 0 is
        ''' returned unchanged at minute 50, but at minute 51 the age test passes and GetKey logs in
        ''' again. The setter replaces the key without touching the date, so the age test still uses
        ''' the previous timestamp.
        ''' </summary>
        Public Shared Property OAuthKey() As String
            Get
                If _oAuthKey = "" Then GetKey()
                If (Now - _oAuthKeyDate).TotalMinutes > 50 Then
                    GetKey()
                    _oAuthKeyDate = Now
                End If
                Return _oAuthKey
            End Get
            Set(value As String)
                _oAuthKey = value
            End Set
        End Property

        ''' <summary>
        ''' Both branches run the same blocking login through a new logging instance; the second
        ''' branch runs only when the cached key is older than 50 minutes. If the login fails,
        ''' AccessToken is "", so the cache stays empty and the next read tries again, though the
        ''' date is still reset to Now.
        ''' </summary>
        Private Shared Sub GetKey()
            If _oAuthKey = "" Then
                _oAuthLogMsg.Clear()
                Dim lgWrt = New Action(Of String)(AddressOf WriteLogItem)
                Dim oAuth = New OnshapeOAuth(lgWrt)
                oAuth.AuthenticateBlocking()
                _oAuthKey = oAuth.AccessToken
                _oAuthKeyDate = Now
            Else
                If (Now - _oAuthKeyDate).TotalMinutes > 50 Then
                    _oAuthLogMsg.Clear()
                    Dim lgWrt = New Action(Of String)(AddressOf WriteLogItem)
                    Dim oAuth = New OnshapeOAuth(lgWrt)
                    oAuth.AuthenticateBlocking()
                    _oAuthKey = oAuth.AccessToken
                    _oAuthKeyDate = Now
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writing an older date expires the cache: a date 60 minutes back makes the next OAuthKey
        ''' read log in again and makes HasKey False.
        ''' </summary>
        Public Shared Property KeyDate() As Date
            Get
                Return _oAuthKeyDate
            End Get

            Set(value As Date)
                _oAuthKeyDate = value
            End Set
        End Property

        ''' <summary>
        ''' Applies the same emptiness and 50-minute tests as OAuthKey but never starts a login, so
        ''' callers can check for a usable key without a browser opening.
        ''' </summary>
        Public Shared ReadOnly Property HasKey As Boolean
            Get
                If _oAuthKey = "" Then Return False
                If (Now - _oAuthKeyDate).TotalMinutes > 50 Then Return False
                Return True
            End Get
        End Property
#End Region

#Region "Auth Path and Form"
        ''' <summary>
        ''' The browser is sent here. With response_type=code the service redirects to SERVER_URI
        ''' with ?code=... after sign-in, which is what Listen waits for. Values are URL-encoded so
        ''' reserved characters in the id or redirect cannot break the query.
        ''' </summary>
        Private ReadOnly Property AuthPath() As String
            Get
                Return "https://oauth.onshape.com/oauth/authorize?response_type=code" +
                       "&client_id=" + Web.HttpUtility.UrlEncode(CLIENT_ID) +
                       "&redirect_uri=" + Web.HttpUtility.UrlEncode(SERVER_URI)
            End Get
        End Property

        ''' <summary>
        ''' Form body for exchanging the code. It reads AuthCode when evaluated, so it must be built
        ''' only after Listen has stored the code, which is when GetTokens uses it.
        ''' </summary>
        Private ReadOnly Property FormAuthReq() As String
            Get
                Return "code=" + Web.HttpUtility.UrlEncode(AuthCode) +
                        "&client_id=" + Web.HttpUtility.UrlEncode(CLIENT_ID) +
                        "&client_secret=" + Web.HttpUtility.UrlEncode(CLIENT_SECRET) +
                        "&grant_type=authorization_code" +
                        "&redirect_uri=" + Web.HttpUtility.UrlEncode(SERVER_URI)
            End Get
        End Property
#End Region

#Region "Token Properties"
        ''' <summary>
        ''' The private setters mean only this class changes the tokens. AuthCode is written by
        ''' GeneralConstructor, Listen and BackGroundAbort.
        ''' </summary>
        Public Property AuthCode As String
            Get
                SyncLock oLocker
                    Return strAuthCode
                End SyncLock
            End Get
            Private Set(ByVal value As String)
                SyncLock oLocker
                    strAuthCode = value
                End SyncLock
            End Set
        End Property

        Public Property AccessToken As String
            Get
                SyncLock oLocker
                    Return strAccToken
                End SyncLock
            End Get
            Private Set(ByVal value As String)
                SyncLock oLocker
                    strAccToken = value
                End SyncLock
            End Set
        End Property

        Public Property RefreshToken As String
            Get
                SyncLock oLocker
                    Return strRefToken
                End SyncLock
            End Get
            Private Set(ByVal value As String)
                SyncLock oLocker
                    strRefToken = value
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' DoAuthentication moves this from Initialized to IsAuthenticating, then to Authenticated
        ''' or Error; a failed RefreshTokens can also set Error. A threaded caller polls it to learn
        ''' when AuthenticateThreading has finished.
        ''' </summary>
        Public Property Status() As OnshapeOAuthStatus
            Get
                SyncLock oLocker
                    Return ooasStatus
                End SyncLock
            End Get
            Private Set(value As OnshapeOAuthStatus)
                SyncLock oLocker
                    ooasStatus = value
                End SyncLock
            End Set
        End Property
#End Region

#End Region

#Region "Class Functions"

#Region "Add Log Entries"
        ''' <summary>
        ''' The guard keeps the parameterless constructor usable: LogWriter is Nothing there, and
        ''' invoking it would throw.
        ''' </summary>
        Private Sub AddLogEntry(ByVal strEntry As String)
            If IsLogging Then LogWriter.Invoke(strEntry)
        End Sub
#End Region

#Region "Constructor"

        Public Sub New()
            IsLogging = False
            GeneralConstructor()
        End Sub

        Public Sub New(LogMethod As Action(Of String))
            LogWriter = LogMethod
            IsLogging = True
            GeneralConstructor()
        End Sub

        ''' <summary>
        ''' oLocker must be created first. Each of the following property setters does SyncLock
        ''' oLocker, and SyncLock on Nothing throws.
        ''' </summary>
        Private Sub GeneralConstructor()
            oLocker = New Object
            AuthCode = ""
            AccessToken = ""
            RefreshToken = ""
            Status = OnshapeOAuthStatus.Initialized
        End Sub

#End Region

#Region "Public Authentication and Methods"

#Region "Authenticate (Threading)"
        ''' <summary>
        ''' Start the authentication process as a thread
        ''' </summary>
        Public Sub AuthenticateThreading()
            ' Returns at once while DoAuthentication runs on tWorker; the caller learns the
            ' outcome from Status. The thread reference is kept for Abort.
            tWorker = New Threading.Thread(AddressOf DoAuthentication)
            tWorker.Start()
        End Sub
#End Region

#Region "Authenticate (Blocking)"
        ''' <summary>
        ''' Start the authentication process, in the current thread (blocking, and will not return until authentication process is complete)
        ''' </summary>
        Public Sub AuthenticateBlocking()
            ' Runs the whole browser-and-listener sequence on the calling thread. GetKey relies on
            ' this so that AccessToken is ready when the call returns.
            DoAuthentication()
        End Sub
#End Region

#Region "Abort"
        ''' <summary>
        ''' If a thread was setup and is running, destroy the thread
        ''' </summary>
        Public Sub Abort()
            ' Has effect only after AuthenticateThreading; otherwise it just logs that no thread
            ' exists.
            If tWorker IsNot Nothing Then
                AddLogEntry("Aborting thread")
                tWorker.Abort()
            Else
                AddLogEntry("No active thread to abort")
            End If
        End Sub
#End Region

#Region "Refresh Tokens"
        ''' <summary>
        ''' Trades the stored refresh token for new tokens. Each token is replaced only if the
        ''' response contains it, so a response without refresh_token keeps the old one. Success
        ''' leaves Status untouched; any failure sets Error. The shared OAuthKey cache is not
        ''' updated.
        ''' </summary>
        Public Sub RefreshTokens()
            Try
                AddLogEntry("Sending request to refresh tokens...")
                Dim wq = Net.WebRequest.Create(OAUTH_PATH + TOKEN_ADDRESS)
                wq.Method = "POST"
                wq.ContentType = "application/x-www-form-urlencoded"

                ' The form body must be written and the writer closed before GetResponse, which
                ' sends the request.
                Dim wr = New IO.StreamWriter(wq.GetRequestStream)
                wr.Write("grant_type=refresh_token" +
                         "&refresh_token=" + Web.HttpUtility.UrlEncode(RefreshToken) +
                         "&client_id=" + Web.HttpUtility.UrlEncode(CLIENT_ID) +
                         "&client_secret=" + Web.HttpUtility.UrlEncode(CLIENT_SECRET))
                wr.Flush()
                wr.Close()

                AddLogEntry("Request sent...waiting for response...")
                Dim wp = wq.GetResponse()
                AddLogEntry("Processing response...")
                Dim io = New IO.StreamReader(wp.GetResponseStream)
                Dim sResp = io.ReadToEnd()
                io.Close()

                ' A JSON response that is not an object makes the TryCast return Nothing. The
                ' TryGetValue call then throws NullReferenceException, which the Catch below turns
                ' into Status Error.
                Dim s = New Serializer(sResp)
                Dim d As Generic.Dictionary(Of String, Object)

                d = TryCast(s.JSONData, Generic.Dictionary(Of String, Object))
                Dim o As Object = Nothing

                If d.TryGetValue("access_token", o) Then
                    AccessToken = o.ToString
                End If

                If d.TryGetValue("refresh_token", o) Then
                    RefreshToken = o.ToString
                End If

                ' Only the presence of each token is logged, never its value.
                AddLogEntry("Access Token: " + If(String.IsNullOrEmpty(AccessToken), "(none)", "(received)"))
                AddLogEntry("Refresh Token: " + If(String.IsNullOrEmpty(RefreshToken), "(none)", "(received)"))

            Catch ex As Exception
                Status = OnshapeOAuthStatus.Error
                AddLogEntry("Error occured in GetTokens: " + ex.ToString)
            End Try
        End Sub
#End Region

#End Region

#Region "Main Authentication Thread"
        ''' <summary>
        ''' Authentication thread
        ''' </summary>
        Private Sub DoAuthentication()
            ' Order matters: the browser is opened on AuthPath, Listen blocks until the redirect
            ' arrives or the 30-second timer closes the listener, and only then does GetTokens
            ' exchange the code.
            Status = OnshapeOAuthStatus.IsAuthenticating
            Dim p As New Process
            ' Using a URL as FileName relies on the shell opening it in the default browser
            ' (UseShellExecute defaults to True on .NET Framework).
            p.StartInfo.FileName = AuthPath
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            p.Start()
            AddLogEntry("Browser opened...")
            Listen()
            ' Close frees this Process object only; the browser window stays open.
            p.Close()
            GetTokens()
            ' Success needs both checks. Example: a timeout sets isAborted, GetTokens returns
            ' without sending a request, AccessToken stays "", and Status becomes Error even
            ' though no earlier step set it.
            If Status <> OnshapeOAuthStatus.Error AndAlso Not String.IsNullOrEmpty(AccessToken) Then
                Status = OnshapeOAuthStatus.Authenticated
                AddLogEntry("Authentication completed...")
            Else
                Status = OnshapeOAuthStatus.Error
            End If
        End Sub
#End Region

#Region "Listener"
        Private hlListener As Net.HttpListener
        ''' <summary>
        ''' Set by ListenExpire; once it is True, Listen skips GetContext and GetTokens skips the
        ''' exchange. It is never cleared, so an instance that timed out cannot authenticate again.
        ''' </summary>
        Private isAborted As Boolean = False
        ''' <summary>
        ''' Timeout timer for the wait in Listen; it is disposed when a request arrives or when it
        ''' fires.
        ''' </summary>
        Private listenerRegTimer As Threading.Timer
#Region "Listener Runs Out"
        ''' <summary>
        ''' Runs on a BackgroundWorker thread. Closing the listener makes the GetContext call
        ''' blocked in Listen throw HttpListenerException, which Listen treats as "no request";
        ''' Abort is the fallback if Close throws. The code is cleared and the message box shown
        ''' only when one of the two calls succeeded.
        ''' </summary>
        Private Sub BackGroundAbort(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
            Dim wasAborted As Boolean = False
            Try
                hlListener.Close()
                wasAborted = True
            Catch ex As Exception
                Try
                    hlListener.Abort()
                    wasAborted = True
                Catch ex1 As Exception
                End Try
            End Try
            If wasAborted Then
                AuthCode = ""
                MsgBox("Onshape Request Timed out", MsgBoxStyle.Critical)
            End If
        End Sub

        ''' <summary>
        ''' Timer callback on a thread-pool thread. It marks the instance aborted, disposes the
        ''' timer so the 90-second period never fires, and hands the listener shutdown to a
        ''' background worker.
        ''' </summary>
        Private Sub ListenExpire(state As Object)
            isAborted = True
            Try
                listenerRegTimer.Dispose()
            Catch ex As Exception
                listenerRegTimer = Nothing
            End Try
            Dim bgrnd As New System.ComponentModel.BackgroundWorker
            AddHandler bgrnd.DoWork, AddressOf BackGroundAbort
            bgrnd.RunWorkerAsync()
        End Sub

#End Region
        ''' <summary>
        ''' Shared across instances: it is True between Start and Stop of a listener in any
        ''' instance, so a second concurrent login finds it set.
        ''' </summary>
        Private Shared listenerActive As Boolean = False
        ''' <summary>
        ''' Listen for response
        ''' </summary>
        Private Sub Listen()
            Try
                ' Due time 30000 ms and period 90000 ms. If no browser redirect arrives within 30
                ' seconds, ListenExpire fires once and disposes the timer.
                Dim callback As New Threading.TimerCallback(AddressOf ListenExpire)
                listenerRegTimer = New Threading.Timer(callback, Nothing, 30000, 90000)
                AddLogEntry("Starting listener...")
                ' Any listener left from an earlier call on this instance is stopped first,
                ' because two started listeners cannot register the same prefix.
                If hlListener IsNot Nothing Then
                    hlListener.Stop()
                    hlListener = Nothing
                End If
                hlListener = New Net.HttpListener()

                ' HttpListener requires each prefix to end with "/", so one is appended to the
                ' loopback address.
                hlListener.Prefixes.Add(SERVER_URI + "/")
                hlListener.IgnoreWriteExceptions = False
                If listenerActive Then hlListener.Stop()
                listenerActive = True
                hlListener.Start()
                AddLogEntry("Listener started...")
                Dim ctx As Net.HttpListenerContext = Nothing
                Try
                    ' GetContext blocks until one request arrives. The isAborted test avoids
                    ' waiting when the timer has already fired.
                    If Not isAborted Then ctx = hlListener.GetContext()
                Catch exHttp As Net.HttpListenerException
                    ctx = Nothing
                Catch ex As Exception
                    Throw
                End Try
                ' No request means a timeout or closure. AuthCode keeps "" and the method returns
                ' without an error, leaving the failure to DoAuthentication's AccessToken check.
                If ctx Is Nothing Then Exit Sub
                ' Disposing the timer here stops it from closing the listener after the request
                ' has been handled.
                listenerRegTimer.Dispose()
                AddLogEntry("Listener received request...sending response...")
                Dim req = ctx.Request
                Dim resp = ctx.Response
                ' Builds a small page confirming sign-in, with a button that calls windowClose. It
                ' is sent for every request, whether or not the query carried a code.
                Const js As String = "<script language=""javascript"" type=""text/javascript"">"
                Const jf As String = vbLf & "function windowClose() { " & vbLf &
"if (window.netscape)" & vbLf &
"  netscape.security.PrivilegeManager.enablePrivilege(""UniversalBrowserWrite"");" & vbLf &
"window.open('','_parent',''); " & vbLf &
"window.close();" & vbLf &
"}" & vbLf
                Const js1 As String = "</script>"
                Dim shtml As String = js + jf + js1
                Dim btn As String = "<input type=""button"" value=""close this window"" onclick=""windowClose();"">"

                Dim page As String = "<HTML><HEAD>" + shtml + "<TITLE>Authentication Successful</TITLE></HEAD><BODY>You are signed in. <br><br> You may now " + btn + "</BODY></HTML>"

                ' ContentLength64 must equal the UTF-8 byte count and be set before the first
                ' write to OutputStream.
                Dim buf As Byte() = System.Text.Encoding.UTF8.GetBytes(page)

                resp.ContentLength64 = buf.Length
                Dim stm As IO.Stream = resp.OutputStream
                stm.Write(buf, 0, buf.Length)

                AddLogEntry("Response sent...")

                stm.Close()

                ' Only the first request is served. Stopping the listener releases the loopback
                ' port.
                hlListener.Stop()
                AddLogEntry("Listener closed...")
                listenerActive = False

                ' QueryString returns Nothing for a missing key, so a redirect that carries an
                ' error instead of a code leaves AuthCode Nothing and logs "(none)".
                AuthCode = req.QueryString.Item("code")
                AddLogEntry("Authentication code: " + If(String.IsNullOrEmpty(AuthCode), "(none)", "(received)"))
            Catch ex As Exception
                AddLogEntry("Error occured in Listen: " + ex.ToString)
                Status = OnshapeOAuthStatus.Error
            End Try
        End Sub
#End Region

#Region "Get Token"
        ''' <summary>
        ''' Skipped entirely after a timeout. A WebException from GetResponse (the token endpoint
        ''' answering with an error status) is swallowed and reported only as "No valid response". A
        ''' parsed response fills AccessToken and RefreshToken when present.
        ''' </summary>
        Private Sub GetTokens()
            If isAborted Then Exit Sub
            Try
                AddLogEntry("Sending request for tokens...")
                Dim wq = Net.WebRequest.Create(OAUTH_PATH + TOKEN_ADDRESS)
                wq.Method = "POST"
                wq.ContentType = "application/x-www-form-urlencoded"
                Dim wr = New IO.StreamWriter(wq.GetRequestStream)
                wr.Write(FormAuthReq)
                wr.Flush()
                wr.Close()
                AddLogEntry("Request sent...waiting for response...")
                Dim wp As Net.WebResponse = Nothing

                Dim sResp As String
                Try
                    ' HttpWebRequest.GetResponse throws WebException for 4xx and 5xx statuses, so
                    ' the error body is discarded and wp stays Nothing.
                    wp = wq.GetResponse()
                Catch WebExcp As Net.WebException
                Catch ex As Exception
                End Try
                If wp Is Nothing Then
                    Status = OnshapeOAuthStatus.Error
                    AddLogEntry("No valid response received in GetTokens")
                    Exit Sub
                End If
                AddLogEntry("Processing response...")
                Dim sr = New IO.StreamReader(wp.GetResponseStream)
                sResp = sr.ReadToEnd()
                sr.Close()
                wp.Close()

                Dim s = New Serializer(sResp)

                ' Parsing works as in RefreshTokens: a non-object response makes d Nothing, and
                ' the exception from d.TryGetValue is caught below and sets Error.
                Dim d As Dictionary(Of String, Object) = TryCast(s.JSONData, Dictionary(Of String, Object))
                Dim o As Object = Nothing

                If d.TryGetValue("access_token", o) Then
                    AccessToken = o.ToString
                End If

                If d.TryGetValue("refresh_token", o) Then
                    RefreshToken = o.ToString
                End If

                AddLogEntry("Access Token: " + If(String.IsNullOrEmpty(AccessToken), "(none)", "(received)"))
                AddLogEntry("Refresh Token: " + If(String.IsNullOrEmpty(RefreshToken), "(none)", "(received)"))

            Catch ex As Exception
                Status = OnshapeOAuthStatus.Error
                AddLogEntry("Error occured in GetTokens: " + ex.ToString)
            End Try
        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' The values are given explicitly. Error is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    Public Enum OnshapeOAuthStatus
        Authenticated = 0
        [Error] = 1
        Initialized = 2
        IsAuthenticating = 3
    End Enum
#End Region

#Region "Billing"
    ''' <summary>
    ''' Reads the signed-in user's purchases and the client's plans from the service and answers
    ''' license questions from them. Both lists are fetched lazily and cached on the instance. A
    ''' Nothing cache means "not loaded or failed" and triggers another fetch on the next query.
    ''' </summary>
    Public Class OnshapeBilling
        Private _isValid As Boolean = False
        Private _hasToken As Boolean = False
        Private _token As String = ""
        Private _user As User
        ''' <summary>
        ''' Arrays of the JSON objects returned by the billing requests; non-object entries are
        ''' dropped while loading.
        ''' </summary>
        Private _appDat() As Generic.Dictionary(Of String, Object)
        Private _usrDat() As Generic.Dictionary(Of String, Object)

        ''' <summary>
        ''' With the default PerformLogin True, this reads OAuthKey, which may block for a browser
        ''' login, then loads the user and stores their default units in AppCFG. With False, nothing
        ''' happens until a property needs the data.
        ''' </summary>
        Public Sub New(Optional PerformLogin As Boolean = True)
            AppErrs.FnPt = 11
            If PerformLogin Then
                AppErrs.FnPt = 12
                _token = OnshapeOAuth.OAuthKey
                AppErrs.FnPt = 13
                If _token <> "" Then
                    ' _user is always Nothing in a fresh instance, so this branch runs whenever a
                    ' token was obtained.
                    If _user Is Nothing Then
                        AppErrs.FnPt = 14
                        _user = New User(_token)
                        AppErrs.FnPt = 15
                        If _user Is Nothing OrElse _token = "" Then
                            AppErrs.FnPt = 19
                            Exit Sub
                        End If
                        ' LoadUserDetails makes network requests. DefaultUnits falls back to "mm"
                        ' when the settings give no length unit, and that value is what gets
                        ' saved.
                        _user.LoadUserDetails()
                        AppErrs.FnPt = 16
                        AppCFG.Onshape.UserUnits = _user.DefaultUnits
                        AppErrs.FnPt = 17
                        AppCFG.Save()
                        AppErrs.FnPt = 18
                    End If
                Else
                    AppErrs.FnPt = 19999
                End If
            End If
        End Sub

        Public ReadOnly Property Token() As String
            Get
                Return _token
            End Get
        End Property

        ''' <summary>
        ''' Each read while the cache is Nothing repeats the purchases request, so a persistent
        ''' failure costs one request per read.
        ''' </summary>
        Public ReadOnly Property UserData As Dictionary(Of String, Object)()
            Get
                If _usrDat Is Nothing Then getBillingInfo()
                Return _usrDat
            End Get
        End Property

        Public ReadOnly Property AppData As Dictionary(Of String, Object)()
            Get
                If _appDat Is Nothing Then getAppInfo()
                Return _appDat
            End Get
        End Property

        ''' <summary>
        ''' Compares planName with "free" without regard to case; the first matching purchase
        ''' decides.
        ''' </summary>
        Public ReadOnly Property UserRequestsTrial As Boolean
            Get
                Return hasLicenseValue("free")
            End Get
        End Property

        Public ReadOnly Property UserRequestsFE30 As Boolean
            Get
                Return hasLicenseValue("FE30")
            End Get
        End Property

        ''' <summary>
        ''' Default property, so a billing object can be indexed by plan name: billing("pro")
        ''' returns getLicenseDuration("pro").
        ''' </summary>
        Default Public ReadOnly Property ExpiresInHours(LicenseName As String) As Long
            Get
                Return getLicenseDuration(LicenseName)
            End Get
        End Property

        Public ReadOnly Property HasBeenCancelled(LicenseName As String) As Boolean
            Get
                Return getCancelation(LicenseName)
            End Get
        End Property

        ''' <summary>
        ''' True only for a feature array that exists and is either empty or holds a single negative
        ''' value. Examples: {} gives True, {-1} gives True, {2} gives False, {-1, 3} gives False,
        ''' and Nothing gives False.
        ''' </summary>
        Public ReadOnly Property canGetTrial As Boolean
            Get
                Dim lvls() As Integer = keyLoader.CurrentLicenseFeatures()
                If lvls IsNot Nothing Then
                    If (lvls.Length = 1 AndAlso lvls(0) < 0) OrElse (lvls.Length = 0) Then
                        Return True ' There is no existing license. Can request trial
                    End If
                End If
                Return False ' A license exists, so we cannot get a trial
            End Get
        End Property

        Public ReadOnly Property IsActive(LicenseName As String) As Boolean
            Get
                Return getActive(LicenseName)
            End Get
        End Property

        ''' <summary>
        ''' Refreshes _token from the shared cache (possibly logging in), creates and loads the user
        ''' once per instance, requests the purchases list, and keeps only its object entries. Any
        ''' exception, including one caused by a non-array response, leaves _usrDat Nothing.
        ''' </summary>
        Private Sub getBillingInfo()
            Try
                Dim s As Serializer
                _token = OnshapeOAuth.OAuthKey
                If _user Is Nothing Then
                    _user = New User(_token)
                    _user.LoadUserDetails()
                    AppCFG.Onshape.UserUnits = _user.DefaultUnits
                    AppCFG.Save()
                End If
                Dim ID = _user.UserID
                Dim wb As New OnshapeRequest(_token)
                Dim cltDic As New Dictionary(Of String, String)

                ' GETMessageHeaders does not URL-encode values, so "/" and "+" are percent-encoded
                ' here by hand: the value becomes application%2Fvnd.onshape.v1%2Bjson.
                Dim headerhack As String = "application/vnd.onshape.v1+json"
                headerhack = headerhack.Replace("/", "%2F")
                headerhack = headerhack.Replace("+", "%2B")

                cltDic.Add("Accept", headerhack)

                ' A new OnshapeRequest has _level 0, so this overload prefixes SERVER_PATH and
                ' allows up to 3 levels. cltDic is passed as the params argument, which that
                ' overload appends to the address as a query string ("?Accept=...") and then
                ' clears; it is not sent as an HTTP header.
                Dim r = wb.GetRequestData("/api/accounts/purchases", 3, cltDic)
                ' GetRequestData returns Nothing on an error status, so r.ToString throws and the
                ' Catch leaves _usrDat Nothing.
                s = New Serializer(r.ToString)
                Dim jsnObj() As Object = TryCast(s.JSONData, Object())
                Dim lst = New List(Of Generic.Dictionary(Of String, Object))
                ' For Each over a Nothing array throws NullReferenceException, which the Catch
                ' handles the same way as a failed request.
                For Each itm As Object In jsnObj
                    Dim jo = TryCast(itm, Generic.Dictionary(Of String, Object))
                    If jo IsNot Nothing Then
                        lst.Add(jo)
                    End If
                Next
                If lst.Count > 0 Then
                    _usrDat = lst.ToArray
                Else
                    _usrDat = Nothing
                End If
            Catch ex As Exception
                _usrDat = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Follows the same flow as getBillingInfo but fetches the plans offered for CLIENT_ID with
        ''' GETObjectData, which takes an absolute address.
        ''' </summary>
        Private Sub getAppInfo()
            Try
                Dim s As Serializer
                _token = OnshapeOAuth.OAuthKey
                If _user Is Nothing Then
                    _user = New User(_token)
                    _user.LoadUserDetails()
                    AppCFG.Onshape.UserUnits = _user.DefaultUnits
                    AppCFG.Save()
                End If
                Dim ID = _user.UserID
                Dim wr As New OnshapeRequest(_token, "GET")
                Dim res = wr.GETObjectData(OnshapeRequest.Server + "/api/billing/plans/client/" + OnshapeData.CLIENT_ID)
                s = New Serializer(res.ToString)
                Dim jsnObj() As Object = TryCast(s.JSONData, Object())
                Dim lst = New List(Of Generic.Dictionary(Of String, Object))
                For Each itm As Object In jsnObj
                    Dim jo = TryCast(itm, Generic.Dictionary(Of String, Object))
                    If jo IsNot Nothing Then
                        lst.Add(jo)
                    End If
                Next
                If lst.Count > 0 Then
                    _appDat = lst.ToArray
                Else
                    _appDat = Nothing
                End If
            Catch ex As Exception
                _appDat = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Returns False when the purchases cannot be loaded. Entries without planName are skipped,
        ''' and both sides are lowercased before comparing.
        ''' </summary>
        Private Function hasLicenseValue(Name As String) As Boolean
            If _usrDat Is Nothing Then getBillingInfo()
            If _usrDat Is Nothing Then Return False
            Dim bln As Boolean = False
            For Each dic As Generic.Dictionary(Of String, Object) In _usrDat
                If dic.ContainsKey("planName") AndAlso dic("planName").ToString.ToLower = Name.ToLower Then
                    bln = True
                    Exit For
                End If
            Next
            Return bln
        End Function

        ''' <summary>
        ''' Get the number of hours before a limit expires. Max is 9999 if unlimited. If expired, 0 is returned
        ''' </summary>
        ''' <param name="Name"></param>
        ''' <returns></returns>
        Private Function getLicenseDuration(Name As String) As Long
            ' The first purchase whose plan name matches and that has a subscriptionEndAt key
            ' decides. A null end returns 9999. Otherwise the hours from now (UTC) to the end go
            ' through CLng, which rounds halves to even, and values in (0, 1] become 1. Examples:
            ' 0.5 h gives 1, 2.5 h gives 2, 3.5 h gives 4, and an end 5 hours past gives -5. No
            ' matching entry gives 0.
            Dim lng As Long = 0
            If _usrDat Is Nothing Then getBillingInfo()
            If _usrDat Is Nothing Then Return 0
            For Each dic As Generic.Dictionary(Of String, Object) In _usrDat
                If dic.ContainsKey("planName") AndAlso dic("planName").ToString.ToLower = Name.ToLower Then
                    If dic.ContainsKey("subscriptionEndAt") Then
                        Dim dt = dic("subscriptionEndAt")
                        If dt Is Nothing Then
                            Return 9999
                        End If
                        ' CDate parses the string value taken from the JSON; the result is
                        ' compared against the current time converted to UTC.
                        Dim tm As Date = CDate(dt)
                        Dim hrs As Double = tm.Subtract(Now.ToUniversalTime).TotalHours
                        If hrs > 0 AndAlso hrs <= 1.0 Then
                            lng = 1
                        Else
                            lng = CLng(hrs)
                        End If
                        Exit For
                    End If
                End If
            Next
            Return lng
        End Function

        ''' <summary>
        ''' Check if a paid limit has been cancelled
        ''' </summary>
        ''' <param name="Name"></param>
        ''' <returns></returns>
        Private Function getCancelation(Name As String) As Boolean
            ' Data that cannot be loaded counts as cancelled (True). The first matching purchase
            ' that has a canceledAt key decides: null gives False, a time at or before now (UTC)
            ' gives True, and a future time gives False. Matching entries without the key are
            ' passed over.
            Dim bln As Boolean = False
            If _usrDat Is Nothing Then getBillingInfo()
            If _usrDat Is Nothing Then Return True
            For Each dic As Generic.Dictionary(Of String, Object) In _usrDat
                If dic.ContainsKey("planName") AndAlso dic("planName").ToString.ToLower = Name.ToLower Then
                    If dic.ContainsKey("canceledAt") Then
                        Dim dt = dic("canceledAt")
                        If dt Is Nothing Then Exit For
                        Dim tm As Date = CDate(dt)
                        If tm.Subtract(Now.ToUniversalTime).TotalHours <= 0 Then
                            bln = True
                        End If
                        Exit For
                    End If
                End If
            Next
            Return bln
        End Function

        ''' <summary>
        ''' Data that cannot be loaded counts as active (True). A matching entry without
        ''' subscriptionEndAt sets the result to True but the loop continues. The first matching
        ''' entry with the key ends the search and sets True only for a null or future end. Example:
        ''' a "pro" entry without an end followed by a "pro" entry ending in the past gives True,
        ''' because the second entry leaves the earlier True in place.
        ''' </summary>
        Private Function getActive(Name As String) As Boolean
            Dim bln As Boolean = False
            If _usrDat Is Nothing Then getBillingInfo()
            If _usrDat Is Nothing Then Return True
            For Each dic As Generic.Dictionary(Of String, Object) In _usrDat
                If dic.ContainsKey("planName") AndAlso dic("planName").ToString.ToLower = Name.ToLower Then
                    If dic.ContainsKey("subscriptionEndAt") Then
                        Dim dt = dic("subscriptionEndAt")
                        If dt Is Nothing Then
                            bln = True
                            Exit For
                        End If
                        Dim tm As Date = CDate(dt)
                        If tm.Subtract(Now.ToUniversalTime).TotalHours > 0 Then
                            bln = True
                        End If
                        Exit For
                    Else
                        If Not dic.ContainsKey("subscriptionEndAt") Then
                            bln = True
                        End If
                    End If
                End If
            Next
            Return bln
        End Function

        ''' <summary>
        ''' Does nothing when the window is missing or closed. Otherwise the new text, either the
        ''' given text alone or the given text appended to the current StatusText, is written
        ''' through the window's indexer. Errors are ignored so status updates never interrupt
        ''' activation.
        ''' </summary>
        Private Sub UpdateStatusWnd(StatusWindow As wndStatusText, StatusText As String, Append As Boolean)
            Dim s As String = ""
            If StatusWindow Is Nothing OrElse StatusWindow.IsClosed Then
            Else
                Try
                    If Append Then
                        s = StatusWindow.StatusText
                        s += StatusText
                    Else
                        s = StatusText
                    End If
                    StatusWindow(False) = s
                    ' Invoking at Background priority lets the dispatcher process higher-priority
                    ' queued work, such as layout and rendering, before the call returns. The
                    ' window therefore shows the new text during the blocking steps that follow.
                    System.Windows.Application.Current.Dispatcher.Invoke(
                        System.Windows.Threading.DispatcherPriority.Background,
                        New Action(Function() StatusWindow.StatusText = s))

                Catch ex As Exception
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Validates a license key locally, activates it online (node-locked keys first try a
        ''' direct activation), retries failures that are not final, and on success calls
        ''' updateLicenseStatus and adjustToolbars on an open window of type f. Each rejection
        ''' writes the key log file. The return value is kL.IsFreeTrial, not a plain success flag.
        ''' </summary>
        Private Function Activate_Key(key As String) As Boolean
            Dim logpath As String = AppInfo.AppPath + "key_error.log"
            Dim i As Integer
            Dim isNLFail As Boolean = False
            Dim nodeLocked As Boolean = False
            ' Line breaks from a pasted key are removed before the length test. A key of 239
            ' characters or fewer after this is rejected without writing a log.
            key = key.Replace(vbCr, "")
            key = key.Replace(vbLf, "")
            If key.Length <= 239 Then Return False ' Key must be at least 240 chars
            ' The current level and trial state are captured before the new key is loaded, because
            ' the checks below compare the new key against them.
            Dim lvl As Integer = keyLoader.GetCurrentLicenseLevel()
            Dim wasTrial As Boolean = keyLoader.IsCurrentLicenseTrial()
            Dim kL = New keyLoader()
            kL.StoreKey = False ' Key is potentially invalid, so do not save
            kL.Key = key ' Send key
            ' A key that fails validation is recorded with a note, and the log is written before
            ' returning False.
            If kL.IsValidKey = False Then ' Key was actually bad when checked...
                kL.AddNote("KeyLengthFail")
                kL.Unload()
                kL.WriteLogFile(logpath)
                Return False
            End If
            nodeLocked = kL.IsNodeLocked
            ' A trial key is refused when the current license is already a trial, unless the new
            ' key allows a trial upgrade. As in the prerequisite check below, the candidate loader
            ' is unloaded and replaced by a fresh keyLoader(Nothing), which is loaded before the
            ' log is written.
            If kL.IsFreeTrial AndAlso wasTrial AndAlso (Not kL.AllowTrialUpgrade) Then ' Do not allow the trial to be re-used
                kL.AddNote("TrialReuse")
                MsgBox(AppLang.Trans("Trial License cannot be re-used", "."))
                kL.Unload()
                kL = Nothing
                kL = New keyLoader(Nothing)
                kL.Load()
                kL.WriteLogFile(logpath)
                Return False
            End If
            If Not kL.CheckIfValidForActivation(lvl, Nothing) Then '  Check if the level we want to activate passes correctly (i.e. FE20.5 cannot be activated before FE20.0 etc.)
                kL.AddNote("LicPreReqFail")
                MsgBox(AppLang.Trans("License pre-requisites have not been met", "."))
                kL.Unload()
                kL = Nothing
                kL = New keyLoader(Nothing)
                kL.Load()
                kL.WriteLogFile(logpath)
                Return False
            End If
            ' The status window is shown before any network step, and every later exit path closes
            ' it.
            Dim statWnd As New wndStatusText With {.WindowTitle = "Activating Key"}
            statWnd(False) = AppLang.Trans("Contacting Servers", "...")
            statWnd.Show()
            UpdateStatusWnd(statWnd, AppLang.Trans("Contacting Servers", "..."), False)
            ' Node-locked keys first try ActivateKey(True, False) and return True on success. On
            ' failure, isNLFail is set and execution continues into the online activation below.
            If nodeLocked Then ' Just activate
                UpdateStatusWnd(statWnd, AppLang.Trans("Activating Node-Locked Key", "..."), False)
                If kL.ActivateKey(True, False) Then
                    ' Activated
                    UpdateStatusWnd(statWnd, AppLang.Trans(" Done"), True)
                    MsgBox(AppLang.Trans("Activation was successful", ".") +
                           vbCrLf +
                           AppLang.Trans("Thank you for purchasing a license for InStep", "."))
                    kL.WriteLogFile(logpath)
                    statWnd.Close()
                    statWnd = Nothing
                    Return True
                Else ' Failed
                    kL.AddNote("NLFail")
                    isNLFail = True
                    UpdateStatusWnd(statWnd, AppLang.Trans(" Fail"), True)
                    kL.WriteLogFile(logpath)
                    UpdateStatusWnd(statWnd, vbCrLf + "A Log file has been written to " + vbCrLf + logpath, True)
                End If
            End If
            ' Check Ping
            Dim ping As Double = kL.PingDuration

            Dim bln As Boolean
            Try
                ' A 5-second ping to a fixed external host checks general connectivity; any
                ' exception counts as unreachable.
                bln = My.Computer.Network.Ping("www.exavault.com", 5000)
            Catch ex As Exception
                bln = False
            End Try
            Dim isBB As Boolean = False
            If isBB Then
                bln = False
                ping = 100
            End If
            ' There are three outcomes. No measured ping (-1) or an unreachable host aborts. A
            ' ping over 3000 ms asks the user whether to continue. Anything else shows " OK".
            ' Example: a ping of 3500 with a reachable host prompts the user, and answering No
            ' returns False.
            If ping = -1 OrElse (bln = False AndAlso isBB = False) Then ' Failed to hit valid dns server, so we have a bad connection
                kL.AddNote("NetworkFail1")
                UpdateStatusWnd(statWnd, vbCrLf + "Unable to contact server. Please try again or check that a valid connection is available.", True)
                MsgBox(AppLang.Trans("Failed", ". ") + AppLang.Trans("See status message for details.", "."))
                kL.Unload()
                kL.WriteLogFile(logpath)
                statWnd.Close()
                statWnd = Nothing
                Return False
            ElseIf ping > 3000 AndAlso isBB = False Then
                kL.AddNote("NetworkFail2")
                UpdateStatusWnd(statWnd, vbCrLf + "The server response is very slow (>3000ms), likely due to a bad internet connection.", True)
                If MsgBox(AppLang.Trans("Server response is slow. Continue anyway (might fail/hang)", "?"), MsgBoxStyle.YesNo, AppLang.Trans("Slow connection")) = MsgBoxResult.No Then
                    kL.Unload()
                    kL.WriteLogFile(logpath)
                    statWnd.Close()
                    statWnd = Nothing
                    Return False
                End If
            Else ' Connection seems fine
                UpdateStatusWnd(statWnd, " OK", True)
            End If

            Dim rtn As Boolean = False
            Dim actStat As keyLoader.ActivationStatus? = keyLoader.ActivationStatus.Empty
            UpdateStatusWnd(statWnd, vbCrLf + "Registering Key...", True)
            ' First online attempt. actStat is passed to ActivateKey and read again when the
            ' failure message is chosen.
            If Not kL.ActivateKey(False, False, actStat) Then
                rtn = False
            Else
                rtn = True
            End If
            If rtn = False Then ' First time failed
                kL.AddNote("ActivateFail" + kL.KeyStatus.ToString)
                ' Retries only when KeyStatus is outside the listed statuses, which are treated as
                ' final. Up to three more attempts are made, stopping at the first success. With
                ' Tampered or LicenseExpired, for example, no retry happens.
                If kL.KeyStatus <> keyLoader.ActivationStatus.Activated AndAlso
                   kL.KeyStatus <> keyLoader.ActivationStatus.InstancesExceeded AndAlso
                   kL.KeyStatus <> keyLoader.ActivationStatus.LicenseExpired AndAlso
                   kL.KeyStatus <> keyLoader.ActivationStatus.LicenseInvalid AndAlso
                   kL.KeyStatus <> keyLoader.ActivationStatus.TimeExpired AndAlso
                   kL.KeyStatus <> keyLoader.ActivationStatus.Tampered AndAlso
                   kL.KeyStatus <> keyLoader.ActivationStatus.InDebugger Then
                    ' Retry
                    For i = 1 To 3
                        UpdateStatusWnd(statWnd, vbCrLf + "Retry (Attempt " + i.ToString + " of 3)", True)
                        If kL.ActivateKey(False, False, actStat) = False Then
                            rtn = False
                        Else
                            rtn = True
                        End If
                        If rtn = True Then
                            UpdateStatusWnd(statWnd, " =", True)
                            Exit For
                        End If
                    Next
                End If
            End If
            ' On success the status indexer is written with True and " Done". A Send-priority
            ' dispatcher call follows, in the same pattern as UpdateStatusWnd.
            If rtn = True Then
                statWnd(True) = " Done"
                System.Windows.Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Send,
                                                                     New Action(Function() statWnd.StatusText = statWnd.StatusText))
            End If
            If rtn = False Then
                isNLFail = True
                UpdateStatusWnd(statWnd, " Fail", True)
                kL.WriteLogFile(logpath)
                UpdateStatusWnd(statWnd, vbCrLf + "A Log file has been written to " + vbCrLf + logpath, True)
                ' The message depends on actStat: when it converts to 14, the key-reuse message is
                ' shown; for any other value, the connection message is shown.
                If CType(actStat, Integer?) = 14 Then
                    MsgBox(AppLang.Trans("Key has been used and cannot be re-used", "."), MsgBoxStyle.Critical, AppLang.Trans("Error activating key"))
                Else
                    MsgBox(AppLang.Trans("Unable to contact Server. Please try again", "."), MsgBoxStyle.Critical, AppLang.Trans("Error connecting to server"))
                End If
                kL.Unload()
                statWnd.Close()
                statWnd = Nothing
                kL.WriteLogFile(logpath)
                Return False
            End If
            ' isNLFail is True from here on, so both later checks write the log file.
            isNLFail = True
            Dim licStatus As Integer = CInt(kL.CryptoLicense.Status)
            ' When LicenseCanBeUsed is False, the user may open a support e-mail. Its body carries
            ' the machine string, the numeric license status, the ping, the key length and the app
            ' number, joined into the mailto URI without URL encoding.
            If kL.LicenseCanBeUsed OrElse isBB Then
                Dim bool1 = kL.IsFreeTrial
                If isBB Then kL.CryptoLicense.Save()
            Else
                Dim machine As String = kL.GetLocalMachine(True)
                If isNLFail Then kL.WriteLogFile(logpath)
                UpdateStatusWnd(statWnd, " Fail", True)
                Dim res As MsgBoxResult = MsgBox(AppLang.Trans("Activation Failed", "!") + vbCrLf +
                                                 AppLang.Trans("Information relevant to the error(s) is located in", ":") + vbCrLf +
                                                 logpath + vbCrLf +
                                                 AppLang.Trans("Contact Support", "?"), MsgBoxStyle.YesNo, AppLang.Trans("Activation Failed"))
                If res = MsgBoxResult.Yes Then
                    Dim mailBody As String = ""
                    mailBody += "Activation Failure, X" + machine + "X ; Fail@" + licStatus.ToString + ";" + kL.Ping.ToString + "_" + CStr(key.Length) + "_" + CStr(AppInfo.AppNum)
                    Try
                        Process.Start("mailto:support@vendor.example?subject=license_activation_error&body=" + mailBody)
                    Catch ex As Exception
                        MsgBox("Unable to open email editor")
                    End Try
                End If
                kL.Unload()
                kL = Nothing
                kL = New keyLoader(Nothing)
                kL.Load()
                kL.WriteLogFile(logpath)
                statWnd.Close()
                statWnd = Nothing
                Return False
            End If
            ' Looks up the open WPF windows whose type name equals that of f, takes the first one,
            ' and calls its updateLicenseStatus and adjustToolbars.
            Dim updtForm As String = GetType(f).Name
            Dim wnds = System.Windows.Application.Current.Windows
            Dim lst = From w In wnds Where CType(w, System.Windows.Window).GetType.Name = updtForm Select w
            Dim updt = lst.FirstOrDefault
            If updt IsNot Nothing Then
                CType(updt, f).updateLicenseStatus()
                CType(updt, f).adjustToolbars()
            End If

            Try
                If statWnd IsNot Nothing Then
                    statWnd.Close()
                    statWnd = Nothing
                End If
            Catch ex As Exception
            End Try
            If isNLFail Then kL.WriteLogFile(logpath)
            ' True only when the activated key is a free trial; a successful non-trial activation
            ' also returns False here.
            Return kL.IsFreeTrial
        End Function

        ''' <summary>
        ''' Requests a trial key for the loaded user and activates it. _user must already be set, as
        ''' the constructor does with PerformLogin True; otherwise reading _user.Email throws and
        ''' the user sees the activation message.
        ''' </summary>
        Public Function GetTrialKey() As Boolean
            Dim step1 As Integer = 0
            Dim rtn As Boolean = False
            Try
                Dim wnd = New windowTrialRequest(False, False)
                ' step1 becomes 1 right after the window object is created, so the "validate"
                ' message appears only when that constructor throws.
                step1 = 1
                Dim cltDic As New Dictionary(Of String, String)
                cltDic.Add("usreml", _user.Email)
                ' Spaces in the user name become underscores, and the last-name field carries
                ' "UID_" plus the user id, for example "UID_abc".
                cltDic.Add("usrfrst", _user.Name.Replace(" ", "_"))
                cltDic.Add("usrlst", "UID_" + _user.UserID)
                cltDic.Add("hash", wnd.GenerateComputerIDHash(False))
                cltDic.Add("ip", wnd.GetIPAddress)
                cltDic.Add("country", "x")
                cltDic.Add("city", "x")
                Dim key As String = wnd.GetKeyDirect(cltDic)
                ' An empty key means no trial was issued, so False is returned without any
                ' activation attempt.
                If key <> "" Then
                    step1 = 1
                    rtn = Activate_Key(key)
                End If
            Catch ex As Exception
                If step1 = 0 Then
                    MsgBox("Unable to validate the trial. Please check that your internet connection is active.")
                ElseIf step1 = 1 Then
                    MsgBox("Unable to activate the trial. Please check that your internet connection is active.")
                Else
                    MsgBox("Unknown error. Please report to " + AppInfo.SupportEmail)
                End If
            End Try
            Return rtn
        End Function

    End Class
#End Region

#Region "Users and Documents Only"

    ''' <summary>
    ''' Selects the multipart part builder in PostFileWebRequest. GZip uses the same octet-stream
    ''' packaging as Octet.
    ''' </summary>
    Public Enum PackMode
        Octet = 0
        Plain = 1
        UTF8 = 2
        ZIP = 3
        GZip = 4
    End Enum

#Region "OnshapeRequest"
    ''' <summary>
    ''' Use to create an OnshapeRequest.
    ''' </summary>
    Public Class OnshapeRequest

#Region "Privates"
        ''' <summary>
        ''' Bearer token placed in the Authorization header of every request.
        ''' </summary>
        Private _token As String
        Private _method As String
        Private _site As String
        ''' <summary>
        ''' Cookies from the most recent response read by any request method.
        ''' </summary>
        Private _cookies As Net.CookieCollection
#End Region

#Region "Constants"
        ''' <summary>
        ''' Cap used together with _level by the methods that follow redirects.
        ''' </summary>
        Private Const DEFAULT_MAX_LEVELS As Integer = 3
#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Path templates with placeholder segments such as DOC_ID. A new array is built on each
        ''' call, so callers may modify it.
        ''' </summary>
        Public Function TargetFolders() As String()
            Return New List(Of String) From
                {"/api/documents",
                "/api/documents/DOC_ID",
                "/api/documents/d/DOC_ID/versions",
                "/api/documents/d/DOC_ID/versions/VERS_ID",
                "/api/documents/d/DOC_ID/v/VERS_ID/elements",
                "/api/documents/d/DOC_ID/w/WORKSPC_ID/elements",
                "/api/documents/d/DOC_ID/m/MICROVERS_ID/elements",
                "/api/parts/d/DOC_ID/v/VERS_ID",
                "/api/parts/d/DOC_ID/w/WORKSPC_ID",
                "/api/parts/d/DOC_ID/w/WORKSPC_ID/e/ELEMENT_ID",
                "/api/parts/d/PM_ID",
                "/api/documents/d/DOC_ID/export/ELEMENT_ID"}.ToArray
        End Function

        ''' <summary>
        ''' Document takes precedence over Part, and Part over Export. Examples: Document with
        ''' DocumentID "D1" and VersionID "V1" gives "/api/documents/d/D1/versions/V1", and with
        ''' Versions True gives "/api/documents/d/D1/versions". Part with DocumentID "D1" and
        ''' WorkspaceID "W1" gives "/api/parts/d/D1/w/W1". Part with neither a DocumentID nor a
        ''' PartMetaDataID reaches the end without a Return and yields Nothing.
        ''' </summary>
        Public Function GetFolderName(Document As Boolean,
                                     Versions As Boolean,
                                     Element As Boolean,
                                     Part As Boolean,
                                     Export As Boolean,
                                     Optional DocumentID As String = "",
                                     Optional VersionID As String = "",
                                     Optional WorkspaceID As String = "",
                                     Optional MicroVersionID As String = "",
                                     Optional ElementID As String = "",
                                     Optional PartMetaDataID As String = "") As String
            If Document Then
                Dim fldr = "/api/documents"
                If DocumentID = "" Then
                    Return fldr
                End If
                ' Versions overrides VersionID.
                If Versions Then
                    Return fldr + "/d/" + DocumentID + "/versions"
                Else
                    If VersionID <> "" Then
                        Return fldr + "/d/" + DocumentID + "/versions/" + VersionID
                    Else
                        Return fldr + "/" + DocumentID
                    End If
                End If
            ElseIf Part Then
                If DocumentID <> "" Then
                    Dim fldr = "/api/parts/d/" + DocumentID
                    ' VersionID wins over WorkspaceID when both are given.
                    If VersionID <> "" Then
                        Return fldr + "/v/" + VersionID
                    ElseIf WorkspaceID <> "" Then
                        If ElementID = "" Then
                            Return fldr + "/w/" + WorkspaceID
                        Else
                            Return fldr + "/w/" + WorkspaceID + "/e/" + ElementID
                        End If
                    Else
                        Return Nothing
                    End If
                ElseIf PartMetaDataID <> "" Then
                    Return "/api/parts/d/" + PartMetaDataID
                End If
            ElseIf Export Then
                If DocumentID <> "" AndAlso ElementID <> "" Then
                    Return "/api/documents/d/" + DocumentID + "/export/" + ElementID
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Stores Method as given. Unlike the Method setter, it neither uppercases nor validates
        ''' the value.
        ''' </summary>
        Public Sub New(Token As String,
                       Optional Method As String = "GET")
            _token = Token
            _method = Method ' Must be GET or POST
        End Sub

        ''' <summary>
        ''' Normalizes case before validating, so "post" becomes "POST"; any other verb, such as
        ''' "PUT", throws.
        ''' </summary>
        Public Property Method As String
            Get
                Return _method
            End Get
            Set(value As String)
                _method = value.ToUpper
                If _method <> "GET" AndAlso _method <> "POST" Then
                    Throw New Exception("Invalid Method")
                End If
            End Set
        End Property

        Public ReadOnly Property Cookies As Net.CookieCollection
            Get
                Return _cookies
            End Get
        End Property

        Public Shared ReadOnly Property Server() As String
            Get
                Return SERVER_PATH
            End Get
        End Property

        ''' <summary>
        ''' Uses the single-argument GetRequestData, which follows redirects automatically and
        ''' returns an HTTP error as its status code in a string, for example "404".
        ''' </summary>
        Public Function GetData(Folder As String) As String
            Return GetRequestData(Folder)
        End Function

        ''' <summary>
        ''' Uses the overload that appends Parameters as a query string; its exceptions reach the
        ''' caller.
        ''' </summary>
        Public Function GetExportData(Folder As String, Parameters As Dictionary(Of String, String)) As String
            Return GetRequestData(Folder, Parameters)
        End Function

#End Region

#Region "Documents Only"

#Region "Create Document"
        ''' <summary>
        ''' The JSON body is encoded as ASCII, so any non-ASCII character in the name is sent as
        ''' "?". Owner type 0 and isPublic False are fixed here.
        ''' </summary>
        Public Function CreateDocument(DocumentName As String) As String
            Dim msgPath As String = "/api/documents"
            Dim dta = Serializer.Serialize(Serializer.CreateRequestBody(DocumentName, 0, False))
            Dim dataArr() As Byte = System.Text.Encoding.ASCII.GetBytes(dta)
            Return PostWebRequest(msgPath, dataArr)
        End Function
#End Region

#Region "Upload New Blob"
        ''' <summary>
        ''' Upload a BLOB element
        ''' </summary>
        ''' <param name="Data">Data Stream of BLOB</param>
        ''' <param name="DocID">Document to upload ID</param>
        ''' <param name="WorkspaceID">Workspace ID to upload to</param>
        ''' <param name="FileName">Filename</param>
        ''' <param name="Response">Return Token</param>
        ''' <param name="DataType">Data Type: application/octet-stream (BLOB) or text/plain; charset-utf-8</param>
        ''' <remarks></remarks>
        Public Sub UploadNewBlobElement(Data() As Byte, DocID As String, WorkspaceID As String, FileName As String, Optional ByRef Response As Object = Nothing, Optional DataType As String = "")
            ' Posts through the file overload of PostWebRequest. DataType
            ' "application/octet-stream" selects octet packaging; any other value, including the
            ' default "", selects a text/plain part. Response receives the response text,
            ' "usrcancel", "413" or Nothing.
            Dim msg = "/api/blobelements/d/" + DocID + "/w/" + WorkspaceID + "?"
            Response = PostWebRequest(msg, Data, FileName, DataType)
        End Sub
#End Region

#Region "Upload Blob"
        ''' <summary>
        ''' Upload a BLOB element
        ''' </summary>
        ''' <param name="Data">Data Stream of BLOB</param>
        ''' <param name="DocID">Document to upload ID</param>
        ''' <param name="WorkspaceID">Workspace ID to upload to</param>
        ''' <param name="FileName">Filename</param>
        ''' <param name="Response">Return Token</param>
        ''' <param name="DataType">Data Type: application/octet-stream (BLOB) or text/plain; charset-utf-8</param>
        ''' <remarks></remarks>
        Public Sub UpdateBlobElement(Data() As Byte, DocID As String, WorkspaceID As String, ElementID As String, FileName As String, Optional ByRef Response As Object = Nothing, Optional DataType As String = "")
            ' Works like UploadNewBlobElement but targets an existing element by ElementID.
            Dim msg = "/api/blobelements/d/" + DocID + "/w/" + WorkspaceID + "/e/" + ElementID + "?"
            Response = PostWebRequest(msg, Data, FileName, DataType)
        End Sub
#End Region

#Region "Upload New Generic Element"
        ''' <summary>
        ''' Sends no file name; the default DataType selects octet-stream packaging.
        ''' </summary>
        Public Sub UploadNewElement(Data() As Byte, DocID As String, Optional ByRef response As Object = Nothing, Optional DataType As String = "application/octet-stream")
            Dim msg = "/api/elements/upload/" + DocID + "?"
            response = PostWebRequest(msg, Data, "", DataType)
        End Sub
#End Region

#Region "Upload File"
        Public Sub UploadFile(Data() As Byte, Filename As String, Optional ByRef response As Object = Nothing, Optional DataType As String = "")
            Dim msg = "/api/documents/upload"
            response = PostWebRequest(msg, Data, Filename, DataType)
        End Sub
#End Region

#End Region

#Region "Handle Errors"

#Region "DELETE Requests"
        ''' <summary>
        ''' Follows 3xx redirects by hand, reusing the same cookie container. It returns the body
        ''' text; the status code when the body is empty; Nothing when the level cap is passed or no
        ''' response arrives (GetResponse also throws for error statuses); and the exception object
        ''' for other failures.
        ''' </summary>
        Public Function DeleteRequest(RequestString As String, Optional ByRef Cookies As System.Net.CookieContainer = Nothing) As Object
            Try

                ' _level is shared with GETObjectData and the three-argument GetRequestData and is
                ' never reset. With the cap of 3, levels 0, 1, 2 and 3 pass this test, so one
                ' instance allows four such requests in total, and at level 4 every call returns
                ' Nothing.
                If _level > DEFAULT_MAX_LEVELS Then Return Nothing

                _level += 1
                Dim wr As Net.HttpWebRequest
                wr = Net.WebRequest.Create(RequestString)
                wr.Method = "DELETE"
                Cookies = New Net.CookieContainer
                wr.CookieContainer = Cookies
                wr.AllowAutoRedirect = False
                wr.Headers.Add("Authorization: Bearer " + _token)
                Dim respo As Net.HttpWebResponse = Nothing

                Try
                    respo = CType(wr.GetResponse(), Net.HttpWebResponse)
                Catch ex As Exception
                    Return Nothing
                End Try
                Dim headers = respo.Headers
                Dim stCode As Integer
                Try
                    stCode = respo.StatusCode
                Catch ex As Exception
                    stCode = 0
                End Try
                If stCode > 299 AndAlso stCode < 310 Then
                    Dim url As String = headers.Get("location")
                    If url <> "" Then
                        Return DeleteRequest(url, Cookies)
                    End If
                End If
                Dim io As New IO.StreamReader(respo.GetResponseStream, AppInfo.SysEncoding)
                Dim s = io.ReadToEnd()
                io.Close()
                io.Dispose()
                wr.Abort()
                _cookies = respo.Cookies
                If s = "" Then
                    Return respo.StatusCode
                Else
                    Return s
                End If
            Catch ex As Exception
                Return ex
            End Try

        End Function

#End Region

#Region "Process user timeout"
        Private Sub updateTimer_Tick(sender As Object, e As EventArgs)
            Threading.Thread.CurrentThread.Join(0)
        End Sub

        ''' <summary>
        ''' Called on every exit path of the POST methods. It stops and drops the timer, ignoring
        ''' any errors.
        ''' </summary>
        Private Sub stopUpdateTimer()
            Try
                If updateTimer IsNot Nothing Then
                    updateTimer.Stop()
                    updateTimer = Nothing
                End If
            Catch ex As Exception
            End Try
        End Sub
#End Region

#Region "Get Data as Object"
        ''' <summary>
        ''' Address must be absolute. 3xx redirects are followed by hand through recursion, sharing
        ''' the _level cap. Any exception from GetResponse, including one for an error status,
        ''' yields Nothing; otherwise the body is returned as a String.
        ''' </summary>
        Public Function GETObjectData(Address As String) As Object
            If _level > DEFAULT_MAX_LEVELS Then
                Return Nothing
            End If

            _level += 1
            Dim wr As Net.HttpWebRequest = Net.WebRequest.Create(Address)

            wr.Method = "GET"
            wr.AllowAutoRedirect = False
            wr.Headers.Add("Authorization: Bearer " + _token)
            Dim respo As Net.HttpWebResponse = Nothing
            Try
                respo = CType(wr.GetResponse(), Net.HttpWebResponse)
            Catch ex As Exception
                Return Nothing
            End Try

            Dim headers = respo.Headers
            Dim stCode As Integer
            Try
                stCode = respo.StatusCode
            Catch ex As Exception
                stCode = 0
            End Try
            If stCode > 299 AndAlso stCode < 310 Then
                Dim url As String = headers.Get("location")
                If url <> "" Then
                    Return GETObjectData(url)
                End If
            End If

            Dim io As New IO.StreamReader(respo.GetResponseStream, AppInfo.SysEncoding)
            Dim ret = io.ReadToEnd()
            io.Close()
            io.Dispose()
            wr.Abort()
            _cookies = respo.Cookies
            Return ret
        End Function
#End Region

#Region "Post Data"
        ''' <summary>
        ''' Created anew for each POST and stopped by stopUpdateTimer. A DispatcherTimer ticks on
        ''' the dispatcher of the thread that created it.
        ''' </summary>
        Private updateTimer As Windows.Threading.DispatcherTimer

        ''' <summary>
        ''' Post generic data
        ''' </summary>
        ''' <param name="Address"></param>
        ''' <param name="Body"></param>
        ''' <returns></returns>
        Public Function POSTRequest(Address As String, Body As Dictionary(Of String, String)) As Object
            Dim mstrm As New IO.MemoryStream
            Try
                updateTimer = New Windows.Threading.DispatcherTimer
                updateTimer.Interval = New TimeSpan(0, 0, 0, 10, 0)
                AddHandler updateTimer.Tick, AddressOf updateTimer_Tick
                updateTimer.Start()
            Catch ex As Exception

            End Try
            Try
                Dim req As Net.HttpWebRequest = Net.WebRequest.Create(Address)
                Dim params As New Dictionary(Of String, String)
                Dim s = Serializer.Serialize(Serializer.CreateRequestBody(Body))
                Dim buf() As Byte = AppInfo.SysEncoding.GetBytes(s)
                mstrm.Write(buf, 0, buf.Length)
                req.Headers.Add("Authorization: Bearer " + _token)
                req.Method = "POST"
                req.ContentType = "application/json"
                ' ContentLength must be set before GetRequestStream and must match the bytes
                ' written, which here is the whole memory stream.
                req.ContentLength = mstrm.Length
                Dim s1 = req.GetRequestStream()
                Try
                    mstrm.WriteTo(s1)
                    s1.Flush()
                Finally
                    s1.Close()
                End Try
                Dim resp = req.GetResponse()
                Dim sr = New IO.StreamReader(resp.GetResponseStream)
                Dim sOut = sr.ReadToEnd()
                sr.Close()
                stopUpdateTimer()
                Return sOut
            Catch ex As Exception
                stopUpdateTimer()
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Packages BodyData as one multipart part chosen by Packing, then lets a wndProgress
        ''' dialog perform the cancellable upload with the request and body. It returns the response
        ''' text, "usrcancel" when cancelled, "413" for that status, and Nothing for any other
        ''' status above 309 or any failure.
        ''' </summary>
        Public Function PostFileWebRequest(Folder As String, BodyData() As Byte, fileName As String, Packing As PackMode) As String
            Dim mstrm As New IO.MemoryStream
            Try
                updateTimer = New Windows.Threading.DispatcherTimer
                updateTimer.Interval = New TimeSpan(0, 0, 0, 20, 0)
                AddHandler updateTimer.Tick, AddressOf updateTimer_Tick
                updateTimer.Start()
            Catch ex As Exception

            End Try
            Try
                AppErrs.FnPt = 1
                Dim req As Net.HttpWebRequest = Net.HttpWebRequest.Create(SERVER_PATH + Folder)
                Dim params As New Dictionary(Of String, String)
                ' The boundary is the current tick count in lowercase hex; ticks of 255, for
                ' example, would give "ff". The same value must appear in both the ContentType
                ' header and the package.
                Dim boundary = DateTime.Now.Ticks.ToString("x")
                Select Case Packing
                    Case PackMode.Octet, PackMode.GZip
                        mstrm = PackageOctetFileContents(BodyData, boundary, fileName)
                    Case PackMode.Plain
                        mstrm = PackageFileContents(BodyData, boundary, fileName)
                    Case PackMode.UTF8
                        mstrm = PackageUTF8FileContents(BodyData, boundary, fileName)
                    Case PackMode.ZIP
                        mstrm = PackageZIPFileContents(BodyData, boundary, fileName)
                End Select

                req.Headers.Add("Authorization: Bearer " + _token)
                req.Method = "POST"
                req.Headers.Add("Content-Encoding: gzip")
                req.Headers.Add("TE: gzip")
                req.ContentType = "multipart/form-data; boundary=" + boundary
                req.AllowWriteStreamBuffering = True
                req.KeepAlive = True
                ' 600000 ms (ten minutes) for reading and writing the stream. Chunked sending
                ' means no ContentLength is needed.
                req.ReadWriteTimeout = 600000
                req.SendChunked = True
                AppErrs.FnPt = 2
                Dim s1 As IO.Stream = Nothing
                Dim cancelled As Object = Nothing
                Try
                    AppErrs.FnPt = CType(mstrm.Length Mod Integer.MaxValue, Integer)
                    AppErrs.FnPt = 30
                    Dim fullBody = mstrm.ToArray
                    Dim params2 As New Dictionary(Of String, Object)()
                    ' The dialog receives the request, the body and a Nothing stream. ShowDialog
                    ' blocks until the dialog closes, after which isCancelled tells whether the
                    ' user stopped the upload.
                    statWnd = New wndProgress(False, "Uploading Data", True)
                    statWnd.UploadUsingGZIP = False
                    params2.Add("stream", s1)
                    params2.Add("data", fullBody)
                    params2.Add("request", req)
                    statWnd.UploadCancelableData(params2)
                    statWnd.ShowDialog()
                    cancelled = statWnd.isCancelled
                Catch ex As Exception
                    AppErrs.ErrEx = ex
                    AppErrs.SubmitCurrentErrAsync()
                    MsgBox("Error [01p," + CStr(AppErrs.FnPt) + "]: " + ex.Message + vbCrLf + "Please report to " + AppInfo.SupportEmail)
                    stopUpdateTimer()
                    Try
                        req.KeepAlive = False
                    Catch ex1 As Exception
                    End Try
                    Return Nothing
                End Try
                Dim resp As Net.HttpWebResponse = Nothing
                Dim rtnCode As Integer = 0
                Try

                    If cancelled Is Nothing OrElse CBool(cancelled) = False Then
                        resp = TryCast(req.GetResponse(), Net.HttpWebResponse)
                        If resp Is Nothing Then
                            stopUpdateTimer()
                            Throw New Exception("Error in response, URI: " + req.Address.ToString)
                        End If
                    Else
                        If CBool(cancelled) Then
                            Return "usrcancel"
                        Else
                            Return "fail"
                        End If
                    End If

                Catch WebExcp As Net.WebException
                    ' A WebException with a response keeps its status code; one without a response
                    ' counts as 999. Examples: 401 gives Nothing, 413 gives "413", and 999 gives
                    ' Nothing. A normal response leaves rtnCode at 0, and its body is read.
                    If WebExcp.Response IsNot Nothing Then
                        resp = CType(WebExcp.Response, Net.HttpWebResponse)
                        rtnCode = CInt(resp.StatusCode)
                        Try
                            req.KeepAlive = False
                        Catch ex1 As Exception
                        End Try
                    Else
                        rtnCode = 999
                    End If
                Catch ex As Exception
                    rtnCode = 999
                End Try
                If rtnCode > 309 Then
                    stopUpdateTimer()
                    If rtnCode = 413 Then
                        Return "413"
                    End If
                    Return Nothing
                End If
                Dim sr = New IO.StreamReader(resp.GetResponseStream)
                Dim sOut = sr.ReadToEnd()
                sr.Close()
                stopUpdateTimer()
                Return sOut
            Catch ex4 As Exception
                stopUpdateTimer()
                Return Nothing
            End Try
        End Function

        Private Sub xdebugWrite(ByRef ms As IO.MemoryStream)
            If My.Computer.FileSystem.FileExists("c:/temp/test.txt") Then My.Computer.FileSystem.DeleteFile("c:/temp/test.txt")
            Dim fs As New IO.FileStream("c:/temp/stream.txt", IO.FileMode.Create, IO.FileAccess.Write)
            ms.WriteTo(fs)
            fs.Close()
            fs.Dispose()
            Dim sr As New IO.StreamReader("c:/temp/stream.txt")
            Dim st = sr.ReadToEnd()
            sr.Close()
            sr.Dispose()
            Dim bt() As Byte = AppInfo.SysEncoding.GetBytes(st)

            Dim l As Integer = Integer.MinValue
            Dim s As Integer = Integer.MaxValue
            For Each b As Byte In bt
                If b < s Then s = b
                If b > l Then l = b
            Next
            MsgBox("Output ranges [" + s.ToString + ";" + l.ToString + "]")
        End Sub

        ''' <summary>
        ''' WithEvents field holding the progress dialog of the latest upload; each upload replaces
        ''' it.
        ''' </summary>
        Private WithEvents statWnd As wndProgress

#End Region

#Region "Get Web_Header String"
        ''' <summary>
        ''' Builds "?k1=v1&amp;k2=v2" in the dictionary's enumeration order, without URL-encoding
        ''' keys or values. An empty dictionary gives "".
        ''' </summary>
        Private Function GETMessageHeaders(Params As Dictionary(Of String, String)) As String
            Dim sOutput As String = ""
            Dim n As Integer = 0
            For Each par In Params
                If n = 0 Then
                    sOutput = "?" + par.Key + "=" + par.Value
                Else
                    sOutput += "&" + par.Key + "=" + par.Value
                End If
                n += 1
            Next
            Return sOutput
        End Function
#End Region

#Region "Get Web Request"
        ''' <summary>
        ''' Prefixes SERVER_PATH, follows up to 200 redirects automatically, and sets the content
        ''' type only when it is non-empty. A fresh cookie container is handed back through Cookies.
        ''' </summary>
        Private Function GetWebRequest(Folder As String,
                                      Optional contentType As String = "application/json",
                                      Optional ByRef Cookies As System.Net.CookieContainer = Nothing) _
                                          As Net.HttpWebRequest
            Dim wr As Net.HttpWebRequest
            wr = Net.WebRequest.Create(SERVER_PATH + Folder)
            wr.Method = _method
            wr.MaximumAutomaticRedirections = 200
            wr.AllowAutoRedirect = True
            If contentType <> "" Then
                wr.ContentType = contentType
            End If
            Cookies = New Net.CookieContainer
            wr.CookieContainer = Cookies
            Return wr
        End Function
#End Region

#Region "Get Body Message"
        Private Function GetBodyMessage(Data As Dictionary(Of String, String)) As Byte()
            Dim s = Serializer.Serialize(Serializer.CreateRequestBody(Data))
            Return System.Text.Encoding.ASCII.GetBytes(s)
        End Function
#End Region

#Region "Request Data"

        ''' <summary>
        ''' Sends a GET through WebClient with the query string appended. WebClient throws
        ''' WebException on error statuses, and this method does not catch it.
        ''' </summary>
        Public Function DirectGET(API_Folder As String, Params As Dictionary(Of String, String)) As String
            Dim wcl As New System.Net.WebClient()
            wcl.Headers.Add("Authorization: Bearer " + _token)
            Dim s1 = GETMessageHeaders(Params)
            Return wcl.DownloadString(SERVER_PATH + API_Folder + s1)
        End Function

        ''' <summary>
        ''' Returns the body. On a WebException it returns the status code as text, such as "404",
        ''' or "0" when no response came back. Any other exception returns its Data entries as
        ''' "key:value" lines, which is "" when Data is empty.
        ''' </summary>
        Private Function GetRequestData(API_Folder As String) As String
            Dim wr = GetWebRequest(API_Folder)
            wr.Headers.Add("Authorization: Bearer " + _token)
            Dim sOut As String = ""
            Dim respo As Net.HttpWebResponse
            Dim headers As Net.WebHeaderCollection
            Dim stcode As Integer
            Try
                respo = Nothing
                Try
                    respo = CType(wr.GetResponse(), Net.HttpWebResponse)
                Catch webEx As Net.WebException
                    Dim rc As String = ""
                    Try
                        Dim rcNum As Integer = CInt(CType(webEx.Response, Net.HttpWebResponse).StatusCode)
                        rc = rcNum.ToString
                    Catch ex As Exception
                        rc = "0"
                    End Try
                    Return rc.ToString
                End Try
                headers = respo.Headers
                Try
                    stcode = respo.StatusCode
                Catch ex As Exception
                    stcode = 0
                End Try
                ' Redirects are normally followed automatically here. A 3xx that still arrives is
                ' passed to the three-argument overload with the Location URL and the default cap.
                If stcode > 299 AndAlso stcode < 310 Then
                    Dim url As String = headers.Get("location")
                    If url <> "" Then
                        Return GetRequestData(url, DEFAULT_MAX_LEVELS)
                    End If
                End If
                Dim io As New IO.StreamReader(respo.GetResponseStream, AppInfo.SysEncoding)
                sOut = io.ReadToEnd()

                io.Close()
                io.Dispose()
                wr.Abort()
                _cookies = respo.Cookies
            Catch ex As Exception

                Dim rs As String = ""
                Dim keyRs As List(Of String) = ex.Data.Keys.Cast(Of Object).Select(Function(k) Convert.ToString(k)).ToList
                Dim valRs As List(Of String) = ex.Data.Values.Cast(Of Object).Select(Function(v) Convert.ToString(v)).ToList
                For dn As Integer = 0 To keyRs.Count - 1
                    rs += keyRs(dn) + ":" + valRs(dn) + vbCrLf
                Next
                Return rs
            End Try
            Return sOut
        End Function

        ''' <summary>
        ''' Appends MsgBody as a query string, removing a trailing "?" first so that "/x?" plus
        ''' "?a=1" becomes "/x?a=1". Only a 307 is followed. Exceptions, including those GetResponse
        ''' throws for error statuses, reach the caller.
        ''' </summary>
        Private Function GetRequestData(API_Folder As String, MsgBody As Dictionary(Of String, String)) As String
            Dim wr As Net.HttpWebRequest
            If MsgBody IsNot Nothing AndAlso MsgBody.Count > 0 Then
                Dim s1 = GETMessageHeaders(MsgBody)
                If Mid(API_Folder, Len(API_Folder), 1) = "?" Then API_Folder = Mid(API_Folder, 1, Len(API_Folder) - 1)
                ' An empty content type is passed so that GetWebRequest leaves ContentType unset
                ' on this GET.
                wr = GetWebRequest(API_Folder + s1, "")
            Else
                wr = GetWebRequest(API_Folder)
            End If
            wr.AllowAutoRedirect = False
            wr.Headers.Add("Authorization: Bearer " + _token)
            Dim respo As Net.HttpWebResponse = CType(wr.GetResponse(), Net.HttpWebResponse)
            Dim headers As Net.WebHeaderCollection = respo.Headers
            Dim stcode As Integer
            Try
                stcode = respo.StatusCode
            Catch ex As Exception
                stcode = 0
            End Try
            If stcode = 307 Then
                Dim url As String = headers.Get("location")
                If url <> "" Then
                    Return GetRequestData(url, DEFAULT_MAX_LEVELS)
                End If
            End If
            Dim io As New IO.StreamReader(respo.GetResponseStream, AppInfo.SysEncoding)
            Dim sOut = io.ReadToEnd()

            io.Close()
            io.Dispose()
            wr.Abort()
            _cookies = respo.Cookies
            Return sOut
        End Function
#End Region

#Region "Recursive Request Handler"
        ''' <summary>
        ''' Redirect depth counter for this instance, shared by DeleteRequest, GETObjectData and the
        ''' overload below; it is never reset.
        ''' </summary>
        Private _level As Integer = 0
        ''' <summary>
        ''' On the first call (_level 0), Address is a relative folder and gets SERVER_PATH
        ''' prepended; later calls, such as a followed Location, use it as given. Returns "" past
        ''' MaxLevels, Nothing for a status above 309 or no response, and otherwise the body. With
        ''' MaxLevels 3, a fresh instance makes at most four requests: levels 0 to 3 pass, and a
        ''' fifth call returns "".
        ''' </summary>
        Public Function GetRequestData(Address As String,
                                      MaxLevels As Integer,
                                      Optional params As Dictionary(Of String, String) = Nothing) As String
            If _level > MaxLevels Then
                Return ""
            End If
            If _level = 0 Then
                Address = SERVER_PATH + Address
                _level += 1
            Else
                _level += 1
            End If

            If params IsNot Nothing AndAlso params.Count > 0 Then
                Dim hdrs = GETMessageHeaders(params)
                ' Clears the caller's dictionary after turning it into the query, so reusing that
                ' dictionary for another request sends no parameters.
                params.Clear()
                Address += hdrs
            End If

            Dim wr As Net.HttpWebRequest
            wr = Net.WebRequest.Create(Address)
            wr.Method = _method
            Dim resp As Net.HttpWebResponse
            Dim Cookies As System.Net.CookieContainer
            Cookies = New Net.CookieContainer
            wr.CookieContainer = Cookies
            wr.AllowAutoRedirect = False
            wr.Headers.Add("Authorization: Bearer " + _token)
            Dim rc As Integer = 0
            Try
                resp = CType(wr.GetResponse(), Net.HttpWebResponse)
            Catch ex As Net.WebException
                ' An error status arrives as a WebException whose Response still holds the status.
                ' For example, 404 sets rc to 404, and the method returns Nothing below.
                resp = CType(ex.Response, Net.HttpWebResponse)
                If resp Is Nothing Then Return Nothing
                rc = CInt(resp.StatusCode)
            End Try
            If rc > 309 Then
                Return Nothing
            End If
            Dim headers = resp.Headers
            Dim stCode As Integer
            Try
                stCode = resp.StatusCode
            Catch ex As Exception
                stCode = 0
            End Try
            If stCode > 299 AndAlso stCode < 310 Then
                Dim url As String = headers.Get("location")
                If url <> "" Then
                    Return GetRequestData(url, MaxLevels)
                End If
            End If
            Dim io As New IO.StreamReader(resp.GetResponseStream, AppInfo.SysEncoding)
            Dim sOut = io.ReadToEnd()

            io.Close()
            io.Dispose()
            wr.Abort()
            _cookies = resp.Cookies
            Return sOut
        End Function
#End Region

#End Region

#Region "Privates"

#Region "Do Post Web Request"
        ''' <summary>
        ''' Sends BodyData as-is under a multipart/form-data content type that carries no boundary.
        ''' Exceptions propagate to CreateDocument's caller.
        ''' </summary>
        Private Function PostWebRequest(Folder As String, BodyData() As Byte) As String
            Dim req As Net.HttpWebRequest = Net.HttpWebRequest.Create(SERVER_PATH + Folder)
            req.Headers.Add("Authorization: Bearer " + _token)
            req.Method = "POST"
            req.ContentType = "multipart/form-data"
            req.ContentLength = BodyData.Length
            Dim s = req.GetRequestStream()
            Try
                s.Write(BodyData, 0, BodyData.Length)
                s.Flush()
            Finally
                s.Close()
            End Try

            Dim r As Net.WebResponse = req.GetResponse()
            Dim sr = New IO.StreamReader(r.GetResponseStream)
            Dim sOut = sr.ReadToEnd()
            sr.Close()
            Return sOut
        End Function
#End Region

#Region "Get File Data"
        ''' <summary>
        ''' Chooses octet packaging only for exactly "application/octet-stream" and a text/plain
        ''' part otherwise, then uploads through the wndProgress dialog like PostFileWebRequest,
        ''' with the same return strings. Errors outside the dialog step show a message box and
        ''' return Nothing.
        ''' </summary>
        Private Function PostWebRequest(Folder As String, BodyData() As Byte, fileName As String, Optional contentType As String = "") As String
            Dim req As Net.HttpWebRequest = Net.HttpWebRequest.Create(SERVER_PATH + Folder)
            Dim params As New Dictionary(Of String, String)
            Dim boundary = DateTime.Now.Ticks.ToString("x")
            Dim ms As IO.MemoryStream = If(contentType = "application/octet-stream", PackageOctetFileContents(BodyData, boundary, fileName), PackageFileContents(BodyData, boundary, fileName))
            Dim rstr As String = Nothing
            Try
                req.Headers.Add("Authorization: Bearer " + _token)
                req.Method = "POST"
                req.ContentType = "multipart/form-data; boundary=" + boundary
                ' Unlike PostFileWebRequest, this request is not chunked, so ContentLength is set
                ' to the full package size.
                req.ContentLength = ms.Length
                Dim s1 As IO.Stream = Nothing
                Dim cancelled As Object = Nothing
                Try
                    AppErrs.FnPt = CType(ms.Length Mod Integer.MaxValue, Integer)
                    AppErrs.FnPt = 30
                    Dim fullBody = ms.ToArray
                    Dim params2 As New Dictionary(Of String, Object)()
                    statWnd = New wndProgress(False, "Uploading Data", True)
                    params2.Add("stream", s1)
                    params2.Add("data", fullBody)
                    params2.Add("request", req)
                    statWnd.UploadCancelableData(params2)
                    statWnd.ShowDialog()
                    cancelled = statWnd.isCancelled
                Catch ex As Exception
                    AppErrs.ErrEx = ex
                    AppErrs.SubmitCurrentErrAsync()
                    MsgBox("Error [01p," + CStr(AppErrs.FnPt) + "]: " + ex.Message + vbCrLf + "Please report to " + AppInfo.SupportEmail)
                    stopUpdateTimer()
                    Return Nothing
                End Try
                Dim resp As Net.HttpWebResponse = Nothing
                Dim rtnCode As Integer = 0
                Try

                    If cancelled Is Nothing OrElse CBool(cancelled) = False Then
                        resp = TryCast(req.GetResponse(), Net.HttpWebResponse)
                        If resp Is Nothing Then
                            stopUpdateTimer()
                            Throw New Exception("Error in response, URI: " + req.Address.ToString)
                        End If
                    Else
                        If CBool(cancelled) Then
                            Return "usrcancel"
                        Else
                            Return "fail"
                        End If
                    End If

                Catch WebExcp As Net.WebException
                    If WebExcp.Response IsNot Nothing Then
                        resp = CType(WebExcp.Response, Net.HttpWebResponse)
                        rtnCode = CInt(resp.StatusCode)
                    Else
                        rtnCode = 999
                    End If
                Catch ex As Exception
                    rtnCode = 999
                End Try
                If rtnCode > 309 Then
                    stopUpdateTimer()
                    If rtnCode = 413 Then
                        Return "413"
                    End If
                    Return Nothing
                End If
                Dim sr = New IO.StreamReader(resp.GetResponseStream)
                Dim sOut = sr.ReadToEnd()
                sr.Close()
                rstr = sOut
            Catch ex As Exception
                MsgBox("Error: " + ex.Message + vbCrLf + "URI: " + req.Address.ToString)
            End Try

            Return rstr
        End Function

        ''' <summary>
        ''' The extra-field loop never runs because params is always empty, so nlData stays "". The
        ''' layout is "--B", CRLF, the disposition and text/plain headers, a blank line, the data,
        ''' then "--B--". Headers are encoded as ASCII, so non-ASCII characters in fileName become
        ''' "?".
        ''' </summary>
        Private Function PackageFileContents(Data() As Byte, boundary As String, fileName As String) As IO.MemoryStream
            Dim dtTme As Date = Now
            Dim trailern As String = dtTme.Ticks.ToString("x")
            Dim nlData = ""
            Dim params As Dictionary(Of String, String) = New Dictionary(Of String, String)
            'We can use params if the request requires additional data...
            For Each par As KeyValuePair(Of String, String) In params
                nlData += vbCrLf + "--" + boundary + vbCrLf +
                    "Content-Disposition: form-data; name=""" + par.Key + """" + vbCrLf + vbCrLf +
                    par.Value + vbCrLf
            Next
            Dim bodyData As String = "--" + boundary + vbCrLf +
                "Content-Disposition: form-data; name=""file""; filename=""" + fileName + """" + vbCrLf +
                "Content-Type: text/plain" + vbCrLf + vbCrLf
            Dim trailer As String = "--" + boundary + "--"
            Dim nDataArr() As Byte = System.Text.Encoding.ASCII.GetBytes(nlData)
            Dim bodyArr() As Byte = System.Text.Encoding.ASCII.GetBytes(bodyData)
            Dim dtrArr() As Byte = System.Text.Encoding.ASCII.GetBytes(trailer)
            Dim mstrm As New IO.MemoryStream
            mstrm.Write(nDataArr, 0, nDataArr.Length)
            mstrm.Write(bodyArr, 0, bodyArr.Length)
            mstrm.Write(Data, 0, Data.Length)
            mstrm.Write(dtrArr, 0, dtrArr.Length)
            Return mstrm
        End Function

        ''' <summary>
        ''' Same layout as PackageFileContents, but with an application/octet-stream part header.
        ''' </summary>
        Private Function PackageOctetFileContents(Data() As Byte, boundary As String, fileName As String) As IO.MemoryStream
            Dim bodyData As String = "--" + boundary + vbCrLf +
                "Content-Disposition: form-data; name=""file""; filename=""" + fileName + """" + vbCrLf +
                "Content-Type: application/octet-stream" + vbCrLf + vbCrLf
            Dim trailer As String = "--" + boundary + "--"
            Dim bodyArr() As Byte = System.Text.Encoding.ASCII.GetBytes(bodyData)
            Dim dtrArr() As Byte = System.Text.Encoding.ASCII.GetBytes(trailer)
            Dim mstrm As New IO.MemoryStream
            mstrm.Write(bodyArr, 0, bodyArr.Length)
            mstrm.Write(Data, 0, Data.Length)
            mstrm.Write(dtrArr, 0, dtrArr.Length)
            Return mstrm
        End Function

        ''' <summary>
        ''' Declares UTF-8 in the part header, but the data bytes are written unchanged, so they
        ''' must already be UTF-8.
        ''' </summary>
        Private Function PackageUTF8FileContents(Data() As Byte, boundary As String, fileName As String) As IO.MemoryStream
            Dim bodyData As String = "--" + boundary + vbCrLf +
                "Content-Disposition: form-data; name=""file""; filename=""" + fileName + """" + vbCrLf +
                "Content-Type: text/plain; charset=utf-8" + vbCrLf + vbCrLf
            Dim trailer As String = "--" + boundary + "--"
            Dim bodyArr() As Byte = System.Text.Encoding.ASCII.GetBytes(bodyData)
            Dim dtrArr() As Byte = System.Text.Encoding.ASCII.GetBytes(trailer)
            Dim mstrm As New IO.MemoryStream
            mstrm.Write(bodyArr, 0, bodyArr.Length)
            mstrm.Write(Data, 0, Data.Length)
            mstrm.Write(dtrArr, 0, dtrArr.Length)
            Return mstrm
        End Function

        ''' <summary>
        ''' Unlike the other builders, this one writes a CRLF between the data and the closing
        ''' "--B--" line.
        ''' </summary>
        Private Function PackageZIPFileContents(Data() As Byte, boundary As String, fileName As String) As IO.MemoryStream
            Dim bodyData As String = "--" + boundary + vbCrLf +
                "Content-Disposition: form-data; name=""file""; filename=""" + fileName + """" + vbCrLf +
                "Content-Type: application/zip" + vbCrLf + vbCrLf
            Dim trailer As String = "--" + boundary + "--"
            Dim bodyArr() As Byte = System.Text.Encoding.ASCII.GetBytes(bodyData)
            Dim dtrArr() As Byte = System.Text.Encoding.ASCII.GetBytes(trailer)
            Dim mstrm As New IO.MemoryStream
            Dim endlineArr() As Byte = AppInfo.SysEncoding.GetBytes(vbCrLf)
            mstrm.Write(bodyArr, 0, bodyArr.Length)
            mstrm.Write(Data, 0, Data.Length)
            mstrm.Write(endlineArr, 0, endlineArr.Length)
            mstrm.Write(dtrArr, 0, dtrArr.Length)
            Return mstrm
        End Function

#End Region

#End Region

    End Class

#End Region

#Region "JSON Serializer"
    ''' <summary>
    ''' Parses JSON once, at construction, with JavaScriptSerializer, which yields Dictionary(Of
    ''' String, Object) for objects, Object() for arrays, and plain values for scalars. The shared
    ''' helpers build request bodies in the same dictionary shapes.
    ''' </summary>
    Public Class Serializer
        Private _input As String
        Private _dat As Object

        Public Sub New(InputString As String)
            _input = InputString
            Deserialize()
        End Sub

#Region "Input String"
        ''' <summary>
        ''' Setting this does not re-parse; JSONData still reflects the string passed to the
        ''' constructor.
        ''' </summary>
        Public Property StringInput As String
            Get
                Return _input
            End Get
            Set(value As String)
                _input = value
            End Set
        End Property
#End Region

#Region "JSON Data"
        Public ReadOnly Property JSONData() As Object
            Get
                Return _dat
            End Get
        End Property
#End Region

#Region "JSON Object"
        ''' <summary>
        ''' Returns the "items" array of a top-level object, or Nothing when the data is not an
        ''' object or has no such array.
        ''' </summary>
        Public ReadOnly Property JSONObjects() As Object()
            Get
                Dim dic = TryCast(_dat, Dictionary(Of String, Object))
                If dic IsNot Nothing Then
                    Dim o As Object = Nothing
                    If dic.TryGetValue("items", o) Then
                        Dim ary() As Object = TryCast(o, Object())
                        If ary IsNot Nothing Then
                            Return ary
                        End If
                    End If
                End If
                Return Nothing
            End Get
        End Property
#End Region

#Region "Deserialize String to Data"
        ''' <summary>
        ''' Malformed JSON throws here, so constructing a Serializer can fail inside a caller's Try
        ''' block.
        ''' </summary>
        Private Sub Deserialize()
            _dat = New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Object)(_input)
        End Sub

#End Region

#Region "Serialize Data to String"
        Public Shared Function Serialize(Data As Object) As String
            Dim serial1 = New Web.Script.Serialization.JavaScriptSerializer()
            Return serial1.Serialize(Data)
        End Function

#End Region

        ''' <summary>
        ''' Produces the document-creation body. ownerId is always included ("" by default), while
        ''' betaCapabilityIds and tags are omitted when Nothing.
        ''' </summary>
        Public Shared Function CreateRequestBody(Name As String,
                                                 OwnerType As Integer,
                                                 isPublic As Boolean,
                                                 Optional OwnerID As String = "",
                                                 Optional betaCapabilityIds() As String = Nothing,
                                                 Optional isGenerateUnknownMessages As Boolean = False,
                                                 Optional tags() As String = Nothing) As Object
            Dim oDic = New Dictionary(Of String, Object)
            oDic.Add("name", Name)
            oDic.Add("ownerId", OwnerID)
            oDic.Add("ownerType", OwnerType)
            If betaCapabilityIds IsNot Nothing Then
                oDic.Add("betaCapabilityIds", betaCapabilityIds)
            End If
            oDic.Add("isPublic", isPublic)
            oDic.Add("isGenerateUnknownMessages", isGenerateUnknownMessages)
            If tags IsNot Nothing Then
                oDic.Add("tags", tags)
            End If

            Return oDic
        End Function

        ''' <summary>
        ''' Copies the string pairs into an object dictionary so that JavaScriptSerializer writes
        ''' them as a JSON object.
        ''' </summary>
        Public Shared Function CreateRequestBody(Parameters As Dictionary(Of String, String)) As Object
            Dim oDic = New Dictionary(Of String, Object)
            For Each par In Parameters
                oDic.Add(par.Key, par.Value)
            Next
            Return oDic
        End Function

    End Class
#End Region

#Region "User"
    ''' <summary>
    ''' Holds the current user's profile, fetched lazily. Most getters call GetUserID while the id
    ''' is empty, so a failed lookup repeats its request on every read. Units are fetched separately
    ''' through DefaultUnits.
    ''' </summary>
    Public Class User

#Region "Private"
        Private _token As String = ""
        Private _userID As String = ""
        Private _name As String = ""
        Private _company As String = ""
        Private _email As String = ""
        Private _plan As String = ""
        Private _units As String = ""
        ''' <summary>
        ''' -1 means the service did not report the limit.
        ''' </summary>
        Private _docsAllowed As Integer = -1
        Private _docsSizeLimit As Long = -1
        Private _dat As Object = Nothing
        Private _hasErr As Boolean = False
        Private _err As String = ""
#End Region

#Region "Properties"
        Public ReadOnly Property UserID As String
            Get
                If _userID = "" Then GetUserID()
                Return _userID
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                If _userID = "" Then GetUserID()
                Return _name
            End Get
        End Property

        Public ReadOnly Property Company As String
            Get
                If _userID = "" Then GetUserID()
                Return _company
            End Get
        End Property

        Public ReadOnly Property Email As String
            Get
                If _userID = "" Then GetUserID()
                Return _email
            End Get
        End Property

        Public ReadOnly Property Plan As String
            Get
                If _userID = "" Then GetUserID()
                Return _plan
            End Get
        End Property

        ''' <summary>
        ''' Reading this also triggers the user lookup when the id is empty. _hasErr is never
        ''' cleared once set.
        ''' </summary>
        Public ReadOnly Property hasErrors As Boolean
            Get
                If _userID = "" Then GetUserID()
                Return _hasErr
            End Get
        End Property

        Public ReadOnly Property lastError As String
            Get
                If _userID = "" Then GetUserID()
                Return _err
            End Get
        End Property

        ''' <summary>
        ''' Fetched only once: GetUserUnits always leaves at least "mm", so later reads return the
        ''' cached value.
        ''' </summary>
        Public ReadOnly Property DefaultUnits() As String
            Get
                If _units = "" Then GetUserUnits()
                Return _units
            End Get
        End Property

        Public ReadOnly Property DocumentsAllowed As Integer
            Get
                If _userID = "" Then GetUserID()
                Return _docsAllowed
            End Get
        End Property

        Public ReadOnly Property DocumentSizeLimit As Long
            Get
                If _userID = "" Then GetUserID()
                Return _docsSizeLimit
            End Get
        End Property

#End Region

#Region "Constructor"
        Public Sub New(Token As String)
            _token = Token
        End Sub

#End Region

#Region "Functions"

#Region "Load User Details"
        ''' <summary>
        ''' An empty token gives the placeholder user without any request. Otherwise the profile and
        ''' then the units are fetched, and exceptions from GetUserUnits propagate.
        ''' </summary>
        Public Sub LoadUserDetails()
            Try
                If _token = "" Then
                    DefineNullUser()
                    Exit Sub
                End If
                GetUserID()
                GetUserUnits()
            Catch ex As Exception
                Throw
            End Try
        End Sub
#End Region

#Region "Document Count"
        ''' <summary>
        ''' Counts only the items returned in the /api/documents response. A response without an
        ''' items array makes JSONObjects Nothing, and reading Length then throws.
        ''' </summary>
        Public Function GetActiveDocumentCount() As Integer
            Dim rq = New OnshapeRequest(_token, "GET")
            Dim s = rq.GetData("/api/documents")
            Dim ser = New Serializer(s)
            Return ser.JSONObjects.Length
        End Function
#End Region

#Region "Do Not Authenticate User"
        ''' <summary>
        ''' _userID stays "", so a later property read still calls GetUserID, which overwrites these
        ''' placeholders. For example, if that request fails, Company then reads "" rather than
        ''' "na".
        ''' </summary>
        Private Sub DefineNullUser()
            _userID = ""
            _name = "unknown"
            _name = "unknown"
            _company = "na"
            _email = "na"
            _plan = "unknown"
            _docsAllowed = 0
        End Sub
#End Region

#Region "Get User ID"
        ''' <summary>
        ''' Resets the descriptive fields to defaults, requests the current user, and copies the
        ''' known keys. A non-object response or a missing "id" sets the error flags. Any exception
        ''' is swallowed and leaves the defaults; for example, GETObjectData returning Nothing makes
        ''' s.ToString throw.
        ''' </summary>
        Private Sub GetUserID()
            Try
                _name = "unknown"
                _company = ""
                _email = "na"
                _plan = "unknown"
                Dim wb As New OnshapeRequest(_token, "GET")
                Dim s = wb.GETObjectData(OnshapeRequest.Server + "/api/users/current")
                Dim ser As New Serializer(s.ToString)
                Dim d = ser.JSONData
                Dim dic As Dictionary(Of String, Object) = TryCast(d, Dictionary(Of String, Object))
                If dic Is Nothing Then
                    _err = "Unable to obtain user information"
                    _hasErr = True
                    Exit Sub
                End If
                If Not dic.TryGetValue("id", d) Then
                    _err = "Unable to obtain user information"
                    _hasErr = True
                    Exit Sub
                End If
                If d IsNot Nothing Then
                    _userID = d.ToString
                Else
                    _userID = ""
                End If
                If dic.TryGetValue("name", d) Then
                    _name = d.ToString
                Else
                    _name = "unknown"
                End If
                If dic.TryGetValue("defaultCompanyName", d) Then
                    _company = d.ToString
                Else
                    _company = ""
                End If
                If dic.TryGetValue("email", d) Then
                    _email = d.ToString
                Else
                    _email = "na"
                End If
                If dic.TryGetValue("activePlanId", d) Then
                    _plan = d.ToString
                Else
                    _plan = "unknown"
                End If
                If dic.TryGetValue("accountLimits", d) Then
                    Dim dic2 As Dictionary(Of String, Object) = TryCast(d, Dictionary(Of String, Object))
                    If dic2 IsNot Nothing Then
                        If dic2.TryGetValue("privateDocumentLimit", d) Then
                            _docsAllowed = CType(d, Integer)
                        End If
                        If dic2.TryGetValue("privateDocumentStorageBytes", d) Then
                            _docsSizeLimit = CType(d, Long)
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End Sub
#End Region

#Region "Get User Units"
        ''' <summary>
        ''' "mm" is set first and remains when no length unit is found. Only the "LENGTH" entry
        ''' under defaultUnits.units is used, lowercased. For example,
        ''' [{key:"ANGLE",value:"DEGREE"}, {key:"LENGTH",value:"INCH"}] gives "inch". Unlike in
        ''' GetUserID, failures here are not caught.
        ''' </summary>
        Private Sub GetUserUnits()
            _units = "mm"
            If _userID = "" Then GetUserID()
            If _userID = "" Then Exit Sub
            Dim wb As New OnshapeRequest(_token, "GET")
            Dim s = wb.GETObjectData(OnshapeRequest.Server + "/api/users/" + _userID + "/settings")
            Dim ser As New Serializer(s.ToString)
            Dim d = ser.JSONData
            Dim units As String = ""

            Dim dic As Dictionary(Of String, Object) = TryCast(d, Dictionary(Of String, Object))
            If dic IsNot Nothing Then
                If dic.TryGetValue("defaultUnits", d) Then
                    Dim dic2 As Dictionary(Of String, Object) = TryCast(d, Dictionary(Of String, Object))
                    If dic2 IsNot Nothing Then
                        If dic2.TryGetValue("units", d) Then
                            Dim dicLst() As Object = TryCast(d, Object())
                            If dicLst IsNot Nothing Then
                                If dicLst.Length <> 0 Then
                                    For Each dicItm As Object In dicLst
                                        Dim o = TryCast(dicItm, Dictionary(Of String, Object))
                                        ' Option Compare Text makes this "=" case-insensitive, so
                                        ' "length" matches too.
                                        If o IsNot Nothing AndAlso o.TryGetValue("key", d) AndAlso d.ToString = "LENGTH" Then
                                            If o.TryGetValue("value", d) Then
                                                units = d.ToString.ToLower
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            If units <> "" Then
                _units = units
            End If
        End Sub

#End Region

#End Region

    End Class
#End Region

#Region "Document"
    ''' <summary>
    ''' Wraps one document object from a documents listing. Deconstruct copies its fields at
    ''' construction, ExtractElementData adds element details from a separate elements response, and
    ''' the *Call properties build API paths from the stored ids.
    ''' </summary>
    Public Class Document

#Region "Private"
        Private _size As Integer
        Private _href As String
        Private _id As String = ""
        Private _name As String
        Private _ext As String = ""
        Private _workspaceName As String
        Private _workspaceID As String = ""
        Private _lastMod As String = ""
        Private _thumbnail As Object
        Private _thumbnailIsAvailable As Boolean = False
        Private _thumbnailSize As String = "300x300"
        Private _thumbnailIsLoaded As Boolean = False
        Private _thumContent As String = "image/PNG"
        Private _elementID As String
        Private _type As String
        Private _microVerId As String
        Private _dataType As String = "Doc"
        Private _otherElements As List(Of Dictionary(Of String, String))
        Private _isValid As Boolean = True
        Private _data As Object
        Private _children As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
        Private _item As Object
#End Region

#Region "Properties"

#Region "Get Items"
        Public ReadOnly Property Size As Integer
            Get
                Return _size
            End Get
        End Property

        Public ReadOnly Property href As String
            Get
                Return _href
            End Get
        End Property

        Public ReadOnly Property ID As String
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' Examples: "a.b.c" gives "a.b", "a.b" gives "a", "a" gives "a", and ".x" gives "".
        ''' </summary>
        Public ReadOnly Property BaseName As String

            Get
                Dim sA() As String = _name.Split(CChar("."))
                Dim s As String = ""
                If sA.Length > 2 Then
                    For m As Integer = 0 To sA.Length - 2
                        s += If(m > 0, ".", "") + sA(m)
                    Next
                Else
                    s = sA(0)
                End If
                Return s
            End Get
        End Property

        ''' <summary>
        ''' Computed once and cached in _ext; empty segments are ignored. Examples: "part.STL" gives
        ''' "STL", "a..b" gives "b", and "name" gives "doc".
        ''' </summary>
        Public ReadOnly Property Extension As String
            Get
                If _ext = "" Then
                    Dim sar() As String = _name.Split(New Char() {CChar(".")}, StringSplitOptions.RemoveEmptyEntries)
                    If sar.Length > 1 Then
                        _ext = sar(sar.Length - 1)
                    Else
                        _ext = "doc"
                    End If
                End If
                Return _ext
            End Get
        End Property

        ''' <summary>
        ''' Reads the cache directly, so it returns "" until Extension has been read once.
        ''' </summary>
        Public ReadOnly Property ExtensionName As String
            Get
                Return _ext.ToUpper
            End Get
        End Property

        Public ReadOnly Property WorkspaceName As String
            Get
                Return _workspaceName
            End Get
        End Property

        Public ReadOnly Property WorkspaceID As String
            Get
                Return _workspaceID
            End Get
        End Property

        Public ReadOnly Property LastModified As String
            Get
                Return _lastMod
            End Get
        End Property

        ''' <summary>
        ''' Parses with the current culture. On failure, Return Nothing yields Date.MinValue, since
        ''' Date is a value type.
        ''' </summary>
        Public ReadOnly Property LastModDate As Date
            Get
                Dim dt As Date
                If Date.TryParse(_lastMod, dt) Then
                    Return dt
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property Thumbnail() As Object
            Get
                Return _thumbnail
            End Get
        End Property

        ''' <summary>
        ''' Setting True downloads the thumbnail with Token; setting False does nothing. The getter
        ''' ignores Token.
        ''' </summary>
        Public Property ThumbnailIsLoaded(Optional Token As String = "") As Boolean
            Get
                Return _thumbnailIsLoaded
            End Get
            Set(value As Boolean)
                If value Then LoadThumbnail(Token)
            End Set
        End Property

        Public ReadOnly Property ThumbnailIsAvailable As Boolean
            Get
                Return _thumbnailIsAvailable
            End Get
        End Property

        ''' <summary>
        ''' Used only when Deconstruct picks a thumbnail, so changing it after construction does not
        ''' change the chosen image.
        ''' </summary>
        Public Property PreferredThumbnailSize As String
            Get
                Return _thumbnailSize
            End Get
            Set(value As String)
                _thumbnailSize = value
            End Set
        End Property

        Public ReadOnly Property ElementID As String
            Get
                Return _elementID
            End Get
        End Property

        ''' <summary>
        ''' Option Compare Text already makes this comparison case-insensitive.
        ''' </summary>
        Public ReadOnly Property ContentIsBlob As Boolean
            Get
                If _type IsNot Nothing AndAlso _type.ToLower = "blob" Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public ReadOnly Property MicroVersionId As String
            Get
                Return _microVerId
            End Get
        End Property

        Public ReadOnly Property DataType As String
            Get
                Return _dataType
            End Get
        End Property

        Public ReadOnly Property ElementItems As List(Of Dictionary(Of String, String))
            Get
                Return _otherElements
            End Get
        End Property

        Public Property IsValid As Boolean
            Get
                Return _isValid
            End Get
            Set(value As Boolean)
                _isValid = value
            End Set
        End Property

#End Region

#Region "Data"
        Public ReadOnly Property Data() As Object
            Get
                Return _data
            End Get
        End Property

#Region "Children"
        Public ReadOnly Property Children As List(Of Dictionary(Of String, Object))
            Get
                Return _children
            End Get
        End Property

#End Region
#End Region

#End Region

#Region "Constructor"
        Public Sub New(DataItem As Object)
            _item = DataItem
            Deconstruct()
        End Sub

        ''' <summary>
        ''' Each field falls back to -1 or "" when its key is missing or null. Input that is not a
        ''' dictionary leaves the field initializers in place, with _name Nothing.
        ''' </summary>
        Private Sub Deconstruct()
            Dim dic = TryCast(_item, Dictionary(Of String, Object))
            If dic IsNot Nothing Then
                Dim o As Object = Nothing
                If dic.TryGetValue("sizeBytes", o) Then
                    If o IsNot Nothing Then
                        _size = CType(o, Integer)
                    Else
                        _size = -1
                    End If
                Else
                    _size = -1
                End If
                If dic.TryGetValue("modifiedAt", o) Then
                    If o IsNot Nothing Then
                        _lastMod = CType(o, String)
                    Else
                        _lastMod = ""
                    End If

                Else
                    _lastMod = ""
                End If
                If dic.TryGetValue("href", o) Then
                    If o IsNot Nothing Then
                        _href = CType(o, String)
                    Else
                        _href = ""
                    End If
                Else
                    _href = ""
                End If
                ' The workspace fields are filled only when defaultWorkspace is a dictionary;
                ' otherwise they keep Nothing and "".
                If dic.TryGetValue("defaultWorkspace", o) Then
                    Dim o1 As Dictionary(Of String, Object) = TryCast(o, Dictionary(Of String, Object))
                    If o1 IsNot Nothing Then
                        If o1.TryGetValue("name", o) Then
                            _workspaceName = o.ToString
                        End If
                        If o1.TryGetValue("id", o) Then
                            _workspaceID = o.ToString
                        End If
                    End If
                End If
                If dic.TryGetValue("id", o) Then
                    If o IsNot Nothing Then
                        _id = CType(o, String)
                    Else
                        _id = ""
                    End If
                Else
                    _id = ""
                End If
                If dic.TryGetValue("name", o) Then
                    If o IsNot Nothing Then
                        _name = CType(o, String)
                    Else
                        _name = ""
                    End If
                Else
                    _name = ""
                End If

                _thumbnail = Nothing
                ' Prefers the sizes entry whose size equals _thumbnailSize and otherwise falls
                ' back to the first entry. Example: with the default preference, sizes [70x40,
                ' 300x300] picks the second entry, while [70x40] alone picks the first. A
                ' mediaType, when present, replaces the default content type.
                If dic.TryGetValue("thumbnail", o) AndAlso (Not o Is Nothing) Then
                    Dim dic1 As Dictionary(Of String, Object) = TryCast(o, Dictionary(Of String, Object))
                    If dic1 IsNot Nothing Then
                        If dic1.TryGetValue("sizes", o) Then
                            Dim s1() As Object = TryCast(o, Object())
                            If s1 IsNot Nothing Then
                                If s1.Length > 0 Then
                                    Dim found As Boolean = False
                                    For Each itm0 As Object In s1
                                        Dim dic2 As Dictionary(Of String, Object) = TryCast(itm0, Dictionary(Of String, Object))
                                        If dic2 IsNot Nothing Then
                                            If dic2.ContainsKey("size") AndAlso
                                                dic2.Item("size").ToString = _thumbnailSize AndAlso
                                                dic2.ContainsKey("href") Then
                                                _thumbnail = dic2("href")
                                                _thumbnailIsAvailable = True
                                                found = True
                                                Dim dico As Object = Nothing
                                                If Not dic2.TryGetValue("mediaType", dico) Then Exit For
                                                _thumContent = dico.ToString
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If Not found Then
                                        Dim itm02 As Dictionary(Of String, Object) = TryCast(s1(0), Dictionary(Of String, Object))
                                        If itm02 IsNot Nothing Then
                                            If itm02.ContainsKey("href") Then
                                                _thumbnail = itm02.Item("href")
                                                If _thumbnail IsNot Nothing Then
                                                    _thumbnailIsAvailable = True
                                                End If
                                                Dim dico As Object = Nothing
                                                If itm02.TryGetValue("mediaType", dico) Then
                                                    _thumContent = dico.ToString
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Sub
#End Region

#Region "Extract Elements"
        ''' <summary>
        ''' WebData must be an array; anything else makes arr Nothing, and the For Each throws.
        ''' Every non-empty object becomes a child. The element whose name equals this document's
        ''' name fills the element fields, with a later match overwriting an earlier one, and every
        ''' other element is summarized as a string dictionary in ElementItems.
        ''' </summary>
        Public Sub ExtractElementData(WebData As Object)
            Dim lst As New List(Of Dictionary(Of String, String))
            Dim arr() As Object = TryCast(WebData, Object())
            _children = New List(Of Dictionary(Of String, Object))
            For Each obj As Object In arr
                Dim dic0 As Dictionary(Of String, Object) = TryCast(obj, Dictionary(Of String, Object))
                If dic0 IsNot Nothing AndAlso dic0.Count > 0 Then _children.Add(dic0)
            Next
            For Each itm As Object In arr
                Dim dic As Dictionary(Of String, Object) = TryCast(itm, Dictionary(Of String, Object))
                If dic IsNot Nothing Then
                    ' Under Option Compare Text, this name comparison ignores case.
                    If dic.ContainsKey("name") AndAlso _name = dic.Item("name").ToString Then
                        If dic.ContainsKey("elementId") Then
                            _elementID = dic.Item("elementId").ToString
                        End If
                        If dic.ContainsKey("type") Then
                            _type = dic.Item("type").ToString
                        End If
                        If dic.ContainsKey("microversionId") Then
                            _microVerId = dic.Item("microversionId").ToString
                        End If
                        If dic.ContainsKey("dataType") Then
                            _dataType = dic.Item("dataType").ToString
                        End If
                    Else
                        Dim Dic2 As New Dictionary(Of String, String)
                        If dic.ContainsKey("name") Then
                            Dic2.Add("name", dic.Item("name").ToString)
                        End If
                        If dic.ContainsKey("elementId") Then
                            Dic2.Add("elementId", dic.Item("elementId").ToString)
                        End If
                        If dic.ContainsKey("type") Then
                            Dic2.Add("type", dic.Item("type").ToString)
                        End If
                        If dic.ContainsKey("microversionId") Then
                            Dic2.Add("microversionId", dic.Item("microversionId").ToString)
                        End If
                        If dic.ContainsKey("dataType") Then
                            Dic2.Add("dataType", dic.Item("dataType").ToString)
                        End If
                        If dic.ContainsKey("id") Then
                            Dic2.Add("id", dic.Item("id").ToString)
                        End If
                        If Dic2.Count > 0 Then
                            lst.Add(Dic2)
                        End If
                    End If
                End If
            Next
            ' When there are no other elements, ElementItems keeps its previous value, which is
            ' Nothing on first use.
            If lst.Count > 0 Then
                _otherElements = lst
            End If
        End Sub

#End Region

#Region "Element Call"
        ''' <summary>
        ''' Returns "" until both the document id and the workspace id are known, so callers must
        ''' check for "" before sending a request.
        ''' </summary>
        Public ReadOnly Property ElementCall As String
            Get
                If _id <> "" AndAlso
                    _workspaceID <> "" Then
                    Return "/api/elements/" + _id + "/workspace/" + _workspaceID
                End If
                Return ""
            End Get
        End Property
#End Region

#Region "Document Elements Call"
        Public ReadOnly Property DocumentElementsCall As String
            Get
                If _id <> "" AndAlso
                    _workspaceID <> "" Then
                    Return "/api/documents/d/" + _id + "/w/" + _workspaceID + "/elements"
                End If
                Return ""
            End Get
        End Property
#End Region

#Region "Blob Call"
        ''' <summary>
        ''' The trailing "?" lets callers append query parameters; the two-argument GetRequestData
        ''' removes it before adding its own.
        ''' </summary>
        Public ReadOnly Property BlobCall As String
            Get
                If _id <> "" AndAlso
                    _workspaceID <> "" AndAlso
                    _elementID <> "" Then
                    Return "/api/blobelements/d/" + _id + "/w/" + _workspaceID + "/e/" + _elementID + "?"
                End If
                Return ""
            End Get
        End Property

        Public ReadOnly Property BlobCall(ChildElementID As String) As String
            Get
                If _id <> "" AndAlso
                    _workspaceID <> "" Then
                    Return "/api/blobelements/d/" + _id + "/w/" + _workspaceID + "/e/" + ChildElementID + "?"
                End If
                Return ""
            End Get
        End Property
#End Region

#Region "Export STL Call"
        ''' <summary>
        ''' Like BlobCall, this needs ExtractElementData to have found this document's element.
        ''' </summary>
        Public ReadOnly Property ExportSTLCall As String
            Get
                If _id <> "" AndAlso
                    _workspaceID <> "" AndAlso
                    _elementID <> "" Then
                    Return "/api/documents/d/" + _id + "/w/" + _workspaceID + "/e/" + _elementID + "/export"
                End If
                Return ""
            End Get
        End Property

        Public ReadOnly Property ExportSTLCall(ChildElementID As String) As String
            Get
                If _id <> "" AndAlso
                    _workspaceID <> "" Then
                    Return "/api/documents/d/" + _id + "/w/" + _workspaceID + "/e/" + ChildElementID + "/export"
                End If
                Return ""
            End Get
        End Property

#End Region

#Region "Export Part STL Call"
        ''' <summary>
        ''' Unlike ExportPartAsSTLCall, this path targets the whole part studio element.
        ''' </summary>
        Public ReadOnly Property ExportPartToSTLCall(ChildElementID As String) As String
            Get
                If _id <> "" AndAlso
                    _workspaceID <> "" Then
                    Return "/api/partstudios/d/" + _id + "/w/" + _workspaceID + "/e/" + ChildElementID + "/stl"
                End If
                Return ""
            End Get
            '                    /api/partstudios/d/{did}/w/{wid}/e/{eid}/stl?
        End Property
#End Region

#Region "Get Element Parts"
        Public ReadOnly Property GetElementPartsCall(ChildElementID As String) As String
            Get
                If _id <> "" AndAlso
                    _workspaceID <> "" Then
                    Return "/api/parts/d/" + _id + "/w/" + _workspaceID + "/e/" + ChildElementID
                End If
                Return ""
            End Get
            '                    /api/parts/d/{did}/w/{wid}/e/{eid}?
        End Property
#End Region

#Region "Export Part as STL"
        Public ReadOnly Property ExportPartAsSTLCall(ChildElementID As String, PartID As String) As String
            Get
                If _id <> "" AndAlso
                    _workspaceID <> "" Then
                    Return "/api/parts/d/" + _id + "/w/" + _workspaceID + "/e/" + ChildElementID + "/partid/" + PartID + "/stl"
                End If
                Return ""
            End Get
            '                /api/parts/d/{did}/w/{wid}/e/{eid}/partid/{pid}/stl?
        End Property
#End Region

#Region "Get Thumbnail"
        ''' <summary>
        ''' Runs only once, and only when a thumbnail href was found and not yet loaded. After
        ''' loading, _thumbnail holds a WPF Image instead of the href string, so the type Thumbnail
        ''' returns depends on ThumbnailIsLoaded. Download errors reach the code that set the
        ''' property.
        ''' </summary>
        Private Sub LoadThumbnail(Token As String)
            If _thumbnailIsAvailable AndAlso Not _thumbnailIsLoaded Then
                Dim WebClient = New Net.WebClient()
                WebClient.Headers.Add("Authorization: Bearer " + Token)
                Dim imageBytes As Byte() = WebClient.DownloadData(CStr(_thumbnail))

                Dim image As System.Windows.Controls.Image = New System.Windows.Controls.Image
                Dim strm = New IO.MemoryStream(imageBytes)
                strm.Position = 0
                Dim bmp = New System.Windows.Media.Imaging.BitmapImage()
                bmp.BeginInit()
                bmp.StreamSource = strm
                bmp.EndInit()
                image.Source = bmp
                _thumbnail = image
                _thumbnailIsLoaded = True
            End If
        End Sub
#End Region

    End Class
#End Region

#End Region

End Class
