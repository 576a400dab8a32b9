Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Windows
Imports System.Windows.Media
Imports LogicNP.CryptoLicensing

Public Class windowConfigs
    ''' <summary>
    ''' Working copy of the settings that the dialog edits in place. It must be assigned through
    ''' Settings before the window loads, because LoadValues reads it with no Nothing check.
    ''' UpdateCFG writes back to it when OK is pressed. ColButtons writes picked colours straight
    ''' into it, and a successful UploadAnonymous changes its CFGStatus.
    ''' </summary>
    Private _CFG As modExtSettings.ExternalSettings.SingleFileSettings             'local settings
    ''' <summary>
    ''' Set to True only by btnOK_Click, just before UpdateCFG runs. The caller reads OkPressed
    ''' after the dialog closes to decide whether to keep the edited Settings.
    ''' </summary>
    Private _OkPressed As Boolean                  'flags whether cancel or OK was pressed to close form
    Private _LicenseDesignSet As Boolean           'available to inform main program if a valid design license is present
    Private _LicenseFESet As Boolean
    Private _NeedsReload As Boolean                'set to true when we need to reload form
    ''' <summary>
    ''' When True, both Activ_DEL and Deactiv show a message and return before any license object is
    ''' created.
    ''' </summary>
    Private _DemoOnly As Boolean                   'set if this is just the demo version of InStep

    Private SNCheckLocation As String = "http://www.vendor.example/instep/SN_Check.txt"
    'location of the lookup file to match serial numbers to license codes (if the license keeps messing up)

    Private _lang As moduleLANG.LanguageData               'access to language files

    ''' <summary>
    ''' Raised by ShowActivation when the licensing window reports a positive UserAction. Exposed as
    ''' UpdateLicense.
    ''' </summary>
    Private _updateLic As Boolean = False
    ''' <summary>
    ''' Only ever set to True, by ShowActivation when the licensing window reports UseDemo. Nothing
    ''' in this class clears it again.
    ''' </summary>
    Private _licModeDemo As Boolean = False
    ''' <summary>
    ''' Overwritten on every ShowActivation call with the licensing window's UseFreeMode value, so
    ''' only the most recent activation window counts.
    ''' </summary>
    Private _licModeFree As Boolean = False

    Public AppNum As Single                        'App ID as determined from the license key
    ''' <summary>
    ''' Assigned by the caller. Deactiv treats any value below 1 as having nothing to deactivate and
    ''' stops there.
    ''' </summary>
    Public LicLevelPassed As Integer

    Private _uploadData As String

    ''' <summary>
    ''' Set only when the licensing window returns UserAction -9. This dialog then closes at once,
    ''' and the caller reads ForceShutdown.
    ''' </summary>
    Private _forceShutDown As Boolean = False
    'flags that we need to shut down everything since the activation process seems to want that

    Public Property Settings() As modExtSettings.ExternalSettings.SingleFileSettings
        Get
            Return _CFG
        End Get
        Set(ByVal value As modExtSettings.ExternalSettings.SingleFileSettings)
            _CFG = value
        End Set
    End Property

    Public ReadOnly Property OkPressed() As Boolean
        Get
            Return _OkPressed
        End Get
    End Property

    Public ReadOnly Property NeedsReload As Boolean
        Get
            Return _NeedsReload
        End Get
    End Property

    Public ReadOnly Property DesignLicenseSet() As Boolean
        Get
            Return _LicenseDesignSet
        End Get
    End Property

    Public ReadOnly Property FELicenseSet() As Boolean
        Get
            Return _LicenseFESet
        End Get
    End Property

    Public Property IsDemoVersion() As Boolean
        Get
            Return _DemoOnly
        End Get
        Set(ByVal value As Boolean)
            _DemoOnly = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded runs after the constructor and after the caller has assigned Settings. The controls
    ''' are filled from _CFG first, then UpdateLanguage relabels them.
    ''' </summary>
    Private Sub windowConfigs_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'we do a form load here just so that the language is updated
        LoadValues() 'now load the values into the form

        UpdateLanguage()
    End Sub

    'Constructor function for the configurations dialog
    Public Sub New(ByRef LanguageObject As moduleLANG.LanguageData)

        ' This call is required by the designer.
        InitializeComponent()

        'Load language based on selections
        _lang = LanguageObject

        ' Add any initialization after the InitializeComponent() call.
    End Sub

#Region "Control Buttons"
    ''' <summary>
    ''' The OK flag is raised before the controls are copied into _CFG, so the caller sees OkPressed
    ''' True together with the updated settings.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        _OkPressed = True
        UpdateCFG()
        Me.Close()
    End Sub
    ''' <summary>
    ''' Cancel skips UpdateCFG, so values typed into the controls never reach _CFG. Colours already
    ''' chosen through ColButtons have been written to _CFG regardless.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        _OkPressed = False
        Me.Close()
    End Sub
#End Region

