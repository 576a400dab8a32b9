Option Compare Text

Imports LogicNP

''' <summary>
''' Serves only as a container for ExternalSettings. Types declared in a VB module are promoted to
''' the enclosing namespace, so callers can name the class without the module prefix.
''' </summary>
Public Module modExtSettings

    ''' <summary>
    ''' Holds all preferences in memory and maps them to a flat "key=value" file at ExternalFile.
    ''' Each getter supplies a fallback while its field is unset (Nothing, or zero for numbers and
    ''' colours), and it stores that fallback in the field. SetDefaultValues assigns its own full
    ''' set independently of those fallbacks.
    ''' </summary>
    Public Class ExternalSettings

#Region "Properties"
    ''' <summary>
    ''' Value-type snapshot of every setting, used with FullSettings to read or replace them in one
    ''' step. Its field names differ from both the property names and the file keys.
    ''' </summary>
    Public Structure SingleFileSettings


        ''' <summary>
        ''' Numeric-looking settings such as the face angles and MaxProcs are kept as strings here,
        ''' as they are in the properties. Taking or applying a snapshot therefore never parses
        ''' them, and any text, valid or not, passes through unchanged.
        ''' </summary>
        Public IconSize As String
        Public MaxProcs As String
        Public LastCheck As String
        Public CFGVersion As String
        Public CFGStatus As String
        Public Positions As String
        Public StartsBeforeCheckForUpdate As String
        Public DisplayOptions As String
        Public FixerSelMode As String
        Public StartupErrWiz As String
        Public ImportUnitInfo As String
        Public showTools As String

        Public STLSaveType As String
        Public STLLoadUnits As String
        Public STLSaveUnits As String

        Public OBJLoadUnits As String
        Public OBJImportType As String
        Public OBJSaveUnits As String
        Public OBJFormat As String

        Public WorkUnits As String

        Public STPSaveUnits As String
        Public DAESaveUnits As String

        Public VolMeshMidside As String
        Public SurfMesh As String

        ''' <summary>
        ''' LoadBehavior, roundVals, XAMLRound and the Booleans are plain values, so a new
        ''' SingleFileSettings carries 0 and False for them. Their properties have no fallback and
        ''' accept those values as real settings.
        ''' </summary>
        Public LoadBehavior As Integer

        Public Delimiter As String
        Public CheckOverlaps As String
        Public SplitTouchingFacets As String
        Public CheckDegeneracy As String
        Public FlipNormalsOfSelBody As String
        Public ExportGoodOnly As String


        Public NASFormat As String
        Public NASExt As String

        Public GmshFormat As String
        Public GmshVers As String
        Public GeoNodeCheck As String
        Public CWFByteFormat As String


        Public minAngleTet As String
        Public minAnglePyr As String
        Public minAnglePent As String
        Public minAngleHex As String
        Public maxAngleTet As String
        Public maxAnglePyr As String
        Public maxAnglePent As String
        Public maxAngleHex As String

        Public roundVals As Integer
        Public XAMLRound As Integer
        Public LargeFELoad As Boolean

        Public KeyDesign As String
        Public KeyFE As String
        Public KeyWeb As String

        ''' <summary>
        ''' The arrays are read in the slot order the properties use: mouse X, Y, Z, wheel in four
        ''' slots, and spaceball X, Y, Z in three. If a shorter array comes in through FullSettings,
        ''' the matching getter or setter raises an index error when it reaches a missing slot.
        ''' </summary>
        Public SensMouse As Double()
        Public SensSpaceR As Double()
        Public SensSpaceT As Double()
        Public UseSpace As Boolean

        ''' <summary>
        ''' Colour members of a new structure are all-zero ARGB values. After a FullSettings
        ''' assignment, the colour getters treat them as unset and replace them with their fallbacks
        ''' on the next read.
        ''' </summary>
        Public bg2DTop As System.Windows.Media.Color
        Public bg2DBottom As System.Windows.Media.Color
        Public bg3DTop As System.Windows.Media.Color
        Public bg3DBottom As System.Windows.Media.Color

        Public colR As System.Windows.Media.Color
        Public colL As System.Windows.Media.Color
        ''' <summary>
        ''' Offset3D and the two opacities have no getter fallback, so a 0 taken from a fresh
        ''' structure stays 0 and is saved as "0".
        ''' </summary>
        Public Offset3D As Double
        Public OpacityMain As Double
        Public OpacityAux As Double
        Public ViewType As String
        Public FOV As Single
        ''' <summary>
        ''' Each entry is one light in the same text form the Lights file key carries. The Lights
        ''' getter rebuilds its five-entry fallback only when the array itself is Nothing.
        ''' </summary>
        Public Lights As String()
    End Structure

        ''' <summary>
        ''' Backing fields start as Nothing, 0, False or all-zero colours, except the sensitivity
        ''' arrays, which are created by their declarations. The constructor fills the fields
        ''' through SetDefaultValues before loading or saving the file.
        ''' </summary>
        Private _IconSize As String
        Private _maxProcs As String
        Private _showTools As String
        Private _startupErrW As String
        Private _importUnitInfo As String
        Private _lastCheck As String
        Private _cfgVersion As String
        Private _cfgStatus As String
        Private _startsbeforeupdatecheck As String
        Private _displayOptions As String
        Private _fixerSelMode As String
        Private _Positions As String

        Private _STLSaveType As String
        Private _STLLoadUnits As String
        Private _STLSaveUnits As String

        Private _OBJLoadUnits As String
        Private _OBJImportType As String
        Private _OBJSaveUnits As String

        Private _WorkUnits As String

        Private _STPSaveUnits As String
        Private _DAESaveUnits As String

        Private _VolMeshMidside As String
        Private _SurfMesh As String
        Private _OBJFormat As String

        Private _LoadBehavior As Integer

        Private _Delimiter As String
        Private _CheckOverlaps As String
        Private _CheckDegeneracy As String
        ''' <summary>
        ''' _CheckPierced has no member in SingleFileSettings. Only the CheckPierced property,
        ''' SetDefaultValues and the Check_PiercedFacets_OnLoad key can change it.
        ''' </summary>
        Private _CheckPierced As String
        Private _FlipNormalsOfSelBody As String
        Private _ExportGoodOnly As String

        Private _NASFormat As String
        Private _NASExt As String

        Private _GmshFormat As String
        Private _GmshVers As String
        Private _GeoNodeCheck As String
        Private _SplitTouchingFacets As String
        Private _CWFByteFormat As String

        Private _minAngleTet As String
        Private _maxAngleTet As String
        Private _minAnglePyr As String
        Private _maxAnglePyr As String
        Private _minAnglePent As String
        Private _maxAnglePent As String
        Private _minAngleHex As String
        Private _maxAngleHex As String

        Private _roundVals As Integer
        Private _XAMLRound As Integer
        Private _LargeFELoad As Boolean

        Private _KeyDesign As String
        Private _KeyFE As String
        Private _KeyWeb As String

        ''' <summary>
        ''' Four slots, indices 0 to 3, hold mouse X, Y, Z and wheel sensitivity. The declaration
        ''' creates the array zero-filled, so the first read of each slot returns 1.
        ''' </summary>
        Private _SensMouse(3) As Double
        ''' <summary>
        ''' Three slots each, indices 0 to 2, hold spaceball rotation (R) and translation (T)
        ''' sensitivity for X, Y and Z.
        ''' </summary>
        Private _SensSpaceR(2) As Double
        Private _SensSpaceT(2) As Double
        Private _UseSpace As Boolean

        Private _bg2DTop As System.Windows.Media.Color
        Private _bg2DBottom As System.Windows.Media.Color
        Private _bg3DTop As System.Windows.Media.Color
        Private _bg3DBottom As System.Windows.Media.Color

        Private _colR As System.Windows.Media.Color
        Private _colL As System.Windows.Media.Color
        Private _3DOffset As Double
        Private _Opacity As Double
        Private _Opacity2 As Double
        Private _ViewType As String
        Private _FOV As Single
        ''' <summary>
        ''' _Lights has no initializer. It stays Nothing until the Lights getter, SetDefaultValues
        ''' or a loaded Lights key assigns it.
        ''' </summary>
        Private _Lights As String()


#Region "Public-Imp"

        ''' <summary>
        ''' To change several values at once, take a snapshot, edit it, then assign it back. Getter
        ''' and setter both work on the fields directly, so a round trip leaves unset fields unset.
        ''' No property setter runs either: a snapshot holding "MM" as a unit stores "MM", not "mm".
        ''' </summary>
        Public Property FullSettings() As SingleFileSettings
            Get
                ' Built from the fields, not the properties, so values that are still Nothing stay
                ' Nothing and no getter fallbacks apply. The arrays go in by reference: changing
                ' SensMouse or Lights in the returned copy changes this instance too.
                ' StartsBeforeCheckForUpdate and showTools are not filled and keep their structure
                ' defaults.
                Return New SingleFileSettings With {.IconSize = _IconSize,
                                                    .MaxProcs = _maxProcs,
                                                    .StartupErrWiz = _startupErrW,
                                                    .ImportUnitInfo = _importUnitInfo,
                                                    .LastCheck = _lastCheck,
                                                    .CFGVersion = _cfgVersion,
                                                    .CFGStatus = _cfgStatus,
                                                    .DisplayOptions = _displayOptions,
                                                    .FixerSelMode = _fixerSelMode,
                                                    .Positions = _Positions,
                                                    .minAngleHex = _minAngleHex,
                                                    .minAnglePent = _minAnglePent,
                                                    .minAnglePyr = _minAnglePyr,
                                                    .minAngleTet = _minAngleTet,
                                                    .maxAngleHex = _maxAngleHex,
                                                    .maxAnglePent = _maxAnglePent,
                                                    .maxAnglePyr = _maxAnglePyr,
                                                    .maxAngleTet = _maxAngleTet,
                                                    .LoadBehavior = _LoadBehavior,
                                                    .STLSaveType = _STLSaveType,
                                                    .STLLoadUnits = _STLLoadUnits,
                                                    .STLSaveUnits = _STLSaveUnits,
                                                    .OBJLoadUnits = _OBJLoadUnits,
                                                    .OBJImportType = _OBJImportType,
                                                    .OBJSaveUnits = _OBJSaveUnits,
                                                    .OBJFormat = _OBJFormat,
                                                    .WorkUnits = _WorkUnits,
                                                    .STPSaveUnits = _STPSaveUnits,
                                                    .DAESaveUnits = _DAESaveUnits,
                                                    .VolMeshMidside = _VolMeshMidside,
                                                    .SurfMesh = _SurfMesh,
                                                    .Delimiter = _Delimiter,
                                                    .CheckOverlaps = _CheckOverlaps,
                                                    .CheckDegeneracy = _CheckDegeneracy,
                                                    .FlipNormalsOfSelBody = _FlipNormalsOfSelBody,
                                                    .ExportGoodOnly = _ExportGoodOnly,
                                                    .NASFormat = _NASFormat,
                                                    .NASExt = _NASExt,
                                                    .GmshFormat = _GmshFormat,
                                                    .GmshVers = _GmshVers,
                                                    .GeoNodeCheck = _GeoNodeCheck,
                                                    .SplitTouchingFacets = _SplitTouchingFacets,
                                                    .CWFByteFormat = _CWFByteFormat,
                                                    .roundVals = _roundVals,
                                                    .XAMLRound = _XAMLRound,
                                                    .LargeFELoad = _LargeFELoad,
                                                    .KeyDesign = _KeyDesign,
                                                    .KeyFE = _KeyFE,
                                                    .KeyWeb = _KeyWeb,
                                                    .SensMouse = _SensMouse,
                                                    .SensSpaceR = _SensSpaceR,
                                                    .SensSpaceT = _SensSpaceT,
                                                    .UseSpace = _UseSpace,
                                                    .bg2DTop = _bg2DTop,
                                                    .bg2DBottom = _bg2DBottom,
                                                    .bg3DTop = _bg3DTop,
                                                    .bg3DBottom = _bg3DBottom,
                                                    .colR = _colR,
                                                    .colL = _colL,
                                                    .Offset3D = _3DOffset,
                                                    .OpacityMain = _Opacity,
                                                    .OpacityAux = _Opacity2,
                                                    .FOV = _FOV,
                                                    .Lights = _Lights,
                                                    .ViewType = _ViewType}
            End Get
            Set(value As SingleFileSettings)
                ' The structure arrives by value. A later edit to the caller's copy does not reach
                ' this instance, except through the shared arrays.
                With value

                    ' The setter leaves ConfigVersion, StartupsBeforeCheckForUpdate, showTools and
                    ' CheckPierced unchanged. The arrays are taken by reference and not copied.
                    _IconSize = .IconSize
                    ' MaxProcs is stored as given. Nothing here checks that it is a number or
                    ' within the processor count.
                    _maxProcs = .MaxProcs
                    _startupErrW = .StartupErrWiz
                    _importUnitInfo = .ImportUnitInfo
                    _lastCheck = .LastCheck
                    _cfgStatus = .CFGStatus
                    _displayOptions = .DisplayOptions
                    _fixerSelMode = .FixerSelMode
                    _Positions = .Positions
                    _minAngleHex = .minAngleHex
                    _minAnglePent = .minAnglePent
                    _minAnglePyr = .minAnglePyr
                    _minAngleTet = .minAngleTet
                    _maxAngleHex = .maxAngleHex
                    _maxAnglePent = .maxAnglePent
                    _maxAnglePyr = .maxAnglePyr
                    _maxAngleTet = .maxAngleTet


                    _LoadBehavior = .LoadBehavior
                    _STLSaveType = .STLSaveType
                    _STLLoadUnits = .STLLoadUnits
                    _STLSaveUnits = .STLSaveUnits
                    _OBJLoadUnits = .OBJLoadUnits
                    _OBJImportType = .OBJImportType
                    _OBJSaveUnits = .OBJSaveUnits
                    _OBJFormat = .OBJFormat

                    _WorkUnits = .WorkUnits

                    _STPSaveUnits = .STPSaveUnits
                    _DAESaveUnits = .DAESaveUnits

                    _VolMeshMidside = .VolMeshMidside
                    _SurfMesh = .SurfMesh

                    _Delimiter = .Delimiter
                    _CheckOverlaps = .CheckOverlaps
                    _CheckDegeneracy = .CheckDegeneracy
                    _FlipNormalsOfSelBody = .FlipNormalsOfSelBody
                    _ExportGoodOnly = .ExportGoodOnly


                    _NASFormat = .NASFormat
                    _NASExt = .NASExt


                    _GmshFormat = .GmshFormat
                    _GmshVers = .GmshVers
                    _GeoNodeCheck = .GeoNodeCheck
                    _SplitTouchingFacets = .SplitTouchingFacets

                    _CWFByteFormat = .CWFByteFormat


                    _roundVals = .roundVals
                    _XAMLRound = .XAMLRound

                    _LargeFELoad = .LargeFELoad


                    _KeyDesign = .KeyDesign
                    _KeyFE = .KeyFE
                    _KeyWeb = .KeyWeb


                    _SensMouse = .SensMouse
                    _SensSpaceR = .SensSpaceR
                    _SensSpaceT = .SensSpaceT
                    _UseSpace = .UseSpace


                    _bg2DTop = .bg2DTop
                    _bg2DBottom = .bg2DBottom
                    _bg3DTop = .bg3DTop
                    _bg3DBottom = .bg3DBottom

                    _colR = .colR
                    _colL = .colL

                    _3DOffset = .Offset3D
                    _Opacity = .OpacityMain
                    _Opacity2 = .OpacityAux

                    _FOV = .FOV
                    ' Assigning Nothing makes the next Lights read rebuild the five default
                    ' entries. An empty array is kept as it is: GetValues then writes an empty
                    ' Lights value, which LoadFromFile skips on the next load, so the defaults
                    ' return.
                    _Lights = .Lights
                    _ViewType = .ViewType

                End With

            End Set
        End Property

        ''' <summary>
        ''' The string getters follow one pattern: if the field is Nothing, store the fallback, then
        ''' return the field. A first read therefore fixes the value, and GetValues saves it. An
        ''' empty string counts as set, except in OBJImportType.
        ''' </summary>
        Public Property IconsSize() As String
            Get
                If _IconSize Is Nothing Then _IconSize = "small"
                Return _IconSize
            End Get
            Set(ByVal value As String)
                _IconSize = value
            End Set
        End Property
        ''' <summary>
        ''' The fallback here is "1", while SetDefaultValues uses the machine's processor count.
        ''' Which one a caller sees depends on whether SetDefaultValues has run since the field was
        ''' last cleared.
        ''' </summary>
        Public Property MaxProcessors As String
            Get
                If _maxProcs Is Nothing Then _maxProcs = "1"
                Return _maxProcs
            End Get
            Set(ByVal value As String)
                _maxProcs = value
            End Set
        End Property

        Public Property LastVersCheck() As String
            Get
                ' Date.Today.ToString uses the current culture's date and time format, with
                ' midnight as the time. The stored text therefore varies by locale, and GetValues
                ' saves it in lower case. The fallback takes the date of the first read, not of
                ' construction.
                If _lastCheck Is Nothing Then _lastCheck = Date.Today.ToString
                Return _lastCheck
            End Get
            Set(ByVal value As String)
                _lastCheck = value
            End Set
        End Property
        Public Property ConfigVersion() As String
            Get
                ' Both config values default to the text "-1" and are never parsed in this class.
                ' Any text survives a save and load, apart from being lowercased.
                If _cfgVersion Is Nothing Then _cfgVersion = "-1"
                Return _cfgVersion
            End Get
            Set(ByVal value As String)
                _cfgVersion = value
            End Set
        End Property
        Public Property ConfigStatus() As String
            Get
                If _cfgStatus Is Nothing Then _cfgStatus = "-1"
                Return _cfgStatus
            End Get
            Set(ByVal value As String)
                _cfgStatus = value
            End Set
        End Property
        ''' <summary>
        ''' Held as text only; nothing in this class counts startups or changes this value by
        ''' itself.
        ''' </summary>
        Public Property StartupsBeforeCheckForUpdate() As String
            Get
                If _startsbeforeupdatecheck Is Nothing Then _startsbeforeupdatecheck = "5" '5 startups before asking to check for new versions
                Return _startsbeforeupdatecheck
            End Get
            Set(ByVal value As String)
                _startsbeforeupdatecheck = value
            End Set
        End Property
        ''' <summary>
        ''' A fresh default reads "Standard" and a reloaded one "standard". Option Compare Text
        ''' makes = ignore that difference in this file, but it is a per-file option, so comparisons
        ''' in other files follow their own setting.
        ''' </summary>
        Public Property GraphicalDisplayOptions() As String
            Get
                If _displayOptions Is Nothing Then _displayOptions = "Standard"
                Return _displayOptions
            End Get
            Set(ByVal value As String)
                _displayOptions = value
            End Set
        End Property
        ''' <summary>
        ''' "0" is text, not a number. It is written and read back as the string "0".
        ''' </summary>
        Public Property FixerSelectionMode() As String
            Get
                If _fixerSelMode Is Nothing Then _fixerSelMode = "0"
                Return _fixerSelMode
            End Get
            Set(ByVal value As String)
                _fixerSelMode = value
            End Set
        End Property
        ''' <summary>
        ''' The value is stored verbatim and lowercased only when saved. It contains braces, ':' and
        ''' '|' but no '=', so FileValue returns it whole on load.
        ''' </summary>
        Public Property ItemPositions() As String
            Get
                If _Positions Is Nothing Then _Positions = "{0:0|0|0|0}"
                Return _Positions
            End Get
            Set(ByVal value As String)
                _Positions = value
            End Set
        End Property
        ''' <summary>
        ''' Saved under the key Show_Startup_Error_Wizard, which differs from both the property name
        ''' and the field name.
        ''' </summary>
        Public Property StartupErrorWiz() As String
            Get
                If _startupErrW Is Nothing Then _startupErrW = "auto"
                Return _startupErrW
            End Get
            Set(ByVal value As String)
                _startupErrW = value
            End Set
        End Property
        ''' <summary>
        ''' Saved under the key Show_Import_Units; the property and field names do not match that
        ''' key.
        ''' </summary>
        Public Property ImportUnitInfo() As String
            Get
                If _importUnitInfo Is Nothing Then _importUnitInfo = "yes"
                Return _importUnitInfo
            End Get
            Set(ByVal value As String)
                _importUnitInfo = value
            End Set
        End Property
        ''' <summary>
        ''' Neither SetDefaultValues nor FullSettings assigns this field. Its value comes from the
        ''' Show_Tools key, this setter, or the "no" fallback on first read.
        ''' </summary>
        Public Property showTools() As String
            Get
                If _showTools Is Nothing Then _showTools = "no"
                Return _showTools
            End Get
            Set(ByVal value As String)
                _showTools = value
            End Set
        End Property

        ''' <summary>
        ''' The eight face-angle limits are text with fallbacks "10" for minima and "170" for
        ''' maxima. Nothing here parses them or checks that a minimum stays below its maximum.
        ''' </summary>
        Public Property minAngleTetra() As String
            Get
                If _minAngleTet Is Nothing Then _minAngleTet = "10"
                Return _minAngleTet
            End Get
            Set(ByVal value As String)
                _minAngleTet = value
            End Set
        End Property
        Public Property maxAngleTetra() As String
            Get
                If _maxAngleTet Is Nothing Then _maxAngleTet = "170"
                Return _maxAngleTet
            End Get
            Set(ByVal value As String)
                _maxAngleTet = value
            End Set
        End Property
        Public Property minAnglePyra() As String
            Get
                If _minAnglePyr Is Nothing Then _minAnglePyr = "10"
                Return _minAnglePyr
            End Get
            Set(ByVal value As String)
                _minAnglePyr = value
            End Set
        End Property
        Public Property maxAnglePyra() As String
            Get
                If _maxAnglePyr Is Nothing Then _maxAnglePyr = "170"
                Return _maxAnglePyr
            End Get
            Set(ByVal value As String)
                _maxAnglePyr = value
            End Set
        End Property
        Public Property minAnglePenta() As String
            Get
                If _minAnglePent Is Nothing Then _minAnglePent = "10"
                Return _minAnglePent
            End Get
            Set(ByVal value As String)
                _minAnglePent = value
            End Set
        End Property
        Public Property maxAnglePenta() As String
            Get
                If _maxAnglePent Is Nothing Then _maxAnglePent = "170"
                Return _maxAnglePent
            End Get
            Set(ByVal value As String)
                _maxAnglePent = value
            End Set
        End Property
        Public Property minAngleHexa() As String
            Get
                If _minAngleHex Is Nothing Then _minAngleHex = "10"
                Return _minAngleHex
            End Get
            Set(ByVal value As String)
                _minAngleHex = value
            End Set
        End Property
        Public Property maxAngleHexa() As String
            Get
                If _maxAngleHex Is Nothing Then _maxAngleHex = "170"
                Return _maxAngleHex
            End Get
            Set(ByVal value As String)
                _maxAngleHex = value
            End Set
        End Property


        Public Property MouseSensitivityX() As Double
            Get
                ' The array can be Nothing after FullSettings assigns a snapshot without it, so
                ' the getter recreates it with 4 slots. Zero counts as unset and reads back as 1,
                ' so a sensitivity of 0 cannot be stored. The setter indexes the array directly
                ' and needs it to exist already.
                If _SensMouse Is Nothing Then ReDim _SensMouse(0 To 3)
                If _SensMouse(0) = 0 Then _SensMouse(0) = 1
                Return _SensMouse(0)
            End Get
            Set(ByVal value As Double)
                _SensMouse(0) = value
            End Set
        End Property
        Public Property MouseSensitivityY() As Double
            Get
                If _SensMouse Is Nothing Then ReDim _SensMouse(0 To 3)
                If _SensMouse(1) = 0 Then _SensMouse(1) = 1
                Return _SensMouse(1)
            End Get
            Set(ByVal value As Double)
                _SensMouse(1) = value
            End Set
        End Property
        Public Property MouseSensitivityZ() As Double
            Get
                If _SensMouse Is Nothing Then ReDim _SensMouse(0 To 3)
                If _SensMouse(2) = 0 Then _SensMouse(2) = 1
                Return _SensMouse(2)
            End Get
            Set(ByVal value As Double)
                _SensMouse(2) = value
            End Set
        End Property
        Public Property MouseSensitivityW() As Double
            Get
                If _SensMouse Is Nothing Then ReDim _SensMouse(0 To 3)
                If _SensMouse(3) = 0 Then _SensMouse(3) = 1
                Return _SensMouse(3)
            End Get
            Set(ByVal value As Double)
                _SensMouse(3) = value
            End Set
        End Property

        Public Property SpaceballTransSensitivityX() As Double
            Get
                ' The spaceball arrays follow the same rules but have 3 slots (X, Y, Z).
                If _SensSpaceT Is Nothing Then ReDim _SensSpaceT(0 To 2)
                If _SensSpaceT(0) = 0 Then _SensSpaceT(0) = 1
                Return _SensSpaceT(0)
            End Get
            Set(ByVal value As Double)
                _SensSpaceT(0) = value
            End Set
        End Property
        Public Property SpaceballTransSensitivityY() As Double
            Get
                If _SensSpaceT Is Nothing Then ReDim _SensSpaceT(0 To 2)
                If _SensSpaceT(1) = 0 Then _SensSpaceT(1) = 1
                Return _SensSpaceT(1)
            End Get
            Set(ByVal value As Double)
                _SensSpaceT(1) = value
            End Set
        End Property
        Public Property SpaceballTransSensitivityZ() As Double
            Get
                If _SensSpaceT Is Nothing Then ReDim _SensSpaceT(0 To 2)
                If _SensSpaceT(2) = 0 Then _SensSpaceT(2) = 1
                Return _SensSpaceT(2)
            End Get
            Set(ByVal value As Double)
                _SensSpaceT(2) = value
            End Set
        End Property
        Public Property SpaceballRotSensitivityX() As Double
            Get
                If _SensSpaceR Is Nothing Then ReDim _SensSpaceR(0 To 2)
                If _SensSpaceR(0) = 0 Then _SensSpaceR(0) = 1
                Return _SensSpaceR(0)
            End Get
            Set(ByVal value As Double)
                _SensSpaceR(0) = value
            End Set
        End Property
        Public Property SpaceballRotSensitivityY() As Double
            Get
                If _SensSpaceR Is Nothing Then ReDim _SensSpaceR(0 To 2)
                If _SensSpaceR(1) = 0 Then _SensSpaceR(1) = 1
                Return _SensSpaceR(1)
            End Get
            Set(ByVal value As Double)
                _SensSpaceR(1) = value
            End Set
        End Property
        Public Property SpaceballRotSensitivityZ() As Double
            Get
                If _SensSpaceR Is Nothing Then ReDim _SensSpaceR(0 To 2)
                If _SensSpaceR(2) = 0 Then _SensSpaceR(2) = 1
                Return _SensSpaceR(2)
            End Get
            Set(ByVal value As Double)
                _SensSpaceR(2) = value
            End Set
        End Property
        ''' <summary>
        ''' Has no fallback; False is both the field default and the SetDefaultValues value.
        ''' GetValues writes "true" or "false", and CBool in SetValues accepts those forms on load.
        ''' </summary>
        Public Property UseSpaceball() As Boolean
            Get
                Return _UseSpace
            End Get
            Set(ByVal value As Boolean)
                _UseSpace = value
            End Set
        End Property


        ''' <summary>
        ''' Returns the live array, not a copy, so editing an entry of the result changes the stored
        ''' lights and what SaveToFile writes.
        ''' </summary>
        Public Property Lights() As [String]()
            Get
                If _Lights Is Nothing Then
                    _Lights = New [String](4) {}
                    _Lights(0) = "LD,FFFFFF,0,0,-1"
                    _Lights(1) = "LD,FFFFFF,0.300000011920929,0.300000011920929,0.300000011920929"
                    _Lights(2) = "LD,FFFFFF,0.300000011920929,0.300000011920929,0.300000011920929"
                    _Lights(3) = "LD,FFFFFF,-0.300000011920929,-0.300000011920929,0.300000011920929"
                    _Lights(4) = "LD,FFFFFF,1,0,0"
                End If
                Return _Lights
            End Get
            Set(ByVal value As [String]())
                _Lights = value
            End Set
        End Property
        Public Property BackgroundColor2DTop() As System.Windows.Media.Color
            Get
                ' An all-zero ARGB (the default value of the Color structure) counts as unset in
                ' every colour getter. Fully transparent black can never be kept; it reads back as
                ' the fallback colour.
                If _bg2DTop = System.Windows.Media.Color.FromArgb(0, 0, 0, 0) Then _bg2DTop = System.Windows.Media.Color.FromArgb(255, 106, 111, 149)
                Return _bg2DTop
            End Get
            Set(ByVal value As System.Windows.Media.Color)
                _bg2DTop = value
            End Set
        End Property
        Public Property BackgroundColor2DBottom() As System.Windows.Media.Color
            Get
                If _bg2DBottom = System.Windows.Media.Color.FromArgb(0, 0, 0, 0) Then _bg2DBottom = System.Windows.Media.Colors.White
                Return _bg2DBottom
            End Get
            Set(ByVal value As System.Windows.Media.Color)
                _bg2DBottom = value
            End Set
        End Property
        Public Property BackgroundColor3DTop() As System.Windows.Media.Color
            Get
                If _bg3DTop = System.Windows.Media.Color.FromArgb(0, 0, 0, 0) Then _bg3DTop = System.Windows.Media.Colors.DarkGray
                Return _bg3DTop
            End Get
            Set(ByVal value As System.Windows.Media.Color)
                _bg3DTop = value
            End Set
        End Property
        Public Property BackgroundColor3DBottom() As System.Windows.Media.Color
            Get
                If _bg3DBottom = System.Windows.Media.Color.FromArgb(0, 0, 0, 0) Then _bg3DBottom = System.Windows.Media.Colors.Black
                Return _bg3DBottom
            End Get
            Set(ByVal value As System.Windows.Media.Color)
                _bg3DBottom = value
            End Set
        End Property
        ''' <summary>
        ''' No fallback, so 0 is kept as a real offset. SetDefaultValues assigns 0.2F, which carries
        ''' single-precision rounding into the saved text.
        ''' </summary>
        Public Property Offset3D() As Double
            Get
                Return _3DOffset
            End Get
            Set(ByVal value As Double)
                _3DOffset = value
            End Set
        End Property
        ''' <summary>
        ''' The opacities have no range check and no fallback. Any Double, including 0 or values
        ''' above 1, is stored and saved as given.
        ''' </summary>
        Public Property OpacityMain() As Double
            Get
                Return _Opacity
            End Get
            Set(ByVal value As Double)
                _Opacity = value
            End Set
        End Property
        Public Property OpacityAux() As Double
            Get
                Return _Opacity2
            End Get
            Set(ByVal value As Double)
                _Opacity2 = value
            End Set
        End Property

        ''' <summary>
        ''' The left colour is held in _colL and the right in _colR. The keys are
        ''' Anaglyph_Color_Left and Anaglyph_Color_Right, with fallbacks Blue and Red.
        ''' </summary>
        Public Property LH3DViewColor() As System.Windows.Media.Color
            Get
                If _colL = System.Windows.Media.Color.FromArgb(0, 0, 0, 0) Then _colL = System.Windows.Media.Colors.Blue
                Return _colL
            End Get
            Set(ByVal value As System.Windows.Media.Color)
                _colL = value
            End Set
        End Property
        Public Property RH3DViewColor() As System.Windows.Media.Color
            Get
                If _colR = System.Windows.Media.Color.FromArgb(0, 0, 0, 0) Then _colR = System.Windows.Media.Colors.Red
                Return _colR
            End Get
            Set(ByVal value As System.Windows.Media.Color)
                _colR = value
            End Set
        End Property


        ''' <summary>
        ''' 0 is a valid stored value here, and 6 comes only from SetDefaultValues. On load, CInt
        ''' rounds half to even, so "6.5" becomes 6 and "7.5" becomes 8.
        ''' </summary>
        Public Property RoundInputDecimals() As Integer
            Get
                Return _roundVals
            End Get
            Set(ByVal value As Integer)
                _roundVals = value
            End Set
        End Property
        Public Property RoundXAMLExportDecimals() As Integer
            Get
                Return _XAMLRound
            End Get
            Set(ByVal value As Integer)
                _XAMLRound = value
            End Set
        End Property
        ''' <summary>
        ''' A plain flag with no fallback, saved as "true" or "false" under Large_FE_Loader.
        ''' </summary>
        Public Property UseLargeFELoading() As Boolean
            Get
                Return _LargeFELoad
            End Get
            Set(ByVal value As Boolean)
                _LargeFELoad = value
            End Set
        End Property


        ''' <summary>
        ''' Despite the name, the value is text, not a Boolean. Unlike the unit setters, this setter
        ''' keeps the case it is given.
        ''' </summary>
        Public Property SaveSTLasBinary() As String
            Get
                If _STLSaveType Is Nothing Then _STLSaveType = "binary"
                Return _STLSaveType
            End Get
            Set(ByVal value As String)
                _STLSaveType = value
            End Set
        End Property
        Public Property STLImportUnit() As String
            Get
                If _STLLoadUnits Is Nothing Then _STLLoadUnits = "mm"
                Return _STLLoadUnits
            End Get
            Set(ByVal value As String)
                ' The unit and format setters call ToLower on the value, so "MM" is stored as
                ' "mm", and the value must not be Nothing.
                _STLLoadUnits = value.ToLower
            End Set
        End Property
        Public Property STLExportUnit() As String
            Get
                If _STLSaveUnits Is Nothing Then _STLSaveUnits = "mm"
                Return _STLSaveUnits
            End Get
            Set(ByVal value As String)
                _STLSaveUnits = value.ToLower
            End Set
        End Property

        Public Property OBJImportUnit() As String
            Get
                If _OBJLoadUnits Is Nothing Then _OBJLoadUnits = "mm"
                Return _OBJLoadUnits
            End Get
            Set(ByVal value As String)
                _OBJLoadUnits = value.ToLower
            End Set
        End Property
        Public Property OBJImportType() As String
            Get
                ' Unlike the other getters, this one also treats an empty string as unset.
                If _OBJImportType Is Nothing OrElse _OBJImportType = "" Then _OBJImportType = "data"
                Return _OBJImportType
            End Get
            Set(ByVal value As String)
                _OBJImportType = value.ToLower
            End Set
        End Property

        Public Property OBJExportUnit() As String
            Get
                If _OBJSaveUnits Is Nothing Then _OBJSaveUnits = "mm"
                Return _OBJSaveUnits
            End Get
            Set(ByVal value As String)
                _OBJSaveUnits = value.ToLower
            End Set
        End Property
        ''' <summary>
        ''' Fallback "blender". The setter lowercases, and SetValues lowercases again on load, so
        ''' the stored form is lower case either way.
        ''' </summary>
        Public Property OBJFormat() As String
            Get
                If _OBJFormat Is Nothing Then _OBJFormat = "blender"
                Return _OBJFormat
            End Get
            Set(ByVal value As String)
                _OBJFormat = value.ToLower
            End Set
        End Property

        ''' <summary>
        ''' The DAE export unit falls back to "m", while the other unit settings fall back to "mm".
        ''' </summary>
        Public Property DAEExportUnit() As String
            Get
                If _DAESaveUnits Is Nothing Then _DAESaveUnits = "m"
                Return _DAESaveUnits
            End Get
            Set(ByVal value As String)
                _DAESaveUnits = value.ToLower
            End Set
        End Property

        Public Property STPExportUnit() As String
            Get
                If _STPSaveUnits Is Nothing Then _STPSaveUnits = "mm"
                Return _STPSaveUnits
            End Get
            Set(ByVal value As String)
                _STPSaveUnits = value.ToLower
            End Set
        End Property

        ''' <summary>
        ''' Fallback "auto". The value is lowercased on set and saved as written.
        ''' </summary>
        Public Property Delimiter() As String
            Get
                If _Delimiter Is Nothing Then _Delimiter = "auto"
                Return _Delimiter
            End Get
            Set(ByVal value As String)
                _Delimiter = value.ToLower
            End Set
        End Property
        Public Property CheckOverlaps() As String
            Get
                If _CheckOverlaps Is Nothing Then _CheckOverlaps = "auto"
                Return _CheckOverlaps
            End Get
            Set(ByVal value As String)
                _CheckOverlaps = value.ToLower
            End Set
        End Property
        Public Property CheckDegeneracy() As String
            Get
                If _CheckDegeneracy Is Nothing Then _CheckDegeneracy = "auto"
                Return _CheckDegeneracy
            End Get
            Set(ByVal value As String)
                _CheckDegeneracy = value.ToLower
            End Set
        End Property
        ''' <summary>
        ''' This setter keeps case, but SetValues writes the field directly with ToLower. A loaded
        ''' value is therefore lower case, while one set in code keeps its case until saved.
        ''' </summary>
        Public Property CheckPierced() As String
            Get
                If _CheckPierced Is Nothing Then _CheckPierced = "yes"
                Return _CheckPierced
            End Get
            Set(ByVal value As String)
                _CheckPierced = value
            End Set
        End Property

        ''' <summary>
        ''' The setter keeps case. Since GetValues lowercases on save, a mixed-case value becomes
        ''' lower case after a save and reload.
        ''' </summary>
        Public Property FlipNormalsOfSelectedBody() As String
            Get
                If _FlipNormalsOfSelBody Is Nothing Then _FlipNormalsOfSelBody = "all"
                Return _FlipNormalsOfSelBody
            End Get
            Set(ByVal value As String)
                _FlipNormalsOfSelBody = value
            End Set
        End Property
        Public Property ExportGoodDataOnly() As String
            Get
                If _ExportGoodOnly Is Nothing Then _ExportGoodOnly = "valid"
                Return _ExportGoodOnly
            End Get
            Set(ByVal value As String)
                _ExportGoodOnly = value
            End Set
        End Property

        ''' <summary>
        ''' Fallback "flat". The setter lowercases, so SetValues needs no ToLower of its own for
        ''' this key.
        ''' </summary>
        Public Property ViewType() As String
            Get
                If _ViewType Is Nothing Then _ViewType = "flat"
                Return _ViewType
            End Get
            Set(ByVal value As String)
                _ViewType = value.ToLower
            End Set
        End Property

        ''' <summary>
        ''' The two Nastran settings are lowercased on set, with fallbacks "long" and "bdf".
        ''' </summary>
        Public Property NastranFormat() As String
            Get
                If _NASFormat Is Nothing Then _NASFormat = "long"
                Return _NASFormat
            End Get
            Set(ByVal value As String)
                _NASFormat = value.ToLower
            End Set
        End Property
        Public Property NastranExtension() As String
            Get
                If _NASExt Is Nothing Then _NASExt = "bdf"
                Return _NASExt
            End Get
            Set(ByVal value As String)
                _NASExt = value.ToLower
            End Set
        End Property

        ''' <summary>
        ''' The Gmsh, GEO-node and touching-facet setters keep case. Their saved form is lower case
        ''' because GetValues lowercases every value.
        ''' </summary>
        Public Property GmshType() As String
            Get
                If _GmshFormat Is Nothing Then _GmshFormat = "binary"
                Return _GmshFormat
            End Get
            Set(ByVal value As String)
                _GmshFormat = value
            End Set
        End Property
        Public Property GmshVersion() As String
            Get
                If _GmshVers Is Nothing Then _GmshVers = "2.2"
                Return _GmshVers
            End Get
            Set(ByVal value As String)
                _GmshVers = value
            End Set
        End Property
        Public Property CheckGEONodes() As String
            Get
                If _GeoNodeCheck Is Nothing Then _GeoNodeCheck = "auto"
                Return _GeoNodeCheck
            End Get
            Set(ByVal value As String)
                _GeoNodeCheck = value
            End Set
        End Property
        Public Property SplitTouchingFacets() As String
            Get
                If _SplitTouchingFacets Is Nothing Then _SplitTouchingFacets = "auto"
                Return _SplitTouchingFacets
            End Get
            Set(ByVal value As String)
                _SplitTouchingFacets = value
            End Set
        End Property

        ''' <summary>
        ''' The fallback "2,0" is stored as text and contains a comma but no '=', so it survives
        ''' FileValue's split.
        ''' </summary>
        Public Property CWFBytesFormat() As String
            Get
                If _CWFByteFormat Is Nothing Then _CWFByteFormat = "2,0"
                Return _CWFByteFormat
            End Get
            Set(ByVal value As String)
                _CWFByteFormat = value
            End Set
        End Property

        ''' <summary>
        ''' Fallback "mm"; lowercased on set. SetDefaultValues assigns it inside the same Try as the
        ''' STL units.
        ''' </summary>
        Public Property WorkUnits As String
            Get
                If _WorkUnits Is Nothing Then _WorkUnits = "mm"
                Return _WorkUnits
            End Get
            Set(ByVal value As String)
                _WorkUnits = value.ToLower()
            End Set
        End Property

        ''' <summary>
        ''' The two mesh settings fall back to "drop" and "none" and are lowercased on set.
        ''' </summary>
        Public Property VolumeMeshMidsideNodes As String
            Get
                If _VolMeshMidside Is Nothing Then _VolMeshMidside = "drop"
                Return _VolMeshMidside
            End Get
            Set(ByVal value As String)
                _VolMeshMidside = value.ToLower()
            End Set
        End Property
        Public Property SurfaceMeshLoading As String
            Get
                If _SurfMesh Is Nothing Then _SurfMesh = "none"
                Return _SurfMesh
            End Get
            Set(ByVal value As String)
                _SurfMesh = value.ToLower()
            End Set
        End Property

        ''' <summary>
        ''' No fallback: 0 is stored as a real value. SetDefaultValues assigns 1, and loading
        ''' converts with CInt.
        ''' </summary>
        Public Property LoadBehavior As Integer
            Get
                Return _LoadBehavior
            End Get
            Set(ByVal value As Integer)
                _LoadBehavior = value
            End Set
        End Property


        Public Property FieldOfView As Single
            Get
                ' Zero counts as unset, so a missing key (loaded as 0) and an unparsable value
                ' both end up at 75.
                If _FOV = 0 Then _FOV = 75
                Return _FOV
            End Get
            Set(ByVal value As Single)
                _FOV = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Built anew on each access; LoadFromFile and SaveToFile each take it once.
        ''' </summary>
        Private ReadOnly Property ParamNames() As ArrayList
            Get
                ' A new ArrayList is built on every call, so a caller that changes the returned
                ' list does not affect the next caller.
                Dim _ar As New ArrayList

                _ar.Add("Icon_Size")
                _ar.Add("Maximum_Processors")
                _ar.Add("Show_Tools")
                _ar.Add("Show_Startup_Error_Wizard")
                _ar.Add("Show_Import_Units")
                _ar.Add("Last_Version_Check")
                _ar.Add("CFG_Version")
                _ar.Add("CFG_Status")
                _ar.Add("Display_Option")
                _ar.Add("Startups_Before_Check_For_Update")

                _ar.Add("Item_Positions")
                _ar.Add("Fixer_SelectionMode")


                _ar.Add("Minimum_Face_Angle_Tetrahedron")
                _ar.Add("Maximum_Face_Angle_Tetrahedron")
                _ar.Add("Minimum_Face_Angle_Pyramid")
                _ar.Add("Maximum_Face_Angle_Pyramid")
                _ar.Add("Minimum_Face_Angle_Pentahedron")
                _ar.Add("Maximum_Face_Angle_Pentahedron")
                _ar.Add("Minimum_Face_Angle_Hexahedron")
                _ar.Add("Maximum_Face_Angle_Hexahedron")

                _ar.Add("Mouse_Sensitivity_X")
                _ar.Add("Mouse_Sensitivity_y")
                _ar.Add("Mouse_Sensitivity_Z")
                _ar.Add("Mouse_Sensitivity_Wheel")
                _ar.Add("Spaceball_Sensitivity_Rx")
                _ar.Add("Spaceball_Sensitivity_Ry")
                _ar.Add("Spaceball_Sensitivity_Rz")
                _ar.Add("Spaceball_Sensitivity_Tx")
                _ar.Add("Spaceball_Sensitivity_Ty")
                _ar.Add("Spaceball_Sensitivity_Tz")
                _ar.Add("Spaceball_Enabled")

                _ar.Add("Lights")
                _ar.Add("BackgroundColor_Top")
                _ar.Add("BackgroundColor_Anaglyph_Top")
                _ar.Add("BackgroundColor_Bottom")
                _ar.Add("BackgroundColor_Anaglyph_Bottom")
                _ar.Add("Stereo_Offset")
                _ar.Add("Anaglyph_Color_Right")
                _ar.Add("Anaglyph_Color_Left")
                _ar.Add("Input_Decimal_Digits")
                _ar.Add("Export_XAML_Decimal_Digits")
                _ar.Add("Large_FE_Loader")
                _ar.Add("File_Load_Behavior")
                _ar.Add("STL_Export_Type")
                _ar.Add("STL_Import_Units")
                _ar.Add("STL_Export_Units")
                _ar.Add("OBJ_Import_Units")
                _ar.Add("OBJ_Import_Type")
                _ar.Add("OBJ_Export_Units")
                _ar.Add("OBJ_File_Format")
                _ar.Add("DAE_Export_Units")
                _ar.Add("STP_Export_Units")
                _ar.Add("Work_Units")
                _ar.Add("Volume_Mesh_MidsideNodes")
                _ar.Add("Surface_Mesh_Loading")
                _ar.Add("Primary_Opacity")
                _ar.Add("Auxiliary_Opacity")

                _ar.Add("Decimal_Delimiter")
                _ar.Add("Remove_Overlapping_Features")
                _ar.Add("Remove_Degeneracies_onLoad")
                _ar.Add("Check_PiercedFacets_OnLoad")
                _ar.Add("Flip_Normals_Of_Selected_Body")
                _ar.Add("Export_Data_Sets")

                _ar.Add("ViewType")

                _ar.Add("Nastran_Extension")
                _ar.Add("Nastran_Format")


                _ar.Add("Gmsh_Type")
                _ar.Add("Gmsh_Version")

                _ar.Add("Check_Geo_Node_Use")

                _ar.Add("Viewer_FOV")
                _ar.Add("Handle_Touching_Facets")

                _ar.Add("CWF_Byte_Format")

                ' Sorting fixes the order in which keys are written and loaded, so the Add order
                ' above has no effect. A new key must be added here and to both SetValues and
                ' GetValues. A key with no GetValues case is written with an empty value, and one
                ' with no SetValues case is read but ignored.
                _ar.Sort()


                ' The list is sorted with the default comparer, which follows the current culture.
                ' Key order in a written file can therefore differ between cultures. Loading is
                ' unaffected because FileValue searches the whole file for each key.
                Return _ar
            End Get
        End Property
        ''' <summary>
        ''' Writes a complete default set through the property setters. showTools is not assigned
        ''' here and keeps its current value or getter fallback.
        ''' </summary>
        Public Sub SetDefaultValues()

            ' Values go through the property setters, so the lower-casing in the unit and format
            ' setters applies here too. LoadFromFile calls this first, so every key missing from a
            ' file ends up at these values.
            Me.IconsSize = "small"

            Me.MaxProcessors = "1"
            Try
                ' ProcessorCount replaces the "1" above, which remains only if reading the count
                ' throws.
                Me.MaxProcessors = Environment.ProcessorCount.ToString
            Catch ex As Exception

            End Try

            ' The same text as the ItemPositions fallback, so a default set and an unset field
            ' save identically.
            Me.ItemPositions = "{0:0|0|0|0}"
            Me.StartupsBeforeCheckForUpdate = "5" '5 startups before asking to check for new versions
            Me.GraphicalDisplayOptions = "Standard"
            Me.FixerSelectionMode = "0"
            Me.StartupErrorWiz = "auto"
            Me.ImportUnitInfo = "yes"
            ' Each call resets the last-check date to today. Because LoadFromFile calls this
            ' before reading, a file without Last_Version_Check loads with today's date.
            Me.LastVersCheck = Date.Today.ToString
            Me.ConfigVersion = "-1"
            Me.ConfigStatus = "-1"

            Me.minAngleHexa = "10"
            Me.minAnglePenta = "10"
            Me.minAnglePyra = "10"
            Me.minAngleTetra = "10"

            Me.maxAngleHexa = "170"
            Me.maxAnglePenta = "170"
            Me.maxAnglePyra = "170"
            Me.maxAngleTetra = "170"

            ' These setters index the arrays directly. They work at construction because the field
            ' declarations create the arrays, and after a FullSettings assignment only if that
            ' snapshot supplied arrays of the right length.
            Me.MouseSensitivityX = 1
            Me.MouseSensitivityY = 1
            Me.MouseSensitivityZ = 1
            Me.MouseSensitivityW = 1

            Me.SpaceballRotSensitivityX = 1
            Me.SpaceballRotSensitivityY = 1
            Me.SpaceballRotSensitivityZ = 1
            Me.SpaceballTransSensitivityX = 1
            Me.SpaceballTransSensitivityY = 1
            Me.SpaceballTransSensitivityZ = 1
            Me.UseSpaceball = False

            ' These are the same five entries as the fallback in the Lights getter, so keep both
            ' in step. 0.300000011920929 is 0.3 rounded to single precision and printed as a
            ' Double.
            ReDim _Lights(4)
            _Lights(0) = "LD,FFFFFF,0,0,-1"
            _Lights(1) = "LD,FFFFFF,0.300000011920929,0.300000011920929,0.300000011920929"
            _Lights(2) = "LD,FFFFFF,0.300000011920929,0.300000011920929,0.300000011920929"
            _Lights(3) = "LD,FFFFFF,-0.300000011920929,-0.300000011920929,0.300000011920929"
            _Lights(4) = "LD,FFFFFF,1,0,0"

            ' The 2D top colour is given as ARGB (255, 106, 111, 149), the same as its getter
            ' fallback. The other three use named WPF colours.
            Me.BackgroundColor2DTop = System.Windows.Media.Color.FromArgb(255, 106, 111, 149)
            Me.BackgroundColor3DTop = System.Windows.Media.Colors.DarkGray
            Me.BackgroundColor2DBottom = System.Windows.Media.Colors.White
            Me.BackgroundColor3DBottom = System.Windows.Media.Colors.Black


            ' The F suffix makes these Single literals, and widening them to Double keeps their
            ' single-precision rounding. Offset3D holds about 0.200000002980232 and is saved that
            ' way.
            Me.Offset3D = 0.2F
            ' The same widening applies here: OpacityMain saves as about 0.620000004768372, and
            ' OpacityAux as about 0.379999995231628.
            Me.OpacityMain = 0.62F
            Me.OpacityAux = 0.38F
            Me.RH3DViewColor = System.Windows.Media.Colors.Red
            Me.LH3DViewColor = System.Windows.Media.Colors.Blue

            ' Both rounding settings default to 6 digits and are saved as "6".
            Me.RoundInputDecimals = 6
            Me.RoundXAMLExportDecimals = 6
            Me.UseLargeFELoading = False

            Me.SaveSTLasBinary = "binary"
            ' 1 is the default load behaviour. The getter has no fallback, so this assignment is
            ' the only source of a non-zero default.
            Me.LoadBehavior = 1
            ' If any of these three setters throws, the two STL units are set to "inch" in the
            ' Catch, while WorkUnits keeps its earlier value.
            Try
                Me.STLImportUnit = "mm"
                Me.STLExportUnit = "mm"
                Me.WorkUnits = "mm"
            Catch ex As Exception
                Me.STLImportUnit = "inch"
                Me.STLExportUnit = "inch"
            End Try

            Me.OBJImportUnit = "mm"
            Me.OBJImportType = "data"
            Me.OBJExportUnit = "mm"
            Me.OBJFormat = "blender"

            Me.DAEExportUnit = "m"
            Me.STPExportUnit = "mm"

            Me.Delimiter = "auto"
            Me.CheckOverlaps = "auto"
            Me.SplitTouchingFacets = "auto"
            ' The comma in "2,0" is part of the stored text, not a list separator.
            Me.CWFBytesFormat = "2,0"
            Me.CheckGEONodes = "auto"
            Me.VolumeMeshMidsideNodes = "drop"
            Me.SurfaceMeshLoading = "none"
            Me.CheckDegeneracy = "auto"

            ' Set through the property here, while loading writes the field directly; both paths
            ' end with lower-case "yes" after a save.
            Me.CheckPierced = "yes"
            Me.FlipNormalsOfSelectedBody = "all"
            Me.ExportGoodDataOnly = "valid"

            Me.ViewType = "flat"

            Me.NastranExtension = "bdf"
            Me.NastranFormat = "long"

            Me.GmshType = "binary"
            Me.GmshVersion = "2.2"


            ' 75 matches both the FieldOfView getter fallback and the value SetValues uses when
            ' the stored text cannot be converted.
            Me.FieldOfView = 75

        End Sub

        ''' <summary>
        ''' Maps one file key to its property. A key with no case is ignored. Value always comes
        ''' from FileValue as a non-empty trimmed string, and the CStr, CDbl, CInt and CBool
        ''' conversions parse that text.
        ''' </summary>
        Private Sub SetValues(ByVal ParamName As String, ByVal Value As Object)
            ' Option Compare Text makes this Select Case, and every = and <> string test in this
            ' file, ignore case. This is also why the key "Mouse_Sensitivity_y" pairs with its
            ' entries regardless of case.
            Select Case ParamName
                ' String keys are passed on as read. Values saved by GetValues are already lower
                ' case, so most of these need no case change.
                Case "Icon_Size" : Me.IconsSize = CStr(Value)

                Case "Maximum_Processors" : Me.MaxProcessors = CStr(Value)

                Case "Last_Version_Check" : Me.LastVersCheck = CStr(Value)
                Case "CFG_Version" : Me.ConfigVersion = CStr(Value)
                Case "CFG_Status" : Me.ConfigStatus = CStr(Value)
                Case "Display_Option" : Me.GraphicalDisplayOptions = CStr(Value)
                Case "Fixer_SelectionMode" : Me.FixerSelectionMode = CStr(Value)
                Case "Item_Positions" : Me.ItemPositions = CStr(Value)
                Case "Startups_Before_Check_For_Update" : Me.StartupsBeforeCheckForUpdate = CStr(Value)

                Case "Show_Tools" : Me.showTools = CStr(Value)
                Case "Show_Startup_Error_Wizard" : Me.StartupErrorWiz = CStr(Value)
                Case "Show_Import_Units" : Me.ImportUnitInfo = CStr(Value)
                Case "Minimum_Face_Angle_Tetrahedron" : Me.minAngleTetra = CStr(Value)
                Case "Maximum_Face_Angle_Tetrahedron" : Me.maxAngleTetra = CStr(Value)
                Case "Minimum_Face_Angle_Pyramid" : Me.minAnglePyra = CStr(Value)
                Case "Maximum_Face_Angle_Pyramid" : Me.maxAnglePyra = CStr(Value)
                Case "Minimum_Face_Angle_Pentahedron" : Me.minAnglePenta = CStr(Value)
                Case "Maximum_Face_Angle_Pentahedron" : Me.maxAnglePenta = CStr(Value)
                Case "Minimum_Face_Angle_Hexahedron" : Me.minAngleHexa = CStr(Value)
                Case "Maximum_Face_Angle_Hexahedron" : Me.maxAngleHexa = CStr(Value)

                ' CDbl parses with the current culture. A stored "0" is accepted but reads back as
                ' 1 through the getter's zero check.
                Case "Mouse_Sensitivity_X" : Me.MouseSensitivityX = CDbl(Value)
                Case "Mouse_Sensitivity_y" : Me.MouseSensitivityY = CDbl(Value)
                Case "Mouse_Sensitivity_Z" : Me.MouseSensitivityZ = CDbl(Value)
                Case "Mouse_Sensitivity_Wheel" : Me.MouseSensitivityW = CDbl(Value)

                Case "Spaceball_Sensitivity_Rx" : Me.SpaceballRotSensitivityX = CDbl(Value)
                Case "Spaceball_Sensitivity_Ry" : Me.SpaceballRotSensitivityY = CDbl(Value)
                Case "Spaceball_Sensitivity_Rz" : Me.SpaceballRotSensitivityZ = CDbl(Value)
                Case "Spaceball_Sensitivity_Tx" : Me.SpaceballTransSensitivityX = CDbl(Value)
                Case "Spaceball_Sensitivity_Ty" : Me.SpaceballTransSensitivityY = CDbl(Value)
                Case "Spaceball_Sensitivity_Tz" : Me.SpaceballTransSensitivityZ = CDbl(Value)
                ' CBool accepts the "true" and "false" that GetValues writes. Text such as "yes"
                ' raises an InvalidCastException, which stops the load.
                Case "Spaceball_Enabled" : Me.UseSpaceball = CBool(Value)

                Case "Lights"
                    ' Entries are separated by splitting on 'L' or 'l', and the 'L' is then put
                    ' back. An entry may therefore contain that letter only as its first
                    ' character. Example: "ld,ffffff,0,0,-1,ld,ffffff,1,0,0" loads as
                    ' "Ld,ffffff,0,0,-1," and "Ld,ffffff,1,0,0"; every entry but the last keeps
                    ' its trailing comma.
                    Dim _ch As Char() = New Char() {"L"c, "l"c}
                    ' RemoveEmptyEntries drops the empty piece in front of the first 'l', so a
                    ' value starting with "ld" yields no blank leading entry.
                    Dim _sv() As String = CStr(Value).Split(_ch, StringSplitOptions.RemoveEmptyEntries)
                    For i As Integer = 0 To _sv.Length - 1
                        If Not _sv(i) Is Nothing Then
                            _sv(i) = "L" & _sv(i)
                        End If
                    Next i
                    ' The array is replaced with one entry per split piece, so the number of
                    ' lights follows the file rather than staying at five.
                    Me.Lights = _sv

                ' The saved form "#ff6a6f95" loses its '#' in ColorFromString and is read as
                ' eight-digit AARRGGBB.
                Case "BackgroundColor_Top" : Me.BackgroundColor2DTop = ColorFromString(CStr(Value))
                Case "BackgroundColor_Anaglyph_Top" : Me.BackgroundColor3DTop = ColorFromString(CStr(Value))
                Case "BackgroundColor_Bottom" : Me.BackgroundColor2DBottom = ColorFromString(CStr(Value))
                Case "BackgroundColor_Anaglyph_Bottom" : Me.BackgroundColor3DBottom = ColorFromString(CStr(Value))

                ' Read with CDbl in the current culture, so the saved "0.200000002980232" comes
                ' back as the same Double.
                Case "Stereo_Offset" : Me.Offset3D = CDbl(Value)
                Case "Anaglyph_Color_Right" : Me.RH3DViewColor = ColorFromString(CStr(Value))
                Case "Anaglyph_Color_Left" : Me.LH3DViewColor = ColorFromString(CStr(Value))

                ' CInt throws on non-numeric text, which stops the load at this key.
                Case "Input_Decimal_Digits" : Me.RoundInputDecimals = CInt(Value)
                Case "Export_XAML_Decimal_Digits" : Me.RoundXAMLExportDecimals = CInt(Value)
                Case "Large_FE_Loader" : Me.UseLargeFELoading = CBool(Value)

                ' After loading, this value is held in upper case ("BINARY"), while the default is
                ' lowercase "binary". GetValues lowercases it again when writing.
                Case "STL_Export_Type" : Me.SaveSTLasBinary = CStr(Value).ToUpper
                ' The unit keys are lowercased here and again by their setters. Either step alone
                ' gives "mm" from "MM".
                Case "STL_Import_Units" : Me.STLImportUnit = CStr(Value).ToLower
                Case "STL_Export_Units" : Me.STLExportUnit = CStr(Value).ToLower
                Case "OBJ_Import_Units" : Me.OBJImportUnit = CStr(Value).ToLower
                Case "OBJ_Import_Type" : Me.OBJImportType = CStr(Value).ToLower
                Case "OBJ_Export_Units" : Me.OBJExportUnit = CStr(Value).ToLower

                Case "OBJ_File_Format" : Me.OBJFormat = CStr(Value).ToLower
                Case "DAE_Export_Units" : Me.DAEExportUnit = CStr(Value).ToLower
                Case "STP_Export_Units" : Me.STPExportUnit = CStr(Value).ToLower
                Case "CWF_Byte_Format" : Me.CWFBytesFormat = CStr(Value).ToLower

                Case "Decimal_Delimiter" : Me.Delimiter = CStr(Value).ToLower
                ' These four assign the fields directly and bypass the property setters. The
                ' ToLower here gives the same stored form, but anything later added to those
                ' setters will not run on load.
                Case "Remove_Overlapping_Features" : _CheckOverlaps = CStr(Value).ToLower
                Case "Remove_Degeneracies_onLoad" : _CheckDegeneracy = CStr(Value).ToLower
                Case "Handle_Touching_Facets" : _SplitTouchingFacets = CStr(Value).ToLower
                Case "Check_PiercedFacets_OnLoad" : _CheckPierced = CStr(Value).ToLower

                ' WorkUnits, the mesh options and the delimiter all go through setters that
                ' lowercase again, so the double ToLower has no further effect.
                Case "Work_Units" : Me.WorkUnits = CStr(Value).ToLower
                Case "Volume_Mesh_MidsideNodes" : Me.VolumeMeshMidsideNodes = CStr(Value).ToLower
                Case "Surface_Mesh_Loading" : Me.SurfaceMeshLoading = CStr(Value).ToLower
                Case "Primary_Opacity" : Me.OpacityMain = CDbl(Value)
                Case "Auxiliary_Opacity" : Me.OpacityAux = CDbl(Value)
                ' Converted with CInt; the file form written by GetValues is a plain integer such
                ' as "1".
                Case "File_Load_Behavior" : Me.LoadBehavior = CInt(Value)
                ' These setters keep case, but the text read from a file written by GetValues is
                ' already lower case.
                Case "Flip_Normals_Of_Selected_Body" : Me.FlipNormalsOfSelectedBody = CStr(Value)
                Case "Export_Data_Sets" : Me.ExportGoodDataOnly = CStr(Value)

                Case "ViewType" : Me.ViewType = CStr(Value)
                Case "Nastran_Extension" : Me.NastranExtension = CStr(Value)
                Case "Nastran_Format" : Me.NastranFormat = CStr(Value)
                ' The Gmsh version text "2.2" is kept as a string and never parsed as a number, so
                ' locale decimal separators do not affect it.
                Case "Gmsh_Type" : Me.GmshType = CStr(Value)
                Case "Gmsh_Version" : Me.GmshVersion = CStr(Value)

                Case "Check_Geo_Node_Use" : Me.CheckGEONodes = CStr(Value)
                ' Only the field of view falls back on a parse error. The other numeric and
                ' Boolean keys let the conversion error escape to the constructor.
                Case "Viewer_FOV" : Try : Me.FieldOfView = CSng(Value) : Catch ex As Exception : Me.FieldOfView = 75 : End Try

            End Select
        End Sub
        ''' <summary>
        ''' Returns "" for a key with no case here.
        ''' </summary>
        Private Function GetValues(ByVal ParamName As String) As String
            ' Values are read through the getters. Saving therefore stores each getter's fallback
            ' into its field as a side effect, and an unset field is written as its fallback
            ' value.
            Dim _sv As String = ""
            Select Case ParamName
                ' ToString on a String returns the same text; it only matters for the non-string
                ' properties further down.
                Case "Icon_Size" : _sv = Me.IconsSize.ToString
                Case "Maximum_Processors" : _sv = Me.MaxProcessors

                Case "Last_Version_Check" : _sv = Me.LastVersCheck
                Case "CFG_Version" : _sv = Me.ConfigVersion
                Case "CFG_Status" : _sv = Me.ConfigStatus
                Case "Display_Option" : _sv = Me.GraphicalDisplayOptions
                Case "Fixer_SelectionMode" : _sv = Me.FixerSelectionMode
                Case "Item_Positions" : _sv = Me.ItemPositions
                Case "Startups_Before_Check_For_Update" : _sv = Me.StartupsBeforeCheckForUpdate

                Case "Show_Tools" : _sv = Me.showTools

                Case "Show_Startup_Error_Wizard" : _sv = Me.StartupErrorWiz
                Case "Show_Import_Units" : _sv = Me.ImportUnitInfo
                Case "Minimum_Face_Angle_Tetrahedron" : _sv = Me.minAngleTetra
                Case "Maximum_Face_Angle_Tetrahedron" : _sv = Me.maxAngleTetra
                Case "Minimum_Face_Angle_Pyramid" : _sv = Me.minAnglePyra
                Case "Maximum_Face_Angle_Pyramid" : _sv = Me.maxAnglePyra
                Case "Minimum_Face_Angle_Pentahedron" : _sv = Me.minAnglePenta
                Case "Maximum_Face_Angle_Pentahedron" : _sv = Me.maxAnglePenta
                Case "Minimum_Face_Angle_Hexahedron" : _sv = Me.minAngleHexa
                Case "Maximum_Face_Angle_Hexahedron" : _sv = Me.maxAngleHexa

                ' Doubles are written with the current culture and read back with CDbl, which also
                ' uses it. A file moved between locales with different decimal separators can
                ' therefore fail to load or yield other numbers.
                Case "Mouse_Sensitivity_X" : _sv = Me.MouseSensitivityX.ToString
                Case "Mouse_Sensitivity_y" : _sv = Me.MouseSensitivityY.ToString
                Case "Mouse_Sensitivity_Z" : _sv = Me.MouseSensitivityZ.ToString
                Case "Mouse_Sensitivity_Wheel" : _sv = Me.MouseSensitivityW.ToString

                Case "Spaceball_Sensitivity_Rx" : _sv = Me.SpaceballRotSensitivityX.ToString
                Case "Spaceball_Sensitivity_Ry" : _sv = Me.SpaceballRotSensitivityY.ToString
                Case "Spaceball_Sensitivity_Rz" : _sv = Me.SpaceballRotSensitivityZ.ToString
                Case "Spaceball_Sensitivity_Tx" : _sv = Me.SpaceballTransSensitivityX.ToString
                Case "Spaceball_Sensitivity_Ty" : _sv = Me.SpaceballTransSensitivityY.ToString
                Case "Spaceball_Sensitivity_Tz" : _sv = Me.SpaceballTransSensitivityZ.ToString

                ' Boolean.ToString gives "True" or "False", which the final ToLower turns into
                ' "true" or "false".
                Case "Spaceball_Enabled" : _sv = Me.UseSpaceball.ToString

                ' With the five defaults the result starts
                ' "LD,FFFFFF,0,0,-1,LD,FFFFFF,0.300000011920929,...". Each entry already starts
                ' with 'L' and none ends in a comma, so one comma is placed between neighbours
                ' before the whole line is lowercased.
                Case "Lights"
                    ' Counts entries actually written, so a skipped Nothing or empty entry at the
                    ' start does not cause a leading comma.
                    Dim _c As Integer = 0
                    For i As Integer = 0 To Me.Lights.Length - 1
                        Try
                            ' Nothing or empty entries are skipped and add no comma. An exception
                            ' on one entry drops only that entry.
                            If Not Me.Lights(i) Is Nothing AndAlso Me.Lights(i) <> "" Then
                                If _c > 0 Then
                                    ' A comma is added only when the text so far does not already
                                    ' end in one. Entries that kept a trailing comma on load are
                                    ' therefore not followed by a second comma on the next save.
                                    If Mid(_sv, Len(_sv), 1) <> "," Then _sv &= ","
                                End If
                                ' Entries without a leading 'L' get one, since the loader uses
                                ' that letter to tell entries apart.
                                If Mid(Me.Lights(i).ToString(), 1, 1).ToUpper <> "L" Then _sv &= "L"
                                ' ToString on a String returns the same text; reading Me.Lights
                                ' again is harmless because the getter rebuilds only when the
                                ' array is Nothing.
                                _sv &= Me.Lights(i).ToString()
                                _c += 1
                            End If
                        Catch
                        End Try
                    Next i


                ' Color.ToString gives "#AARRGGBB", so (255, 106, 111, 149) is written as
                ' "#FF6A6F95" and lowercased to "#ff6a6f95". ColorFromString's eight-digit branch
                ' reads that form back.
                Case "BackgroundColor_Top" : _sv = Me.BackgroundColor2DTop.ToString
                Case "BackgroundColor_Anaglyph_Top" : _sv = Me.BackgroundColor3DTop.ToString
                Case "BackgroundColor_Bottom" : _sv = Me.BackgroundColor2DBottom.ToString
                Case "BackgroundColor_Anaglyph_Bottom" : _sv = Me.BackgroundColor3DBottom.ToString

                Case "Stereo_Offset" : _sv = Me.Offset3D.ToString
                Case "Anaglyph_Color_Right" : _sv = Me.RH3DViewColor.ToString
                Case "Anaglyph_Color_Left" : _sv = Me.LH3DViewColor.ToString

                Case "Input_Decimal_Digits" : _sv = Me.RoundInputDecimals.ToString
                Case "Export_XAML_Decimal_Digits" : _sv = Me.RoundXAMLExportDecimals.ToString
                Case "Large_FE_Loader" : _sv = Me.UseLargeFELoading.ToString

                ' A loaded "BINARY" is written back as "binary" by the final ToLower, so the file
                ' form stays lower case across loads.
                Case "STL_Export_Type" : _sv = Me.SaveSTLasBinary.ToString
                Case "STL_Import_Units" : _sv = Me.STLImportUnit.ToString
                Case "STL_Export_Units" : _sv = Me.STLExportUnit.ToString
                Case "OBJ_Import_Units" : _sv = Me.OBJImportUnit.ToString
                Case "OBJ_Import_Type" : _sv = Me.OBJImportType.ToString
                Case "OBJ_Export_Units" : _sv = Me.OBJExportUnit.ToString

                Case "OBJ_File_Format" : _sv = Me.OBJFormat
                Case "DAE_Export_Units" : _sv = Me.DAEExportUnit.ToString
                Case "STP_Export_Units" : _sv = Me.STPExportUnit.ToString
                Case "CWF_Byte_Format" : _sv = Me.CWFBytesFormat.ToString

                Case "Decimal_Delimiter" : _sv = Me.Delimiter.ToString
                Case "Remove_Overlapping_Features" : _sv = Me.CheckOverlaps.ToString
                Case "Remove_Degeneracies_onLoad" : _sv = Me.CheckDegeneracy.ToString
                ' ToLower here and ToString on the other keys give the same saved text, since the
                ' result is lowercased below anyway.
                Case "Handle_Touching_Facets" : _sv = Me.SplitTouchingFacets.ToLower
                Case "Check_PiercedFacets_OnLoad" : _sv = Me.CheckPierced.ToString

                Case "Work_Units" : _sv = Me.WorkUnits.ToString
                Case "Volume_Mesh_MidsideNodes" : _sv = Me.VolumeMeshMidsideNodes.ToString
                Case "Surface_Mesh_Loading" : _sv = Me.SurfaceMeshLoading.ToString
                Case "Primary_Opacity" : _sv = Me.OpacityMain.ToString
                Case "Auxiliary_Opacity" : _sv = Me.OpacityAux.ToString
                Case "File_Load_Behavior" : _sv = Me.LoadBehavior.ToString
                Case "Flip_Normals_Of_Selected_Body" : _sv = Me.FlipNormalsOfSelectedBody.ToString
                Case "Export_Data_Sets" : _sv = Me.ExportGoodDataOnly

                Case "ViewType" : _sv = Me.ViewType
                Case "Nastran_Extension" : _sv = Me.NastranExtension
                Case "Nastran_Format" : _sv = Me.NastranFormat
                Case "Gmsh_Type" : _sv = Me.GmshType
                Case "Gmsh_Version" : _sv = Me.GmshVersion

                Case "Check_Geo_Node_Use" : _sv = Me.CheckGEONodes
                ' Single.ToString uses the current culture, so 75 is written as "75" and a
                ' fractional angle uses the local decimal separator.
                Case "Viewer_FOV" : _sv = Me.FieldOfView.ToString
            End Select

            ' Every value is lowercased before writing. "Standard" is stored as "standard", True
            ' as "true" and colours as "#ff6a6f95", so loading never restores mixed case.
            _sv = _sv.ToLower
            Return _sv
        End Function

        ''' <summary>
        ''' Path of the settings file. The constructor sets it before any load or save, and every
        ''' file access reads it again.
        ''' </summary>
        Private _settingsFile As String
        Public Property ExternalFile() As String
            Get
                Return _settingsFile
            End Get
            Set(ByVal value As String)
                _settingsFile = value
            End Set
        End Property


        ''' <summary>
        ''' File.GetLastWriteTime does not throw for a missing file; it returns a fixed early time
        ''' instead. A Nothing path does make it throw.
        ''' </summary>
        Public ReadOnly Property FileDate() As DateTime
            Get
                Return IO.File.GetLastWriteTime(ExternalFile)
            End Get
        End Property

        ''' <summary>
        ''' Set only by the constructor when a language object is passed, and used only for the
        ''' error messages there.
        ''' </summary>
        Private _lang As moduleLANG.LanguageData

