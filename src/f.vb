' This partial window class covers several startup and support tasks for the main window. It
' activates license keys from a file for either the window or a command line, runs splash windows
' on their own message loops, and re-labels controls for the chosen language. It also sets the UI
' culture, sends a one-time anonymous registration record over FTPS while stepping
' CFG.ConfigStatus, checks a web text file for a newer version, and starts a per-minute trial
' countdown. Most methods write AppErrs.FnName or AppErrs.FnPt as they go, so the last stage
' reached is recorded. Option Compare Text makes the "=" string comparisons below
' case-insensitive.
Option Compare Text

Imports System.Configuration
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Threading
Imports LogicNP.CryptoLicensing
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Partial Public Class f
    Inherits System.Windows.Window

#Region "Commandline Functions"

    ''' <summary>
    ''' Reads a license file, removes comment and blank lines, joins the rest into one activation
    ''' string and activates it, unless the license hinted in the file is already valid. With
    ''' AskForFile False it reads lic.dat from AppInfo.AppPath and returns False if that file is
    ''' absent. With True the user picks the file, and cancelling returns False. A non-Nothing
    ''' CommandPrompt receives the progress text instead of the window cursor and status bar.
    ''' </summary>
    Public Function CheckForLocalLicenseFile(Optional AskForFile As Boolean = False, Optional ByVal CommandPrompt As commandLine = Nothing) As Boolean
        AppErrs.FnName = "chkLocalLicenseFileMain"

        'Set up variables
        Dim Path As String = AppInfo.AppPath & "lic.dat"

        If AskForFile = False Then
            'Search for the lic.dat file to ensure it's present.
            If My.Computer.FileSystem.FileExists(Path) = False Then
                'Return false, unable to activate.
                Return False
            End If
        Else
            'Open dialog to ask for file.
            Dim myOpenFileDialog As New Microsoft.Win32.OpenFileDialog()
            myOpenFileDialog.Filter = "License File (*.dat)|*.dat|All Files (*.*)|*.*"
            myOpenFileDialog.FilterIndex = 0
            ' CheckFileExists makes the dialog refuse typed names of files that do not exist, so
            ' the path handed to the reader below names an existing file.
            myOpenFileDialog.CheckFileExists = True

            If myOpenFileDialog.ShowDialog = True Then
                Path = myOpenFileDialog.FileName
            Else
                Return False
            End If
        End If

        'Create a string reader, reading the file.
        Dim objReader As New System.IO.StreamReader(Path)

        'Read all lines of the file.
        Dim allLines As New List(Of String)
        ' ReadLine drops each line terminator, so every list entry holds the text of exactly one
        ' line of the file.
        Do
            'Read next line
            allLines.Add(objReader.ReadLine())
        Loop Until objReader.EndOfStream
        objReader.Close()

        Dim i As Integer
        Dim doneReadingInternalComments As Boolean = True
        Dim LicHint As String = ""
        For i = 0 To allLines.Count - 1                                         'PURPOSE: Strip #internal comment lines, and also inline comments.
            ' VB evaluates a For loop's upper bound only once, at the start, so as lines are
            ' removed inside the loop this check stops the index from running past the end of the
            ' shrunken list.
            If i > (allLines.Count - 1) Then Exit For
            ' The hint comes from the first line that matches any pattern, and later lines are not
            ' examined for it. It is read before comment lines are stripped, so a leading comment
            ' such as "# Basic 10day" yields "ba10d". The "fe" pairs are tested first, so a line
            ' containing "fe", "basic" and "permanent" gives "feper".
            If LicHint = "" Then
                'Find out the license typed requested in the comments
                If InStr(allLines.Item(i).ToLower, "fe") > 0 AndAlso InStr(allLines.Item(i).ToLower, "permanent") > 0 Then 'FE PERMANENT
                    LicHint = "feper"
                ElseIf InStr(allLines.Item(i).ToLower, "fe") > 0 AndAlso
                       InStr(allLines.Item(i).ToLower, "10day") > 0 Then 'FE 10 DAY
                    LicHint = "fe10d"
                ElseIf InStr(allLines.Item(i).ToLower, "design") > 0 AndAlso
                       InStr(allLines.Item(i).ToLower, "permanent") > 0 Then 'Design Permanent
                    LicHint = "deper"
                ElseIf InStr(allLines.Item(i).ToLower, "design") > 0 AndAlso
                       InStr(allLines.Item(i).ToLower, "10day") > 0 Then 'Design 10 Day
                    LicHint = "de10d"
                ElseIf InStr(allLines.Item(i).ToLower, "basic") > 0 AndAlso
                       InStr(allLines.Item(i).ToLower, "permanent") > 0 Then 'Basic Permanent
                    LicHint = "baper"
                ElseIf InStr(allLines.Item(i).ToLower, "basic") > 0 AndAlso
                       InStr(allLines.Item(i).ToLower, "10day") > 0 Then 'Basic 10 Day
                    LicHint = "ba10d"
                End If
            End If

            ' Removing every space lets a key that is padded or wrapped across several lines join
            ' into one unbroken string later.
            allLines.Item(i) = allLines.Item(i).Replace(" ", "")
            allLines.Item(i) = allLines.Item(i).Replace(ControlChars.Lf, "")
            allLines.Item(i) = allLines.Item(i).Replace(ControlChars.Cr, "")

            ' A "#" line is dropped only while doneReadingInternalComments is still True, that is,
            ' within the leading block. Once a non-blank line without "#" is seen, later "#" lines
            ' are kept as key text. Blank lines are dropped anywhere.
            If (Mid(allLines.Item(i), 1, 1) = "#" AndAlso doneReadingInternalComments = True) OrElse allLines.Item(i) = "" Then  'Internal Comment Line
                allLines.RemoveAt(i)
                ' Stepping back one makes the next pass revisit index i, which now holds the line
                ' that followed the removed one.
                i = i - 1 'Compensate for the deletion of an item.
            Else
                doneReadingInternalComments = False
            End If
        Next

        ' The remaining lines are joined in file order with no separator, so the lines "ABC" and
        ' "DEF" give "ABCDEF".
        Dim allLinesActivation As String = ""
        For i = 0 To allLines.Count - 1
            allLinesActivation = allLinesActivation & allLines.Item(i)
        Next

        ' Joined text shorter than 230 characters returns False here, before the hint check or any
        ' activation is tried.
        If allLinesActivation = "" OrElse allLinesActivation.Length < 230 Then
            Return False
        End If

        'Check to see if the current license key matches a stronger one.
        If LicHint <> "" Then
            ' Permanent and 10-day hints map to the same flag for each edition. Either hint
            ' therefore returns True when that edition's flag is already set, and the file is not
            ' activated again.
            If ((LicHint = "feper" AndAlso _FELicenseOK) OrElse
               (LicHint = "fe10d" AndAlso _FELicenseOK) OrElse
               (LicHint = "deper" AndAlso _DesignLicenseOK) OrElse
               (LicHint = "de10d" AndAlso _DesignLicenseOK) OrElse
               (LicHint = "baper" AndAlso _BasicLicenseOK) OrElse
               (LicHint = "ba10d" AndAlso _BasicLicenseOK)) Then
                Return True
            End If
        End If


        'Activate the key information.
        If CommandPrompt Is Nothing Then
            ' The wait cursor covers the activation done in the windowLicensing constructor, and
            ' its keyActivated value decides the outcome.
            Me.Cursor = System.Windows.Input.Cursors.Wait
            Dim newKey As windowLicensing = New windowLicensing(allLinesActivation, False)
            If newKey.keyActivated = False Then
                ' On failure the calling thread sleeps ten seconds before the cursor is restored
                ' and the failure status is shown. If this runs on the UI thread, the window does
                ' not respond for that time.
                Thread.Sleep(10000)
                Me.Cursor = Nothing
                StatusUpdate("Key failed to activate", True)
                Return False
            Else
                Me.Cursor = Nothing
                StatusUpdate("Key activated", True)
                Return True
            End If
        Else
            ' Write leaves the line open, so " Success!" or " Failed!" completes the same console
            ' line.
            CommandPrompt.Write("Activating Local Key file...")
            Dim newKey As windowLicensing = New windowLicensing(allLinesActivation, False)
            If newKey.keyActivated = True Then
                CommandPrompt.WriteLine(" Success!")
                Return True
            Else
                CommandPrompt.WriteLine(" Failed!")
                CommandPrompt.WriteLine("Please ensure that a Lic.dat file resides in the following path: " & AppInfo.AppPath, True)
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' A click whose position relative to V3D has a negative X or Y sets CancelRequest on the open
    ''' _statWindow. Such a click lies above or to the left of V3D's origin. Being a Preview
    ''' handler, it sees the click before child controls do, and any exception is ignored.
    ''' </summary>
    Private Sub MainWindow_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        ' The caller's FnName is saved and restored at the end. This handler can fire during a
        ' long-running operation, so the breadcrumb of the interrupted code survives.
        Dim procName As String = AppErrs.FnName
        AppErrs.FnName = "mainWindowPreviewMouseDown"

        Try
            If _statWindow Is Nothing Then Exit Try

            ' Get the current mouse position
            Dim mousePos As System.Windows.Point = e.GetPosition(V3D)

            If mousePos.X < 0 OrElse mousePos.Y < 0 Then
                _statWindow.CancelRequest = True
            End If
        Catch ex As Exception
        End Try

        AppErrs.FnName = "mainWindowPreviewMouseDownEnd"

        Try
            AppErrs.FnName = procName
        Catch ex As Exception
        End Try
    End Sub

