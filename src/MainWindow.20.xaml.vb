Option Compare Text

Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

Partial Public Class f
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

#Region "Enumerations"
    ''' <summary>
    ''' Members have no explicit values and number from 0 in declaration order. Inserting or
    ''' reordering a member changes the integer behind every later one, which matters for anything
    ''' that stores or compares these as Integer.
    ''' </summary>
    Private Enum LightType
        Tet
        Hex
        Tri
        Simple
        Ambient
        Custom
    End Enum
    ''' <summary>
    ''' Implicit values run from STL = 0 through ALL = 3, with the same ordering rule as LightType.
    ''' </summary>
    Private Enum MeshSource
        STL
        OBJ
        VOL
        ALL
    End Enum
    ''' <summary>
    ''' ToSurface = 0, Add = 1, Replace = 2 by position; reordering the members changes these
    ''' values.
    ''' </summary>
    Private Enum MeshAction
        ToSurface
        Add
        Replace
    End Enum
    ''' <summary>
    ''' Top = 0 through Di = 8 by position. Casting an Integer such as 9 to View does not fail; it
    ''' yields an unnamed value that matches none of the members, so a Select Case on View without
    ''' Case Else silently does nothing for it.
    ''' </summary>
    Private Enum View
        Top
        Bottom
        Right
        Left
        Front
        Back
        Iso
        Tri
        Di
    End Enum
#End Region

    ''' <summary>
    ''' Parameterless Sub delegate. An instance can be handed to Dispatcher.Invoke or BeginInvoke to
    ''' run its target on the thread that owns the window.
    ''' </summary>
    Private Delegate Sub SetVersionVisibility()

    ''' <summary>
    ''' Called by the WPF loader once for each element in the XAML that has a name or an event hook.
    ''' connectionId is numbered by that element's position in the markup, so this method and the
    ''' markup must stay in step. Inserting, removing or moving a named element renumbers every
    ''' later id, and a cast to the wrong control type then throws InvalidCastException while the
    ''' window loads. DebuggerNonUserCode makes the debugger step over this method, and
    ''' EditorBrowsable Never hides it from IntelliSense.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' Every matched id stores its target and returns at once, so one call sets exactly one
        ' field. The ids are tested in ascending order; id 183 passes 182 failed comparisons
        ' first, a cost paid only while the window loads.
        If (connectionId = 1) Then
            ' Id 1 is the window root itself, so MainWindow refers to Me. The cast requires the
            ' root element of the markup to be of type InStep.f.
            Me.MainWindow = CType(target,InStep.f)
            Return
        End If
        If (connectionId = 2) Then
            Me.MainMenuBar = CType(target,System.Windows.Controls.Menu)
            Return
        End If
        If (connectionId = 3) Then
            Me.mnuTop_File = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 4) Then
            Me.Menu_Open = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 5) Then
            Me.Menu_Save = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 6) Then
            Me.Menu_ImportTop = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 7) Then
            Me.Menu_Import = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 8) Then
            Me.Menu_ImportOnshape = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 9) Then
            Me.Menu_ExportTop = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 10) Then
            Me.Menu_Export = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 11) Then
            Me.Menu_ExportOnshape = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 12) Then
            Me.Menu_Exit = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 13) Then
            Me.mnu_Demo = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 14) Then
            Me.demo_47065T188 = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 15) Then
            Me.demo_suzanne = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 16) Then
            Me.demo_multiSuzanne = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 17) Then
            Me.demo_gearMesh = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 18) Then
            Me.demo_sphereVolMesh = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 19) Then
            Me.mnu_Tools = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 20) Then
            Me.Tools_STPtoShort = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 21) Then
            Me.Tools_STPtoLong = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 22) Then
            Me.Tools_DuplicateEntryCheck = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 23) Then
            Me.Tools_ExtractPressure = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 24) Then
            Me.TestIndexSort = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 25) Then
            Me.TestRoundingTime = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 26) Then
            Me.ContainsTimeTest = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 27) Then
            Me.TimedOverlapCheck = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 28) Then
            Me.Tools_ConvertToBlocks = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 29) Then
            Me.Tools_PITest = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 30) Then
            Me.TxtTranslator = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 31) Then
            Me.ErrWizard = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 32) Then
            Me.errEmailCall = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 33) Then
            Me.overlapCheckbins = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 34) Then
            Me.licSelection = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 35) Then
            Me.binFileToArray = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 36) Then
            Me.mnuTop_ToolBox = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 37) Then
            Me.mnu_ModifySTP = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 38) Then
            Me.tool_L2S = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 39) Then
            Me.tool_S2L = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 40) Then
            Me.runMacro = CType(target,System.Windows.Controls.MenuItem)
            ' Id 40 is the only element whose event is attached in this method: a click on
            ' runMacro calls RunMacroDialog. RunMacroDialog must stay compatible with
            ' RoutedEventHandler, and this line changes together with the Click attribute on
            ' runMacro in the markup.
            AddHandler Me.runMacro.Click, New System.Windows.RoutedEventHandler(AddressOf Me.RunMacroDialog)
            Return
        End If
        If (connectionId = 41) Then
            Me.mnu_ExtractTemperature = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 42) Then
            Me.mnu_RunVolMeshCheck = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 43) Then
            Me.mnuTop_Settings = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 44) Then
            Me.mnu_Settings = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 45) Then
            Me.mnu_Language = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 46) Then
            Me.mnu_ResetConfigs = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 47) Then
            Me.mnuTop_Help = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 48) Then
            Me.Menu_About = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 49) Then
            Me.Menu_BugRpt = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 50) Then
            Me.Menu_Help = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 51) Then
            Me.mnuForum = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 52) Then
            Me.mnuTutorials = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 53) Then
            Me.mnuCheckUpdate = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 54) Then
            Me.Menu_Licensing = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 55) Then
            ' Ids 55, 57 and 69 are Separators rather than MenuItems or Buttons, and their fields
            ' must keep the Separator type.
            Me.Menu_BuyLicenseSeparator = CType(target,System.Windows.Controls.Separator)
            Return
        End If
        If (connectionId = 56) Then
            Me.Menu_BuyLicense = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 57) Then
            Me.sep_RequestLicDlg = CType(target,System.Windows.Controls.Separator)
            Return
        End If
        If (connectionId = 58) Then
            Me.Menu_RequestLicDlg = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 59) Then
            Me.menuBuyLicense = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 60) Then
            Me.menuNewVersAvail = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 61) Then
            Me.ToolBarTrayTop = CType(target,System.Windows.Controls.ToolBarTray)
            Return
        End If
        If (connectionId = 62) Then
            Me.Toolbar_CommonIO = CType(target,System.Windows.Controls.ToolBar)
            Return
        End If
        If (connectionId = 63) Then
            Me.BtnOpen = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 64) Then
            Me.ImgOpen = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 65) Then
            Me.BtnSave = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 66) Then
            Me.BtnImport = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 67) Then
            Me.BtnAppendImport = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 68) Then
            Me.BtnExport = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 69) Then
            Me.separatorOnshape = CType(target,System.Windows.Controls.Separator)
            Return
        End If
        If (connectionId = 70) Then
            Me.btnOnshapeManager = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 71) Then
            Me.BtnPrint = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 72) Then
            Me.BtnConfigure3D = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 73) Then
            Me.BtnEnableAnaglypth = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 74) Then
            Me.BtnBackground = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 75) Then
            Me.BtnViewMode = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 76) Then
            Me.BtnViewModeIcon = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 77) Then
            Me.BtnTriad = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 78) Then
            Me.BtnErrorWizard = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 79) Then
            Me.Toolbar_Transforms = CType(target,System.Windows.Controls.ToolBar)
            Return
        End If
        If (connectionId = 80) Then
            Me.Tool_TransformTranslate = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 81) Then
            Me.Tool_TransformRotate = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 82) Then
            Me.Tool_TransformScale = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 83) Then
            Me.Tool_TransformDynamic = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 84) Then
            Me.GDML_Options = CType(target,System.Windows.Controls.ToolBar)
            Return
        End If
        If (connectionId = 85) Then
            Me.btnShowGDMLPage = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 86) Then
            Me.Toolbar_Views = CType(target,System.Windows.Controls.ToolBar)
            Return
        End If
        If (connectionId = 87) Then
            Me.BtnTop = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 88) Then
            Me.BtnBottom = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 89) Then
            Me.BtnFront = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 90) Then
            Me.BtnBack = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 91) Then
            Me.BtnLeft = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 92) Then
            Me.BtnRight = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 93) Then
            Me.BtnIso = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 94) Then
            Me.ToolBarTrayBottom = CType(target,System.Windows.Controls.ToolBarTray)
            Return
        End If
        If (connectionId = 95) Then
            Me.Toolbar_Design = CType(target,System.Windows.Controls.ToolBar)
            Return
        End If
        If (connectionId = 96) Then
            Me.BtnCombineFeatures = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 97) Then
            Me.BtnRemDegenerates = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 98) Then
            Me.BtnQueryFeatures = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 99) Then
            Me.BtnLaunchFixer = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 100) Then
            Me.BtnCheckNormals = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 101) Then
            Me.BtnFlipNormals = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 102) Then
            Me.BtnPatchHoles = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 103) Then
            Me.BtnZipVerts = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 104) Then
            Me.BtnZipEdges = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 105) Then
            Me.BtnInflateSurface = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 106) Then
            Me.Toolbar_Decimate = CType(target,System.Windows.Controls.ToolBar)
            Return
        End If
        If (connectionId = 107) Then
            Me.BtnLaunchDecimate = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 108) Then
            Me.Toolbar_Fe = CType(target,System.Windows.Controls.ToolBar)
            Return
        End If
        If (connectionId = 109) Then
            Me.BtnExtractSurfaces = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 110) Then
            Me.BtnSurfacesFromMesh = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 111) Then
            Me.BtnMeshInfo = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 112) Then
            Me.BtnMeshGetSurfMesh = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 113) Then
            ' Ids 113 to 116 are cast to Button, so these fields hold toolbar buttons, and
            ' MenuItem members are not available on them.
            Me.mnu_OffsetShellElements = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 114) Then
            Me.mnu_DelVertexAndElements = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 115) Then
            Me.mnu_reorderVolMesh = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 116) Then
            Me.mnu_InflateVolMesh = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 117) Then
            Me.BtnDeleteSurfaceMesh = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 118) Then
            Me.BtnDeleteVolMesh = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 119) Then
            Me.BtnRemoveUnusedVolVerts = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 120) Then
            Me.BtnCheckNegVols = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 121) Then
            Me.BtnRotateVolVerts = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 122) Then
            Me.BtnTransVolVerts = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 123) Then
            Me.BtnScaleVolVerts = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 124) Then
            ' Ids 124 to 127 are grid column and row definitions, not visual controls. Holding
            ' them gives code access to their Width and Height.
            Me.GridMainLH = CType(target,System.Windows.Controls.ColumnDefinition)
            Return
        End If
        If (connectionId = 125) Then
            Me.GridMainTree = CType(target,System.Windows.Controls.RowDefinition)
            Return
        End If
        If (connectionId = 126) Then
            Me.GridMainDetail = CType(target,System.Windows.Controls.RowDefinition)
            Return
        End If
        If (connectionId = 127) Then
            Me.GridMainStatus = CType(target,System.Windows.Controls.RowDefinition)
            Return
        End If
        If (connectionId = 128) Then
            Me.treeScrollViewer = CType(target,System.Windows.Controls.ScrollViewer)
            Return
        End If
        If (connectionId = 129) Then
            Me.GeomTreeView = CType(target,System.Windows.Controls.ListView)
            Return
        End If
        If (connectionId = 130) Then
            Me.lblDetail_Name = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 131) Then
            Me.lblDetail_Features = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 132) Then
            Me.lblDetail_Edges = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 133) Then
            Me.lblDetail_Vertices = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 134) Then
            Me.lblDetail_BBox = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 135) Then
            Me.lblDetail_SurfaceA = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 136) Then
            Me.lblDetail_Type = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 137) Then
            Me.lblDetail_Vol = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 138) Then
            Me.lblDetail_Col = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 139) Then
            Me.lblDetail_Op = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 140) Then
            Me.lblDetail_View = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 141) Then
            Me.lblDetail_Spec = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 142) Then
            Me.lblDetail_SpecP = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 143) Then
            Me.lblDetail_Emis = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 144) Then
            Me.lblDetail_Dif = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 145) Then
            Me.lblDetail_Rep = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 146) Then
            Me.txtBodyName = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 147) Then
            Me.txtBodyFeatures = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 148) Then
            Me.txtBodyEdges = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 149) Then
            Me.txtBodyVertices = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 150) Then
            Me.txtBodyBox = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 151) Then
            Me.txtBodyArea = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 152) Then
            Me.txtBodyType = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 153) Then
            Me.txtBodyVol = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 154) Then
            Me.txtBodyColor = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 155) Then
            Me.btnBodyColor = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 156) Then
            Me.txtBodyOpacity = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 157) Then
            Me.sldBodyOppacity = CType(target,System.Windows.Controls.Slider)
            Return
        End If
        If (connectionId = 158) Then
            Me.lstBodyView = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 159) Then
            Me.chkBodySpecular = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 160) Then
            Me.txtBodySpecular = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 161) Then
            Me.sldBodySpecular = CType(target,System.Windows.Controls.Slider)
            Return
        End If
        If (connectionId = 162) Then
            Me.chkBodyEmissive = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 163) Then
            Me.chkBodyDiffuse = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 164) Then
            Me.lstBodyRepresentation = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 165) Then
            Me.StatusWindowScrollBar = CType(target,System.Windows.Controls.ScrollViewer)
            Return
        End If
        If (connectionId = 166) Then
            Me.StatusWindow = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 167) Then
            Me.GridMain3DView = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 168) Then
            Me.GridTriadRow = CType(target,System.Windows.Controls.RowDefinition)
            Return
        End If
        If (connectionId = 169) Then
            Me.GridTriadColumn = CType(target,System.Windows.Controls.ColumnDefinition)
            Return
        End If
        If (connectionId = 170) Then
            Me.BackGroundFill = CType(target,System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 171) Then
            ' Ids 171 to 174, 175 to 178 and 179 to 182 form three parallel sets of viewport,
            ' camera, visual and model group for the main, stereo and triad views. Adding a member
            ' to one set shifts the ids of every later set.
            Me.V3D = CType(target,System.Windows.Controls.Viewport3D)
            Return
        End If
        If (connectionId = 172) Then
            Me.Camera3D = CType(target,System.Windows.Media.Media3D.PerspectiveCamera)
            Return
        End If
        If (connectionId = 173) Then
            Me.Model3D = CType(target,System.Windows.Media.Media3D.ModelVisual3D)
            Return
        End If
        If (connectionId = 174) Then
            Me.Group3D = CType(target,System.Windows.Media.Media3D.Model3DGroup)
            Return
        End If
        If (connectionId = 175) Then
            Me.V3D_Stereo = CType(target,System.Windows.Controls.Viewport3D)
            Return
        End If
        If (connectionId = 176) Then
            Me.Camera3D_Stereo = CType(target,System.Windows.Media.Media3D.PerspectiveCamera)
            Return
        End If
        If (connectionId = 177) Then
            Me.Model3D_Stereo = CType(target,System.Windows.Media.Media3D.ModelVisual3D)
            Return
        End If
        If (connectionId = 178) Then
            Me.Group3D_Stereo = CType(target,System.Windows.Media.Media3D.Model3DGroup)
            Return
        End If
        If (connectionId = 179) Then
            Me.V3D_Triad = CType(target,System.Windows.Controls.Viewport3D)
            Return
        End If
        If (connectionId = 180) Then
            ' The triad view uses an OrthographicCamera, while the main and stereo views use
            ' PerspectiveCamera. Changing the camera type in the markup without changing this cast
            ' fails at load.
            Me.Camera3D_Triad = CType(target,System.Windows.Media.Media3D.OrthographicCamera)
            Return
        End If
        If (connectionId = 181) Then
            Me.Model3D_Triad = CType(target,System.Windows.Media.Media3D.ModelVisual3D)
            Return
        End If
        If (connectionId = 182) Then
            Me.Group3D_Triad = CType(target,System.Windows.Media.Media3D.Model3DGroup)
            Return
        End If
        If (connectionId = 183) Then
            ' Id 183 is the last id in the table. A named element added later in the markup takes
            ' id 184, which this method does not yet handle and which would fall through to the
            ' final line.
            Me.Track3DElement = CType(target,System.Windows.Controls.Border)
            Return
        End If
        ' Reached only when connectionId is outside 1 to 183. An unknown id raises no error; it
        ' only marks the content as loaded and assigns no field.
        Me._contentLoaded = True
    End Sub