#End Region


#Region "Private-Impl"

        ''' <summary>
        ''' SetDefaultValues overwrites anything already loaded, so on the load-failure path the
        ''' partly applied file values are discarded before saving.
        ''' </summary>
        Private Sub SaveDefaultCFG(ByVal RunReg As Boolean)

            ' Defaults are set before saving, so a newly created file carries every key.
            SetDefaultValues()
            SaveToFile()

        End Sub


        ''' <summary>
        ''' Uploads Data as a single binary file over FTP with SSL. The file is named from the
        ''' current UTC time, so uploads in different seconds get different names.
        ''' </summary>
        Private Sub SendReg(ByVal Data() As Byte)

            Dim timeZoneInfo = TimeZone.CurrentTimeZone
            Dim currentDateTime = DateTime.Now

            ' Converts the local current time to UTC using the local zone's rules.
            Dim utcDateTime = timeZoneInfo.ToUniversalTime(currentDateTime)

            ' TimeSpan.ToString of a negative offset looks like "-05:00:00", and its first three
            ' characters give "-05".
            Dim LInfo = timeZoneInfo.GetUtcOffset(currentDateTime)
            Dim CTime = utcDateTime.ToString & Mid(LInfo.ToString, 1, 3)

            Dim sitename = "ftp://uploads.example"

            Dim offsetTime = Mid(LInfo.ToString, 1, 3)

            ' The upload name is the UTC time as 14 digits (yyyyMMddHHmmss), then "_" and the
            ' first three characters of the UTC offset with '-' written as 'n'; an offset of
            ' -05:00 gives "_n05".
            CTime = Format(utcDateTime.Year, "0000")
            CTime &= Format(utcDateTime.Month, "00")
            CTime &= Format(utcDateTime.Day, "00")
            CTime &= Format(utcDateTime.Hour, "00")
            CTime &= Format(utcDateTime.Minute, "00")
            CTime &= Format(utcDateTime.Second, "00")


            ' Replacing the sign keeps '-' out of the remote file name.
            offsetTime = offsetTime.Replace("-", "n")
            offsetTime = offsetTime.Replace("+", "p")

            CTime &= "_" & offsetTime

            ' The ftp scheme makes WebRequest.Create return an FtpWebRequest. The assignment
            ' relies on implicit narrowing, which compiles only with Option Strict Off.
            Dim FtpRq As System.Net.FtpWebRequest = System.Net.WebRequest.Create(sitename & "/" & CTime & ".bin")

            FtpRq.Credentials = New System.Net.NetworkCredential("<ftp-user>", "<ftp-password>")
            FtpRq.Method = System.Net.WebRequestMethods.Ftp.UploadFile
            ' With EnableSsl set, a server that does not support encrypted FTP makes
            ' GetRequestStream throw.
            FtpRq.EnableSsl = True
            ' GetRequestStream connects, logs in and starts the upload. Connection or login errors
            ' surface here and escape to the caller.
            Dim str = FtpRq.GetRequestStream

            str.Write(Data, 0, Data.Length)

            ' Closing the request stream finishes the transfer; Dispose after Close has no further
            ' effect.
            str.Close()
            str.Dispose()

        End Sub

        ''' <summary>
        ''' Returns "" when the key is absent or has no non-blank value, which LoadFromFile treats
        ''' as missing. If the file cannot be opened, the exception escapes to LoadFromFile.
        ''' </summary>
        Private Function FileValue(ByVal ParameterName As String) As String
            ' The whole file is reopened and read once per key. With the 72 keys in ParamNames and
            ' a 72-line file, one load reads about 5,184 lines.
            Dim sr As New System.IO.StreamReader(ExternalFile)
            Dim str As String

            ' Lines are split on '=' and each part is trimmed, so "Icon_Size = small" yields
            ' "small", and a value may contain spaces and '/'. A value must avoid '=' to survive a
            ' save and load.
            Dim delim() As Char = {"="c}
            ' Stays "" unless a matching line with a non-blank value is found.
            Dim value As String = ""
            While Not sr.EndOfStream
                str = sr.ReadLine
                ' Any line that contains the key anywhere, ignoring case, is examined. The exact
                ' token test below then keeps only lines where the key stands as its own token, so
                ' a key never picks up the value of a longer key that merely contains it.
                If InStr(str.ToUpper, ParameterName.ToUpper, CompareMethod.Text) > 0 Then
                    ' Empty parts are dropped, so "Icon_Size==small" still yields "small". "X =
                    ' a=b" splits into three parts and yields only "a".
                    Dim sarr() As String = str.Split(delim, StringSplitOptions.RemoveEmptyEntries)
                    For i As Integer = 0 To sarr.Length - 1
                        ' The key may match any part of the line, not only the text before the
                        ' first '='. A line whose value part equals a key name would also be read
                        ' as that key.
                        If sarr(i).Trim.ToUpper = ParameterName.ToUpper Then
                            ' Takes the first non-blank part after the key, skipping parts that
                            ' hold only spaces.
                            For j As Integer = i + 1 To sarr.Length - 1
                                If sarr(j).Trim <> "" Then
                                    value = sarr(j).Trim
                                    ' The first line in the file that carries the key wins, and
                                    ' later duplicates are ignored. Exit While still falls through
                                    ' to sr.Close.
                                    Exit While
                                End If
                            Next
                        End If
                    Next
                End If
            End While
            ' Closed on the normal path and after Exit While alike.
            sr.Close()
            Return value
        End Function

        ''' <summary>
        ''' Parses the colour text written by GetValues, or a hand-edited six-digit form, into a WPF
        ''' Color.
        ''' </summary>
        Private Function ColorFromString(ByVal str As String) As System.Windows.Media.Color
            ' Braces, '#' and spaces are stripped first, so "{#FF6A6F95}" and "ff 6a 6f 95" parse
            ' the same.
            str = str.Replace("{", "")
            str = str.Replace("}", "")
            str = str.Replace("#", "")
            str = str.Replace(" ", "")

            ' All four start at 0. In the eight-digit branch, bad hex throws before they are used,
            ' so no half-built colour is returned from there.
            Dim a, r, g, b As Byte

            ' Fewer than 8 hex digits are read as RRGGBB with alpha FF, so "6a6f95" gives (255,
            ' 106, 111, 149). If a pair fails to parse, that component and the later ones keep the
            ' grey &H96 (150) set above, while earlier components keep their parsed values.
            If str.Length < 8 Then
                Try
                    a = &HFF
                    r = &H96
                    g = &H96
                    b = &H96
                    ' Example "6a6": r becomes 106 and g becomes CByte("&h6"), which is 6.
                    ' CByte("&h") for b then throws, so b stays 150 and the result is (255, 106,
                    ' 6, 150).
                    r = CByte("&h" & Mid(str, 1, 2))
                    g = CByte("&h" & Mid(str, 3, 2))
                    b = CByte("&h" & Mid(str, 5, 2))
                Catch ex As Exception

                End Try
            Else
                ' The 8-digit form is AARRGGBB, as Color.ToString writes it: "#ff6a6f95" gives
                ' (255, 106, 111, 149). Digits past the eighth are ignored. This branch has no
                ' Try, so bad hex here fails the whole load.
                a = CByte("&h" & Mid(str, 1, 2))
                r = CByte("&h" & Mid(str, 3, 2))
                g = CByte("&h" & Mid(str, 5, 2))
                b = CByte("&h" & Mid(str, 7, 2))
            End If


            ' An all-zero result, such as "#00000000", is treated by the colour getters as unset
            ' and turns into their fallback on the next read.
            Return System.Windows.Media.Color.FromArgb(a, r, g, b)
        End Function


