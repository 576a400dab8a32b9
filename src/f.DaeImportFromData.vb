Option Compare Text
Imports InStep.moduleLANG
Imports InStep.modMeshClasses

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Performs the same Collada import as the file-reading LoadDAE, but over lines already held in
    ''' Data. The outer For walks Data by index while every inner loop advances the same i, so each
    ''' section's lines are consumed once and scanning resumes after them. Reaching the end inside
    ''' any inner loop exits the For and goes straight to linking nodes. Afterwards world matrices
    ''' are accumulated from the root's children down three levels, triangles are written to STL
    ''' once per placement, units are applied, and the mesh goes to STLtoOBJ and FindOBJBodies.
    ''' </summary>
    Private Sub LoadDAE(ByRef Data() As String, Name As String)
        ' iString is the quote character used as a split separator, so a tag's first attribute
        ' value lands at index 1. MS receives the unit scale and stays 0 when Data has no unit
        ' element.
        Dim i As Integer, n As String, iString() As Char = {""""}, MS As Single
        Dim p As String() ' Lines within the existing string
        Dim VNumbers As Double()
        Dim A As Integer, b As Integer, g As Integer,
            SearchLen As Integer, SourceID As Integer, iv As Integer,
            foundID As Integer
        ' DAEGeom, indexed by geometry number, first holds alternating source id and Double()
        ' pairs, then only the positions array followed by the triangle index array.
        Dim DAEGeom(1000) As IntegerArrayList
        Dim DblDel As Boolean
        Dim iData() As Integer
        Dim c As Integer, d As Integer, ip As Integer, tmpNum As Integer
        Dim AL As New ArrayList
        Dim VList As ArrayList
        Dim MaxPtr As Integer, SourcePtr As Integer

        Dim TP1() As Windows.Media.Media3D.Matrix3D
        Dim j As Integer
        Dim MatrixArray() As Integer

        ' Check the decimal point delimiter to use
        If Format(0.1F, "0.0") = "0.1" Then
            ' 0.1 printed as "0.1" means the current culture uses a period, so commas in float
            ' text are turned into periods.
            DblDel = False
        Else
            ' Otherwise periods become commas before CDbl, which parses with the current culture.
            DblDel = True
        End If
        StatusUpdate(LANG.Translate("Loading Collada File", "..."), False)

        Dim rNum As Integer
        Dim VertexBuff() As Double
        ' These three counters hand out numbers, in order of appearance, to geometry, source and
        ' POSITION ids that contain no readable integer; each runs on its own.
        Dim VertexNo As Integer = 0
        Dim SourceBuff As Integer = 0
        Dim PositionNo As Integer = 0

        ' Nodes is indexed by the number in each node id and grows by 1000 slots when an index
        ' passes its end.
        Dim Nodes(10) As DAENodes

        ' Read and fill in the Node structures
        Dim sel As Integer = -1
        ' DaeNode is a stack of node id numbers by nesting depth; sel is the current depth, -1
        ' outside any node, so DaeNode(sel - 1) is the enclosing node.
        Dim DaeNode(4) As Integer
        ' NodePosition is the node that matrices and instance tags are attached to; at 0, anything
        ' before the first node id goes to the root slot.
        Dim NodePosition As Integer = 0
        ' Inner loops move i forward themselves, so after a section the For continues from the
        ' line after the one that ended it.
        For i = 0 To Data.Length - 1
            n = Data(i).ToLower
            If InStr(n, "<library_visual_scenes>", CompareMethod.Text) > 0 OrElse
                InStr(n.ToLower, "<library_nodes>") > 0 Then
                Do Until InStr(n, "</library_visual_scenes>", CompareMethod.Text) > 0 OrElse
                    InStr(n.ToLower, "</library_nodes") > 0
                    i += 1
                    ' Running off the end inside a section leaves the outer For entirely; parsing
                    ' stops and linking starts with whatever was gathered.
                    If i >= Data.Length Then Exit For
                    n = Data(i).ToLower
                    If InStr(n, "<matrix", CompareMethod.Text) > 0 Then
                        ' For an indented "<matrix>1 0 ... </matrix>" the pieces are whitespace,
                        ' "matrix", numbers, "/matrix"; unindented, the numbers are at index 1,
                        ' which the test below selects.
                        p = n.Split({">", "<"}, StringSplitOptions.RemoveEmptyEntries)
                        If p(1) = "matrix" Then
                            p = p(2).Split({" "}, StringSplitOptions.RemoveEmptyEntries)
                        Else
                            p = p(1).Split({" "}, StringSplitOptions.RemoveEmptyEntries)
                        End If
                        If NodePosition > Nodes.Length - 1 Then ReDim Preserve Nodes(NodePosition + 1000)
                        If Nodes(NodePosition) Is Nothing Then Nodes(NodePosition) = New DAENodes
                        ' Collada lists the matrix row by row with translation in the last column;
                        ' reading p(0), p(4), p(8), p(12) as the first row transposes it, so p(3),
                        ' p(7), p(11) become OffsetX, OffsetY, OffsetZ for WPF's row-vector
                        ' Point3D.Multiply.
                        Nodes(NodePosition).Matrix = New Windows.Media.Media3D.Matrix3D(CDbl(p(0)), CDbl(p(4)),
                                                                                        CDbl(p(8)), CDbl(p(12)), CDbl(p(1)), CDbl(p(5)), CDbl(p(9)), CDbl(p(13)), CDbl(p(2)), CDbl(p(6)),
                                                                                        CDbl(p(10)), CDbl(p(14)), CDbl(p(3)), CDbl(p(7)),
                                                                                        CDbl(p(11)), CDbl(p(15)))
                        ' Add a reference to the parent node
                        If sel > 0 Then
                            ' Nested nodes record their enclosing node as parent: node id3 inside
                            ' node id0 gets RefBy 0. Top-level nodes, at depth 0, get none here.
                            If Nodes(NodePosition).RefBy Is Nothing Then Nodes(NodePosition).RefBy = New ArrayList
                            Nodes(NodePosition).RefBy.Add(DaeNode(sel - 1))
                        End If

                    ElseIf InStr(n, "<instance_node", CompareMethod.Text) > 0 Then
                        p = n.Split(iString, StringSplitOptions.RemoveEmptyEntries)
                        If NodePosition > Nodes.Length - 1 Then ReDim Preserve Nodes(NodePosition + 1000)
                        If Nodes(NodePosition) Is Nothing Then Nodes(NodePosition) = New DAENodes
                        If Nodes(NodePosition).instanceNode Is Nothing Then Nodes(NodePosition).instanceNode = New ArrayList
                        ' url="#id7" gives node 7, added to the current node's instanced children.
                        Nodes(NodePosition).instanceNode.Add(CInt(p(1).Replace("#id", "")))

                    ElseIf InStr(n, "<instance_geom", CompareMethod.Text) > 0 Then
                        ' Tag the ID value to the node
                        p = n.Split(iString, StringSplitOptions.RemoveEmptyEntries)
                        If NodePosition > Nodes.Length - 1 Then ReDim Preserve Nodes(NodePosition + 1000)
                        If Nodes(NodePosition) Is Nothing Then Nodes(NodePosition) = New DAENodes
                        If Nodes(NodePosition).instanceGeom Is Nothing Then Nodes(NodePosition).instanceGeom = New ArrayList
                        ' This also matches instance_geometry; url="#id5" records geometry 5 for
                        ' the current node.
                        Nodes(NodePosition).instanceGeom.Add(CInt(p(1).Replace("#id", "")))

                    ElseIf InStr(n, "<node", CompareMethod.Text) > 0 Then
                        ' Depth rises for every node tag, but only a tag with an id attribute
                        ' changes NodePosition and the stack; a node without an id keeps the
                        ' previous target.
                        sel += 1
                        p = n.Split(iString)
                        If InStr(n, "id=""", CompareMethod.Text) > 0 Then
                            ' The id must read "id" plus digits, e.g. "id3" gives 3; any other
                            ' text makes CInt throw.
                            NodePosition = CInt(p(1).Replace("id", ""))
                            ' The stack grows four slots at a time as nesting deepens.
                            If sel > DaeNode.Length - 1 Then ReDim Preserve DaeNode(sel + 4)
                            DaeNode(sel) = NodePosition
                        End If

                    ElseIf InStr(n, "</node", CompareMethod.Text) > 0 Then
                        ' Closing a node pops one level, so later matrices credit the right
                        ' parent.
                        sel -= 1
                    End If

                Loop
            End If


            ' Look for geometry
            If InStr(n.ToLower, "<library_geometries>") > 0 Then
                ' LOOP 1
                Do While InStr(n.ToLower, "</library_geometries>") <= 0 AndAlso i < Data.Length
                    ' Each geometry line advances the shared index; the end of Data leaves the
                    ' outer loop.
                    i += 1
                    If i >= Data.Length Then Exit For
                    n = Data(i).ToLower
                    If InStr(n.ToLower, "<geometry id=") > 0 Then
                        ' Break the lines up
                        p = n.ToLower.Split(iString)
                        ' Check the ID value
                        If Integer.TryParse(p(1).Replace("id", ""), rNum) = False Then
                            ' Not a valid number, just convert the linear numbers found
                            rNum = -1
                            p(1).Replace("id", "")
                            For d = 1 To p(1).Length - 2
                                ' "id5" parses to 5 directly. Otherwise suffixes starting at
                                ' positions 1 to length−2 are tried and the first integer wins:
                                ' "mesh123" yields "123" at position 5. Failing that, VertexNo
                                ' hands out the next number.
                                If Integer.TryParse(Mid(p(1), d), tmpNum) = True Then rNum = tmpNum : Exit For
                            Next d
                            If rNum = -1 Then
                                ' Nothing found, use the overall count
                                rNum = VertexNo
                                VertexNo = VertexNo + 1
                            End If
                        End If
                        ' DAEGeom grows 1000 past the needed number, and a repeated geometry
                        ' number replaces the earlier record.
                        If rNum > DAEGeom.Length - 1 Then ReDim Preserve DAEGeom(rNum + 1000)
                        DAEGeom(rNum) = New IntegerArrayList
                        ' LOOP 2
                        Do
                            ' Check for source array
                            If InStr(n.ToLower, "<source") > 0 Then
                                ' Splitting on the quote and '-' isolates the id prefix: <source
                                ' id="id6-positions"> gives "id6", so source 6, stored now so that
                                ' its float array follows it as a pair.
                                p = n.ToLower.Split(iString(0), "-"c)
                                If Integer.TryParse(p(1).Replace("id", ""), SourceID) = False Then
                                    ' Not a valid number, just convert the linear numbers found
                                    SourceID = -1
                                    p(1).Replace("id", "")
                                    For d = 1 To p(1).Length - 2
                                        If Integer.TryParse(Mid(p(1), d), tmpNum) = True Then SourceID = tmpNum : Exit For
                                    Next d
                                    If SourceID = -1 Then
                                        ' Nothing found, use the overall count
                                        SourceID = SourceBuff
                                        SourceBuff = SourceBuff + 1
                                    End If
                                End If
                                ' Add it to the array list
                                DAEGeom(rNum).AL.Add(SourceID)
                            End If

                            ' Look for vertexset
                            If InStr(n.ToLower, "<float_array", CompareMethod.Text) > 0 Then
                                p = n.ToLower.Split({">", "<"}, StringSplitOptions.RemoveEmptyEntries)
                                ' Find the longest line
                                SearchLen = 0
                                For d = 0 To p.Length - 1
                                    ' The longest piece with more than one non-space character
                                    ' that does not mention float_array is the number list; both
                                    ' tag pieces contain the tag name and are skipped.
                                    If Len(p(d).Replace(" ", "")) > 1 And p(d).Length > SearchLen AndAlso InStr(p(d), "float_array", CompareMethod.Text) = 0 Then
                                        SearchLen = p(d).Length
                                        iv = d
                                    End If
                                Next
                                ' Values are expected to be separated by single spaces.
                                p = p(iv).Split(" "c)
                                ' ReDim creates a new buffer for each float_array, so arrays
                                ' already stored in AL keep their own values.
                                ReDim VertexBuff(p.Length - 1)
                                ' To convert to double and extract the positions and bring into the local buffer
                                For A = 0 To VertexBuff.Length - 1
                                    ' Replace double . and , as required
                                    If DblDel Then
                                        ' Use a comma ,
                                        VertexBuff(A) = CDbl(p(A).Replace(CChar("."), CChar(",")))
                                    Else
                                        ' Use a decimal point .
                                        VertexBuff(A) = CDbl(p(A).Replace(CChar(","), CChar(".")))
                                    End If
                                Next
                                ' Add to our buffer
                                DAEGeom(rNum).AL.Add(VertexBuff)
                            End If

                            ' Skip verticies
                            If InStr(n.ToLower, "<vertices", CompareMethod.Text) > 0 Then
                                ' LOOP 3
                                Do
                                    i += 1
                                    If i >= Data.Length Then Exit For
                                    n = Data(i).ToLower
                                    If InStr(n.ToUpper, "POSITION", CompareMethod.Text) > 0 Then
                                        ' <input semantic="POSITION" source="#id6-positions"/>
                                        ' split on quote and '-' gives "#id6" at index 3, so
                                        ' foundID 6.
                                        p = n.ToLower.Split({iString(0), "-"c})
                                        ' Break the lines up and pick the ID value
                                        p(3) = p(3).Replace("#id", "")
                                        ' Check the ID value
                                        If Integer.TryParse(p(3), foundID) = False Then
                                            ' Not a valid number, just convert the linear numbers found
                                            foundID = -1
                                            ' Same suffix search as for geometry ids, with
                                            ' PositionNo as the last resort.
                                            For d = 1 To p(3).Length - 2
                                                If Integer.TryParse(Mid(p(3), d), tmpNum) = True Then foundID = tmpNum : Exit For
                                            Next d
                                            If foundID = -1 Then
                                                ' Still nothing found
                                                foundID = PositionNo
                                                PositionNo = PositionNo + 1
                                            End If
                                        End If
                                        ' Reading stops at the first POSITION input; otherwise it
                                        ' stops at </vertices>.
                                        Exit Do
                                    End If
                                Loop Until InStr(n.ToLower, "</vertices", CompareMethod.Text) > 0

                                ' Look for the vertex set in the array for this ID
                                VList = DAEGeom(rNum).AL
                                ' VNumbers starts empty, so a POSITION id that matches no stored
                                ' source leaves an empty position list.
                                ReDim VNumbers(-1)
                                ' Even indexes hold source ids and each following odd index holds
                                ' that source's array.
                                For A = 0 To VList.Count - 1 Step 2
                                    If CInt(VList(A)) = foundID Then
                                        VNumbers = CType(VList(A + 1), Double())
                                        Exit For
                                    End If
                                Next
                                ' Clear the array
                                VList.Clear()
                                ' VList is the geometry's own list, so after clearing it holds
                                ' only the positions at AL(0); the index array added next becomes
                                ' AL(1), as the conversion expects.
                                VList.Add(VNumbers)
                                VList = Nothing
                            End If

                            ' Check for triangles
                            If InStr(n.ToLower, "<triangles", CompareMethod.Text) > 0 Then
                                ' Sort out the triangles line
                                p = n.Split(iString)
                                ' count="2" on the triangles tag gives 6 index slots, three per
                                ' triangle.
                                ReDim iData(CInt(p(1)) * 3 - 1)
                                ' Fetch the indexes
                                ' LOOP 3
                                AL.Clear()
                                Do
                                    If InStr(n.ToLower, "<input offset", CompareMethod.Text) > 0 Then
                                        ' Reorder and save them in the variable list
                                        p = n.ToLower.Split(iString)
                                        ' Each input yields its semantic then its offset: <input
                                        ' offset="1" semantic="NORMAL" .../> gives "normal" at
                                        ' index 3 and "1" at index 1, so offset must come before
                                        ' semantic.
                                        AL.Add(p(3))
                                        AL.Add(CInt(p(1)))
                                    End If
                                    i = i + 1
                                    ' If Data ends before the <p> line, the outer loop ends too.
                                    If i >= Data.Length Then Exit For
                                    n = Data(i).ToLower()
                                Loop Until InStr(n.ToLower, "<p>") > 0
                                ' Work out the data string pointers
                                MaxPtr = 0
                                ' The largest offset plus one is the count of integers per
                                ' triangle corner; VERTEX at 0 and NORMAL at 1 give MaxPtr 1, a
                                ' stride of 2.
                                For A = 1 To AL.Count - 1 Step 2
                                    If CInt(AL(A)) > MaxPtr Then MaxPtr = CInt(AL(A))
                                Next
                                ' Find our data pointer number
                                SourcePtr = 0
                                ' SourcePtr is the VERTEX offset, 0 when none is listed.
                                For A = 0 To AL.Count - 1 Step 2
                                    If CStr(AL(A)).ToLower = "vertex" Then
                                        SourcePtr = CInt(AL(A + 1))
                                        Exit For
                                    End If
                                Next
                                ' Break up the data string
                                p = n.ToLower.Split({">", "<"}, StringSplitOptions.RemoveEmptyEntries)
                                ' An indented "<p>..." splits to whitespace, "p", numbers;
                                ' unindented, the numbers are at index 1. All indices are expected
                                ' on this one line.
                                If Len(p(0).Replace(" ", "")) = 0 Then
                                    p = p(2).Split(" "c)
                                Else
                                    p = p(1).Split(" "c)
                                End If
                                g = 0
                                ' "0 0 1 1 2 2" with stride 2 from offset 0 yields position
                                ' indices 0, 1, 2.
                                For A = SourcePtr To p.Length - 1 Step MaxPtr + 1
                                    iData(g) = CInt(p(A))
                                    g += 1
                                Next
                                ' Save this array too
                                DAEGeom(rNum).AL.Add(iData)
                            End If
                            i = i + 1
                            ' The geometry loop ends only on a line containing </geometry, or when
                            ' Data runs out.
                            If i >= Data.Length Then Exit For
                            n = Data(i).ToLower()
                        Loop Until InStr(n.ToLower, "</geometry") > 0
                    End If
                Loop
            End If

            ' Scene scale 
            If InStr(n.ToLower, "<unit meter=") > 0 Then
                ' <unit meter="0.0254" name="inch"/> split on '=' and quote without empties gives
                ' "0.0254" at index 1.
                Dim iso() As Char = {"=", """"}
                Dim Seperator As String() = n.Split(iso, StringSplitOptions.RemoveEmptyEntries)
                ' The class field _intlCommaDelim decides whether the period becomes a comma
                ' before Single.TryParse; an unreadable value means 1 (metres), a readable one is
                ' rounded to four places.
                If _intlCommaDelim Then
                    If Single.TryParse(Seperator(1).Replace(".", ","), MS) = False Then
                        MS = 1.0
                    Else
                        MS = CSng(Math.Round(MS, 4))
                    End If
                Else
                    If Single.TryParse(Seperator(1), MS) = False Then
                        MS = 1.0
                    Else
                        MS = CSng(Math.Round(MS, 4))
                    End If
                End If
            End If
        Next
        ' The root slot is created if the data never filled it, so the root reads below never meet
        ' Nothing.
        If Nodes(0) Is Nothing Then Nodes(0) = New DAENodes

        ' Sort out the node links
        For A = 0 To Nodes.Length - 1
            ' Every node that instances another becomes one of that node's RefBy parents, added
            ' only once.
            If Nodes(A) IsNot Nothing AndAlso Nodes(A).instanceNode IsNot Nothing Then
                For b = 0 To Nodes(A).instanceNode.Count - 1
                    iv = CInt(Nodes(A).instanceNode(b))
                    If Nodes(iv).RefBy Is Nothing Then Nodes(iv).RefBy = New ArrayList
                    If Not Nodes(iv).RefBy.Contains(A) Then Nodes(iv).RefBy.Add(A)
                Next
            End If
        Next

        For A = 0 To Nodes.Length - 1
            ' Each RefBy parent gets the node as a child: node 3 nested under the root joins
            ' Nodes(0).instanceNode, so the walk below only has to follow instanceNode.
            If Nodes(A) IsNot Nothing AndAlso Nodes(A).RefBy IsNot Nothing Then
                For b = 0 To Nodes(A).RefBy.Count - 1
                    iv = CInt(Nodes(A).RefBy(b))
                    If Nodes(iv).instanceNode Is Nothing Then Nodes(iv).instanceNode = New ArrayList
                    If Not Nodes(iv).instanceNode.Contains(A) Then Nodes(iv).instanceNode.Add(A)
                Next
            End If
        Next

        ' Sort out which ones are instanced and which aren't
        ' Uninstanced objects
        Dim InfMatrix3D As Windows.Media.Media3D.Matrix3D = Windows.Media.Media3D.Matrix3D.Identity

        ' TP1(k) and MatrixArray(k) hold the accumulated matrix and the node at depth k below the
        ' root; four slots bound the walk.
        ReDim TP1(3)
        ReDim MatrixArray(3)
        TP1(0) = Windows.Media.Media3D.Matrix3D.Identity
        ' GeometryArray, indexed by geometry number, collects one world matrix per placement; each
        ' matrix yields a full copy of that geometry's triangles.
        Dim GeometryArray(1000) As IntegerArrayList

        ' Say this is unreserenced, pop it in as an absolute
        If Nodes(0) IsNot Nothing AndAlso Nodes(0).instanceGeom IsNot Nothing Then
            For A = 0 To Nodes(0).instanceGeom.Count - 1
                ' i can be reused here because the line scan has finished.
                i = CInt(Nodes(0).instanceGeom(A))
                If i > GeometryArray.Length - 1 Then ReDim Preserve GeometryArray(i + 1000)
                If GeometryArray(i) Is Nothing Then GeometryArray(i) = New IntegerArrayList
                If GeometryArray(i).AL Is Nothing Then GeometryArray(i).AL = New ArrayList
                GeometryArray(i).AL.Add(Nodes(0).Matrix)
            Next
        End If

        For A = 1 To Nodes.Length - 1
            ' Check for uninstanced nodes that are referenced to the head node
            If Nodes(A) IsNot Nothing AndAlso Nodes(A).RefBy IsNot Nothing Then
                ' Only nodes whose first parent is the root start a chain; others are reached as
                ' children of their parent.
                If CInt(Nodes(A).RefBy(0)) = 0 Then
                    MatrixArray(0) = A
                    ' Node matrix times root matrix applies the node's transform first: a
                    ' translation by (1,0,0) and then a root scale of 2 send the origin to
                    ' (2,0,0).
                    TP1(0) = Windows.Media.Media3D.Matrix3D.Multiply(Nodes(MatrixArray(0)).Matrix, Nodes(0).Matrix)
                    ' See if this node has GEOM defined
                    If Nodes(A) IsNot Nothing Then
                        ' Process the geom
                        If Nodes(A).instanceGeom IsNot Nothing Then
                            For b = 0 To Nodes(A).instanceGeom.Count - 1
                                i = CInt(Nodes(A).instanceGeom(b))
                                If i > GeometryArray.Length - 1 Then ReDim Preserve GeometryArray(i + 1000)
                                If GeometryArray(i) Is Nothing Then GeometryArray(i) = New IntegerArrayList
                                GeometryArray(i).AL.Add(TP1(0))
                            Next
                        End If
                        ' OK, does this have node references
                        If Nodes(A).instanceNode IsNot Nothing Then
                            For b = 0 To Nodes(A).instanceNode.Count - 1
                                MatrixArray(1) = CInt(Nodes(A).instanceNode(b))
                                ' Each level puts the child's matrix in front of its parent's
                                ' accumulated matrix.
                                TP1(1) = Windows.Media.Media3D.Matrix3D.Multiply(Nodes(MatrixArray(1)).Matrix, TP1(0))
                                If Nodes(MatrixArray(1)) IsNot Nothing Then
                                    ' Process the geom
                                    If Nodes(MatrixArray(1)).instanceGeom IsNot Nothing Then
                                        For i = 0 To Nodes(MatrixArray(1)).instanceGeom.Count - 1
                                            j = CInt(Nodes(MatrixArray(1)).instanceGeom(i))
                                            If j > GeometryArray.Length - 1 Then ReDim Preserve GeometryArray(j + 1000)
                                            If GeometryArray(j) Is Nothing Then GeometryArray(j) = New IntegerArrayList
                                            GeometryArray(j).AL.Add(TP1(1))
                                        Next
                                    End If
                                    ' OK, does this have node references
                                    If Nodes(MatrixArray(1)).instanceNode IsNot Nothing Then
                                        For c = 0 To Nodes(MatrixArray(1)).instanceNode.Count - 1
                                            MatrixArray(2) = CInt(Nodes(MatrixArray(1)).instanceNode(c))
                                            ' Second level below a root child, handled like the
                                            ' first.
                                            TP1(2) = Windows.Media.Media3D.Matrix3D.Multiply(Nodes(MatrixArray(2)).Matrix, TP1(1))
                                            If Nodes(MatrixArray(2)) IsNot Nothing Then
                                                ' Process the geom
                                                If Nodes(MatrixArray(2)).instanceGeom IsNot Nothing Then
                                                    For i = 0 To Nodes(MatrixArray(2)).instanceGeom.Count - 1
                                                        j = CInt(Nodes(MatrixArray(2)).instanceGeom(i))
                                                        If j > GeometryArray.Length - 1 Then ReDim Preserve GeometryArray(j + 1000)
                                                        If GeometryArray(j) Is Nothing Then GeometryArray(j) = New IntegerArrayList
                                                        GeometryArray(j).AL.Add(TP1(2))
                                                    Next
                                                End If
                                                ' OK, does this have node references
                                                If Nodes(MatrixArray(2)).instanceNode IsNot Nothing Then
                                                    For d = 0 To Nodes(MatrixArray(2)).instanceNode.Count - 1
                                                        MatrixArray(3) = CInt(Nodes(MatrixArray(2)).instanceNode(d))
                                                        ' Third level, the deepest visited; its instanceNode
                                                        ' lists are not followed.
                                                        TP1(3) = Windows.Media.Media3D.Matrix3D.Multiply(Nodes(MatrixArray(3)).Matrix, TP1(2))
                                                        If Nodes(MatrixArray(3)) IsNot Nothing Then
                                                            ' Process the geom
                                                            If Nodes(MatrixArray(3)).instanceGeom IsNot Nothing Then
                                                                For i = 0 To Nodes(MatrixArray(3)).instanceGeom.Count - 1
                                                                    j = CInt(Nodes(MatrixArray(3)).instanceGeom(i))
                                                                    If j > GeometryArray.Length - 1 Then ReDim Preserve GeometryArray(j + 1000)
                                                                    If GeometryArray(j) Is Nothing Then GeometryArray(j) = New IntegerArrayList
                                                                    GeometryArray(j).AL.Add(TP1(3))
                                                                Next
                                                            End If
                                                        End If

                                                    Next

                                                End If

                                            End If

                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next

        ' STL is restarted at 100000 slots and grows by another 100000 whenever STLTotal reaches
        ' its end.
        ReDim STL(100000)
        Dim STLTotal As Integer = 0
        Dim Geo1() As Windows.Media.Media3D.Point3D
        Dim VPos() As Double
        Dim VIndex() As Integer, TempIndex As Integer
        Dim GeoRef As Windows.Media.Media3D.Matrix3D

        For A = 0 To DAEGeom.Length - 1
            ' A geometry needs both its positions at AL(0) and its indices at AL(1).
            If DAEGeom(A) IsNot Nothing AndAlso DAEGeom(A).AL IsNot Nothing AndAlso DAEGeom(A).AL.Count >= 2 Then
                ' Fetch the vertex position list and Vertex postion index list
                VPos = CType(DAEGeom(A).AL(0), Double())
                VIndex = CType(DAEGeom(A).AL(1), Integer())
                ' First resolve geometry
                ReDim Geo1(VPos.Length \ 3 - 1)
                TempIndex = 0
                ' Triples of doubles become points: 9 values give Geo1(0) to Geo1(2).
                For b = 0 To VPos.Length - 1 Step 3
                    Geo1(TempIndex) = New Windows.Media.Media3D.Point3D(VPos(b), VPos(b + 1), VPos(b + 2))
                    TempIndex += 1
                Next
                'Now resolve sub geometries
                If GeometryArray(A) IsNot Nothing AndAlso GeometryArray(A).AL IsNot Nothing Then
                    ' Geometries never placed add no triangles; each placement matrix adds another
                    ' transformed copy.
                    For c = 0 To GeometryArray(A).AL.Count - 1
                        GeoRef = CType(GeometryArray(A).AL(c), Windows.Media.Media3D.Matrix3D)
                        ' Iterate through
                        For d = 0 To VIndex.Length - 1 Step 3
                            If STLTotal > STL.Length - 1 Then ReDim Preserve STL(STLTotal + 100000)
                            STL(STLTotal) = New STLData
                            ' Resolve based on the triangle construct
                            For ip = 0 To 2
                                STL(STLTotal).P(ip) = Windows.Media.Media3D.Point3D.Multiply(Geo1(VIndex(d + ip)), GeoRef)
                            Next

                            STLTotal += 1
                        Next
                    Next
                End If
            End If
        Next

        ' STL is trimmed to the triangle count, which leaves an empty array when none were
        ' emitted.
        ReDim Preserve STL(STLTotal - 1)

        ' Rounding the Single as Double clears its binary error: 0.01 stored as Single widens to
        ' about 0.0099999998 and rounds back to 0.01, so the cases can match. An MS left at 0
        ' falls to Case Else.
        Select Case Math.Round(MS, 4)
            Case 1.0
                ' A recognised scale passes its unit name, with CFG.WorkUnits, to ModifyUnits for
                ' the STL mesh.
                ModifyUnits("m", CFG.WorkUnits, MeshSource.STL)
            Case 0.01
                ModifyUnits("cm", CFG.WorkUnits, MeshSource.STL)
            Case 0.001
                ModifyUnits("mm", CFG.WorkUnits, MeshSource.STL)
            Case 0.0254
                ModifyUnits("in", CFG.WorkUnits, MeshSource.STL)
            Case 0.3048
                ModifyUnits("ft", CFG.WorkUnits, MeshSource.STL)
            ' An unrecognised scale only produces a warning; coordinates stay as read.
            Case Else
                ' Leave the scaling factor to one
                StatusUpdate(LANG.Translate("Unknown unit format detected in DAE file. Scaling may not be correct", "."), True)
        End Select

        ' After the status message, STLtoOBJ converts the STL array and its result is given to
        ' FindOBJBodies.
        StatusUpdate(" " & LANG.Translate("Done"), True)

        ' We now have an STLData structure
        Dim Groups As New ArrayList
        ' Convert the STL data to OBJ data structures
        Groups = STLtoOBJ(True)

        ' Look for threads and bodies
        FindOBJBodies(Groups)
    End Sub

End Class