End Class

''' <summary>
''' MeshSet only groups the three structures and has no members of its own.
''' </summary>
Public Class MeshSet
    ''' <summary>
    ''' Verts is a value type. Reading Vertex(i) into a local copies it, so a change to the copy's
    ''' Tag or Loc does not reach the array unless the copy is written back or the change goes
    ''' through Vertex(i) directly.
    ''' </summary>
    Public Structure Verts
        Public Loc As Point3Ds
        ''' <summary>
        ''' Tag is 0 in a new Verts and in every slot that ReDim adds.
        ''' </summary>
        Public Tag As Integer
    End Structure

    ''' <summary>
    ''' Elements is a value type that holds an array reference. Copying an Elements copies that
    ''' reference, so two copies share one VIndices array, and a change to an index through either
    ''' copy is seen by both.
    ''' </summary>
    Public Structure Elements
        ''' <summary>
        ''' Nothing until assigned. A default Elements has no index array, so reading
        ''' VIndices.Length on it throws NullReferenceException.
        ''' </summary>
        Public VIndices() As Integer
        ''' <summary>
        ''' Type and ID are plain Integers that default to 0, and nothing here limits their range.
        ''' </summary>
        Public Type As Integer
        Public ID As Integer
    End Structure

    ''' <summary>
    ''' Copying a Mesh copies only the Element and Vertex array references, not their contents, so
    ''' both copies edit the same data. An independent mesh needs each array cloned, and each
    ''' Elements item cloned again for its VIndices, because Array.Clone is shallow.
    ''' </summary>
    Public Structure Mesh
        ''' <summary>
        ''' Both arrays are Nothing in a default Mesh, so code that reads Length must test for
        ''' Nothing first. ReDim Preserve keeps existing items when the count grows.
        ''' </summary>
        Public Element() As Elements
        Public Vertex() As Verts
    End Structure

End Class