#Region "Update Values"

    ''' <summary>
    ''' Mirrors LoadValues control by control, turning each selection index or text into the string
    ''' or number stored in _CFG. Unparsable or out-of-range input falls back to a fixed default, or
    ''' in some places leaves the earlier value untouched, as noted below.
    ''' </summary>
    Private Sub UpdateCFG()
        Dim n As Integer
        Dim s As Double

        If Me.gen_iconSize.SelectedIndex = 0 Then
            _CFG.IconSize = "small"
        Else
            _CFG.IconSize = "large"
        End If

        ' Non-numeric text and values of zero or less both become "1". For example, "abc" and "-2"
        ' store "1", while "4" stores "4".
        If Integer.TryParse(Me.gen_maxProcs.Text, n) = False Then
            _CFG.MaxProcs = "1"
        Else
            If n > 0 Then
                _CFG.MaxProcs = n.ToString
            Else
                _CFG.MaxProcs = "1"
            End If
        End If

        ' Only index 1 turns the startup check off. Every other index, including -1 for no
        ' selection, stores "auto".
        If Me.gen_errChecking.SelectedIndex = 1 Then
            _CFG.StartupErrWiz = "off"
        Else
            _CFG.StartupErrWiz = "auto"
        End If


        If Me.gen_dispOption.SelectedIndex = 1 Then
            _CFG.DisplayOptions = "Graphics"
        ElseIf Me.gen_dispOption.SelectedIndex = 2 Then
            _CFG.DisplayOptions = "Performance"
        Else
            _CFG.DisplayOptions = "Standard"
        End If

        'Numerics
        If Double.TryParse(Me.fe_minTet.Text, s) = True Then
            ' The text is parsed and re-formatted with the current culture, so "12.50" is stored
            ' as "12.5". Unparsable text stores 10 for the minimum angles and 170 for the maximum
            ' angles below.
            _CFG.minAngleTet = s.ToString
        Else
            _CFG.minAngleTet = "10"
        End If
        If Double.TryParse(Me.fe_minPyr.Text, s) = True Then
            _CFG.minAnglePyr = s.ToString
        Else
            _CFG.minAnglePyr = "10"
        End If
        If Double.TryParse(Me.fe_minPent.Text, s) = True Then
            _CFG.minAnglePent = s.ToString
        Else
            _CFG.minAnglePent = "10"
        End If
        If Double.TryParse(Me.fe_minHex.Text, s) = True Then
            _CFG.minAngleHex = s.ToString
        Else
            _CFG.minAngleHex = "10"
        End If

        If Double.TryParse(Me.fe_maxTet.Text, s) = True Then
            _CFG.maxAngleTet = s.ToString
        Else
            _CFG.maxAngleTet = "170"
        End If
        If Double.TryParse(Me.fe_maxPyr.Text, s) = True Then
            _CFG.maxAnglePyr = s.ToString
        Else
            _CFG.maxAnglePyr = "170"
        End If
        If Double.TryParse(Me.fe_maxPent.Text, s) = True Then
            _CFG.maxAnglePent = s.ToString
        Else
            _CFG.maxAnglePent = "170"
        End If
        If Double.TryParse(Me.fe_maxHex.Text, s) = True Then
            _CFG.maxAngleHex = s.ToString
        Else
            _CFG.maxAngleHex = "170"
        End If


        ' IndexToUnits maps any index outside 0 to 4, including -1 for an empty selection, to
        ' "mm".
        _CFG.DAESaveUnits = IndexToUnits(Me.fio_DAEEUnits.SelectedIndex)
        _CFG.OBJSaveUnits = IndexToUnits(Me.fio_OBJEUnits.SelectedIndex)
        _CFG.OBJLoadUnits = IndexToUnits(Me.fio_OBJIUnits.SelectedIndex)
        _CFG.STLSaveUnits = IndexToUnits(Me.fio_STLEUnits.SelectedIndex)
        _CFG.STLLoadUnits = IndexToUnits(Me.fio_STLIUnits.SelectedIndex)
        _CFG.STPSaveUnits = IndexToUnits(Me.fio_STPEUnits.SelectedIndex)
        _CFG.WorkUnits = IndexToUnits(Me.fio_WorkUnits.SelectedIndex)

        ' Stored as the raw combo index. LoadValues reads back 0 as 0 and any other number as 1.
        _CFG.LoadBehavior = Me.fio_LoadType.SelectedIndex

        If Me.fio_STLType.SelectedIndex = 1 Then
            _CFG.STLSaveType = "binary"
        Else
            _CFG.STLSaveType = "ascii"
        End If

        ' This chain has no Else, so an index outside 0 to 2 leaves the previous OBJImportType in
        ' place.
        If Me.fio_OBJIType.SelectedIndex = 0 Then
            _CFG.OBJImportType = "data"
        ElseIf Me.fio_OBJIType.SelectedIndex = 1 Then
            _CFG.OBJImportType = "datacolor"
        ElseIf Me.fio_OBJIType.SelectedIndex = 2 Then
            _CFG.OBJImportType = "datacolorgroups"
        End If

        If Me.fio_OBJFormat.SelectedIndex = 1 Then
            _CFG.OBJFormat = "rhino"
        Else
            _CFG.OBJFormat = "blender"
        End If


        ' Case Else also catches -1 for no selection and stores "auto".
        Select Case Me.fio_Delimiter.SelectedIndex
            Case 0 : _CFG.Delimiter = "auto" 'as decided by the local machine
            Case 1 : _CFG.Delimiter = "."
            Case 2 : _CFG.Delimiter = ","
            Case Else : _CFG.Delimiter = "auto"
        End Select


        'Degeneracy/overlap
        If Me.fio_MultiFacetCheck.SelectedIndex <> 1 Then
            ' Only index 1 disables the check; every other index, including -1, stores "auto".
            _CFG.CheckOverlaps = "auto"
        Else
            _CFG.CheckOverlaps = "no"
        End If
        If Me.fio_DegeneracyCheck.SelectedIndex <> 1 Then
            _CFG.CheckDegeneracy = "auto"
        Else
            _CFG.CheckDegeneracy = "no"
        End If

        ' Index 0 to 3 is stored as "1,0" to "4,0". For example, index 2 gives "3,0", which
        ' LoadValues turns back into index 3 - 1 = 2. Any other index leaves the stored value
        ' unchanged.
        If Me.fio_CWFType.SelectedIndex >= 0 AndAlso Me.fio_CWFType.SelectedIndex < 4 Then
            _CFG.CWFByteFormat = (Me.fio_CWFType.SelectedIndex + 1).ToString & ",0"
        End If
        ' The default is assigned first so that an index the Select does not list still stores
        ' "unchanged".
        _CFG.VolMeshMidside = "unchanged"
        Select Case Me.fio_MidNodes.SelectedIndex
            Case 0 : _CFG.VolMeshMidside = "unchanged"
            Case 1 : _CFG.VolMeshMidside = "remove"
            Case 2 : _CFG.VolMeshMidside = "add"
        End Select

        ' Same pattern: any unlisted index leaves "none".
        _CFG.SurfMesh = "none"
        Select Case Me.fio_SurfMesh.SelectedIndex
            Case 0 : _CFG.SurfMesh = "none"
            Case 1 : _CFG.SurfMesh = "toSurface"
            Case 2 : _CFG.SurfMesh = "SurfacesOnly"
            Case 3 : _CFG.SurfMesh = "from3D"
        End Select

        ' Only index 0 limits export to valid items; every other index, including -1, stores
        ' "all".
        If Me.fio_ExportValids.SelectedIndex = 0 Then
            _CFG.ExportGoodOnly = "valid"
        Else
            _CFG.ExportGoodOnly = "all"
        End If

        ' Index 0 and any unlisted index both store the default "nas".
        Select Case Me.fio_NasExt.SelectedIndex
            Case 1 : _CFG.NASExt = "bdf"
            Case 2 : _CFG.NASExt = "dat"
            Case Else : _CFG.NASExt = "nas"
        End Select

        Select Case Me.fio_NasFormat.SelectedIndex
            Case 1 : _CFG.NASFormat = "short"
            Case 2 : _CFG.NASFormat = "free"
            Case Else : _CFG.NASFormat = "long"
        End Select

        ' Index 1 selects ASCII; anything else, including -1, stores "binary". Version 1.0 follows
        ' the same rule below.
        Select Case Me.fio_GmshType.SelectedIndex
            Case 1 : _CFG.GmshFormat = "ascii"
            Case Else : _CFG.GmshFormat = "binary"
        End Select

        Select Case Me.fio_GmshVers.SelectedIndex
            Case 1 : _CFG.GmshVers = "1.0"
            Case Else : _CFG.GmshVers = "2.2"
        End Select


        ' This Select has no Case Else, so index -1 keeps whatever SplitTouchingFacets held
        ' before.
        Select Case Me.fio_SplitTouching.SelectedIndex
            Case 0 : _CFG.SplitTouchingFacets = "auto"
            Case 1 : _CFG.SplitTouchingFacets = "no"
            Case 2 : _CFG.SplitTouchingFacets = "zeros"
            Case 3 : _CFG.SplitTouchingFacets = "nudge"
        End Select
        If Me.num_FlipNormals.SelectedIndex = 0 Then
            _CFG.FlipNormalsOfSelBody = "all"
        Else 'only selected body
            _CFG.FlipNormalsOfSelBody = "selected"
        End If


        'NUMERICS
        If Integer.TryParse(Me.num_IRound.Text, n) Then
            ' roundVals changes only when the text parses as an integer. Otherwise the previous
            ' value stays; XAMLRound below behaves the same way.
            _CFG.roundVals = n
        End If
        If Me.num_LrgFE.SelectedIndex = 1 Then
            _CFG.LargeFELoad = True
        Else
            _CFG.LargeFELoad = False
        End If

        If Integer.TryParse(Me.num_XRound.Text, n) Then
            _CFG.XAMLRound = n
        End If

        ' The CType casts throw if a button background is not a SolidColorBrush, and scb.Color
        ' throws if it is Nothing. The Catch then silently skips every later assignment in this
        ' block, including the offset and opacity parses.
        Try
            Dim scb As SolidColorBrush


            scb = CType(Me.ste_colB.Background, SolidColorBrush)
            _CFG.bg3DBottom = scb.Color

            scb = CType(Me.ste_colT.Background, SolidColorBrush)
            _CFG.bg3DTop = scb.Color

            scb = CType(Me.ste_colL.Background, SolidColorBrush)
            _CFG.colL = scb.Color
            scb = CType(Me.ste_colR.Background, SolidColorBrush)
            _CFG.colR = scb.Color

            ' On failure, TryParse writes 0 into its ByRef target. Unlike the angle fields,
            ' unparsable text here stores 0, not the previous value or a default.
            Double.TryParse(Me.ste_offset.Text, _CFG.Offset3D)
            Double.TryParse(Me.ste_opacity.Text, _CFG.OpacityMain)
            Double.TryParse(Me.ste_opacity2.Text, _CFG.OpacityAux)

        Catch ex As Exception
            'do nothing

        End Try

        Try


            ' The mouse box order W, X, Y, Z maps to SensMouse indexes 3, 0, 1, 2, matching
            ' LoadValues. Unparsable text again stores 0.
            Double.TryParse(Me.mot_MW.Text, _CFG.SensMouse(3))
            Double.TryParse(Me.mot_MX.Text, _CFG.SensMouse(0))
            Double.TryParse(Me.mot_MY.Text, _CFG.SensMouse(1))
            Double.TryParse(Me.mot_MZ.Text, _CFG.SensMouse(2))
            ' IsChecked.Value throws if the checkbox state is Nothing. The Catch then skips every
            ' space-sensitivity parse that follows in this block.
            _CFG.UseSpace = Me.mot_SEn.IsChecked.Value
            Double.TryParse(Me.mot_SRx.Text, _CFG.SensSpaceR(0))
            Double.TryParse(Me.mot_SRy.Text, _CFG.SensSpaceR(1))
            Double.TryParse(Me.mot_SRz.Text, _CFG.SensSpaceR(2))
            Double.TryParse(Me.mot_STx.Text, _CFG.SensSpaceT(0))
            Double.TryParse(Me.mot_STy.Text, _CFG.SensSpaceT(1))
            Double.TryParse(Me.mot_STz.Text, _CFG.SensSpaceT(2))

        Catch ex As Exception
            'do nothing

        End Try

        'Lighting
        If Me.lig_Shading.SelectedIndex = 0 Then
            ' Only index 0 stores "flat"; any other index, including -1, stores "gouraud".
            _CFG.ViewType = "flat"
        Else
            _CFG.ViewType = "gouraud"
        End If

        'lights
        Dim sa() As String
        ' The two text boxes are joined, line breaks become commas, and the result is split
        ' wherever an L or l appears. For example, "LA1\r\nLD2\r\n" plus "LP3" becomes
        ' "LA1,LD2,LP3", which splits into "A1,", "D2,", "P3". Any trailing comma stays attached
        ' to its piece, and a lowercase l inside an entry also splits it.
        sa = (Me.lig_basic.Text.Replace(vbCrLf, ",") & Me.lig_adv.Text.Replace(vbCrLf, ",")).Split(New Char() {"l"c, "L"c}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To sa.Length - 1
            ' Split removed the L, so it is put back. The pieces above become "LA1,", "LD2," and
            ' "LP3", which is the form LoadValues sorts by its first two letters.
            sa(i) = "L" & sa(i)
        Next

        ' The whole array is replaced, so light entries that LoadValues did not place in either
        ' box are dropped here.
        _CFG.Lights = sa


    End Sub


#End Region

#Region "Load Values"

    ''' <summary>
    ''' Fills every control from _CFG, so _CFG must already be set. Most string settings are read
    ''' with ToLower or ToUpper and must not be Nothing. Only SplitTouchingFacets is defaulted, and
    ''' only OBJImportType and the motion values are wrapped in Try.
    ''' </summary>
    Private Sub LoadValues()
        Dim n As Integer
        Dim sa As String()
        Dim sa2 As String()

        If _CFG.IconSize = "large" Then
            Me.gen_iconSize.SelectedIndex = 1
        Else
            Me.gen_iconSize.SelectedIndex = 0
        End If

        ' Only parseability is checked when loading. A stored "0" or "-3" is shown as is; the
        ' greater-than-zero rule is applied only by UpdateCFG.
        If Integer.TryParse(_CFG.MaxProcs, n) Then
            Me.gen_maxProcs.Text = n.ToString
        Else
            Me.gen_maxProcs.Text = "1"
        End If

        If _CFG.StartupErrWiz.ToLower = "off" Then
            Me.gen_errChecking.SelectedIndex = 1
        Else
            Me.gen_errChecking.SelectedIndex = 0
        End If

        ' Option Compare Text already makes "=" case-insensitive in this file, so ToLower here
        ' changes nothing about the match. Any unknown value selects index 0, "Standard".
        If _CFG.DisplayOptions.ToLower = "graphics" Then
            Me.gen_dispOption.SelectedIndex = 1
        ElseIf _CFG.DisplayOptions.ToLower = "performance" Then
            Me.gen_dispOption.SelectedIndex = 2
        Else
            Me.gen_dispOption.SelectedIndex = 0
        End If


        'Numerics
        Dim s As Double
        ' Stored text that does not parse shows the default 10 here, and 170 for the maximum
        ' angles below, without changing _CFG.
        If Double.TryParse(_CFG.minAngleTet, s) = True Then
            Me.fe_minTet.Text = s.ToString
        Else
            Me.fe_minTet.Text = "10"
        End If
        If Double.TryParse(_CFG.minAnglePyr, s) = True Then
            Me.fe_minPyr.Text = s.ToString
        Else
            Me.fe_minPyr.Text = "10"
        End If
        If Double.TryParse(_CFG.minAnglePent, s) = True Then
            Me.fe_minPent.Text = s.ToString
        Else
            Me.fe_minPent.Text = "10"
        End If
        If Double.TryParse(_CFG.minAngleHex, s) = True Then
            Me.fe_minHex.Text = s.ToString
        Else
            Me.fe_minHex.Text = "10"
        End If

        If Double.TryParse(_CFG.maxAngleTet, s) = True Then
            Me.fe_maxTet.Text = s.ToString
        Else
            Me.fe_maxTet.Text = "170"
        End If
        If Double.TryParse(_CFG.maxAnglePyr, s) = True Then
            Me.fe_maxPyr.Text = s.ToString
        Else
            Me.fe_maxPyr.Text = "170"
        End If
        If Double.TryParse(_CFG.maxAnglePent, s) = True Then
            Me.fe_maxPent.Text = s.ToString
        Else
            Me.fe_maxPent.Text = "170"
        End If
        If Double.TryParse(_CFG.maxAngleHex, s) = True Then
            Me.fe_maxHex.Text = s.ToString
        Else
            Me.fe_maxHex.Text = "170"
        End If

        ' UnitsToIndex accepts both long and short unit names. Saving then writes only the short
        ' forms, so a stored "inch" becomes "in" after OK.
        Me.fio_DAEEUnits.SelectedIndex = UnitsToIndex(_CFG.DAESaveUnits)
        Me.fio_OBJEUnits.SelectedIndex = UnitsToIndex(_CFG.OBJSaveUnits)
        Me.fio_OBJIUnits.SelectedIndex = UnitsToIndex(_CFG.OBJLoadUnits)
        Me.fio_STLEUnits.SelectedIndex = UnitsToIndex(_CFG.STLSaveUnits)
        Me.fio_STLIUnits.SelectedIndex = UnitsToIndex(_CFG.STLLoadUnits)
        Me.fio_STPEUnits.SelectedIndex = UnitsToIndex(_CFG.STPSaveUnits)
        Me.fio_WorkUnits.SelectedIndex = UnitsToIndex(_CFG.WorkUnits)

        If _CFG.STLSaveType.ToLower = "binary" Then
            Me.fio_STLType.SelectedIndex = 1
        Else
            Me.fio_STLType.SelectedIndex = 0
        End If

        'default to blender format even if we say otherwise
        If _CFG.OBJFormat = "rhino" Then
            ' Because of Option Compare Text, "Rhino" and "RHINO" also select index 1.
            Me.fio_OBJFormat.SelectedIndex = 1
        Else
            Me.fio_OBJFormat.SelectedIndex = 0
        End If

        ' If OBJImportType is Nothing, ToLower throws and the Catch leaves the combo's selection
        ' unchanged. An unknown value also assigns no index.
        Try
            If _CFG.OBJImportType.ToLower = "data" Then
                Me.fio_OBJIType.SelectedIndex = 0
            ElseIf _CFG.OBJImportType.ToLower = "datacolor" Then
                Me.fio_OBJIType.SelectedIndex = 1
            ElseIf _CFG.OBJImportType.ToLower = "datacolorgroups" Then
                Me.fio_OBJIType.SelectedIndex = 2
            End If


        Catch ex As Exception
            'we do not want to crash just for this

        End Try

        ' Any non-zero LoadBehavior selects index 1, so a stored 5 comes back as 1 after OK.
        If _CFG.LoadBehavior = 0 Then
            Me.fio_LoadType.SelectedIndex = 0
        Else
            Me.fio_LoadType.SelectedIndex = 1
        End If

        ' No method is called on the string here, and VB compares Nothing like an empty string, so
        ' a missing Delimiter falls to Case Else and selects index 0.
        Select Case _CFG.Delimiter
            Case "auto" : Me.fio_Delimiter.SelectedIndex = 0
            Case "." : Me.fio_Delimiter.SelectedIndex = 1
            Case "," : Me.fio_Delimiter.SelectedIndex = 2
            Case Else : Me.fio_Delimiter.SelectedIndex = 0
        End Select

        'Degeneracy/overlap
        If _CFG.CheckOverlaps = "no" Then
            ' Only "no" (in any case, under Option Compare Text) selects index 1. Nothing or any
            ' other value selects index 0, like the degeneracy check below.
            Me.fio_MultiFacetCheck.SelectedIndex = 1
        Else
            Me.fio_MultiFacetCheck.SelectedIndex = 0
        End If
        If _CFG.CheckDegeneracy = "no" Then
            Me.fio_DegeneracyCheck.SelectedIndex = 1
        Else
            Me.fio_DegeneracyCheck.SelectedIndex = 0
        End If

        ' The first character is read as a number and reduced by 1, so "3,0" selects index 2.
        ' Values one character long, including "0", select index 1. A non-digit first character
        ' makes CInt throw, and nothing here catches it.
        If _CFG.CWFByteFormat.Length > 1 AndAlso _CFG.CWFByteFormat <> "0" Then
            Me.fio_CWFType.SelectedIndex = CInt(Mid(_CFG.CWFByteFormat, 1, 1)) - 1
        Else
            Me.fio_CWFType.SelectedIndex = 1
        End If
        ' This Select has no Case Else, so an unknown value leaves fio_MidNodes at its prior
        ' selection. The surface-mesh Select below behaves the same way.
        Select Case _CFG.VolMeshMidside.ToLower
            Case "unchanged" : Me.fio_MidNodes.SelectedIndex = 0
            Case "remove" : Me.fio_MidNodes.SelectedIndex = 1
            Case "add" : Me.fio_MidNodes.SelectedIndex = 2
        End Select

        Select Case _CFG.SurfMesh.ToLower
            Case "none" : Me.fio_SurfMesh.SelectedIndex = 0
            Case "tosurface" : Me.fio_SurfMesh.SelectedIndex = 1
            Case "surfacesonly" : Me.fio_SurfMesh.SelectedIndex = 2
            Case "from3d" : Me.fio_SurfMesh.SelectedIndex = 3
        End Select

        If _CFG.ExportGoodOnly = "all" Then
            Me.fio_ExportValids.SelectedIndex = 1
        Else
            Me.fio_ExportValids.SelectedIndex = 0
        End If

        ' Anything other than "bdf" or "dat" selects index 0, the "nas" extension that UpdateCFG
        ' writes back.
        Select Case _CFG.NASExt.ToLower
            Case "bdf" : Me.fio_NasExt.SelectedIndex = 1
            Case "dat" : Me.fio_NasExt.SelectedIndex = 2
            Case Else : Me.fio_NasExt.SelectedIndex = 0
        End Select

        Select Case _CFG.NASFormat.ToLower
            Case "short" : Me.fio_NasFormat.SelectedIndex = 1
            Case "free" : Me.fio_NasFormat.SelectedIndex = 2
            Case Else : Me.fio_NasFormat.SelectedIndex = 0
        End Select

        If _CFG.GmshFormat.ToLower = "ascii" Then
            Me.fio_GmshType.SelectedIndex = 1
        Else
            Me.fio_GmshType.SelectedIndex = 0
        End If

        ' Only the exact text "1.0" selects the older version. Every other value, such as "2.2" or
        ' "1", selects index 0.
        If _CFG.GmshVers.ToUpper = "1.0" Then
            Me.fio_GmshVers.SelectedIndex = 1
        Else
            Me.fio_GmshVers.SelectedIndex = 0
        End If

        ' This is the one place LoadValues writes into _CFG: a missing value is replaced with
        ' "auto" before ToLower is called on it.
        If _CFG.SplitTouchingFacets Is Nothing Then
            _CFG.SplitTouchingFacets = "auto"
        End If
        Select Case _CFG.SplitTouchingFacets.ToLower
            Case "auto" : Me.fio_SplitTouching.SelectedIndex = 0
            Case "no" : Me.fio_SplitTouching.SelectedIndex = 1
            Case "zeros" : Me.fio_SplitTouching.SelectedIndex = 2
            Case "nudge" : Me.fio_SplitTouching.SelectedIndex = 3
            Case Else : Me.fio_SplitTouching.SelectedIndex = 0
        End Select

        ' Only "all" selects index 0. Every other value is treated as selected-body-only.
        If _CFG.FlipNormalsOfSelBody.ToLower = "all" Then
            Me.num_FlipNormals.SelectedIndex = 0

        Else 'only selected body
            Me.num_FlipNormals.SelectedIndex = 1
        End If


        'Numerics
        Me.num_IRound.Text = _CFG.roundVals.ToString
        If _CFG.LargeFELoad = True Then
            Me.num_LrgFE.SelectedIndex = 1
        Else
            Me.num_LrgFE.SelectedIndex = 0
        End If


        Me.num_XRound.Text = _CFG.XAMLRound.ToString

        ' New SolidColorBrush objects are assigned so that the CType casts in UpdateCFG and
        ' ColButtons find solid brushes on these buttons.
        Me.ste_colB.Background = New SolidColorBrush(_CFG.bg3DBottom)
        Me.ste_colT.Background = New SolidColorBrush(_CFG.bg3DTop)
        Me.ste_colL.Background = New SolidColorBrush(_CFG.colL)
        Me.ste_colR.Background = New SolidColorBrush(_CFG.colR)
        Me.ste_offset.Text = _CFG.Offset3D.ToString
        ' The offset and both opacities are pushed into two controls each: the text box read back
        ' by UpdateCFG, and a second control through its Value property.
        Me.Offset3D.Value = _CFG.Offset3D

        Me.ste_opacity.Text = _CFG.OpacityMain.ToString
        Me._Opacity.Value = _CFG.OpacityMain

        Me.ste_opacity2.Text = _CFG.OpacityAux.ToString
        Me.Opacity2.Value = _CFG.OpacityAux

        'Motion

        Try
            ' SensMouse needs at least four entries and SensSpaceR and SensSpaceT at least three
            ' each. A shorter or missing array throws, and the Catch leaves the remaining motion
            ' controls as they were.
            Me.mot_MW.Text = _CFG.SensMouse(3).ToString
            Me.mot_MX.Text = _CFG.SensMouse(0).ToString
            Me.mot_MY.Text = _CFG.SensMouse(1).ToString
            Me.mot_MZ.Text = _CFG.SensMouse(2).ToString
            Me.mot_SEn.IsChecked = _CFG.UseSpace
            Me.mot_SRx.Text = _CFG.SensSpaceR(0).ToString
            Me.mot_SRy.Text = _CFG.SensSpaceR(1).ToString
            Me.mot_SRz.Text = _CFG.SensSpaceR(2).ToString
            Me.mot_STx.Text = _CFG.SensSpaceT(0).ToString
            Me.mot_STy.Text = _CFG.SensSpaceT(1).ToString
            Me.mot_STz.Text = _CFG.SensSpaceT(2).ToString

        Catch ex As Exception
            'do nothing
        End Try
        'Lighting
        If _CFG.ViewType.ToLower <> "flat" Then

            ' Any value other than "flat", in any case, selects Gouraud shading.
            Me.lig_Shading.SelectedIndex = 1
        Else
            Me.lig_Shading.SelectedIndex = 0
        End If

        'lights
        For i As Integer = 0 To _CFG.Lights.Length - 1
            ' Light entries are sorted by their first two letters: LA and LD go to the basic box,
            ' LP and LS to the advanced box. Entries with any other prefix appear in neither box,
            ' so UpdateCFG drops them on OK. Lights must not be Nothing here.
            If Mid(_CFG.Lights(i), 1, 2).ToLower = "la" OrElse Mid(_CFG.Lights(i), 1, 2).ToLower = "ld" Then
                ' Text is appended to whatever the box already holds, with a line break after each
                ' entry. The comma handling below leaves these line breaks alone.
                lig_basic.Text &= _CFG.Lights(i) & vbCrLf
            ElseIf Mid(_CFG.Lights(i), 1, 2).ToLower = "lp" OrElse Mid(_CFG.Lights(i), 1, 2).ToLower = "ls" Then
                lig_adv.Text &= _CFG.Lights(i) & vbCrLf
            End If
        Next
        ' Both boxes are upper-cased. The L split in UpdateCFG accepts either case anyway.
        lig_adv.Text = lig_adv.Text.ToUpper
        lig_basic.Text = lig_basic.Text.ToUpper
        ' Splitting on commas with RemoveEmptyEntries and joining again removes empty fields. For
        ' example, "LA,,1\r\n" becomes "LA,1\r\n"; a leading or trailing comma is dropped the same
        ' way.
        sa = lig_basic.Text.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        lig_basic.Text = ""
        For i As Integer = 0 To sa.Length - 1
            If i > 0 Then
                lig_basic.Text &= ","
            End If
            lig_basic.Text &= sa(i)
        Next
        sa2 = lig_adv.Text.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        lig_adv.Text = ""
        For i As Integer = 0 To sa2.Length - 1
            If i > 0 Then
                lig_adv.Text &= ","
            End If
            lig_adv.Text &= sa2(i)
        Next


    End Sub

    ''' <summary>
    ''' Matching ignores case, and both "inch"/"in" and "foot"/"ft" map to the same index. Unknown
    ''' text gives 0 (mm). A Nothing argument makes ToLower throw.
    ''' </summary>
    Private Function UnitsToIndex(ByVal UnitString As String) As Integer
        UnitsToIndex = 0
        Select Case UnitString.ToLower()
            Case "mm" : UnitsToIndex = 0
            Case "cm" : UnitsToIndex = 1
            Case "m" : UnitsToIndex = 2
            Case "inch" : UnitsToIndex = 3
            Case "in" : UnitsToIndex = 3
            Case "foot" : UnitsToIndex = 4
            Case "ft" : UnitsToIndex = 4
        End Select
    End Function

    ''' <summary>
    ''' This is the inverse of UnitsToIndex using the short names only. Any index outside 0 to 4,
    ''' including -1, returns "mm".
    ''' </summary>
    Private Function IndexToUnits(ByVal Index As Integer) As String
        IndexToUnits = "mm"
        Select Case Index
            Case 0 : IndexToUnits = "mm"
            Case 1 : IndexToUnits = "cm"
            Case 2 : IndexToUnits = "m"
            Case 3 : IndexToUnits = "in"
            Case 4 : IndexToUnits = "ft"
        End Select
    End Function