#End Region


#Region "Splash and main window start"

    ''' <summary>
    ''' Dispatcher.Run starts a message loop on the calling thread and does not return until that
    ''' dispatcher shuts down. That makes these methods suited to a thread dedicated to the splash
    ''' window. Exceptions here are swallowed.
    ''' </summary>
    Private Sub StartSplashScreen()
        AppErrs.FnName = "mainStartSplashScreen"
        Try
            Dim wSplash As windowSplash = New windowSplash()
            wSplash.Show()
            Dispatcher.Run()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fits an Object-state thread callback. The state must be a CancellationToken, and it is
    ''' checked only once, before the splash is created, so a cancel requested later does not close
    ''' the splash here. Because this DirectCast is outside any Try, state of another type throws.
    ''' </summary>
    Private Sub StartSplashScreen(ByVal _State As Object)
        AppErrs.FnName = "startMainSplashScreen"

        Dim token As CancellationToken = DirectCast(_State, CancellationToken)
        If Not token.IsCancellationRequested Then
            Dim wSplash As windowSplash = New windowSplash()
            wSplash.Show()
            Dispatcher.Run()
        End If
    End Sub

#End Region

#Region "Window event handlers"

    ''' <summary>
    ''' F1 opens help through mnuHelp whenever the window receives the KeyDown event.
    ''' </summary>
    Private Sub MainWindow_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        AppErrs.FnName = "mainWindowKeyDownEvent"

        Try
            'Determine if the F1 key was pressed. If so, launch help.
            If e.Key.Equals(System.Windows.Input.Key.F1) Then
                mnuHelp()
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Window creation"

    ''' <summary>
    ''' Every listed control is handed to a single LanguageEquivalent built from LANG. A control
    ''' added to the window but left out of this list keeps its design-time text.
    ''' </summary>
    Private Sub UpdateLanguageItems()
        AppErrs.FnName = "mainWindowUpdateLangItems"

        With New LanguageEquivalent(LANG)
            'Replace all hard coded items to be language corresponding
            'Container Menu Items
            .Equivalent(mnuTop_File)
            .Equivalent(Menu_Open)
            .Equivalent(Menu_Save)
            .Equivalent(Menu_Import)
            .Equivalent(Menu_Export)
            .Equivalent(Menu_Exit)

            .Equivalent(mnuTop_ToolBox)
            .Equivalent(mnu_ModifySTP)

            .Equivalent(tool_L2S)
            .Equivalent(tool_S2L)

            .Equivalent(mnuTop_Settings)
            .Equivalent(mnu_Settings)
            .Equivalent(mnu_Language)

            .Equivalent(mnuTop_Help)
            .Equivalent(Menu_About)
            .Equivalent(Menu_BugRpt)
            .Equivalent(Menu_Help)
            .Equivalent(mnuForum)
            .Equivalent(mnuTutorials)
            .Equivalent(Menu_Licensing)
            .Equivalent(Menu_BuyLicense)
            .Equivalent(Menu_RequestLicDlg)
            .Equivalent(mnuCheckUpdate)
            .Equivalent(mnu_Demo)

            'Buttons and GUI elements
            .Equivalent(BtnOpen)
            .Equivalent(BtnSave)
            .Equivalent(BtnImport)
            .Equivalent(BtnAppendImport)
            .Equivalent(BtnExport)
            .Equivalent(BtnPrint)
            .Equivalent(BtnConfigure3D)
            .Equivalent(BtnBackground)
            .Equivalent(BtnViewMode)
            .Equivalent(BtnTriad)
            .Equivalent(BtnErrorWizard)
            .Equivalent(BtnLaunchDecimate)

            .Equivalent(Tool_TransformDynamic)
            .Equivalent(Tool_TransformRotate)
            .Equivalent(Tool_TransformScale)
            .Equivalent(Tool_TransformTranslate)
            .Equivalent(BtnCombineFeatures)
            .Equivalent(BtnRemDegenerates)
            .Equivalent(BtnLaunchFixer)
            .Equivalent(BtnQueryFeatures)
            .Equivalent(BtnCheckNormals)
            .Equivalent(BtnFlipNormals)
            .Equivalent(BtnPatchHoles)
            .Equivalent(BtnZipVerts)
            .Equivalent(BtnZipEdges)
            .Equivalent(BtnInflateSurface)
            .Equivalent(BtnExtractSurfaces)

            .Equivalent(BtnMeshInfo)
            .Equivalent(BtnMeshGetSurfMesh)
            .Equivalent(BtnDeleteSurfaceMesh)
            .Equivalent(BtnDeleteVolMesh)
            .Equivalent(BtnRemoveUnusedVolVerts)
            .Equivalent(BtnRotateVolVerts)
            .Equivalent(BtnTransVolVerts)
            .Equivalent(BtnScaleVolVerts)
            .Equivalent(BtnSurfacesFromMesh)
            .Equivalent(mnu_OffsetShellElements)
            .Equivalent(mnu_DelVertexAndElements)
            .Equivalent(mnu_reorderVolMesh)
            .Equivalent(mnu_InflateVolMesh)

            .Equivalent(btnShowGDMLPage)

            .Equivalent(BtnTop)
            .Equivalent(BtnFront)
            .Equivalent(BtnBottom)
            .Equivalent(BtnBack)
            .Equivalent(BtnRight)
            .Equivalent(BtnLeft)
            .Equivalent(BtnIso)

            'Labels
            .Equivalent(lblDetail_BBox)
            .Equivalent(lblDetail_Col)
            .Equivalent(lblDetail_Dif)
            .Equivalent(lblDetail_Edges)
            .Equivalent(lblDetail_Emis)
            .Equivalent(lblDetail_Features)
            .Equivalent(lblDetail_Name)
            .Equivalent(lblDetail_Op)
            .Equivalent(lblDetail_Rep)
            .Equivalent(lblDetail_Spec)
            .Equivalent(lblDetail_SpecP)
            .Equivalent(lblDetail_SurfaceA)
            .Equivalent(lblDetail_Type)
            .Equivalent(lblDetail_Vertices)
            .Equivalent(lblDetail_View)
            .Equivalent(lblDetail_Vol)
        End With
    End Sub

    ''' <summary>
    ''' A Nothing culture sets en-us and returns. Otherwise a clone is installed, so later changes
    ''' to the caller's object do not reach the thread. Only the current thread's CurrentUICulture
    ''' changes. If setting the culture fails, en-us is tried, and ErrorHandling runs only if that
    ''' also fails.
    ''' </summary>
    Private Sub SetCulture(ByVal Culture As System.Globalization.CultureInfo)
        'Set the culture as specified.
        Try
            If Culture Is Nothing Then Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-us") : Exit Sub
            Thread.CurrentThread.CurrentUICulture = DirectCast(Culture.Clone, System.Globalization.CultureInfo)
        Catch ex As Exception
            AppErrs.FnPt = 99999990

            'Attempt to just set to US Culture
            Try
                Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-us")
            Catch ex2 As Exception
                AppErrs.FnPt = 99999991
                ErrorHandling(ex2.Message, "SetCulture", ex2)
            End Try

            AppErrs.FnPt = 99999992
        End Try
    End Sub

#End Region

#Region "Startup: Registration and Online activation"

    ''' <summary>
    ''' Takes Object state so it can serve as a thread start. The expected state is a Tuple of
    ''' computer culture, current culture name and interface culture, and missing values are written
    ''' as "Nil". It builds one comma-separated record of upload time, cultures, machine code,
    ''' bitness, environment details and app version. The record is uploaded as a .log file, then
    ''' CFG.ConfigStatus is advanced and saved.
    ''' </summary>
    Private Sub UploadAnonymousRegistration(ByVal DataUpload As Object)
        AppErrs.FnName = "mainWindUplAnonReg"

        Try
            Dim cKey As CryptoLicense = New LogicNP.CryptoLicensing.CryptoLicense()
            Dim Params As Tuple(Of System.Globalization.CultureInfo, String, System.Globalization.CultureInfo) _
                = New Tuple(Of System.Globalization.CultureInfo, String, System.Globalization.CultureInfo)(Nothing, Nothing, Nothing)
            ' State of any other type makes DirectCast throw. The outer Try catches it, so nothing
            ' is sent and ConfigStatus is left unchanged.
            If Not DataUpload Is Nothing Then Params = DirectCast(DataUpload, Tuple(Of System.Globalization.CultureInfo, String, System.Globalization.CultureInfo)) Else Params = Nothing
            Dim CompCulture As System.Globalization.CultureInfo = If(Not Params Is Nothing, Params.Item1, Nothing)
            Dim CurrCulture As String = If(Not Params Is Nothing, Params.Item2, Nothing)
            Dim InterfaceCulture As System.Globalization.CultureInfo = If(Not Params Is Nothing, Params.Item3, Nothing)

            'Set file data
            Dim FileData As String = ""

            'First, the date of upload in UTC time
            FileData &= DateTime.UtcNow.ToUniversalTime.ToString & ","

            'Second, output the applicaiton culture vs the computer culture.
            If Not CompCulture Is Nothing Then
                ' Commas inside the culture names become semicolons so they do not split this
                ' field. The field holds the computer culture and AppInfo.SelCulture joined by
                ' "|".
                FileData &= (CompCulture.EnglishName.ToString & "|" & AppInfo.SelCulture.EnglishName).Replace(",", ";") & ","
            Else
                FileData &= "Nil|Nil,"
            End If

            'Third, output the lock code for the computer.
            FileData &= cKey.GetLocalMachineCodeAsString.ToString & ","

            'Fourth, output the bitness (x64, x86?)
            FileData &= Environment.Is64BitProcess.ToString & ","

            'Fifth, output the machine name
            FileData &= Environment.MachineName.ToString & ","

            'Sixth, output the OS version
            FileData &= Environment.OSVersion.ToString & ","

            'Seventh, output the processor count
            FileData &= Environment.ProcessorCount.ToString & ","

            'Eigth, output the system page size.
            FileData &= Environment.SystemPageSize.ToString & ","

            'Ninth, output the username
            FileData &= Environment.UserName.ToString & ","

            'Tenth, output version string of the .net framework
            FileData &= Environment.Version.ToString & ","

            'Eleventh, output the computer's locale
            If Not CurrCulture Is Nothing Then
                FileData &= CurrCulture & ","
            Else
                FileData &= "Nil,"
            End If

            'Twelveth, output the culture of the app language.
            If Not InterfaceCulture Is Nothing Then
                FileData &= InterfaceCulture.Name
            Else
                FileData &= "Nil"
            End If

            'Thirteenth, output the App version.
            FileData &= ",V" & AppInfo.AppNum


            'Send the information to the server
            Dim RequestDataAsBts() As Byte = Nothing
            ' The record is converted to bytes one character at a time by BytesFromText.
            RequestDataAsBts = BytesFromText(FileData)


            'Order tracking information
            Dim timeKeeper As TimeZone = TimeZone.CurrentTimeZone
            Dim fileTime As DateTime = timeKeeper.ToUniversalTime(DateTime.Now)
            Dim date_Running As String = fileTime.ToString
            Dim serverName As String = "ftp://uploads.example"
            ' The file name stamps UTC time as yyyyMMddHHmmss after "Reg", AppNum and "_". For
            ' example, month 3, day 7 at 09:05:03 contributes "0307090503" after the four-digit
            ' year.
            date_Running = Format(fileTime.Year, "0000")
            date_Running &= Format(fileTime.Month, "00")
            date_Running &= Format(fileTime.Day, "00")
            date_Running &= Format(fileTime.Hour, "00")
            date_Running &= Format(fileTime.Minute, "00")
            date_Running &= Format(fileTime.Second, "00")
            date_Running = "Reg" & AppInfo.AppNum & "_" & date_Running
            Dim ftpReq As FtpWebRequest
            Dim uploadStream As Stream = Nothing

            'Attempt to send order to FTP server, save as file.
            Try
                'Specify that we will be uploading files to the FTP server.
                ftpReq = TryCast(WebRequest.Create(serverName & "/logs/" & date_Running & ".log"), FtpWebRequest)
                ' TryCast yields Nothing when the address does not produce an FtpWebRequest.
                ' Status 2 or 3 then becomes "3", and anything else becomes "1", including text
                ' that is not a number. The value is saved and the method returns, skipping the
                ' later status step.
                If ftpReq Is Nothing Then
                    Dim configValue As Integer
                    If Integer.TryParse(CFG.ConfigStatus, configValue) Then
                        Select Case configValue
                            Case 1
                                CFG.ConfigStatus = "1"
                            Case 2
                                CFG.ConfigStatus = "3"
                            Case 3
                                CFG.ConfigStatus = "3"
                            Case Else
                                CFG.ConfigStatus = "1"
                        End Select
                    Else
                        CFG.ConfigStatus = "1" 'Upload failed, advance by 1
                    End If

                    'Save Configuration
                    CFG.SaveToFile()

                    'Exit
                    Exit Sub
                End If
                With ftpReq
                    .Method = System.Net.WebRequestMethods.Ftp.UploadFile
                    Dim cred1 As String() = New String() {"<FTP_USER_PART1>", "_", "<FTP_USER_PART2>", "_", "<FTP_USER_PART3>"}
                    Dim cred2 As String() = New String() {"<FTP_PASSWORD_PART1>", "_", "<FTP_PASSWORD_PART2>", "_", "<FTP_PASSWORD_PART3>"}
                    .Credentials = New System.Net.NetworkCredential(cred1(0) & cred1(1) & cred1(2) _
                                                                    & cred1(3) & cred1(4), cred1(0) & _
                                                                    cred1(1) & cred2(0) & cred2(1) & cred2(2) & cred2(3) & cred2(4))
                    ' This uses explicit TLS, a passive data connection and binary transfer, so
                    ' the bytes arrive unchanged as the file body.
                    .EnableSsl = True
                    .UsePassive = True
                    .UseBinary = True
                End With
                ' Failures while opening or writing the stream are swallowed, so the status step
                ' below runs whether or not the upload succeeded.
                uploadStream = ftpReq.GetRequestStream()
                uploadStream.Write(RequestDataAsBts, 0, RequestDataAsBts.Length)
                uploadStream.Close()
            Catch ex As Exception
            End Try

            Try
                If Not uploadStream Is Nothing Then uploadStream.Dispose()
            Catch
            End Try

            Try
                ftpReq = Nothing
            Catch
            End Try

            'Mark as no more registration to be done.
            Try
                ' After an attempt, status 1 or any unlisted number becomes "9", 2 or 3 becomes
                ' "2", and non-numeric text becomes "0". For example, "3" is saved as "2".
                Dim statusValue As Integer
                If Integer.TryParse(CFG.ConfigStatus, statusValue) Then
                    Select Case statusValue
                        Case 1
                            CFG.ConfigStatus = "9"
                        Case 2
                            CFG.ConfigStatus = "2"
                        Case 3
                            CFG.ConfigStatus = "2"
                        Case Else
                            CFG.ConfigStatus = "9"
                    End Select
                Else
                    CFG.ConfigStatus = "0"
                End If

                'Save Configuration
                CFG.SaveToFile()
            Catch

            End Try

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each character becomes one byte. Asc gives its code in the system ANSI code page and And
    ''' &amp;HFF keeps the low eight bits, so "A" gives 65. An empty string gives a zero-length
    ''' array, and the ByRef argument is never changed.
    ''' </summary>
    Private Function BytesFromText(ByRef Str As String) As Byte()
        Dim A As Integer
        Dim Bts() As Byte = New Byte(Str.Length - 1) {}
        For A = 1 To Str.Length
            Bts(A - 1) = CByte(Asc(Mid(Str, A, 1)) And &HFF)
        Next A
        Return Bts
    End Function

#End Region

#Region "Version update check"

    ''' <summary>
    ''' Shows the new-version item through ChangeVisibility only when the fetched number is strictly
    ''' greater than AppInfo.AppNum. The -1 failure value leaves the item hidden whenever AppNum is
    ''' -1 or more. Errors are swallowed.
    ''' </summary>
    Private Sub CheckForUpdatesInMenuItem()
        AppErrs.FnName = "chkMainWindForUpdatesInMenuItem"

        Try
            Dim timekeeper As Diagnostics.Stopwatch = New Diagnostics.Stopwatch()
            timekeeper.Start()

            'If the update available is greater than the current version number, show the menu.
            If GetLatestAppVersion() > AppInfo.AppNum Then
                'Context menu item should be set to visible!
                ChangeVisibility()
            End If

            timekeeper.Stop()
            Dim elapsedTime As Long = timekeeper.ElapsedMilliseconds
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns -1 unless four stages all succeed: the network is available, the ping is answered,
    ''' the download returns text, and that text parses. AppErrs.FnPt marks each stage reached. With
    ''' AllowThousands, "3.25" gives 3.25 and "1,002.5" gives 1002.5.
    ''' </summary>
    Private Function GetLatestAppVersion() As Single
        AppErrs.FnName = "mainWindGetLatestAppVer"

        Dim returnVal As Single = -1

        Try
            AppErrs.FnPt = 10
            'Set up to try connecting to the internet and getting version information
            If My.Computer.Network.IsAvailable = True Then
                AppErrs.FnPt = 20
                ' An exception thrown by the ping or the download is caught below and also yields
                ' -1.
                If My.Computer.Network.Ping("8.8.8.8") = True Then              'Ping Google's DNS server to see if there is a connection
                    AppErrs.FnPt = 30
                    Dim newVersion As FileDownload = New FileDownload("http://updates.example/instep/version.txt")
                    AppErrs.FnPt = 40
                    Dim returnData As String = newVersion.GetStringContents

                    AppErrs.FnPt = 50
                    If Not returnData Is Nothing Then
                        ' Parsed with the invariant culture's number format. Text that does
                        ' not parse leaves -1 as the result.
                        If Single.TryParse(returnData, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, returnVal) = False Then

                        Else
                            AppErrs.FnPt = 100
                            Return returnVal
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            AppErrs.FnPt = 200
            returnVal = -1
        End Try

        AppErrs.FnPt = 500
        AppErrs.FnName = "mainWindGetLatestAppVerEnd"
        Return returnVal
    End Function

    ''' <summary>
    ''' With UseShellExecute, AppInfo.SiteLocation is handed to the shell, which opens it with its
    ''' registered handler. Any failure is passed to ErrorHandling.
    ''' </summary>
    Private Sub GotoDownloadPage() Handles menuNewVersAvail.Click
        AppErrs.FnName = "mainWindowGotoDwlPg"

        Try
            Dim newProcess As Process = New Process()
            Dim processStartInfo As ProcessStartInfo = New ProcessStartInfo(AppInfo.SiteLocation)
            processStartInfo.UseShellExecute = True
            processStartInfo.WindowStyle = ProcessWindowStyle.Normal
            newProcess.StartInfo = processStartInfo
            newProcess.Start()
        Catch ex As Exception
            ErrorHandling(ex.Message, "MenuGotoDownload", ex)
        End Try
    End Sub

#End Region


#Region "Window creation"

    ''' <summary>
    ''' Creates a dispatcher timer that ticks every minute at Send priority and calls
    ''' UpdateTitleForCountDown. It sets AppSettings.trialEndTime to now plus the minutes kept in
    ''' Tag. Tag holds 30, or MaxRuntime when that is smaller. A MaxRuntime of 20 ends the trial 20
    ''' minutes out, while 45 still gives 30.
    ''' </summary>
    Private Sub EnableTitleCountdownTimer()
        AppErrs.FnPt = 99999993

        Try
            ' The timer is bound to the calling thread's dispatcher, so its Tick runs on that
            ' thread.
            _titleUpdateTimer = New System.Windows.Threading.DispatcherTimer(DispatcherPriority.Send)
            _titleUpdateTimer.Interval = New System.TimeSpan(0, 0, 1, 0, 0)
            _titleUpdateTimer.Tag = 30

            AppErrs.FnPt = 99999994
            Dim currMaxTime As Integer = _kL.CryptoLicense.MaxRuntime
            ' A MaxRuntime of zero or less is also smaller than 30, which puts trialEndTime at or
            ' before the current time.
            If currMaxTime < 30 Then _titleUpdateTimer.Tag = currMaxTime

            'load app time.
            AppSettings.trialEndTime = Now.AddMinutes(CInt(_titleUpdateTimer.Tag))
            AddHandler _titleUpdateTimer.Tick, AddressOf UpdateTitleForCountDown
            _titleUpdateTimer.Start()

            ' An empty title base falls back to AppName, so the countdown title always has text to
            ' build on.
            If AppInfo.CurrentTitleBase = "" Then
                AppInfo.CurrentTitleBase = AppInfo.AppName
            End If
        Catch ex As Exception
            ' On failure the method name and exception are stored in AppErrs. Any timer steps
            ' completed before the exception, including Start, stay in effect.
            AppErrs.FnName = "mainWindowEnableCountdownTmr"
            AppErrs.ErrEx = ex
            'Sent to error log, don't worry about it.
        End Try

        AppErrs.FnPt = 99999996
    End Sub

#End Region

End Class
