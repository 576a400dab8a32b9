' Runs the window's evaluation-session countdown, which rewrites the title each tick, warns at
' five minutes and closes the window once the time is used up and the app is idle. It also shows
' or hides the menu and toolbars from INI flags, writes a default INI file, and keeps per-item
' positions in CFG.ItemPositions as one brace-delimited string. License state is turned into
' feature flags, a remote string is compared to an expected value, and a sample 3D mesh and seed
' material and body tables are built. Most methods write AppErrs.FnName (and some AppErrs.FnPt) as
' they run, and the INI readers need INI to be assigned already, which CreateDefaultINIFile does.
' Option Compare Text makes = and <> on strings ignore case throughout.
Option Compare Text
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports LogicNP
Imports System.IO
Imports System.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D

Partial Public Class f
    Inherits System.Windows.Window

#Region "Private Variables"

    'External Setting Objects

    'Local environment variables

    'Command Line object holder

    'Exit trigger objects upon evaluation period end

    'KeyLoader Object

    'User interface elements

#End Region

#Region "Session Management Functions"

    'Timer to update the title bar on time remaining
    Private Sub UpdateTitleForCountDown(ByVal sender As Object, ByVal e As EventArgs)
        ' Keep the caller's FnName and FnPt so they can be put back at the end of a normal run,
        ' which leaves the values set by the code that ran before this tick unchanged.
        Dim sPrevFnName As String = AppErrs.FnName
        Dim iPrevFnPt As Integer = AppErrs.FnPt
        AppErrs.FnPt = 99999997
        Try
            ' TryCast gives Nothing instead of throwing when the sender is not a DispatcherTimer,
            ' so the handler just leaves.
            Dim oTimer As System.Windows.Threading.DispatcherTimer = TryCast(sender, System.Windows.Threading.DispatcherTimer)
            If (oTimer Is Nothing) Then Exit Sub   'Should not occur

            ' The timer's Tag holds the remaining minutes as a boxed Integer. A Tag of Nothing
            ' converts to 0, drops to -1 and so lands in the expiry branch. A Tag that is not an
            ' integer throws, and the Catch then shuts the window.
            Dim iTTL_mins As Integer = CType(oTimer.Tag, Integer)

            'Decrement by 1 min
            iTTL_mins -= 1

            'Store new value
            oTimer.Tag = iTTL_mins

            'Check whether the session time has run out
            If iTTL_mins <= 0 Then
                ' Once time runs out, shutdown is deferred while AppSettings.isInProcess is set.
                ' Otherwise an idle-priority exit timer is armed, and the title timer is switched
                ' to one-second ticks.
                If Not AppSettings.isInProcess Then

                    'Force the app to update once it is available
                    _titleUpdateTimer.Interval = New TimeSpan(days:=0, hours:=0, minutes:=0, seconds:=1, milliseconds:=0)

                    'Setup an Idle Timer that fires once the app is idle (checked every 1s)
                    _exitTimer = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                    ' At ApplicationIdle priority the Tick is only dispatched when the dispatcher
                    ' has no higher-priority work, so ExitOnIdle runs once the UI has gone quiet.
                    ' It is checked again every second until then.
                    _exitTimer.Interval = New TimeSpan(days:=0, hours:=0, minutes:=0, seconds:=1)
                    AddHandler _exitTimer.Tick, AddressOf ExitOnIdle
                    _exitTimer.Start()

                Else
                    'force wait for another 10s before trying to check again
                    _titleUpdateTimer.Interval = New TimeSpan(days:=0, hours:=0, minutes:=0, seconds:=10, milliseconds:=0)

                    'Force the trigger to hit on the next cycle
                    oTimer.Tag = 1

                    'Remind the app of our state
                    AppSettings.isTimeExpired = True
                End If
            ElseIf iTTL_mins = 5 Then
                'Create a stopwatch to monitor how long the message stayed open
                Dim oWatch As New System.Diagnostics.Stopwatch
                ' The stopwatch measures how long the modal warning stays open, so that this time
                ' can be taken off the countdown.
                oWatch.Start()
                MsgBox(Prompt:=AppLang.Trans("The application will shut down in 5 minutes"), Buttons:=MsgBoxStyle.Information, _
                       Title:=AppLang.Trans("Evaluation Session is coming to an end"))
                oWatch.Stop()
                ' CInt rounds to the nearest whole minute, with halves going to the even number.
                ' For example, 2.6 minutes open gives 3 and 0.4 minutes gives 0, so short views
                ' change nothing.
                Dim iTotMins As Integer = CInt(oWatch.Elapsed.TotalMinutes)
                If iTotMins > 0 Then
                    ' The Tag already holds 5, stored above. After 3 minutes spent on the box it
                    ' becomes 2, so the next tick shows 1.
                    Dim iCurVal As Integer = CType(_titleUpdateTimer.Tag, Integer)
                    _titleUpdateTimer.Tag = iCurVal - iTotMins
                End If
                ' Returning here skips the title rewrite, so the title keeps its previous text
                ' until the next tick.
                Exit Sub
            End If
            ' With 12 minutes left, the title becomes the base title, a run of spaces, "( 12" and
            ' the translated remaining text, with " )" passed to Trans as its second argument.
            Title = AppInfo.CurrentTitleBase & "                  ( " & iTTL_mins.ToString & AppLang.Trans("min remaining", " )")

        Catch er As Exception

            'Stop the app and warn the user with a big bad error
            If IsNothing(_exitTimer) = False Then _exitTimer.Stop()
            ' Both timers are stopped before the message so neither ticks again. The message is
            ' not translated, and the window is then closed.
            If IsNothing(_titleUpdateTimer) = False Then _titleUpdateTimer.Stop()
            MsgBox(Prompt:="Unknown Error: " & er.Message & vbNewLine & "Application will now close!")

            'Close the app
            Close()

        End Try
        ' Put back the caller's breadcrumb values saved at the start.
        AppErrs.FnPt = iPrevFnPt
        AppErrs.FnName = sPrevFnName
    End Sub

    'Function to hit once already idle and trigger a shutdown if the app stays in this mode too long
    Private Sub ExitOnIdle(sender As Object, e As EventArgs)

        'Stop both the tick and the Timer
        If IsNothing(_exitTimer) = False Then _exitTimer.Stop()
        ' Stopping both timers first stops any further ticks, so the expiry message appears once
        ' before the window closes.
        If IsNothing(_titleUpdateTimer) = False Then _titleUpdateTimer.Stop()
        MsgBox(Prompt:=AppLang.Trans("The application will now shut down", "."), _
               Buttons:=MsgBoxStyle.Critical, Title:=AppLang.Trans("Session time has expired", "!"))

        'Close the app
        Close()

    End Sub

