Option Strict Off
Imports System
Imports System.Threading
Imports SW = InStep.lordetec.SW.Interop
Imports LogicNP.CryptoLicensing
Imports System.Security.Cryptography
Imports InStep.eStep.Licensing
Imports InStep.eStep.Licensing.Session
Imports System.IO
Imports System.Windows.Media.Animation
Imports LinAlgLib = InStep.eStep.Modeler.LinearAlgebraLib
Imports System.Drawing
Imports Microsoft.Win32
Imports System.Windows.Interop
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Effects
Imports HelixToolkit.Wpf
Imports TDx.TDxInput

Partial Public Class f
    Inherits System.Windows.Window

    'CHILD WINDOW FORWARDING VARIABLES


    Dim ErrorArrow As System.Windows.Media.Media3D.MeshGeometry3D       'Visual error indicator

    Dim _LoadScale As Double
    Dim _TreeNeedsUpdating As Boolean

    Dim mTriad As System.Windows.Media.Media3D.GeometryModel3D
    Dim mDown As Integer
    Dim mLastPos As System.Windows.Point
    ''' <summary>
    ''' Assigning a new object to a WithEvents field unhooks its Handles methods from the old object
    ''' and hooks them to the new one. Setting it to Nothing detaches them entirely, so events stop
    ''' arriving without any error.
    ''' </summary>
    Private WithEvents TDXSensor As TDx.TDxInput.Sensor
    Private WithEvents TDXKeyboard As TDx.TDxInput.Keyboard
    Private WithEvents TDXDevice As TDx.TDxInput.Device
    Dim _PerspectiveDisplay As Double

    Dim _primOpacity As Double
    Dim _auxOpacity As Double

    Dim _objs2 As Object

    Dim updateTimer As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Friend WithEvents lets methods in this class attach to each control with Handles clauses. It
    ''' also lets other types in the same assembly reach the controls.
    ''' </summary>
    Friend WithEvents MainMenuBar As System.Windows.Controls.Menu
    Friend WithEvents mnuTop_File As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_Open As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_Save As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_ImportTop As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_ImportOnshape As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_ExportTop As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_ExportOnshape As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_Exit As System.Windows.Controls.MenuItem
    Friend WithEvents demo_47065T188 As System.Windows.Controls.MenuItem
    Friend WithEvents demo_suzanne As System.Windows.Controls.MenuItem
    Friend WithEvents demo_multiSuzanne As System.Windows.Controls.MenuItem
    Friend WithEvents demo_gearMesh As System.Windows.Controls.MenuItem
    Friend WithEvents demo_sphereVolMesh As System.Windows.Controls.MenuItem
    Friend WithEvents mnu_Tools As System.Windows.Controls.MenuItem
    Friend WithEvents Tools_STPtoShort As System.Windows.Controls.MenuItem
    Friend WithEvents Tools_STPtoLong As System.Windows.Controls.MenuItem
    Friend WithEvents Tools_DuplicateEntryCheck As System.Windows.Controls.MenuItem
    Friend WithEvents Tools_ExtractPressure As System.Windows.Controls.MenuItem
    Friend WithEvents TestIndexSort As System.Windows.Controls.MenuItem
    Friend WithEvents TestRoundingTime As System.Windows.Controls.MenuItem
    Friend WithEvents ContainsTimeTest As System.Windows.Controls.MenuItem
    Friend WithEvents TimedOverlapCheck As System.Windows.Controls.MenuItem
    Friend WithEvents Tools_ConvertToBlocks As System.Windows.Controls.MenuItem
    Friend WithEvents Tools_PITest As System.Windows.Controls.MenuItem
    Friend WithEvents TxtTranslator As System.Windows.Controls.MenuItem
    Friend WithEvents ErrWizard As System.Windows.Controls.MenuItem
    Friend WithEvents errEmailCall As System.Windows.Controls.MenuItem
    Friend WithEvents overlapCheckbins As System.Windows.Controls.MenuItem
    Friend WithEvents licSelection As System.Windows.Controls.MenuItem
    Friend WithEvents binFileToArray As System.Windows.Controls.MenuItem
    Friend WithEvents mnuTop_ToolBox As System.Windows.Controls.MenuItem
    Friend WithEvents mnu_ModifySTP As System.Windows.Controls.MenuItem
    Friend WithEvents tool_L2S As System.Windows.Controls.MenuItem
    Friend WithEvents tool_S2L As System.Windows.Controls.MenuItem
    Friend WithEvents runMacro As System.Windows.Controls.MenuItem
    Friend WithEvents mnuTop_Settings As System.Windows.Controls.MenuItem
    Friend WithEvents mnu_Settings As System.Windows.Controls.MenuItem
    Friend WithEvents mnu_Language As System.Windows.Controls.MenuItem
    Friend WithEvents mnu_ResetConfigs As System.Windows.Controls.MenuItem
    Friend WithEvents mnuTop_Help As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_About As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_BugRpt As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_Help As System.Windows.Controls.MenuItem
    Friend WithEvents mnuForum As System.Windows.Controls.MenuItem
    Friend WithEvents mnuTutorials As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCheckUpdate As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_Licensing As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_BuyLicenseSeparator As System.Windows.Controls.Separator
    Friend WithEvents Menu_BuyLicense As System.Windows.Controls.MenuItem
    Friend WithEvents sep_RequestLicDlg As System.Windows.Controls.Separator
    Friend WithEvents Menu_RequestLicDlg As System.Windows.Controls.MenuItem
    Friend WithEvents menuBuyLicense As System.Windows.Controls.MenuItem
    Friend WithEvents menuNewVersAvail As System.Windows.Controls.MenuItem
    Friend WithEvents ToolBarTrayTop As System.Windows.Controls.ToolBarTray
    Friend WithEvents Toolbar_CommonIO As System.Windows.Controls.ToolBar
    Friend WithEvents BtnOpen As System.Windows.Controls.Button
    Friend WithEvents ImgOpen As System.Windows.Controls.Image
    Friend WithEvents BtnSave As System.Windows.Controls.Button
    Friend WithEvents separatorOnshape As System.Windows.Controls.Separator
    Friend WithEvents btnOnshapeManager As System.Windows.Controls.Button
    Friend WithEvents BtnPrint As System.Windows.Controls.Button
    Friend WithEvents BtnConfigure3D As System.Windows.Controls.Button
    Friend WithEvents BtnEnableAnaglypth As System.Windows.Controls.Button
    Friend WithEvents BtnBackground As System.Windows.Controls.Button
    Friend WithEvents BtnViewMode As System.Windows.Controls.Button
    Friend WithEvents BtnTriad As System.Windows.Controls.Button
    Friend WithEvents BtnErrorWizard As System.Windows.Controls.Button
    Friend WithEvents Toolbar_Transforms As System.Windows.Controls.ToolBar
    Friend WithEvents Tool_TransformTranslate As System.Windows.Controls.Button
    Friend WithEvents Tool_TransformRotate As System.Windows.Controls.Button
    Friend WithEvents Tool_TransformScale As System.Windows.Controls.Button
    Friend WithEvents Tool_TransformDynamic As System.Windows.Controls.Button
    Friend WithEvents GDML_Options As System.Windows.Controls.ToolBar
    Friend WithEvents btnShowGDMLPage As System.Windows.Controls.Button
    Friend WithEvents Toolbar_Views As System.Windows.Controls.ToolBar
    Friend WithEvents BtnTop As System.Windows.Controls.Button
    Friend WithEvents BtnBottom As System.Windows.Controls.Button
    Friend WithEvents BtnFront As System.Windows.Controls.Button
    Friend WithEvents BtnBack As System.Windows.Controls.Button
    Friend WithEvents BtnLeft As System.Windows.Controls.Button
    Friend WithEvents BtnRight As System.Windows.Controls.Button
    Friend WithEvents BtnIso As System.Windows.Controls.Button
    Friend WithEvents ToolBarTrayBottom As System.Windows.Controls.ToolBarTray
    Friend WithEvents Toolbar_Design As System.Windows.Controls.ToolBar
    Friend WithEvents BtnCombineFeatures As System.Windows.Controls.Button
    Friend WithEvents BtnRemDegenerates As System.Windows.Controls.Button
    Friend WithEvents BtnQueryFeatures As System.Windows.Controls.Button
    Friend WithEvents BtnLaunchFixer As System.Windows.Controls.Button
    Friend WithEvents BtnCheckNormals As System.Windows.Controls.Button
    Friend WithEvents BtnFlipNormals As System.Windows.Controls.Button
    Friend WithEvents BtnPatchHoles As System.Windows.Controls.Button
    Friend WithEvents BtnZipVerts As System.Windows.Controls.Button
    Friend WithEvents BtnZipEdges As System.Windows.Controls.Button
    Friend WithEvents BtnInflateSurface As System.Windows.Controls.Button
    Friend WithEvents Toolbar_Decimate As System.Windows.Controls.ToolBar
    Friend WithEvents BtnLaunchDecimate As System.Windows.Controls.Button
    Friend WithEvents Toolbar_Fe As System.Windows.Controls.ToolBar
    Friend WithEvents BtnExtractSurfaces As System.Windows.Controls.Button
    Friend WithEvents BtnSurfacesFromMesh As System.Windows.Controls.Button
    Friend WithEvents BtnMeshInfo As System.Windows.Controls.Button
    Friend WithEvents BtnMeshGetSurfMesh As System.Windows.Controls.Button
    Friend WithEvents mnu_reorderVolMesh As System.Windows.Controls.Button
    Friend WithEvents mnu_InflateVolMesh As System.Windows.Controls.Button
    Friend WithEvents BtnDeleteSurfaceMesh As System.Windows.Controls.Button
    Friend WithEvents BtnDeleteVolMesh As System.Windows.Controls.Button
    Friend WithEvents BtnRemoveUnusedVolVerts As System.Windows.Controls.Button
    Friend WithEvents BtnCheckNegVols As System.Windows.Controls.Button
    Friend WithEvents BtnRotateVolVerts As System.Windows.Controls.Button
    Friend WithEvents BtnTransVolVerts As System.Windows.Controls.Button
    Friend WithEvents BtnScaleVolVerts As System.Windows.Controls.Button
    Friend WithEvents GridMainLH As System.Windows.Controls.ColumnDefinition
    Friend WithEvents GridMainTree As System.Windows.Controls.RowDefinition
    Friend WithEvents GridMainDetail As System.Windows.Controls.RowDefinition
    Friend WithEvents GridMainStatus As System.Windows.Controls.RowDefinition
    Friend WithEvents treeScrollViewer As System.Windows.Controls.ScrollViewer
    Friend WithEvents lblDetail_Name As System.Windows.Controls.Label
    Friend WithEvents lblDetail_Features As System.Windows.Controls.Label
    Friend WithEvents lblDetail_Edges As System.Windows.Controls.Label
    Friend WithEvents lblDetail_Vertices As System.Windows.Controls.Label
    Friend WithEvents lblDetail_BBox As System.Windows.Controls.Label
    Friend WithEvents lblDetail_SurfaceA As System.Windows.Controls.Label
    Friend WithEvents lblDetail_Type As System.Windows.Controls.Label
    Friend WithEvents lblDetail_Vol As System.Windows.Controls.Label
    Friend WithEvents lblDetail_Col As System.Windows.Controls.Label
    Friend WithEvents lblDetail_Op As System.Windows.Controls.Label
    Friend WithEvents lblDetail_View As System.Windows.Controls.Label
    Friend WithEvents lblDetail_Spec As System.Windows.Controls.Label
    Friend WithEvents lblDetail_SpecP As System.Windows.Controls.Label
    Friend WithEvents lblDetail_Emis As System.Windows.Controls.Label
    Friend WithEvents lblDetail_Dif As System.Windows.Controls.Label
    Friend WithEvents lblDetail_Rep As System.Windows.Controls.Label
    Friend WithEvents txtBodyName As System.Windows.Controls.TextBox
    Friend WithEvents txtBodyFeatures As System.Windows.Controls.TextBox
    Friend WithEvents txtBodyEdges As System.Windows.Controls.TextBox
    Friend WithEvents txtBodyVertices As System.Windows.Controls.TextBox
    Friend WithEvents txtBodyBox As System.Windows.Controls.TextBox
    Friend WithEvents txtBodyArea As System.Windows.Controls.TextBox
    Friend WithEvents txtBodyType As System.Windows.Controls.TextBox
    Friend WithEvents txtBodyVol As System.Windows.Controls.TextBox
    Friend WithEvents txtBodyColor As System.Windows.Controls.TextBox
    Friend WithEvents btnBodyColor As System.Windows.Controls.Button
    Friend WithEvents txtBodyOpacity As System.Windows.Controls.TextBox
    Friend WithEvents sldBodyOppacity As System.Windows.Controls.Slider
    Friend WithEvents lstBodyView As System.Windows.Controls.ComboBox
    Friend WithEvents chkBodySpecular As System.Windows.Controls.CheckBox
    Friend WithEvents txtBodySpecular As System.Windows.Controls.TextBox
    Friend WithEvents sldBodySpecular As System.Windows.Controls.Slider
    Friend WithEvents chkBodyEmissive As System.Windows.Controls.CheckBox
    Friend WithEvents chkBodyDiffuse As System.Windows.Controls.CheckBox
    Friend WithEvents lstBodyRepresentation As System.Windows.Controls.ComboBox
    Friend WithEvents StatusWindowScrollBar As System.Windows.Controls.ScrollViewer
    Friend WithEvents BackGroundFill As System.Windows.Shapes.Rectangle
    Friend WithEvents Model3D_Stereo As System.Windows.Media.Media3D.ModelVisual3D
    Friend WithEvents Model3D_Triad As System.Windows.Media.Media3D.ModelVisual3D
    Friend WithEvents Group3D_Triad As System.Windows.Media.Media3D.Model3DGroup
    Friend WithEvents Track3DElement As System.Windows.Controls.Border

End Class
