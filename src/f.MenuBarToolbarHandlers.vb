' Handles the main window's menu bar and toolbar clicks: resetting the app's files, showing about
' and license text, opening web pages, bug reporting, re-running the licensing dialog, checking
' for a newer version and forwarding toolbar buttons to their menu handlers. Most handlers first
' call SetCulture with AppInfo.AppCulture and then work inside a Try whose Catch fills
' AppErrs.FnName and AppErrs.ErrEx, calls AppErrs.SubmitCurrentErrAsync and shows a message.
' Several handlers also write AppErrs.FnPt at checkpoints, so the value current at a failure shows
' how far the handler got. The licensing and onshapeManager handlers change the shared flags
' _FELicenseOK, _DesignLicenseOK, _BasicLicenseOK and _DEMO_ONLY_, which the toolbar and import
' controls are then adjusted to.
Option Compare Text
Imports System.Xml
Imports System.Windows
Imports System.Windows.Media
Imports System.Runtime.InteropServices
Imports System.Windows.Input
Imports LogicNP.CryptoLicensing
Imports System.Net
Imports moduleFunctions
Imports System.Media
Imports moduleLANG
Partial Public Class f
    Inherits System.Windows.Window
#Region "Variables"


#End Region
#Region "Menubar"

    ''' <summary>
    ''' After a confirmation, tries to send the language file, the configuration file and app.ini to
    ''' the recycle bin, each in its own Try so that one failure does not stop the others. With
    ''' UIOption.AllDialogs the user can cancel a deletion; that raises an exception and counts as a
    ''' failure for that file. AppInfo.AppPath is joined directly to "app.ini", so it must end with
    ''' a path separator.
    ''' </summary>
    Private Sub mnuResetApp() Handles mnu_ResetConfigs.Click
        AppErrs.UserSteps.Add("MainMenuResetClicked")
        Dim LangLoc As String = LANG.FileLocation
        Dim ConLoc As String = CFG.ExternalFile
        Dim LangDel As Boolean = False
        Dim ConDel As Boolean = False
        Dim InitDel As Boolean = False
        Try
            ' Answering No leaves every file in place and skips the window close below.
            If MsgBox("Delete userLanguage.xml, settings.cfg and app.ini in " & vbCrLf & AppInfo.AppPath & "?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                Exit Sub
            End If
            Try
                My.Computer.FileSystem.DeleteFile(LangLoc, Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                LangDel = True
            Catch ex As Exception
                LangDel = False
            End Try
            Try
                My.Computer.FileSystem.DeleteFile(ConLoc, Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                ConDel = True
            Catch ex As Exception
                ConDel = False
            End Try
            Try
                My.Computer.FileSystem.DeleteFile(AppInfo.AppPath & "app.ini", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                InitDel = True
            Catch ex As Exception
                InitDel = False
            End Try
            ' Each flag records one file's outcome, and the branches pick a message naming the
            ' files that failed; e.g. LangDel False with ConDel and InitDel True reports only the
            ' language file.
            If LangDel = False OrElse ConDel = False OrElse InitDel = False Then
                If LangDel = False AndAlso ConDel = True AndAlso InitDel = True Then
                    MsgBox("Language file was not deleted", MsgBoxStyle.Critical, "Error Deleting Language File")
                ElseIf LangDel = True AndAlso ConDel = False AndAlso InitDel = True Then
                    MsgBox("Configuration file was not deleted", MsgBoxStyle.Critical, "Error Deleting Language File")
                ElseIf LangDel = True AndAlso ConDel = True AndAlso InitDel = False Then
                    MsgBox("Initialization file was not deleted", MsgBoxStyle.Critical, "Error Deleting Language File")
                ElseIf LangDel = False AndAlso ConDel = False AndAlso InitDel = False Then
                    MsgBox("Language, Configuration and Initialization files were not deleted", MsgBoxStyle.Critical, "Error Deleting Files")
                ElseIf LangDel = False AndAlso ConDel = False AndAlso InitDel = True Then
                    MsgBox("Language and Configuration files were not deleted", MsgBoxStyle.Critical, "Error Deleting Files")
                ElseIf LangDel = False AndAlso ConDel = True AndAlso InitDel = False Then
                    MsgBox("Language and Initialization files were not deleted", MsgBoxStyle.Critical, "Error Deleting Files")
                ElseIf LangDel = True AndAlso ConDel = False AndAlso InitDel = False Then
                    MsgBox("Configuration and Initialization files were not deleted", MsgBoxStyle.Critical, "Error Deleting Files")
                Else
                    MsgBox("Configuration file was not deleted", MsgBoxStyle.Critical, "Error Configuration Language File")
                End If
            Else
                MsgBox("Files were successfully deleted. Please restart the application.", MsgBoxStyle.Information, "Cleanup Complete")
            End If
            ' The window closes whether or not every deletion succeeded.
            Me.Close()
            Try
                ' Attempted only when the first deletion of the configuration file succeeded; any
                ' error here is ignored.
                If ConDel Then My.Computer.FileSystem.DeleteFile(ConLoc, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            Catch ex As Exception

            End Try
        Catch ex As Exception
            ' Reached only for failures outside the per-file Try blocks, such as the confirmation
            ' or result message boxes.
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Builds the about text line by line, passing each sentence through LANG.Translate while
    ''' version, build, page and folder values from AppInfo go in untranslated, and shows it all in
    ''' one message box.
    ''' </summary>
    Private Sub mnuAbout() Handles Menu_About.Click
        Dim dmy As String = ""
        SetCulture(AppInfo.AppCulture)
        Try
            dmy = dmy & "InStep Application " & "Version " & AppInfo.AppVer & _
        vbCrLf & AppInfo.AppBuild & _
        vbCrLf & LANG.Translate(AppInfo.AppProcType) & _
        vbCrLf & "Copyright 2011-2015 Valvatix LLC" & _
                vbCrLf & "https://www.valvatix.example" & _
        vbCrLf & vbCrLf & LANG.Translate("For Application information visit") & _
        vbCrLf & AppInfo.SiteLocation & _
        vbCrLf & LANG.Translate("Online help is located at") & vbCrLf & "https://www.valvatix.example/instep/help.html" & _
        vbCrLf & LANG.Translate("Licenses including upgrades to existing licenses") & _
        vbCrLf & LANG.Translate("can be purchased at", " ") & vbCrLf & AppInfo.PurchPage & _
        vbCrLf & LANG.Translate("For Bug reports you may use the form in this menu") & _
        vbCrLf & LANG.Translate("For all other queries and assistance") & _
        vbCrLf & LANG.Translate("we encourage you to contact us at") & _
        vbCrLf & AppInfo.SupportEmail & _
        vbCrLf & vbCrLf & LANG.Translate("Application data files are located at") & vbCrLf & AppInfo.AppPath
            MsgBox(dmy)
        Catch ex As Exception
            AppErrs.FnName = "MainAbout"
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            ErrorHandling(ex.Message, "MenuAbout", ex)
        End Try
    End Sub
    ''' <summary>
    ''' UseShellExecute = True makes the operating system hand the URL to the default browser
    ''' instead of treating it as a program to run.
    ''' </summary>
    Private Sub mnuHelp() Handles Menu_Help.Click
        SetCulture(AppInfo.AppCulture)
        Try
            Dim Helper As New Process
            Dim HLPBro As New ProcessStartInfo("http://www.valvatix.example/instep/help/help.htm")
            HLPBro.UseShellExecute = True
            HLPBro.WindowStyle = ProcessWindowStyle.Normal
            Helper.StartInfo = HLPBro
            Helper.Start()

        Catch ex As Exception
            AppErrs.FnName = "MainHELP"
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            ErrorHandling(ex.Message, "MenuHelp", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same shell launch as mnuHelp for the tutorials page; failures are reported to ErrorHandling
    ''' under their own name.
    ''' </summary>
    Private Sub menu_Tutorials() Handles mnuTutorials.Click
        SetCulture(AppInfo.AppCulture)
        Try
            Dim Helper As New Process
            Dim HLPBro As New ProcessStartInfo("http://www.valvatix.example/instep-tutorials.htm")
            HLPBro.UseShellExecute = True
            HLPBro.WindowStyle = ProcessWindowStyle.Normal
            Helper.StartInfo = HLPBro
            Helper.Start()
        Catch ex As Exception
            AppErrs.FnName = "MainTutorials"
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            ErrorHandling(ex.Message, "MenuTutorials", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shows which license level is active; in demo mode only the demo notice appears and the
    ''' license status is never queried.
    ''' </summary>
    Private Sub mnuLicensing() Handles Menu_Licensing.Click
        SetCulture(AppInfo.AppCulture)
        Try
            If _DEMO_ONLY_ Then
                MsgBox(LANG.Translate("You are using InStep in Demo mode. File importing is disabled. To learn more about available licenses, please go to") & _
                       " " & AppInfo.SiteLocation, MsgBoxStyle.Information, LANG.Translate("Demo Version"))
                Exit Sub
            End If

            Dim licStat As Integer = -1
            Dim isFE As Boolean = False

            ' isFE is checked after this call, and when it is True the FE trial message is shown
            ' and licStat is not used.
            licStat = getLicenseStatus(isFE)

            If isFE Then
                MessageBox.Show(LANG.Translate("You are using InStep with the FE License (5-Day Trial: 30 minute session limit)", "."))
            Else
                ' Status codes map to messages as -1 and 0 free, 1 basic, 2 design and 3 FE; any
                ' other value shows no message.
                Select Case licStat
                    Case -1, 0
                        MessageBox.Show(LANG.Translate("You are using the Free Version of InStep. You are limited to one body and 3000 features. Please go to") & _
                               " " & AppInfo.PurchPage & " " & LANG.Translate("to purchase more features of InStep", "."), LANG.Translate("Free Version"), MessageBoxButton.OK)
                    Case 1
                        MessageBox.Show(LANG.Translate("You are using the Basic Version of Instep. If you would like to unlock more features please consider buying an upgrade license at") & " " & AppInfo.PurchPage, LANG.Translate("Basic Version"), MessageBoxButton.OK)
                    Case 2
                        MessageBox.Show(LANG.Translate("You are using InStep with the Design license. To learn more about upgrading to a license that can handle meshes, please go to") & " " & AppInfo.PurchPage, LANG.Translate("Design Version"), MessageBoxButton.OK)
                    Case 3
                        MessageBox.Show(LANG.Translate("You are using InStep with the FE License", "."))
                End Select
            End If

        Catch ex As Exception
            AppErrs.FnName = "MainLicensing"
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            ErrorHandling(ex.Message, "MenuLicensing", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the bug report window without blocking, owned by this window so it stays in front of
    ''' it, with the loaded file name and current status text filled in. If creating or showing it
    ''' fails, the Catch falls back to opening the default mail client with a prefilled subject and
    ''' body.
    ''' </summary>
    Private Sub mnuBugRpt() Handles Menu_BugRpt.Click
        SetCulture(AppInfo.AppCulture)
        Try
            Dim BugRep As New windowBugReport(LANG)
            BugRep.Owner = Me
            BugRep._sourceFile = LoadedFile
            BugRep._status = Me.StatusWindow.Text
            BugRep._bugData = ""
            BugRep.Show()
        Catch ex As Exception
            AppErrs.FnName = "MainBugReport"
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            Dim MailBody As String = ""

            MailBody = MailBody & "ApplicationFailure Please describe issue and attach relevant files"
            Try
                ' Starting a mailto: URI hands it to the registered mail handler; when that fails
                ' only a translated message is shown.
                System.Diagnostics.Process.Start("mailto:support@valvatix.example?subject=application_error&body=" & MailBody)
            Catch IOEX As Exception
                MsgBox(LANG.Translate("Unable to open email editor"))
            End Try


        End Try
    End Sub
    ''' <summary>
    ''' Both buy-license menu items are bound here and open AppInfo.PurchPage through the shell.
    ''' </summary>
    Private Sub mnuBuyLic() Handles Menu_BuyLicense.Click, menuBuyLicense.Click
        SetCulture(AppInfo.AppCulture)
        Try
            Dim PurchAPP As New Process
            Dim PURBro As New ProcessStartInfo(AppInfo.PurchPage)
            PURBro.UseShellExecute = True
            PURBro.WindowStyle = ProcessWindowStyle.Normal
            PurchAPP.StartInfo = PURBro
            PurchAPP.Start()
        Catch ex As Exception
            AppErrs.FnName = "MainBuyLic"
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            ErrorHandling(ex.Message, "MenuPurch", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the forum page through the shell, in the same way as mnuHelp.
    ''' </summary>
    Private Sub mnuOnlineForum() Handles mnuForum.Click
        SetCulture(AppInfo.AppCulture)
        Try
            Dim FORUM As New Process
            Dim fORE As New ProcessStartInfo("http://instep.valvatix.example/forum/")
            fORE.UseShellExecute = True
            fORE.WindowStyle = ProcessWindowStyle.Normal
            FORUM.StartInfo = fORE
            FORUM.Start()
        Catch ex As Exception
            AppErrs.FnName = "MainForum"
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            ErrorHandling(ex.Message, "MenuForum", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the licensing dialog modally and then rebuilds the window for the resulting license
    ''' mode. Order matters: the license and demo flags are settled first, adjustToolbars and the
    ''' visibility switches then read them, and only after that are the view and tree reset.
    ''' </summary>
    Private Sub mnuReRequestLic() Handles Menu_RequestLicDlg.Click
        Try
            SetCulture(AppInfo.AppCulture)
            AppErrs.FnName = "MainReqLic"
            AppErrs.FnPt = 1
            Dim fLic As New windowLicensing(LANG)

            fLic.ShowDialog()
            AppErrs.FnName = "MainReqLic"
            AppErrs.FnPt = 2
            ' A UserAction above None means the dialog reported an action, so the stored license
            ' status is refreshed.
            If fLic.UserAction > UserAction.None Then
                updateLicenseStatus()
            End If

            ' Bodies and VolMesh are cleared whatever the dialog returned, so the display built
            ' below starts without them unless the demo fills them.
            Bodies = Nothing
            VolMesh = Nothing

            ' Demo mode turns every license flag on together with _DEMO_ONLY_, so all features can
            ' be shown while the checks keyed on _DEMO_ONLY_, such as the hidden import controls,
            ' still apply.
            If fLic.UseDemo Then
                AppErrs.FnPt = 10
                _FELicenseOK = True
                _DesignLicenseOK = True
                _BasicLicenseOK = True
                _DEMO_ONLY_ = True
                Dim DemoInit As System.Threading.Thread = Nothing
                Try
                    ' WPF windows need an STA thread, so the splash screen gets its own STA
                    ' background thread while mnuDemo_Populate runs on this one; the splash thread
                    ' is aborted once population returns, and as a background thread it cannot
                    ' keep the process alive.
                    DemoInit = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf StartSplashScreen))
                    DemoInit.SetApartmentState(System.Threading.ApartmentState.STA)
                    DemoInit.IsBackground = True
                    DemoInit.Start()

                    mnuDemo_Populate(Me, Nothing)

                    DemoInit.Abort()
                    DemoInit = Nothing
                Catch ex As Exception
                    ' If the splash thread or demo population fails, all four flags go back to off
                    ' and the window falls back to the non-demo layout below.
                    _FELicenseOK = False
                    _DesignLicenseOK = False
                    _BasicLicenseOK = False
                    _DEMO_ONLY_ = False
                    If DemoInit IsNot Nothing Then
                        DemoInit.Abort()
                        DemoInit = Nothing
                    End If
                End Try
            Else
                AppErrs.FnPt = 20
                _FELicenseOK = False
                _DesignLicenseOK = False
                _BasicLicenseOK = False
                _DEMO_ONLY_ = False
            End If
            adjustToolbars()
            AppErrs.FnPt = 30
            ' Demo mode hides both import entry points, shows mnu_Demo in red and swaps
            ' Menu_BuyLicense and its separator for menuBuyLicense; the Else branch sets the
            ' opposite state.
            If _DEMO_ONLY_ Then
                Me.Menu_Import.Visibility = Visibility.Collapsed
                Me.BtnImport.Visibility = Visibility.Collapsed
                Me.mnu_Demo.Visibility = Visibility.Visible
                Me.menuBuyLicense.Visibility = Visibility.Visible
                Me.Menu_BuyLicense.Visibility = Visibility.Collapsed
                Menu_BuyLicenseSeparator.Visibility = Visibility.Collapsed
                Me.mnu_Demo.Background = Brushes.Red
            Else
                Me.Menu_Import.Visibility = Visibility.Visible
                Me.BtnImport.Visibility = Visibility.Visible
                Me.mnu_Demo.Visibility = Visibility.Collapsed
                Me.menuBuyLicense.Visibility = Visibility.Collapsed
                Me.Menu_BuyLicense.Visibility = Visibility.Visible
                Me.Menu_BuyLicenseSeparator.Visibility = Visibility.Visible
                Me.mnu_Demo.Background = Brushes.Transparent
            End If
            AppErrs.FnPt = 40
            ' Mouse-drag state (mDown, mMove and mLastPos) is reset along with the centre and
            ' isometric view, so no earlier drag carries into the rebuilt display.
            mDown = 0
            mMove = False

            SetCenter()
            SetView(View.Iso)
            mLastPos = New Windows.Point(0, 0)
            CreateDisplayFromArrays(0.01)
            ClearTreeData()
            AppErrs.FnPt = 50
        Catch ex As Exception
            AppErrs.FnName = "MainReReqLic"
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            MsgBox("Unknown Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs either from the menu, with a sender, or from code with sender Nothing; a call without a
    ''' sender shows no "no update" or "network" messages. An automatic check runs only when the
    ''' last saved check is more than 14 days old, while a menu click always checks. After the
    ''' version check, users with a German culture and an older language file are offered a new one.
    ''' </summary>
    Private Sub mnuCheckForUpdate(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCheckUpdate.Click
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainCheckForUpdate"
        Dim promptToCheck As Boolean = True
        If sender Is Nothing Then promptToCheck = False
        Dim init As System.Threading.Thread = Nothing
        Dim RunChecker As Boolean
        Dim DoCheck As Boolean
        Try
            Try
                Dim UpdatePeriod As DateTime = DateTime.Today()
                ' CFG.LastVersCheck is stored with underscores in place of slashes, so they are
                ' turned back before parsing and replaced again each time the date is saved.
                CFG.LastVersCheck = CFG.LastVersCheck.Replace("_", "/")
                Dim LastVers As DateTime
                ' A date that does not parse counts as a check seven days ago and today is saved;
                ' with the 14-day period that gives no automatic check, e.g. today minus 7 plus 14
                ' is today plus 7, which is not before today.
                If Not DateTime.TryParse(CFG.LastVersCheck, LastVers) Then
                    LastVers = UpdatePeriod.AddDays(-7)
                    CFG.LastVersCheck = DateTime.Today.ToShortDateString
                    CFG.LastVersCheck = CFG.LastVersCheck.Replace("/", "_")
                    CFG.SaveToFile()
                End If
                If CFG.LastVersCheck = "0" Then
                    CFG.LastVersCheck = DateTime.Today.ToShortDateString
                    CFG.LastVersCheck = CFG.LastVersCheck.Replace("/", "_")
                    CFG.SaveToFile()
                End If

                ' A check is due when the stored year is before a fixed cutoff or today is past
                ' the last check plus 14 days; e.g. a check 20 days ago gives a deadline 6 days
                ' ago, so it runs, while a check 10 days ago does not.
                RunChecker = (LastVers.Year < 2013) OrElse (Date.Compare(UpdatePeriod, LastVers.AddDays(14)) > 0)
                ' The splash screen appears only for a due check, on an STA background thread as
                ' in mnuReRequestLic.
                If RunChecker Then
                    init = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf StartSplashScreen))
                    init.SetApartmentState(System.Threading.ApartmentState.STA)
                    init.IsBackground = True
                    init.Start()
                End If
            Catch ex As Exception
                ' If this setup fails, any splash thread already started is aborted and the
                ' handler goes on to the network step with RunChecker as far as it was set.
                Try
                    If init IsNot Nothing Then init.Abort()
                Catch exx As Exception
                End Try
                If init IsNot Nothing Then init = Nothing
            End Try

            If RunChecker OrElse (sender Is Nothing = False) Then
                DoCheck = True
            End If
            ' The version file is fetched only when the network is reported available and a ping
            ' to a fixed public address succeeds; the check date is saved as soon as the fetch
            ' returns.
            If My.Computer.Network.IsAvailable AndAlso DoCheck Then
                If My.Computer.Network.Ping("8.8.8.8") Then
                    Dim CheckForUp As New FileDownload("http://www.valvatix.example/instep/version.txt")
                    Dim newVersion As String = CheckForUp.GetStringContents
                    CFG.LastVersCheck = DateTime.Today.ToShortDateString
                    CFG.LastVersCheck = CFG.LastVersCheck.Replace("/", "_")
                    CFG.SaveToFile()
                    ' The downloaded text is parsed with the invariant culture so the decimal
                    ' point is read the same way under any user culture, then compared with
                    ' AppInfo.AppNum.
                    If Not newVersion Is Nothing AndAlso Single.Parse(newVersion, Globalization.CultureInfo.InvariantCulture) > AppInfo.AppNum Then
                        If init IsNot Nothing Then
                            init.Abort()
                            init = Nothing
                        End If
                        Dim NewVerTitle As String
                        ' The title comes from the first three characters, and a third digit of 0
                        ' is dropped, so "120" becomes "1.2" while "123" becomes "1.2.3".
                        If Mid(newVersion, 3, 1) = "0" Then
                            NewVerTitle = Mid(newVersion, 1, 1) & "." & Mid(newVersion, 2, 1)
                        Else
                            NewVerTitle = Mid(newVersion, 1, 1) & "." & Mid(newVersion, 2, 1) & "." & Mid(newVersion, 3, 1)
                        End If
                        If MsgBox(LANG.Translate("Version") & " " & NewVerTitle & " " & LANG.Translate("is available") & "." & vbCrLf & LANG.Translate("Go to download page") & "?", MsgBoxStyle.YesNo, LANG.Translate("New Version available")) = MsgBoxResult.Yes Then
                            System.Diagnostics.Process.Start(AppInfo.SiteLocation)
                        End If
                    Else
                        If promptToCheck Then MsgBox(LANG.Translate("No update available"), MsgBoxStyle.Information, LANG.Translate("Application up to date"))
                    End If
                Else
                    If promptToCheck Then MsgBox(LANG.Translate("Network not available"), MsgBoxStyle.Critical, LANG.Translate("Action Failed"))
                End If
            Else
                If promptToCheck Then MsgBox(LANG.Translate("Network not available"), MsgBoxStyle.Critical, LANG.Translate("Action Failed"))
            End If
            ' Outside demo mode the splash thread is aborted here; if the abort throws, the
            ' reference is simply dropped.
            If init IsNot Nothing Then
                If Not _DEMO_ONLY_ Then
                    Try
                        init.Abort()
                    Catch ex As Exception
                        init = Nothing
                    Finally

                    End Try
                End If
            End If
        Catch ex As Exception
            ' Any failure during the check aborts the splash thread if one exists; the failure
            ' message appears only for a menu-triggered call.
            AppErrs.FnName = "MainCHeckUpdate"
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            If init IsNot Nothing Then
                Try
                    init.Abort()
                Catch exx As Exception
                    init = Nothing
                End Try
            End If
            If promptToCheck Then MsgBox(LANG.Translate("Action Failed"), MsgBoxStyle.Critical, "")
        End Try

        ' Runs whatever the update result: for a German culture, a newer language file is offered
        ' when LANG.FileVersion parses as a number below AppInfo.AppNum, and a version that does
        ' not parse skips the offer.
        Dim langVerCheck As Single
        If AppInfo.UsrCulture.EnglishName = "German" Then
            If Single.TryParse(LANG.FileVersion, langVerCheck) Then
                If langVerCheck < AppInfo.AppNum Then
                    If MsgBox("Neue Sprach-Datei herunterladen?", MsgBoxStyle.YesNo, "Alte Sprach-Datei gefunden") = MsgBoxResult.Yes Then
                        Dim RestoreOldLang As Boolean = False
                        Try
                            Dim DLanguage As New WebClient

                            ' The current file is first renamed by removing its last four
                            ' characters and adding "_OLD.xml", e.g. "lang.xml" becomes
                            ' "lang_OLD.xml"; RenameFile takes only a new name, so the file stays
                            ' in AppInfo.AppPath. RestoreOldLang stays True until the download
                            ' finishes so a failure can put the old file back.
                            If My.Computer.FileSystem.FileExists(AppInfo.AppPath & AppInfo.LangFileName) Then
                                My.Computer.FileSystem.RenameFile(AppInfo.AppPath & AppInfo.LangFileName, Mid(AppInfo.LangFileName, 1, Len(AppInfo.LangFileName) - 4) & "_OLD.xml")
                                RestoreOldLang = True
                            End If
                            Me.Cursor = Cursors.Wait
                            DLanguage.DownloadFile(AppInfo.OnlineLanguageFiles(0), AppInfo.AppPath & AppInfo.LangFileName)
                            RestoreOldLang = False
                            Me.Cursor = Nothing
                            ' After a successful download the selected language becomes GER and
                            ' LANG is reloaded from the new file; if that reload fails, the window
                            ' closes and the handler exits.
                            AppInfo.SelLang = "GER"

                            MsgBox("Abgeschlossen", MsgBoxStyle.Information)
                            Try
                                LANG = New LanguageData(AppInfo.AppPath & AppInfo.LangFileName)
                            Catch ex As Exception
                                MsgBox("Unable to load Language file (Error: " & ex.Message & "). Please make sure that there is a file named " & vbCrLf & """" & AppInfo.LangFileName & """" & vbCrLf & "located in """ & AppInfo.AppPath & """. Please report if this error continues." & vbCrLf & "Exiting...", MsgBoxStyle.Critical, "Unable to continue")
                                Me.Close()
                                Exit Sub
                            End Try
                        Catch ex As Exception
                            Me.Cursor = Nothing
                            ' Restoring deletes any partly downloaded file before renaming the
                            ' _OLD copy back; errors while restoring are ignored.
                            If RestoreOldLang Then
                                Try
                                    If My.Computer.FileSystem.FileExists(AppInfo.AppPath & AppInfo.LangFileName) Then My.Computer.FileSystem.DeleteFile(AppInfo.AppPath & AppInfo.LangFileName)
                                    My.Computer.FileSystem.RenameFile(AppInfo.AppPath & Mid(AppInfo.LangFileName, 1, Len(AppInfo.LangFileName) - 4) & "_OLD.xml", AppInfo.LangFileName)
                                Catch exx As Exception
                                End Try
                            End If
                            MsgBox("Fehlgeschlagen", MsgBoxStyle.Critical)
                        End Try
                    End If
                End If
            End If
        End If


    End Sub
#End Region
#Region "ToolBar"
    ''' <summary>
    ''' Toolbar buttons record the click in AppErrs.UserSteps, set the culture and FnName, then
    ''' delegate to the matching menu handler.
    ''' </summary>
    Private Sub tlbOpen() Handles BtnOpen.Click
        AppErrs.UserSteps.Add("tlbOpenClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainTLBOpen"
        mnuOpen()
    End Sub
    Private Sub tlbSave() Handles BtnSave.Click
        AppErrs.UserSteps.Add("tlbSaveClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainTLBSave"
        mnuSave()
    End Sub
    ''' <summary>
    ''' Import is called with Me as sender and no event args, while export below forwards the
    ''' toolbar's own sender and event args.
    ''' </summary>
    Private Sub tlbImport(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnImport.Click
        AppErrs.UserSteps.Add("tlbImportClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainTLBImport"
        mnuImport(Me, Nothing, Nothing)
    End Sub
    Private Sub tlbExport(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnExport.Click
        AppErrs.UserSteps.Add("tlbExportClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainTLBExport"
        mnuExport(sender, e, Nothing)
    End Sub
    ''' <summary>
    ''' Opens onshapeManager modally with _SurfaceMeshLoaded and whether demo mode is off, then acts
    ''' on what the dialog left set, in this order: an upload request, then a non-empty ExportFormat
    ''' for translation, otherwise any import data. FnPt values mark each branch for error reports.
    ''' </summary>
    Private Sub tlbOnshapeManager(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOnshapeManager.Click
        AppErrs.UserSteps.Add("tlbOnshapeMgrClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainTLBOnshapeMgr"
        AppErrs.FnPt = 1
        Try

            Dim osMgr As New onshapeManager(_SurfaceMeshLoaded, Not _DEMO_ONLY_)
            AppErrs.FnPt = 2

            osMgr.ShowDialog()
            AppErrs.FnPt = 3

            If osMgr.RunUploadCommand Then
                AppErrs.FnPt = 10
                mnuExportOnshape()
                AppErrs.FnPt = 11
            Else
                AppErrs.FnPt = 20
                If osMgr.ExportFormat <> "" Then
                    AppErrs.FnPt = 21
                    TranslateViaOnshape(osMgr.ExportFileName, osMgr.ExportFormat)
                Else
                    AppErrs.FnPt = 30
                    ' Import data of Nothing skips loading; otherwise the data is loaded as stl
                    ' under osMgr.ImportFileName.
                    Dim OnshapeDataD As Object = osMgr.ImportData
                    AppErrs.FnPt = 31
                    If Not OnshapeDataD Is Nothing Then
                        AppErrs.FnPt = 32
                        LoadOnshapeFile(OnshapeDataD, "stl", osMgr.ImportFileName)
                    End If
                    ' When osMgr.HasValidFE30 is True, every license level is unlocked, demo,
                    ' debug and command-prompt-only modes are switched off, _exitTimer is stopped
                    ' and discarded, and the normal title is restored.
                    If osMgr.HasValidFE30 Then
                        _FELicenseOK = True
                        _DesignLicenseOK = True
                        _BasicLicenseOK = True
                        _DEBUG_MODE_ = False
                        _DEMO_ONLY_ = False
                        _CommandPromptOnlyOK = False
                        _exitTimer.Stop()
                        _exitTimer = Nothing
                        Me.Title = AppInfo.CurrentTitleBase
                    End If
                End If
            End If

        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            MsgBox("Error [21a]: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Printing goes through ViewPortToImage with True; failures are submitted and reported to
    ''' ErrorHandling as ToolPrint.
    ''' </summary>
    Private Sub tlbPrint() Handles BtnPrint.Click
        AppErrs.UserSteps.Add("tlbPrintClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainPrint2D"
        Try
            ViewPortToImage(True)
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            ErrorHandling(ex.Message, "ToolPrint", ex)
        End Try
    End Sub
#End Region
End Class
