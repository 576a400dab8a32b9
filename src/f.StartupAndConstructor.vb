Option Compare Text
Imports LogicNP.CryptoLicensing
Imports System.IO
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports System.Windows
Imports System.Threading
Imports System.Globalization
Imports System.Threading.Thread
Imports System.Security.Permissions

Partial Public Class f
    Inherits Window

    Private _INFO As AppInfo = New AppInfo

    Dim _geomIssuesNeedsUpdating As Boolean = True
    Dim _showIssueIndicatorsInErrWiz As Boolean = False
    Dim _fileIOerrors As String = ""
    Dim _errWindowLoading As Boolean = False

    Dim UnitScale As Single = 0.0254 'default choice of "inch".
    Dim UnitName As String = "inch"



#Region " 3D View vars "

    Dim _3DEnabled As Boolean = False

    Dim _STLinBinary As String = "binary"

    Dim _ViewMode As Integer = ModelViewMode.Faces

    Dim _FacetsConsolidated As Boolean = False 'show only outer loop of STL mesh
    Dim _LoadSurfacesFromPlanarElements As Boolean = False 'a version 1.1.2 feature change. It alters version 1.1.1 of how simple non-port-hole surfaces were coded in the JSON file.


#End Region

    Dim _fileExportName As String = ""

#Region " Declarations "


    Private DebugMode As Boolean = False

    'The following arraylist will contain files in System.IO.Path.GetTempPath()
    'that need to be deleted when the app closes
    Public TmpFilesToDelete As New ArrayList

    'WPF/3D
    Dim mCenter As Point3D = New Point3D(0, 0, 0)
    Dim mRotation As Double = 0
    Dim mSensitivities() As Double = New Double(8) {}

    ' Used for running in Anaglyph Mode
    Dim _AnaglyphOffset As New Vector3D(0.2F, 0.0, 0.0)

    ' Variables used to choose the selected body when clicking on the object tree node(s).
    Dim _TriadVisible As Boolean = True

    'WPF/3D: Custom coloring option variables.
    Dim _3DColorL As Color = Color.FromRgb(0, 179, 38) 'changed Dimension Arrow color
    Dim _3DColorR As Color = Color.FromRgb(179, 0, 38) 'changed Dimension Arrow color
    Dim _3DBackColorTop As Color = Colors.Black
    Dim _3DBackColorBottom As Color = Colors.White
    Dim _2DBackColorTop As Color = Color.FromArgb(255, 78, 78, 78) ' Dark gray, almost black
    Dim _2DBackColorBottom As Color = Colors.DarkGray
    Dim _2DDirectionalLights As Color = Colors.White
    Dim _2DAmbientLight As Color = Colors.LightBlue

    Dim _VisSpecPwr As Single = 30
    Dim _VisDiffOp As Single = 1.0
    Dim _VisSpecOp As Single = 0.3
    Dim _VisEmissOp As Single = 0.5

#End Region


    Dim refreshCenter As Boolean = True

#Region " Shared Variables "

