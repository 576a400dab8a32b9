' Runs the main window's startup sequence when it loads. It prepares the application folder and
' write permission, resolves the INI and settings files (each may point to a reference file),
' loads language data, checks licensing, then sets up the 3D view, runs any command-line import
' and shows the window. MainWindow_Loaded runs the steps in a fixed order because later steps read
' state that earlier ones fill in: INI before CFG, CFG before AppCFG, and the license flags before
' visibility and toolbar updates. Each step first sets AppErrs.FnName or AppErrs.FnPt, so the
' error state records which stage was running. Most steps report or swallow their own exceptions
' so startup can go on.
Option Compare Text

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.Windows.Input
Imports System.IO
Imports System.Timers
Imports LogicNP.CryptoLicensing
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Math
Imports System.Globalization
Imports InStep.Schedule
Imports System.Windows.Controls.TextBox
Imports InStep.s3d
Imports System.Windows.Media.Media3D
Imports System.Configuration
Imports system.text.RegularExpressions


''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class f
    Inherits System.Windows.Window

#Region " Variables "
    ' Debug Variables
    Private _DEMO_ONLY_ As Boolean
    ''' <summary>
    ''' Cleared together with the other license flags when getLicenseStatus reports an expired
    ''' license.
    ''' </summary>
    Private _DEBUG_MODE_ As Boolean
    ''' <summary>
    ''' Stays False for the whole load handler and is set True only as its last step, after the
    ''' window has been shown.
    ''' </summary>
    Private _allowPostUIUpdates As Boolean

    ''' <summary>
    ''' False while startup runs; set True just before the command-line import, so that import runs
    ''' with it on.
    ''' </summary>
    Private _SelUpdate As Boolean

    ' Variables

    Private _FELicenseOK As Boolean             'Individual license flags
    ''' <summary>
    ''' Cleared as a group on expiry or when no basic license exists, and set as a group by a
    ''' new-purchase activation or the demo choice.
    ''' </summary>
    Private _DesignLicenseOK As Boolean
    Private _BasicLicenseOK As Boolean
    Private _CommandPromptOnlyOK As Boolean
    ''' <summary>
    ''' Shared by every instance of the window; read at the end of loading and written by license
    ''' activation.
    ''' </summary>
    Private Shared _kL As keyLoader

#End Region

