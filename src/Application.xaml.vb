' Startup code that either shows the main window or runs a console session, then ends the process.
' OnStartup reads an optional app.ini to choose GUI mode and stored command values, switches to
' console mode whenever real arguments are passed, and loads license keys through keyLoader. In
' console mode it merges real and ini tokens into one lower-cased dictionary, picks a single
' action (help, license info, key removal, deactivation, host ID, about, license reload or
' conversion) and sends conversions through ExecuteCommands to the window class f. The console
' writer c is created lazily before console output and closed at the end, and _lic gates
' conversion against _minLicForCmd. Unhandled dispatcher exceptions are stored and submitted
' through AppErrs, then marked handled.
Option Compare Text
Imports System.IO

Public Class Application

    ''' <summary>
    ''' Created only in console mode, where the window is never shown and serves as the engine for
    ''' ExecuteCommandLine; the shutdown code clears its configs and closes it. GUI mode shows a
    ''' separate local instance instead.
    ''' </summary>
    Private _CL_MainWindow As f
    ''' <summary>
    ''' License level from getLicenseStatus. The Select Case blocks below read -1 and 0 as no
    ''' license, 1 as BASIC, 2 and 3 as command-line capable, and 4 as command-line only. It is
    ''' refreshed after a local license file is activated.
    ''' </summary>
    Private _lic As Integer
    ''' <summary>
    ''' Conversions run only when _lic is at least this value; for example _lic = 1 leads to
    ''' ShowLicenseFailure instead of ExecuteCommands.
    ''' </summary>
    Private Const _minLicForCmd As Integer = 2

    ''' <summary>
    ''' Console writer shared by every output method; it is created on demand before console output,
    ''' and the methods that write to it are only reached once it exists.
    ''' </summary>
    Private c As commandLine
    ''' <summary>
    ''' Stays Nothing when app.ini is missing or fails to load, which CheckForLocalLicenseFile
    ''' checks before reading Reference_LIC from it.
    ''' </summary>
    Private ini As ExternalFileIO = Nothing
    Private tmpLang As AppLang

    ''' <summary>
    ''' The attribute tells the JIT neither to inline nor to optimize OnStartup. The method runs the
    ''' whole session: mode choice, one action, then teardown of the window and console and process
    ''' exit.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Protected Overrides Sub OnStartup(e As System.Windows.StartupEventArgs)
        ' The base call raises the Startup event before any mode decision or window creation
        ' happens.
        MyBase.OnStartup(e)

        Dim lGUIMode As Boolean
        ' GUI is the default; iniArgs starts empty so that, without ini values, the later Split
        ' yields no tokens.
        Dim usegui As Boolean = True
        Dim iniArgs As String = ""
        ' A failure to create the folder is ignored, so startup continues either way.
        Try
            'create App folder if it had not previously been created (for logs)
            If Not My.Computer.FileSystem.DirectoryExists(AppInfo.AppPath) Then
                My.Computer.FileSystem.CreateDirectory(AppInfo.AppPath)
            End If
        Catch ex As Exception

        End Try

        Try
            ' AppPath is joined to file names by plain concatenation, so it is expected to end
            ' with a path separator.
            If Not My.Computer.FileSystem.FileExists(AppInfo.AppPath & "app.ini") Then
                usegui = True
            Else
                ini = New ExternalFileIO(AppInfo.AppPath & "app.ini", True)
            End If

            If Not ini Is Nothing Then
                ' Load_GUI decides the mode only when present; Command_Vals is read only when GUI
                ' is disabled. Any exception in this block falls back to GUI mode.
                If ini.TryGet("Load_GUI", lGUIMode) Then
                    usegui = lGUIMode
                    If Not lGUIMode Then
                        ini.TryGet("Command_Vals", iniArgs)
                    End If
                End If
            End If
        Catch ex As Exception
            usegui = True
        End Try

        ' Any real argument forces console mode, whatever app.ini says.
        If Not e.Args Is Nothing AndAlso e.Args.Length > 0 Then
            usegui = False
        End If

        ' load the license keys from storage
        Dim _parameters As New Dictionary(Of String, Integer)

        ' Keys are loaded before the branch because the GUI path inspects them directly; the
        ' console path later builds fresh loaders through getLicenseStatus.
        Dim _keyLoader As New keyLoader()
        _keyLoader.Load()

        If usegui Then  'if it is to load the GUI

            Dim licCheck As Boolean = False
            ' licCheck = True blocks the GUI. Example: BASIC key, not GUI-enabled, status active
            ' gives True; the same key with status Deactivated gives False and the window opens.
            ' An exception also blocks.
            Try
                'checks if it is the basic license but it is not GUI enabled and it is not explicitly deactivated - in which case it would start and then immediately shut down
                licCheck = _keyLoader.IsBasic AndAlso Not _keyLoader.IsGUIEnabled AndAlso Not _keyLoader.KeyStatus = keyLoader.ActivationStatus.Deactivated
            Catch ex As Exception
                licCheck = True
            End Try

            If licCheck Then

                _keyLoader.Unload()

                If c Is Nothing Then
                    c = New commandLine
                End If
                c.WriteLine("")
                c.WriteLine("GUI Mode not supported under the current license. Please use the application in Command Line mode or upgrade your license. For help on the command line options, type instep -h")
                c.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)


            Else

                ' The loader is released before the window is shown; ShowDialog returns only when
                ' the window closes, after which the shutdown code below runs.
                _keyLoader.Unload()
                _keyLoader = Nothing

                Dim mWindow As New f
                mWindow.ShowDialog()

            End If


        Else 'if the GUI is to be bypassed

            ' The window is created but not shown; it is used only as the conversion engine.
            _CL_MainWindow = New f
            GetAppLang()

            'initialise processing into parameter Dict mixing the switch and the dedicated params evenly
            'check the ini details and prepend it to the actual environment
            Dim argsSplit() As String = iniArgs.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' A first ini token of "null" in any case discards all stored command values.
            If argsSplit IsNot Nothing AndAlso argsSplit.Length > 0 AndAlso argsSplit(0).ToLower = "null" Then
                argsSplit = {}
            End If

            'now process the actual command line
            Dim i As Integer
            Dim argTag As String

            For i = 0 To e.Args.Length - 1
                ' ToLower is still needed because Option Compare Text affects only VB comparison
                ' operators, not the Dictionary key lookup. Real arguments go first so they win
                ' over an identical ini token; only the first occurrence is kept, with its
                ' position as the value.
                argTag = e.Args(i).ToLower()
                If Not _parameters.ContainsKey(argTag) Then
                    _parameters.Add(argTag, i)
                End If
            Next

            'now process the ini command line
            For i = 0 To argsSplit.Length - 1
                ' Positions restart at 0 for ini tokens and so overlap those of real arguments;
                ' ExecuteCommands reads only the keys, so the values do not matter there.
                argTag = argsSplit(i).ToLower()
                If Not _parameters.ContainsKey(argTag) Then
                    _parameters.Add(argTag, i)
                End If
            Next


            ' Any token at all means console output will be needed.
            If Not _parameters Is Nothing AndAlso _parameters.Count > 0 Then
                If c Is Nothing Then
                    c = New commandLine
                End If
            End If

            Dim curDir As String = Environment.CurrentDirectory
            ' Captured before the current-directory entry is added, since that entry would
            ' otherwise make the count non-zero and hide the no-argument help case.
            Dim noArgs As Boolean = (_parameters.Count = 0)
            If Not curDir = "" Then
                ' The "*0" prefix reaches ExecuteCommands' "*" branch, which drops the first two
                ' characters; for example "*0C:\work" becomes the "log" argument "C:\work". The -1
                ' value marks that it came from no token.
                _parameters.Add("*0" & curDir, -1)
            End If

            'check for license
            _lic = getLicenseStatus()

            ' Guarantees c for every console action below, including when no tokens were given.
            If c Is Nothing Then
                c = New commandLine
            End If

            ' With no valid key, a local license file is tried once and the level is re-read if
            ' activation succeeded.
            If _lic < 1 Then
                'if there is no valid license key, seek the local license and attempt to activate it
                If CheckForLocalLicenseFile() Then
                    _lic = getLicenseStatus()
                End If
            End If

            ' Only the first matching branch runs, so order decides precedence. Example: "-h -a
            ' -L" shows help with about and license info; "-L -a" shows only license info; "-id
            ' -r" writes the host ID only. "/unreg" is matched only in its slash form and leads to
            ' KeySettingRevert. License gating is reached only when no information switch matched.
            If noArgs OrElse
        _parameters.ContainsKey("/?") OrElse
        _parameters.ContainsKey("-help") OrElse
        _parameters.ContainsKey("-h") OrElse
        _parameters.ContainsKey("-?") OrElse
        _parameters.ContainsKey("/h") OrElse
        _parameters.ContainsKey("/help") OrElse
        _parameters.ContainsKey("-ha") Then
                'show help file and quit
                If _parameters.ContainsKey("-ha") OrElse _parameters.ContainsKey("-a") OrElse
            _parameters.ContainsKey("/ha") OrElse _parameters.ContainsKey("/a") Then
                    'show about info at the end
                    If _parameters.ContainsKey("-l") OrElse _parameters.ContainsKey("/l") Then
                        ShowCommandLineHelp(True, True)
                    Else
                        ShowCommandLineHelp(True, False)
                    End If

                Else
                    If _parameters.ContainsKey("-l") OrElse _parameters.ContainsKey("/l") Then
                        ShowCommandLineHelp(False, True)
                    Else
                        ShowCommandLineHelp(False, False)
                    End If
                End If
            ElseIf _parameters.ContainsKey("/l") OrElse _parameters.ContainsKey("-l") Then
                'show license info and quit
                ShowCommandLineLicInfo(_lic, _parameters)

            ElseIf _parameters.ContainsKey("/unreg") Then
                'deactivate key if possible and quit
                KeySettingRevert(_keyLoader)


            ElseIf _parameters.ContainsKey("/dl") OrElse
            _parameters.ContainsKey("-dl") Then
                'show license deactivation string and quit
                DeactivateLocalKey(_keyLoader)
                ' Clearing the dictionary skips the lock-file step below after a deactivation.
                _parameters = Nothing

            ElseIf _parameters.ContainsKey("/id") OrElse _parameters.ContainsKey("-id") Then
                ' Writes the machine code file used for offline activation.
                WriteHostID()

            ElseIf _parameters.ContainsKey("/a") OrElse _parameters.ContainsKey("-a") Then
                ShowCommandLineAbout()

            ElseIf _parameters.ContainsKey("/r") OrElse _parameters.ContainsKey("-r") Then
                ' The result is not used here; CheckForLocalLicenseFile prints its own messages.
                CheckForLocalLicenseFile()

            ElseIf _lic < _minLicForCmd Then
                'show license info and quit
                ShowLicenseFailure()

            Else
                'execute the actual conversions
                ExecuteCommands(_parameters)

            End If
            'execute the command operation 
        End If

        ' Runs after whichever action was chosen. In GUI mode the dictionary is empty, so this
        ' block is skipped and c is never needed there. A bare "x" token also matches.
        If Not _parameters Is Nothing AndAlso _parameters.Count > 0 Then
            If _parameters.ContainsKey("x") OrElse _
                _parameters.ContainsKey("-x") OrElse _
                _parameters.ContainsKey("/x") Then
                Try

                    Dim localLockFilePath As String = AppInfo.AppPath & "instep.lck"
                    If My.Computer.FileSystem.FileExists(localLockFilePath) Then
                        ' DeletePermanently removes the file without sending it to the recycle
                        ' bin.
                        My.Computer.FileSystem.DeleteFile(localLockFilePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                        c.WriteLine("Lock File Deleted")
                    End If

                Catch ex As Exception
                    c.WriteLine("Error Deleting Lock File: " & ex.Message)
                End Try

            End If
        End If


        ' killMe is True only for runs that used the console.
        Dim killMe As Boolean = False

        Try
            If Not c Is Nothing Then
                killMe = True
            End If

            ' The window is cleared and closed before the console is closed.
            If Not _CL_MainWindow Is Nothing Then
                _CL_MainWindow.ClearConfigs()
                _CL_MainWindow.Close()
                _CL_MainWindow = Nothing
            End If

            If Not c Is Nothing Then
                c.Close()
            End If
            c = Nothing
        Catch ex As Exception
            c = Nothing
        End Try


        ' Each path, GUI or console, reaches this shutdown with exit code 1.
        Shutdown(1)

        Environment.Exit(1)

        If killMe Then
            Try
                Process.GetCurrentProcess().Kill()
            Catch ex As Exception

            End Try

            Try
                Threading.Thread.CurrentThread.Abort()
            Catch ex As Exception

            End Try
        End If

        Application.Current.Shutdown(0)

    End Sub

    Private Sub GetAppLang()
        ' If the language file cannot be loaded the error is swallowed and tmpLang is left
        ' unchanged.
        Dim appLangFile As moduleLANG.LanguageData = Nothing


        Try
            appLangFile = New moduleLANG.LanguageData(AppInfo.AppPath & AppInfo.LangFileName)
        Catch ex As Exception

        End Try

        If Not appLangFile Is Nothing Then
            tmpLang = New AppLang(appLangFile)
        End If

    End Sub

    Private Function getLicenseStatus() As Integer
        ' A fresh loader is built on each call and given the console writer; its status value is
        ' the level interpreted by the Select Case blocks.
        Dim kLoader As New keyLoader(c)
        kLoader.Load()
        Return kLoader.GetLicenseStatusValue
    End Function

    ''' <summary>
    ''' Joins entries of lis in the order given; for example order {2, 0} yields the third entry
    ''' followed by the first. At most 13 entries are used, and each order value must lie between 0
    ''' and 12.
    ''' </summary>
    Private Function getLicenseValidationKey(order As Integer()) As String
        Dim lis() As String = {"KEY_PART_01", "KEY_PART_02", "KEY_PART_03", "KEY_PART_04", "KEY_PART_05",
                            "KEY_PART_06", "KEY_PART_07", "KEY_PART_08", "KEY_PART_09", "KEY_PART_10",
                            "KEY_PART_11", "KEY_PART_12", "KEY_PART_13"}
        Dim i As Integer
        Dim output As String = ""

        For i = 0 To Math.Min(order.Length, lis.Length) - 1
            output &= lis(order(i))
        Next

        Return output
    End Function

    ''' <summary>
    ''' Builds the whole help text in one string, optionally appends the license status for _lic and
    ''' the version, then writes it once to c.
    ''' </summary>
    Private Sub ShowCommandLineHelp(showAbout As Boolean, showLicenseInfo As Boolean)
        Dim s As String = ""
        s = vbCrLf
        s &= "InStep Command Line Executable:" & vbCrLf & "Syntax: c:\instep.exe [-h] [-a] [-L] [-v] [-t] [-p] [-s] [-c] [-x] input.stl [output.stp] " & vbCrLf
        s &= "Where:" & vbCrLf
        s &= vbCrLf
        s &= "-h       Displays this help file (same for -help, -?, /?, /help, /h)" & vbCrLf
        s &= "          without further action. if coupled with -a or as -ha then" & vbCrLf
        s &= "          also displays the about information at the end" & vbCrLf
        s &= "-a       Displays the application Version" & vbCrLf
        s &= "-L       Displays the License status" & vbCrLf
        s &= "-v       Defines level of verbosity/status messages levels 1-3 are " & vbCrLf & "          possible (so -v or -v1, -v2, -v3) " & vbCrLf
        s &= "-f       Perform basic geometry correction once all data is loaded." & vbCrLf
        s &= "-t       Defines the data tolerance/rounding. if a value is set" & vbCrLf & "          (-t0.001) all locations are rounded to their nearest 0.001 units)" & vbCrLf
        s &= "-p       Defines a parameters/config/ini file location(-p" & """" & "c:\params.cfg" & """" & vbCrLf
        s &= "-s       Defines a maximum number of triangles for the convered file by" & vbCrLf
        s &= "          using the facet decimation algorithm and the target size (eg -s10000)" & vbCrLf
        s &= "-c       Attempts to consolidate data prior to export." & vbCrLf
        s &= "-r       Attempt to re-load a local license file and activate the key" & vbCrLf
        s &= "-dL      Deactivate the license and restart the application." & vbCrLf
        s &= "input    Defines the full path to the input file (.stl, .obj, etc.)" & vbCrLf
        s &= "output   Defines the full path and file name of the output file and " & vbCrLf & "          extension. If the extension is unsupported, it will revert to .STP" & vbCrLf
        s &= "-x       Creates a instep.lck file next to instep.exe, deletes it once finished." & vbCrLf
        s &= vbCrLf
        s &= "See http://www.vendor.example/instep/help/help.htm for more details and examples" & vbCrLf
        If showLicenseInfo Then
            s &= vbCrLf
            Dim errorLicensing As Boolean = False
            ' Levels -1, 0, 1 and any unknown value are flagged, which appends the Lic.dat hint; 1
            ' is flagged because it has no command-line support.
            Select Case _lic
                Case -1 '(error reading license information)
                    s &= "No Valid License found" & vbCrLf
                    errorLicensing = True
                Case 0 'no license
                    s &= "No Valid License found" & vbCrLf
                    errorLicensing = True
                Case 1 'able to use GUI, save only
                    s &= "BASIC License found (no command prompt support)" & vbCrLf
                    errorLicensing = True
                Case 2 'able to use command prompt with license, save only
                    s &= "DESIGN License found" & vbCrLf
                Case 3 'able to use command prompt with license, save only
                    s &= "FE License found" & vbCrLf
                Case 4 'able to run only through command prompt
                    s &= "Command-Line only DESIGN License found" & vbCrLf
                Case Else
                    s &= "No Valid License found" & vbCrLf
                    errorLicensing = True
            End Select

            If errorLicensing Then
                s &= "Make sure that the application is properly licensed or that you place a Lic.dat file in the same folder as the InStep.exe file which will attempt to activate it during startup if there is no valid license available." & vbCrLf
            End If
        End If

        If showAbout Then
            s &= vbCrLf
            ' AppNum Mod 1 keeps only the fraction and ".#" formats one decimal digit; for example
            ' AppNum 2.3 gives ".3", which is appended after AppVer.
            Dim fmA As String = Format(AppInfo.AppNum Mod 1, ".#")
            s &= "InStep version: " + AppInfo.AppVer.ToString + fmA.ToString + " " + AppInfo.AppBuild + vbCrLf      'show app version and number with suffix AppBuild
        End If

        s &= vbCrLf

        c.WriteLine(s)
        c.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)

    End Sub

    Private Sub ShowCommandLineAbout()

        Dim s As String = ""
        s = vbCrLf
        Dim fmA As String = Format(AppInfo.AppNum Mod 1, ".#")
        s &= "InStep version: " + AppInfo.AppVer.ToString + fmA.ToString + " " + AppInfo.AppBuild + vbCrLf      'show app version and number with suffix AppBuild
        s &= vbCrLf

        c.WriteLine(s)
        c.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)

    End Sub

    ''' <summary>
    ''' May try a local license activation itself and updates both _lic and LicenseValue when that
    ''' succeeds. A -v0 token, with or without a dash or slash, suppresses the final quit prompt.
    ''' </summary>
    Private Sub ShowCommandLineLicInfo(LicenseValue As Integer, Optional Arguments As Dictionary(Of String, Integer) = Nothing)

        Dim s As String = ""
        s = vbCrLf
        Dim EOutput As Boolean = True
        If LicenseValue < 1 Then
            'if there is no valid license key, seek the local license and attempt to activate it
            If CheckForLocalLicenseFile() Then
                _lic = getLicenseStatus()
                LicenseValue = _lic
            End If
        End If

        ' Tokens were lower-cased on entry, so "-V0" matches here too.
        If Arguments.ContainsKey("-v0") OrElse Arguments.ContainsKey("v0") OrElse Arguments.ContainsKey("/v0") Then
            EOutput = False
        End If

        Dim errorLicensing As Boolean = False
        Select Case LicenseValue
            Case -1 '(error reading license information)
                s &= "No Valid License found" & vbCrLf
                errorLicensing = True
            Case 0 'no license
                s &= "No Valid License found" & vbCrLf
                errorLicensing = True
            Case 1 'able to use GUI, save only
                s &= "BASIC License found (no command prompt support)" & vbCrLf
                errorLicensing = True
            Case 2 'able to use command prompt with license, save only
                s &= "DESIGN License found" & vbCrLf
            Case 3 'able to use command prompt with license, save only
                s &= "FE License found" & vbCrLf
            Case 4 'able to run only through command prompt
                s &= "Command-Line only DESIGN License found" & vbCrLf
            Case Else
                s &= "No Valid License found" & vbCrLf
                errorLicensing = True
        End Select

        If errorLicensing Then
            s &= "Make sure that the application is properly licensed or that you place a Lic.dat file in the same folder as the InStep.exe file which will attempt to activate it during startup if there is no valid license available." & vbCrLf
        End If

        s &= vbCrLf

        c.WriteLine(s)

        If EOutput Then
            c.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)
        End If

    End Sub

    ''' <summary>
    ''' Reached only for a level below _minLicForCmd; unlike the other license texts, it adds no
    ''' Lic.dat hint.
    ''' </summary>
    Private Sub ShowLicenseFailure()
        Dim s As String = ""

        s &= vbCrLf
        Select Case _lic
            Case -1 '(error reading license information)
                s &= "No Valid License found" & vbCrLf
            Case 0 'no license
                s &= "No Valid License found" & vbCrLf
            Case 1 'able to use GUI, save only
                s &= "BASIC License found (no command prompt support)" & vbCrLf
            Case 2 'able to use command prompt with license, save only
                s &= "DESIGN License found (no command prompt support)" & vbCrLf
            Case 3 'able to use command prompt with license, save only
                s &= "FE License found (no command prompt support)" & vbCrLf
            Case Else
                s &= "No Valid License found" & vbCrLf
        End Select

        c.WriteLine(s)
        c.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)

    End Sub

    ''' <summary>
    ''' Only the dictionary keys are read. Each token is lower-cased and stripped of spaces, dashes
    ''' and slashes; its first character picks the category and the second can carry a digit.
    ''' Example: "-v2" gives key "v2", mkey "v2", k "v" and arguments("v") = "2". For each category
    ''' except "*" and the final case, the first matching token wins.
    ''' </summary>
    Private Sub ExecuteCommands(commandDict As Dictionary(Of String, Integer))

        Dim arguments As New Dictionary(Of String, String)
        Dim switches As New Dictionary(Of String, Integer)

        Dim parsedVal As Integer = 0
        Dim parsedValSng As Single = 0

        Dim key As String = ""
        Dim k As String = ""
        Dim mkey As String = ""

        For Each arg As KeyValuePair(Of String, Integer) In commandDict
            key = arg.Key.ToLower.Replace(" ", "")
            key = key.Replace("-", "")
            key = key.Replace("/", "")

            If key.Length > 1 Then
                mkey = Mid(key, 1, 2)
            Else
                ' A one-character key gets "0" appended, so "-v" becomes mkey "v0" and is stored
                ' as verbosity 0.
                mkey = key & "0" 'to act as separator so Mid $ returns a "" value in case of no second parameter
            End If

            k = Mid(mkey, 1, 1)

            ' A drive-letter path such as "C:\a\in.stl" (mkey "c:") or any existing file goes to
            ' the final case. A relative name that does not exist, for example "in.stl", is
            ' instead treated as the switch for its first letter.
            If Mid(mkey, 2, 1) = ":" OrElse File.Exists(arg.Key) Then
                k = "z"
            End If

            'pick SW options first
            Select Case k
                Case "v"
                    ' Only one digit is read, so "-v12" gives 1, and values are capped at 3: "-v7"
                    ' gives "3".
                    If Not arguments.ContainsKey("v") AndAlso Integer.TryParse(Mid(mkey, 2, 1), parsedVal) Then
                        arguments.Add("v", Math.Min(parsedVal, 3).ToString)
                    End If

                Case "t"
                    ' Dashes were stripped from the key, so "-t-1" parses as 1; "-t0.001" gives
                    ' "0.001".
                    If Not arguments.ContainsKey("t") AndAlso Single.TryParse(Mid(key, 2), parsedValSng) Then
                        arguments.Add("t", parsedValSng.ToString)
                    End If

                ' GetFileName receives the lower-cased raw token, so the stored path is
                ' lower-case. The file must exist and end in .ini or .cfg; other extensions are
                ' ignored.
                Case "p"
                    Dim iniPath As String = GetFileName(arg.Key.ToLower, "p")
                    If iniPath <> "" AndAlso My.Computer.FileSystem.FileExists(iniPath) Then
                        Dim iniExt As String = Mid(My.Computer.FileSystem.GetFileInfo(iniPath).Extension, 2).ToLower
                        If iniExt = "ini" Then
                            If Not arguments.ContainsKey("ini") Then arguments.Add("ini", iniPath)
                        ElseIf iniExt = "cfg" Then
                            If Not arguments.ContainsKey("cfg") Then arguments.Add("cfg", iniPath)
                        End If
                    End If
                ' The file must exist; .stl goes to "stl", while .obj and .cwf both go to "obj".
                Case "i"
                    Dim stlPath As String = GetFileName(arg.Key.ToLower, "i")
                    If stlPath <> "" AndAlso My.Computer.FileSystem.FileExists(stlPath) Then
                        Dim stlExt As String = Mid(My.Computer.FileSystem.GetFileInfo(stlPath).Extension, 2).ToLower
                        If stlExt = "stl" Then
                            If Not arguments.ContainsKey("stl") Then arguments.Add("stl", stlPath)
                        ElseIf stlExt = "obj" Then
                            If Not arguments.ContainsKey("obj") Then arguments.Add("obj", stlPath)
                        ElseIf stlExt = "cwf" Then
                            If Not arguments.ContainsKey("obj") Then arguments.Add("obj", stlPath)
                        End If
                    End If
                ' The output file need not exist yet; .stl maps to "xstl", .obj and .cwf to
                ' "xobj", .stp to "xstp", and any other extension is dropped.
                Case "o"
                    Dim stpPath As String = GetFileName(arg.Key.ToLower, "o")
                    If stpPath <> "" Then
                        Dim stpExt As String = Mid(My.Computer.FileSystem.GetFileInfo(stpPath).Extension, 2).ToLower
                        If stpExt = "stl" Then
                            If Not arguments.ContainsKey("xstl") Then arguments.Add("xstl", stpPath)
                        ElseIf stpExt = "obj" Then
                            If Not arguments.ContainsKey("xobj") Then arguments.Add("xobj", stpPath)
                        ElseIf stpExt = "cwf" Then
                            If Not arguments.ContainsKey("xobj") Then arguments.Add("xobj", stpPath)
                        ElseIf stpExt = "stp" Then
                            If Not arguments.ContainsKey("xstp") Then arguments.Add("xstp", stpPath)
                        End If
                    End If
                ' "-s10000" gives "10000"; a non-integer remainder is ignored.
                Case "s"
                    If Not arguments.ContainsKey("s") AndAlso Integer.TryParse(Mid(key, 2), parsedVal) Then
                        arguments.Add("s", parsedVal.ToString)
                    End If

                ' For c, f and x the raw token is kept only to mark that the switch was given.
                Case "c"
                    If Not arguments.ContainsKey("c") Then arguments.Add("c", arg.Key)

                Case "f"
                    If Not arguments.ContainsKey("f") Then arguments.Add("f", arg.Key)

                Case "x"
                    If Not arguments.ContainsKey("x") Then arguments.Add("x", arg.Key)

                ' Fed by the single current-directory entry added in OnStartup, so this Add
                ' normally meets no existing "log" key.
                Case "*"
                    arguments.Add("log", Mid(arg.Key, 3))

                ' Handles paths and unknown letters. GetFileName with an empty identifier keeps
                ' the whole token when it does not start with "-" or "/", so "C:\a\in.stl" becomes
                ' "stl". Tokens of three characters or fewer yield "" and are ignored silently. A
                ' second path of a type already stored makes Add throw, which the Catch reports as
                ' not understood.
                Case Else

                    Try
                        Dim pathArg As String = GetFileName(arg.Key.ToLower, "")
                        ' An output .stp path is taken though the file does not exist yet.
                        If My.Computer.FileSystem.FileExists(pathArg) OrElse pathArg.EndsWith(".stp") Then
                            Dim pExt As String = My.Computer.FileSystem.GetFileInfo(pathArg).Extension.ToLower
                            Select Case pExt
                                Case ".stl"
                                    arguments.Add("stl", pathArg)
                                Case ".obj"
                                    arguments.Add("obj", pathArg)
                                Case ".cwf"
                                    arguments.Add("cwf", pathArg)
                                Case ".stp"
                                    arguments.Add("xstp", pathArg)
                                Case Else
                                    c.WriteLine("File not supported as input: " & arg.Key & " (ignoring)")
                            End Select
                        End If
                    Catch ex As Exception
                        c.WriteLine("Input not understood: " & arg.Key & " (ignoring)")
                    End Try


            End Select

        Next arg

        ' c is recreated if needed, cleared, and starts with the full process command line.
        If c Is Nothing Then
            c = New commandLine
        End If

        If Not c Is Nothing Then
            c.Clear()
            c.WriteLine(Environment.CommandLine)
        End If

        ' Lists the switches present and picks singular or plural by count; for example "-v2 -c"
        ' prints " -v -c Switches".
        If arguments.ContainsKey("v") OrElse arguments.ContainsKey("t") OrElse arguments.ContainsKey("s") OrElse
            arguments.ContainsKey("c") OrElse arguments.ContainsKey("f") OrElse arguments.ContainsKey("x") Then

            If Not c Is Nothing Then
                c.WriteLine("InStep V2.3 Command Line Function started with")
            End If

            Dim switchCount As Integer = 0
            For Each argument As KeyValuePair(Of String, String) In arguments
                Select Case argument.Key.ToLower()
                    Case "v", "t", "s", "c", "f", "x"
                        c.Write(" -" & argument.Key.ToLower())
                        switchCount += 1
                End Select
            Next
            If switchCount > 1 Then
                c.WriteLine(" Switches")
            Else
                c.WriteLine(" Switch")
            End If


        Else
            If Not c Is Nothing Then
                c.WriteLine("InStep V2.3 Command Line Function started")
            End If
        End If

        ' The "log" entry is present whenever the current directory was non-empty, so the engine
        ' is normally called. Its exceptions are printed and not rethrown, so shutdown still runs.
        If arguments.Count > 0 Then
            Try
                _CL_MainWindow.ExecuteCommandLine(arguments, switches, c)
            Catch ex As Exception
                c.WriteLine("Fatal Error: " & ex.Message())
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Removes a two-character "-x" or "/x" prefix, or a bare one-letter prefix, then splits on
    ''' double quotes and keeps the first part. Example: identifier "p" and '-p"c:\params.cfg"' give
    ''' c:\params.cfg. Results of three characters or fewer become "".
    ''' </summary>
    Private Function GetFileName(Argument As String, ParameterIdentifier As String) As String
        Dim output As String
        Dim namePrts() As String = {""}

        If Mid(Argument, 1, ParameterIdentifier.Length + 1) = "/" & ParameterIdentifier OrElse Mid(Argument, 1, ParameterIdentifier.Length + 1) = "-" & ParameterIdentifier Then
            namePrts = Mid(Argument, 3).Split({""""c}, StringSplitOptions.RemoveEmptyEntries)
        ElseIf Mid(Argument, 1, 1) = ParameterIdentifier Then
            namePrts = Mid(Argument, 2).Split({""""c}, StringSplitOptions.RemoveEmptyEntries)
        ElseIf ParameterIdentifier = "" Then
            namePrts = Mid(Argument, 1).Split({""""c}, StringSplitOptions.RemoveEmptyEntries)
        End If
        If namePrts.Length > 0 AndAlso namePrts(0).Length > 3 Then
            output = namePrts(0)
        Else
            output = ""
        End If


        Return output
    End Function

    Private Sub WriteHostID()
        ' The file is overwritten on each call; the machine code comes from the CryptoLicensing
        ' library and is enclosed in X markers.
        Dim lstream As New StreamWriter(AppInfo.AppPath & "hostID.txt")
        Dim lic As New LogicNP.CryptoLicensing.CryptoLicense()
        lstream.WriteLine("# HostID information for offline activation #")
        lstream.WriteLine("# Please provide this file to support upon request #")
        lstream.WriteLine("# Do not modifiy the contents of this file #")
        lstream.WriteLine("Date " & Now.ToUniversalTime.ToString)
        lstream.WriteLine("User " & Environment.UserName)
        lstream.WriteLine("ID X" & lic.GetLocalMachineCodeAsString() & "X")
        lstream.WriteLine()
        lstream.Close()
        lstream.Dispose()
        ' A 1.5 second pause follows the message.
        If Not c Is Nothing Then
            c.WriteLine(" ")
            c.WriteLine("HostId file written to: " & AppInfo.AppPath & "hostID.txt")
            Threading.Thread.Sleep(1500)
        End If
    End Sub

    ''' <summary>
    ''' looks for hard local license file(s), local to instep.exe/app.ini, appdata, main.ini default reference places
    ''' </summary>
    Public Function CheckForLocalLicenseFile() As Boolean
        ' Reference_LIC from app.ini is used only when it is set, not "null" or "false", not
        ' empty, and names an existing file; otherwise the search gets Nothing.
        Dim tLoader As New keyLoader(c)
        Dim licName As String = ""
        Dim licPath() As String = {"", ""}
        Dim localLoc As String = ""
        If ini Is Nothing OrElse Not ini.TryGet("Reference_LIC", localLoc) Then
            localLoc = Nothing
        End If
        If Not localLoc Is Nothing AndAlso localLoc.ToLower = "null" Then
            localLoc = Nothing
        End If
        If Not localLoc Is Nothing AndAlso localLoc.ToLower = "false" Then
            localLoc = Nothing
        End If

        If Not localLoc Is Nothing AndAlso Not localLoc = "" Then
            If Not My.Computer.FileSystem.FileExists(localLoc) Then
                If Not c Is Nothing Then
                    c.WriteLine("Reference LIC does not exist")
                End If
                localLoc = Nothing
            Else
                If Not c Is Nothing Then
                    c.WriteLine("Trying Reference LIC file...")
                End If
            End If
        End If

        ' When a license name is found, a new loader is built for it and the result of ActivateKey
        ' is returned. An empty name, an unavailable key or nothing found all return False.
        If tLoader.CheckForLocalFile(localLoc, licPath(0), licName) Then
            If Not licName = "" Then

                tLoader.Unload()
                tLoader = Nothing

                tLoader = New keyLoader(c, licName)

                If tLoader.KeyIsAvailable Then
                    If tLoader.ActivateKey(False, False, Nothing) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    If Not c Is Nothing Then
                        c.WriteLine(AppLang.Trans("Key not valid"))
                    End If
                End If
            End If
        Else
            If Not c Is Nothing Then
                c.WriteLine("No valid license keys found")
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Works on the loader already loaded in OnStartup. Deactivation is attempted only when
    ''' Loader.IsBasic is true; on success the deactivation string and status are appended to
    ''' key_deactivate.log when a writable folder is found. Each outcome prints a message, and a 2
    ''' second pause follows.
    ''' </summary>
    Private Sub DeactivateLocalKey(ByRef Loader As keyLoader)
        ' fetch the user key
        Dim deactivationStringOut As String = ""
        Dim sErrorMessage As String = ""
        Dim LogOk As Boolean = True
        Try
            'fetch the user key and ask for deactivation


            If Loader.IsBasic Then

                If Loader.DeactivateKey(deactivationStringOut, sErrorMessage) Then
                    Dim LogFile As String = "key_deactivate.log"
                    Dim fileLocation As String = AppInfo.ExePath
                    Dim IsSecurityIssue As Boolean

                    ' The same IsSecurityIssue variable is passed to both tests, so a
                    ' SecurityException from either one produces the "io restricted" message.
                    If Not WritePermissionInExePath(LogFile, IsSecurityIssue) Then
                        If Not WritePermissionInAppPath(LogFile, IsSecurityIssue) Then
                            LogOk = False
                            If IsSecurityIssue Then
                                c.WriteLine("Unable to write Log file (io restricted)")
                            Else
                                c.WriteLine("Unable to write Log file")

                            End If
                        Else
                            c.WriteLine("Writing Log to /AppData Folder")
                            fileLocation = AppInfo.AppPath
                        End If
                    Else
                        c.WriteLine("Writing Log to /Exe Folder")
                        fileLocation = AppInfo.AppPath
                    End If

                    If LogOk Then
                        ' The log is opened in append mode, so earlier deactivations are kept.
                        Dim lstream As New StreamWriter(fileLocation & LogFile, True, AppInfo.SysEncoding)
                        lstream.WriteLine("Deactivation " & Now.ToUniversalTime.ToString & " by " & Loader.UserEmail & " :")
                        lstream.WriteLine(deactivationStringOut)
                        lstream.WriteLine(Loader.LicenseStatus.ToString)
                        lstream.Close()
                        lstream.Dispose()
                    End If

                    c.WriteLine("")
                    c.WriteLine("Key Deactivation Successful")
                    c.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)
                Else
                    c.WriteLine("Key Deactivation Failed: " & sErrorMessage)
                    c.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)
                End If
            Else
                c.WriteLine("No Key found")
                c.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)
            End If

        Catch ex As Exception
            c.WriteLine("Generic Error: " & ex.Message & vbCrLf & sErrorMessage)
            c.WriteLine(AppLang.Trans("Hit Enter to Quit", "..."), True)
        End Try

        Threading.Thread.Sleep(2000)

    End Sub

    ''' <summary>
    ''' Requires the admin password through VerPW; only its length is echoed back. On success the
    ''' stored license is removed and the evaluation info is reset, each step reporting its own
    ''' result.
    ''' </summary>
    Private Sub KeySettingRevert(ByRef Crypto As keyLoader)
        Dim s As String = ""

        s = c.Read("Enter Admin Password: ")
        c.WriteLine("Validating " & s.Length)

        ' A failed check waits 5 seconds and returns without touching the license.
        If Not VerPW(s) Then
            System.Threading.Thread.Sleep(5000)
            c.WriteLine("Fail.")
            Exit Sub
        Else
            c.WriteLine("Welcome Admin..")
            c.WriteLine("")
        End If

        Dim rVal As Boolean = Crypto.CryptoLicense.Remove()

        If Not rVal Then
            If rVal Then
                c.WriteLine("Removal Fail", False)
            End If
        Else
            If rVal Then
                c.WriteLine("Removal Success", False)
            End If
        End If

        ' A failed reset is reported instead of ending the run.
        Try
            Crypto.CryptoLicense.ResetEvaluationInfo()

            c.WriteLine("Reset Success", False)
        Catch ex As Exception
            c.WriteLine("Reset Fail", False)
        End Try

        System.Threading.Thread.Sleep(2000)
    End Sub

    Private Function VerPW(ByVal t As String) As Boolean
        Try
            Dim i As Integer

            ' The input must have exactly half as many characters as the hex text has digits; each
            ' character is then compared with the character given by its pair of hex digits. Any
            ' exception, such as a bad hex pair, returns False.
            If Len(t) <> Len(getpwhex()) \ 2 Then Return False

            For i = 0 To Len(t) - 1
                If Mid(t, i + 1, 1) <> Chr(CInt("&h" & Mid(getpwhex(), (2 * i) + 1, 2))) AndAlso Chr(CInt("&h" & Mid(getpwhex(), (2 * i) + 1, 2))) <> "FF" Then Return False
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hex text that VerPW reads two digits per character.
    ''' </summary>
    Private Function getpwhex() As String
        Return "ADMIN_PASSWORD_HEX"
    End Function

    ''' <summary>
    ''' Builds a write permission for the file in ExePath and demands it. A SecurityException sets
    ''' IsSecurityIssue; other failures return False without touching it, and success never clears
    ''' it.
    ''' </summary>
    Private Function WritePermissionInExePath(ByVal FileBaseName As String, ByRef IsSecurityIssue As Boolean) As Boolean
        'Test for valid exports with security explicitations
        Dim writePerm As New System.Security.Permissions.FileIOPermission(Security.Permissions.FileIOPermissionAccess.Write, AppInfo.ExePath & FileBaseName)
        Try
            writePerm.Demand()
        Catch sex As System.Security.SecurityException
            IsSecurityIssue = True
            Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same test as the ExePath version, for the file in AppPath.
    ''' </summary>
    Private Function WritePermissionInAppPath(ByVal FileBaseName As String, ByRef IsSecurityIssue As Boolean) As Boolean
        'Test for valid exports with security explicitations
        Dim writePerm As New System.Security.Permissions.FileIOPermission(Security.Permissions.FileIOPermissionAccess.Write, AppInfo.AppPath & FileBaseName)
        Try
            writePerm.Demand()
        Catch sex As System.Security.SecurityException
            IsSecurityIssue = True
            Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' When no error is already stored, a placeholder exception is built from the sender and
        ' event text before the entry is stored.
        If AppErrs.ErrEx Is Nothing Then
            AppErrs.ErrEx = New Exception("Sender_" & AppErrs.UserStepName(sender.ToString) & "_ex_" & AppErrs.UserStepName(e.ToString))
        End If
        AppErrs.StoreErrEntry()

        Try
            ' Submission happens only while FnPt is above -1 and then sets it to -1, so later
            ' errors are stored but not submitted until FnPt is raised again.
            If AppErrs.FnPt > -1 Then 'this bit is here in case we have set an app breaking error that should prevent future error upload. Don't want the previous old err to be uploaded.
                AppErrs.SubmitCurrentErrAsync()
                AppErrs.FnPt = -1
            End If
        Catch ex As Exception
        End Try

        ' Marking the exception handled stops WPF's default handling from ending the application.
        e.Handled = True
    End Sub

End Class
