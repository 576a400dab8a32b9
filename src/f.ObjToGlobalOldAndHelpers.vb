' Converts the parsed OBJ data into the window's Vertices, Bodies and Edges arrays, and holds
' helpers for reading coordinate text and binary GEO vertex blocks. OBJtoGlobal_OLD copies the
' vertices and finds each body's extents. It then encodes every facet side as one Long key, sorts
' and de-duplicates the keys into Edges, and builds a per-vertex look-up table. ParallelEdgeDetect
' uses those keys and that table to give every facet side its Edges index and a direction flag,
' over facet ranges that may run in parallel. After resetting the use and hole flags, the method
' calls AssociateVertices and CalculateCentroids, and only then NudgeVertices, which relies on the
' centroids; the other helpers share state through Msg, _checkStr and volmesh.
Imports LogicNP.CryptoLicensing
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Second operand for StringMatch; it must be assigned before StringMatch is called.
    ''' </summary>
    Private _checkStr As String
    ''' <summary>
    ''' Holds the text of the first line GroupedValues could not read; only while it is Nothing is a
    ''' bad line reported.
    ''' </summary>
    Private Msg As Object

    ''' <summary>
    ''' VertsToNudge holds Point3D values; Nothing or an empty list skips nudging. Vertices, Bodies
    ''' and Edges are rebuilt from scratch, so their earlier contents are discarded.
    ''' </summary>
    Private Sub OBJtoGlobal_OLD(ByVal VertsToNudge As ArrayList)
        'This method reads the parsed OBJ data into the arrays used by the GUI for rendering, analysis and export
        Dim arrPoints As New ArrayList(), ParallelLoad As Boolean = True, ts As Date = Now
        Dim j, i, k As Integer, v3 As Point3D
        Dim idxP1, idxP2 As Integer, lngLines() As Long, lngLine2 As Long
        Dim rngHead, rngValue(), rngIndex As Integer
        Dim intPtArray(), intPtArray2(), rngPos() As Integer, tempIdx As Integer
        Dim intEdgeCount As Integer, intMaxProcessors As Integer

        StatusUpdate(LANG.Translate("Parsing Data", "... "), False)
        Dim t As New Stopwatch
        t.Start()
        ' Vertices keeps the same indexing as OBJ.Vertex (j and k advance together), so facet
        ' indices from OBJ stay valid here; names are 1-based, e.g. index 0 becomes "Vertex1".
        Dim i1 As Integer = 0, i2 As Integer = OBJ.Vertex.Length - 1
        ReDim Vertices(i2)
        j = 0
        For k = i1 To i2
            Vertices(k).Location = OBJ.Vertex(j)
            Vertices(k).Name = "Vertex" & (k + 1).ToString
            Vertices(k).Color = OBJ.Color(j)
            j += 1
        Next

        Dim i3 As Integer = 0, i4 As Integer = OBJ.Body.Length - 1
        ReDim Bodies(OBJ.Body.Length - 1)
        ' The first body gets the bare base name and later ones get a suffix, e.g. "part",
        ' "part_1", "part_2".
        If UseFileBaseName Is Nothing Then UseFileBaseName = UseFileName
        For k = i3 To i4
            If k > i3 Then
                Bodies(k).Name = UseFileBaseName & "_" & k.ToString
            Else
                Bodies(k).Name = UseFileBaseName.ToString
            End If
            ' Extents come only from vertices the body's facets reference; a body with no facets
            ' keeps Double.MaxValue minima and Double.MinValue maxima.
            Dim xMin As Double = Double.MaxValue, yMin As Double = Double.MaxValue, zMin As Double = Double.MaxValue, _
                xMax As Double = Double.MinValue, yMax As Double = Double.MinValue, zMax As Double = Double.MinValue
            For j = 0 To OBJ.Body(k - i3).Facet.Length - 1 ' Facet count
                For i = 0 To OBJ.Body(k - i3).Facet(j).Vertices.Length - 1 ' Vertex index within 'facet'
                    idxP1 = OBJ.Body(k - i3).Facet(j).Vertices(i)
                    v3 = New Point3D(OBJ.Vertex(idxP1).X, OBJ.Vertex(idxP1).Y, OBJ.Vertex(idxP1).Z)
                    If v3.X > xMax Then xMax = v3.X
                    If v3.Y > yMax Then yMax = v3.Y
                    If v3.Z > zMax Then zMax = v3.Z
                    If v3.X < xMin Then xMin = v3.X
                    If v3.Y < yMin Then yMin = v3.Y
                    If v3.Z < zMin Then zMin = v3.Z
                Next
            Next
            Bodies(k).ExtentMax = New Point3D(xMax, yMax, zMax)
            Bodies(k).ExtentMin = New Point3D(xMin, yMin, zMin)
        Next

        'Count the edges of all facets
        For k = 0 To OBJ.Body.Length - 1
            For j = 0 To OBJ.Body(k).Facet.Length - 1
                ' An n-sided facet has n sides including the closing one, so this counts sides
                ' before shared edges are merged.
                intEdgeCount += OBJ.Body(k).Facet(j).Vertices.Length
            Next
        Next
        ReDim Edges(intEdgeCount)

        ' VB ReDim takes the upper bound, so these arrays get intEdgeCount+1 slots; the spare last
        ' slot is trimmed below.
        ReDim lngLines(intEdgeCount)
        Dim intEdgeIdx(intEdgeCount) As Integer
        Dim lngIndex As Integer = 0
        'Each edge is stored as (higher vertex index) * 1000000000 + (lower vertex index)
        For k = 0 To OBJ.Body.Length - 1
            For j = 0 To OBJ.Body(k).Facet.Length - 1
                For i = 0 To OBJ.Body(k).Facet(j).Vertices.Length - 2 ' VertexID within Facet
                    idxP1 = OBJ.Body(k).Facet(j).Vertices(i)
                    idxP2 = OBJ.Body(k).Facet(j).Vertices(i + 1)
                    ' Vertices 3 and 7 in either order give 7000000003, so a side shared by two
                    ' facets yields equal keys. Indices must stay below 1000000000 for the later
                    ' split by \ and Mod to recover them.
                    If idxP1 < idxP2 Then
                        lngLines(lngIndex) = idxP2 * 1000000000L + idxP1
                    Else
                        lngLines(lngIndex) = idxP1 * 1000000000L + idxP2
                    End If
                    lngIndex += 1
                Next
                ' The closing side, from the last vertex back to the first.
                i = OBJ.Body(k).Facet(j).Vertices.Length - 1
                idxP1 = OBJ.Body(k).Facet(j).Vertices(i)
                idxP2 = OBJ.Body(k).Facet(j).Vertices(0)
                If OBJ.Body(k).Facet(j).Vertices(i) < OBJ.Body(k).Facet(j).Vertices(0) Then
                    lngLines(lngIndex) = idxP2 * 1000000000L + idxP1
                Else
                    lngLines(lngIndex) = idxP1 * 1000000000L + idxP2
                End If
                lngIndex += 1
            Next
        Next
        ' Drops the unused trailing slot so it is not sorted in as a zero key.
        ReDim Preserve lngLines(lngLines.Length - 2)

        'Sort the edges and remove duplicates
        Array.Sort(lngLines)
        ' At least one facet side is required, as lngLines(0) is read unguarded. After sorting,
        ' equal keys are adjacent, so keeping a key only when it differs from the last kept one
        ' leaves each edge once: [3000000001, 3000000001, 5000000002] becomes [3000000001,
        ' 5000000002].
        lngLine2 = lngLines(0)
        Dim lngLines2(lngLines.Length - 1) As Long
        rngIndex = 0
        lngLines2(rngIndex) = lngLines(0)
        For j = 1 To lngLines.Length - 1
            If lngLines(j) <> lngLine2 Then
                lngLine2 = lngLines(j)
                rngIndex += 1
                lngLines2(rngIndex) = lngLines(j)
            End If
        Next
        ReDim Preserve lngLines2(rngIndex)
        lngLines = lngLines2
        lngLines2 = Nothing

        'Create the Edges from the unique vertex index pairs
        Dim i5 As Integer = 0, i6 As Integer = lngLines.Length - 1
        ReDim Edges(i6)
        For k = i5 To i6
            ReDim Edges(k).P(1)
        Next
        For k = i5 To i6
            Edges(k).P(0) = CInt(lngLines(k) \ 1000000000L)
            Edges(k).P(1) = CInt(lngLines(k) Mod 1000000000L)
            Edges(k).Name = "Edge" & k
        Next

        'Size the feature edge arrays of each body
        For k = i3 To i4
            ' One Feature per facet in facet order, with one Edge and EdgeFlip slot per facet
            ' side; ParallelEdgeDetect fills these by position.
            ReDim Bodies(k).Feature(OBJ.Body(k).Facet.Length - 1)
            For j = 0 To OBJ.Body(k).Facet.Length - 1
                ReDim Bodies(k).Feature(j).Edge(OBJ.Body(k).Facet(j).Vertices.Length - 1)
                ReDim Bodies(k).Feature(j).EdgeFlip(Bodies(k).Feature(j).Edge.Length - 1)
            Next
        Next

        'Look-up table : for each lower vertex index, pairs of (higher vertex index, edge index)
        Dim arrLookUp(OBJ.Vertex.Length - 1) As IntegerArrayList
        Dim rngLookUp(arrLookUp.Length - 1) As Object
        For k = 0 To arrLookUp.Length - 1
            arrLookUp(k).AL = New ArrayList
        Next
        ' Each unique edge goes into the bucket of its lower vertex as {higher, edge index}.
        ' Example: sorted keys 2000000000, 2000000001, 3000000000 are edges 0, 1, 2; bucket 0 gets
        ' {2,0} and {3,2}, bucket 1 gets {2,1}.
        For k = 0 To lngLines.Length - 1
            idxP1 = CInt(lngLines(k) Mod 1000000000L)
            idxP2 = CInt(lngLines(k) \ 1000000000L)
            arrLookUp(idxP1).AL.Add(New Integer() {idxP2, k})
        Next
        For k = 0 To arrLookUp.Count - 1
            If arrLookUp(k).AL.Count > 0 Then
                ' Each bucket is flattened to [higher, edge, higher, edge, ...], so bucket 0 above
                ' becomes [2,0,3,2]. Vertices that are the lower end of no edge keep a Nothing
                ' entry.
                ReDim rngValue(arrLookUp(k).AL.Count * 2 - 1)
                rngHead = 0
                With arrLookUp(k).AL
                    For j = 0 To .Count - 1
                        intPtArray = CType(.Item(j), Integer())
                        If intPtArray(0) > rngHead Then rngHead = intPtArray(0)
                    Next
                    ReDim rngPos(rngHead)
                    For j = 0 To .Count - 1
                        intPtArray2 = CType(.Item(j), Integer())
                        rngPos(intPtArray2(0)) = j
                    Next
                End With
                tempIdx = 0
                For j = 0 To arrLookUp(k).AL.Count - 1
                    intPtArray = CType(arrLookUp(k).AL(j), Integer())
                    rngValue(tempIdx) = intPtArray(0)
                    tempIdx += 1
                    rngValue(tempIdx) = intPtArray(1)
                    tempIdx += 1
                Next
                rngLookUp(k) = New Integer()() {rngValue, rngPos}
                ' The table entry ends up as the flat pair array, the form ParallelEdgeDetect
                ' scans in steps of 2.
                rngLookUp(k) = rngValue
            End If
        Next
        arrLookUp = Nothing

        'async, line detection of existing (only)
        For k = 0 To OBJ.Body.Length - 1
            'for the number of groups, refuse to divide by zero
            If Not Integer.TryParse(CFG.MaxProcessors, intMaxProcessors) Then intMaxProcessors = 1 : ParallelLoad = False
            ' A MaxProcessors value that does not parse, or is 1 or less, falls back to a single
            ' sequential call over all facets.
            If intMaxProcessors <= 1 Then intMaxProcessors = 1 : ParallelLoad = False
            Dim fStart(intMaxProcessors - 1), fEnd(intMaxProcessors - 1) As Integer
            'Assign the Number of Groups (Even but) : Divide the Facets Along the Number of Groups
            Dim rngGroup As Integer = OBJ.Body(k).Facet.Length \ intMaxProcessors
            For j = 0 To intMaxProcessors - 1
                If j = 0 Then
                    fStart(j) = 0
                    fEnd(j) = fStart(j) + rngGroup
                Else
                    fStart(j) = fEnd(j - 1) + 1
                    fEnd(j) = fStart(j) + rngGroup
                End If
                If fEnd(j) > OBJ.Body(k).Facet.Length - 1 Then fEnd(j) = OBJ.Body(k).Facet.Length - 1
            Next
            If fEnd(intMaxProcessors - 1) > OBJ.Body(k).Facet.Length - 1 Then fEnd(intMaxProcessors - 1) = OBJ.Body(k).Facet.Length - 1
            If ParallelLoad Then
                ' Parallel.For returns only after every range finishes, so later steps see
                ' complete Edge data; each worker writes its own Feature entries and only reads
                ' lngLines and the table.
                Parallel.For(0, intMaxProcessors, Sub(w) ParallelEdgeDetect(k, lngLines, rngLookUp, fStart(w), fEnd(w)))
            Else
                ParallelEdgeDetect(k, lngLines, rngLookUp, 0, OBJ.Body(k).Facet.Length - 1)
            End If
        Next

        ' Defaults after loading: every body Ivory, every facet side and Edges entry in use, and
        ' no side marked as a hole edge.
        For k = 0 To Bodies.Length - 1
            Bodies(k).Color = Colors.Ivory
        Next
        For k = 0 To Bodies.Length - 1
            For j = 0 To Bodies(k).Feature.Length - 1
                ReDim Bodies(k).Feature(j).EdgeUse((Bodies(k).Feature(j).Edge.Length - 1))
                For i = 0 To Bodies(k).Feature(j).EdgeUse.Length - 1
                    Bodies(k).Feature(j).EdgeUse(i) = True
                Next
            Next
        Next
        For k = 0 To Edges.Length - 1
            Edges(k).UseEdge = True
        Next
        For k = 0 To Bodies.Length - 1
            For j = 0 To Bodies(k).Feature.Length - 1
                ReDim Bodies(k).Feature(j).IsHoleEdge(Bodies(k).Feature(j).Edge.Length - 1)
                For i = 0 To Bodies(k).Feature(j).Edge.Length - 1
                    Bodies(k).Feature(j).IsHoleEdge(i) = False
                Next
            Next
        Next
        ' NudgeVertices averages facet centroids, so it must run after CalculateCentroids(-1).
        AssociateVertices()
        CalculateCentroids(-1)
        If VertsToNudge IsNot Nothing Then
            If VertsToNudge.Count > 0 Then
                NudgeVertices(VertsToNudge)
            End If
        End If

        If _DEMO_ONLY_ Then InitLoadedData()
        t.Stop()
        ' Shows the elapsed load time in milliseconds.
        MsgBox(t.ElapsedMilliseconds.ToString)
    End Sub

    ''' <summary>
    ''' For facets StartIndex through EndIndex of one body, sets Feature(i).Edge(j) to the Edges
    ''' index of the side from vertex j to the next. EdgeFlip(j) is True when the facet walks that
    ''' side from the higher to the lower index, i.e. from P(0) to P(1). An empty range does
    ''' nothing.
    ''' </summary>
    Private Sub ParallelEdgeDetect(ByVal BodyIndex As Integer, ByVal lngLines() As Long, ByRef LookUpTable() As Object, ByVal StartIndex As Integer, ByVal EndIndex As Integer)
        Dim blFlip As Boolean, lngValue As Long, idxEP1, idxEP2, j As Integer
        Dim idxFound As Integer, intP1, intP2 As Integer, E() As Integer
        For i = StartIndex To EndIndex
            With OBJ.Body(BodyIndex).Facet(i)
                For j = 0 To .Vertices.Length - 2
                    ' The key built in facet order is in lngLines only when Vertices(j) is the
                    ' higher index; otherwise the reversed key is used. Example: side 5→2 gives
                    ' 5000000002, found, so flip is True; side 2→5 first gives 2000000005, not
                    ' found, then 5000000002 with flip False.
                    lngValue = .Vertices(j) * 1000000000L + .Vertices(j + 1)
                    If lngLines.Contains(lngValue) Then
                        blFlip = True
                    Else
                        blFlip = False
                        lngValue = .Vertices(j + 1) * 1000000000L + .Vertices(j)
                    End If
                    ' The lower index selects the bucket, which is scanned in pairs for the higher
                    ' index so the edge index beside it can be read.
                    idxEP1 = CInt(lngValue Mod 1000000000L)
                    E = LookUpTable(idxEP1)
                    idxEP2 = CInt((lngValue - idxEP1) \ 1000000000L)
                    For idxFound = 0 To E.Length - 1 Step 2
                        If E(idxFound) = idxEP2 Then
                            intP1 = E(idxFound)
                            intP2 = E(idxFound + 1)
                            Exit For
                        End If
                    Next
                    ' The key is rebuilt from the found higher index as a check on the look-up;
                    ' when it does not equal lngValue the exception stops the load.
                    If lngValue = intP1 * 1000000000.0 + idxEP1 Then
                        With Bodies(BodyIndex).Feature(i)
                            .Edge(j) = intP2
                            .EdgeFlip(j) = blFlip
                        End With
                    Else
                        'No Matching value
                        Throw New Exception("Error identifiying Edge through Look-up Table. Please report issue.")
                    End If
                Next
                ' The same look-up is done for the closing side from the last vertex back to
                ' vertex 0, filling the last Edge slot.
                j = .Vertices.Length - 1
                'Connect Last with First
                lngValue = .Vertices(j) * 1000000000L + .Vertices(0)
                If lngLines.Contains(lngValue) Then
                    blFlip = True
                Else
                    blFlip = False
                    lngValue = .Vertices(0) * 1000000000L + .Vertices(j)
                End If
                idxEP1 = CInt(lngValue Mod 1000000000L)
                E = LookUpTable(idxEP1)
                idxEP2 = CInt((lngValue - idxEP1) \ 1000000000L)
                For idxFound = 0 To E.Length - 1 Step 2
                    If E(idxFound) = idxEP2 Then
                        intP1 = E(idxFound)
                        intP2 = E(idxFound + 1)
                        Exit For
                    End If
                Next
                If lngValue = intP1 * 1000000000.0 + idxEP1 Then
                    With Bodies(BodyIndex).Feature(i)
                        .Edge(j) = intP2
                        .EdgeFlip(j) = blFlip
                    End With
                Else
                    'No Matching value
                    Throw New Exception("Error identifiying Edge through Look-up Table. Please report issue.")
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Reads the first three numbers on a line as X, Y, Z and ignores any extra ones. Tokens that
    ''' do not parse are skipped rather than failing the line.
    ''' </summary>
    Private Function GroupedValues(ByVal str As String) As Point3D
        'This helper returns Point3D structure based on sequential values read from a line of cvs format
        Dim v() As String, v1 As Double, arrDbl As New ArrayList, i As Integer

        Dim arrDelim As Char()
        ' With _intlCommaDelim, "/" and space separate values and each "." becomes "," before
        ' parsing; otherwise comma and space separate them. Double.TryParse uses the current
        ' culture.
        If _intlCommaDelim Then 'en-es-us euro
            'spaces indicate seperation or seperations as delim characters
            arrDelim = New Char() {"/", " "}
        Else 'en-us default
            'spaces indicate seperation or seperations as delim characters
            arrDelim = New Char() {",", " "}
        End If

        v = str.Split(arrDelim, StringSplitOptions.RemoveEmptyEntries)

        'Parse Values from remainder of Group String
        If _intlCommaDelim Then 'en-es-us euro
            For i = 0 To v.Length - 1
                If Double.TryParse(v(i).Replace(".", ","), v1) Then arrDbl.Add(v1)
            Next
        Else 'en-us default
            For i = 0 To v.Length - 1
                If Double.TryParse(v(i), v1) Then arrDbl.Add(v1)
            Next
        End If

        'If nothing could be read, retry with the decimal comma replaced by a point
        If arrDbl.Count = 0 Then
            ' Example: a token "1,5" that yielded nothing is retried as "1.5".
            For i = 0 To v.Length - 1
                v(i) = v(i).Replace(",", ".")
            Next
            For i = 0 To v.Length - 1
                If Double.TryParse(v(i), v1) Then arrDbl.Add(v1)
            Next
        End If

        ' Fewer than three readable numbers returns the origin (0,0,0).
        If arrDbl.Count > 2 Then
            'Assumes the Read Values are Ordered x,y,z
            GroupedValues.X = arrDbl(0)
            GroupedValues.Y = arrDbl(1)
            GroupedValues.Z = arrDbl(2)
        Else
            GroupedValues = New Point3D
            If Msg Is Nothing Then Msg = str : ErrorHandling("Bad Line Data Read", "GroupedValuesRead", New Exception("Parse error"))
        End If

    End Function

    ''' <summary>
    ''' Ordinal, case-sensitive comparison against _checkStr; a Nothing str throws instead of
    ''' returning False. The single-argument form lets it act as a predicate.
    ''' </summary>
    Private Function StringMatch(ByVal str As String) As Boolean
        'This helper tests the equivalency of two strings, simplifying the logic as a readable routine
        If str.Equals(_checkStr) Then
            'Matching based on using the String.Equals to find a perfect match
            StringMatch = True
        Else
            StringMatch = False
        End If
    End Function

    ''' <summary>
    ''' Reads numNodes vertices stored as three blocks of 4-byte values (all X, then all Y, then all
    ''' Z) from a byte array, or from a Stream for any other Source. iStart and iEnd are the offsets
    ''' of the first and last X value, and each block advances both by numNodes*4. Example: numNodes
    ''' 3, iStart 100, iEnd 108 reads X at 100-108, Y at 112-120 and Z at 124-132, returning 124 and
    ''' 132.
    ''' </summary>
    Private Sub LoadGEOVertices(ByRef iStart As Long, ByRef iEnd As Long, ByVal Source As Object, ByRef numNodes As Long, ByVal Append As Boolean, Optional ByVal Tag As Integer = 0)
        'This sub loads vertices from a GEO file into the parsing construct
        Dim bytes As Byte() = New Byte(3) {}, i As Long, num As Single, numIdxEnd As Long = numNodes, intStart As Integer
        Dim blStream As Boolean
        Dim stream As System.IO.Stream
        Dim bytesArray As Byte() = TryCast(Source, Byte())
        If bytesArray Is Nothing Then
            blStream = True
        Else
            blStream = False
        End If
        ' Append keeps existing vertices and writes after them, growing the array by numNodes;
        ' otherwise writing starts at index 0, and a Mesh is created when volmesh is Nothing.
        If Append Then
            intStart = volmesh.vertex.Length
            ReDim Preserve volmesh.vertex(volmesh.vertex.Length - 1 + CInt(numIdxEnd))
        Else
            intStart = 0
            If volmesh Is Nothing Then volmesh = New Mesh()
            volmesh.SizeVertexArray(numIdxEnd - 1)
        End If
        'Load Point3D Value
        Dim jj1 As Integer = intStart
        If blStream Then
            stream = CType(Source, Stream)
            ' The position is set before each block so reading starts at iStart rather than
            ' wherever the stream was left.
            stream.Position = iStart
            For i = iStart To iEnd Step 4
                stream.Read(bytes, 0, 4)
                num = ConvertHexToSingle(bytes)
                ' Only the X pass creates the Verts objects; the Y and Z passes reset jj1 to
                ' intStart and fill the same slots, so X must be read first.
                volmesh.vertex(jj1) = New Verts
                volmesh.vertex(jj1).loc.X = num
                volmesh.vertex(jj1).tag = Tag
                jj1 += 1
            Next
            iStart += (numIdxEnd * 4)
            iEnd += (numIdxEnd * 4)
            jj1 = intStart
            stream.Position = iStart
            For i = iStart To iEnd Step 4
                stream.Read(bytes, 0, 4)
                num = ConvertHexToSingle(bytes)
                volmesh.vertex(jj1).loc.Y = num
                volmesh.vertex(jj1).tag = Tag
                jj1 += 1
            Next
            iStart += (numIdxEnd * 4)
            iEnd += (numIdxEnd * 4)
            jj1 = intStart
            stream.Position = iStart
            For i = iStart To iEnd Step 4
                stream.Read(bytes, 0, 4)
                num = ConvertHexToSingle(bytes)
                volmesh.vertex(jj1).loc.Z = num
                volmesh.vertex(jj1).tag = Tag
                jj1 += 1
            Next
        Else
            ' Mirrors the stream path, copying the four bytes at offset i into the buffer for each
            ' value.
            For i = iStart To iEnd Step 4
                bytes(0) = bytesArray(i)
                bytes(1) = bytesArray(i + 1)
                bytes(2) = bytesArray(i + 2)
                bytes(3) = bytesArray(i + 3)
                num = ConvertHexToSingle(bytes)
                volmesh.vertex(jj1) = New Verts
                volmesh.vertex(jj1).loc.X = num
                volmesh.vertex(jj1).tag = Tag
                jj1 += 1
            Next
            iStart += (numIdxEnd * 4)
            iEnd += (numIdxEnd * 4)
            jj1 = intStart
            For i = iStart To iEnd Step 4
                bytes(0) = bytesArray(i)
                bytes(1) = bytesArray(i + 1)
                bytes(2) = bytesArray(i + 2)
                bytes(3) = bytesArray(i + 3)
                num = ConvertHexToSingle(bytes)
                volmesh.vertex(jj1).loc.Y = num
                volmesh.vertex(jj1).tag = Tag
                jj1 += 1
            Next
            iStart += (numIdxEnd * 4)
            iEnd += (numIdxEnd * 4)
            jj1 = intStart
            For i = iStart To iEnd Step 4
                bytes(0) = bytesArray(i)
                bytes(1) = bytesArray(i + 1)
                bytes(2) = bytesArray(i + 2)
                bytes(3) = bytesArray(i + 3)
                num = ConvertHexToSingle(bytes)
                volmesh.vertex(jj1).loc.Z = num
                volmesh.vertex(jj1).tag = Tag
                jj1 += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' For each Point3D, finds the first vertex at exactly that location and, if UsedBy is set,
    ''' moves it to the mean centroid of the facets listed there. Each UsedBy entry is an Integer()
    ''' of {body index, facet index}, and points with no exact match are skipped.
    ''' </summary>
    Private Sub NudgeVertices(ByVal VerticesToNudge As ArrayList)
        If VerticesToNudge Is Nothing Then Exit Sub
        If VerticesToNudge.Count < 1 Then Exit Sub
        Dim i, j, intUsedCount, cnt As Integer, jj() As Integer, noneNudged As ArrayList
        Dim searchPt, newPt As Point3D
        noneNudged = New ArrayList
        For i = 0 To VerticesToNudge.Count - 1
            searchPt = CType(VerticesToNudge(i), Point3D)
            j = 0
            Do While j <= Vertices.Length - 1
                If Vertices(j).Location = searchPt Then Exit Do
                j += 1
            Loop
            If j <= Vertices.Length - 1 AndAlso Vertices(j).Location = searchPt AndAlso Vertices(j).UsedBy IsNot Nothing Then
                cnt = j
                noneNudged.Add(cnt)
                'Move the vertex to the average of the centroids of the facets that use it
                jj = CType(Vertices(cnt).UsedBy(0), Integer())
                ' Example: a vertex used by two facets with centroids (0,0,0) and (2,2,0) moves to
                ' (1,1,0).
                newPt = New Point3D(Bodies(jj(0)).Feature(jj(1)).Centroid.X, Bodies(jj(0)).Feature(jj(1)).Centroid.Y, Bodies(jj(0)).Feature(jj(1)).Centroid.Z)
                For j = 1 To Vertices(cnt).UsedBy.Count - 1
                    jj = CType(Vertices(cnt).UsedBy(j), Integer())
                    newPt.X += Bodies(jj(0)).Feature(jj(1)).Centroid.X
                    newPt.Y += Bodies(jj(0)).Feature(jj(1)).Centroid.Y
                    newPt.Z += Bodies(jj(0)).Feature(jj(1)).Centroid.Z
                Next
                intUsedCount = Vertices(cnt).UsedBy.Count
                newPt.X = newPt.X / intUsedCount
                newPt.Y = newPt.Y / intUsedCount
                newPt.Z = newPt.Z / intUsedCount
                Vertices(cnt).Location = newPt
            End If
        Next
        ' noneNudged holds the indices actually moved; its count picks the singular or plural
        ' message, and nothing is shown when none moved.
        If noneNudged.Count = 1 Then
            StatusUpdate(LANG.Translate("Nudged 1 Vertex due to an error with the facet"), True)
        ElseIf noneNudged.Count > 1 Then
            StatusUpdate(LANG.Translate("Nudged", " ") + noneNudged.Count.ToString + " " + LANG.Translate("Vertices due to facet errors"), True)
        End If
    End Sub

End Class