#End Region

    Private validationKey As String = "YOUR_VALIDATION_KEY"
    Private _isCLMode As Boolean = False
    Private _CLverbosity As Integer = 1

    ''' <summary>
    ''' Returns True when the program must treat the license as unusable and False when it may go
    ''' on. The decision rests on _kL after GetLicenseStatus runs: no value means every license flag
    ''' is cleared. When _kL(12) is set, the user name must appear in a downloaded list, or the
    ''' flags are cleared and deactivation is tried. Any exception thrown out of the body also
    ''' returns True.
    ''' </summary>
    Private Function CheckForOnlineVerify() As Boolean
        FnName = "statupCheckOnlineVerify"
        Try

            '_kl set only if an allowed license is valid 
            Dim licenseStatusFlag As Boolean = False
            ' The checks below rely on this call leaving _kL either set or Nothing. The flag
            ' passed in is not read again in this method.
            GetLicenseStatus(licenseStatusFlag)

            'Key load error 
            If _kL Is Nothing Then
                _DesignLicenseOK = False
                _FELicenseOK = False
                _BasicLicenseOK = False
                _DEBUG_MODE_ = False 'user cannot save/open files
                _DEMO_ONLY_ = False
                _CommandPromptOnlyOK = False
                Return True
            End If

            ' Starts as False (the Boolean default). It becomes True only when a downloaded name
            ' matches the current user.
            Dim allowKeyStatus As Boolean 'This is qualified by the presence of an internet connection

            ' When _kL(12) is false, no download is made and the method returns False at once.
            If _kL(12) Then

                allowKeyStatus = False
                Dim AppDownloader As New Net.WebClient()
                Dim userListText As String = ""

                Try

                    ' One retry with the same request follows a failed download. If the retry also
                    ' throws, the Finally still sets userListText to "null" before the exception
                    ' reaches the outer Catch, so the "null" branch below shows the connection
                    ' message.
                    Try
                        userListText = AppDownloader.DownloadString("https://licensing.example/instep/users.txt")
                    Catch e As Exception
                        userListText = AppDownloader.DownloadString("https://licensing.example/instep/users.txt")
                    Finally
                        If userListText = "" Then
                            allowKeyStatus = False
                            userListText = "null"
                        End If
                    End Try

                    ' Splitting on CR and LF as separate separators, with empty entries dropped,
                    ' turns "a" CR LF "b" into just "a" and "b". Mixed line endings therefore give
                    ' the same list.
                    Dim UserListArray As [String]() = userListText.Split(New String() {vbLf, vbCr, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

                    Dim CurUsr As String = _kL.UserName

                    For Each usrName As String In UserListArray
                        ' Under Option Compare Text this match ignores case, so "Smith" matches
                        ' "SMITH".
                        If usrName = CurUsr Then
                            allowKeyStatus = True
                            Exit For
                        ElseIf Mid(usrName, 1, 2) = "<!" Then
                            allowKeyStatus = False
                            Exit For
                        End If
                    Next

                Catch ex As Exception
                    allowKeyStatus = False
                End Try

                ' The "null" marker tells a failed download apart from a name that was not found.
                ' Only the failed download gets the internet connection message.
                If allowKeyStatus = False Then
                    If userListText = "null" Then
                        _DesignLicenseOK = False
                        _FELicenseOK = False
                        _BasicLicenseOK = False
                        _DEBUG_MODE_ = False 'user cannot save/open files
                        _DEMO_ONLY_ = False
                        _CommandPromptOnlyOK = False
                        MsgBox("Unable to validate key online. Please make sure that you have a valid internet connection and restart the application to try again.", CType(MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, MsgBoxStyle), "Validation Failed")
                    End If
                End If

                ' Runs for both a failed download and a missing name. The flags are cleared again,
                ' so the no-match case ends in the same state.
                If allowKeyStatus = False Then

                    _DesignLicenseOK = False
                    _FELicenseOK = False
                    _BasicLicenseOK = False
                    _DEBUG_MODE_ = False 'user cannot save/open files
                    _DEMO_ONLY_ = False
                    _CommandPromptOnlyOK = False

                    Dim mse As String = ""
                    Dim msx As String = ""
                    ' Always True here, so a successful deactivation always writes the log.
                    Dim fixLicByDecativation As Boolean = True

                    Try

                        If _kL.IsBasic Then 'Make sure a Basic license is present and able to be deactivated
                            ' On return, mse and msx hold the messages from the deactivation call.
                            ' msx is reported when deactivation fails.
                            If _kL.DeactivateKey(mse, msx) = True Then
                                Dim logName As String = "key_deactivate.log" 'default on save/original.

                                Dim KeyPath = AppInfo.ExePath
                                ' Create a FileIOPermission object to pass in.
                                Dim writePermission As New FileIOPermission(FileIOPermissionAccess.Write, String.Concat(AppInfo.AppPath, "settings.cfg"))

                                'check access of file status to see which folder to save status or error file to.
                                Dim noAccessPermissions As Boolean = False
                                ' noAccessPermissions becomes True only when Demand does not
                                ' throw. Both outcomes set KeyPath to AppInfo.AppPath; only the
                                ' console message differs.
                                Try
                                    ' Demand permission; if access is denied  will be thrown.
                                    writePermission.Demand()
                                    noAccessPermissions = True

                                Catch s As System.Security.SecurityException

                                Catch ex As Exception

                                End Try

                                If noAccessPermissions = True Then
                                    If _CLcmd IsNot Nothing Then _CLcmd.WriteLine("Writing Log to /AppData Folder")

                                    KeyPath = AppInfo.AppPath
                                Else
                                    If _CLcmd IsNot Nothing Then _CLcmd.WriteLine("Writing Log to /Exe Folder")

                                    KeyPath = AppInfo.AppPath
                                End If

                                If fixLicByDecativation Then
                                    ' The second argument True opens the log for appending, so
                                    ' each deactivation adds an entry instead of replacing earlier
                                    ' ones.
                                    Dim sw As New StreamWriter(String.Concat(KeyPath, logName), True, AppInfo.SysEncoding)

                                    sw.WriteLine("Deactivation " & Now.ToUniversalTime.ToString & " by " & _kL.UserEmail & " :")
                                    sw.WriteLine(mse)
                                    sw.WriteLine(_kL.LicenseStatus.ToString) 'information cannot be gathered after the deactivation.
                                    sw.Close()
                                    sw.Dispose()
                                End If

                                If _CLcmd IsNot Nothing Then _CLcmd.WriteLine("")
                                If _CLcmd IsNot Nothing Then _CLcmd.WriteLine("Key Deactivation Successful")
                                If _CLcmd IsNot Nothing Then _CLcmd.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)
                            Else

                                If _CLcmd IsNot Nothing Then _CLcmd.WriteLine("Key Deactivation Failed: " & msx)
                                If _CLcmd IsNot Nothing Then _CLcmd.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)
                            End If
                        Else
                            If _CLcmd IsNot Nothing Then _CLcmd.WriteLine("No Key found")
                            If _CLcmd IsNot Nothing Then _CLcmd.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)
                        End If

                    Catch ex As Exception
                        If _CLcmd IsNot Nothing Then _CLcmd.WriteLine("Generic Error: " & ex.Message & vbCrLf & msx)
                        If _CLcmd IsNot Nothing Then _CLcmd.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)
                    End Try

                    ' Shown whatever the deactivation outcome, including when it threw.
                    ' updateLicenseStatus then refreshes state from the cleared flags before True
                    ' is returned.
                    MsgBox("License no longer available. Please contact " & AppInfo.SupportEmail & " if you feel this is in error")
                    updateLicenseStatus()
                    Return True

                Else
                    ' Reached only when the user name matched, so the current flags are kept and
                    ' the method reports success with False.
                    updateLicenseStatus()
                    Return False
                End If
            Else
                'Bypassed key
                Return False 'no key
            End If

        Catch ex As Exception
            ' Any exception that escapes the inner handlers counts as a failed check. The license
            ' flags keep whatever values they had reached at that point.
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Sets _intlCommaDelim in two steps: first from how the current culture formats a number, then
    ''' overridden by CFG.Delimiter. For example, a culture that formats 0.1 as "0,1" gives True,
    ''' but a Delimiter of "." still forces False.
    ''' </summary>
    Private Sub CheckIntlCommaDelim()
        FnName = "checkCommaDelim"
        If Format(0.1F, "0.0") = "0.1" Then
            _intlCommaDelim = False
        Else
            _intlCommaDelim = True
        End If

        If CFG.Delimiter = "." Then
            _intlCommaDelim = False 'english numbering
        ElseIf CFG.Delimiter = "," Then
            _intlCommaDelim = True
        Else
            ' Any Delimiter other than "." or "," keeps the value taken from the culture test
            ' above.
            _intlCommaDelim = _intlCommaDelim
        End If

    End Sub


