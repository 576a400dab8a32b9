Option Compare Text

Imports InStep.eGlobalTranslations
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.ComponentModel

''' <summary>
''' windowFixer
''' </summary>
'''<remarks>This module supports many different views and cofigurations and therefore
''' it is not really possible to eliminate all possible error combinations.</remarks>
Partial Public Class windowFixer2
    Inherits Window
    Implements System.Windows.Markup.IComponentConnector

#Region " --== Declarations and Setup and Close ==-- "
    'Environment settings
    ''' <summary>
    ''' Local variable for debug_mode saves loading it from the Config file each time
    ''' </summary>
    Private _debug_mode_local As Boolean = False

    'Camera setup
    '% note if useOrtho will be false, if the inspection is done in perspective mode
    ''' <summary>
    ''' Flag to show orthogonal projection active/inactive
    ''' </summary>
    Private _useOrtho As Boolean = False
    ''' <summary>
    ''' Camera View angle
    ''' </summary>
    Private _FOV As Double = 75.0
    ''' <summary>
    ''' FCam3D refers to whichever of these two cameras is active.
    ''' </summary>
    Private FCam3D_Orth As New OrthographicCamera
    Private FCam3D_Pers As New PerspectiveCamera

    'ToolBar and Window Items
    ''' <summary>
    ''' List of used toolbars
    ''' </summary>
    Private _toolBars As List(Of windowToolTray)

    'Issue Setups
    ''' <summary>
    ''' List of centroids of the issues
    ''' </summary>
    ''' <remarks>For determine the best camera position to show each issue</remarks>
    Private _issueCentroids As New List(Of Point3D)
    ''' <summary>
    ''' Lets one move quickly from issue to issue
    ''' </summary>
    Private _currentIssue As Integer = -1
    ''' <summary>
    ''' If this is true, then only the issues and hits on the issues are shown
    ''' </summary>
    Private _issueDisplayMode As Boolean = False

    'Mouse and Mouse wheel declarations
#Region " -=< Spacemouse Declarations and controls >=- "

#End Region

#Region " Interal storage arrays - data backing fields "
#Region " - Faces export fields -"
    ''' <summary>
    ''' Material definitions
    ''' </summary>
    Private Materials As List(Of FacetMaterial)
#End Region

#Region " - Data verification - "
    ''' <summary>
    ''' Holds the loaded bodies
    ''' </summary>
    Private _bodies() As BodyGeom
    ''' <summary>
    ''' Holds the loaded edges
    ''' </summary>
    Private _L_edges() As EdgeGeom
    ''' <summary>
    ''' Holds the loaded vertices
    ''' </summary>
    Private _L_verts() As Vertex
    ''' <summary>
    ''' Holds the lookup table for element to chunks
    ''' </summary>
    Private _issues() As IntegerArrayList
#End Region
#End Region

#Region " STL Definitions And Variable Declarations "
    Public STLData() As STLData
    ''' <summary>
    ''' Holds whether or not the program is in selection mode. When it is, a single click will
    ''' select or deselect and item (vertex, edge, or piece). When it is not, a click will allow
    ''' you to rotate the model.
    ''' </summary>
    Public SelectionMode As Integer
    ''' <summary>
    ''' Determines how the vertex grid should be generated.
    ''' </summary>
    Private vSize As Double = 0.01
    Private eSize As Double = 0.005
    Private isTransparent As Boolean = True
    Private _showVertices As Boolean = True
    Private _showEdges As Boolean = True
    Private _showFaces As Boolean = True

    Private _visibleVertices As List(Of Tuple(Of Integer, Integer))
    Private _visibleEdges As List(Of Tuple(Of Integer, Integer))
    Private _visibleFaces As List(Of Tuple(Of Integer, Integer))

    Private _facetGEOM As Model3DGroup
    Private _lineGEOM As Model3DGroup
    Private _pointGEOM As Model3DGroup
    Private _lights As Model3DGroup

    ''' <summary>
    ''' Holds the changes made for the undo function
    ''' </summary>
    Private _changes As New List(Of Change)
    ''' <summary>
    ''' Holds the location in the change list that is the last change
    ''' </summary>
    ''' <remarks>Done in case an undo has been done and the new change then
    ''' removes all fowards results this avoid an undo-redo-undo infinity</remarks>
    Private _lastChange As Integer = -1

#Region " Build Dictionaries For Rapid Reference "
    Private _requireNeighborRefresh As Boolean = True
    Private _neighborInfoIsVertexBased As Boolean = True
    ''' <summary>
    ''' Keys are Point3D values, so only exactly equal coordinates share an entry.
    ''' </summary>
    Private _ptDict As New Dictionary(Of Point3D, Integer)
    Private _edgeDict As New Dictionary(Of Point3D, Integer)
    Private _faceDict As New Dictionary(Of Point3D, Integer)