#End Region

    ''' <summary>
    ''' One handler serves all four colour buttons. It reads the clicked button's current brush,
    ''' opens the colour window seeded with that colour, and on OK updates both the button and the
    ''' matching _CFG colour straight away, without waiting for this dialog's OK.
    ''' </summary>
    Private Sub ColButtons(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ste_colB.Click, ste_colR.Click, ste_colL.Click, ste_colT.Click
        Dim frm As New windowColor
        Dim col As New Color
        Dim scb As New SolidColorBrush

        If sender.Equals(Me.ste_colB) Then
            scb = CType(Me.ste_colB.Background, SolidColorBrush)
        ElseIf sender.Equals(Me.ste_colL) Then
            scb = CType(Me.ste_colL.Background, SolidColorBrush)
        ElseIf sender.Equals(Me.ste_colR) Then
            scb = CType(Me.ste_colR.Background, SolidColorBrush)
        ElseIf sender.Equals(Me.ste_colT) Then
            scb = CType(Me.ste_colT.Background, SolidColorBrush)
        End If
        ' Each background was set as a SolidColorBrush by LoadValues or by this handler, so the
        ' cast yields its colour. A background of any other brush type makes the CType throw.
        col = scb.Color

        frm.btnCol11.Background = New SolidColorBrush(col)
        frm.colDisplay.Fill = New SolidColorBrush(col)
        ' The colour is written as eight hex digits in ARGB order. For example, opaque red (A=255,
        ' R=255, G=0, B=0) gives "FFFF0000".
        frm.txtHTML.Text = col.A.ToString("X2") & col.R.ToString("X2") & col.G.ToString("X2") & col.B.ToString("X2")

        frm.ShowDialog()
        ' If the colour window is cancelled, neither the button nor _CFG changes.
        If frm.OkPressed = True Then
            col = frm.SelectedColor
            scb = New SolidColorBrush(col)
            If sender.Equals(Me.ste_colB) Then
                Me.ste_colB.Background = scb
                _CFG.bg3DBottom = col
            ElseIf sender.Equals(Me.ste_colL) Then
                Me.ste_colL.Background = scb
                _CFG.colL = col
            ElseIf sender.Equals(Me.ste_colR) Then
                Me.ste_colR.Background = scb
                _CFG.colR = col
            ElseIf sender.Equals(Me.ste_colT) Then
                Me.ste_colT.Background = scb
                _CFG.bg3DTop = col
            End If
        End If
    End Sub

    Public ReadOnly Property UpdateLicense() As Boolean
        Get
            Return _updateLic
        End Get
    End Property
    Public ReadOnly Property SwitchToDemo() As Boolean
        Get
            Return _licModeDemo
        End Get
    End Property
    Public ReadOnly Property SwitchToFree() As Boolean
        Get
            Return _licModeFree
        End Get
    End Property
    Public ReadOnly Property ForceShutdown() As Boolean
        Get
            Return _forceShutDown
        End Get
    End Property

#Region "Licensing and Activation"
    ''' <summary>
    ''' Opens the licensing window in activation-only mode and turns its result into this dialog's
    ''' flags. UserAction -9 forces shutdown and returns before the demo and free-mode flags are
    ''' read. A positive value requests a license update, and zero or other negative values leave
    ''' _updateLic as it was.
    ''' </summary>
    Private Sub ShowActivation() Handles btnActivate.Click
        Dim frm As New windowLicensing(_lang)
        Dim a1 As Boolean
        frm.ShowActivationOnly = True
        frm.ShowDialog()
        If frm.UserAction = -9 Then
            _forceShutDown = True
            Me.Close()
            Exit Sub
        ElseIf frm.UserAction > 0 Then
            _updateLic = True
        End If
        a1 = frm.UseDemo
        If a1 = True Then
            _licModeDemo = True
        End If
        a1 = frm.UseFreeMode
        If a1 = True Then
            _licModeFree = True
        Else
            _licModeFree = False
        End If
    End Sub

    ''' <summary>
    ''' Prompts for a key and validates it with a CryptoLicense object. It checks the upgrade
    ''' features against the stored license and collects diagnostics. A record is sent through
    ''' UploadAnonymous, and then the user either gets a failure message with support details or
    ''' sees the key saved.
    ''' </summary>
    Private Sub Activ_DEL()
        Dim s As String
        Dim CryptData As String
        Dim c1 As CryptoLicense
        Dim MQ2 As Boolean = False
        Dim MK2 As Boolean = False

        If _DemoOnly = True Then
            MsgBox(_lang.Translate("No license settings in Demo Mode"), MsgBoxStyle.Information, _lang.Translate("License Not required"))
            Exit Sub
        End If

        s = InputBox("Please cut and paste your License Key into the box", "License Key Activation", "")

        ' InputBox returns an empty string both on Cancel and for empty input, so both end here.
        If s = "" Then
            MessageBox.Show("Ok, some other time then")
            Exit Sub
        End If

        ' Line breaks are stripped so that a key pasted across several lines is joined into one
        ' string.
        s = s.Replace(vbCr, "")
        s = s.Replace(vbLf, "")

        ' Keys of 239 characters or fewer are rejected before any license object is built.
        If s.Length <= 239 Then
            MsgBox(_lang.Translate("Please check License Key entered. There do no appear to be sufficient characters present"), MsgBoxStyle.Critical, _lang.Translate("Key Incomplete"))
            Exit Sub
        End If
        CryptData = "YOUR_VALIDATION_KEY"

        c1 = New CryptoLicense(s, CryptData)
        c1.LicenseServiceURL = "http://licensing.vendor.example/LicenseService/service.asmx"
        ' Storage mode 2 is also used by the later Load calls, so those read the license saved
        ' under the same mode.
        c1.StorageMode = CType(2, LicenseStorageMode)

        Dim fname As String
        ' Finds the first open window whose type name equals that of f and calls its two refresh
        ' methods. This happens before c1.Save further down, so it runs against the license
        ' already stored.
        fname = GetType(f).Name
        Dim objWindow = (From w In Application.Current.Windows.Cast(Of Object)()
                                    Where DirectCast(w, Window).GetType().Name = fname Select w).FirstOrDefault()

        If objWindow IsNot Nothing Then
            CType(objWindow, f).updateLicenseStatus()
            CType(objWindow, f).adjustToolbars()
        End If

        ' A new key with feature 4 is accepted only if the currently stored license has feature 1.
        ' Otherwise the method stops before contacting the server.
        If c1.IsFeaturePresentEx(4) Then
            'we are upgrading
            Dim cTemp As CryptoLicense
            cTemp = New CryptoLicense(CType(2, LicenseStorageMode), CryptData)
            cTemp.Load()
            MQ2 = cTemp.IsFeaturePresentEx(1)
            cTemp = Nothing

            If MQ2 = False Then
                MessageBox.Show("You are trying to upgrade from a license that is not already on this machine.")
                Exit Sub

            End If
        End If

        ' Same rule for feature 5: the stored license must have feature 2.
        If c1.IsFeaturePresentEx(5) Then
            'we are upgrading
            Dim cTemp As CryptoLicense
            cTemp = New CryptoLicense(CType(2, LicenseStorageMode), CryptData)
            cTemp.Load()
            MK2 = cTemp.IsFeaturePresentEx(2)
            cTemp = Nothing

            If MK2 = False Then
                MessageBox.Show("You are trying to upgrade from a license that is not already on this machine.")
                Exit Sub

            End If
        End If


        Dim vdata As String
        Dim ServerFailure As Integer
        Dim PingResult As Exception

        Try 'to get local machine code
            ' Characters in the machine code are substituted in order. For example, "A10I" becomes
            ' "A1@I", then "A!@I", then "A!@$". If reading the code throws, "NULL" is reported
            ' instead.
            vdata = c1.GetLocalMachineCodeAsString
            vdata = vdata.Replace("0", "@")
            vdata = vdata.Replace("1", "!")
            vdata = vdata.Replace("I", "$")
        Catch ex As Exception
            vdata = "NULL"
        End Try

        Try
            ' The license status is reported as its integer value, or -1 if reading it throws.
            ServerFailure = CInt(c1.Status)
        Catch ex As Exception
            ServerFailure = -1
        End Try


        Try
            Try
                ' Any non-Nothing result is treated as unreachable when the failure message is
                ' built, including the exception created here when the ping call itself throws.
                PingResult = c1.PingLicenseService
            Catch ex As Exception
                PingResult = New Exception("InitFail")
            End Try

            ' s cannot be empty here because of the earlier check, so this block runs on every
            ' attempt.
            If s <> "" Then
                Try

                    ' The progress window is owned by this dialog and has its cancel button
                    ' disabled while the server is contacted.
                    Dim temp As New windowStat(_lang, True)
                    temp.ProgressIsIndeterminate = True
                    temp.CancelButtonHeight = 40
                    temp.WindowTitle = "Contacting Server"
                    temp.CancelButtonIsEnabled = False
                    temp.progressStatus.Maximum = 1000
                    temp.Owner = Me
                    temp.Show()
                    ' Invoking at Background priority lets queued UI work finish, so the progress
                    ' window can draw before the synchronous upload blocks the thread.
                    Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub() temp.IncrementValueX1000(False)))
                    Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub() temp.ShowIndeterminate(False)))
                    UploadAnonymous(c1.Status.ToString & "," & s)
                    ' A cancel request is raised before CloseWindow is called on the progress
                    ' window.
                    temp.CancelRequest = True
                    temp.CloseWindow()
                    temp = Nothing
                Catch ex As Exception
                    'not really important
                    vdata = vdata
                End Try

            End If

            ' Any status other than Valid shows the failure message. Only a Valid status saves the
            ' key.
            If c1.Status <> LicenseStatus.Valid Then 'alert the user that Internet use is necessary
                Dim strServ As String = "."
                If PingResult IsNot Nothing Then
                    strServ = ": unable to reach server!"
                End If
                ' The message includes the substituted machine code, the numeric status and the
                ' key length. Choosing Yes opens an e-mail draft with the same details.
                If MsgBox(_lang.Translate("License Activation Failed") & strServ & vbCrLf & _lang.Translate("Please contact", " support@vendor.example ") & _lang.Translate("to activate your license", ".") & vbCrLf & vbCrLf & _lang.Translate("Please provide the following", ":") & vbCrLf & "(Message ID: X" & vdata & "X)" & vbCrLf & "(Fail: @" & ServerFailure.ToString & ";" & s.Length & ")" & vbCrLf & vbCrLf & _lang.Translate("Create email message for Support", "?"), MsgBoxStyle.YesNo, _lang.Translate("Activation Failed")) = MsgBoxResult.Yes Then
                    Dim errr As String
                    errr = ""


                    errr &= "Activation Failure, " & "X" & vdata & "X" & " ; Fail@" & ServerFailure.ToString & ";" & strServ.ToString & "-" & s.Length
                    Try
                        ' The mailto URI is handed to the shell's default mail handler. If none
                        ' can be started, the Catch shows a message instead.
                        Process.Start("mailto:support@vendor.example?subject=license_activation_error&body=" & errr)
                    Catch ex As Exception
                        MsgBox(_lang.Translate("Unable to open email editor"))
                    End Try
                End If
            Else
                MessageBox.Show("Activation was successful.  Thank you for purchasing an InStep license. Please restart the application for the license to take effect")
                ' The key is saved only after the success message is closed, and only for a Valid
                ' status.
                c1.Save()
            End If
        Catch ex As Exception
            'problem accessing the Internet
        End Try

    End Sub
    ''' <summary>
    ''' Returns Nothing on success and returns the Exception on failure, without throwing. It builds
    ''' one comma-separated line of machine and environment details, uploads it over FTP to
    ''' /activate/ as a .log file named from the tuple's second item and the UTC time, and on
    ''' success adjusts _CFG.CFGStatus.
    ''' </summary>
    Private Function UploadAnonymous(ByVal DataPassed As Object) As Object
        Try
            Dim c1 As New CryptoLicense
            ' With no argument, an empty payload and the file prefix "Activate" are used. Any
            ' argument that is not a Tuple(Of String, String) makes the DirectCast throw, and the
            ' outer Catch returns that exception.
            Dim dataPass As New Tuple(Of String, String)("", "Activate")
            If DataPassed IsNot Nothing Then
                dataPass = DirectCast(DataPassed, Tuple(Of String, String))
            End If

            Dim x As String = ""
            x &= System.DateTime.UtcNow.ToUniversalTime().ToString & ","
            x &= CultureInfo.CurrentCulture.EnglishName.ToString & ","
            x &= c1.GetLocalMachineCodeAsString.ToString & ","
            x &= Environment.Is64BitProcess.ToString & ","
            x &= Environment.MachineName.ToString & ","
            x &= Environment.OSVersion.ToString & ","
            x &= Environment.ProcessorCount.ToString & ","
            x &= Environment.SystemPageSize.ToString & ","
            x &= Environment.UserName.ToString & ","
            x &= Environment.Version.ToString
            If DataPassed IsNot Nothing Then
                ' The tuple's first item is appended only when an argument was passed, so the
                ' default tuple adds no extra field.
                x &= "," & dataPass.Item1
            End If

            Try
                Dim webApp As modWeb.IP_Data
                webApp = New modWeb.IP_Data
                ' If the address lookup throws, the field is left out and the upload still goes
                ' ahead.
                Dim ip As String = webApp.GetIPAddress() ' as String
                x &= "," & ip
            Catch ex As Exception
                'no address available
            End Try


            Dim data() As Byte
            data = Nothing
            data = BytesFromText(x)


            Dim TimeZoneInfo As TimeZone = System.TimeZone.CurrentTimeZone
            Dim DateRecv As DateTime
            Dim LocalTime As DateTime

            DateRecv = DateTime.Now
            ' The file name stamp is the UTC time as yyyyMMddHHmmss, with each part zero-padded.
            ' Two uploads with the same prefix in the same second produce the same name.
            LocalTime = TimeZoneInfo.ToUniversalTime(DateRecv)
            Dim z1 As String = LocalTime.ToString

            Dim ftpAddress As String = "ftp://ftp.vendor.example"
            z1 = Format(LocalTime.Year, "0000")
            z1 &= Format(LocalTime.Month, "00")
            z1 &= Format(LocalTime.Day, "00")
            z1 &= Format(LocalTime.Hour, "00")
            z1 &= Format(LocalTime.Minute, "00")
            z1 &= Format(LocalTime.Second, "00")

            z1 = dataPass.Item2 & "_" & z1

            Dim request As FtpWebRequest
            Dim ftpStream As Stream = Nothing
            Try
                Try
                    ' The ftp scheme makes WebRequest.Create return an FtpWebRequest, so the cast
                    ' holds for this address.
                    request = CType(WebRequest.Create(ftpAddress + "/activate/" + z1 + ".log"), FtpWebRequest)
                Catch ex As Exception
                    'how do we even get to this problem?
                    Return (ex)
                End Try


                request.Method = WebRequestMethods.Ftp.UploadFile


                'Server and user authentication

                request.Credentials = New NetworkCredential("FTP_USER", "FTP_PASSWORD")
                ' Explicit TLS, passive mode and binary transfer are all requested before the
                ' request stream is opened.
                request.EnableSsl = True

                request.UsePassive = True
                request.UseBinary = True

                ' Opening the stream starts the upload. All bytes are written in one call, and
                ' closing the stream completes the transfer.
                ftpStream = request.GetRequestStream()
                ftpStream.Write(data, 0, data.Length)
                ftpStream.Close()
            Catch ex As Exception
                Return (ex)
            End Try
            Try
                If ftpStream IsNot Nothing Then
                    ftpStream.Dispose()
                End If
            Catch ex As Exception
                'do nothing
            End Try
            request = Nothing
            ' This runs only after a successful upload: status "3" becomes "1" and "2" becomes
            ' "0". Any other value is left alone.
            If _CFG.CFGStatus = "3" Then
                _CFG.CFGStatus = "1"
            ElseIf _CFG.CFGStatus = "2" Then
                _CFG.CFGStatus = "0"
            End If
        Catch ex As Exception
            Return (ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Produces one byte per character, from the character's Asc code masked to its low eight bits.
    ''' For example, "A" gives 65. An empty string gives an empty array because the loop does not
    ''' run. The argument is not modified despite being ByRef.
    ''' </summary>
    Private Function BytesFromText(ByRef Str As String) As Byte()
        Dim ret(Str.Length - 1) As Byte
        Dim i As Integer

        For i = 1 To Str.Length
            ret(i - 1) = CByte(Asc(Mid(Str, i, 1)) And &HFF)
        Next
        BytesFromText = ret
    End Function

    ''' <summary>
    ''' Refuses in demo mode or when LicLevelPassed is below 1. After confirmation it deactivates
    ''' the stored license both remotely and locally, reports the result through UploadAnonymous
    ''' with up to five attempts, and offers an e-mail draft if every attempt fails.
    ''' </summary>
    Private Sub Deactiv() Handles btnDeactivate.Click
        If _DemoOnly = True Then
            MsgBox(_lang.Translate("No license settings in Demo Mode"), MsgBoxStyle.Information, _lang.Translate("License Not required"))
            Exit Sub
        End If

        If Me.LicLevelPassed < 1 Then 'if we are not activated, do not bother
            MsgBox(_lang.Translate("No license to deactivate"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        If MsgBox(_lang.Translate("You need to deactivate before you can use your license on another machine", ".") & vbCrLf & _lang.Translate("Deactivation of this key can take up to three business days", ".") & vbCrLf & _lang.Translate("Are you sure you want to deactivate?" & vbCrLf & "Once you deactivate, the request will be reviewed and the license key released for re-use", "."), MsgBoxStyle.YesNo, _lang.Translate("Confirm Deactivation")) = MsgBoxResult.Yes Then
            Dim c1 As New CryptoLicense

            Dim CryptData As String
            CryptData = "YOUR_VALIDATION_KEY"

            c1.ValidationKey = CryptData
            c1.StorageMode = CType(2, LicenseStorageMode)

            Dim vresult As String
            Dim vresult2 As String
            Dim OncR_FAIL As Boolean

            ' Loads the license stored under storage mode 2, the same mode Activ_DEL saves with.
            c1.Load()


            Try
                vresult = ""
                vresult2 = ""
                OncR_FAIL = False
                Try
                    vresult = c1.Deactivate
                    vresult2 = c1.DeactivateLocally

                    ' OncR_FAIL is True only when both Deactivate and DeactivateLocally returned
                    ' without throwing. It is one of the conditions for the success message below.
                    OncR_FAIL = True
                Catch ex As Exception
                    OncR_FAIL = False
                End Try
                ' The first attempt sends the machine code, the local deactivation result and the
                ' license user data under the prefix "Deactivate".
                Dim data As New Tuple(Of String, String)("X" & c1.MachineCodeAsString & "X;" & vresult2 & "|" & c1.UserData, "Deactivate")

                Dim dataOK As Boolean = False
                Dim er As Exception = Nothing
                Dim dc As Integer = 0
                While dc < 5
                    'let's loop up to 5 times
                    If dc > 0 Then
                        ' Retries send an empty payload under "Deactivate1" to "Deactivate4". This
                        ' gives each attempt its own file name even within the same second.
                        data = New Tuple(Of String, String)("", "Deactivate" & dc.ToString)
                    End If

                    er = TryCast(UploadAnonymous(data), Exception)
                    ' A returned exception with an empty message also counts as success.
                    If er Is Nothing OrElse er.Message = "" Then
                        dataOK = True
                        Exit While
                    Else
                        dc += 1
                    End If
                End While


                If dataOK = False Then
                    Dim s2 As String
                    If er IsNot Nothing Then
                        s2 = er.Message
                    Else
                        s2 = ""
                    End If
                    ' Certain substrings are removed from the last exception message, and the rest
                    ' is lower-cased, before it is shown and placed in the e-mail.
                    s2 = s2.Replace("'ftp.vendor.example'", "")
                    s2 = s2.Replace("vendor", "")
                    s2 = s2.Replace("exavault", "")
                    s2 = s2.Replace("password", "")
                    s2 = s2.Replace("InStep", "")
                    s2 = s2.ToLower
                    If MsgBox(_lang.Translate("Unable to submit request", ":") & s2 & vbCrLf & _lang.Translate("Please manually submit a request", ".") & vbCrLf & _lang.Translate("Generate email", "?"), MsgBoxStyle.YesNo, _lang.Translate("Error Submitting Request")) = MsgBoxResult.Yes Then
                        Dim errr As String
                        errr = ""


                        Dim ud() As String
                        ReDim ud(3)
                        Try
                            ' UserData is split on both '#' and '='. For example, "a=b#c=d" gives
                            ' {"a","b","c","d"} and ud(3) = "d". Fewer than four pieces give
                            ' "Null" placeholders, and a throw (such as Nothing UserData) gives
                            ' "Nil".
                            ud = c1.UserData.Split(New Char() {"#"c, "="c}, StringSplitOptions.RemoveEmptyEntries)
                            If ud.Length < 4 Then
                                ud = {"Null", "Null", "Null", "Null"}
                            End If
                        Catch ex As Exception
                            ud = {"Nil", "Nil", "Nil", "Nil"}
                        End Try

                        ' Spaces are removed from the message text before it goes into the e-mail
                        ' body.
                        errr &= "Deactivation_Failure_" & "X" & c1.MachineCodeAsString & "X" & "_" & ud(3) & "_" & s2.Replace(" ", "")
                        Try
                            Process.Start("mailto:support@vendor.example?subject=license_deactivation_error&body=" & errr)
                        Catch ex As Exception
                            MsgBox(_lang.Translate("Unable to open email editor"))
                        End Try
                    End If
                End If

                ' A result is shown only if both deactivation calls completed and at least one
                ' returned text. The title adds "Request submitted" only when an upload succeeded.
                If OncR_FAIL = True AndAlso (vresult <> "" Or vresult2 <> "") Then
                    If dataOK = True Then
                        MessageBox.Show(vresult2, _lang.Translate("Local deactivation was successful", ".") + _lang.Translate("Request submitted", "."), MessageBoxButton.OK)
                    Else
                        MessageBox.Show(vresult2, _lang.Translate("Local deactivation was successful", "."), MessageBoxButton.OK)
                    End If

                    ' Same lookup as in Activ_DEL: the open window of type f is refreshed after
                    ' local deactivation.
                    Dim fname As String
                    fname = GetType(f).Name
                    Dim objWindow = (From w In Application.Current.Windows.Cast(Of Object)()
                                     Where DirectCast(w, Window).GetType().Name = fname Select w).FirstOrDefault()

                    If objWindow IsNot Nothing Then
                        CType(objWindow, f).updateLicenseStatus()
                        CType(objWindow, f).adjustToolbars()
                    End If

                End If
            Catch ex As Exception
                ' Any other failure in this block, including the upload loop and the e-mail steps,
                ' ends up in this message.
                MsgBox(_lang.Translate("Internal Error", ":") & ex.Message & vbCrLf & _lang.Translate("Please report to", " ") & "support@vendor.example")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uploads raw bytes to the FTP root as ERR plus the UTC yyyyMMddHHmmss stamp with ".log"
    ''' added, or under FileName if one is given. Failures while writing are passed on to the
    ''' caller.
    ''' </summary>
    Private Sub SendData(ByVal Data() As Byte, Optional ByVal FileName As String = "")


        Dim TimeZoneInfo As TimeZone = System.TimeZone.CurrentTimeZone
        Dim DateRecv As DateTime
        Dim LocalTime As DateTime

        DateRecv = DateTime.Now
        LocalTime = TimeZoneInfo.ToUniversalTime(DateRecv)
        Dim z1 As String = LocalTime.ToString

        Dim ftpAddress As String = "ftp://ftp.vendor.example"
        z1 = Format(LocalTime.Year, "0000")
        z1 &= Format(LocalTime.Month, "00")
        z1 &= Format(LocalTime.Day, "00")
        z1 &= Format(LocalTime.Hour, "00")
        z1 &= Format(LocalTime.Minute, "00")
        z1 &= Format(LocalTime.Second, "00")

        z1 = "ERR" & z1
        If FileName <> "" Then
            ' Spaces, colons and commas become underscores. For example, "Crash: 1, 2" becomes
            ' "Crash__1__2". Slashes are replaced only in the combined name below.
            FileName = FileName.Replace(" ", "_")
            FileName = FileName.Replace(":", "_")
            FileName = FileName.Replace(",", "_")
            ' A given FileName replaces the whole name, including the ERR prefix and the time
            ' stamp.
            z1 = FileName
        End If
        z1 = z1.Replace(" ", "_")
        z1 = z1.Replace(":", "_")
        z1 = z1.Replace(",", "_")
        z1 = z1.Replace("/", "_")
        Dim request As FtpWebRequest = CType(WebRequest.Create(ftpAddress + "/" + z1 + ".log"), FtpWebRequest)

        'Server and user authentication

        request.Credentials = New NetworkCredential("FTP_USER", "FTP_PASSWORD")

        request.Method = WebRequestMethods.Ftp.UploadFile
        request.EnableSsl = True


        request.UseBinary = True


        Dim ftpStream As Stream
        Try
            ftpStream = request.GetRequestStream()
            ftpStream.Write(Data, 0, Data.Length)
        Catch ex As Exception
            ' When opening or writing the stream fails, the exception goes to the caller, so the
            ' Close and Dispose below run only after a successful write.
            Throw (ex)
        End Try
        ftpStream.Close()
        ftpStream.Dispose()

        request = Nothing
    End Sub

    ''' <summary>
    ''' UTF-8 differs from BytesFromText for characters outside ASCII. For example, "é" becomes the
    ''' two bytes C3 A9 here, but a single byte in BytesFromText.
    ''' </summary>
    Public Shared Function StrToByteArray(ByVal str As String) As Byte()
        Return New System.Text.UTF8Encoding().GetBytes(str)
    End Function