#End Region

#Region "Public-Impl"

        ''' <summary>
        ''' The object is fully usable after construction even when the file could not be read or
        ''' written; failures are shown in a message box rather than thrown.
        ''' </summary>
        Public Sub New(ByVal FileName As String, ByRef LangObject As moduleLANG.LanguageData)

            ' Set first, because the existence check, the load and the default save all read
            ' ExternalFile.
            Me.ExternalFile = FileName

            ' Set only when a language object is supplied. It then selects the translated messages
            ' below; otherwise the English texts are shown.
            Dim l_restart_in_english_on_fail As Boolean = False

            ' Only an assignment and a Nothing test happen here. A language object passed as
            ' Nothing leaves _lang unset, so the untranslated messages are used.
            Try
                If LangObject IsNot Nothing Then
                    _lang = LangObject
                    l_restart_in_english_on_fail = True
                End If
            Catch ex As Exception

            End Try

            Try
                ' A missing file is created with defaults. If the file exists but fails to load,
                ' the error is shown and defaults are then written over it, so its previous
                ' contents are lost.
                If Not FileIO.FileSystem.FileExists(ExternalFile) Then
                    SaveDefaultCFG(True)
                Else
                    Try
                        ' LoadFromFile starts from defaults, so keys missing from an older file
                        ' take default values and are added on the next save.
                        LoadFromFile()
                    Catch ex As Exception

                        If l_restart_in_english_on_fail Then 'if a language object was passed,use its language dll to display the error
                            MsgBox(_lang.Translate("Error", ": ") & vbNewLine & ex.Message & vbNewLine & _lang.Translate("Setting Configuration Defaults", "."))
                        Else
                            MsgBox("Error: " & vbNewLine & ex.Message & vbNewLine & "Setting Configuration Defaults.")
                        End If

                        ' If writing the defaults fails too, the exception reaches the outer Catch
                        ' and the second message is shown.
                        SaveDefaultCFG(False)
                    End Try
                End If
            Catch ex As Exception
                ' Reached when the defaults cannot be written or the file cannot be opened. The
                ' object is still constructed and keeps whatever values were set before the
                ' failure.
                If l_restart_in_english_on_fail Then 'if a language object was passed,use its language dll to display the error
                    MsgBox(_lang.Translate("Error Creating/Reading configuration file. Please make sure you have full rights to read/write to the installation directory", "."), MsgBoxStyle.Critical)
                Else
                    MsgBox("Error Creating/Reading configuration file. Please make sure you have full rights to read/write to the installation directory.", MsgBoxStyle.Critical)
                End If


            End Try

        End Sub


        ''' <summary>
        ''' Can be called again to reload. It first resets every value to its default, so changes
        ''' made in memory since the last save are discarded.
        ''' </summary>
        Public Sub LoadFromFile()
            ' ParamNames builds and sorts a new list, so it is fetched once and reused for every
            ' key.
            Dim _array As ArrayList = Me.ParamNames
            ' Keys are applied in the sorted order of ParamNames. A conversion failure for one key
            ' (CDbl, CInt, CBool, or an 8-digit colour with bad hex) escapes from here and leaves
            ' earlier keys applied and later ones at their defaults. The constructor then replaces
            ' everything with defaults.
            SetDefaultValues()
            For i As Integer = 0 To _array.Count - 1

                ' FileValue reopens the file for this key and returns the trimmed value of the
                ' first matching line.
                Dim _v As String = FileValue(CStr(_array(i)))
                ' Whitespace-only values were already trimmed to "" in FileValue, so they also
                ' count as missing.
                If _v <> "" Then
                    SetValues(CStr(_array(i)), _v)
                Else
                    ' A key absent from the file is skipped and keeps its default value.
                End If

            Next
        End Sub

        ''' <summary>
        ''' Writes every key in sorted order as "key=value" with no spaces, for example
        ''' "Work_Units=mm". Call it after changing properties to persist them; nothing here saves
        ''' automatically.
        ''' </summary>
        Public Sub SaveToFile()
            Dim _array As New ArrayList
            _array = Me.ParamNames
            Dim _v As String = ""
            ' StreamWriter with a path truncates and rewrites the whole file. A key whose value
            ' cannot be produced is left out, and the rest are still written.
            Dim sw As New System.IO.StreamWriter(ExternalFile)
            For i As Integer = 0 To _array.Count - 1
                Try
                    _v = GetValues(CStr(_array(i)))
                    ' FileValue trims both sides, so hand-edited lines with spaces around '='
                    ' still load.
                    sw.WriteLine(_array(i).ToString & "=" & _v)
                Catch ex As Exception
                End Try
            Next
            ' Close flushes the buffered lines. Errors for single keys are caught in the loop, so
            ' Close is reached unless the writer itself fails.
            sw.Close()

        End Sub

#End Region

    End Class
End Module