#End Region

#Region "Object selection variables "
    'this section holds information on the selected things that the user selects
    Private hitResultsList As New List(Of HitTestResult)
    ''' <summary>
    ''' As New with several names makes a separate list for each.
    ''' </summary>
    Private fSelections, eSelections, vSelections As New List(Of Integer)

    Private _allowFacet As Boolean = True
    Private _allowEdge As Boolean = True
    Private _allowVertex As Boolean = True
    Private _showSelectables As Boolean = False

    Private fSelLimit As Double = 30
    ''' <summary>
    ''' selMode indexes selModeTip, so where it is used that way it must be 0 or 1.
    ''' </summary>
    Private selMode As Integer = 0 '0:Replace,1:Add-Rem
    Private selModeTip() As String = {"Click: Select, Shift Click: Deselect", "Click: Select, Shift Click: Add/Remove from Selection"}

#End Region

    ''' <summary>
    ''' A flag to force a use of the Me.resize evant to update this instance based on the _configs values
    ''' </summary>
    ''' <remarks>Occurs on Windows loaded as the position setting is lost during the initialization</remarks>
    Private _updateFormData As Boolean = False

#End Region

#Region " Window elements "

#End Region
#End Region

#Region " --== GUI Code Behind ==--"
#Region " -=< Window Control Code Behind >=- "
    ''' <summary>
    ''' Setups the main object and readies the UI for use.
    ''' </summary>
    ''' <param name="Configs">POinter to the applications setup values.</param>
    ''' <remarks>Having a pointer to the config values assures that all module reference the same options.</remarks>
    Public Sub New(ByVal Configs As modExtSettings.ExternalSettings, _
                   ByVal Language As moduleLANG.LanguageData, _
                   ByVal Bodies() As BodyGeom, ByVal Edges() As EdgeGeom, ByVal Vertices() As Vertex, _
                   ByVal BodiesUsed() As Boolean, _
                   ByVal IssueLocation() As IntegerArrayList, ByVal UseIssueMode As Boolean)

        ' This call is required by the designer.
        Call InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        '--- Set Pointers ---
        _cfg = Configs
        _lang = Language

        '--- Use only used bodies and only set the bodies used
        Dim V_Lists = ReduceToUsedData(Bodies.Clone, Edges.Clone, Vertices.Clone, BodiesUsed)
        ' Issues are kept as passed in and are not remapped by ReduceToUsedData.
        _issues = IssueLocation

        '--- Set Local Objects and Generate Local Versions of Issue mapping ---
        _issueCentroids = GenerateIssueCentroids(Bodies.Clone, Edges.Clone)
        _bodies = V_Lists.Item1
        _L_edges = V_Lists.Item2
        _L_verts = V_Lists.Item3

        If _issueCentroids IsNot Nothing Then
            UpdateIssueIndicators()
        End If

        Dim IssueMode As Boolean = False
        ' Issue mode depends only on at least one centroid existing; _issueDisplayMode comes
        ' separately from the caller.
        If _issueCentroids IsNot Nothing AndAlso _issueCentroids.Count > 0 Then
            IssueMode = True
        End If
        _issueDisplayMode = UseIssueMode

        '--- Determine Ortho Frustrum Size ---
        Dim cnt1 As Integer
        Dim W_Max As Double = 0
        Dim wtmp As Double
        For cnt1 = 0 To _bodies.Length - 1
            ' Ortho frustum width is the largest bounding-box diagonal of any kept body; extents
            ' (0,0,0) to (3,4,0) give 5. With no bodies it stays 0.
            wtmp = Point3D.Subtract(_bodies(cnt1).ExtentMax, _bodies(cnt1).ExtentMin).Length
            If wtmp > W_Max Then W_Max = wtmp
        Next
        _orthoW = W_Max

        '--- Set up program with Configuration values ---
        Try
            ' A value that fails to parse falls back to 0 (Replace); the Try also covers a missing
            ' setting.
            If Int32.TryParse(_cfg.FixerSelectionMode, selMode) = False Then
                selMode = 0
            End If
        Catch ex As Exception

        End Try

        Try
            ' The comparison is made in lower case. Both "graphics" and "performance" turn off hit
            ' testing on the viewport, so clicks cannot select; any other value keeps it on.
            If _cfg.GraphicalDisplayOptions.ToLower = "graphics" Then
                FV3D.IsHitTestVisible = False
                Me.SnapsToDevicePixels = False
                RenderOptions.SetEdgeMode(FV3D, EdgeMode.Aliased)
            ElseIf _cfg.GraphicalDisplayOptions.ToLower = "performance" Then
                FV3D.IsHitTestVisible = False
                Me.SnapsToDevicePixels = True
                RenderOptions.SetEdgeMode(FV3D, EdgeMode.Unspecified)
            Else
                FV3D.IsHitTestVisible = True
                Me.SnapsToDevicePixels = True
                RenderOptions.SetEdgeMode(FV3D, EdgeMode.Unspecified)
            End If
        Catch ex As Exception

        End Try
        ' Both cameras share the same near and far planes, so switching projection does not change
        ' clipping.
        FCam3D_Pers.NearPlaneDistance = 0.00001
        FCam3D_Orth.NearPlaneDistance = 0.00001
        Try
            ' If reading zFarValue throws, both cameras fall back to a far plane of 10000.
            FCam3D_Pers.FarPlaneDistance = f.zFarValue
            FCam3D_Orth.FarPlaneDistance = f.zFarValue
        Catch e As Exception
            FCam3D_Pers.FarPlaneDistance = 10000
            FCam3D_Orth.FarPlaneDistance = 10000
        End Try
        FCam3D_Pers.FieldOfView = _cfg.FieldOfView

        '--- Build additional GUI components ---
        Call GenerateDefaultMaterials()
        Call SetCubeLights()
        Call GenerateToolBars()

        Call GenerateLocals()

        Call InitializeData()

        ' UpdateNeighborInfo(False, False) builds a non-vertex-based dictionary, and the two flags
        ' below record that state so no refresh is pending.
        updateVertexEdgeUseBy()
        UpdateNeighborInfo(False, False) 'build a point dictionary for multiple indices
        _neighborInfoIsVertexBased = False
        _requireNeighborRefresh = False


        'Only show specced items if no issues
        If Not IssueMode Then Call UpdateVisibleIndices()
        _showVertices = True
        _showEdges = True
        _showFaces = True
        _showSelectables = False

        If Not IssueMode Then Call UpdateDisplay(True, True, True)

        '--- Center objects ---
        If Not _issueDisplayMode Then SetCenter()

        '- Final localization -
        Call UpdateLang()

        '--- Set to perspective mode ---
        Me.UseOrthoDisplay = False
        ' A button may be absent from the toolbars, so each lookup is checked for Nothing before
        ' it is enabled.
        Dim btn1 As ToggleButton = GetToolBarButtonObject("Sel_ToggleVerts")
        If Not btn1 Is Nothing Then
            btn1.IsEnabled = _allowVertex
        End If
        Dim btn2 As ToggleButton = GetToolBarButtonObject("Sel_ToggleEdges")
        If Not btn2 Is Nothing Then
            btn2.IsEnabled = _allowEdge
        End If
        Dim btn3 As ToggleButton = GetToolBarButtonObject("Sel_ToggleFacets")
        If Not btn3 Is Nothing Then
            btn3.IsEnabled = _allowFacet
        End If

        'Deal with Issue List Presence
        If IssueMode Then
            UpdateIssueIndicators()
            ' Reset to its initial value -1 before stepping to an issue.
            _currentIssue = -1
            'only show issues
            If _issueDisplayMode Then
                ' In display mode the visible indices are rebuilt after moving to the issue.
                Call ShowNextIssue()
                Call UpdateVisibleIndices()
            End If
            If Not _issueDisplayMode Then Call UpdateDisplay(True, True, True)
        Else
            'No Issues so center everything
            SetCenter()
        End If
    End Sub

    ''' <summary>
    ''' INITIALIZE TOOL WINDOWS, ETC. THAT SHOULD APPEAR ON LOADING HERE
    ''' </summary>
    Private Sub windowFixer_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.Cursor = Cursors.Wait
        'show tooltray
        If _toolBars IsNot Nothing AndAlso _toolBars.Count > 0 Then
            Dim cnt1 As Integer
            For cnt1 = 0 To _toolBars.Count - 1
                If _toolBars(cnt1).ToolbarIsVisible Then
                    With _toolBars(cnt1)
                        .Show()
                        .Owner = Me
                    End With
                End If
            Next
        End If

        'Load the form position data if it exists
        Dim FY As Integer = 600
        Dim FX As Integer = 600
        Dim FT As Integer = 20
        Dim FL As Integer = 20
        Try
            ' Tuple order is Top, Left, Height, Width, matching what SizeChanged and
            ' LocationChanged save, so Item3 goes to Height and Item4 to Width.
            Dim tupl1 As Tuple(Of Integer, Integer, Integer, Integer) = GetPostionValues("FMain")
            If tupl1 IsNot Nothing Then
                FT = tupl1.Item1
                FL = tupl1.Item2
                FX = tupl1.Item3
                FY = tupl1.Item4
            Else
                AddPositionValues("FMain", FT, FL, FX, FY)
            End If
        Catch ex As Exception
            AddPositionValues("FMain", FT, FL, FX, FY)
        End Try
        Me.Top = FT
        Me.Left = FL
        Me.Width = FY
        Me.Height = FX

        'ready to allow size and location changes to update this forms position data
        _updateFormData = True

        Me.Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Saves the new form size to the configuration file
    ''' </summary>
    Private Sub windowFixer_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        If _updateFormData Then
            ' Same Top, Left, Height, Width order as read back in Loaded.
            AddPositionValues("FMain", Me.Top, Me.Left, Me.Height, Me.Width)
        End If
    End Sub
    ''' <summary>
    ''' Saves the new form Location to the configuration file
    ''' </summary>
    Private Sub windowFixer_LocationChanged(sender As Object, e As System.EventArgs) Handles Me.LocationChanged
        If _updateFormData Then
            AddPositionValues("FMain", Me.Top, Me.Left, Me.Height, Me.Width)
        End If
    End Sub

    ''' <summary>
    ''' CLOSES DOWN THIS WINDOW, IF POSSIBLE
    ''' </summary>
    Private Sub windowFixer_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Answering No cancels the close and leaves toolbars and settings untouched.
        If _changes IsNot Nothing AndAlso _changes.Count > 0 Then
            If MsgBox(_lang.Translate("Are you sure you want to discard any changes", "?"), MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        If _toolBars IsNot Nothing Then
            Dim cnt1 As Integer
            For cnt1 = 0 To _toolBars.Count - 1
                ' The toolbars are separate windows, so they are closed here explicitly.
                _toolBars(cnt1).Close()
            Next
            _toolBars = Nothing
        End If
        ' Settings are written only when the close goes ahead.
        _cfg.SaveToFile()

        ' Garbage collect to clean up
        GC.Collect()
    End Sub
#End Region

#Region " - Module Configuration - "
    ''' <summary>
    ''' Global property to adjust this module to be in perspective or ortho display
    ''' </summary>
    Public Property UseOrthoDisplay As Boolean
        Set(value As Boolean)
            _useOrtho = value
            ' The ortho camera is updated before SetCamera switches the view.
            UpdateOrthoCamera()
            SetCamera()
        End Set
        Get
            Return _useOrtho
        End Get
    End Property

    ''' <summary>
    ''' Forces language translation for all user readable items in this instance of the window
    ''' </summary>
    Public Sub UpdateLang()

    End Sub

#End Region

#Region "HELP CODE "
    Private Sub LaunchHelp()
        Try
            Dim myProcess As New Process
            Dim myProcessStartInfo As New ProcessStartInfo("http://www.vendor.example/instep-help.htm")
            ' Shell execute opens the address in the default browser. Failures go through
            ' ErrorHandling under "MenuHelp".
            myProcessStartInfo.UseShellExecute = True
            myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
            myProcess.StartInfo = myProcessStartInfo
            myProcess.Start()
        Catch ex As Exception
            ErrorHandling(ex.Message, "MenuHelp")
        End Try
    End Sub
#End Region

#Region " --== ERROR HANDLING CODE ==-- "

    ''' <summary>
    ''' Fires when a key is pressed on the main window and if that key is a toolbar activation key
    ''' a the button is pressed
    ''' </summary>
    Private Sub windowFixer_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        Select Case e.Key
            ' Shortcuts call the toolbar handlers with Nothing for sender and args, so those
            ' handlers must not read either.
            Case Key.Delete, Key.X : Call _tbToolDelFacet_Click(Nothing, Nothing)
            Case Key.Home : Call SetCenter()
            Case Key.F1
                Try
                    Dim myProcess As New Process
                    Dim myProcessStartInfo As New ProcessStartInfo("http://www.vendor.example/instep/help/hlpsurfacerepair.htm")
                    myProcessStartInfo.UseShellExecute = True
                    myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
                    myProcess.StartInfo = myProcessStartInfo
                    myProcess.Start()
                Catch ex As Exception
                    ' Unlike LaunchHelp, a failure here only shows a message and files no report.
                    MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
                End Try
            Case Key.C : Call _tbToolMerge1st_Click(Nothing, Nothing)
            ' Keyboard.Modifiers must equal Control exactly, so Ctrl+Shift+F takes the Else
            ' branch.
            Case Key.F : If Keyboard.Modifiers = ModifierKeys.Control Then
                    Call _tbVisualSelFacets_Click(Nothing, Nothing)
                Else
                    Call _tbToolCreateFacet_Click(Nothing, Nothing)
                End If
            Case Key.V : If Keyboard.Modifiers = ModifierKeys.Control Then
                    Call _tbVisualSelVerts_Click(Nothing, Nothing)
                Else
                    Call _tbToolMoveVert_Click(Nothing, Nothing)
                End If
            Case Key.P : Call _tbToolFlatten1st_Click(Nothing, Nothing)
            Case Key.H : Call _tbToolFillHole_Click(Nothing, Nothing)
            Case Key.E : If Keyboard.Modifiers = ModifierKeys.Control Then
                    Call _tbVisualSelEdges_Click(Nothing, Nothing)
                Else
                    Call _tbToolSplitEdge_Click(Nothing, Nothing)
                End If
            ' Unlike Home, this calls SetCenter with True.
            Case Key.F8 : SetCenter(True)
            Case Key.OemPlus : Call _tbVisualExpandSel_Click(Nothing, Nothing)
            Case Key.OemMinus : Call _tbVisualShrinkSel_Click(Nothing, Nothing)
            Case Key.N : Call _tbToolFlipNorms_Click(Nothing, Nothing)
            Case Key.Escape : Call _tbVisualClearSel_Click(Nothing, Nothing)
            Case Key.Space : Call _tbVisualExpandVis_Click(Nothing, Nothing)
            ' Plain Z and R do nothing; only Ctrl with no other modifier triggers undo or redo.
            Case Key.Z : If Keyboard.Modifiers = ModifierKeys.Control Then Call _tbChngUndo_Click(Nothing, Nothing)
            Case Key.R : If Keyboard.Modifiers = ModifierKeys.Control Then Call _tbChngRedo_Click(Nothing, Nothing)
            Case Key.Tab
                ' Ctrl+Tab goes to the next issue and plain Tab to the previous one.
                If Keyboard.Modifiers = ModifierKeys.Control Then
                    Call _tbChngIssueNext_Click(Nothing, Nothing)
                Else
                    Call _tbChngIssuePrev_Click(Nothing, Nothing)
                End If

        End Select
    End Sub

    'Error handling code
    Private Function CheckErrorHTML(Location) As String
        ' Any failure leaves an empty string. The parameter is untyped because a
        ' ParameterizedThreadStart passes an Object.
        Dim ReportResult As String = ""

        Try
            Dim buildReporter As New windowBugReport(_lang)
            ReportResult = buildReporter.GetHTMLStringData(Location.ToString)
        Catch ex As Exception

        End Try

        Return ReportResult
    End Function

    ''' <summary>
    ''' submits an error report
    ''' </summary>
    ''' <param name="ErrorMessage">The error message.</param>
    ''' <param name="ModuleLoc">The procedure name or module the error occured in</param>
    Private Sub ErrorHandling(ByVal ErrorMessage As String, ByVal ModuleLoc As String)
        Dim ErrorLoc = ModuleLoc

        'Spool off a thread to do this and immediate start it so the program can return to useful processing
        Try
            If Not _debug_mode_local Then
                ' VB relaxed delegates let a Function be used here; its return value is discarded.
                Dim parameterizedThreadStart As New System.Threading.ParameterizedThreadStart(AddressOf CheckErrorHTML)
                Dim thisThread As New Thread(parameterizedThreadStart)
                ' windowBugReport is a WPF window and needs an STA thread.
                thisThread.SetApartmentState(ApartmentState.STA)
                ' A background thread does not keep the process alive if the application exits
                ' first.
                thisThread.IsBackground = True
                thisThread.Start(ErrorLoc)
            End If
        Catch ex As Exception

        End Try

        Try
            If (MsgBox(_lang.Translate("An unhandled error occurred", ":") + ErrorMessage + vbNewLine + _lang.Translate("Ok to report", "?"), vbYesNo, "") = MsgBoxResult.Yes) Then
                Try
                    'Get the user name
                    Dim UN As String = Environment.UserName.ToString
                    'Get the user note
                    Dim UM As String
                    Dim ErrMessage As String = ""
                    If ErrMessage IsNot Nothing Then
                        UM = ErrMessage.ToString
                    Else
                        UM = ""
                    End If
                    'Build the ErrMessage
                    ' to contain (Username)Build-Locus:Error Message{User Message}
                    ErrMessage = ("(" + UN + ")" + AppInfo.AppBuild + "-" + ModuleLoc + ":" + ErrorMessage + "{" + UM + "}")

                    Try
                        'send the message
                        _errMessage = ErrMessage
                        SendErrMessage()
                    Catch ex As Exception
                        MsgBox(_lang.Translate("Error", ": ") + ex.Message)
                    End Try
                Catch ex As Exception
                    MsgBox(_lang.Translate("Error", ":") + vbNewLine + ErrorMessage)
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Error text composed by ErrorHandling for the next report
    ''' </summary>
    Private _errMessage As String = ""

    Private Sub SendErrMessage()
        ' Owner ties the report window to this window.
        Dim randEr As New windowBugReport(_lang) With {.Owner = Me}
        randEr._sourceFile = ""
        randEr._status = ""
        Dim tmpStr As String = _errMessage
        Try
            ' If the config file cannot be read, a marker line is sent instead of its text.
            tmpStr += vbNewLine & "### CFG" & Format(0.10000000149011612, ".#") & " ###" & vbNewLine & My.Computer.FileSystem.ReadAllText(_cfg.ExternalFile)
        Catch ex As Exception
            tmpStr += "-- CFG Read Error --"
        End Try
        randEr._bugData = tmpStr
        randEr.Show()
    End Sub

#End Region
#End Region


End Class