#Region "Local Subs"

    ''' <summary>
    ''' Order matters here: SetStartupINI must run before SetStartupCFG, which reads Reference_CFG
    ''' from INI, and SetStartupCFG before LoadAppCFG, which copies CFG.WorkUnits. The outer Try
    ''' only shows a message box. The inner Try closes the window, and the handler returns early
    ''' when the language file fails or a license or online check returns True.
    ''' </summary>
    Private Sub MainWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        AppErrs.FnName = "MainLoad"
        AppErrs.FnPt = 1
        Try
            ' Passed ByRef to SetStartupCFG, which sets it when registration should be uploaded;
            ' it is then handed to CheckRegistrationUploadRepetition.
            Dim tmpReturn As Boolean = False
            _SelUpdate = False
            Dim startSplash As System.Threading.Thread = Nothing
            ' Holds the result of the command-line read; the import itself is put off until the
            ' window checks below are done.
            Dim importFromCL As String = ""

            Try
                If _DesignLicenseOK OrElse _FELicenseOK Then
                    ' A command line with more than one argument, the program path included,
                    ' means arguments were passed. The window stays invisible until startup
                    ' finishes and Opacity is set back to 1 further down.
                    Dim t() As String = Environment.GetCommandLineArgs()
                    If t.Length > 1 Then
                        Me.Opacity = 0
                    End If
                End If
            Catch ex As Exception

            End Try

            AppErrs.FnPt = 2
            CheckStartupAppPaths()

            AppErrs.FnPt = 3
            Try
                ' Every later number parse and format on this thread uses en-US rules, whatever
                ' the user's own culture is.
                System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US", True)
            Catch ex As Exception
                MsgBox("Error Getting/Setting Culture Info. Please report issue to support@helpdesk.example .")
            End Try

            AppErrs.FnPt = 4
            Try
                CheckStartupPermissions()
                setVisibilities()
                SetStartupVisibilities()

                AppErrs.FnPt = 5
                SetStartupINI()

                SetStartupCFG(tmpReturn)
                Dim delim() As Char = {","c}

                AppErrs.FnPt = 6
                LoadAppCFG()

                AppErrs.FnPt = 7
                GetStartupLANG(startSplash)

                ' If the language file can't be read, the window closes and the handler returns
                ' before any license check runs.
                Try
                    LANG = New moduleLANG.LanguageData(AppInfo.AppPath & AppInfo.LangFileName)
                Catch ex As Exception
                    MsgBox("Unable to load Language file (Error: " & ex.Message & "). Please make sure that there is a file named " & vbNewLine & """" & AppInfo.LangFileName & """" & vbNewLine & "located in " & """" & AppInfo.AppPath & """. Please report if this error continues." & vbNewLine & "Exiting...", MsgBoxStyle.Critical, "Unable to continue")
                    Me.Close()
                    Exit Sub
                End Try

                If Not LANG Is Nothing Then Dim newlanghandler As New InStep.AppLang(LANG)

                AppErrs.FnPt = 8
                ' If the "Launch Surface Repair" entry translates and the file has no version or
                ' version "0", the version is stamped and the file is written back. Errors here
                ' are ignored.
                Try
                    Dim tmp As String = ""
                    If LANG.TryTranslate("Launch Surface Repair", tmp) Then
                        If LANG.FileVersion Is Nothing OrElse LANG.FileVersion = "0" Then
                            LANG.FileVersion = "230"
                            LANG.WriteXMLData(AppInfo.AppPath & AppInfo.LangFileName)
                        End If
                    End If
                Catch ex As Exception

                End Try

                AppErrs.FnPt = 9
                Try
                    UpdateLanguageItems()
                Catch ex As Exception
                    MsgBox("Unabled to Load Language for GUI", MsgBoxStyle.Information, "Error updating language")
                End Try

                AppErrs.FnPt = 10
                ' Demo mode forces the startup error wizard setting to "auto".
                If _DEMO_ONLY_ Then
                    CFG.StartupErrorWiz = "auto"
                End If

                updateLicenseStatus()

                ' A True return means startup must stop, either from an expired license or from
                ' having no basic license.
                If SetStartupLicenseSettings() Then Exit Sub

                If CheckForOnlineVerify() Then Exit Sub

                CheckIntlCommaDelim()

                AppErrs.FnPt = 11
                ' Clears the scene's ambient and directional lights before the CFG-driven display
                ' setup below.
                RemoveAllAmbientLights()
                RemoveAllDirectionalLights()

                AppErrs.FnPt = 12
                UpdateCFGParameters()

                AppErrs.FnPt = 13
                CreateBasicGDMLs()

                AppErrs.FnPt = 14
                SetDisplaySettings()

                AppErrs.FnPt = 15
                UpdateUIVisibilityFromINI()

                AppErrs.FnPt = 16
                Try
                    ' Only reads the command line here; the file is imported after the license,
                    ' update and window checks, once _SelUpdate is True.
                    importFromCL = CommandLineAccess_OLD()
                Catch ex As Exception
                    MsgBox(LANG.Translate("Attempt to load from command line failed") & "!", MsgBoxStyle.Critical, LANG.Translate("Command Line Input Error"))
                End Try

                ' Passing Nothing for sender and args runs the update-check menu handler directly
                ' from code.
                Call mnuCheckForUpdate(Nothing, Nothing)

                AppErrs.FnPt = 17
            Catch ex As Exception
                ErrorHandling(ex.Message, "Loading", ex)
                Me.Close()
                Exit Sub
            End Try

            AppErrs.FnPt = 18
            setDemoMenuItems(startSplash)

            AppErrs.FnPt = 19
            'Check User Language
            AppInfo.SelCulture = System.Threading.Thread.CurrentThread.CurrentCulture.Clone

            AppErrs.FnPt = 20
            CheckRegistrationUploadRepetition(tmpReturn)

            AppErrs.FnPt = 21
            CheckStartupForAvailableUpdate()

            AppErrs.FnPt = 22
            CheckStartupForWindowDefinition()

            AppErrs.FnPt = 23
            _SelUpdate = True
            Try
                ' An empty result means there is nothing to import; any failure in the import is
                ' ignored.
                If importFromCL <> "" Then
                    FileImportCMD(importFromCL)
                End If
            Catch ex As Exception
            End Try

            AppErrs.FnPt = 24
            ' In command-prompt-only mode the window stays invisible, prints usage help to the
            ' console, waits for Enter and then closes. In every other mode the window becomes
            ' visible here.
            If _CommandPromptOnlyOK Then
                Me.Opacity = 0
                If _CLcmd Is Nothing Then _CLcmd = New commandLine
                _CLcmd.WriteLine("")
                _CLcmd.WriteLine("No command parameters have been provided. Please restart the application and provide the necessary parameters or type instep /? for help")
                _CLcmd.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)
                Me.Close()
            Else
                Me.Opacity = 1
            End If

            AppErrs.FnPt = 25
            If _kL.IsFreeTrial Then
                EnableTitleCountdownTimer()
            End If

            AppErrs.FnPt = 26
            Dim zF As Double
            ' A zFar value in the INI replaces the existing zFarValue; when the key is missing or
            ' won't parse, the current value stays.
            If INI.TryGet("zFar", zF) Then
                zFarValue = zF
            End If

            Try
                Camera3D.FarPlaneDistance = zFarValue
            Catch ex As Exception
            End Try

            AppErrs.FnPt = 27
            ' Sends any error stored during startup without blocking the UI thread.
            If AppErrs.hasStoredError Then
                AppErrs.SubmitCurrentErrAsync()
            End If

            _allowPostUIUpdates = True

            AppErrs.FnPt = 28
        Catch ex As Exception
            MsgBox("Error during Startup (please report): " & ex.Message.ToString(), MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Checking for the proper paths at startup (reports back issues in the message box
    ''' </summary>
    Private Sub CheckStartupAppPaths()
        AppErrs.FnName = "chkStartupAppPath"

        Try
            If Not My.Computer.FileSystem.GetDirectoryInfo(AppInfo.AppPath).Exists Then
                My.Computer.FileSystem.GetDirectoryInfo(AppInfo.AppPath).Create()
            End If
        Catch ex As Exception
            MsgBox("Error in creating App Path: " & ex.Message & vbNewLine & "Please report")
        End Try
    End Sub

    ''' <summary>
    ''' We make sure we have folder access/write permissions to store the configuration file
    ''' </summary>
    Private Sub CheckStartupPermissions()

        AppErrs.FnName = "chkStartupPerm"
        ' The permission covers only the settings file path, not the whole folder.
        Dim p As New Security.Permissions.FileIOPermission(Security.Permissions.FileIOPermissionAccess.Write, AppInfo.AppPath & "settings.cfg")
        Try
            p.Demand()
        Catch ex As Security.SecurityException
            MessageBox.Show("Permission to save data was denied which will prevent the application from executing correctly." & vbNewLine & "Please re-run with correct privileges. Exiting...")
            Me.Close()
        Catch ex As Exception
            MessageBox.Show("File IO Error:" & vbNewLine & ex.Message & vbNewLine & "Exiting Application...")
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Empty; called during startup right after setVisibilities.
    ''' </summary>
    Private Sub SetStartupVisibilities()
    End Sub

    ''' <summary>
    ''' Initialize the internal application INI cache file. App will run on its own ini or on a reference ini (appointed inside its own local ini file).
    ''' </summary>
    Private Sub SetStartupINI()

        AppErrs.FnName = "startupSetInI"

        Try
            If Not My.Computer.FileSystem.FileExists(AppInfo.AppPath & "app.ini") Then
                CreateDefaultINIFile(AppInfo.AppPath & "app.ini")
            Else
                INI = New ExternalFileIO(AppInfo.AppPath & "app.ini", False)

                Dim refINI As String = ""
                'Try to find a reference .ini instead 
                If INI.TryGet("Reference_INI", refINI) Then
                    ' Option Compare Text already makes this test case-insensitive; a value of
                    ' "false" means no reference file.
                    If refINI.ToLower = "false" Then refINI = ""

                    Try
                        ' A reference path that doesn't exist falls back to the local file without
                        ' any message.
                        If Not My.Computer.FileSystem.FileExists(refINI) Then refINI = ""
                        If refINI <> "" Then
                            ' The second argument is True for a reference file and False for the
                            ' local app.ini.
                            INI = New ExternalFileIO(refINI, True)
                        End If
                    Catch ex As Exception
                        refINI = ""
                        MsgBox("Error using Reference INI file: " & vbNewLine & ex.Message & vbNewLine & "Using local/default file")
                    End Try
                End If

                ' Reached when there is no usable reference, whether it was missing, set to false
                ' or failed to load.
                If refINI = "" Then
                    'No usable reference INI, so we use the local one
                    INI = New ExternalFileIO(AppInfo.AppPath & "app.ini", False)
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Initialize the external settings file for the application. Application will run on external settings or a reference settings file (appointed in the application's own INI file)
    ''' </summary>
    Private Sub SetStartupCFG(ByRef UploadRegistration As Boolean)

        AppErrs.FnName = "startupSetCFG"
        Try
            Dim setReferenceCFG As String = ""
            ' A missing settings file is taken as a first run and flags registration for upload.
            If Not My.Computer.FileSystem.FileExists(AppInfo.AppPath & "settings.cfg") Then
                UploadRegistration = True
            End If

            If INI.TryGet("Reference_CFG", setReferenceCFG) Then


                If setReferenceCFG.ToLower = "false" Then setReferenceCFG = ""
                Try
                    If setReferenceCFG <> "" Then
                        ' If this construction throws, the catch below runs before the local
                        ' settings.cfg is deleted or overwritten.
                        CFG = New modExtSettings.ExternalSettings(setReferenceCFG, LANG)
                        CFG = Nothing
                        If My.Computer.FileSystem.FileExists(AppInfo.AppPath & "settings.cfg") Then
                            ' The old local file goes to the recycle bin, and errors show a
                            ' dialog, before the reference copy replaces it.
                            My.Computer.FileSystem.DeleteFile(AppInfo.AppPath & "settings.cfg", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                        End If
                        My.Computer.FileSystem.CopyFile(setReferenceCFG, AppInfo.AppPath & "settings.cfg", True)
                        CFG = New modExtSettings.ExternalSettings(AppInfo.AppPath & "settings.cfg", LANG)
                    End If
                Catch ex As Exception
                    setReferenceCFG = ""
                    MsgBox("Error using Reference CFG file: " & vbNewLine & ex.Message & vbNewLine & "Using local/default file")
                End Try

                ' Also covers a reference entry that was empty, "false" or failed in the block
                ' above.
                If setReferenceCFG = "" Then
                    CFG = New modExtSettings.ExternalSettings(AppInfo.AppPath & "settings.cfg", LANG)
                End If
            Else
                CFG = New modExtSettings.ExternalSettings(AppInfo.AppPath & "settings.cfg", LANG)
            End If

            Try
                Dim isSingle As Single
                ' A version that won't parse, or that is below AppInfo.AppNum, is overwritten with
                ' AppNum, saved, and flags upload. Example: stored "2.1" with AppNum 2.3 gives
                ' isSingle 2.1 < 2.3, so both are updated; stored "2.3" leaves the file unchanged.
                If Not Single.TryParse(CFG.ConfigVersion, isSingle) Then
                    CFG.ConfigVersion = AppInfo.AppNum.ToString
                    CFG.SaveToFile()
                    UploadRegistration = True
                Else
                    If isSingle < AppInfo.AppNum Then
                        CFG.ConfigVersion = AppInfo.AppNum.ToString
                        CFG.SaveToFile()
                        UploadRegistration = True
                    End If
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            MsgBox(ex.Message.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Load the InsTep settings
    ''' </summary>
    Private Sub LoadAppCFG()
        AppErrs.FnName = "startupLoadCFG"
        Try
            Dim setFile As String = AppInfo.AppPath & "settings.ini"
            Dim dirThere = My.Computer.FileSystem.FileExists(setFile)
            AppCFG.Load(setFile)

            AppCFG.Main.WorkUnits = CFG.WorkUnits

            AppCFG.Save()
        Catch ex As Exception
            MsgBox(ex.Message.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Load the GUI language file
    ''' </summary>
    Private Sub GetStartupLANG(ByRef WaitScreen As System.Threading.Thread)
        AppErrs.FnName = "statupLoadLANG"

        ' "Nil" stays when the language file already exists or a prompt is declined.
        AppInfo.SelLang = "Nil"

        If Not My.Computer.FileSystem.FileExists(AppInfo.AppPath & AppInfo.LangFileName) Then
            Try
                Dim getEngVsNonEngName() As String = AppInfo.UsrCulture.EnglishName.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim ctyEngName As String = getEngVsNonEngName(0)

                If ctyEngName.ToLower <> "english" Then
                    If ctyEngName.ToLower = "german" Then

                        ' Chr(228) is the a-umlaut in the German title. This branch always exits
                        ' after the prompt, so the translation path below never runs for German.
                        Dim resp1 As MsgBoxResult = MsgBox("Deutsch als Standard laden?", MsgBoxStyle.YesNo, "Sprache ausw" & Chr(228) & "hlen")
                        If resp1 = vbYes Then
                            Dim webUpdater As New System.Net.WebClient
                            If My.Computer.FileSystem.FileExists(AppInfo.AppPath & AppInfo.LangFileName) Then
                                My.Computer.FileSystem.RenameFile(AppInfo.AppPath & AppInfo.LangFileName, Mid(AppInfo.LangFileName, 1, Len(AppInfo.LangFileName) - 4) & "_OLD" & ".xml")
                            End If
                            Me.Cursor = Cursors.Wait
                            ' Downloads the first online language file to the local language file
                            ' path, with a wait cursor while it runs.
                            webUpdater.DownloadFile(AppInfo.OnlineLanguageFiles(0), AppInfo.AppPath & AppInfo.LangFileName)
                            Me.Cursor = Nothing

                            AppInfo.SelLang = "GER"
                        End If

                        Exit Sub
                    End If
                    Try
                        ' The splash runs on its own STA background thread so it can show WPF
                        ' content while the texts below are translated. Being a background thread,
                        ' it can't keep the process alive.
                        WaitScreen = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf StartSplashScreen))
                        WaitScreen.SetApartmentState(System.Threading.ApartmentState.STA)
                        WaitScreen.IsBackground = True
                        WaitScreen.Start()
                    Catch ex As Exception

                    End Try

                    Dim getUserCultureName() As String = AppInfo.UsrCulture.Name.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)

                    ' Built from the culture name's first part, "de-AT" giving "en|de", and used
                    ' as the translation pair for the prompt texts.
                    Dim Messer As String = "en|" & getUserCultureName(0)

                    Dim detLangFm As New moduleLANG.LanguageEquivalent(LANG)

                    Dim startTxt As String = "Detected Language"
                    Dim logMsg As String = ""

                    logMsg &= detLangFm.TranslateText(startTxt, Messer) & ": " & AppInfo.UsrCulture.DisplayName & "." & vbNewLine
                    startTxt = "Start Translation"
                    logMsg &= detLangFm.TranslateText(startTxt, Messer) & "?"

                    Dim tmstring As String = detLangFm.TranslateText("Convert Language", Messer)

                    ' The splash is aborted before the prompt so it doesn't stay over the message
                    ' box.
                    If Not WaitScreen Is Nothing Then
                        Try
                            If WaitScreen.IsAlive Then
                                WaitScreen.Abort()
                            End If
                            WaitScreen = Nothing
                        Catch ex As Exception
                        End Try
                    End If

                    If MsgBox(logMsg, MsgBoxStyle.YesNo, tmstring & "?") = MsgBoxResult.Yes Then
                        ' The dialog is owned by this window and wired to the import, export, load
                        ' and auto-translate handlers. It starts an automatic update before it is
                        ' shown modally.
                        Dim comLang As New windowLang(AppInfo.UsrCulture)
                        AppInfo.SelLang = AppInfo.UsrCulture.DisplayName
                        comLang.Owner = Me
                        comLang.SetLanguage = LANG
                        AddHandler comLang.ExportLanguageTXT, AddressOf ExportLanguageTXT
                        AddHandler comLang.ImportLanguageTXT, AddressOf ImportLanguageTXT
                        AddHandler comLang.LoadLanguageXML, AddressOf LoadLanguageXML
                        AddHandler comLang.AutoTranslate, AddressOf AutoConvert
                        comLang.AutoUpdateLanuage()
                        comLang.ShowDialog()
                    End If
                Else
                    AppInfo.SelLang = "ENG"
                End If
            Catch ex As Exception
                ' On any failure the splash is aborted and the cursor reset, so no wait state is
                ' left behind before the English fallback message.
                Try
                    If Not WaitScreen Is Nothing Then
                        If WaitScreen.IsAlive Then
                            WaitScreen.Abort()
                        End If
                        WaitScreen = Nothing
                    End If
                Catch ex2 As Exception
                End Try

                Me.Cursor = Nothing
                MsgBox("Failed to compare user language. Using English as default")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checks for license status and sets visibilities in UI accordingly. Also looks for demo to present the trial option
    ''' </summary>
    Private Function SetStartupLicenseSettings() As Boolean
        AppErrs.FnName = "statupGetLicStatus"

        Dim CloseFlag As Boolean = False
        Dim setRegForm As Boolean = False

        ' A result of -1 means expired; setRegForm is filled ByRef by the call.
        If getLicenseStatus(setRegForm) = -1 Then
            MsgBox(AppLang.Trans("License has expired. Reverting Settings", "."), MsgBoxStyle.Information)
            _DesignLicenseOK = False
            _FELicenseOK = False
            _BasicLicenseOK = False
            _DEBUG_MODE_ = False
            _DEMO_ONLY_ = False
            _CommandPromptOnlyOK = False

            CloseFlag = True
        End If

        ' Refreshes the status unless all three license flags are already set.
        If Not (_BasicLicenseOK AndAlso _DesignLicenseOK AndAlso _FELicenseOK) Then
            updateLicenseStatus()
        End If

        ' Without the FE license, the request-license menu item and its separator are shown.
        If Not _FELicenseOK Then
            sep_RequestLicDlg.Visibility = Windows.Visibility.Visible
            Menu_RequestLicDlg.Visibility = Windows.Visibility.Visible
        End If

        If Not _BasicLicenseOK Then
            Dim licWindow As New windowLicensing(LANG)
            licWindow.ShowDialog()

            ' Choosing to close the app closes the window here, but the rest of this function
            ' still runs.
            If licWindow.UserAction = windowLicensing.LicenseActivationAction.CloseApp Then Me.Close()

            If licWindow.UserAction = windowLicensing.LicenseActivationAction.ActivatedNewPurchase Then
                _FELicenseOK = True
                _DesignLicenseOK = True
                _BasicLicenseOK = True
                _DEMO_ONLY_ = False
                _kL.IsOnshapeFE30 = True

                setVisibilities()

                adjustToolbars()
            ElseIf licWindow.UserAction > windowLicensing.LicenseActivationAction.ProceedFEOEM Then
                updateLicenseStatus()
            End If

            ' Choosing the demo sets all three license flags and demo mode, even after an
            ' activation choice above.
            If licWindow.UseDemo Then
                _FELicenseOK = True
                _DesignLicenseOK = True
                _BasicLicenseOK = True
                _DEMO_ONLY_ = True
            End If
        End If

        ' Still no basic license after the dialog: the flags are reset to command-prompt-only and
        ' the application shuts down.
        If Not _BasicLicenseOK Then
            _FELicenseOK = False
            _DesignLicenseOK = False
            _BasicLicenseOK = False
            _DEMO_ONLY_ = False
            _CommandPromptOnlyOK = True

            MsgBox(AppLang.Trans("No License defined", ". ") & AppLang.Trans("Exiting", "."), MsgBoxStyle.Critical, "No license available.")
            System.Windows.Application.Current.Shutdown()
            CloseFlag = True
        End If

        ' Runs on every path, so menus and toolbars match the final flags before the caller acts
        ' on the return value.
        setVisibilities()

        adjustToolbars()

        Return CloseFlag

    End Function

#End Region

End Class
