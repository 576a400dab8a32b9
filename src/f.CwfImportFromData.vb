' Imports a Color Wavefront mesh. LoadCWF reads a text header of key=value entries and body names,
' then decodes a binary block of scaled vertex coordinates and the per-body records that follow
' it. Each record holds a colour, a scale-rotate-translate transform and big-endian facet vertex
' indexes. The header sizes the arrays of the shared OBJ object and sets the byte strides for the
' binary part, so it must be parsed first. After every index is checked, meshes with more than one
' body get per-body vertex copies, each body's transform is baked into its vertices, and the
' result goes to OBJtoGlobal before names and colours are applied again.
Option Compare Text

Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Partial Public Class f
    Inherits System.Windows.Window

#Region "Global Vars and Constants"
#End Region

#Region "Packaged File Types"
    ''' <summary>
    ''' Data holds the file as text lines. The header is parsed from them directly, and the binary
    ''' part is rebuilt from them through AddToMemoryStreamLine, or read from FileName when Data is
    ''' Nothing.
    ''' </summary>
    Private Sub LoadCWF(ByRef Data() As String, ByVal FileName As String)
        'Color Wavefront (CWF) format
        Dim ReadBuffer As String = ""
        Dim Param() As String
        ' FacetNum first holds the header's B count, which sizes the body array. It is later
        ' reused as the facet counter inside each body and as a loop variable.
        Dim i, j, ArgPos, LineNum, FacetNum, VertNum, ColorNum As Integer
        ' Units stay MM when the header has no U entry.
        Dim PrecUnits As String = "MM"
        Dim Version As Integer
        Dim ScaleFactor As Double
        Dim HeaderLen, Precision As Integer
        Dim BodyNameList As New List(Of Tuple(Of Integer, String))

        'Gather the parameters in the header
        Do
            ' LineNum always points at the next unread line. The outer loop ends at the first line
            ' whose ';' comes before any '#', so a ';' inside a comment does not end the header.
            ' It also ends once the line just read is the last element of Data, and that line is
            ' not parsed.
            ReadBuffer = Data(LineNum) : LineNum += 1
            If LineNum >= Data.Length Then Exit Do
            ' Everything from the first '#' onward is a comment, so only Param(0) carries entries.
            Param = ReadBuffer.Split("#"c)
            ' Lines that are blank or hold only a comment add nothing, but they still take part in
            ' the end test of the outer loop.
            If Param(0) <> "" Then
                Dim GetMoreNames As Boolean = False
                'Body Facet Colors can be delineated with a separate line for each or all on 1 line
                'To handle this, process the line until the terminator is seen (not a comment)
                Do
                    'Some CWF files may lack comma separation of parenthetic lists
                    'periodically fixup the buffer
                    If Mid(ReadBuffer.ToUpper, 1, 4) = "NAME" Then
                        'Name(#)="str",
                        GetMoreNames = True
                        ' Splitting on quotes and '=' makes the name the second piece, so a name
                        ' ends at its first quote or '='. The index is parsed from the sixth
                        ' character of the first piece, without its closing parenthesis.
                        Dim NameList() As String = ReadBuffer.Split(New Char() {""""c, "="c}, StringSplitOptions.RemoveEmptyEntries)
                        'Add First Name from Header
                        BodyNameList.Add(New Tuple(Of Integer, String)(CInt(Mid(NameList(0), 6).TrimEnd(")"c)), NameList(1)))
                        ' The line after a Name entry is read here and, unless it is another Name
                        ' entry, falls through to the key=value parsing below.
                        ReadBuffer = Data(LineNum) : LineNum += 1
                        If LineNum >= Data.Length Then Exit Do
                        Param = ReadBuffer.Split("#"c)
                        GetMoreNames = (Mid(ReadBuffer.ToUpper, 1, 4) = "NAME")
                        ' Continue Do jumps to the Loop While test. A following Name line is
                        ' therefore parsed in turn, while a comment-only line ends the inner loop
                        ' and leaves Param(0) empty, so no entries are read from it.
                        If GetMoreNames OrElse Param(0) = "" Then Continue Do
                    End If
                    Exit Do
                Loop While GetMoreNames
                ' Commas and semicolons both separate entries, so several key=value pairs can
                ' share one line.
                Param = Param(0).Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                If Param.Length <> 0 Then
                    For ArgPos = 0 To Param.Length - 1
                        Dim s() As String = Param(ArgPos).Split(CChar("="))
                        ' Pieces without '=' are skipped, for example a fragment left after the
                        ' terminating semicolon.
                        If s.Length < 2 Then Continue For
                        ' Option Compare Text makes this match case-insensitive anyway. Unknown
                        ' keys are ignored.
                        Select Case s(0).ToUpper
                            Case Is = "B" : FacetNum = CInt(s(1)) 'Body Facets
                            Case Is = "V" : VertNum = CInt(s(1)) 'Surface Vertices
                            Case Is = "C" : ColorNum = CInt(s(1)) 'Surface Colors
                            Case Is = "U" : PrecUnits = s(1) 'Precision Units
                            ' M is parsed and then discarded.
                            Case Is = "M" : Dim Mask As Integer = CInt(s(1)) 'Color Mask (ignored)
                            Case Is = "T" : Version = CInt(s(1)) 'CWF Version
                            Case Is = "H" : HeaderLen = CInt(s(1)) 'Header Length
                            ' P is the byte width of each vertex coordinate and picks one of the
                            ' four decoders below.
                            Case Is = "P" : Precision = CInt(s(1)) '1 byte/ 2bytes / 3bytes / 4bytes
                            ' S multiplies every coordinate and stays 0 without an S entry. The
                            ' invariant culture makes '.' the decimal separator whatever the
                            ' locale.
                            Case Is = "S" : ScaleFactor = Double.Parse(s(1), System.Globalization.CultureInfo.InvariantCulture) 'Scale
                        End Select
                    Next
                End If
            End If
        Loop While Not ReadBuffer.Contains(";") OrElse (InStr(ReadBuffer, "#") <> 0 AndAlso InStr(ReadBuffer, ";") >= InStr(ReadBuffer, "#"))
        ' Only version 0 is accepted. Any other T value stops the import before the binary part is
        ' read.
        If Version <> 0 Then StatusUpdate(LANG.Translate("CWF File Version", " ") & Version & " " & LANG.Translate("is not supported by this application", "."), True) : Exit Sub
        'Now read the binary portion of the file
        Dim MS8() As Byte
        If Data Is Nothing Then
            MS8 = My.Computer.FileSystem.ReadAllBytes(FileName)
        Else
            Dim TempMS As New IO.MemoryStream()
            For Each readline As String In Data
                AddToMemoryStreamLine(TempMS, readline)
            Next
            ' MemoryStream.ToArray still returns the contents after Close.
            TempMS.Close()
            MS8 = TempMS.ToArray()
            TempMS.Dispose()
        End If
        'Header counts must fit the data that follows
        If VertNum < 0 OrElse FacetNum < 0 OrElse HeaderLen < 0 OrElse VertNum > MS8.Length \ 3 OrElse FacetNum > MS8.Length Then
            ' Before the counts size the arrays below, this bounds them by the byte length,
            ' allowing at least three bytes per vertex. A count of 0 still passes.
            StatusUpdate(LANG.Translate("File contents do not match the header. Terminating Import", "."), True) : Exit Sub
        End If
        OBJ = New OBJBody()
        ' A count of 0 gives ReDim x(-1), which is an empty array.
        ReDim OBJ.Body(FacetNum - 1)
        ReDim OBJ.Vertex(VertNum - 1), OBJ.Color(VertNum - 1)
        ' Holds one transform per body slot. It is filled as each record is read and applied after
        ' vertex renumbering.
        Dim TransformCache(FacetNum - 1) As Transform3D
        ' BodyPtr is the index of the last body read, with -1 meaning none yet. VertPtr is the
        ' next vertex slot to fill.
        Dim BodyPtr As Integer = -1
        Dim VertPtr As Integer = 0

        If Precision = 1 Then
            Dim Value, Value2, Value3 As Double
            ' Running off the end of MS8 throws, and the exception is swallowed. The remaining
            ' vertices keep the Point3D default of (0,0,0).
            Try
                ' Each vertex takes three one-byte coordinates. With HeaderLen 40 and VertNum 2, i
                ' runs 40 then 43 (the bound is 1*3+40), so bytes 40 to 45 are read.
                For i = HeaderLen To (VertNum - 1) * 3 + HeaderLen Step 3
                    Value = FloatFromOneByte(MS8(i))
                    Value2 = FloatFromOneByte(MS8(i + 1))
                    Value3 = FloatFromOneByte(MS8(i + 2))
                    OBJ.Vertex(VertPtr) = New Point3D(Value * ScaleFactor, Value2 * ScaleFactor, Value3 * ScaleFactor)
                    VertPtr += 1
                Next
            Catch ex As Exception
                'Out of Data
            End Try
        ElseIf Precision = 2 Then
            Dim Value, Value2, Value3 As Double
            Try
                ' Each coordinate takes two bytes, so each vertex takes six. The bytes reach
                ' FloatFromTwoByte in file order.
                For i = HeaderLen To (VertNum - 1) * 6 + HeaderLen Step 6
                    Value = FloatFromTwoByte(New Byte() {MS8(i), MS8(i + 1)})
                    Value2 = FloatFromTwoByte(New Byte() {MS8(i + 2), MS8(i + 3)})
                    Value3 = FloatFromTwoByte(New Byte() {MS8(i + 4), MS8(i + 5)})
                    OBJ.Vertex(VertPtr) = New Point3D(Value * ScaleFactor, Value2 * ScaleFactor, Value3 * ScaleFactor)
                    VertPtr += 1
                Next
            Catch ex As Exception
                'Out of Data
            End Try
        ElseIf Precision = 3 Then
            Dim Value, Value2, Value3 As Double
            Try
                ' Each coordinate takes three bytes, so each vertex takes nine.
                For i = HeaderLen To (VertNum - 1) * 9 + HeaderLen Step 9
                    Value = FloatFromThreeBytes(New Byte() {MS8(i), MS8(i + 1), MS8(i + 2)})
                    Value2 = FloatFromThreeBytes(New Byte() {MS8(i + 3), MS8(i + 4), MS8(i + 5)})
                    Value3 = FloatFromThreeBytes(New Byte() {MS8(i + 6), MS8(i + 7), MS8(i + 8)})
                    OBJ.Vertex(VertPtr) = New Point3D(Value * ScaleFactor, Value2 * ScaleFactor, Value3 * ScaleFactor)
                    VertPtr += 1
                Next
            Catch ex As Exception
                'Out of Data
            End Try
        ElseIf Precision = 4 Then
            Dim Value, Value2, Value3 As Double
            Try
                ' Each coordinate takes four bytes, decoded by ConvertHexToSingle, so each vertex
                ' takes twelve.
                For i = HeaderLen To (VertNum - 1) * 12 + HeaderLen Step 12
                    Value = ConvertHexToSingle(New Byte() {MS8(i), MS8(i + 1), MS8(i + 2), MS8(i + 3)})
                    Value2 = ConvertHexToSingle(New Byte() {MS8(i + 4), MS8(i + 5), MS8(i + 6), MS8(i + 7)})
                    Value3 = ConvertHexToSingle(New Byte() {MS8(i + 8), MS8(i + 9), MS8(i + 10), MS8(i + 11)})
                    OBJ.Vertex(VertPtr) = New Point3D(Value * ScaleFactor, Value2 * ScaleFactor, Value3 * ScaleFactor)
                    VertPtr += 1
                Next
            Catch ex As Exception
                'Out of Data
            End Try
        Else
            ' A missing P entry leaves Precision at 0 and also ends up here, after OBJ has already
            ' been replaced.
            MsgBox("Precision type not supported. Exiting Load")
            Exit Sub
        End If

        ' Skips the vertex block plus two more bytes. For example, Precision 2, VertNum 10 and
        ' HeaderLen 40 give i = 10*6+40+2 = 102.
        If Precision = 2 Then
            i = VertNum * 6 + HeaderLen + 2
        ElseIf Precision = 1 Then
            i = VertNum * 3 + HeaderLen + 2
        ElseIf Precision = 3 Then
            i = VertNum * 9 + HeaderLen + 2
        ElseIf Precision = 4 Then
            i = VertNum * 12 + HeaderLen + 2
        End If
        ' A new body record starts only while at least 115 bytes remain from i, and never after
        ' the header's B count of bodies has been read.
        Do While i <= MS8.Length - 115
            If BodyPtr + 1 >= OBJ.Body.Length Then Exit Do
            'Header
            Dim BodyID As Integer = Integer.Parse(Chr(MS8(i)))
            BodyPtr += 1
            ' These fixed skips step over the separator bytes between fields, so they depend on
            ' the exact record layout.
            i += 5
            Dim Visibility As Integer = Integer.Parse(Chr(MS8(i)))
            i += 7
            'BGRA First Color
            Dim Alpha As Byte = ConvertBytesToColor(MS8(i), MS8(i + 1), MS8(i + 2), 255)
            i += 9 : Dim RED As Byte = ConvertBytesToColor(MS8(i), MS8(i + 1), MS8(i + 2), 0)
            i += 9 : Dim GRN As Byte = ConvertBytesToColor(MS8(i), MS8(i + 1), MS8(i + 2), 0)
            i += 9 : Dim BLU As Byte = ConvertBytesToColor(MS8(i), MS8(i + 1), MS8(i + 2), 0)

            i += 9 : Dim TS As String = ""
            ' Variable-length text numbers follow. Each ends at the first byte 16, 19 or 59, and j
            ' is left on that terminator, or at MS8.Length if none is found.
            For j = i To MS8.Length - 1
                If MS8(j) = 16 OrElse MS8(j) = 19 OrElse MS8(j) = 59 Then Exit For
                TS &= Chr(MS8(j))
            Next
            ' Double.Parse reads these fields with the invariant number format.
            Dim q0 As Double = Double.Parse(TS, System.Globalization.CultureInfo.InvariantCulture)
            ' The next field starts seven bytes past the terminator.
            i = j + 7
            TS = "" : For j = i To MS8.Length - 1
                If MS8(j) = 16 OrElse MS8(j) = 19 OrElse MS8(j) = 59 Then Exit For
                TS &= Chr(MS8(j))
            Next
            Dim q1 As Double = Double.Parse(TS, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            TS = "" : For j = i To MS8.Length - 1
                If MS8(j) = 16 OrElse MS8(j) = 19 OrElse MS8(j) = 59 Then Exit For
                TS &= Chr(MS8(j))
            Next
            Dim q2 As Double = Double.Parse(TS, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            TS = "" : For j = i To MS8.Length - 1
                If MS8(j) = 16 OrElse MS8(j) = 19 OrElse MS8(j) = 59 Then Exit For
                TS &= Chr(MS8(j))
            Next
            ' q0 to q3 are passed to Quaternion below as X, Y, Z and W, in that order.
            Dim q3 As Double = Double.Parse(TS, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            TS = "" : For j = i To MS8.Length - 1
                If MS8(j) = 16 OrElse MS8(j) = 19 OrElse MS8(j) = 59 Then Exit For
                TS &= Chr(MS8(j))
            Next
            ' Ox, Oy and Oz are the body's translation.
            Dim Ox As Double = Double.Parse(TS, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            TS = "" : For j = i To MS8.Length - 1
                If MS8(j) = 16 OrElse MS8(j) = 19 OrElse MS8(j) = 59 Then Exit For
                TS &= Chr(MS8(j))
            Next
            Dim Oy As Double = Double.Parse(TS, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            TS = "" : For j = i To MS8.Length - 1
                If MS8(j) = 16 OrElse MS8(j) = 19 OrElse MS8(j) = 59 Then Exit For
                TS &= Chr(MS8(j))
            Next
            Dim Oz As Double = Double.Parse(TS, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            TS = "" : For j = i To MS8.Length - 1
                If MS8(j) = 16 OrElse MS8(j) = 19 OrElse MS8(j) = 59 Then Exit For
                TS &= Chr(MS8(j))
            Next
            ' BodyScale is a uniform scale applied before the rotation.
            Dim BodyScale As Double = Double.Parse(TS, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            ' One more text field, which byte 62 can also end, starts one byte later and is read
            ' but not kept. The pointer then moves eight bytes past its end.
            TS = "" : i += 1 : For j = i To MS8.Length - 1
                If MS8(j) = 16 OrElse MS8(j) = 19 OrElse MS8(j) = 59 OrElse MS8(j) = 62 Then Exit For
                TS &= Chr(MS8(j))
            Next
            i = j + 7 + 1
            TS = "" : For j = i To MS8.Length - 1
                If MS8(j) = 16 OrElse MS8(j) = 19 OrElse MS8(j) = 59 Then Exit For
                TS &= Chr(MS8(j))
            Next
            ' TotalVerts is the number of facets in this body and bounds each facet loop below.
            Dim TotalVerts As Integer = Integer.Parse(TS)
            ' Negative or impossible counts are rejected before they size the facet array.
            If TotalVerts < 0 OrElse TotalVerts > MS8.Length Then
                StatusUpdate(LANG.Translate("File contents do not match the header. Terminating Import", "."), True) : Exit Sub
            End If
            ' The facet index data starts three bytes after the count's terminator.
            i = j + 3
            OBJ.Body(BodyPtr) = New OBJFacet(TotalVerts - 1, True, 2)

            ' Transform3DGroup applies its children in order: scale about the origin, then rotate,
            ' then translate. For example, BodyScale 2, quaternion (0,0,0,1) and offset (1,0,0)
            ' map (1,1,1) to (2,2,2) and then to (3,2,2).
            Dim ST = New Transform3DGroup()
            ST.Children.Add(New ScaleTransform3D(BodyScale, BodyScale, BodyScale, 0, 0, 0))
            ST.Children.Add(New RotateTransform3D(New QuaternionRotation3D(New Quaternion(q0, q1, q2, q3)), 0, 0, 0))
            ST.Children.Add(New TranslateTransform3D(Ox, Oy, Oz))
            ' Clone stores a separate copy, so later changes to ST do not reach the cache.
            TransformCache(BodyPtr) = ST.Clone()


            Dim BodyColor As Color = Color.FromArgb(Alpha, RED, GRN, BLU)
            ' From here FacetNum counts this body's facets. The header's B value is no longer
            ' needed once the body array is sized.
            FacetNum = 0
            ' Indexes are big-endian and take BodyID bytes each. With BodyID 2, the bytes 1 and 2
            ' give 1*256+2 = 258. Every corner of every facet gets the one body colour. An ID
            ' outside 1 to 4 reads no facets.
            Select Case BodyID
                Case Is = 1
                    ' Running out of bytes here throws, and the exception is swallowed. Cases 2 to
                    ' 4 instead end their loops early enough that j plus the width stays inside
                    ' MS8.
                    Try
                        For j = i To MS8.Length - 1 Step 3
                            If FacetNum >= TotalVerts Then Exit For
                            OBJ.Body(BodyPtr).Facet(FacetNum).Vertices = New Integer() {MS8(j), MS8(j + 1), MS8(j + 2)}
                            OBJ.Body(BodyPtr).Facet(FacetNum).Color = New Color() {BodyColor, BodyColor, BodyColor}
                            FacetNum += 1
                        Next
                    Catch ex As Exception
                    End Try
                Case Is = 2
                    For j = i To MS8.Length - 6 Step 6
                        If FacetNum >= TotalVerts Then Exit For
                        OBJ.Body(BodyPtr).Facet(FacetNum).Vertices = New Integer() {
                            MS8(j) * 256 + MS8(j + 1),
                             MS8(j + 2) * 256 + MS8(j + 3),
                             MS8(j + 4) * 256 + MS8(j + 5)}
                        OBJ.Body(BodyPtr).Facet(FacetNum).Color = New Color() {BodyColor, BodyColor, BodyColor}
                        FacetNum += 1
                    Next
                Case Is = 3
                    For j = i To MS8.Length - 9 Step 9
                        If FacetNum >= TotalVerts Then Exit For
                        OBJ.Body(BodyPtr).Facet(FacetNum).Vertices = New Integer() {
                            MS8(j) * 65536 + MS8(j + 1) * 256 + MS8(j + 2),
                             MS8(j + 3) * 65536 + MS8(j + 4) * 256 + MS8(j + 5),
                             MS8(j + 6) * 65536 + MS8(j + 7) * 256 + MS8(j + 8)}
                        OBJ.Body(BodyPtr).Facet(FacetNum).Color = New Color() {BodyColor, BodyColor, BodyColor}
                        FacetNum += 1
                    Next
                Case Is = 4
                    For j = i To MS8.Length - 12 Step 12
                        If FacetNum >= TotalVerts Then Exit For
                        OBJ.Body(BodyPtr).Facet(FacetNum).Vertices = New Integer() {
                             MS8(j) * 16777216 + MS8(j + 1) * 65536 + MS8(j + 2) * 256 + MS8(j + 3),
                             MS8(j + 4) * 16777216 + MS8(j + 5) * 65536 + MS8(j + 6) * 256 + MS8(j + 7),
                             MS8(j + 8) * 16777216 + MS8(j + 9) * 65536 + MS8(j + 10) * 256 + MS8(j + 11)
                        }
                        OBJ.Body(BodyPtr).Facet(FacetNum).Color = New Color() {BodyColor, BodyColor, BodyColor}
                        FacetNum += 1
                    Next
            End Select
            ' After an Exit For, j is the first unread index, so the next record starts two bytes
            ' past this body's index data.
            i = j + 2
        Loop
        ' Trims the body array to the records actually read. If none were read, BodyPtr is -1 and
        ' the array becomes empty.
        ReDim Preserve OBJ.Body(BodyPtr)

        'Facet vertex references must point into the vertex list
        For BodyNum = 0 To OBJ.Body.Length - 1
            ' Bodies the record loop never reached are dropped above; a body without facets is skipped by this check.
            If OBJ.Body(BodyNum) Is Nothing OrElse OBJ.Body(BodyNum).Facet Is Nothing Then Continue For
            For Each VFacet As FacetGroup In OBJ.Body(BodyNum).Facet
                If VFacet.Vertices Is Nothing Then Continue For
                For Each VIndex As Integer In VFacet.Vertices
                    ' Any single out-of-range index ends the import, so the renumbering and
                    ' transform steps below can index OBJ.Vertex without further checks.
                    If VIndex < 0 OrElse VIndex >= OBJ.Vertex.Length Then
                        StatusUpdate(LANG.Translate("File contents do not match the header. Terminating Import", "."), True) : Exit Sub
                    End If
                Next
            Next
        Next

        'Reconstruct shared vertices 
        If OBJ.Body.Length > 1 Then
            ' Vertices are renumbered in order of first use, body by body, and vertices no facet
            ' uses are dropped. For example, if body 0's first facet is {5, 2, 7}, those vertices
            ' become 0, 1 and 2. A vertex used by more than one body is copied once for each
            ' body that uses it.
            Dim BodyNewVertices As New List(Of Point3D)
            ' For each body, maps an old vertex index to its new position in BodyNewVertices.
            Dim BodyNewVertexMaps(OBJ.Body.Length - 1) As Dictionary(Of Integer, Integer)
            ' VertexBodyCount is the next new index and keeps counting across all bodies.
            Dim VertexBodyCount As Integer = 0
            For BodyNum = 0 To OBJ.Body.Length - 1
                ' Reset for each body, so a vertex is marked as used only within the current body.
                Dim VertexMapPtr(0 To OBJ.Vertex.Length - 1) As Boolean
                BodyNewVertexMaps(BodyNum) = New Dictionary(Of Integer, Integer)
                For FacetNum = 0 To OBJ.Body(BodyNum).Facet.Length - 1
                    Dim CFacet As FacetGroup = OBJ.Body(BodyNum).Facet(FacetNum)
                    For VertexNum = 0 To 2
                        If Not VertexMapPtr(CFacet.Vertices(VertexNum)) Then
                            VertexMapPtr(CFacet.Vertices(VertexNum)) = True
                            BodyNewVertices.Add(OBJ.Vertex(CFacet.Vertices(VertexNum)))
                            BodyNewVertexMaps(BodyNum).Add(CFacet.Vertices(VertexNum), VertexBodyCount)
                            VertexBodyCount += 1
                        End If
                    Next
                    CFacet = Nothing
                Next
            Next
            ReDim OBJ.Vertex(BodyNewVertices.Count - 1)
            ' CopyTo fills the new vertex array from index 0, in order of first use.
            BodyNewVertices.CopyTo(OBJ.Vertex)
            'Update the facets to the new vertex assignments
            For BodyNum = 0 To OBJ.Body.Length - 1
                For FacetNum = 0 To OBJ.Body(BodyNum).Facet.Length - 1
                    Dim CFacet As FacetGroup = OBJ.Body(BodyNum).Facet(FacetNum)
                    For VertexNum = 0 To 2
                        ' Writing elements of CFacet.Vertices changes the facet's own index array,
                        ' because an array is held by reference even when its holder is copied.
                        CFacet.Vertices(VertexNum) = BodyNewVertexMaps(BodyNum)(CFacet.Vertices(VertexNum))
                    Next
                    CFacet = Nothing
                Next
            Next
        End If

        'Pre-Process Transform
        Dim LoadedVerts(OBJ.Vertex.Length - 1) As Boolean
        ' TransformCache has one entry per body, and each body's transform is applied, also
        ' when the file holds a single body.
        If TransformCache.Length > 0 Then
            ' Runs over the trimmed body array. TransformCache can hold more slots than there are
            ' bodies read.
            For BodyNum = 0 To OBJ.Body.Length - 1
                Dim XFM As Matrix3D = TransformCache(BodyNum).Value
                ' Identity transforms leave vertices unchanged and are skipped.
                If XFM.IsIdentity Then Continue For
                Dim BodyTransform As Transform3D = TransformCache(BodyNum).Clone()
                For FacetNum = 0 To OBJ.Body(BodyNum).Facet.Length - 1
                    Dim CFacet As FacetGroup = OBJ.Body(BodyNum).Facet(FacetNum)
                    For VertexNum = 0 To 2
                        ' LoadedVerts keeps a vertex shared by several facets from being
                        ' transformed twice. After renumbering no vertex belongs to two bodies, so
                        ' each body moves only its own vertices.
                        If LoadedVerts(CFacet.Vertices(VertexNum)) Then Continue For
                        LoadedVerts(CFacet.Vertices(VertexNum)) = True
                        OBJ.Vertex(CFacet.Vertices(VertexNum)) = TransformCache(BodyNum).Transform(OBJ.Vertex(CFacet.Vertices(VertexNum)))
                    Next
                    CFacet = Nothing
                Next
            Next
        End If

        'Recount the facets because they could have been inserted into existing bodies
        'in files with multiple names for the same body
        Dim FCount As Integer = 0
        For BodyNum = 0 To OBJ.Body.Length - 1
            ' Adds up the facet counts of all remaining bodies for the status message.
            FCount += OBJ.Body(BodyNum).Facet.Length
        Next

        StatusUpdate(LANG.Translate("Loaded", " ") & OBJ.Vertex.Length.ToString & " " & LANG.Translate("Vertices and", " ") & FCount.ToString & " " & LANG.Translate("Faces"), True)

        ' OrElse short-circuits, so Body(0) is read only when the body array is not empty. Only
        ' the first body's facet count is tested.
        If OBJ.Vertex.Length = 0 OrElse OBJ.Body.Length = 0 OrElse OBJ.Body(0).Facet.Length = 0 Then
            StatusUpdate(LANG.Translate("File does not contain Vertex data. Terminating Import", "."), True) : Exit Sub
        End If
        'Apply Changes
        _SurfaceMeshLoaded = True
        ' Passes the header units (MM unless a U entry was given) and the configured work units to
        ' ModifyUnits.
        ModifyUnits(PrecUnits, CFG.WorkUnits, MeshSource.OBJ)

        Dim NamedBodyArray As New List(Of Tuple(Of String, Point3D, Point3D))
        Dim ColoredBodyArray As New List(Of Tuple(Of Point3D, Point3D, Color))

        ' Each name's index selects a body. The first two vertices of that body's first facet are
        ' recorded with the name.
        For BodyNum = 0 To BodyNameList.Count - 1
            ' Names whose index falls outside the body array, or whose body has no facets, are dropped.
            If BodyNameList(BodyNum).Item1 < 0 OrElse BodyNameList(BodyNum).Item1 >= OBJ.Body.Length OrElse OBJ.Body(BodyNameList(BodyNum).Item1).Facet.Length = 0 Then Continue For
            Dim CFacet As OBJFacet = OBJ.Body(BodyNameList(BodyNum).Item1)
            Dim CVert1 As Point3D = OBJ.Vertex(CFacet.Facet(0).Vertices(0))
            Dim CVert2 As Point3D = OBJ.Vertex(CFacet.Facet(0).Vertices(1))
            NamedBodyArray.Add(New Tuple(Of String, Point3D, Point3D)(BodyNameList(BodyNum).Item2, CVert1, CVert2))
            CFacet = Nothing
        Next

        ' For each body with facets, records the first two vertices of its first facet together
        ' with the colour of that facet's first corner.
        For BodyNum = 0 To OBJ.Body.Length - 1
            Dim CFacet As OBJFacet = OBJ.Body(BodyNum)
            If CFacet.Facet.Length = 0 Then Continue For
            Dim CVert1 As Point3D = OBJ.Vertex(CFacet.Facet(0).Vertices(0))
            Dim CVert2 As Point3D = OBJ.Vertex(CFacet.Facet(0).Vertices(1))
            'Just extract BodyNum, Vertexes, Color of the First Facet of each body
            ColoredBodyArray.Add(New Tuple(Of Point3D, Point3D, Color)(CVert1, CVert2, OBJ.Body(BodyNum).Facet(0).Color(0)))
            CFacet = Nothing
        Next
        'Move body offsets to vertex defined locations
        OBJtoGlobal(Nothing)
        ' RenameBodies and ReapplyColors run after OBJtoGlobal. They receive vertex positions
        ' captured before that call, not body indexes.
        If NamedBodyArray.Count > 0 Then
            RenameBodies(NamedBodyArray)
        End If
        If ColoredBodyArray.Count > 0 Then
            ReapplyColors(ColoredBodyArray)
        End If
    End Sub
#End Region

End Class