#Region "DisplayStartup"

    ''' <summary>
    ''' Maps CFG.GraphicalDisplayOptions to hit testing, pixel snapping and edge mode for V3D.
    ''' "graphics" and "performance" both turn off hit testing on V3D; every other value, "Quality"
    ''' included, keeps it on. Errors are swallowed, so whatever settings were already applied stay
    ''' in place.
    ''' </summary>
    Private Sub SetDisplaySettings()
        FnName = "statupSetDisplaySettings"
        Try

            If CFG.GraphicalDisplayOptions.ToLower = "graphics" Then
                V3D.IsHitTestVisible = False
                SnapsToDevicePixels = False
                RenderOptions.SetEdgeMode(V3D, EdgeMode.Aliased)
            ElseIf CFG.GraphicalDisplayOptions.ToLower = "performance" Then
                V3D.IsHitTestVisible = False
                SnapsToDevicePixels = True
                RenderOptions.SetEdgeMode(V3D, EdgeMode.Unspecified)
            Else 'e.g "Quality"
                V3D.IsHitTestVisible = True
                SnapsToDevicePixels = True
                RenderOptions.SetEdgeMode(V3D, EdgeMode.Unspecified)

            End If



        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' UploadRegistration is ByRef. Status 1, 3 or any value of 0 or below sets it True; status 2
    ''' or 4 and above leaves the caller's value as it was. A non-numeric status is reset to "0"
    ''' without changing the flag on this call.
    ''' </summary>
    Private Sub CheckRegistrationUploadRepetition(ByRef UploadRegistration As Boolean)
        FnName = "startupSetUploadRep"

        Dim CfgStatus As Integer
        If Integer.TryParse(CFG.ConfigStatus, CfgStatus) Then
            If CfgStatus = 1 OrElse CfgStatus = 3 Then
                UploadRegistration = True
            ElseIf CfgStatus <= 0 Then
                UploadRegistration = True
            End If

        Else
            CFG.ConfigStatus = "0"
        End If

        If UploadRegistration Then
            Try
                ' The status is written as "1" before the upload starts. Because 1 is one of the
                ' upload values, the next startup uploads again unless ConfigStatus is changed to
                ' 2 or 4 or above somewhere else.
                CFG.ConfigStatus = "1"
                CFG.SaveToFile()
            Catch ex As Exception

            End Try

            Try
                Dim trd As New Thread(AddressOf UploadAnonymousRegistration)
                trd.SetApartmentState(System.Threading.ApartmentState.STA)
                trd.IsBackground = True 'so that if the application closes, the thread is too.
                ' The worker thread receives the user culture, the selected language and the
                ' culture captured on this thread, bundled in one tuple passed to Start.
                Dim pram As Tuple(Of CultureInfo, String, CultureInfo) = New Tuple(Of CultureInfo, String, CultureInfo)(AppInfo.UsrCulture, AppInfo.SelLang, CultureInfo.CurrentCulture)
                trd.Start(pram)
            Catch ex As Exception
                ' If the thread cannot be created or started, the caller sees False even though
                ' ConfigStatus was already saved as "1".
                UploadRegistration = False
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Counts down CFG.StartupsBeforeCheckForUpdate by one on each startup. A value of "2" becomes
    ''' "1", then "0", and the check runs on the third startup. After a check starts, the counter is
    ''' reset to "5". With no network, the counter stays at 0 or below, so the check is tried again
    ''' next time. A non-numeric value does nothing.
    ''' </summary>
    Private Sub CheckStartupForAvailableUpdate()
        FnName = "startupCheckUpdateAvail"
        Try

            Dim CountCheck As Integer
            If Integer.TryParse(CFG.StartupsBeforeCheckForUpdate, CountCheck) Then

                If CountCheck <= 0 Then
                    Dim CheckForInternet As Boolean = My.Computer.Network.IsAvailable()
                    If CheckForInternet = True Then
                        Dim trd As New Thread(AddressOf CheckForUpdatesInMenuItem)
                        trd.SetApartmentState(System.Threading.ApartmentState.STA)
                        trd.IsBackground = True 'so that if the application closes, the thread is too.
                        trd.Start()

                        CFG.StartupsBeforeCheckForUpdate = "5"
                        CFG.SaveToFile()
                    End If
                Else
                    CountCheck -= 1
                    CFG.StartupsBeforeCheckForUpdate = CountCheck.ToString
                    CFG.SaveToFile()
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Restores the main window position saved by MainWindow_Closing under "windowMain". A saved
    ''' height or width below 50 is taken as a request to maximize; closing while maximized stores a
    ''' width of 49, which triggers exactly that.
    ''' </summary>
    Private Sub CheckStartupForWindowDefinition()
        Dim tmpname = FnName
        Try
            Dim posVals As Tuple(Of Integer, Integer, Integer, Integer) = GetPostionValues("windowMain")

            FnName = "startupCheckWindowDef"
            ' FnPt values mark how far the method got, alongside FnName, and are reset to 0 in the
            ' Finally block.
            FnPt = 10
            If posVals IsNot Nothing Then
                FnPt = 11
                Dim PosTop As Integer = posVals.Item1
                Dim PosLeft As Integer = posVals.Item2
                Dim PosHeight As Integer = posVals.Item3
                Dim PosWidth As Integer = posVals.Item4
                FnPt = 20
                If PosHeight < 50 OrElse PosWidth < 50 Then
                    FnPt = 30
                    WindowState = WindowState.Maximized
                Else
                    FnPt = 40
                    Top = CDbl(PosTop)
                    Left = CDbl(PosLeft)

                    Height = CDbl(PosHeight)
                    Width = CDbl(PosWidth)
                End If
                FnPt = 50
            End If

        Catch ex As Exception

        Finally
            ' FnName is set back to the caller's value saved in tmpname. The assignment just
            ' before it is overwritten immediately.
            FnPt = 0
            FnName = "startupCheckWindowDefEnd"
            FnName = tmpname
        End Try
    End Sub

    ''' <summary>
    ''' Saves the window geometry, saves the configuration and deletes temporary files, with each
    ''' step in its own Try so one failure does not stop the others. The application is shut down
    ''' only when _CLcmd is Nothing.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing

        FnName = "closingMainWindow"

        Try
            ' A NaN Top becomes -1, which blocks the save below. Any window left of or above the
            ' screen origin is also not saved.
            Dim PosTop As Integer = If(Double.IsNaN(Top), -1, CInt(Top))
            Dim PosLeft As Integer = If(Double.IsNaN(Left), 0, CInt(Left))
            Dim PosHeight As Integer = If(Double.IsNaN(Height), 0, CInt(Height))
            Dim PosWidth As Integer = If(Double.IsNaN(Width), 0, CInt(Width))

            If WindowState = WindowState.Maximized Then
                ' 49 is one below the 50 threshold in CheckStartupForWindowDefinition, so a
                ' maximized window reopens maximized.
                PosWidth = 49 'minimum size
            End If

            If PosTop >= 0 AndAlso PosLeft >= 0 Then AddPositionValues("windowMain", PosTop, PosLeft, PosHeight, PosWidth)

        Catch ex As Exception

        End Try

        Try
            If CFG IsNot Nothing Then
                CFG.SaveToFile()
            End If
        Catch ex As Exception

        End Try

        Try
            ' A new CryptoLicense instance is created and disposed at once; it holds no state from
            ' the license checks.
            Dim cryptoLic As New CryptoLicense
            cryptoLic.Dispose()
        Catch ex As Exception

        End Try
        Try
            GC.Collect() 'clear memory cache
        Catch ex As Exception

        End Try
        Try
            ' The file is sent to the Recycle Bin, and only error dialogs are shown to the user.
            If My.Computer.FileSystem.FileExists(String.Concat(AppInfo.AppPath, "tmp.txt")) Then
                My.Computer.FileSystem.DeleteFile(String.Concat(AppInfo.AppPath, "tmp.txt"), FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
            End If
        Catch ex As Exception

        End Try
        Dim i As Integer
        Try
            If TmpFilesToDelete.Count > 0 Then
                ' Each file has its own Try, so one file that cannot be deleted does not stop the
                ' rest from being deleted.
                For i = 0 To TmpFilesToDelete.Count - 1
                    Try
                        Dim tmpFile As String = CType(TmpFilesToDelete(i), String)
                        My.Computer.FileSystem.DeleteFile(tmpFile, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                    Catch ex As Exception

                    End Try
                Next
            End If
        Catch ex As Exception

        End Try

        'release the TDxDevice if exists
        If (TDXDevice IsNot Nothing) AndAlso (TDXDevice.IsConnected = True) Then
            TDXDevice.Disconnect()
            MyBase.Finalize()
        End If

        Try
            ' Sets the thread culture back to the user's culture, if one was recorded.
            If AppInfo.UsrCulture IsNot Nothing Then CurrentThread.CurrentCulture = AppInfo.UsrCulture
        Catch ex As Exception

        End Try

        ' Shutdown(0) ends the WPF application with exit code 0. When _CLcmd is set, the
        ' application is not shut down here.
        If _CLcmd Is Nothing Then
            Windows.Application.Current.Shutdown(0)
        End If
    End Sub

#Region "WPF_Constructor & MainWindow"
    ''' <summary>
    ''' InitializeComponent creates the elements declared in markup. Named controls such as V3D and
    ''' the menu items exist only after it has run.
    ''' </summary>
    Public Sub New()

        MyBase.New()
        ' This call is required by the WPF designer.


        InitializeComponent()


        ' Any subsequent code is placed after InitializeComponent().
    End Sub

#End Region

    ''' <summary>
    ''' Toggles the demo menu, the buy-license items and the import controls on _DEMO_ONLY_. Open,
    ''' Save and the license request items are collapsed in both modes.
    ''' </summary>
    Private Sub setVisibilities()
        ' Hide Open, Save, and Import buttons based on DEMO Trial mode
        FnName = "setMainWinVisibilities"

        If _DEMO_ONLY_ = True Then

            Menu_Import.Visibility = Windows.Visibility.Collapsed
            ' Only the demo branch sets IsEnabled. The other branch changes Visibility only, so
            ' Menu_Import keeps whatever enabled state it already had.
            Menu_Import.IsEnabled = False
            BtnImport.Visibility = Windows.Visibility.Collapsed

            mnu_Demo.Visibility = Windows.Visibility.Visible
            mnu_Demo.Background = Media.Brushes.Red
            menuBuyLicense.Visibility = Windows.Visibility.Visible
            Menu_BuyLicense.Visibility = Windows.Visibility.Collapsed
            Menu_BuyLicenseSeparator.Visibility = Windows.Visibility.Collapsed

            BtnAppendImport.Visibility = Windows.Visibility.Collapsed
        Else
            Menu_Import.Visibility = Windows.Visibility.Visible
            BtnImport.Visibility = Windows.Visibility.Visible

            mnu_Demo.Visibility = Windows.Visibility.Collapsed
            mnu_Demo.Background = Media.Brushes.Transparent
            menuBuyLicense.Visibility = Windows.Visibility.Collapsed
            Menu_BuyLicense.Visibility = Windows.Visibility.Visible
            Menu_BuyLicenseSeparator.Visibility = Windows.Visibility.Visible

        End If

        'Hide the license request items and the Open and Save buttons.
        sep_RequestLicDlg.Visibility = Windows.Visibility.Collapsed
        Menu_RequestLicDlg.Visibility = Windows.Visibility.Collapsed

        Menu_Open.Visibility = Windows.Visibility.Collapsed
        Menu_Save.Visibility = Windows.Visibility.Collapsed
        BtnOpen.Visibility = Windows.Visibility.Collapsed
        BtnSave.Visibility = Windows.Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' In demo mode, starts a splash thread if the caller passed none, fills the demo menu, then
    ''' aborts the splash thread and clears the caller's reference. If filling the menu fails, the
    ''' menu is replaced by one message item and the error is reported. Outside demo mode, the
    ''' reference is dropped without stopping the thread.
    ''' </summary>
    Private Sub setDemoMenuItems(ByRef _wst As System.Threading.Thread)
        FnName = "setDemoItemsInMenu"
        If _DEMO_ONLY_ = True Then


            If _wst Is Nothing Then

                Try
                    _wst = New Thread(New ThreadStart(AddressOf StartSplashScreen))
                    _wst.SetApartmentState(System.Threading.ApartmentState.STA)
                    _wst.IsBackground = True 'so that if the application closes, the thread is too.
                    _wst.Start()

                Catch ex As Exception

                End Try

            End If

            Try
                ' The splash thread is aborted only after population returns, so it stays up while
                ' the menu is filled.
                mnuDemo_Populate(Me, Nothing)
                If _wst IsNot Nothing Then
                    Try

                        If _wst.IsAlive Then _wst.Abort()
                        _wst = Nothing
                    Catch ex As Exception

                    End Try
                End If

            Catch ex As Exception

                mnu_Demo.Items.Clear() 'in case the normal thread added to the menu item was incomplete.
                Dim tmpMenuItem As New MenuItem
                tmpMenuItem.Header = LANG.Translate("Unable to get demo files from web")
                mnu_Demo.Items.Add(tmpMenuItem)
                ErrorHandling(ex.Message, "DemoIndexLoading", ex)

                If _wst IsNot Nothing Then
                    Try
                        If _wst.IsAlive Then _wst.Abort()
                    Catch ex2 As Exception
                        ' The reference is cleared only if Abort throws; after a successful abort
                        ' in this failure path, the caller keeps the thread reference.
                        If _wst IsNot Nothing Then _wst = Nothing
                    Finally

                    End Try

                End If

            End Try
        Else
            ' The reference is cleared without Abort, so a thread that is still running continues
            ' as a background thread.
            If _wst IsNot Nothing Then
                Try
                    _wst = Nothing
                Catch ex As Exception

                End Try
            End If
        End If

    End Sub

End Class