#End Region

#Region "Language Functions"

    ''' <summary>
    ''' Called from the Loaded handler after LoadValues. Each listed button, expander and label is
    ''' passed to one LanguageEquivalent built from the language object given to the constructor. A
    ''' control not listed here is never passed to it.
    ''' </summary>
    Private Sub UpdateLanguage()
        Dim _langEq As New moduleLANG.LanguageEquivalent(_lang)
        _langEq.Equivalent(Me.btnActivate)
        _langEq.Equivalent(Me.btnCancel)
        _langEq.Equivalent(Me.btnDeactivate)
        _langEq.Equivalent(Me.btnOK)
        _langEq.Equivalent(Me.expander_General)
        _langEq.Equivalent(Me.expander_FE)
        _langEq.Equivalent(Me.expander_File)
        _langEq.Equivalent(Me.expander_lic)
        _langEq.Equivalent(Me.expander_light)
        _langEq.Equivalent(Me.expander_motion)
        _langEq.Equivalent(Me.expander_Numerics)

        _langEq.Equivalent(Me.lbl1)
        _langEq.Equivalent(Me.lbl2)
        _langEq.Equivalent(Me.lbl3)
        _langEq.Equivalent(Me.lbl3_2)
        _langEq.Equivalent(Me.lbl4)
        _langEq.Equivalent(Me.lbl5)
        _langEq.Equivalent(Me.lbl6)
        _langEq.Equivalent(Me.lbl7)
        _langEq.Equivalent(Me.lbl8)
        _langEq.Equivalent(Me.lbl9)
        _langEq.Equivalent(Me.lbl10)

        _langEq.Equivalent(Me.lbl11)
        _langEq.Equivalent(Me.lbl12)
        _langEq.Equivalent(Me.lbl13)
        _langEq.Equivalent(Me.lbl14)
        _langEq.Equivalent(Me.lbl14b)
        _langEq.Equivalent(Me.lbl15)
        _langEq.Equivalent(Me.lbl16)
        _langEq.Equivalent(Me.lbl17)
        _langEq.Equivalent(Me.lbl17b)
        _langEq.Equivalent(Me.lbl18)
        _langEq.Equivalent(Me.lbl19)

        _langEq.Equivalent(Me.lbl20)
        _langEq.Equivalent(Me.lbl21)
        _langEq.Equivalent(Me.lbl22)
        _langEq.Equivalent(Me.lbl23)
        _langEq.Equivalent(Me.lbl24)
        _langEq.Equivalent(Me.lbl25)
        _langEq.Equivalent(Me.lbl26)
        _langEq.Equivalent(Me.lbl27)
        _langEq.Equivalent(Me.lbl28)
        _langEq.Equivalent(Me.lbl29)
        _langEq.Equivalent(Me.lbl30)

        _langEq.Equivalent(Me.lbl31)
        _langEq.Equivalent(Me.lbl32)
        _langEq.Equivalent(Me.lbl33)
        _langEq.Equivalent(Me.lbl34)
        _langEq.Equivalent(Me.lbl35)
        _langEq.Equivalent(Me.lbl36)
        _langEq.Equivalent(Me.lbl37)
        _langEq.Equivalent(Me.lbl38)
        _langEq.Equivalent(Me.lbl39)
        _langEq.Equivalent(Me.lbl40)
    End Sub

#End Region

End Class
