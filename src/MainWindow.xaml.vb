' Backs the main 3D viewer window and its command-line mode. The view properties build a fresh
' orthographic or perspective camera and share it across the main, stereo and triad viewports.
' They also switch between a plain view and an anaglyph view by changing opacities, lights and
' background. ExecuteCommandLine runs a batch pipeline: it sets up logging, loads the INI,
' language and CFG files, and checks the licence. It then reads tolerance and INI/CFG overrides,
' collects input and output paths, imports, and optionally decimates, fixes and combines before
' exporting. Option Compare Text makes the string comparisons below case-insensitive, including
' the Select Case on switch names.
Option Compare Text
Imports LogicNP.CryptoLicensing
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports InitialGeometry
Imports System.Threading
Imports System.Windows.Threading
Imports InStep.ezStep
Imports InStep.Upgrade
Imports ExplorerBar
Imports System.Windows.Forms
Imports MenuActions

Partial Public Class f
    Inherits Window

#Region "Control Properties"

#End Region

#Region "Triangle Mesh Declarations"
    Public Shared NoGUI As Boolean = False
    Public Shared VerboseOutput As String = ""
    Public Shared zFarValue As Double = 10000.0

#End Region
#Region "Control Properties"

    ''' <summary>
    ''' A value of 0 selects an orthographic camera; any other value becomes the perspective
    ''' FieldOfView in degrees. For example, 45 gives a perspective view with a 45-degree horizontal
    ''' field. Each set builds a new camera from Camera3D's position, look and up directions, and
    ''' this setter never replaces Camera3D itself.
    ''' </summary>
    Private Property DisplayOrthoProperty As Double
        Get
            Return _PerspectiveDisplay
        End Get
        Set(ByVal value As Double)
            If value = 0 Then

                Dim Camera3D_Ortho As OrthographicCamera = New OrthographicCamera
                Camera3D_Ortho.Position = Camera3D.Position
                Camera3D_Ortho.LookDirection = Camera3D.LookDirection
                Camera3D_Ortho.UpDirection = Camera3D.UpDirection
                ' The same camera instance goes to all three viewports so that the main, stereo
                ' and triad views render from one viewpoint.
                V3D.Camera = Camera3D_Ortho
                V3D_Stereo.Camera = Camera3D_Ortho

                V3D_Triad.Camera = Camera3D_Ortho
                _PerspectiveDisplay = 0
            Else
                Dim Camera3D_Persp As PerspectiveCamera = New PerspectiveCamera
                Camera3D_Persp.Position = Camera3D.Position
                Camera3D_Persp.LookDirection = Camera3D.LookDirection
                Camera3D_Persp.UpDirection = Camera3D.UpDirection
                Camera3D_Persp.FieldOfView = value
                V3D.Camera = Camera3D_Persp
                V3D_Stereo.Camera = Camera3D_Persp

                V3D_Triad.Camera = Camera3D_Persp
                _PerspectiveDisplay = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The two opacities are complementary: setting 0.7 gives V3D 0.7 and V3D_Stereo 0.3. The
    ''' getter reads only V3D.
    ''' </summary>
    Private Property StereoOpacity As Double
        Get
            Return V3D.Opacity
        End Get
        Set(ByVal value As Double)
            V3D.Opacity = value
            V3D_Stereo.Opacity = 1.0 - value
        End Set
    End Property

    ''' <summary>
    ''' Enabling rebuilds the display first, then sets opacities, camera offset, lights and
    ''' background. Disabling changes lights and background first and rebuilds the display last. In
    ''' both branches the lights are rebuilt with one SetLights call per CFG.Lights entry, using the
    ''' configured left-eye and right-eye colours.
    ''' </summary>
    Private Property AnaglypthView() As Boolean
        Get
            Return _3DEnabled
        End Get
        Set(ByVal value As Boolean)
            _3DEnabled = value
            Dim lights() As String = CFG.Lights
            Dim lhColor As Color = CFG.LH3DViewColor
            Dim rhColor As Color = CFG.RH3DViewColor
            If value Then
                'resolve offset issues with opacity
                CreateDisplayFromArrays(0.01)
                ' The stored primary and auxiliary opacities are restored here, not full or zero
                ' values, so the eye blend set earlier survives toggling.
                V3D.Opacity = _primOpacity
                V3D_Stereo.Opacity = _auxOpacity
                ' Only the stereo camera's position is moved, by adding the offset vector: main at
                ' (0,0,10) with offset (0.5,0,0) puts the stereo camera at (0.5,0,10).
                Camera3D_Stereo.Position = Point3D.Add(Camera3D.Position, _AnaglyphOffset)
                ' Every ambient and directional light is cleared before the loop below adds the
                ' configured lights back.
                Call RemoveAllAmbientLights()
                Call RemoveAllDirectionalLights()
                For i = 0 To lights.Length - 1
                    Call SetLights(LightType.Custom, lhColor, rhColor, lights(i))    'Set default lighting
                Next
                'The anaglyph colors
                Call SetBackground(_3DBackColorTop, _3DBackColorBottom)

            Else
                ' Switching anaglyph off always gives full opacity to the main view and hides the
                ' stereo view completely, whatever _primOpacity holds.
                V3D.Opacity = 1.0
                V3D_Stereo.Opacity = 0.0
                Call RemoveAllAmbientLights()
                Call RemoveAllDirectionalLights()
                For i = 0 To lights.Length - 1
                    Call SetLights(LightType.Custom, lhColor, rhColor, lights(i))    'Set default lighting
                Next
                Call SetBackground(_2DBackColorTop, _2DBackColorBottom)

                CreateDisplayFromArrays(0.01)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The triad is hidden by setting its opacity to zero rather than removing it. The flag keeps
    ''' the requested state for the getter.
    ''' </summary>
    Private Property TriadIsVisible As Boolean
        Get
            Return _TriadVisible
        End Get
        Set(ByVal value As Boolean)
            _TriadVisible = value
            If value Then
                V3D_Triad.Opacity = 1.0
            Else
                V3D_Triad.Opacity = 0.0
            End If
        End Set
    End Property

    Private Property ViewMode As Integer
        Get
            Return _ViewMode
        End Get
        Set(ByVal value As Integer)
            _ViewMode = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning markers, including Nothing, always triggers RefreshDisplayData so the display
    ''' reflects the new array at once. The getter hands back the same array reference.
    ''' </summary>
    Public Property ErrorMarkers As ErrorIndicator()
        Get
            Return ErrorPointer
        End Get
        Set(ByVal value As ErrorIndicator())
            ErrorPointer = value
            RefreshDisplayData()
        End Set
    End Property

    ''' <summary>
    ''' Reads return mCenter while writes go through SetCenter, so a read reflects whatever
    ''' SetCenter stores.
    ''' </summary>
    Public Property SetRotateCenter As Point3D
        Get
            Return mCenter
        End Get
        Set(ByVal value As Point3D)
            SetCenter(value)
        End Set
    End Property


    ''' <summary>
    ''' Builds a plain-text report: global body, edge and vertex counts, then the work units, then
    ''' one block per body with facets, edges, vertices, surface area and extents. Bodies, Edges and
    ''' Vertices must be non-Nothing arrays. With no bodies the report holds only the header lines.
    ''' </summary>
    Public ReadOnly Property GetFileContentInfo As String
        Get
            Dim Info As String = "*** Global Data ***" & vbCrLf
            Info = Info & "Bodies: " & Bodies.Length & vbCrLf
            Info = Info & "Edges: " & Edges.Length & vbCrLf
            Info = Info & "Vertices: " & Vertices.Length & vbCrLf
            Info = Info & "*******************" & vbCrLf
            Info = Info & "*** Units: " & CFG.WorkUnits & " ***" & vbCrLf
            Info = Info & "*******************" & vbCrLf & vbCrLf
            For i = 0 To Bodies.Length - 1
                Info = Info & "Body (" & Bodies(i).Name & ") :" & vbCrLf
                Info = Info & "     Facets: " & Bodies(i).Feature.Length.ToString & vbCrLf
                Info = Info & "     Edges: " & Bodies(i).NumEdges.ToString & vbCrLf
                Info = Info & "     Vertices: " & Bodies(i).NumVertices.ToString & vbCrLf
                Info = Info & "     Surface Area: " & Bodies(i).SurfaceArea.ToString & vbCrLf
                Info = Info & "     Bounding Box from: " & vbCrLf & "                        " & Bodies(i).ExtentMax.ToString & vbCrLf & "                         to " & vbCrLf & "                        " & Bodies(i).ExtentMin.ToString & vbCrLf
            Next

            Return Info
        End Get
    End Property

    ''' <summary>
    ''' Joins UsePath and UseFileName with a single backslash; no separator check is made on either
    ''' part.
    ''' </summary>
    Private ReadOnly Property LoadedFile As String
        Get
            Return UsePath & "\" & UseFileName
        End Get
    End Property

    Public ReadOnly Property GetLanguage As LanguageData
        Get
            Return LANG
        End Get
    End Property

#End Region
#Region "VB Class Variables"

    ''' <summary>
    ''' Exposes the CryptoLicense held by the shared _kL.
    ''' </summary>
    Protected Friend Shared ReadOnly Property cryptoKeyLoader As CryptoLicense
        Get
            Return _kL.CryptoLicense
        End Get
    End Property
