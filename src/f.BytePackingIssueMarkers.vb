' Packs booleans, floats and integers into compact byte forms and back, and gathers model-topology
' issue markers for display. GetIssueLocations reads the shared Bodies, BodiesDisplay, Edges and
' Vertices arrays after AssociateEdges and RemoveDegenerateFeatures have run. It turns full-body
' features, edges with unexpected full-body use counts and zero-length edges into marker points
' with labels, then buckets them by a numeric code. GetXArrowData supplies fixed facet and vertex
' text lines for an arrow pointing along +X. Option Compare Text makes every string = and <> here
' case-insensitive, so checks against "FULL" also match other casings.
Option Compare Text

#Region "Imports"

Imports System.Collections.Generic
Imports System.Text
Imports System.Windows.Controls
Imports System.Windows.Forms.VisualStyles
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Runtime.InteropServices
Imports System.Web.Script.Serialization
Imports InStep.modGlobals
Imports InStep.modMeshClasses

Imports System.Drawing

#End Region

Partial Public Class f
    Inherits System.Windows.Window

#Region "Global Variable Declarations"
#Region "Model Tree Data"
    ' Bodies
    Private ErrorPointer() As ErrorIndicator
#End Region
#End Region

#Region "Support Routines and Functions"
    ''' <summary>
    ''' Element B of Bits weighs 2^B, so bit order is least significant first, and the summed weight
    ''' is multiplied by 8 before it becomes the Byte result.
    ''' </summary>
    Private Function ByteFrom4Bits(ByVal Bits() As Boolean) As Byte
        '********************************************************************************************************
        'Takes an array of 4 boolean 'bits' and converts it to a byte value.
        '********************************************************************************************************
        Dim B As Integer
        ' A Double because Math.Pow returns Double; the total is narrowed to Byte only at the
        ' final assignment, which throws OverflowException if the scaled total passes 255.
        Dim T As Double

        T = 0

        For B = 0 To 4
            If Bits(B) Then
                T = T + System.Math.Pow(2, B)
            End If
        Next

        ByteFrom4Bits = T * 8

    End Function
    ''' <summary>
    ''' Builds the result by concatenation, one Chr per byte in array order. Chr maps codes 128 to
    ''' 255 through the current ANSI code page, so those characters depend on the system settings.
    ''' </summary>
    Private Function CharsFromBytes(ByVal Bytes() As Byte) As String
        '********************************************************************************************************
        'Takes an array of Bytes and returns a string of all corresponding ascii characters.
        '********************************************************************************************************
        Dim B As Integer
        CharsFromBytes = ""
        For B = 0 To Bytes.Length - 1
            CharsFromBytes = CharsFromBytes & Chr(Bytes(B))
        Next

    End Function
    ''' <summary>
    ''' Packs eight booleans per byte, least significant bit first: element B+BN sets bit BN of byte
    ''' B\8. For example, {True, False, True} is padded to eight with False and packs to one byte of
    ''' value 5. The function returns Byte() whatever its name suggests.
    ''' </summary>
    Private Function CharsFromBoolean(ByVal Bools() As Boolean) As Byte()
        '********************************************************************************************************
        'Takes an array of Bools and packs them into array of bytes
        '********************************************************************************************************
        Dim BC As Integer
        Dim B As Integer
        Dim BN As Integer
        Dim TChars() As Byte
        Dim _Byte As Integer

        ' Sized for whole groups of eight. When the length is not a multiple of eight, the check
        ' below pads Bools with False up to the next multiple and resizes TChars to match, so 10
        ' booleans become 16 and two bytes.
        ReDim TChars(Bools.Length \ 8 - 1)

        If Bools.Length \ 8 <> CSng(Bools.Length / 8) Then
            ' ReDim Preserve makes a new array bound only to the local parameter, so the caller's
            ' array keeps its original length.
            ReDim Preserve Bools((Bools.Length \ 8 + 1) * 8 - 1)
            ReDim TChars(Bools.Length \ 8 - 1)
        End If

        For B = 0 To Bools.Length - 1 Step 8
            ' Each group starts from zero so bits from the previous byte don't carry over.
            _Byte = 0
            For BN = 0 To 7
                If Bools(B + BN) Then
                    _Byte = _Byte + CInt(Math.Pow(2, BN))
                End If
            Next
            ' The Integer fits in a Byte because eight bits sum to at most 255.
            TChars(BC) = _Byte
            BC = BC + 1
        Next

        CharsFromBoolean = TChars

    End Function
    ''' <summary>
    ''' Reverses the CharsFromBoolean packing. Byte J expands to elements J*8 through J*8+7, with
    ''' bit C going to element J*8+C, so byte 5 gives True, False, True, then five False. The output
    ''' is always eight times the input length.
    ''' </summary>
    Private Function BooleandFromChars(ByVal B() As Byte) As Boolean()
        '********************************************************************************************************
        'Takes an array of bytes and unpacks them into an array of Bools
        '********************************************************************************************************
        Dim TC As Integer
        Dim J As Integer
        Dim C As Integer
        Dim TBytes As Byte
        Dim TBooleans() As Boolean

        ReDim TBooleans(B.Length * 8 - 1)
        TC = 0

        For J = 0 To B.Length - 1
            TBytes = B(J)
            For C = 0 To 7
                ' Masks bit C out of the byte; the masked value equals 2^C only when that bit is
                ' set and is zero otherwise.
                If CByte((1 << C) And TBytes) = System.Math.Pow(2, C) Then
                    TBooleans(TC) = True
                Else
                    TBooleans(TC) = False
                End If
                ' TC runs on across bytes, which yields the J*8+C position without recomputing it.
                TC = TC + 1
            Next
        Next

        BooleandFromChars = TBooleans

    End Function

    ''' <summary>
    ''' Scales by 8388607 (2^23-1) into 24 bits. Bits 0 to 22 hold the magnitude and bit 23
    ''' (8388608) marks a negative value, with bytes written least significant first. Example: 0.5
    ''' gives 4194303.5, rounded to even 4194304 (0x400000), so the bytes are 0, 0, 64. For -0.5,
    ''' 8388608 is added to give 12582912 and the bytes 0, 0, 192.
    ''' </summary>
    Private Function ThreeByteFloat(ByVal Float As Double) As Byte()
        '********************************************************************************************************
        'Store a floating point number in three bytes
        '********************************************************************************************************
        Dim IFloat As Integer
        Dim TByte() As Byte
        Try


            If Float >= 0 Then
                ' Implicit Double-to-Integer conversion rounds halves to the nearest even number,
                ' not toward zero.
                IFloat = Float * 8388607
            Else
                IFloat = CInt((-Float) * 8388607) + 8388608
            End If
            ReDim TByte(2)
            TByte(0) = IFloat Mod 256
            TByte(1) = (IFloat >> 8) Mod 256
            ' For large magnitudes the top byte or the Integer itself overflows. The narrowing
            ' then throws, and the Catch returns three zero bytes, the same as an input of 0.
            TByte(2) = IFloat >> 16
        Catch ex As Exception
            IFloat = 0
            ReDim TByte(2)
        End Try

        ThreeByteFloat = TByte

    End Function
    ''' <summary>
    ''' Uses the same scheme in 16 bits: magnitude times 32767 in bits 0 to 14, bit 15 (32768) for
    ''' negatives, low byte first. Example: 0.25 gives 8191.75, rounded to 8192, so the bytes are 0,
    ''' 32. For -0.25, 8192 + 32768 = 40960, giving 0, 160.
    ''' </summary>
    Private Function TwoByteFloat(ByVal Float As Double) As Byte()
        '********************************************************************************************************
        'Store a floating point number in two bytes
        '********************************************************************************************************
        Dim IFloat As Integer
        Dim TByte() As Byte
        Try

            If Float >= 0 Then
                IFloat = Float * 32767
            Else
                IFloat = CInt((-Float) * 32767) + 32768
            End If
            ReDim TByte(1)
            TByte(0) = IFloat Mod 256
            ' Inputs that overflow on narrowing throw here, and the Catch returns two zero bytes.
            TByte(1) = IFloat >> 8
        Catch ex As Exception
            IFloat = 0
            ReDim TByte(1)
        End Try

        TwoByteFloat = TByte

    End Function
    ''' <summary>
    ''' The single-byte form puts the magnitude times 127 in the low seven bits and adds 128 for
    ''' negatives. Example: 0.5 gives 63.5, rounded to even 64; -0.5 gives 64 + 128 = 192. An
    ''' overflow on narrowing is caught and yields 0.
    ''' </summary>
    Private Function OneByteFloat(ByVal Float As Double) As Byte
        '********************************************************************************************************
        'Store a floating point number in one byte
        '********************************************************************************************************
        Dim IFloat As Integer
        Dim TByte As Byte
        Try


            If Float >= 0 Then
                IFloat = Float * 127
            Else
                IFloat = CInt((-Float) * 127) + 128
            End If
            TByte = IFloat
        Catch ex As Exception
            IFloat = 0
            TByte = 0
        End Try

        OneByteFloat = TByte

    End Function
    ''' <summary>
    ''' Treats Bytes(0) as most significant: value = b0*65536 + b1*256 + b2. Totals above 8388607
    ''' have bit 23 set and decode negative. For example, 12582912 gives (8388608-12582912)/8388607
    ''' = -4194304/8388607, about -0.5. At least three elements are required.
    ''' </summary>
    Private Function FloatFromThreeBytes(ByVal Bytes() As Byte) As Double
        '********************************************************************************************************
        'Read a floating point number from three bytes
        '********************************************************************************************************
        Dim IFloat As Integer

        IFloat = Bytes(0) * 65536 + Bytes(1) * 256 + Bytes(2)
        If IFloat > 8388607 Then
            FloatFromThreeBytes = (8388608 - IFloat) / 8388607
        Else
            FloatFromThreeBytes = IFloat / 8388607
        End If


    End Function
    ''' <summary>
    ''' Computes b0*256 + b1, and totals over 32767 decode negative. For example, 40960 gives
    ''' (32768-40960)/32767 = -8192/32767, about -0.25.
    ''' </summary>
    Private Function FloatFromTwoByte(ByVal Bytes() As Byte) As Double
        '********************************************************************************************************
        'Read a floating point number from two bytes
        '********************************************************************************************************
        Dim IFloat As Integer

        IFloat = Bytes(0) * 256 + Bytes(1)
        If IFloat > 32767 Then
            FloatFromTwoByte = (32768 - IFloat) / 32767
        Else
            FloatFromTwoByte = IFloat / 32767
        End If


    End Function
    ''' <summary>
    ''' Byte 192 decodes to (128-192)/127 = -64/127, about -0.504, and byte 64 to 64/127, about
    ''' 0.504, so the rounding in OneByteFloat does not round-trip exactly.
    ''' </summary>
    Private Function FloatFromOneByte(ByVal _Byte As Byte) As Double
        '********************************************************************************************************
        'Read a floating point number from one byte
        '********************************************************************************************************
        If _Byte > 127 Then
            FloatFromOneByte = (128 - CInt(_Byte)) / 127
        Else
            FloatFromOneByte = _Byte / 127
        End If


    End Function
    ''' <summary>
    ''' Returns the four bytes from BitConverter in the platform's byte order, least significant
    ''' first when BitConverter.IsLittleEndian is true.
    ''' </summary>
    Private Function ToByteInt(ByVal Int As Integer) As Byte()
        '********************************************************************************************************
        'Store an integer in four bytes
        '********************************************************************************************************
        ToByteInt = BitConverter.GetBytes(Int)

    End Function

    '********************************************************************************************************
    'Assign issues zeros an error pointer array if it currently exists
    '********************************************************************************************************
    Private Function GetIssueLocations() As IntegerArrayList()
        '********************************************************************************************************
        'Get the error locations
        '********************************************************************************************************
        Try


            ' Collects markers as a position, a code and a label each. It returns 124
            ' IntegerArrayList buckets, where bucket N holds the positions of code N and bucket
            ' N+100 the matching labels in the same order. Code 1 marks full-body features, codes
            ' 20, 21 and 23 mark edges by full-body use count, and code 3 marks zero-length edges.
            ' Nothing is returned when no issue was recorded or when any exception occurs, because
            ' the Catch is empty. ErrorPointer is dropped first even when nothing new is found.
            ErrorPointer = Nothing

            ' MP, PC and PCS are parallel lists: each position, its code and its label are added
            ' together, so index N lines up across all three.
            Dim MP As New List(Of Point3D)
            Dim PC As New List(Of Integer)
            Dim PCS As New List(Of String)
            Dim ErrorFound As Boolean = False
            Dim BN As Integer
            Dim E As Integer
            Dim V As Integer
            Dim FE As Integer
            Dim PointCount As Integer = 0
            Dim Feature() As String = {}
            Dim TStr() As String
            ' Feature entries are split on ';', with field 0 read as a body index and field 1 as a
            ' feature index within that body.
            Dim Del() = New Char() {CType(";", Char)}
            Dim P As Integer


            ' These run before anything below reads edge associations or Feature. Feature starts
            ' empty and is read after this call, so it must come back holding body;feature
            ' entries.
            AssociateEdges()
            RemoveDegenerateFeatures(Feature, False)

            '===================================================================================================================
            'Show perimeter error locations for full facets
            '===================================================================================================================
            Dim SD() As String
            ' Filters Feature down to entries whose body is displayed FULL, compacting them into
            ' SD; if none pass, SD is resized to an empty array.
            If Feature IsNot Nothing AndAlso Feature.Length > 0 Then
                ReDim SD(Feature.Length - 1)
                P = 0
                For FE = 0 To Feature.Length - 1
                    TStr = Feature(FE).Split(Del)

                    If BodiesDisplay(CInt(TStr(0))).Representation = "FULL" Then
                        SD(P) = Feature(FE)
                        P = P + 1
                    End If
                Next
                ReDim Preserve SD(P - 1)
                Feature = SD
                ErrorFound = True

                For FE = 0 To Feature.Length - 1
                    TStr = Feature(FE).Split(Del)
                    Dim TF As FeatureGeom = Bodies(CInt(TStr(0))).Feature(CInt(TStr(1)))

                    ' Each edge contributes both endpoints, so a vertex shared by two edges counts
                    ' twice and the marker is the mean of 2 x edge-count points. For a square face
                    ' of four edges, eight points are averaged, each corner twice, giving the
                    ' square's centre.
                    Dim EP(TF.Edge.Length * 2 - 1) As Point3D
                    For ET As Integer = 0 To TF.Edge.Length - 1
                        EP(ET * 2) = Vertices(Edges(TF.Edge(ET)).P(0)).Location
                        EP(ET * 2 + 1) = Vertices(Edges(TF.Edge(ET)).P(1)).Location
                    Next
                    TF = Nothing

                    Dim FX As Double = 0
                    Dim FY As Double = 0
                    Dim FZ As Double = 0
                    For V = 0 To EP.Length - 1
                        FX = FX + EP(V).X
                        FY = FY + EP(V).Y
                        FZ = FZ + EP(V).Z
                    Next
                    MP.Add(New Point3D(FX / EP.Length, FY / EP.Length, FZ / EP.Length))
                    PC.Add(1)
                    ' The label names the body and the feature, so body 3, feature 7 gives "B3F7"
                    ' with code 1.
                    PCS.Add("B" & CInt(TStr(0)) & "F" & CInt(TStr(1)))
                    PointCount = PointCount + 1
                Next
            End If


            ' EI counts, per edge index, how many full-body feature references each edge has. It
            ' starts with one slot per edge and grows if a feature references a higher index.
            Dim EI(Edges.Length - 1) As Integer
            For BN = 0 To Bodies.Length - 1
                '***************************************************************************************************************
                'Show wireframe and non-planar perimeter issues only for 'wire' bodies
                '***************************************************************************************************************
                If BodiesDisplay(BN).Representation <> "FULL" Then
                    For FE = 0 To Bodies(BN).Feature.Length - 1
                        For E = 0 To Bodies(BN).Feature(FE).Edge.Length - 1
                            V = Bodies(BN).Feature(FE).Edge(E)
                            '***************************************************************************************************************
                            If V > EI.Length - 1 Then
                                ReDim Preserve EI(V)
                            End If
                            EI(V) = 2
                        Next
                    Next
                Else
                    '*******************************************************************************************************************
                    ' For full bodies, flag all edges that are NOT associated with more than one body - this makes it easier to find
                    ' unused vertices when solids or surfaces are selected by themselves.
                    '*******************************************************************************************************************
                    For FE = 0 To Bodies(BN).Feature.Length - 1
                        For E = 0 To Bodies(BN).Feature(FE).Edge.Length - 1
                            V = Bodies(BN).Feature(FE).Edge(E)
                            '***************************************************************************************************************
                            If V > EI.Length - 1 Then
                                ReDim Preserve EI(V)
                            End If
                            ' Adds one for each reference from a feature of a full body.
                            EI(V) += 1
                        Next
                    Next
                End If

            Next
            For E = 0 To EI.Length - 1
                ' An edge referenced by one full-body feature has EI 1 and gets code 21. A used
                ' edge with no references gets 20, three references give 23, and anything above
                ' three is clamped to 23.
                If EI(E) <> 2 Then
                    If Edges(E).UseEdge Then
                        '*********************************************************************************************************
                        'Edge is ONLY associated with one full body OR is a frame edge of a surfaces
                        '*********************************************************************************************************
                        If Not ErrorFound Then ErrorFound = True

                        ' The marker sits at the edge midpoint, the average of its two endpoint
                        ' locations.
                        Dim FX As Double = 0.5 * (Vertices(Edges(E).P(0)).Location.X + Vertices(Edges(E).P(1)).Location.X)
                        Dim FY As Double = 0.5 * (Vertices(Edges(E).P(0)).Location.Y + Vertices(Edges(E).P(1)).Location.Y)
                        Dim FZ As Double = 0.5 * (Vertices(Edges(E).P(0)).Location.Z + Vertices(Edges(E).P(1)).Location.Z)
                        MP.Add(New Point3D(FX, FY, FZ))
                        PCS.Add("E" & E.ToString)
                        '*********************************************************************************************************

                        If EI(E) <= 3 Then
                            PC.Add(20 + EI(E))
                        Else
                            PC.Add(23)
                        End If

                    End If

                End If
            Next

            '***************************************************************************************************************
            'Get the Edges with unused vertices - do this last so these override any other error indicators
            '***************************************************************************************************************
            Dim EC(Edges.Length - 1) As String
            ' EC gets one sortable key per used edge: a 13-character length field from Format,
            ' then an eight-digit edge index, so the index is read back from character 14 on.
            ' Edges whose AssocBody lies outside BodiesDisplay get no key.
            Dim EII As Integer = -1
            Dim Edge As EdgeGeom
            For E = 0 To Edges.Length - 1
                Edge = Edges(E)
                If Edge.UseEdge Then
                    '***************************************************************************************************************
                    'Key each used edge by its length and index
                    '***************************************************************************************************************
                    Dim BI As Integer = Edge.AssocBody
                    If BI < BodiesDisplay.Length Then
                        If BodiesDisplay(BI).Representation = "FULL" Then
                            Dim EV As Vector3D = Point3D.Subtract(Vertices(Edge.P(0)).Location, Vertices(Edge.P(1)).Location)
                            EII = EII + 1
                            ' A zero length formats as "0.00000000E00", so edge 42 with zero
                            ' length keys as "0.00000000E0000000042".
                            EC(EII) = Format(EV.Length, "0.00000000E00") & Format(E, "00000000")
                        Else
                            EII = EII + 1
                            ' Edges of non-full bodies get a fixed large length, so their keys
                            ' never read as zero and sort after zero keys.
                            EC(EII) = "1.00000000E09" & Format(E, "00000000")
                        End If
                    End If

                    Edge = Nothing
                End If
            Next
            '***************************************************************************************************************
            ReDim Preserve EC(EII)
            ' Sorting the strings puts keys starting with "0" ahead of those starting with 1 to 9,
            ' so all zero-length edges come first.
            Array.Sort(EC)
            '***************************************************************************************************************
            'Show unused edges - these will all start with zero in the sorted array
            '***************************************************************************************************************
            For E = 0 To EC.Length - 1
                ' Reads the 13-character length field back as a number and stops at the first
                ' positive length, since no zero key can follow it. Each zero-length edge is
                ' marked at its first vertex with code 3 and the label "E" plus its index.
                If CDbl(Mid(EC(E), 1, 13)) = 0 Then
                    ErrorFound = True
                    MP.Add(Vertices(Edges(CInt(Mid(EC(E), 14))).P(0)).Location)
                    PC.Add(3)
                    PCS.Add("E" & CInt(Mid(EC(E), 14)).ToString)
                ElseIf CDbl(Mid(EC(E), 1, 13)) > 0 Then
                    Exit For
                End If
            Next
            '***************************************************************************************************************
            'Setup a series of array lists to hold vertices used for topology checks
            '***************************************************************************************************************
            Dim VALS(123) As IntegerArrayList
            ' All slots 0 to 123 get an empty list, so callers can read any bucket without a
            ' Nothing check. Only 1, 3, 20, 21, 23 and 101, 103, 120, 121, 123 are filled below.
            For V = 0 To 123
                VALS(V) = New IntegerArrayList
            Next
            '***************************************************************************************************************
            'Sort the point ID's into array lists for each specified color
            '***************************************************************************************************************
            For V = 0 To MP.Count - 1
                ' Code 22 has no bucket and any unlisted code falls through. Each kept point goes
                ' to VALS(code) and its label to VALS(code+100).
                Select Case PC(V)
                    Case 22

                    Case 1
                        VALS(1).AL.Add(MP(V))
                        VALS(101).AL.Add(PCS(V))
                    Case 20
                        VALS(20).AL.Add(MP(V))
                        VALS(120).AL.Add(PCS(V))
                    Case 21
                        VALS(21).AL.Add(MP(V))
                        VALS(121).AL.Add(PCS(V))
                    Case 23
                        VALS(23).AL.Add(MP(V))
                        VALS(123).AL.Add(PCS(V))
                    Case 3
                        VALS(3).AL.Add(MP(V))
                        VALS(103).AL.Add(PCS(V))
                End Select
            Next

            ' Each of the three marker passes can set ErrorFound; without it the empty buckets are
            ' discarded and Nothing is returned.
            If ErrorFound Then
                Return VALS
            End If

        Catch ex As Exception

        End Try

        ' Reached when no issue was found or an exception was swallowed above.
        Return Nothing

    End Function
    ''' <summary>
    ''' Returns fixed ASCII STL-style "facet normal" and "vertex" lines for an arrow along +X. The
    ''' shaft is square with half-width 3.937e-3 from x = 0 to 1.9685e-2, the head base is square
    ''' with half-width 7.874e-3 at x = 1.9685e-2, and the tip is at (3.937e-2, 0, 0). There are no
    ''' "outer loop" or "endfacet" lines, and the first three vertex lines come before any normal
    ''' line.
    ''' </summary>
    Private Function GetXArrowData() As ArrayList

        ' A new ArrayList is built on each call, so a caller can change its copy without affecting
        ' later calls.
        GetXArrowData = New ArrayList
        GetXArrowData.Add("      vertex   1.9685000e-002 -7.874000e-003 7.8740000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -7.874000e-003 -7.874000e-003")
        ' Each normal line describes the vertex triple that follows it, as this -X normal does for
        ' the next three vertices, which all lie at x = 1.9685e-2, so readers must group vertices
        ' in threes by position.
        GetXArrowData.Add("  facet normal -1.000000e+000 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -7.874000e-003 7.8740000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 7.8740000e-003 7.8740000e-003")
        GetXArrowData.Add("  facet normal -1.000000e+000 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -7.874000e-003 -7.874000e-003")
        GetXArrowData.Add("  facet normal 3.7139100e-001 -9.284770e-001 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 -7.874000e-003 7.8740000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -7.874000e-003 -7.874000e-003")
        ' The shared tip vertex on the X axis closes each of the four sloped head faces.
        GetXArrowData.Add("      vertex   3.9370000e-002 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("  facet normal 3.7139100e-001 0.0000000e+000 9.2847700e-001")
        GetXArrowData.Add("      vertex   1.9685000e-002 7.8740000e-003 7.8740000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -7.874000e-003 7.8740000e-003")
        GetXArrowData.Add("      vertex   3.9370000e-002 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("  facet normal -1.000000e+000 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 7.8740000e-003 7.8740000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 3.9370000e-003")
        GetXArrowData.Add("  facet normal 0.0000000e+000 -1.000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 -3.937000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 -3.937000e-003")
        GetXArrowData.Add("  facet normal -1.000000e+000 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -7.874000e-003 -7.874000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 -3.937000e-003")
        GetXArrowData.Add("  facet normal 3.7139100e-001 0.0000000e+000 -9.284770e-001")
        GetXArrowData.Add("      vertex   3.9370000e-002 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 -7.874000e-003 -7.874000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 7.8740000e-003 -7.874000e-003")
        GetXArrowData.Add("  facet normal 3.7139100e-001 9.2847700e-001 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 7.8740000e-003 7.8740000e-003")
        GetXArrowData.Add("      vertex   3.9370000e-002 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 7.8740000e-003 -7.874000e-003")
        GetXArrowData.Add("  facet normal -1.000000e+000 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 7.8740000e-003 7.8740000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 7.8740000e-003 -7.874000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 3.9370000e-003")
        GetXArrowData.Add("  facet normal 0.0000000e+000 0.0000000e+000 1.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 3.9370000e-003 3.9370000e-003")
        GetXArrowData.Add("  facet normal 0.0000000e+000 0.0000000e+000 1.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 3.9370000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 -3.937000e-003 3.9370000e-003")
        GetXArrowData.Add("  facet normal 0.0000000e+000 -1.000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   0.0000000e+000 -3.937000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 -3.937000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 -3.937000e-003")
        GetXArrowData.Add("  facet normal -1.000000e+000 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 7.8740000e-003 -7.874000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -7.874000e-003 -7.874000e-003")
        GetXArrowData.Add("  facet normal 0.0000000e+000 0.0000000e+000 -1.000000e+000")
        GetXArrowData.Add("      vertex   0.0000000e+000 -3.937000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 -3.937000e-003 -3.937000e-003")
        GetXArrowData.Add("  facet normal -1.000000e+000 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 7.8740000e-003 -7.874000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 -3.937000e-003")
        GetXArrowData.Add("  facet normal 0.0000000e+000 1.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 3.9370000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 3.9370000e-003 3.9370000e-003")
        GetXArrowData.Add("  facet normal -1.000000e+000 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   0.0000000e+000 3.9370000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 -3.937000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 -3.937000e-003 3.9370000e-003")
        GetXArrowData.Add("  facet normal 0.0000000e+000 0.0000000e+000 -1.000000e+000")
        GetXArrowData.Add("      vertex   0.0000000e+000 -3.937000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 3.9370000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 -3.937000e-003")
        GetXArrowData.Add("  facet normal 0.0000000e+000 1.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   1.9685000e-002 3.9370000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 3.9370000e-003 -3.937000e-003")
        GetXArrowData.Add("  facet normal -1.000000e+000 0.0000000e+000 0.0000000e+000")
        GetXArrowData.Add("      vertex   0.0000000e+000 3.9370000e-003 3.9370000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 3.9370000e-003 -3.937000e-003")
        GetXArrowData.Add("      vertex   0.0000000e+000 -3.937000e-003 -3.937000e-003")

    End Function
#End Region

End Class
