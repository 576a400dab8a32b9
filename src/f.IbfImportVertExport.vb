Option Compare Text

Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Partial Public Class f
    Inherits Window

#Region "    Public Variables"

#Region "    Geometry Variables"
#End Region
#End Region

    ''' <summary>
    ''' Reads the file in two passes. A text pass with a StreamReader walks the tag lines up to the
    ''' &lt;DATA tag. A byte pass then reads the whole file from the offset named in that tag and
    ''' fills Vertices, Edges and Bodies. The mesh is then post-processed, displayed and lit.
    ''' </summary>
    Private Sub LoadIBF(ByRef FileName As String)
        Dim SR As StreamReader = New StreamReader(FileName)
        Dim OL As String
        Dim i, j, k As Integer
        ' Attribute values are taken by splitting a line on double quotes, so the token holding
        ' NAME= or INDEX= is followed by the token holding its value, and s(i + 1) is read as that
        ' value.
        Dim StringDelim() As Char = New Char() {""""}
        Dim IndexDelim() As Char = New Char() {":"}
        Dim CommaDelim() As Char = New Char() {","}
        Dim s() As String, s1() As String
        Dim FirstBody As Boolean
        Dim Version As String
        Dim TempInt As Integer
        Dim fGridDepth As Integer
        Dim BodiesDisplayNumber As Integer
        ' These defaults are set once for the whole method, not once per body tag, so a body tag
        ' that omits an attribute keeps the value read for the previous body.
        Dim DefBodyIndex As String = "0"
        Dim DefBodyName As String = "Body"
        Dim DefBodyMax As String = "0"
        Dim DefBodyMin As String = "0"
        Dim DefBodyArea As String = "0"
        Dim DefBodyVertices As String = "0"
        Dim DefBodyEdges As String = "0"
        Dim DefBodyColor As String = "0"
        Dim DefBodyOpacity As String = "0"
        Dim DefBodyDiffuse As String = "0"
        Dim DefBodySpecular As String = "0"
        Dim DefBodySpecularPwr As String = "0"
        Dim DefBodyRepr As String = "0"
        Dim DefBodyEmissive As String = "0"
        Dim ByteIndex As Integer
        Dim bytes() As Byte
        Dim NumVer As Integer
        Dim ver() As Point3D
        Dim NumEdges As Integer
        Dim Edge() As modMeshClasses.EdgeGeom
        Dim NumBodies As Integer
        Dim BodyBufferSize As Integer
        Dim NumEdges1, NumFeatures As Integer
        Dim PE, P, PF As Integer
        Dim index, hole As Integer
        Dim EdgeUse, HoleCount As Integer
        Dim NumHoles As Integer
        Dim PH As Integer
        Dim hdrIndex As String = Nothing
        Dim fldCamera() As String
        Dim TempColor As Color
        Dim TempSettings As Color
        Dim HeaderIndex As Integer
        Dim LightItem As Integer
        Dim LightsLength() As String
        Dim Grd As Integer

        FirstBody = True
        With SR
            Do
                OL = SR.ReadLine()
                ' Each tag test upper-cases the line and searches with a text comparison, so tag
                ' names match regardless of case and may appear anywhere in the line.
                If InStr(OL.ToUpper, "<INSTEP", CompareMethod.Text) > 0 Then
                    'This is the initial tag
                    s = OL.Split(StringDelim, StringSplitOptions.RemoveEmptyEntries)
                    For i = 0 To s.Length - 1
                        If InStr(s(i).ToUpper, "VERSION=", CompareMethod.Text) > 0 Then
                            Version = s(i + 1)
                            Exit For
                        End If
                    Next

                ElseIf InStr(OL.ToUpper, "<HEADER", CompareMethod.Text) > 0 Then
                    hdrIndex = ""
                    ' Unlike the other tags, the header is split without RemoveEmptyEntries, so
                    ' NAME="" leaves an empty value token, hdrIndex stays empty and UseFileName is
                    ' left as it was.
                    s = OL.Split(StringDelim)
                    For i = 0 To s.Length - 1
                        If InStr(s(i).ToUpper, "NAME=", CompareMethod.Text) > 0 Then
                            hdrIndex = s(i + 1)
                            Exit For
                        End If
                    Next
                    If hdrIndex <> "" Then UseFileName = hdrIndex
                ElseIf InStr(OL.ToUpper, "<CAMERA", CompareMethod.Text) > 0 Then
                    ' The camera tag may span several lines. Each pass re-splits the current line
                    ' and overwrites a field only when its attribute appears there, reading
                    ' further lines until one contains "/>".
                    ReDim fldCamera(2)
                    fldCamera(0) = ""
                    fldCamera(1) = ""
                    fldCamera(2) = ""
                    Do
                        s = OL.Split(StringDelim, StringSplitOptions.RemoveEmptyEntries)
                        For i = 0 To s.Length - 1
                            If InStr(s(i).ToUpper, "LOCATION=", CompareMethod.Text) > 0 Then
                                fldCamera(0) = s(i + 1)
                                Exit For
                            End If
                        Next

                        For i = 0 To s.Length - 1
                            If InStr(s(i).ToUpper, "LOOKDIRECTION=", CompareMethod.Text) > 0 Then
                                fldCamera(1) = s(i + 1)
                                Exit For
                            End If
                        Next

                        For i = 0 To s.Length - 1
                            If InStr(s(i).ToUpper, "UP=", CompareMethod.Text) > 0 Then
                                fldCamera(2) = s(i + 1)
                                Exit For
                            End If
                        Next

                        ' Read the next line only while the tag is still open, so the loop
                        ' condition below tests the line just parsed.
                        If InStr(OL, "/>", CompareMethod.Text) <= 0 Then
                            OL = SR.ReadLine()
                        End If

                    Loop While InStr(OL, "/>", CompareMethod.Text) <= 0

                ElseIf InStr(OL.ToUpper, "<DATA_DEPTH", CompareMethod.Text) > 0 Then
                    ' The LEVEL value is assigned to an Integer, so Visual Basic converts the
                    ' quoted text implicitly.
                    s = OL.Split(StringDelim, StringSplitOptions.RemoveEmptyEntries)

                    For i = 0 To s.Length
                        If InStr(s(i).ToUpper, "LEVEL=", CompareMethod.Text) > 0 Then
                            fGridDepth = s(i + 1)
                            Exit For
                        End If
                    Next
                ElseIf InStr(OL.ToUpper, "<BODY_DEFINTION_GRAPHICAL", CompareMethod.Text) > 0 Then
                    ' FirstBody makes the first pass parse the line that already holds the opening
                    ' tag. Later passes fetch the next line of a multi-line tag.
                    FirstBody = True
                    Do
                        If FirstBody = True Then
                            FirstBody = False
                        Else
                            If InStr(OL, "/>", CompareMethod.Text) <= 0 Then
                                OL = SR.ReadLine()
                            End If
                        End If
                        s = OL.Split(StringDelim, StringSplitOptions.RemoveEmptyEntries)
                        ' Lines without any quoted value produce a single token and are skipped.
                        If s.Length > 1 Then
                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "INDEX=", CompareMethod.Text) > 0 Then
                                    ' The INDEX value has the form "index:displayNumber". For
                                    ' example, "3:4" gives DefBodyIndex "3" and
                                    ' BodiesDisplayNumber 4, and a value without a colon makes
                                    ' s1(1) fail.
                                    DefBodyIndex = s(i + 1)
                                    s1 = DefBodyIndex.Split(IndexDelim)
                                    DefBodyIndex = s1(0)
                                    BodiesDisplayNumber = CInt(s1(1))
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "NAME=", CompareMethod.Text) > 0 Then
                                    DefBodyName = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "MAX=", CompareMethod.Text) > 0 Then
                                    DefBodyMax = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "MIN=", CompareMethod.Text) > 0 Then
                                    DefBodyMin = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "AREA=", CompareMethod.Text) > 0 Then
                                    DefBodyArea = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "VERTICES=", CompareMethod.Text) > 0 Then
                                    DefBodyVertices = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "EDGES=", CompareMethod.Text) > 0 Then
                                    DefBodyEdges = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "COLOR=", CompareMethod.Text) > 0 Then
                                    DefBodyColor = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "OPACITY=", CompareMethod.Text) > 0 Then
                                    DefBodyOpacity = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "DIFFUSE=", CompareMethod.Text) > 0 Then
                                    DefBodyDiffuse = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                ' "SPECULAR=" is not a substring of "SPECULARPOWER=", and "EDGES="
                                ' is not one of "VERTICES=", so these searches do not pick up each
                                ' other's values.
                                If InStr(s(i).ToUpper, "SPECULAR=", CompareMethod.Text) > 0 Then
                                    DefBodySpecular = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "SPECULARPOWER=", CompareMethod.Text) > 0 Then
                                    DefBodySpecularPwr = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "EMISSIVE=", CompareMethod.Text) > 0 Then
                                    DefBodyEmissive = s(i + 1)
                                    Exit For
                                End If
                            Next

                            For i = 0 To s.Length - 1
                                If InStr(s(i).ToUpper, "REPRESENTATION=", CompareMethod.Text) > 0 Then
                                    DefBodyRepr = s(i + 1)
                                    Exit For
                                End If
                            Next

                            ' ReDim without Preserve replaces both arrays with fresh ones sized to
                            ' hold BodiesDisplayNumber as the top index. For a display number of 4
                            ' that is 5 slots, and they are only resized when the current length
                            ' is too small.
                            If BodiesDisplay Is Nothing Then
                                ReDim BodiesDisplay(BodiesDisplayNumber)
                                ReDim Bodies(BodiesDisplayNumber)
                            ElseIf BodiesDisplay.Length <= BodiesDisplayNumber Then
                                ReDim BodiesDisplay(BodiesDisplayNumber)
                                ReDim Bodies(BodiesDisplayNumber)
                            End If
                        End If
                    Loop While InStr(OL, "/>", CompareMethod.Text) <= 0
                    ' Values are applied only after the tag closes. CBool accepts True/False or
                    ' numeric text, and CDbl parses using the current culture.
                    With BodiesDisplay(CInt(DefBodyIndex))
                        .Color = ColorFromString(DefBodyColor)
                        .DiffuseIsEnabled = CBool(DefBodyDiffuse)
                        .EmissiveIsEnabled = CBool(DefBodyEmissive)
                        .Opacity = CDbl(DefBodyOpacity)
                        .Representation = DefBodyRepr
                        .SpecularIsEnabled = CBool(DefBodySpecular)
                        .SpecularPwr = CDbl(DefBodySpecularPwr)
                    End With
                    With Bodies(CInt(DefBodyIndex))
                        .Color = BodiesDisplay(CInt(DefBodyIndex)).Color
                        ' MAX and MIN are "x,y,z" lists and must have three parts, or s(2) is out
                        ' of range.
                        s = DefBodyMax.Split(CommaDelim, StringSplitOptions.RemoveEmptyEntries)
                        .ExtentMax.X = CDbl(s(0))
                        .ExtentMax.Y = CDbl(s(1))
                        .ExtentMax.Z = CDbl(s(2))
                        s = DefBodyMin.Split(CommaDelim, StringSplitOptions.RemoveEmptyEntries)
                        .ExtentMin.X = CDbl(s(0))
                        .ExtentMin.Y = CDbl(s(1))
                        .ExtentMin.Z = CDbl(s(2))
                        .Name = DefBodyName
                        .NumEdges = CInt(DefBodyEdges)
                        .NumVertices = CInt(DefBodyVertices)
                        .SurfaceArea = CDbl(DefBodyArea)
                    End With
                End If
            Loop While InStr(OL.ToUpper, "<DATA ", CompareMethod.Text) <= 0
            ' Only the first 80 characters are split on spaces and '>', so the number after <DATA,
            ' which is the byte offset of the binary block, must appear within them.
            s = Mid(OL, 1, 80).Split(New Char() {" ", ">"}, StringSplitOptions.RemoveEmptyEntries)
            For i = 0 To s.Length - 1
                If InStr(s(i).ToUpper, "<DATA", CompareMethod.Text) > 0 Then
                    ByteIndex = CInt(s(i + 1))
                    Exit For
                End If
            Next

            .Close()
            ' ByteIndex is an absolute offset into this byte array of the whole file, not into the
            ' text read so far.
            bytes = My.Computer.FileSystem.ReadAllBytes(FileName)
            'close the file so we don't run into multiple code file locks
            'first extract vertices
            NumVer = ReadCount(bytes, ByteIndex, 13)
            ' With NumVer = 0 this yields an empty array, and the loop below runs no times because
            ' its end is below its start.
            ReDim ver(NumVer - 1)
            i = 0

            ' Each vertex record is 13 bytes: one leading byte, then X, Y and Z as 4 bytes each.
            ' For example, with ByteIndex = 100 and NumVer = 2, records start at 104 and 117.
            For j = ByteIndex + 4 To ByteIndex + 4 + (NumVer - 1) * 13 Step 13
                TempInt = IntFromChars(New Byte() {bytes(j + 0), 0, 0, 0})
                'WSP File mesh format actually stores each 32 bit component MSB first
                ver(i).X = ConvertHexToSingle(New Byte() {bytes(j + 1), bytes(j + 2), bytes(j + 3), bytes(j + 4)})
                ver(i).Y = ConvertHexToSingle(New Byte() {bytes(j + 5), bytes(j + 6), bytes(j + 7), bytes(j + 8)})
                ver(i).Z = ConvertHexToSingle(New Byte() {bytes(j + 9), bytes(j + 10), bytes(j + 11), bytes(j + 12)})
                i += 1
            Next

            ' Vertices is rebuilt from scratch with one entry per record read.
            ReDim Vertices(ver.Length - 1)
            For i = 0 To ver.Length - 1
                Vertices(i).Location = ver(i)
            Next

            ver = Nothing

            ' Skip the 4-byte count and all records, giving 100 + 2*13 + 4 = 130 in the example
            ' above, which is where the edge block starts.
            ByteIndex = ByteIndex + NumVer * 13 + 4

            'now read the edges and from
            NumEdges = ReadCount(bytes, ByteIndex, 9)
            ' Each edge record is 9 bytes: a flag byte, then two 4-byte vertex indices.
            ReDim Edge(NumEdges - 1)
            i = 0
            For j = ByteIndex + 4 To ByteIndex + 4 + (NumEdges - 1) * 9 Step 9
                ' Only a flag byte of &HFF marks the edge as used; any other value clears UseEdge.
                If bytes(j) = &HFF Then
                    Edge(i).UseEdge = True
                Else
                    Edge(i).UseEdge = False
                End If
                ReDim Edge(i).P(1)
                'WSP File mesh format actually stores each 32 bit component MSB first
                Edge(i).P(0) = IntFromChars(New Byte() {bytes(j + 1), bytes(j + 2), bytes(j + 3), bytes(j + 4)})
                Edge(i).P(1) = IntFromChars(New Byte() {bytes(j + 5), bytes(j + 6), bytes(j + 7), bytes(j + 8)})
                i += 1
            Next

            ' Arrays are reference types, so Edges now holds the same array, and clearing Edge
            ' only drops the local reference.
            Edges = Edge
            Edge = Nothing

            ' Move past the edge block to the body blocks.
            ByteIndex = ByteIndex + NumEdges * 9 + 4

            ' Each body block starts with a 4-byte body number and a 4-byte buffer size, followed
            ' by that body's feature records.
            For i = ByteIndex To bytes.Length - 1
                NumBodies = IntFromChars(New Byte() {bytes(i), bytes(i + 1), bytes(i + 2), bytes(i + 3)})
                ' A body number of zero ends parsing.
                If NumBodies = 0 Then Exit For
                NumFeatures = 0
                If Bodies Is Nothing Then ReDim Bodies(0)
                ' The body number is 1-based; Bodies(NumBodies - 1) is the target, and the array
                ' grows with Preserve so that earlier bodies keep their data.
                If Bodies.Length < NumBodies Then ReDim Preserve Bodies(NumBodies - 1)
                BodyBufferSize = IntFromChars(New Byte() {bytes(i + 4), bytes(i + 5), bytes(i + 6), bytes(i + 7)})
                ' j marks the byte before the current feature, because every offset below is
                ' written as j + 1 + k. The body of the loop advances j itself.
                For j = i + 8 To i + 8 + BodyBufferSize - 1
                    ' The feature header holds three 4-byte fields: edge count, hole count, and a
                    ' value that is read but not stored.
                    NumEdges1 = ReadCount(bytes, j, 4)
                    NumHoles = ReadCount(bytes, j + 4, 4)
                    Dim unknown As Integer = IntFromChars(New Byte() {bytes(j + 8), bytes(j + 9), bytes(j + 10), bytes(j + 11)})
                    ' k = 11 makes j + 1 + k the first byte after the 12-byte header.
                    k = 11
                    'first create array from data to be expanded from bits
                    'may need to check to see if number of edges is evenly divisible by 8
                    Dim edgelength As Integer = NumEdges1 \ 8
                    ' Each bit array takes edgelength + 1 bytes. For example, 20 edges gives
                    ' edgelength 2, so 3 bytes (24 bits) are read and then trimmed to 20 entries.
                    Dim FlipArray() As Boolean = New Boolean(edgelength) {}
                    Dim usearray() As Boolean = New Boolean(edgelength) {}
                    Dim holearray() As Boolean = New Boolean(edgelength) {}
                    Dim TempFlipArray() As Byte = New Byte(edgelength) {}
                    'get the flip array first
                    For PE = k To k + edgelength
                        ' Bytes j + 1 + k through j + 1 + k + edgelength are copied into the
                        ' temporary buffer.
                        TempFlipArray(PE - k) = bytes(j + 1 + PE)
                    Next PE
                    FlipArray = BooleandFromChars(TempFlipArray)
                    k += edgelength + 1
                    ' BooleandFromChars returns more entries than there are edges whenever the
                    ' count is not a multiple of 8. ReDim Preserve cuts the array to exactly
                    ' NumEdges1.
                    ReDim Preserve FlipArray(NumEdges1 - 1)
                    'NOW get The Array indicating if edge is used or not
                    For PE = k To k + edgelength
                        TempFlipArray(PE - k) = bytes(j + 1 + PE)
                    Next PE
                    ' The use array follows the flip array directly, reusing the same temporary
                    ' byte buffer.
                    usearray = BooleandFromChars(TempFlipArray)
                    k += edgelength + 1
                    ReDim Preserve usearray(NumEdges1 - 1)
                    'NOW get The Array indicating if edge is a hole edge or not
                    For PE = k To k + edgelength
                        TempFlipArray(PE - k) = bytes(j + 1 + PE)
                    Next PE
                    ' The hole-edge array is the third bit array, read after the flip and use
                    ' arrays.
                    holearray = BooleandFromChars(TempFlipArray)
                    k += edgelength + 1
                    ReDim Preserve holearray(NumEdges1 - 1)
                    ' Grow this body's Feature array by one slot, keeping the features already
                    ' read.
                    ReDim Preserve Bodies(NumBodies - 1).Feature(NumFeatures)
                    ReDim Bodies(NumBodies - 1).Feature(NumFeatures).Edge(NumEdges1 - 1)
                    Bodies(NumBodies - 1).Feature(NumFeatures).EdgeFlip = FlipArray
                    Bodies(NumBodies - 1).Feature(NumFeatures).EdgeUse = usearray
                    Bodies(NumBodies - 1).Feature(NumFeatures).IsHoleEdge = holearray
                    index = 0
                    ' After the three bit arrays come NumEdges1 4-byte indices, which are stored
                    ' as edge numbers.
                    For P = j + 1 + k To j + 1 + k + NumEdges1 * 4 - 1 Step 4
                        PF = IntFromChars(New Byte() {bytes(P), bytes(P + 1), bytes(P + 2), bytes(P + 3)})
                        Bodies(NumBodies - 1).Feature(NumFeatures).Edge(index) = PF
                        index += 1
                    Next P
                    k += NumEdges1 * 4
                    ' if there are holes then keep parsing
                    If NumHoles > 0 Then
                        ReDim Bodies(NumBodies - 1).Feature(NumFeatures).Holes(NumHoles - 1)
                        For hole = 0 To NumHoles - 1
                            ' Each hole starts with its own 4-byte edge count at j + 1 + k. Its
                            ' flip bits begin 4 bytes later, at j + 5 + k.
                            HoleCount = ReadCount(bytes, j + 1 + k, 4)
                            ReDim Bodies(NumBodies - 1).Feature(NumFeatures).Holes(hole).Edge(HoleCount - 1)
                            edgelength = HoleCount \ 8
                            ReDim TempFlipArray(edgelength)
                            EdgeUse = 0
                            For PE = j + 5 + k To j + 5 + k + edgelength
                                TempFlipArray(EdgeUse) = bytes(PE)
                                EdgeUse += 1
                            Next PE
                            FlipArray = BooleandFromChars(TempFlipArray)
                            ' This skips the 4-byte count plus the edgelength + 1 flip bytes, so j
                            ' + 1 + k now points at the hole's edge indices.
                            k += edgelength + 5
                            ReDim Preserve FlipArray(HoleCount - 1)
                            Bodies(NumBodies - 1).Feature(NumFeatures).Holes(hole).EdgeFlip = FlipArray
                            index = 0
                            For P = j + 1 + k To j + 0 + k + HoleCount * 4 - 1 Step 4
                                PH = IntFromChars(New Byte() {bytes(P), bytes(P + 1), bytes(P + 2), bytes(P + 3)})
                                Bodies(NumBodies - 1).Feature(NumFeatures).Holes(hole).Edge(index) = PH
                                index += 1
                            Next
                            k += HoleCount * 4
                        Next
                    End If
                    ' After j += k, the Next j step adds one more, so the next feature starts
                    ' right after the last byte read, at j + 1 + k.
                    j += k
                    NumFeatures += 1
                Next j
                ' The inner loop ends with j past the buffer. Setting i to j - 1 lets Next i land
                ' exactly on the next body header.
                i = j - 1
            Next i

            ' Post-processing runs only after Vertices, Edges and Bodies are fully populated. It
            ' calculates normals and areas, then builds the tree, tags vertices and computes
            ' vertex normals before saving and creating the display.
            CalculateNormalsAndAreas(-1)

            CreateTreeFromArrays()
            TagVertices()
            VertexNormalsCalc(-1, True)
            SaveGSTL()

            ' Existing lights are cleared, then one custom light is added per entry in CFG.Lights,
            ' each using the same two view colors.
            CreateDisplayFromArrays(0.01)
            RemoveAllAmbientLights()
            RemoveAllDirectionalLights()
            LightsLength = CFG.Lights
            TempColor = CFG.LH3DViewColor
            TempSettings = CFG.RH3DViewColor

            For LightItem = 0 To LightsLength.Length - 1
                SetLights(LightType.Custom, TempColor, TempSettings, LightsLength(LightItem))
            Next

            BodySelected(0)

            StatusUpdate(LANG.Translate("Done"), True)
            HeaderIndex = 0
            ' The total number of features across all bodies is summed for the status message.
            ' This needs every body's Feature array to be non-Nothing.
            For Grd = 0 To Bodies.Length - 1
                HeaderIndex += Bodies(Grd).Feature.Length
            Next

            StatusUpdate(HeaderIndex.ToString() & " " & LANG.Translate("Features in", " ") & Bodies.Length.ToString & " " & LANG.Translate("Bodies"), True)

        End With
    End Sub

    ''' <summary>
    ''' Reads a 4-byte count at offset and checks that it fits the remaining data. For example, with
    ''' 100 bytes, offset 10 and itemSize 13, (100 - 10 - 4) \ 13 = 6 is the largest count accepted.
    ''' </summary>
    Private Function ReadCount(ByVal data() As Byte, ByVal offset As Integer, ByVal itemSize As Integer) As Integer
        ' Offsets with fewer than 4 bytes left are rejected before any byte is read.
        If offset < 0 OrElse offset > data.Length - 4 Then Throw New InvalidDataException("Unexpected end of data.")
        Dim count As Integer = IntFromChars(New Byte() {data(offset), data(offset + 1), data(offset + 2), data(offset + 3)})
        If count < 0 OrElse count > (data.Length - offset - 4) \ itemSize Then Throw New InvalidDataException("Count exceeds data length.")
        Return count
    End Function

    ''' <summary>
    ''' Joining the current thread with a zero timeout returns at once, so the tick blocks nothing.
    ''' </summary>
    Private Sub updateTimer_Tick(sender As Object, e As EventArgs)
        Thread.CurrentThread.Join(0)
    End Sub

    ''' <summary>
    ''' Writes a text file whose first line is the total edge count over all features. It is
    ''' followed by lines of "X,Y,Z,bodyIndex", and numbers are formatted with the current culture
    ''' through string concatenation.
    ''' </summary>
    Private Sub SaveVertDataOnly(ByRef filename As String)
        Dim SR As StreamWriter = New StreamWriter(filename)
        Dim bdy, fea, edg As Integer
        Dim TotalLines As Integer
        Dim TempVertex As Point3D

        ' The header counts every edge, while the loop below writes three lines per group of three
        ' edges. The two match when each feature's edge count is a multiple of 3.
        For bdy = 0 To Bodies.Length - 1
            For fea = 0 To Bodies(bdy).Feature.Length - 1
                TotalLines += Bodies(bdy).Feature(fea).Edge.Length
            Next
        Next

        SR.WriteLine(TotalLines)
        'includes the edge profile...not really need it...just need to see them all.
        For bdy = 0 To Bodies.Length - 1
            For fea = 0 To Bodies(bdy).Feature.Length - 1

                With Bodies(bdy).Feature(fea)
                    ' Edges are taken in groups of three. The third edge of each group is never
                    ' read; the third point comes from the second edge.
                    For edg = 0 To .Edge.Length - 1 Step 3
                        ' The flip flag of the first edge sets the order of its two endpoints: P0
                        ' then P1 when set, otherwise P1 then P0.
                        If .EdgeFlip(edg) = True Then
                            TempVertex = Vertices(Edges(.Edge(edg)).P(0)).Location
                            SR.WriteLine(TempVertex.X & "," & TempVertex.Y & "," & TempVertex.Z & "," & bdy)
                            TempVertex = Vertices(Edges(.Edge(edg)).P(1)).Location
                            SR.WriteLine(TempVertex.X & "," & TempVertex.Y & "," & TempVertex.Z & "," & bdy)
                        Else
                            TempVertex = Vertices(Edges(.Edge(edg)).P(1)).Location
                            SR.WriteLine(TempVertex.X & "," & TempVertex.Y & "," & TempVertex.Z & "," & bdy)
                            TempVertex = Vertices(Edges(.Edge(edg)).P(0)).Location
                            SR.WriteLine(TempVertex.X & "," & TempVertex.Y & "," & TempVertex.Z & "," & bdy)
                        End If
                        ' From the second edge only one endpoint is written, P1 when its flip flag
                        ' is set and P0 otherwise.
                        If .EdgeFlip(edg + 1) = True Then
                            TempVertex = Vertices(Edges(.Edge(edg + 1)).P(1)).Location
                            SR.WriteLine(TempVertex.X & "," & TempVertex.Y & "," & TempVertex.Z & "," & bdy)
                        Else
                            TempVertex = Vertices(Edges(.Edge(edg + 1)).P(0)).Location
                            SR.WriteLine(TempVertex.X & "," & TempVertex.Y & "," & TempVertex.Z & "," & bdy)
                        End If
                    Next
                End With

            Next
        Next

        ' Closing the writer flushes the buffered lines to the file.
        SR.Close()
    End Sub

End Class
