' Signs the user in to Onshape, uploads a local CAD file for translation and fetches the
' translated part back as a binary STL mesh, records an export target, and edits mesh tolerances.
' Results reach the caller through read-only properties such as ImportData, ExportFileName and
' RunUploadCommand, which are filled before the window closes. Every request uses the token in
' _token, and the user record in _user is loaded once and reused. An import runs in a fixed order:
' upload, read document and translation ids, find workspace and first part studio, poll the
' translation, find the part id, request the STL. Import_Process_Blocking does this on the UI
' thread, while FollowOnImport chains the same stages through BackgroundWorkers.
Option Compare Text

Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports InStep.OnshapeData

''' <summary>
''' Option Compare Text at the top makes each = and Select Case string comparison in this class
''' ignore letter case, so the "Close" caption test and the extension cases also match "CLOSE" or
''' ".STP".
''' </summary>
Public Class onshapeManager

    ''' <summary>
    ''' Shared so that the Shared GetUploadValues can read it. The Cancel caption of btnClose sets
    ''' it, and once it is True the translation-polling loops in GetUploadValues and
    ''' Import_Process_Extract leave their two-second wait within one 200 ms sleep.
    ''' </summary>
    Private Shared _requestCancel As Boolean = False
    ''' <summary>
    ''' An empty string means no session. InitButtons and Login_Process fill it from
    ''' OnshapeOAuth.OAuthKey, logout clears it, and several methods test it before making requests.
    ''' </summary>
    Private _token As String = ""
    ''' <summary>
    ''' Set once from the constructor. InitButtons honours these flags only while a key is present,
    ''' so they have no effect while logged out.
    ''' </summary>
    Private _canUpload As Boolean
    Private _canDownload As Boolean
    ''' <summary>
    ''' Built on first need in Login_Process or btnStatus_Click and then kept, so account details
    ''' are fetched once per window even if the token changes later.
    ''' </summary>
    Private _user As User = Nothing

    Private parentWindow As f = Nothing

    ''' <summary>
    ''' _exFormat keeps the extension with its dot, e.g. ".sat", and _exName keeps the full path
    ''' from the save dialog; both stay empty until Export is confirmed.
    ''' </summary>
    Private _exFormat As String = ""
    Private _exName As String = ""

    ''' <summary>
    ''' CanUploadData governs both the Upload Data and Export buttons, and CanImportData governs the
    ''' Import button; neither has any effect until InitButtons runs from the Loaded event.
    ''' </summary>
    Public Sub New(CanUploadData As Boolean, CanImportData As Boolean)
        InitializeComponent()
        _canUpload = CanUploadData
        _canDownload = CanImportData
        parentWindow = CType(Me.Parent, f)
    End Sub

    ''' <summary>
    ''' Button states are set here rather than in the constructor so they reflect the key that is
    ''' present when the window actually appears.
    ''' </summary>
    Private Sub onshapeManager_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        InitButtons()
    End Sub

    ''' <summary>
    ''' Login state comes from OnshapeOAuth.HasKey, not from _token. When a key exists it is copied
    ''' into _token so later requests use the current key; when none exists, every action button
    ''' except Login is disabled. HideProgress calls this after each operation so the buttons follow
    ''' any login or logout.
    ''' </summary>
    Private Sub InitButtons()
        If OnshapeData.OnshapeOAuth.HasKey Then
            _token = OnshapeData.OnshapeOAuth.OAuthKey
            btnLogin.IsEnabled = False
            btnLogout.IsEnabled = True
            btnImport.IsEnabled = _canDownload
            btnStatus.IsEnabled = True
            If _canUpload Then
                btnUploadData.IsEnabled = True
                btnExport.IsEnabled = True
            Else
                btnUploadData.IsEnabled = False
                btnExport.IsEnabled = False
            End If
        Else
            btnLogin.IsEnabled = True
            btnLogout.IsEnabled = False
            btnImport.IsEnabled = False
            btnStatus.IsEnabled = False
            btnUploadData.IsEnabled = False
            btnExport.IsEnabled = False
        End If

    End Sub

    ''' <summary>
    ''' The button's caption selects its role. "Close" closes the window, while the "Cancel" caption
    ''' set by allowCancel raises the shared cancel flag instead and disables the button, so it
    ''' cannot be pressed twice until something re-enables it.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnClose.Click
        If btnClose.Content.ToString = "Close" Then
            ' When logged in but with units still unknown, btnStatus_Click is called with a
            ' Nothing sender before the window closes; that call loads the user details without
            ' showing the account message box.
            ShowProgress()
            ' attempt to retrieve units if not already
            If _units = "" AndAlso _token <> "" Then btnStatus_Click(Nothing, Nothing)
            Me.Close()
        Else
            _requestCancel = True
            btnClose.IsEnabled = False
        End If
    End Sub


    ''' <summary>
    ''' Dialog filter text: descriptions and patterns alternate, separated by "|", and several
    ''' patterns in one entry are joined by ";". FilterIndex 1 in btnImport_Click picks the first,
    ''' combined entry. An extension offered here but missing from the Select Case in the upload
    ''' code ends the import with the "not recognized" message.
    ''' </summary>
    Private ReadOnly Property ValidImportFilesFilter As String
        Get
            Dim ValidFilesFilter As String = ""
            ValidFilesFilter &= "All supported Formats|*.x_t;*.x_b;*.xmt_txt;*.xmt_bin;*.sat;*.step;*.stp;*.iges;*.igs;*.catpart;*.sldprt;*.ipt;*.prt;*.jt|"
            ValidFilesFilter &= "Parasolid Files (*.x_t,*.xmt_txt)|*.x_t;*.xmt_txt|"
            ValidFilesFilter &= "Parasolid Binary (*.x_b,*.xmt_bin)|*.x_b;*.xmt_bin|"
            ValidFilesFilter &= "SAT Files (*.sat)|*.sat|"
            ValidFilesFilter &= "Step Files (*.step,*.stp)|*.stp;*.step|"
            ValidFilesFilter &= "Iges Files(*.iges,*.igs)|*.iges;*.igs|"
            ValidFilesFilter &= "CATIA Parts (*.catpart)|*.catpart|"
            ValidFilesFilter &= "Solidworks Parts (*.sldprt)|*.sldprt|"
            ValidFilesFilter &= "Inventor Files (*.ipt)|*.ipt|"
            ValidFilesFilter &= "CREO Files (*.prt)|*.prt|"
            ValidFilesFilter &= "JT Files (*.jt)|*.jt|"
            ValidFilesFilter &= "All Files (*.*)|*.*"

            Return ValidFilesFilter
        End Get
    End Property

    ''' <summary>
    ''' Translates the saved extension into an export format name. For example, a chosen
    ''' "C:\parts\bracket.X_T" gives _exFormat ".X_T", which is lowered to ".x_t" and returns
    ''' "PARASOLID". Any other extension, and the empty value before Export is used, returns
    ''' Nothing, so callers have to check for it.
    ''' </summary>
    Public ReadOnly Property ExportFormat As String
        Get
            Dim ExportLowered As String = _exFormat.ToLower
            If ExportLowered = ".x_t" Then
                Return "PARASOLID"
            ElseIf ExportLowered = ".igs" Then
                Return "IGES"
            ElseIf ExportLowered = ".sat" Then
                Return "ACIS"
            ElseIf ExportLowered = ".sldprt" Then
                Return "SOLIDWORKS"
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the same filter format as the import list. With AddExtension set, a name typed without
    ''' an extension gets the extension of the selected entry, so FilterIndex 1 yields ".x_t".
    ''' </summary>
    Private ReadOnly Property ValidExportFilesFilter As String
        Get
            Dim ValidFilesFilter As String = ""
            ValidFilesFilter &= "Parasolid Files (*.x_t)|*.x_t|"
            ValidFilesFilter &= "ACIS Files (*.sat)|*.sat|"
            ValidFilesFilter &= "Iges Files(*.iges,*.igs)|*.iges;*.igs|"
            ValidFilesFilter &= "Solidworks Parts (*.sldprt)|*.sldprt|"
            ValidFilesFilter &= "All Files (*.*)|*.*"

            Return ValidFilesFilter
        End Get
    End Property

    Public ReadOnly Property ExportFileName As String
        Get
            Return _exName
        End Get
    End Property

    ''' <summary>
    ''' Holds whatever GetRequestData returned for the STL request, set by Import_Process_Blocking
    ''' or by the last FollowOnImport stage. It stays Nothing when the import fails, is declined or
    ''' is cancelled, so callers can test ImportData against Nothing.
    ''' </summary>
    Private _data As Object = Nothing
    Public ReadOnly Property ImportData As Object
        Get
            Return _data
        End Get
    End Property

    ''' <summary>
    ''' Keeps the placeholder "file" until an upload succeeds, then holds the picked file's name
    ''' with its extension removed, e.g. "bracket.step" becomes "bracket".
    ''' </summary>
    Private _fileName As String = "file"
    Public ReadOnly Property ImportFileName As String
        Get
            Return _fileName
        End Get
    End Property

    Private _units As String = ""
    ''' <summary>
    ''' Reading this property can make network calls. With units still empty and a token present, it
    ''' runs the quiet btnStatus_Click path, which also hides the progress bar and resets the
    ''' buttons through HideProgress.
    ''' </summary>
    Public ReadOnly Property UserUnits As String
        Get
            ' attempt to retrieve units if not already
            If _units = "" AndAlso _token <> "" Then btnStatus_Click(Nothing, Nothing)
            Return _units
        End Get
    End Property

    ''' <summary>
    ''' Only the Upload Data button sets this, right before closing; the window itself performs no
    ''' upload.
    ''' </summary>
    Private _runUpload As Boolean = False
    Public ReadOnly Property RunUploadCommand As Boolean
        Get
            Return _runUpload
        End Get
    End Property

    ''' <summary>
    ''' Becomes True only when ModifyLicense finds that the "fe30" item is requested, not cancelled
    ''' and has more than zero days; nothing in this class sets it back to False.
    ''' </summary>
    Private _isValidFE30 As Boolean = False
    Public ReadOnly Property HasValidFE30 As Boolean
        Get
            Return _isValidFE30
        End Get
    End Property

    ''' <summary>
    ''' Invoking an empty action at Background priority on the UI dispatcher makes it handle pending
    ''' higher-priority work such as layout and rendering first. This way the bar's new visibility
    ''' is drawn even when the caller then blocks the UI thread, as Import_Process_Blocking does.
    ''' </summary>
    Private Sub ShowProgress()
        prgStatus.Visibility = Visibility.Visible
        Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Background, New Action(Function() prgStatus.Value = prgStatus.Value))
    End Sub

    ''' <summary>
    ''' The signature matches RunWorkerCompleted, so this works both as a worker completion handler
    ''' (btnLogin_Click) and as a direct call; the arguments are ignored. It ends with InitButtons
    ''' so the buttons track any change in login state.
    ''' </summary>
    Private Sub HideProgress(Optional sender As Object = Nothing, Optional e As System.ComponentModel.RunWorkerCompletedEventArgs = Nothing)
        prgStatus.Visibility = Visibility.Hidden
        Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Background, New Action(Function() prgStatus.Value = prgStatus.Value))
        InitButtons()
    End Sub

    ''' <summary>
    ''' Uses the same redraw step as HideProgress but closes the window instead of refreshing
    ''' buttons; FollowOnImport calls it once the STL data is stored.
    ''' </summary>
    Private Sub HideProgressAndClose(Optional sender As Object = Nothing, Optional e As System.ComponentModel.RunWorkerCompletedEventArgs = Nothing)
        prgStatus.Visibility = Visibility.Hidden
        Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Background, New Action(Function() prgStatus.Value = prgStatus.Value))
        Me.Close()
    End Sub

    ''' <summary>
    ''' UseShellExecute is needed to open a web address in the default browser, since a URL is not
    ''' an executable. Any failure is reported with a message rather than thrown.
    ''' </summary>
    Private Sub onshapeImage_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        Try
            Dim ps As Process = New Process()
            Dim psi As ProcessStartInfo = New ProcessStartInfo("https://www.onshape.com/")
            psi.UseShellExecute = True
            psi.WindowStyle = ProcessWindowStyle.Normal
            ps.StartInfo = psi
            ps.Start()
        Catch ex As Exception
            MsgBox("Error [11a]: " & ex.Message)
        End Try
    End Sub

    Private Sub onshapeImage_MouseEnter(sender As Object, e As Input.MouseEventArgs)
        Me.Cursor = System.Windows.Input.Cursors.Hand
    End Sub

    Private Sub onshapeImage_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        ' Setting Cursor to Nothing drops the local override, so the window falls back to its
        ' inherited cursor.
        Me.Cursor = Nothing
    End Sub

    Private Sub btnUploadData_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnUploadData.Click
        _runUpload = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The login runs on a BackgroundWorker so the window stays responsive. HideProgress, as the
    ''' completion handler, hides the bar and refreshes the buttons on the UI thread once
    ''' Login_Process returns.
    ''' </summary>
    Private Sub btnLogin_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnLogin.Click
        ShowProgress()

        Dim bw As BackgroundWorker = New BackgroundWorker With {
            .WorkerReportsProgress = True,
            .WorkerSupportsCancellation = True
            }

        AddHandler bw.DoWork, AddressOf Login_Process
        AddHandler bw.RunWorkerCompleted, AddressOf HideProgress
        bw.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' With no token, only the stored key is cleared. Otherwise a DELETE is sent to the session
    ''' endpoint and its result is cast to an HTTP status; only an OK reply clears the stored key.
    ''' </summary>
    Private Sub btnLogout_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnLogout.Click
        Try
            ShowProgress()
            If _token = "" Then
                OnshapeData.OnshapeOAuth.OAuthKey = ""
                HideProgress()
                InitButtons()
                Return
            End If

            Dim request As OnshapeRequest = New OnshapeRequest(_token, "GET")
            Dim Url As String = OnshapeRequest.Server & "/api/users/session"
            Dim error_item As Object = request.DeleteRequest(Url)
            If error_item IsNot Nothing Then
                Dim res? As Net.HttpStatusCode = CType(error_item, Net.HttpStatusCode)

                If res.HasValue Then
                    If res = Net.HttpStatusCode.OK Then
                        _token = ""
                        OnshapeData.OnshapeOAuth.OAuthKey = ""
                        InitButtons()
                    Else
                        MsgBox("Error [12a]:  " & res.ToString)

                    End If

                Else
                    MsgBox("An error occurred (null [12b])")
                End If

            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try
        ' The local token is cleared whatever the outcome. If the stored key survived a non-OK
        ' reply, InitButtons still sees HasKey and copies the key back into _token, keeping the
        ' logged-in buttons.
        _token = ""
        HideProgress()
        InitButtons()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. The user record is fetched only on the first login in this
    ''' window, and its default units are written to the saved configuration straight away;
    ''' ModifyLicense then applies the billing check.
    ''' </summary>
    Private Sub Login_Process(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

        ' get login data
        _token = OnshapeOAuth.OAuthKey

        If _user Is Nothing Then
            _user = New OnshapeData.User(_token)
            _user.LoadUserDetails()
            AppCFG.Onshape.UserUnits = _user.DefaultUnits
            AppCFG.Save()
        End If

        ModifyLicense()

        InitButtons()
    End Sub

    ''' <summary>
    ''' Queries billing for the "fe30" item. isCancelled ends True only when the item was requested,
    ''' is not marked cancelled and has a day count above zero. For example, not cancelled with 5
    ''' days gives True, while cancelled with 5 days, or not cancelled with 0 days, gives False.
    ''' Only the True case sets _isValidFE30 and goes on to inspect the local key.
    ''' </summary>
    Private Sub ModifyLicense()
        Dim billing As OnshapeData.OnshapeBilling = New OnshapeData.OnshapeBilling(False)

        Dim support = billing.UserData
        Dim applic = billing.AppData

        Dim isCancelled As Boolean = False
        If billing.UserRequestsFE30 Then
            Dim IsCancel = billing.HasBeenCancelled("fe30")
            Dim Days = billing("fe30")

            If IsCancel Then
                isCancelled = False
            Else
                If Days <= 0 Then
                    isCancelled = False
                Else
                    isCancelled = True
                End If
            End If

            If isCancelled Then
                _isValidFE30 = isCancelled
                Dim kload As keyLoader = New keyLoader()
                kload.Load()
                ' For a free-trial key that is also basic, a successful deactivation is recorded
                ' in an appended log file. Every exception in this block is swallowed, so a failed
                ' deactivation or log write shows nothing in the UI.
                If kload.IsFreeTrial Then
                    ' deactivate old key & do not reactivate
                    Dim sActivationKey As String = ""
                    Dim sError As String = ""
                    Dim bWriteOK As Boolean = True

                    Try
                        If kload.IsBasic AndAlso kload.DeactivateKey(sActivationKey, sError) Then
                            Dim sFileOut As String = "key_deactivate.log"
                            Dim sPathOut As String = AppInfo.ExePath
                            Dim bSecurity As Boolean
                            ' The log is written only if a write check passes for the exe folder
                            ' or, failing that, for the app folder. In both passing cases the file
                            ' goes under AppInfo.AppPath, and if both checks fail nothing is
                            ' written.
                            If WritePermissionInExePath(sFileOut, bSecurity) = False Then
                                If WritePermissionInAppPath(sFileOut, bSecurity) = False Then
                                    bWriteOK = False
                                Else
                                    sPathOut = AppInfo.AppPath
                                End If
                            Else
                                sPathOut = AppInfo.AppPath
                            End If

                            If bWriteOK Then

                                ' Path and name are joined by plain concatenation, so
                                ' AppInfo.AppPath has to end with a directory separator. True
                                ' opens the file in append mode, so earlier deactivation records
                                ' are kept.
                                Dim sw As IO.StreamWriter = New IO.StreamWriter(sPathOut + sFileOut, True, AppInfo.SysEncoding)
                                ' The timestamp is converted to UTC and formatted with the current
                                ' culture.
                                sw.WriteLine("Deactivation " & Now.ToUniversalTime.ToString & " by " & kload.UserEmail & " :")
                                sw.WriteLine(sActivationKey)
                                sw.WriteLine(kload.LicenseStatus.ToString)
                                sw.Close()
                                sw.Dispose()
                            End If
                        End If
                    Catch ex2 As Exception

                    End Try
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Demands write access for the named file in the exe folder. Any exception from Demand,
    ''' security-related or not, gives False; otherwise the result is True.
    ''' </summary>
    Private Function WritePermissionInExePath(ByVal FileBaseName As String, ByRef IsSecurityIssue As Boolean) As Boolean
        Dim fPermission As System.Security.Permissions.FileIOPermission = New System.Security.Permissions.FileIOPermission(System.Security.Permissions.FileIOPermissionAccess.Write, AppInfo.ExePath & FileBaseName)
        Try
            fPermission.Demand()
        Catch eSecure As System.Security.SecurityException
            Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Performs the same check as WritePermissionInExePath, applied to the app folder.
    ''' </summary>
    Private Function WritePermissionInAppPath(ByVal FileBaseName As String, ByRef IsSecurityIssue As Boolean) As Boolean
        Dim fPermission As System.Security.Permissions.FileIOPermission = New System.Security.Permissions.FileIOPermission(System.Security.Permissions.FileIOPermissionAccess.Write, AppInfo.AppPath & FileBaseName)
        Try
            fPermission.Demand()
        Catch eSecure As System.Security.SecurityException
            Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Shows account details, or, with a Nothing sender, only makes sure _user is loaded;
    ''' btnClose_Click and UserUnits use that quiet form. If no token exists, it first starts the
    ''' login worker.
    ''' </summary>
    Private Sub btnStatus_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnStatus.Click
        If _token = "" Then Call btnLogin_Click(Nothing, Nothing)
        ShowProgress()

        If _user Is Nothing Then
            _user = New OnshapeData.User(_token)
            _user.LoadUserDetails()
        End If

        ' A Nothing sender marks the quiet call: progress is hidden, buttons are refreshed and no
        ' message box appears.
        If sender Is Nothing Then
            HideProgress()
            Return
        End If

        ' The Company and Units lines appear only when non-empty, so a user with both blank gets
        ' four lines: User, Email, Plan and the ID line.
        Dim Message As String = "User   : " & _user.Name & vbNewLine
        If _user.Company <> "" Then Message &= "Company: " & _user.Company & vbNewLine
        Message &= "Email  : " & _user.Email & vbNewLine
        Message &= "Plan   : " & _user.Plan & vbNewLine
        If _user.DefaultUnits <> "" Then Message &= "Units  : " & _user.DefaultUnits & vbNewLine
        Message &= "Logged in under ID <" & _user.UserID & ">"

        HideProgress()
        MsgBox(Message, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Current User")

    End Sub

    ''' <summary>
    ''' btnClose_Click tests the caption set here, so this switches the close button between closing
    ''' and cancelling.
    ''' </summary>
    Private Sub allowCancel(SetAsCancel As Boolean)
        If SetAsCancel Then
            btnClose.Content = "Cancel"
        Else
            btnClose.Content = "Close"
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick one existing file and runs the whole import synchronously through
    ''' Import_Process_Blocking. The window closes afterwards whether the import succeeded, failed
    ''' or was declined, so callers tell the outcome from ImportData.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnImport.Click
        Dim dlg As New Microsoft.Win32.OpenFileDialog

        dlg.FilterIndex = 1
        dlg.Filter = ValidImportFilesFilter
        dlg.CheckFileExists = True
        dlg.Multiselect = False
        dlg.Title = "Import CAD File into Onshape"
        dlg.ValidateNames = True

        ' ShowDialog returns a nullable Boolean. Comparing it with True succeeds only when the
        ' user confirmed; Cancel gives False.
        If dlg.ShowDialog = True Then
            ShowProgress()
            Dim Parameters As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
            Parameters.Add("fileName", dlg.FileName)
            Import_Process_Blocking(Parameters)
            HideProgress()
            Me.Close()
        End If


    End Sub

    ''' <summary>
    ''' Makes no Onshape request. It only records the chosen path and extension, which are read back
    ''' through ExportFileName and ExportFormat after the window closes.
    ''' </summary>
    Private Sub btnExport_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnExport.Click
        Dim dlg As New Microsoft.Win32.SaveFileDialog

        dlg.FilterIndex = 1
        dlg.Filter = ValidExportFilesFilter
        dlg.AddExtension = True
        dlg.OverwritePrompt = True
        dlg.ValidateNames = True
        dlg.Title = "Export to CAD File via Onshape"
        dlg.ValidateNames = True

        If dlg.ShowDialog = True Then
            ' GetFileInfo does not need the file to exist yet, and Extension includes the dot,
            ' e.g. "out.sldprt" gives ".sldprt".
            Dim pp As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(dlg.FileName)
            _exFormat = pp.Extension
            _exName = dlg.FileName

            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Completion handler that drives the background import. A marker key in each stage's result
    ''' picks the next stage, and the result dictionary becomes that stage's argument.
    ''' "uploadCompleted" leads, after the user agrees, to Import_Process_Extract, and
    ''' "extractComplete" leads to Import_Process_Download. A result with neither marker is the
    ''' download result, whose "data" is stored before closing. A stage that returns early sets no
    ''' result, so TryCast yields Nothing and the chain stops.
    ''' </summary>
    Private Sub FollowOnImport(Optional sender As Object = Nothing, Optional e As System.ComponentModel.RunWorkerCompletedEventArgs = Nothing)
        Dim Params As Dictionary(Of String, Object) = TryCast(e.Result, Dictionary(Of String, Object))

        If Params IsNot Nothing Then

            ' RunWorkerCompleted runs on the UI thread that started the worker, which is why a
            ' message box can be shown directly here.
            If Params.ContainsKey("uploadCompleted") Then
                If MsgBox("Import file as converted facet model?", MsgBoxStyle.YesNo, "Re-Import Data?") = MsgBoxResult.No Then
                    HideProgress()
                    Return
                End If

                ' Each marker is removed before the dictionary is handed on, so the stage it
                ' starts does not receive it.
                Params.Remove("uploadCompleted")
                Dim bw2 As BackgroundWorker = New BackgroundWorker With {
                    .WorkerReportsProgress = False,
                    .WorkerSupportsCancellation = False
                    }
                AddHandler bw2.DoWork, AddressOf Import_Process_Extract
                AddHandler bw2.RunWorkerCompleted, AddressOf FollowOnImport
                bw2.RunWorkerAsync(Params)
            ElseIf Params.ContainsKey("extractComplete") Then
                Params.Remove("extractComplete")
                Dim bw3 As BackgroundWorker = New BackgroundWorker With {
                    .WorkerReportsProgress = False,
                    .WorkerSupportsCancellation = False
                    }
                AddHandler bw3.DoWork, AddressOf Import_Process_Download
                AddHandler bw3.RunWorkerCompleted, AddressOf FollowOnImport
                bw3.RunWorkerAsync(Params)
            Else
                ' Import_Process_Download adds "data" to every result it sets, so this lookup
                ' finds the STL reply.
                _data = Params("data")
                HideProgressAndClose()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Upload stage for the background chain, with the same steps as the first part of
    ''' Import_Process_Blocking. The file is read whole as text with AppInfo.SysEncoding and turned
    ''' back into bytes with the same encoding before posting.
    ''' </summary>
    Private Sub Import_Process_Upload(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim FullFileName As String = TryCast(e.Argument, Dictionary(Of String, Object))("fileName").ToString
        Dim Reader As System.IO.StreamReader = New System.IO.StreamReader(FullFileName, AppInfo.SysEncoding)
        Dim FileData As String = Reader.ReadToEnd
        Reader.Close()
        Reader.Dispose()

        Dim FileInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FullFileName)
        ' Replace removes every occurrence of the extension text from the name, e.g.
        ' "bracket.step" gives "bracket". String.Replace compares exactly and is not affected by
        ' Option Compare.
        Dim FileName As String = FileInfo.Name.Replace(FileInfo.Extension, "")
        Dim FileMode As PackMode
        Dim ImportType As String
        Dim fileData8() As Byte
        Dim JsonSerializer As Serializer
        Dim error_item As Object

        ' (step 1) upload data via PostStringWebRequest
        Select Case FileInfo.Extension.ToLower.Replace(".", "")
            ' The extension is compared without its dot, e.g. ".X_T" becomes "x_t". Most formats
            ' get a trailing newline and octet packing. IGES uses octet without the newline, STEP
            ' uses plain text without it, and Parasolid text uses UTF8 with it. An unknown
            ' extension shows a message and returns without a result.
            Case "sat"
                FileData &= vbNewLine
                FileMode = PackMode.Octet
            Case "igs", "iges"
                FileMode = PackMode.Octet
            Case "stp", "step"
                FileMode = PackMode.Plain
            Case "sldprt"
                FileData &= vbNewLine
                FileMode = PackMode.Octet
            Case "x_t", "xmt_txt"
                FileData &= vbNewLine
                FileMode = PackMode.UTF8
            Case "x_b", "xmt_bin"
                FileData &= vbNewLine
                FileMode = PackMode.Octet
            Case "catprt", "catpart"
                FileData &= vbNewLine
                FileMode = PackMode.Octet
            Case "ipt"
                FileData &= vbNewLine
                FileMode = PackMode.Octet
            Case "prt"
                FileData &= vbNewLine
                FileMode = PackMode.Octet
            Case "jt"
                FileData &= vbNewLine
                FileMode = PackMode.Octet
            Case Else
                MsgBox("Input Extension not recognized. Please select from drop-down box.", MsgBoxStyle.Critical, "Unknown Input Format")
                HideProgress()
                Return
        End Select

        ImportType = FileInfo.Name
        fileData8 = AppInfo.SysEncoding.GetBytes(FileData)

        Dim request As OnshapeRequest = New OnshapeRequest(_token, "GET")

        error_item = request.PostFileWebRequest("/api/documents/upload", fileData8, ImportType, FileMode)

        ' A Nothing, empty or "413" reply counts as failure, and "413" gets its own message about
        ' format support and account limits. Anything else is taken as the JSON body of the upload
        ' response.
        If error_item Is Nothing OrElse error_item.ToString = "" OrElse error_item.ToString = "413" Then
            If error_item IsNot Nothing AndAlso error_item.ToString = "413" Then
                MsgBox("Upload encountered an error. Please make sure that the file format is supported and your Onshape account has not reached its limits.")
            Else
                MsgBox("Upload encountered an unknown error. Please try again or report to " & AppInfo.SupportEmail)
            End If
            HideProgress()
            Return
        Else
            JsonSerializer = New OnshapeData.Serializer(error_item.ToString)

            Dim ReturnValues As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
            ReturnValues.Add("uploadCompleted", True)
            ReturnValues.Add("json", JsonSerializer.JSONData)
            ReturnValues.Add("fileName", FullFileName)
            ReturnValues.Add("filenamebase", FileName)

            e.Result = ReturnValues
            ' Set from the worker thread and read later through ImportFileName.
            _fileName = FileName

        End If
    End Sub

    ''' <summary>
    ''' Extract stage for the background chain. It performs the same lookups as GetUploadValues but
    ''' reports through e.Result. An early Return inside the Try leaves e.Result unset, which ends
    ''' the chain in FollowOnImport.
    ''' </summary>
    Private Sub Import_Process_Extract(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim Parameters As Dictionary(Of String, Object) = TryCast(e.Argument, Dictionary(Of String, Object))
        Dim FullFileName As String = Parameters("fileName").ToString
        Dim oJSON As Object = Parameters("json")
        Dim oArgument As Object = Nothing

        ' step 2) Load TransID, etc via recursive commands
        Dim TransID As String = ""
        Dim DocID As String = ""
        Dim WorkID As String = ""
        Dim ElementID As String = ""
        Dim RunSuccessful As Boolean
        Dim iter As Integer
        allowCancel(True)

        Dim oValues As Dictionary(Of String, Object) = Nothing

        Try
            Dim JsonData As Object = oJSON
            Dim pv As Integer = 0   'progress value - places JSON target

            ' Onshape replies may parse to one object or to an array; for an array, the first
            ' element is used. A value that is neither throws at the cast and lands in the Catch.
            oValues = TryCast(JsonData, Dictionary(Of String, Object))
            oArgument = Nothing
            pv = 1
            If oValues Is Nothing Then
                oValues = TryCast(CType(JsonData, Object())(0), Dictionary(Of String, Object))
            End If
            pv = 2
            ' The upload reply object holds both "id", used as the document id, and
            ' "translationId", the translation started for it.
            If oValues Is Nothing OrElse Not oValues.TryGetValue("id", oArgument) Then
                MsgBox("Document-request Failed. Please contact " & AppInfo.SupportEmail & " if the problem persists")
                Return
            End If
            DocID = oArgument.ToString

            pv = 3
            If oValues Is Nothing OrElse Not oValues.TryGetValue("translationId", oArgument) Then
                MsgBox("Translation-request Failed. Please contact " & AppInfo.SupportEmail & " if the problem persists")
                Return
            End If
            pv = 4
            TransID = oArgument.ToString

            ' (step 3) Get document parent ID
            Dim request As OnshapeRequest = New OnshapeRequest(_token, "GET")
            ' Only the first workspace listed is used.
            Dim error_item As Object = request.GETObjectData(OnshapeRequest.Server & "/api/documents/d/" & DocID & "/workspaces")
            Dim JsonSerializer As Serializer = New OnshapeData.Serializer(error_item.ToString)

            pv = 5
            oValues = TryCast(JsonSerializer.JSONData, Dictionary(Of String, Object))
            If oValues Is Nothing Then
                oValues = TryCast(CType(JsonSerializer.JSONData, Object())(0), Dictionary(Of String, Object))
            End If
            pv = 6
            If oValues Is Nothing OrElse Not oValues.TryGetValue("id", oArgument) Then
                MsgBox("Workspace-request Failed. Please contact " & AppInfo.SupportEmail & " if the problem persists")
                Return
            End If
            WorkID = oArgument.ToString
            pv = 7

            ' (step 4) Get partstudios
            request = New OnshapeRequest(_token, "GET")
            error_item = request.GETObjectData(OnshapeRequest.Server & "/api/documents/d/" & DocID & "/w/" & WorkID & "/elements?elementType=partstudio&withThumbnails=false")
            JsonSerializer = New OnshapeData.Serializer(error_item.ToString)

            pv = 8
            Dim oDict As Object = JsonSerializer.JSONData
            oValues = TryCast(oDict, Dictionary(Of String, Object))
            If oValues Is Nothing Then
                ' An empty part-studio list means none exists yet, so the list is requested again
                ' with no pause between tries. A raw reply of "[ ]" counts as an empty try, and 20
                ' of those give up with a message. Otherwise the parsed value decides, and the
                ' loop also stops once iter exceeds 60.
                If oDict.ToString = "[]" OrElse CType(oDict, Object()).Length = 0 Then
                    RunSuccessful = False
                    iter = 0
                    Do
                        ' FIND ELEMENT ID
                        request = New OnshapeRequest(_token, "GET")
                        error_item = request.GETObjectData(OnshapeRequest.Server & "/api/documents/d/" & DocID & "/w/" & WorkID & "/elements?elementType=partstudio&withThumbnails=false")

                        If error_item.ToString = "[ ]" Then
                            iter += 1
                            If iter >= 20 Then
                                MsgBox("File does not seem to have generated a part studio conversion." & vbNewLine &
                                       "Please check that the input format is supported or manually download the file.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "No Partstudio file found")
                                Return
                            End If
                        Else
                            ' response
                            JsonSerializer = New OnshapeData.Serializer(error_item.ToString)
                            oDict = JsonSerializer.JSONData
                            If oDict.ToString <> "[]" Then
                                RunSuccessful = True
                            Else
                                iter += 1
                            End If
                        End If
                    Loop While Not (RunSuccessful Or iter > 60)

                    If Not RunSuccessful Then
                        MsgBox("Element-request Failed. Please contact " & AppInfo.SupportEmail & " if the problem persists")
                        Return
                    End If
                End If
                ' Only the first part studio is used.
                oValues = TryCast(CType(oDict, Object())(0), Dictionary(Of String, Object))
            End If

            pv = 9

            ' load first data item (we can only handle one)
            If oValues Is Nothing OrElse Not oValues.TryGetValue("id", oArgument) Then
                MsgBox("Element-request Failed. Please contact " & AppInfo.SupportEmail & " if the problem persists")
                Return
            End If
            ElementID = oArgument.ToString

            pv = 10
            Dim ToutValue As Integer = 0
            RunSuccessful = False
            Do
                ' get translation status
                request = New OnshapeRequest(_token, "GET")
                error_item = request.GETObjectData(OnshapeRequest.Server & "/api/translations/" & TransID)
                JsonSerializer = New OnshapeData.Serializer(error_item.ToString)

                ' Applies the same object-or-array handling as above to the translation status.
                oValues = TryCast(JsonSerializer.JSONData, Dictionary(Of String, Object))
                If oValues Is Nothing Then
                    oValues = TryCast(CType(JsonSerializer.JSONData, Object())(0), Dictionary(Of String, Object))
                End If


                If Not oValues Is Nothing AndAlso oValues.TryGetValue("requestState", oArgument) AndAlso oArgument.ToString.ToLower = "done" Then
                    'translation process complete
                    RunSuccessful = True
                    Exit Do
                End If

                ' delay translation status recheck for 2 seconds
                For i As Integer = 0 To 9
                    ' The two-second wait is split into ten 200 ms sleeps, so a Cancel press is
                    ' noticed within about 200 ms. Exit Do here leaves the outer polling loop, not
                    ' just the For.
                    Thread.Sleep(200)
                    If _requestCancel Then Exit Do
                Next

                ' ToutValue runs from 0 through 60, allowing up to 61 status checks, or about two
                ' minutes of waiting plus request time. A cancel also reaches the timed-out
                ' message below, because RunSuccessful is still False.
                ToutValue += 1
            Loop While ToutValue <= 60 AndAlso Not (RunSuccessful)

            pv = 11
            If Not RunSuccessful Then
                MsgBox("Translation timed out. Please download file manually (use the Import function)")
                Return
            End If

        Catch ex As Exception
        End Try

        ' The result merges every key of the last translation-status object with the four ids and
        ' the "extractComplete" marker. Dictionary.Add throws if the status object already holds
        ' one of those key names.
        Dim Results As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        For Each aVal In oValues
            Results.Add(aVal.Key, aVal.Value)
        Next
        Results.Add("docID", DocID)
        Results.Add("transID", TransID)
        Results.Add("workID", WorkID)
        Results.Add("elementID", ElementID)
        Results.Add("extractComplete", True)
        e.Result = Results

    End Sub

    ''' <summary>
    ''' Download stage: finds the part and requests its STL. All four ids must be non-empty;
    ''' otherwise it returns without a result.
    ''' </summary>
    Private Sub Import_Process_Download(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim Parameters As Dictionary(Of String, Object) = TryCast(e.Argument, Dictionary(Of String, Object))
        Dim FullFileName As String = Parameters("fileName").ToString
        Dim TransID As String = Parameters("transID").ToString
        Dim DocID As String = Parameters("docID").ToString
        Dim WorkID As String = Parameters("workID").ToString
        Dim ElementID As String = Parameters("elementID").ToString

        If TransID = "" OrElse DocID = "" OrElse WorkID = "" OrElse ElementID = "" Then
            HideProgress()
            Return
        End If

        Dim request As OnshapeRequest = New OnshapeRequest(_token, "GET")
        Dim RParams As Dictionary(Of String, String) = New Dictionary(Of String, String)
        RParams.Add("withThumbnails", "false")
        Dim RURL As String = "/api/parts/d/" & DocID & "/w/" & WorkID & "/e/" & ElementID
        ' Lists the parts of the element, and the loop takes the partId of the first entry whose
        ' elementId equals ElementID. When none matches, PartID stays empty and the STL path is
        ' built with an empty part segment.
        Dim error_item As Object = request.GetExportData(RURL, RParams)

        Dim JsonSerializer = New OnshapeData.Serializer(error_item.ToString)
        Dim PartID As String = ""
        For Each aItem As Dictionary(Of String, Object) In CType(JsonSerializer.JSONData, Object())
            Dim itemDict As Dictionary(Of String, Object) = TryCast(aItem, Dictionary(Of String, Object))
            Dim elementItem As Object = Nothing
            If itemDict.TryGetValue("elementId", elementItem) AndAlso elementItem.ToString = ElementID Then
                If itemDict.TryGetValue("partId", elementItem) Then
                    PartID = elementItem.ToString
                    Exit For
                End If

            End If

        Next

        ' (step 6) Request the JSON of the Object comprising the Elements to download (final export)
        RParams.Clear()
        RParams.Add("grouping", "true")
        RParams.Add("scale", "1.0")
        RParams.Add("units", AppCFG.Main.WorkUnitName)
        RParams.Add("angleTolerance", AppCFG.Onshape.AngleTolerance.ToString)
        RParams.Add("chordTolerance", AppCFG.Onshape.ChordTolerance.ToString)
        RParams.Add("maxFacetWidth", AppCFG.Onshape.MaxFacetWidth.ToString)
        RParams.Add("minFacetWidth", AppCFG.Onshape.MinFacetWidth.ToString)
        RParams.Add("mode", "binary")
        Dim RDURL As String = "/api/parts/d/" & DocID & "/w/" & WorkID & "/e/" & ElementID & "/partid/" & PartID & "/stl"
        ' The stored tolerance and width settings are sent here exactly as saved, each turned into
        ' text by ToString.
        error_item = request.GetRequestData(RDURL, 3, RParams)

        ' final task: download
        ' Get/Request Data should handle the downloading, but we want a return check
        Dim Results As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Results.Add("completed", True)
        Results.Add("data", error_item)
        e.Result = Results

    End Sub


    ''' <summary>
    ''' Runs the full import on the UI thread. The dispatcher gets to run only during the
    ''' ShowProgress calls and message boxes, which is why ShowProgress is repeated between the
    ''' blocking requests. GetUploadValues supplies the ids that Import_Process_Extract produces in
    ''' the background chain. Any exception shows a message and leaves _data unchanged.
    ''' </summary>
    Private Sub Import_Process_Blocking(Parameters As Object)
        Try
            Dim FullFileName As String = TryCast(Parameters, Dictionary(Of String, Object))("fileName").ToString
            ShowProgress()
            Dim Reader As System.IO.StreamReader = New System.IO.StreamReader(FullFileName, AppInfo.SysEncoding)
            Dim FileData As String = Reader.ReadToEnd
            Reader.Close()
            Reader.Dispose()

            ShowProgress()
            Dim FileInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FullFileName)
            Dim FileName As String = FileInfo.Name.Replace(FileInfo.Extension, "")
            Dim FileMode As PackMode
            Dim ImportType As String
            Dim fileData8() As Byte
            Dim request As OnshapeRequest
            Dim error_item As Object
            Dim JsonSerializer As Serializer

            ' (step 1) upload data via PostStringWebRequest
            Select Case FileInfo.Extension.ToLower.Replace(".", "")
                Case "sat"
                    FileData &= vbNewLine
                    FileMode = PackMode.Octet
                Case "igs", "iges"
                    FileMode = PackMode.Octet
                Case "stp", "step"
                    FileMode = PackMode.Plain
                Case "sldprt"
                    FileData &= vbNewLine
                    FileMode = PackMode.Octet
                Case "x_t", "xmt_txt"
                    FileData &= vbNewLine
                    FileMode = PackMode.UTF8
                Case "x_b", "xmt_bin"
                    FileData &= vbNewLine
                    FileMode = PackMode.Octet
                Case "catprt", "catpart"
                    FileData &= vbNewLine
                    FileMode = PackMode.Octet
                Case "ipt"
                    FileData &= vbNewLine
                    FileMode = PackMode.Octet
                Case "prt"
                    FileData &= vbNewLine
                    FileMode = PackMode.Octet
                Case "jt"
                    FileData &= vbNewLine
                    FileMode = PackMode.Octet
                Case Else
                    MsgBox("Input Extension not recognized. Please select from drop-down box.", MsgBoxStyle.Critical, "Unknown Input Format")
                    HideProgress()
                    Return
            End Select

            ImportType = FileInfo.Name
            fileData8 = AppInfo.SysEncoding.GetBytes(FileData)

            request = New OnshapeRequest(_token, "GET")
            ShowProgress()
            error_item = request.PostFileWebRequest("/api/documents/upload", fileData8, ImportType, FileMode)
            ShowProgress()

            If error_item Is Nothing OrElse error_item.ToString = "" OrElse error_item.ToString = "413" Then
                If error_item IsNot Nothing AndAlso error_item.ToString = "413" Then
                    MsgBox("Upload encountered an error. Please make sure that the file format is supported and your Onshape account has not reached its limits.")
                Else
                    MsgBox("Upload encountered an unknown error. Please try again or report to " & AppInfo.SupportEmail)
                End If
                HideProgress()
                Return
            Else
                JsonSerializer = New OnshapeData.Serializer(error_item.ToString)


                ShowProgress()
                ' The user is asked before any translation lookup. Answering No returns with _data
                ' unchanged and _fileName not updated.
                If MsgBox("Import file as converted facet model?", MsgBoxStyle.YesNo, "Re-Import Data?") = MsgBoxResult.No Then
                    HideProgress()
                    Return
                End If

                _fileName = FileName

                ' step 2) Load TransID, etc via recursive commands
                ShowProgress()
                Dim TransID As String = ""
                Dim DocID As String = ""
                Dim WorkID As String = ""
                Dim ElementID As String = ""
                allowCancel(True)
                ' GetUploadValues fills the ids ByRef as it finds them. A failure leaves the
                ' remaining ones empty, and the check below turns that into a quiet return.
                GetUploadValues(_token, JsonSerializer.JSONData, TransID, DocID, WorkID, ElementID)

                ShowProgress()

                ' TranslationID sufficient
                ' now we just have to load the STL file

                allowCancel(False)
                ' allowCancel(False) restores the "Close" caption, and the button is re-enabled in
                ' case a Cancel press disabled it.
                btnClose.IsEnabled = True

                If TransID = "" OrElse DocID = "" OrElse WorkID = "" OrElse ElementID = "" Then
                    HideProgress()
                    Return
                End If

                request = New OnshapeRequest(_token, "GET")
                Dim RParams As Dictionary(Of String, String) = New Dictionary(Of String, String)
                RParams.Add("withThumbnails", "false")
                'make web request with token authorization
                Dim RURL As String = "/api/parts/d/" & DocID & "/w/" & WorkID & "/e/" & ElementID
                error_item = request.GetExportData(RURL, RParams)

                JsonSerializer = New OnshapeData.Serializer(error_item.ToString)
                Dim PartID As String = ""
                ShowProgress()
                For Each aItem As Dictionary(Of String, Object) In CType(JsonSerializer.JSONData, Object())
                    Dim itemDict As Dictionary(Of String, Object) = TryCast(aItem, Dictionary(Of String, Object))
                    Dim elementItem As Object = Nothing
                    If itemDict.TryGetValue("elementId", elementItem) AndAlso elementItem.ToString = ElementID Then
                        If itemDict.TryGetValue("partId", elementItem) Then
                            PartID = elementItem.ToString
                            Exit For
                        End If

                    End If

                Next

                ShowProgress()
                ' (step 6) Request the JSON of the Object comprising the Elements to download (final export)
                RParams.Clear()
                RParams.Add("grouping", "true")
                RParams.Add("scale", "1.0")
                Dim lmmConverter As Double = 1.0#
                ' lmmConverter turns millimetres into the work unit, e.g. "centimeter" gives 0.1
                ' and "foot" gives 1/304.8. "millimeter" and unrecognised names keep 1.
                Select Case AppCFG.Main.WorkUnitName.ToLower
                    Case "millimeter"
                        lmmConverter = 1.0#
                    Case "centimeter"
                        lmmConverter = 0.1
                    Case "meter"
                        lmmConverter = 0.001
                    Case "inch"
                        lmmConverter = 1.0# / 25.4
                    Case "foot"
                        lmmConverter = 1.0# / 304.8
                    Case "yard"
                        lmmConverter = 1.0# / 914.4
                    Case Else
                        lmmConverter = 1
                End Select
                RParams.Add("units", AppCFG.Main.WorkUnitName)
                ' Angle tolerance is stored in degrees and sent in radians, e.g. 15 becomes
                ' π×15/180 ≈ 0.2618. Chord tolerance is divided by 1000, e.g. 0.5 becomes 0.0005.
                RParams.Add("angleTolerance", (System.Math.PI * AppCFG.Onshape.AngleTolerance / 180.00).ToString)
                RParams.Add("chordTolerance", (AppCFG.Onshape.ChordTolerance / 1000.0).ToString)
                ' Widths are converted from millimeters by lmmConverter, e.g. a width of 2 with work
                ' unit "inch" is sent as about 0.0787.
                RParams.Add("maxFacetWidth", (AppCFG.Onshape.MaxFacetWidth * lmmConverter).ToString)
                RParams.Add("minFacetWidth", (AppCFG.Onshape.MinFacetWidth * lmmConverter).ToString)
                RParams.Add("mode", "binary")
                Dim RDURL As String = "/api/parts/d/" & DocID & "/w/" & WorkID & "/e/" & ElementID & "/partid/" & PartID & "/stl"
                error_item = request.GetRequestData(RDURL, 3, RParams)

                ' final task: download
                ' Get/Request Data should handle the downloading, but we want a return check
                ShowProgress()
                Dim Results As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
                Results.Add("completed", True)
                Results.Add("data", error_item)
                ShowProgress()
                ' The raw GetRequestData result is what callers read through ImportData.
                _data = error_item
            End If
        Catch ex As Exception
            MsgBox("Error [13a]: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Shared so it can run with only a token. It walks the upload reply, the workspace, the first
    ''' part studio and the translation status in turn, writing each id to its ByRef output as soon
    ''' as it is found. An early Return leaves later outputs as the caller passed them. A caught
    ''' exception stores the last pv step reached in ErrItem; for example, a failed cast after pv =
    ''' 5 gives 5.
    ''' </summary>
    Public Shared Sub GetUploadValues(Token As String, ReturnData As Object, ByRef TranslationID As String, ByRef DocumentID As String, ByRef WorkspaceID As String, ByRef ElementID As String, Optional ByRef ErrItem As Integer = 0)
        Dim pv As Integer = 0   'progress value - places JSON target

        ' state variables that need to be caught
        Dim strDocID As String = ""
        Dim strTransID As String = ""
        Dim strWorkID As String = ""
        Dim strElementID As String = ""

        Try
            Dim oValues As Dictionary(Of String, Object) = TryCast(ReturnData, Dictionary(Of String, Object))
            Dim oArgument As Object = Nothing
            pv = 1
            If oValues Is Nothing Then
                oValues = TryCast(CType(ReturnData, Object())(0), Dictionary(Of String, Object))
            End If
            pv = 2
            If oValues Is Nothing OrElse Not oValues.TryGetValue("id", oArgument) Then
                MsgBox("Document-request Failed. Please contact " & AppInfo.SupportEmail & " if the problem persists")
                Return
            End If

            strDocID = oArgument.ToString
            DocumentID = strDocID

            pv = 3
            If oValues Is Nothing OrElse Not oValues.TryGetValue("translationId", oArgument) Then
                MsgBox("Translation-request Failed. Please contact " & AppInfo.SupportEmail & " if the problem persists")
                Return
            End If
            pv = 4
            strTransID = oArgument.ToString
            TranslationID = strTransID

            ' (step 3) Get document parent ID
            Dim request As OnshapeRequest = New OnshapeRequest(Token, "GET")
            Dim error_item As Object = request.GETObjectData(OnshapeRequest.Server & "/api/documents/d/" & strDocID & "/workspaces")
            Dim JsonSerializer As Serializer = New OnshapeData.Serializer(error_item.ToString)

            pv = 5
            oValues = TryCast(JsonSerializer.JSONData, Dictionary(Of String, Object))
            If oValues Is Nothing Then
                oValues = TryCast(CType(JsonSerializer.JSONData, Object())(0), Dictionary(Of String, Object))
            End If
            pv = 6
            If oValues Is Nothing OrElse Not oValues.TryGetValue("id", oArgument) Then
                MsgBox("Workspace-request Failed. Please contact " & AppInfo.SupportEmail & " if the problem persists")
                Return
            End If
            strWorkID = oArgument.ToString
            WorkspaceID = strWorkID
            pv = 7

            ' (step 4) Get partstudios
            request = New OnshapeRequest(Token, "GET")
            error_item = request.GETObjectData(OnshapeRequest.Server & "/api/documents/d/" & strDocID & "/w/" & strWorkID & "/elements?elementType=partstudio&withThumbnails=false")
            JsonSerializer = New OnshapeData.Serializer(error_item.ToString)

            pv = 8
            Dim oDict As Object = JsonSerializer.JSONData
            oValues = TryCast(oDict, Dictionary(Of String, Object))
            If oValues Is Nothing Then
                If oDict.ToString = "[]" OrElse CType(oDict, Object()).Length = 0 Then
                    Dim RunSuccessful As Boolean = False
                    Dim iter As Integer = 0
                    Do
                        ' FIND ELEMENT ID
                        request = New OnshapeRequest(Token, "GET")
                        error_item = request.GETObjectData(OnshapeRequest.Server & "/api/documents/d/" & strDocID & "/w/" & strWorkID & "/elements?elementType=partstudio&withThumbnails=false")

                        ' Raw "[ ]" text counts as an empty reply, and 20 such replies end the
                        ' search with a message.
                        If error_item.ToString = "[ ]" Then
                            iter += 1
                            If iter >= 20 Then
                                MsgBox("File does not seem to have generated a part studio conversion." & vbNewLine &
                                       "Please check that the input format is supported or manually download the file.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "No Partstudio file found")
                                Return
                            End If
                        Else
                            ' response
                            JsonSerializer = New OnshapeData.Serializer(error_item.ToString)
                            oDict = JsonSerializer.JSONData
                            If oDict.ToString <> "[]" Then
                                RunSuccessful = True
                            Else
                                iter += 1
                            End If
                        End If
                    Loop While Not (RunSuccessful Or iter > 60)

                    If Not RunSuccessful Then
                        MsgBox("Element-request Failed. Please contact " & AppInfo.SupportEmail & " if the problem persists")
                        Return
                    End If
                End If
                ' Only the first part studio is used.
                oValues = TryCast(CType(oDict, Object())(0), Dictionary(Of String, Object))
            End If

            pv = 9

            ' load first data item (we can only handle one)
            If oValues Is Nothing OrElse Not oValues.TryGetValue("id", oArgument) Then
                MsgBox("Element-request Failed. Please contact " & AppInfo.SupportEmail & " if the problem persists")
                Return
            End If
            strElementID = oArgument.ToString
            ElementID = strElementID


            pv = 10
            Dim ToutValue As Integer = 0
            Dim RunSuccessful2 As Boolean = False
            Do
                ' get translation status
                request = New OnshapeRequest(Token, "GET")
                error_item = request.GETObjectData(OnshapeRequest.Server & "/api/translations/" & strTransID)
                JsonSerializer = New OnshapeData.Serializer(error_item.ToString)

                oValues = TryCast(JsonSerializer.JSONData, Dictionary(Of String, Object))
                If oValues Is Nothing Then
                    oValues = TryCast(CType(JsonSerializer.JSONData, Object())(0), Dictionary(Of String, Object))
                End If


                If Not oValues Is Nothing AndAlso oValues.TryGetValue("requestState", oArgument) AndAlso oArgument.ToString.ToLower = "done" Then
                    'translation process complete
                    RunSuccessful2 = True
                    Exit Do
                End If

                ' delay translation status recheck for 2 seconds
                For i As Integer = 0 To 9
                    Thread.Sleep(200)
                    If _requestCancel Then Exit Do
                Next

                ToutValue += 1
            Loop While ToutValue <= 60 AndAlso Not (RunSuccessful2)

            pv = 11
            If Not RunSuccessful2 Then
                MsgBox("Translation timed out. Please download file manually (use the Import function)")
                Return
            End If
        Catch ex As Exception
            ' pv records how far parsing got, so ErrItem tells the caller which step failed. The
            ' exception itself is discarded and no message is shown.
            ErrItem = pv
        End Try

    End Sub


    ''' <summary>
    ''' Copies the four stored tolerances into the settings dialog and shows it modally. The values
    ''' are written back and the configuration saved only when isAccept is True; otherwise the
    ''' stored settings are untouched.
    ''' </summary>
    Private Sub btnSettings_Click() Handles btnSettings.Click
        Dim a01 As Double = AppCFG.Onshape.AngleTolerance
        Dim a02 As Double = AppCFG.Onshape.ChordTolerance
        Dim a03 As Double = AppCFG.Onshape.MinFacetWidth
        Dim a04 As Double = AppCFG.Onshape.MaxFacetWidth

        Dim osc As onshapeConfig = New onshapeConfig
        osc.AngleTol = a01
        osc.ChordTol = a02
        osc.MinFacetWidth = a03
        osc.MaxFacetWidth = a04

        osc.ShowDialog()

        If osc.isAccept = True Then
            AppCFG.Onshape.AngleTolerance = osc.AngleTol
            AppCFG.Onshape.ChordTolerance = osc.ChordTol
            AppCFG.Onshape.MinFacetWidth = osc.MinFacetWidth
            AppCFG.Onshape.MaxFacetWidth = osc.MaxFacetWidth
            AppCFG.Save()

        End If

    End Sub

End Class