#End Region

#Region "Command Line Interface Functions"
    '==================================
    '   Commandline interface
    '==================================
#Region "CommandLine Fields"

#End Region
#Region "CommandLine Methods"

    ''' <summary>
    ''' Commands maps switch names to their values, and CMD is kept in _CLcmd as the output channel
    ''' for every message. FnPt is reassigned before each stage, so its last value records how far
    ''' the run progressed. The stages run in a fixed order: setup, licence, overrides, import,
    ''' optional s, f and c processing, then export.
    ''' </summary>
    Public Sub ExecuteCommandLine(ByVal Commands As Dictionary(Of String, String), ByVal Options As Dictionary(Of String, Integer), ByVal CMD As commandLine)
        Dim surr As String = ""

        FnName = "ExecCmd"
        FnPt = 1
        _CLcmd = CMD

        FnPt = 2
        Dim cVer As Integer
        Dim num As Integer, dTol As Double

        Dim LogFile As String = ""

        FnPt = 29999999
        If Commands IsNot Nothing Then
            ' The log switch's value is treated as a folder and "/log.txt" is appended: "C:\out"
            ' becomes "C:\out/log.txt". The log is only written at verbosity 3; otherwise the path
            ' is cleared below.
            If Not Commands.TryGetValue("log", LogFile) Then
                LogFile = ""
            Else
                LogFile = LogFile & "/log.txt"
            End If
            FnPt = 3
            ' A "v" value that is unparseable or outside 0–3 leaves _CLverbosity unchanged. For
            ' example, "5" keeps the previous level, while omitting "v" sets level 1.
            If Commands.ContainsKey("v") Then
                If Commands.TryGetValue("v", surr) Then
                    If Integer.TryParse(surr, cVer) AndAlso cVer >= 0 AndAlso cVer <= 3 Then
                        _CLverbosity = cVer
                    End If
                End If
            Else
                _CLverbosity = 1
            End If
            FnPt = 4
            If _CLverbosity = 3 Then _CLcmd.WriteLine("Verbosity set to Level 3")

            If _CLverbosity = 3 Then
                _CLcmd.WriteLine("Status logged to " & LogFile)
                _CLcmd.WriteLogFile = True
                _CLcmd.LogFile = LogFile
                _CLcmd.WriteToLog(vbCrLf & "Log started: " & Now.ToString)
            Else
                LogFile = ""
            End If
            FnPt = 5
            '2. Create some kind of LOCK file
            If Commands.ContainsKey("x") Then
                ' The lock file is overwritten on each run. Any failure to write it is swallowed
                ' and does not stop processing.
                Try
                    Dim sw As StreamWriter = New StreamWriter(AppPath & "instep.lck", False)
                    sw.WriteLine("Command-Line Start at " & Now.ToString & " by " & Environment.UserName)
                    sw.Close()
                    If _CLverbosity = 3 Then _CLcmd.WriteLine("Lock File created")
                Catch exx As Exception

                End Try
            End If
            FnPt = 6
            ''3. Set up externals
            If INI Is Nothing Then
                If Not My.Computer.FileSystem.FileExists(AppPath & "app.ini") Then
                    CreateDefaultINIFile(AppPath & "app.ini")
                End If
                INI = New ExternalFileIO(AppPath & "app.ini", False)         'Read ini file
            End If
            If _CLverbosity = 3 Then _CLcmd.WriteLine("INI File loaded: " & AppPath & "app.ini")
            FnPt = 7
            Try
                ' The language file is required. Failing to load it is the one setup error that
                ' reports and ends the run, before CFG or licence handling.
                LANG = New LanguageData(AppPath & AppInfo.LangFileName)
                If _CLverbosity = 3 Then _CLcmd.WriteLine("LANG File loaded: " & AppPath & AppInfo.LangFileName)
            Catch exx As Exception
                _CLcmd.WriteLine("Unable to load Language file (Error: " & exx.Message & "). Please make sure that there is a file named " & vbCrLf & """" & AppInfo.LangFileName & """" & vbCrLf &
                                         "located in " & """" & AppPath & """" & ". Please report if this error continues." & vbCrLf & "Exiting...")
                Return

            End Try
            FnPt = 8
            ' CFG is built with LANG, so it must follow the language load. An existing CFG is
            ' kept.
            If CFG Is Nothing Then
                CFG = New ExternalSettings(AppPath & "settings.cfg", LANG)
                If _CLverbosity = 3 Then _CLcmd.WriteLine("CFG File loaded: " & AppPath & "settings.cfg")
            End If
            FnPt = 9
            ''5. See if we have a keylicense
            If _DesignLicenseOK OrElse _FELicenseOK Then GoTo ContinueAction
            updateLicenseStatus()

            If Not _DesignLicenseOK Then
                If _CLverbosity = 3 Then _CLcmd.WriteLine(AppLang.Trans("No License available", ", ") & AppLang.Trans("checking for local file", "..."))
                If Not CheckForLocalLicenseFile(False, _CLcmd) Then

                    Exit Sub
                End If
            Else
                If _CLverbosity = 3 Then _CLcmd.WriteLine("License Successfully Checked out")
            End If
ContinueAction:
            ' Processing runs only if one of the licence flags is set after the checks above;
            ' otherwise the method ends without output.
            If _DesignLicenseOK OrElse _FELicenseOK Then
                'Form is loaded, execute the arguments!
                ''1. Set the tolerance
                FnPt = 10
                Try
                    ' A missing or unparseable "t" value resets _CLtolerance to Nothing instead of
                    ' keeping an earlier tolerance.
                    If Commands.ContainsKey("t") Then
                        If Commands.TryGetValue("t", surr) Then
                            If Double.TryParse(surr, dTol) Then
                                _CLtolerance = dTol
                                If _CLverbosity = 3 Then _CLcmd.WriteLine("Tolerance set to " & dTol)
                            Else
                                _CLtolerance = Nothing
                            End If
                        Else
                            _CLtolerance = Nothing
                        End If
                    Else
                        _CLtolerance = Nothing
                    End If
                Catch exx As Exception

                End Try

                FnPt = 11

                ''INI
                Try

                    ' A passed INI replaces the current one only if the file exists; a wrong path
                    ' is silently ignored and the previous INI stays.
                    If Commands.ContainsKey("ini") Then
                        If Commands.TryGetValue("ini", surr) Then
                            If My.Computer.FileSystem.FileExists(surr) Then
                                INI = New InStep.ExternalFileIO(surr, True, False)         'Read ini file
                                If _CLverbosity = 3 Then _CLcmd.WriteLine("PASSED INI file " & surr & " read")
                            End If
                        End If
                    End If

                Catch exx As Exception

                End Try

                Dim LocalCFGFile = ""

                FnPt = 12

                Try
                    ' When the INI defines Reference_CFG, that reference governs and the passed
                    ' cfg path is not read. The reference file is copied over AppPath settings.cfg
                    ' and reloaded. Only when the key is absent is the passed file loaded
                    ' directly. A value of "false", in any case, falls back to the existing local
                    ' settings.cfg.
                    If Commands.ContainsKey("cfg") Then
                        'CFG
                        If Commands.TryGetValue("cfg", surr) Then
                            If My.Computer.FileSystem.FileExists(surr) Then
                                If INI IsNot Nothing AndAlso INI.TryGet("Reference_CFG", LocalCFGFile) Then
                                    If LocalCFGFile.ToLower = "false" Then
                                        LocalCFGFile = ""
                                    End If
                                    Try
                                        'update local settings file
                                        If LocalCFGFile <> "" Then
                                            ' The reference file is parsed first and then
                                            ' discarded, so if it throws, the delete and copy are
                                            ' skipped. The catch then marks the reference
                                            ' unusable.
                                            CFG = New ExternalSettings(LocalCFGFile, LANG)
                                            CFG = Nothing
                                            ' The old settings.cfg goes to the recycle bin before
                                            ' the reference copy replaces it.
                                            My.Computer.FileSystem.DeleteFile(AppPath & "settings.cfg", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                                            My.Computer.FileSystem.CopyFile(LocalCFGFile, AppPath & "settings.cfg", True)

                                            CFG = New ExternalSettings(AppPath & "settings.cfg", LANG)
                                            If _CLverbosity = 3 Then _CLcmd.WriteLine("Default CFG file " & surr & " re-read")
                                        End If
                                    Catch ex As Exception
                                        LocalCFGFile = ""
                                        _CLcmd.WriteLine("Error using Reference CFG file: " & vbCrLf & ex.Message & vbCrLf & "Using local/default file")
                                    End Try
                                    ' An empty reference, from "false" or from an error, reloads
                                    ' the local file. This also restores CFG if it was left
                                    ' Nothing inside the try.
                                    If LocalCFGFile = "" Then CFG = New ExternalSettings(AppPath & "settings.cfg", LANG)
                                Else
                                    CFG = New ExternalSettings(surr, LANG)
                                    If _CLverbosity = 3 Then _CLcmd.WriteLine("PASSED CFG file " & surr & " read")
                                End If
                            End If
                        End If

                    End If
                Catch exx As Exception

                End Try

                FnPt = 13
                ''2. Process Commands: run through and collect input and output files
                Dim inList As List(Of String) = New List(Of String)
                Dim outList As List(Of String) = New List(Of String)

                Try
                    ' stl, obj and cwf values become inputs, and xstl, xobj, xcwf and xstp values
                    ' become outputs. ini, cfg and log were handled above. Other multi-letter keys
                    ' are reported as unsupported, while single-letter option switches such as v,
                    ' x, t, s, f and c pass silently. Because each dictionary key appears once,
                    ' each format adds at most one path.
                    For Each v As KeyValuePair(Of String, String) In Commands
                        Select Case v.Key
                            Case "stl"
                                inList.Add(v.Value)
                            Case "obj"
                                inList.Add(v.Value)
                            Case "cwf"
                                inList.Add(v.Value)
                            Case "xstl"
                                outList.Add(v.Value)
                            Case "xobj"
                                outList.Add(v.Value)
                            Case "xcwf"
                                outList.Add(v.Value)
                            Case "xstp"
                                outList.Add(v.Value)
                            Case "ini"

                            Case "cfg"

                            Case "log"

                            Case Else
                                If v.Key.Length > 1 Then
                                    CMD.WriteLine("File " & v.Value & " currently not supported as a command line input file. Skipping.")
                                End If
                        End Select
                    Next

                Catch exx As Exception

                End Try
                'Load a file if passed
                FnPt = 14
                ' Nothing after this point can run without loaded data, so an empty input list
                ' ends the command.
                If inList.Count = 0 Then
                    If _CLcmd IsNot Nothing Then _CLcmd.WriteLine("No input file defined. Exiting...")
                    Exit Sub
                Else
                    If _CLverbosity = 3 AndAlso inList.Count = 1 Then
                        _CLcmd.WriteLine(inList.Count.ToString & " Input File defined")
                    ElseIf _CLverbosity = 3 AndAlso inList.Count > 1 Then
                        _CLcmd.WriteLine(inList.Count.ToString & " Input Files defined")
                    End If
                    If _CLverbosity = 3 Then
                        _CLcmd.WriteLine(outList.Count.ToString & " Output File defined")
                    End If
                    FnPt = 15
                    'Create the Tuple and call the command
                    Dim param As Tuple(Of List(Of String), Boolean) = New Tuple(Of List(Of String), Boolean)(inList, (inList.Count > 1))

                    Call mnuImport(Nothing, Nothing, param)
                End If

                'open file(s)
                FnPt = 16
                ' Feature vertices and normals are refreshed after import so that decimation,
                ' fixing and export all start from current derived data.
                UpdateFeatureVertices()

                UpdateFeatureNormals()

                ''4. Process Files
                FnPt = 17
                If _CLverbosity = 3 Then _CLcmd.WriteLine("Data Load completed")
                Try
                    ' The INI picks the algorithm only when Override_Option_Decimate is true. In
                    ' that case the first true flag wins, checked in the order Cubefy,
                    ' EdgeCollapse, FacetCollapse. Every other case uses EdgeCollapse.
                    If Commands.ContainsKey("s") Then
                        Dim lDecimate As Integer
                        Dim samt As String = ""
                        Dim optionSet As Boolean
                        If INI.TryGet("Override_Option_Decimate", optionSet) AndAlso optionSet Then
                            If INI.TryGet("Set_Option_Cubefy", optionSet) AndAlso optionSet Then
                                lDecimate = Decimate.DecimationAlgorithms.Cubefy
                                If _CLverbosity > 1 Then _CLcmd.WriteLine("Cubefy Decimation Algorithm")
                            ElseIf INI.TryGet("Set_Option_EdgeCollapse", optionSet) AndAlso optionSet Then
                                lDecimate = Decimate.DecimationAlgorithms.EdgeCollapse
                                If _CLverbosity > 1 Then _CLcmd.WriteLine("Edge Collapse Decimation Algorithm")
                            ElseIf INI.TryGet("Set_Option_FacetCollapse", optionSet) AndAlso optionSet Then
                                lDecimate = Decimate.DecimationAlgorithms.FacetCollapse
                                If _CLverbosity > 1 Then _CLcmd.WriteLine("Facet Collapse Decimation Algorithm")
                            Else
                                lDecimate = Decimate.DecimationAlgorithms.EdgeCollapse
                                If _CLverbosity > 1 Then _CLcmd.WriteLine("Edge Collapse Decimation Algorithm")
                            End If
                        Else
                            lDecimate = Decimate.DecimationAlgorithms.EdgeCollapse
                            If _CLverbosity > 1 Then _CLcmd.WriteLine("Edge Collapse Decimation Algorithm")
                        End If

                        ' The target facet count comes from "s": a missing or unparseable value
                        ' gives 10000. A parsed value has its sign dropped and is raised to at
                        ' least 4, so "-500" gives 500 and "2" gives 4.
                        If Commands.TryGetValue("s", samt) Then
                            If Not Integer.TryParse(samt, num) Then
                                num = 10000
                            Else
                                num = Math.Max(Math.Abs(num), 4)
                            End If
                        Else
                            num = 10000
                        End If
                        Dim STLtmp As List(Of STLData()) = New List(Of STLData())
                        Dim sCount As Integer = 0
                        'Compose the STL data
                        For i = 0 To Bodies.Length - 1
                            If _CLverbosity >= 1 Then _CLcmd.WriteLine("Reducing Body " & i.ToString & ", Target<=" & num)
                            ' Each body is decimated on its own against the shared Edges and
                            ' Vertices, and each result is collected so all bodies can be merged
                            ' into one STL array.
                            Dim decim As Decimate.windowDecimate = New Decimate.windowDecimate(Bodies(i).Feature, Edges, Vertices, Colors.White)
                            decim.CommandLineAccess = _CLcmd
                            Select Case lDecimate
                                Case Decimate.DecimationAlgorithms.Cubefy
                                    decim.DecimateData(Decimate.windowDecimate.DecimateMode.Cubefy, num, False)
                                Case Decimate.DecimationAlgorithms.EdgeCollapse
                                    decim.DecimateData(Decimate.windowDecimate.DecimateMode.EdgeCollapse, num, False)
                                Case Decimate.DecimationAlgorithms.FacetCollapse
                                    decim.DecimateData(Decimate.windowDecimate.DecimateMode.FacetCollapse, num, False)
                            End Select
                            STLtmp.Add(decim.OutputSTL)
                            sCount += STLtmp(STLtmp.Count - 1).Length
                        Next
                        ' The upper bound sCount - 1 gives exactly one slot per decimated facet;
                        ' zero facets in total gives an empty array.
                        ReDim STL(sCount - 1)
                        Dim lSTLc As Integer = 0
                        For p = 0 To STLtmp.Count - 1
                            For t As Integer = 0 To STLtmp(p).Length - 1
                                'Size up STL if necessary
                                If lSTLc > STL.Length - 1 Then
                                    ReDim Preserve STL(STL.Length + 100000)
                                End If
                                If STL(lSTLc) Is Nothing Then STL(lSTLc) = New STLData
                                STL(lSTLc) = STLtmp(p)(t)
                                lSTLc += 1
                            Next
                        Next
                        If lSTLc < STL.Length Then
                            ReDim Preserve STL(lSTLc - 1)
                        End If
                        If _CLverbosity >= 1 Then _CLcmd.WriteLine("Done")
                        ' The merged STL is converted back, bodies are regrouped, and the loaded
                        ' data is reinitialised. Normals and areas are then recomputed. Per-body
                        ' counts and areas are refreshed before the solid information and
                        ' selection are updated, because they depend on the rebuilt bodies.
                        Dim OLOOK As ArrayList = STLtoOBJ(True)
                        FindOBJBodies(OLOOK)
                        _FacetsConsolidated = False
                        'then run the whole deal. 
                        InitLoadedData()
                        CalculateNormalsAndAreas(-1)
                        For q = 0 To Bodies.Length - 1
                            With Bodies(q)
                                .NumEdges = NumberOfEdgesInBody(q)
                                .NumVertices = NumberOfVerticesInBody(q)
                                .SurfaceArea = BodySurfaceArea(q)
                            End With
                        Next
                        UpdateFeatureVertices()
                        UpdateBodySolidInformation()
                        BodySelected(_SelBody)
                        GC.Collect()
                        If _CLverbosity = 3 Then _CLcmd.WriteLine("Decimation completed")
                    End If

                Catch ex As Exception
                    _CLcmd.WriteLine("Error running the decimation algorithm: " & ex.Message)
                End Try
                FnPt = 28
                Try
                    ' Degeneracies are removed first. The quick continuity check then decides
                    ' whether the full CheckNormals pass runs. Errors are reported by the inner
                    ' catch, and the outer catch swallows anything else.
                    If Commands.ContainsKey("f") Then

                        'File Fix
                        Try
                            If _CLverbosity > 1 Then _CLcmd.WriteLine("Fixing Data Items")
                            tlbRemoveDegeneracies()
                            If _CLverbosity > 1 Then _CLcmd.Write("Checking for facet orientations...")

                            If SimpleNormalContinuityCheck() Then
                                If _CLverbosity > 1 Then _CLcmd.WriteLine("Issues Detected")
                                CheckNormals()
                            Else

                                If _CLverbosity > 1 Then _CLcmd.WriteLine("No Issues Detected")
                            End If
                            If _CLverbosity = 3 Then _CLcmd.WriteLine("Data Corrections completed")
                        Catch ex As Exception
                            _CLcmd.WriteLine("Error running the fixing algorithms")
                        End Try
                    End If
                Catch ex As Exception

                End Try
                FnPt = 38
                Try
                    ' Combining runs after decimation and fixing, so it works on the already
                    ' processed bodies.
                    If Commands.ContainsKey("c") Then
                        'File Combine
                        Try
                            Call tlbCombineFeatures(Nothing, Nothing, -1)
                            If _CLverbosity = 3 Then _CLcmd.WriteLine("Consolidation completed")
                        Catch ex As Exception
                            _CLcmd.WriteLine("Error running the consolidation algorithm")
                        End Try
                    End If
                Catch ex As Exception

                End Try
                'Export file?
                FnPt = 48
                Try
                    ' Without an output path, a .stp path is built from the first input's folder
                    ' and name: "C:\m\part.stl" becomes "C:\m\part.stp".
                    If outList Is Nothing OrElse outList.Count = 0 OrElse outList(0) = "" Then
                        Dim MyFS = My.Computer.FileSystem
                        'Use the name of the inList()
                        outList.Add(MyFS.GetParentPath(inList(0)) & "\" & MyFS.GetName(inList(0)).Replace(MyFS.GetFileInfo(inList(0)).Extension, ".stp"))
                    End If

                    ' The output list goes to mnuExport with the flag False, using the same tuple
                    ' shape as the import call.
                    Dim param As Tuple(Of List(Of String), Boolean) = New Tuple(Of List(Of String), Boolean)(outList, False)
                    Call mnuExport(Nothing, Nothing, param)
                Catch e As Exception
                    _CLcmd.WriteLine("Error Exporting File")
                End Try
                FnPt = 49
                If _CLverbosity = 3 Then _CLcmd.WriteLine("Data Export completed")
                ' The closing log line is written only at verbosity 3, the same level that enabled
                ' logging.
                If _CLverbosity = 3 Then _CLcmd.WriteToLog(vbCrLf & "Log completed: " & Now.ToString)
            End If
        End If
    End Sub

    Private Function CommandLineAccess_OLD() As String
        Dim FileHandle As String = ""
        Dim LicenseOK As Boolean
        LicenseOK = _DesignLicenseOK OrElse _FELicenseOK

        FileHandle = ""
        Return FileHandle

    End Function

#End Region

#Region "Clear Method for safety"
    ''' <summary>
    ''' Because ExecuteCommandLine loads INI and CFG only when they are Nothing, clearing both
    ''' forces the next run to reload them from AppPath.
    ''' </summary>
    Public Sub ClearConfigs()
        CFG = Nothing
        INI = Nothing
    End Sub
#End Region
#End Region


#Region "Rendering Functions"
    ''' <summary>
    ''' LayoutUpdated fires repeatedly. The flag is cleared before RunPostUILoadActions is called,
    ''' so the actions run once each time the flag is set, even if they cause another layout pass.
    ''' </summary>
    Private Sub MainWindow_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LayoutUpdated
        If _allowPostUIUpdates Then
            _allowPostUIUpdates = False
            RunPostUILoadActions()
        End If
    End Sub

#End Region

End Class