#End Region

#Region "License Check Functions"

    ''' <summary>
    ''' Runs on the window's own thread, where WPF allows element properties to be changed.
    ''' </summary>
    Private Sub SetMenuVisibility()
        menuNewVersAvail.Visibility = Windows.Visibility.Visible
    End Sub

    'Function to perform when a new version is detected
    Private Delegate Sub SetVersionVisibility()

    'Caller to actually handle the thread
    Private Sub ChangeVisibility()
        ' BeginInvoke queues SetMenuVisibility on the window's dispatcher and returns at once.
        ' This lets code on another thread reveal the new-version menu item without touching the
        ' element directly.
        Me.Dispatcher.BeginInvoke(New SetVersionVisibility(AddressOf SetMenuVisibility))
    End Sub

#End Region

#Region "INI and CFG Processing"

    ''' <summary>
    ''' CFG.ItemPositions holds entries such as "{Tree:10|20|300|400}{View:0|0|5|5}". Asking for
    ''' "view" splits this on braces, then on ":", matches "View" ignoring case and returns (0, 0,
    ''' 5, 5). The result is Nothing when there is no match or when parsing fails.
    ''' </summary>
    Private Function GetPostionValues(ByVal Identifier As String) As Tuple(Of Integer, Integer, Integer, Integer)
        AppErrs.FnName = "mainWindGetPosVals"
        AppErrs.FnPt = 1
        Try
            ' An empty or missing position string has nothing to search, so the result is Nothing.
            If CFG.ItemPositions Is Nothing OrElse CFG.ItemPositions = "" Then Return Nothing
            AppErrs.FnPt = 2
            ' Splitting on both brace characters with RemoveEmptyEntries drops the empty pieces
            ' between "}" and "{", which leaves one string per entry.
            Dim AllItemContainer() As String = CFG.ItemPositions.Split({"{"c, "}"c}, StringSplitOptions.RemoveEmptyEntries)
            AppErrs.FnPt = 3
            If Not AllItemContainer Is Nothing Then
                If AllItemContainer.Length > 0 Then
                    For i = 0 To AllItemContainer.Length - 1
                        ' Only the first two pieces around ":" are used: the identifier and the
                        ' number list. An entry without a ":"-separated value is skipped.
                        Dim ItemContainer() As String = AllItemContainer(i).Split({":"c}, StringSplitOptions.RemoveEmptyEntries)
                        AppErrs.FnPt = 5
                        If Not ItemContainer Is Nothing Then
                            If ItemContainer.Length > 1 Then
                                AppErrs.FnPt = 10
                                ' Both sides are lowercased, so identifiers match without regard
                                ' to case. The first matching entry wins.
                                If ItemContainer(0).ToLower = Identifier.ToLower Then
                                    AppErrs.FnPt = 20
                                    ' At least four "|"-separated parts are needed, and any beyond
                                    ' the fourth are ignored. A matching entry with fewer parts is
                                    ' passed over, and the loop goes on to later entries.
                                    Dim ItemParts() As String = ItemContainer(1).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                    If Not ItemParts Is Nothing Then
                                        If ItemParts.Length > 3 Then
                                            AppErrs.FnPt = 30
                                            ' CInt throws on non-numeric text, such as "a", and
                                            ' the Catch then turns this into a Nothing result.
                                            Dim Item1 As Integer = CInt(ItemParts(0))
                                            Dim Item2 As Integer = CInt(ItemParts(1))
                                            Dim Item3 As Integer = CInt(ItemParts(2))
                                            Dim Item4 As Integer = CInt(ItemParts(3))
                                            AppErrs.FnPt = 199
                                            Dim FoundItemPos As New Tuple(Of Integer, Integer, Integer, Integer)(Item1, Item2, Item3, Item4)
                                            AppErrs.FnName = "null"
                                            Return FoundItemPos
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If

        Catch er As Exception
            ' Any parse or lookup failure is reported as Nothing, just as if no entry were found.
            Return Nothing
        End Try
        AppErrs.FnPt = 100
        ' Reached when the list was scanned without a usable match.
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds CFG.ItemPositions in the format read by GetPostionValues. Each entry whose
    ''' identifier matches, ignoring case, is replaced in place with the new four values, and other
    ''' entries are copied unchanged. If nothing matched, the new entry is appended at the end.
    ''' </summary>
    Private Sub AddPositionValues(ByVal Identifier As String, ByVal Item1 As Integer, ByVal Item2 As Integer, ByVal Item3 As Integer, ByVal Item4 As Integer)
        AppErrs.FnName = "mainWindAddPosVals"
        Dim AllItemContainer() As String
        Dim foundExisting As Boolean = False

        'Default the item
        Dim NewItems As String = ""

        ' If the split or loop throws, for example when ItemPositions is Nothing, NewItems keeps
        ' what was built so far. foundExisting then decides whether the new entry is added after
        ' it.
        Try
            'Split the existing content into individual elements
            AllItemContainer = CFG.ItemPositions.Split({"{"c, "}"c}, StringSplitOptions.RemoveEmptyEntries)

            'Add the item directly if the list is empty
            If AllItemContainer.Length = 0 Then
                ' With no existing entries the new one is the whole list. foundExisting is set so
                ' the later append does not add it a second time.
                NewItems &= "{" & _
                           Identifier & ":" & _
                           Item1.ToString & "|" & _
                           Item2.ToString & "|" & _
                           Item3.ToString & "|" & _
                           Item4.ToString & "}"
                foundExisting = True
            End If

            'Re-add all existing entries
            For i = 0 To AllItemContainer.Length - 1
                ' Replacing in place keeps the entry order stable. Every entry with the same
                ' identifier is overwritten, not just the first.
                If AllItemContainer(i).Split({":"c}, StringSplitOptions.RemoveEmptyEntries)(0).ToLower = Identifier.ToLower Then
                    NewItems &= "{" & _
                               Identifier & ":" & _
                               Item1.ToString & "|" & _
                               Item2.ToString & "|" & _
                               Item3.ToString & "|" & _
                               Item4.ToString & "}"
                    foundExisting = True
                Else
                    ' Braces were removed by the split, so they are put back around each copied
                    ' entry.
                    NewItems &= "{" & AllItemContainer(i) & "}"
                End If
            Next
        Catch er As Exception

        End Try

        'If we didn't find the item in the existing list, then insert the new item(s)
        If foundExisting = False Then
            ' A new identifier goes last. For example, adding "Grid" to "{Tree:1|2|3|4}" gives
            ' "{Tree:1|2|3|4}{Grid:...}".
            NewItems &= "{" & _
                       Identifier & ":" & _
                       Item1.ToString & "|" & _
                       Item2.ToString & "|" & _
                       Item3.ToString & "|" & _
                       Item4.ToString & "}"
        End If

        'Store values
        CFG.ItemPositions = NewItems
    End Sub

    ''' <summary>
    ''' Applies the INI startup flags to the menu and toolbars. A key that TryGet cannot supply
    ''' leaves that element's current visibility as it is.
    ''' </summary>
    Private Sub UpdateUIVisibilityFromINI()
        AppErrs.FnName = "mainWindowUpdateUIVisFromINI"
        Dim BoolVal As Boolean
        If INI.TryGet("Show_Menu", BoolVal) Then
            'Set Status
            If BoolVal = True Then
                MainMenuBar.Visibility = Windows.Visibility.Visible
            Else
                MainMenuBar.Visibility = Windows.Visibility.Collapsed
            End If
        End If
        ' When Show_All_Tools is True, every toolbar is shown and the individual Show_* keys are
        ' not read at all.
        If INI.TryGet("Show_All_Tools", BoolVal) Then
            'Set Status
            If BoolVal = True Then
                Toolbar_CommonIO.Visibility = Windows.Visibility.Visible
                Toolbar_Transforms.Visibility = Windows.Visibility.Visible
                GDML_Options.Visibility = Windows.Visibility.Visible
                Toolbar_Views.Visibility = Windows.Visibility.Visible
                Toolbar_Design.Visibility = Windows.Visibility.Visible
                Toolbar_Fe.Visibility = Windows.Visibility.Visible
                Toolbar_Decimate.Visibility = Windows.Visibility.Visible
                Exit Sub
            End If
        End If
        Dim BoolVal2 As Boolean
        ' The individual toolbar keys are only applied when Show_All_Tools is present and False.
        ' If Show_All_Tools is missing, they are ignored.
        If INI.TryGet("Show_All_Tools", BoolVal) Then
            If BoolVal = False Then
                If INI.TryGet("Show_CommonIO", BoolVal2) Then
                    'Set Status
                    If BoolVal2 = True Then
                        Toolbar_CommonIO.Visibility = Windows.Visibility.Visible
                    Else
                        Toolbar_CommonIO.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
                If INI.TryGet("Show_Transforms", BoolVal2) Then
                    'Set Status
                    If BoolVal2 = True Then
                        Toolbar_Transforms.Visibility = Windows.Visibility.Visible
                    Else
                        Toolbar_Transforms.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
                If INI.TryGet("Show_GDML", BoolVal2) Then
                    'Set Status
                    If BoolVal2 = True Then
                        GDML_Options.Visibility = Windows.Visibility.Visible
                    Else
                        GDML_Options.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
                If INI.TryGet("Show_Views", BoolVal2) Then
                    'Set Status
                    If BoolVal2 = True Then
                        Toolbar_Views.Visibility = Windows.Visibility.Visible
                    Else
                        Toolbar_Views.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
                If INI.TryGet("Show_DESIGN", BoolVal2) Then
                    'Set Status
                    If BoolVal2 = True Then
                        Toolbar_Design.Visibility = Windows.Visibility.Visible
                    Else
                        Toolbar_Design.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
                If INI.TryGet("Show_FE", BoolVal2) Then
                    'Set Status
                    If BoolVal2 = True Then
                        Toolbar_Fe.Visibility = Windows.Visibility.Visible
                    Else
                        Toolbar_Fe.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
                If INI.TryGet("Show_Decimate", BoolVal2) Then
                    'Set Status
                    If BoolVal2 = True Then
                        Toolbar_Decimate.Visibility = Windows.Visibility.Visible
                    Else
                        Toolbar_Decimate.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the INI object with a new file under AppInfo.AppPath, adds the banner and section
    ''' comments and the default values, and saves it. Later INI reads then see these defaults.
    ''' </summary>
    Private Sub CreateDefaultINIFile(ByVal FileName As String)
        AppErrs.FnName = "mainWindowCreateDefaultINI"

        'Generate the file and add comments
        INI = New ExternalFileIO(AppInfo.AppPath & "app.ini", False, True)

        'Comment out the header of the file
        INI.SetComment("Head", "##################################################", True, True)
        INI.SetComment("Head", "# Initialization File for the InStep application #", True, True)
        INI.SetComment("Head", "##################################################", True, True)
        INI.SetComment("Head", "# All comments must be preceeded by '#'          #", True, True)
        INI.SetComment("Head", "# All sections must be preceeded by '//'         #", True, True)
        INI.SetComment("Head", "# Comments may follow a value definition         #", True, True)
        INI.SetComment("Head", "# Values are defined by param_name = value       #", True, True)
        INI.SetComment("Head", "#  where the param_name must be one word and     #", True, True)
        INI.SetComment("Head", "#  followed by an equal sign and a value/string  #", True, True)
        INI.SetComment("Head", "# Note: any content may be removed safely to     #", True, True)
        INI.SetComment("Head", "# disable/reset a feature. However if the file is#", True, True)
        INI.SetComment("Head", "# missing, it will be automatically regenerated  #", True, True)
        INI.SetComment("Head", "# using default values where appropriate.        #", True, True)
        INI.SetComment("Head", "##################################################", True, True)

        'Comment out each section in the file (as required and in default order)
        INI.SetComment("startup", "##################################################", True, False)
        INI.SetComment("startup", "# This section defines the Startup Behavior      #", True, False)
        INI.SetComment("startup", "# prior to the GUI Being loaded                  #", True, False)
        INI.SetComment("startup", "##################################################", True, False)

        INI.SetComment("uiaction", "##################################################", True, False)
        INI.SetComment("uiaction", "# This section defines the Startup Behavior      #", True, False)
        INI.SetComment("uiaction", "# after the user interface having been loaded    #", True, False)
        INI.SetComment("uiaction", "##################################################", True, False)

        INI.SetComment("postload", "##################################################", True, False)
        INI.SetComment("postload", "# This section defines the Behavior once a file  #", True, False)
        INI.SetComment("postload", "# has been loaded and any config items applied   #", True, False)
        INI.SetComment("postload", "##################################################", True, False)

        INI.SetComment("decimateopt", "##################################################", True, False)
        INI.SetComment("decimateopt", "# This section defines the Options set for the   #", True, False)
        INI.SetComment("decimateopt", "# Decimation Tool/Environment                    #", True, False)
        INI.SetComment("decimateopt", "##################################################", True, False)

        INI.SetComment("postdecimate", "##################################################", True, False)
        INI.SetComment("postdecimate", "# This section defines the Behavior once a geom. #", True, False)
        INI.SetComment("postdecimate", "# has been decimated and the changes applied     #", True, False)
        INI.SetComment("postdecimate", "##################################################", True, False)

        'Define values in startup section
        INI.SetValue("Load_GUI", "True", "startup", Nothing)
        INI.SetValue("Reference_INI", "False", "startup", _
                     "If a full path and file name is provided then the local INI file is ignored " & _
                     "and the provided file used")
        INI.SetValue("Reference_CFG", "False", "startup", _
                     "Same as for INI. Note that if a Reference INI file is defined this setting will " & _
                     "not be applied (define it in the INI file)")
        INI.SetValue("Reference_LIC", "Null", "startup", _
                     "If a path is defined and no license is currently active, the application will check " & _
                     "the file mentioned for a InStep_LIC=%%% entry and activate the key")

        ' These keys are read back by UpdateUIVisibilityFromINI. With Show_All_Tools set to True,
        ' the per-toolbar values below it have no effect there.
        INI.SetValue("Show_Menu", "True", "startup", Nothing)
        INI.SetValue("Show_All_Tools", "True", "startup", _
                     "If set to true the individual tools do not need to be defined (optional)")
        INI.SetValue("Show_CommonIO", "True", "startup", Nothing)
        INI.SetValue("Show_Transforms", "True", "startup", Nothing)
        INI.SetValue("Show_GDML", "True", "startup", Nothing)
        INI.SetValue("Show_Views", "True", "startup", Nothing)
        INI.SetValue("Show_DESIGN", "True", "startup", Nothing)
        INI.SetValue("Show_FE", "True", "startup", Nothing)
        INI.SetValue("Show_Decimate", "True", "startup", Nothing)

        INI.SetValue("NoMaxBinSTL", "False", "startup", Nothing)
        INI.SetValue("zFar", "10000.0", "startup", Nothing)

        'Define values in uiaction
        INI.SetValue("Show_Import", "False", "uiaction", "Ask user for file-import once application loads")

        'Define values in postload
        INI.SetValue("Run_ErrorCheck", "True", "postload", "Run check for errors")
        INI.SetValue("Run_NormalFix", "False", "postload", "Automatically Fix Normals if Normal Errors present " & _
                                                   "(requires that error-check is disabled; " & _
                                                   "Possible: True/False/Auto)")

        INI.SetValue("Run_Decimate", "False", "postload", "Start the Decimation Environment once loaded " & _
                                                          "(Possible Values: True,False,Fxxxx {Fxxxx indicates " & _
                                                          "that the tool is to be started if there are more " & _
                                                          "than xxxx facets total)")

        'Add the defaults for the decimation options (Generic First)
        INI.SetValue("Set_Option_Cubefy", "True", "decimateopt", "Use the Cubefy Option as the default")
        INI.SetValue("Set_Option_FacetCollapse", "False", "decimateopt", "Use the Facet Collapse Option as the default")
        INI.SetValue("Set_Option_EdgeCollapse", "False", "decimateopt", "Use the Edge Collapse Option as the default")
        INI.SetValue("Set_Option_Cubefy_By_FinalSize", "True", "decimateopt", "Use iterations to find closest size")
        INI.SetValue("Set_Option_Cubefy_Locate_Average", "True", "decimateopt", "Re-allocate vertices to averaged locations")
        INI.SetValue("Set_Option_Cubefy_Locate_Original", "True", "decimateopt", "Re-allocate vertices to original locations")
        INI.SetValue("Set_Option_Cubefy_UseUniform", "True", "decimateopt", "Use an Uniform grid")
        INI.SetValue("Set_Option_Cubefy_UseSmoothing", "False", "decimateopt", "Apply a smoothing boundary around Excluded surfaces")
        INI.SetValue("Set_Option_Cubefy_AllowXMove", "True", "decimateopt", "Allow Mesh to be moved along X")
        INI.SetValue("Set_Option_Cubefy_AllowYMove", "True", "decimateopt", "Allow Mesh to be moved along Y")
        INI.SetValue("Set_Option_Cubefy_AllowZMove", "True", "decimateopt", "Allow Mesh to be moved along Z")
        INI.SetValue("Set_Option_FacetCollapse_AllowSizeChange", "False", "decimateopt", _
                     "Determines if the size is a hard requirement or whether the exclusions are a requirement")
        INI.SetValue("Set_Option_FacetCollapse_LeastChange", "True", "decimateopt", _
                     "Determines if the facet is to be collapsed at the vertex with least effect or otherwise its center")
        INI.SetValue("Set_Option_Measure_AutoUpdate", "False", "decimateopt", "Determine if the measurements are to be auto-updated as the mouse is being moved")

        'Add the defaults for the decimation variables
        INI.SetValue("Set_Value_Cubefy_GridX", "0.1", "decimateopt", "Non-Uniform Grid size for X")
        INI.SetValue("Set_Value_Cubefy_GridY", "0.1", "decimateopt", "Non-Uniform Grid size for Y")
        INI.SetValue("Set_Value_Cubefy_GridZ", "0.1", "decimateopt", "Non-Uniform Grid size for Z")
        INI.SetValue("Set_Value_Cubefy_Max_Size", "30000", "decimateopt", "Final size set to 30,000 triangles")
        INI.SetValue("Set_Value_Cubefy_Step_Size", "0.1", "decimateopt", "Step at 0.1 units per iteration")
        INI.SetValue("Set_Value_Cubefy_Smoothing", "0.01", "decimateopt", "Normal Vector factor to apply to smoothing facets")
        INI.SetValue("Set_Value_FacetCollapse_AreaPower", "1.0", "decimateopt", "Set the Area contribution as a the area to the power of 1.0")
        INI.SetValue("Set_Value_FacetCollapse_AnglePower", "1.0", "decimateopt", "Set the Angle contribution as a the angle to the power of 1.0")
        INI.SetValue("Set_Value_FacetCollapse_MaxSize", "30000", "decimateopt", "Final Target size for the Facet Collapse Algorithm")
        INI.SetValue("Set_Value_EdgeCollapse_MaxSize", "30000", "decimateopt", "Final Target size for the Edge Collapse Algorithm")
        INI.SetValue("Set_Value_EdgeCollapse_LengthPower", "1.0", "decimateopt", "Set the Length contribution as a the length to the power of 1.0")
        INI.SetValue("Set_Value_EdgeCollapse_AnglePower", "1.0", "decimateopt", "Set the Angle contribution as a the angle to the power of 1.0")
        INI.SetValue("Set_Value_Visual_SetSync", "True", "decimateopt", "Synchronize the RH and LH Display")
        INI.SetValue("Set_Value_Visual_Colorize", "False", "decimateopt", "Show Colored triangles for geometry")
        INI.SetValue("Set_Value_Exclusion_Flood", "20", "decimateopt", "20 Degree Flood value as default")
        INI.SetValue("Set_Value_Exclusion_FixOpen", "True", "decimateopt", "Any Edge that isn't part of a body should be fixed")
        INI.SetValue("Set_Value_Exclusion_FixConsolidate", "True", "decimateopt", "Any Facet that has been consolidated should be fixed")
        INI.SetValue("Set_Value_Exclusion_ShowPreselect", "False", "decimateopt", "Hide facet that will be selected when in Select or Flood mode")

        'Define values in postdecimate
        INI.SetValue("Run_PostDecimate_Error_Check", "False", "postdecimate", "Define whether to run the error check after decimation completes")
        INI.SetValue("Run_PostDecimate_BasicFix", "True", "postdecimate", "Runs basic corrections (overlapping facets/hanging nodes)")
        INI.SetValue("Run_PostDecimate_NormalFix", "False", "postdecimate", "Define whether to run the Normal Fixing tool after decimation completes")
        INI.SetValue("Run_PostDecimate_Ask_Export", "False", "postdecimate", "Once all other actions complete after decimation, ask for export directly")

        'Save the results
        INI.Save(False)

    End Sub

#End Region

#Region "Post UI Loads"

    ''' <summary>
    ''' Reads the uiaction flag Show_Import written by CreateDefaultINIFile. When it is True, the
    ''' import toolbar handler is called directly with this window as sender and no event arguments,
    ''' as if the button had been pressed.
    ''' </summary>
    Private Sub RunPostUILoadActions()
        AppErrs.FnName = "mainWindowRunPostUILoads"
        Dim BoolVal As Boolean
        If INI.TryGet("Show_Import", BoolVal) Then
            'Set Status
            If BoolVal = True Then tlbImport(Me, Nothing)
        End If
    End Sub

#End Region

#Region "Test Functions"

    'Function to prepare a dummy geometry (to prove 3D functionality)
    Private Sub xTempGeom()

        'Define mesh data contents
        Dim mesh1 As New MeshGeometry3D()

        ' Add the mesh points        
        mesh1.Positions.Add(New Point3D(-0.1, -0.1, 0.2))
        mesh1.Positions.Add(New Point3D(0.1, -0.1, 0.2))
        mesh1.Positions.Add(New Point3D(0.1, 0.1, 0.2))
        mesh1.Positions.Add(New Point3D(-0.1, 0.1, 0.2))
        ' Indices 0 to 3 above form a square 0.2 wide at z = 0.2. Indices 4 to 7 form a square 0.4
        ' wide at z = -0.2, so the points outline a frustum.
        mesh1.Positions.Add(New Point3D(-0.2, -0.2, -0.2))
        mesh1.Positions.Add(New Point3D(0.2, -0.2, -0.2))
        mesh1.Positions.Add(New Point3D(0.2, 0.2, -0.2))
        mesh1.Positions.Add(New Point3D(-0.2, 0.2, -0.2))

        ' Create a triangle.
        mesh1.TriangleIndices.Add(0)
        mesh1.TriangleIndices.Add(1)
        mesh1.TriangleIndices.Add(2)

        ' Create the second triangle.
        mesh1.TriangleIndices.Add(2)
        mesh1.TriangleIndices.Add(3)
        mesh1.TriangleIndices.Add(0)

        ' Listing this face as 6, 5, 4 reverses its winding compared with the top face, so it
        ' faces -z while the top faces +z.
        mesh1.TriangleIndices.Add(6)
        mesh1.TriangleIndices.Add(5)
        mesh1.TriangleIndices.Add(4)

        mesh1.TriangleIndices.Add(4)
        mesh1.TriangleIndices.Add(7)
        mesh1.TriangleIndices.Add(6)

        ' These two triangles close only the +x side, between the top edge 1–2 and the bottom edge
        ' 5–6. Their winding points the face outward along +x.
        mesh1.TriangleIndices.Add(1)
        mesh1.TriangleIndices.Add(5)
        mesh1.TriangleIndices.Add(2)

        mesh1.TriangleIndices.Add(5)
        mesh1.TriangleIndices.Add(6)
        mesh1.TriangleIndices.Add(2)

        ' Create a GeometryDrawing.
        Dim myDrawingGroup As New GeometryDrawing()

        ' Combine two ellipses into one shape.
        Dim myCircleGeometry1 As New EllipseGeometry
        ' Two ellipses with swapped radii around (50, 50) form a cross-shaped pattern, which
        ' becomes the texture painted on the mesh.
        myCircleGeometry1.RadiusX = 20
        myCircleGeometry1.RadiusY = 45
        myCircleGeometry1.Center = New Point(50, 50)
        Dim myCircleGeometry2 As New EllipseGeometry()
        myCircleGeometry2.RadiusX = 45
        myCircleGeometry2.RadiusY = 20
        myCircleGeometry2.Center = New Point(50, 50)
        Dim myCombinedGeometry As New GeometryGroup

        ' Add the geometries to the group.
        myCombinedGeometry.Children.Add(myCircleGeometry1)
        myCombinedGeometry.Children.Add(myCircleGeometry2)

        ' Create a GeometryGroup.
        Dim myLineGeometry As New LineGeometry()
        myLineGeometry.StartPoint = New Point(0, 0)
        myLineGeometry.EndPoint = New Point(1, 1)
        Dim myGeometryGroup As New GeometryGroup
        myGeometryGroup.Children.Add(myLineGeometry)
        myLineGeometry.StartPoint = New Point(1, 1)
        myLineGeometry.EndPoint = New Point(0, 1)
        myGeometryGroup.Children.Add(myLineGeometry)
        myLineGeometry.StartPoint = New Point(0, 1)
        myLineGeometry.EndPoint = New Point(0, 0)
        myGeometryGroup.Children.Add(myLineGeometry)

        ' Apply the combined geometry to the drawing.
        myDrawingGroup.Geometry = myCombinedGeometry

        ' Fill with Green.
        myDrawingGroup.Brush = Brushes.Green


        ' Outline with black pen.
        Dim myPen As New System.Windows.Media.Pen
        myPen.Thickness = 1
        myPen.Brush = New SolidColorBrush(System.Windows.Media.Colors.Black)
        myDrawingGroup.Pen = myPen

        ' Use the drawing to fill a DrawingBrush.
        Dim myDrawingBrush As New DrawingBrush(myDrawingGroup)
        ' Stretch.Fill scales the drawing to fill the brush area, whatever the drawing's own
        ' aspect ratio.
        myDrawingBrush.Stretch = Stretch.Fill

        ' Apply the DrawingBrush to the mesh.
        Dim myMaterialGroup As New DiffuseMaterial(myDrawingBrush)
        Dim myGeometryModel As New GeometryModel3D(mesh1, myMaterialGroup)

        'Add UV Co-ordinates
        mesh1.TextureCoordinates.Add(New Point(-0.5, -0.5))
        ' Only two texture coordinates are given for the eight positions.
        mesh1.TextureCoordinates.Add(New Point(0.5, -0.5))

        ' An empty Transform3DGroup acts as the identity, which leaves room to add transforms to
        ' the model later.
        myGeometryModel.Transform = New Transform3DGroup()
        ' Adding to Group3D puts the model into the displayed scene.
        Group3D.Children.Add(myGeometryModel)
        ' Reusing the front material on the back faces keeps the faces visible from either side,
        ' whatever their winding.
        myGeometryModel.BackMaterial = myGeometryModel.Material
    End Sub

#End Region

#Region "Basic GDML Definitions"

    Private Sub CreateBasicGDMLs()
        'Load Material Data

        'Reset Storage items
        ReDim GDMLMat(2)
        ' ReDim without Preserve clears the previous tables: three material slots (0 to 2) and two
        ' element slots (0 to 1).
        ReDim GDMLEl(1)

        'Define Elements
        GDMLEl(0).Name = "Oxygen"
        GDMLEl(0).atomVal = "16"
        GDMLEl(0).zVal = "8"
        GDMLEl(0).Formula = "O"
        GDMLEl(1).Name = "Nitrogen"
        GDMLEl(1).atomVal = "14.01"
        GDMLEl(1).zVal = "7"
        GDMLEl(1).Formula = "N"

        'Create Materials
        GDMLMat(1).Name = "Air"
        GDMLMat(1).atomVal = ""
        GDMLMat(1).dVal = "1.29"
        GDMLMat(1).Formula = "noFormula"
        ReDim GDMLMat(1).fract(1)
        ' Air's fractions add up to 1.0. Each Ref must match an element Name defined above
        ' ("Oxygen", "Nitrogen").
        GDMLMat(1).fract(0).Fraction = 0.3
        GDMLMat(1).fract(0).Ref = "Oxygen"
        GDMLMat(1).fract(1).Fraction = 0.7
        GDMLMat(1).fract(1).Ref = "Nitrogen"

        'Al 
        GDMLMat(0).Name = "G4_Al"
        GDMLMat(0).atomVal = "26.98"
        GDMLMat(0).dVal = "2700"
        GDMLMat(0).Formula = "noFormula"
        GDMLMat(0).zVal = "13"

        'Vacuum 
        GDMLMat(2).Name = "vacuum"
        GDMLMat(2).atomVal = "1.01"
        GDMLMat(2).dVal = ""
        GDMLMat(2).Formula = ""
        GDMLMat(2).zVal = "1"
        GDMLMat(2).usr = New List(Of Tuple(Of String, String))
        ' Each usr pair keeps a tag name and its attribute text exactly as written, including the
        ' embedded quotes.
        GDMLMat(2).usr.Add(New Tuple(Of String, String)("T", "value=""2.73"""))
        GDMLMat(2).usr.Add(New Tuple(Of String, String)("P", "value="" 3.0E-18"" unit=""pascal"""))
        GDMLMat(2).usr.Add(New Tuple(Of String, String)("Dref", "ref=""universe_mean_density"""))

        'Add structure definitions
        GDMLBod.World.SizeX = 1000
        ' The world volume is a 1000 × 1000 × 1000 box.
        GDMLBod.World.SizeY = 1000
        GDMLBod.World.SizeZ = 1000
        ' MaterialRef must match a material Name; "vacuum" is slot 2 above. SolidRef, PosRef and
        ' RotRef give the names of the box, position and rotation.
        GDMLBod.World.MaterialRef = "vacuum"
        GDMLBod.World.SolidRef = "WorldBox"
        GDMLBod.World.PosRef = "p0"
        GDMLBod.World.RotRef = "r0"
        Try
            If IsNothing(Bodies) = False Then
                ' One solid entry is made per body, named after it, with empty material and solid
                ' refs. An empty Bodies array gives an empty Solids array. Errors here are
                ' ignored, which leaves the material tables already filled.
                ReDim GDMLBod.Solids(Bodies.Length - 1)
                For i = 0 To Bodies.Length - 1
                    GDMLBod.Solids(i).Name = Bodies(i).Name
                    GDMLBod.Solids(i).MaterialRef = ""
                    GDMLBod.Solids(i).SolidRef = ""
                Next
            End If
        Catch er As Exception
        End Try

    End Sub

#End Region

#Region "License Processing"

    'Function to process the user license and grant required ability
    Public Sub updateLicenseStatus()
        ' Reloads the license, then sets the feature flags from the status code it returns. All
        ' four flags are cleared first, so a code that is not listed leaves every feature off.
        AppErrs.FnName = "mainWupdateLicStat"
        Dim retData As Integer
        Dim isEvalVer As Boolean = False

        'Update Information
        retData = getLicenseStatus(isEvalVer)

        'Set defaults
        _FELicenseOK = False
        _DesignLicenseOK = False
        _BasicLicenseOK = False
        _CommandPromptOnlyOK = False

        'Update license features (multiple items to allow for future changes)
        Select Case retData
            ' Code 3 enables FE, design and basic. Code 2 enables design and basic. Code 1 enables
            ' basic only. Code 4 enables basic, design and command-prompt-only, with FE off.
            Case 3
                _FELicenseOK = True
                _DesignLicenseOK = True
                _BasicLicenseOK = True
            Case 2
                _DesignLicenseOK = True
                _BasicLicenseOK = True
            Case 1
                _BasicLicenseOK = True
            Case 4
                _BasicLicenseOK = True
                _DesignLicenseOK = True
                _CommandPromptOnlyOK = True
            ' -1 means no license is loaded, which gives the same all-off result as the reset
            ' above.
            Case -1

                'Reset variables (Not Loaded)
                _FELicenseOK = False
                _DesignLicenseOK = False
                _BasicLicenseOK = False

        End Select
    End Sub

    'Function to determine if a license is still valid
    Private Function getLicenseStatus(Optional ByRef IsEval As Boolean = False) As Integer
        ' Creates the key loader on first use, from the command-line object. It unloads any key
        ' already loaded and loads again, so the status reflects the current key.
        AppErrs.FnName = "mainWindGetLicStat"
        If _kL Is Nothing Then _kL = New keyLoader(_CLcmd)
        Try

            'If it is already loaded then release the license and key prior to reloading
            If _kL.IsLoaded Then _kL.Unload()

            'Test again
            _kL.Load()
            ' IsEval is only ever set to True, so the caller's starting value (False by default)
            ' stays put for non-trial keys.
            If _kL.IsFreeTrial Then IsEval = True
        Catch er As Exception

        End Try
        ' Load or unload errors are swallowed, and the status is still read from the loader,
        ' whatever state it was left in.
        Return _kL.GetLicenseStatusValue
    End Function

    'This function will ping the server, read the version string at a file location
    'and report whether it matches the expected value
    Private Function GetLicenseIDString(ByVal Location As String, ByVal Comparison As String, ByRef DataLoaded As Boolean) As Boolean
        ' Returns True only when the downloaded text equals Comparison. DataLoaded reports
        ' separately whether any text arrived, so the caller can tell "no data" from "different
        ' data".
        AppErrs.FnName = "mainWindowGetLicIDString"
        DataLoaded = False

        Try
            ' The network must be up and the host must answer a ping within 5000 ms before
            ' anything is downloaded.
            If My.Computer.Network.IsAvailable = True AndAlso _
               My.Computer.Network.Ping("versioncheck.example", 5000) Then
                'Contact the website 
                Dim opFile As New FileDownload(Location)
                ' Under Option Compare Text the comparison below ignores case. For example, "ABC"
                ' downloaded against "abc" returns True.
                Dim retStr As String = opFile.GetStringContents()

                'Note whether any content was retrieved
                If retStr <> "" Then DataLoaded = True

                'Compare and return true if identical to disable visibility/ false to enable visibility
                If retStr <> Comparison Then Return False
                Return True
            Else
                ' No network or no ping reply counts as a mismatch, with DataLoaded left False.
                Return False
            End If

        Catch er As Exception
            'Revert settings
            Return False
        End Try
    End Function

#End Region


End Class
