Option Compare Text
Option Explicit On
Option Infer Off


Imports System.IO
Imports System.Windows.Threading

Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports System.Math
Imports System.Array

Partial Public Class f

    Inherits System.Windows.Window

    ''' <summary>
    ''' Loads a Collada file from disk into the shared STL triangle array. A single pass over the
    ''' lines records scene nodes (matrix, parent ids, instanced nodes and geometries), geometries
    ''' (position array and triangle indices) and the unit scale. Afterwards parent and child links
    ''' are made two-way, world matrices are accumulated from the root's children down three more
    ''' levels, and every triangle of every geometry is emitted once per matrix that reaches it.
    ''' Units are then applied and the result passed on to STLtoOBJ and FindOBJBodies.
    ''' </summary>
    Private Sub LoadDAE(ByRef FileName As String)
        ' The reader is opened outside the Try, so a missing file throws before anything is
        ' parsed; once it is open, the Finally closes it even when a CInt or CDbl on malformed
        ' text throws out of the loop.
        Dim SR As New StreamReader(FileName)
        Dim s As String
        Dim a As String()
        Dim A1 As String()
        Dim DS() As Double
        Dim d As Double
        Dim DX As Point3D()
        Dim IX() As Integer
        Dim T As Integer
        Dim MI As Integer
        Dim VTX As Integer
        Dim Z2 As Double
        Dim I As Integer
        Dim J As Integer
        Dim K As Integer
        Dim MaxLen As Integer, tmpNum As Integer
        Dim M As Matrix3D

        'ArrayLists to store the DAE file contents
        Dim Obj(1000) As IntegerArrayList
        ' ObjID is the geometry number parsed from a geometry id and indexes Obj; each entry's AL
        ' first collects source id and float array pairs, then is reduced to the positions array
        ' followed by the triangle index array.
        Dim ObjID As Integer
        Dim FaceID As Integer
        Dim VertexID As Integer
        Dim VertexS As Integer
        Dim FaceS As Integer
        Dim MaxDataI As Integer
        Dim MaxData As Integer
        Dim MaxDataS As Integer
        ' Splitting on the quote puts the first attribute value at index 1, e.g. <geometry
        ' id="id5"> gives "id5" there.
        Dim SEP() As Char = {ControlChars.Quote}
        Dim _intlCommaDelimFile As Boolean
        Dim _fs As String

        'variables to specify units
        Dim conv As Single
        Dim munit As String
        Dim measure As Single

        'variables to locate vertices
        Dim Nodes() As DAENodes
        Dim MaxNode As Integer
        Dim MaxParent() As Integer
        Dim Parent As Integer

        'Vertices and mesh are in two nodes
        Dim matrices() As Matrix3D
        Dim NODE() As Integer
        Dim GeomID() As IntegerArrayList

        'Temporary variables for ArrayList Use
        Dim TempVertexArray As ArrayList
        Dim SearchID As Integer
        Dim TempItem As Object

        'variable for tokenvertexdata
        Dim tkVertexData As New ArrayList

        Dim aColor As String()

        'determine comma delimiter
        If Format(0.1F, "0.0") = "0.1" Then
            ' The current culture printed 0.1 as "0.1", so it uses a period, and float text is
            ' converted with any commas turned into periods.
            _intlCommaDelimFile = False
        Else
            ' Any other result means a comma culture, so periods in float_array text are swapped
            ' for commas before CDbl, which parses with the current culture.
            _intlCommaDelimFile = True
        End If
        StatusUpdate(LANG.Translate("Loading Collada File", "..."), False)
        MaxDataI = 0
        MaxDataS = 0
        MaxData = 0
        ' Nodes is indexed by the number in a node's id, not by order of appearance, and grows by
        ' 1000 slots whenever an index passes its end.
        ReDim Nodes(10)
        ' MaxNode is the nesting depth: -1 outside any node, 0 inside a top-level node.
        ' MaxParent(depth) holds the id number of the node open at that depth, so
        ' MaxParent(MaxNode - 1) is the enclosing node.
        MaxNode = -1
        ReDim MaxParent(4)
        ' VTX is the node that matrices and instance tags are attached to; starting at 0 sends
        ' anything seen before the first node id to the root slot Nodes(0).
        VTX = 0

        'build node list
        Try
        ' Lines are lowercased so that tag tests and id parsing see one case. Each section block
        ' consumes its lines up to its closing tag, and the remaining tests still run on the last
        ' line it read.
        Do While SR.EndOfStream = False
            s = SR.ReadLine.ToLower
            ' Scene nodes and library nodes share one parser, so a node defined in a library and
            ' instanced by the scene is stored the same way.
            If InStr(s, "<library_visual_scenes>", CompareMethod.Text) > 0 _
            OrElse InStr(s.ToLower, "<library_nodes>", CompareMethod.Text) > 0 Then
                Do Until InStr(s, "</library_visual_scenes>", CompareMethod.Text) > 0 _
                OrElse InStr(s.ToLower, "</library_nodes", CompareMethod.Text) > 0
                    s = SR.ReadLine.ToLower
                    If InStr(s, "<matrix", CompareMethod.Text) > 0 Then
                        ' Splitting on angle brackets gives, for an indented "<matrix>1 0 ...
                        ' </matrix>", whitespace, "matrix", the numbers, "/matrix"; without
                        ' indentation the numbers sit at index 1, which the test below tells
                        ' apart.
                        a = s.Split({">"c, "<"c}, StringSplitOptions.RemoveEmptyEntries)
                        If a(1) = "matrix" Then
                            a = a(2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                        Else
                            a = a(1).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                        End If
                        If VTX > Nodes.Length - 1 Then
                            ReDim Preserve Nodes(VTX + 1000)
                        End If
                        If Nodes(VTX) Is Nothing Then
                            Nodes(VTX) = New DAENodes
                        End If
                        ' Collada writes the matrix row by row with the translation in the fourth
                        ' column; reading a(0), a(4), a(8), a(12) as the first row transposes it,
                        ' so a(3), a(7), a(11) become OffsetX, OffsetY, OffsetZ, as
                        ' Point3D.Multiply(point, matrix) expects in WPF's row-vector order.
                        Nodes(VTX).Matrix = New Matrix3D(CDbl(a(0)), CDbl(a(4)), CDbl(a(8)), CDbl(a(12)),
                                                         CDbl(a(1)), CDbl(a(5)), CDbl(a(9)), CDbl(a(13)),
                                                         CDbl(a(2)), CDbl(a(6)), CDbl(a(10)), CDbl(a(14)),
                                                         CDbl(a(3)), CDbl(a(7)), CDbl(a(11)), CDbl(a(15)))
                        ' A matrix inside a nested node records the enclosing node as a parent:
                        ' with node id0 at depth 0 and node id3 inside it, MaxParent(0) is 0, so
                        ' Nodes(3).RefBy gets 0. Top-level nodes get no RefBy here.
                        If Nodes(VTX).RefBy Is Nothing AndAlso MaxNode > 0 Then
                            Nodes(VTX).RefBy = New ArrayList
                        End If
                        If MaxNode > 0 Then Nodes(VTX).RefBy.Add(MaxParent(MaxNode - 1))
                    ElseIf InStr(s, "<instance_node", CompareMethod.Text) > 0 Then
                        ' For url="#id7" the quoted value is "#id7", stored as node 7 in the
                        ' current node's instanceNode list.
                        a = s.Split({ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)
                        If VTX > Nodes.Length - 1 Then
                            'resize generic array
                            ReDim Preserve Nodes(VTX + 1000)
                        End If
                        If Nodes(VTX) Is Nothing Then
                            'Create new instance of nodes object
                            Nodes(VTX) = New DAENodes
                        End If
                        If Nodes(VTX).instanceNode Is Nothing Then
                            Nodes(VTX).instanceNode = New ArrayList
                        End If
                        'add nodes that this instances
                        Nodes(VTX).instanceNode.Add(CInt(a(1).Replace("#id", "")))
                    ElseIf InStr(s, "<instance_geom", CompareMethod.Text) > 0 Then
                        ' This also matches instance_geometry; url="#id5" adds geometry 5 to the
                        ' current node, which later receives one copy of that geometry per
                        ' placement.
                        a = s.Split({ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)
                        If VTX > Nodes.Length - 1 Then
                            'resize generic array
                            ReDim Preserve Nodes(VTX + 1000)
                        End If
                        If Nodes(VTX) Is Nothing Then
                            'Create new instance of nodes object
                            Nodes(VTX) = New DAENodes
                        End If
                        If Nodes(VTX).instanceGeom Is Nothing Then
                            Nodes(VTX).instanceGeom = New ArrayList
                        End If
                        'add geometry that this instances
                        Nodes(VTX).instanceGeom.Add(CInt(a(1).Replace("#id", "")))
                    ElseIf InStr(s, "<node", CompareMethod.Text) > 0 Then
                        'the matrix is the id of this node
                        MaxNode += 1
                        ' Only an id attribute moves VTX; a node without one keeps the previous
                        ' node as target and leaves MaxParent at this depth unchanged, though its
                        ' depth is still counted.
                        a = s.Split(ControlChars.Quote)
                        If InStr(s, "id=" & ControlChars.Quote, CompareMethod.Text) > 0 Then
                            ' The id must be "id" followed by digits, e.g. "id3" gives node 3;
                            ' other text makes CInt throw, which leaves the method through the
                            ' Finally.
                            VTX = CInt(a(1).Replace("id", ""))
                            'extract the parent matrix from the matrix data
                            If MaxNode > MaxParent.Length - 1 Then ReDim Preserve MaxParent(MaxNode + 4)
                            MaxParent(MaxNode) = VTX
                        End If
                    ElseIf InStr(s, "</node", CompareMethod.Text) > 0 Then
                        ' Closing a node pops one level, so the next matrix is credited to the
                        ' right parent.
                        MaxNode -= 1
                    End If
                Loop
            End If
            ' Geometry lines are read without lowercasing, so each test lowercases its own copy;
            ' this block also stops at end of stream.
            If InStr(s.ToLower, "<library_geometries>", CompareMethod.Text) > 0 Then
                Do Until InStr(s.ToLower, "</library_geometries>", CompareMethod.Text) > 0 _
                OrElse SR.EndOfStream = True
                    s = SR.ReadLine
                    If InStr(s.ToLower, "<geometry id=", CompareMethod.Text) > 0 Then
                        a = s.ToLower.Split(SEP)
                        ' "id5" parses directly to 5. Otherwise each suffix starting at positions
                        ' 1 to length−2 is tried and the first integer wins: for "mesh123" the
                        ' suffix "123" at position 5 gives 123. If none parses, the running count
                        ' MaxDataI supplies a number.
                        If Not Integer.TryParse(a(1).Replace("id", ""), ObjID) Then
                            ObjID = -1
                            a(1).Replace("id", "")
                            For T = 1 To a(1).Length - 2
                                If Integer.TryParse(Mid(a(1), T), tmpNum) Then
                                    ObjID = tmpNum
                                    Exit For
                                End If
                            Next
                            If ObjID = -1 Then
                                ObjID = MaxDataI
                                MaxDataI += 1
                            End If
                        End If
                        ' Obj grows by 1000 beyond the id so large, sparse ids fit.
                        If ObjID > Obj.Length - 1 Then
                            ReDim Preserve Obj(ObjID + 1000)
                        End If
                        ' A fresh record is made for each geometry element, replacing any earlier
                        ' one with the same number.
                        Obj(ObjID) = New IntegerArrayList
                        ' This loop starts on the geometry line itself and handles each following
                        ' line until </geometry>; the inner blocks may read further lines
                        ' themselves.
                        Do
                            ' The tests below are separate Ifs, so one line can carry a source and
                            ' its float_array together.
                            If InStr(s.ToLower, "<source", CompareMethod.Text) > 0 Then
                                ' Splitting on the quote and on '-' isolates the id prefix:
                                ' <source id="id6-positions"> gives "id6" at index 1, so source 6.
                                a = s.ToLower.Split(SEP(0), "-")
                                If Not Integer.TryParse(a(1).Replace("id", ""), VertexID) Then
                                    VertexID = -1
                                    a(1).Replace("id", "")
                                    For T = 1 To a(1).Length - 2
                                        If Integer.TryParse(Mid(a(1), T), tmpNum) Then
                                            VertexID = tmpNum
                                            Exit For
                                        End If
                                    Next
                                    If VertexID = -1 Then
                                        VertexID = MaxDataS
                                        MaxDataS += 1
                                    End If
                                End If
                                ' The id is stored now and its float array next, leaving AL as
                                ' alternating id and Double() pairs that the vertices step
                                ' searches.
                                Obj(ObjID).AL.Add(VertexID)
                            End If
                            If InStr(s.ToLower, "<float_array", CompareMethod.Text) > 0 Then
                                ' The number text is the longest piece with more than one
                                ' non-space character that is not a float_array tag: for
                                ' <float_array id="id6-array" count="6">0 0 0 1 0 0</float_array>
                                ' that is "0 0 0 1 0 0", while both tag pieces contain
                                ' "float_array".
                                a = s.ToLower.Split({">"c, "<"c}, StringSplitOptions.RemoveEmptyEntries)
                                MaxLen = 0
                                For VertexID = 0 To a.Length - 1
                                    If Len(a(VertexID).Replace(" ", "")) > 1 And a(VertexID).Length > MaxLen AndAlso InStr(a(VertexID), "float_array", CompareMethod.Text) = 0 Then
                                        MaxLen = a(VertexID).Length
                                        K = VertexID
                                    End If
                                Next
                                a = a(K).Split(" ")
                                ReDim DS(a.Length - 1)
                                For I = 0 To DS.Length - 1
                                    ' Chr(46) is the period and Chr(44) the comma; the separator
                                    ' is swapped to the culture's, so "1.5" becomes "1,5" under a
                                    ' comma culture and CDbl reads 1.5 either way.
                                    If _intlCommaDelimFile Then
                                        DS(I) = CDbl(a(I).Replace(Chr(46), Chr(44)))
                                    Else
                                        DS(I) = CDbl(a(I).Replace(Chr(44), Chr(46)))
                                    End If
                                Next
                                Obj(ObjID).AL.Add(DS)
                            End If
                            If InStr(s.ToLower, "<vertices", CompareMethod.Text) > 0 Then
                                'Vertices for any object is indexed
                                Do
                                    s = SR.ReadLine
                                    ' The POSITION input names the source holding the coordinates:
                                    ' source="#id6-positions" split on quote and '-' gives "#id6"
                                    ' at index 3, so FaceID 6.
                                    If InStr(s.ToUpper, "POSITION", CompareMethod.Text) > 0 Then
                                        a = s.ToLower.Split(SEP(0), "-")
                                        a(3) = a(3).Replace("#id", "")
                                        'parse the vertices in the geometery array
                                        If Integer.TryParse(a(3), FaceID) Then
                                            Exit Do
                                        Else
                                            FaceID = -1
                                            ' Same suffix search as for geometry ids; when it
                                            ' fails, MaxData supplies a running number kept apart
                                            ' from the source counter.
                                            For T = 1 To a(3).Length - 2
                                                If Integer.TryParse(Mid(a(3), T), tmpNum) Then
                                                    FaceID = tmpNum
                                                    Exit For
                                                End If
                                            Next
                                            If FaceID <> -1 Then Exit Do
                                            FaceID = MaxData
                                            MaxData += 1
                                        End If
                                        ' Reading stops at the first POSITION input whether or not
                                        ' an id parsed; otherwise it stops at </vertices>.
                                        Exit Do
                                    End If
                                Loop Until InStr(s.ToLower, "</vertices", CompareMethod.Text) > 0
                                ' TempVertexArray is the same list as Obj(ObjID).AL, so clearing
                                ' it and adding DS leaves the geometry holding only its position
                                ' array at AL(0); the triangle indices added next become AL(1),
                                ' which the final conversion reads. With no matching source, DS
                                ' stays an empty array.
                                TempVertexArray = Obj(ObjID).AL
                                DS = New Double() {}
                                For I = 0 To TempVertexArray.Count - 1 Step 2
                                    If CInt(TempVertexArray.Item(I)) = FaceID Then
                                        DS = CType(TempVertexArray.Item(I + 1), Double())
                                        Exit For
                                    End If
                                Next
                                TempVertexArray.Clear()
                                TempVertexArray.Add(DS)
                                ' Only the local reference is dropped; Obj still holds the list.
                                TempVertexArray = Nothing
                            End If
                            If InStr(s.ToLower, "<triangles", CompareMethod.Text) > 0 Then
                                'Faces are not indexed
                                a = s.Split(SEP)
                                ' <triangles count="2" ...> split on quotes gives "2" at index 1,
                                ' so IX gets 6 slots, three vertex indices per triangle.
                                ReDim IX(CInt(a(1)) * 3 - 1)
                                ' Pairs of semantic name and offset are gathered from each input
                                ' line until the <p> line; for <input offset="1" semantic="NORMAL"
                                ' .../> index 1 is "1" and index 3 is "normal", so offset must
                                ' precede semantic.
                                tkVertexData.Clear()
                                Do
                                    If InStr(s.ToLower, "<input offset", CompareMethod.Text) > 0 Then
                                        a = s.ToLower.Split(SEP)
                                        tkVertexData.Add(a(3))
                                        tkVertexData.Add(CInt(a(1)))
                                    End If
                                    ' The loop ends with s holding the <p> line.
                                    s = SR.ReadLine
                                Loop Until InStr(s.ToLower, "<p>", CompareMethod.Text) > 0
                                ' The largest offset plus one is the count of integers per
                                ' triangle corner in <p>: offsets 0 for VERTEX and 1 for NORMAL
                                ' give FaceS 1, a stride of 2.
                                FaceS = 0
                                For I = 1 To tkVertexData.Count - 1 Step 2
                                    If CInt(tkVertexData.Item(I)) > FaceS Then
                                        FaceS = CInt(tkVertexData.Item(I))
                                    End If
                                Next
                                ' VertexS is the VERTEX input's offset, 0 when none is listed.
                                VertexS = 0
                                For I = 0 To tkVertexData.Count - 1 Step 2
                                    If CStr(tkVertexData.Item(I)).ToLower = "vertex" Then
                                        VertexS = CInt(tkVertexData.Item(I + 1))
                                        Exit For
                                    End If
                                Next
                                ' An indented "<p>0 0 1 1 2 2</p>" splits to whitespace, "p",
                                ' numbers, "/p"; unindented, the numbers sit at index 1. The whole
                                ' list is expected on this one line.
                                a = s.ToLower.Split({">"c, "<"c}, StringSplitOptions.RemoveEmptyEntries)
                                If Len(a(0).Replace(" ", "")) = 0 Then
                                    a = a(2).Split(" ")
                                Else
                                    a = a(1).Split(" ")
                                End If
                                J = 0
                                ' Every stride-th number from the VERTEX offset is a position
                                ' index: "0 0 1 1 2 2" with stride 2 and offset 0 yields 0, 1, 2.
                                For I = VertexS To a.Length - 1 Step FaceS + 1
                                    IX(J) = CInt(a(I))
                                    J += 1
                                Next
                                Obj(ObjID).AL.Add(IX)
                            End If
                            s = SR.ReadLine
                        Loop Until InStr(s.ToLower, "</geometry", CompareMethod.Text) > 0

                    End If
                Loop
            End If

            ' For <unit meter="0.0254" name="inch"/>, splitting on '=' and the quote without
            ' empties puts "0.0254" at index 1.
            If InStr(s.ToLower, "<unit meter=", CompareMethod.Text) > 0 Then
                'get the unit definitons
                Dim sSep() As Char
                sSep = {"=", ControlChars.Quote}
                Dim sUnits() As String = s.Split(sSep, StringSplitOptions.RemoveEmptyEntries)
                ' The class field _intlCommaDelim picks this branch; when set, the period becomes
                ' a comma before Single.TryParse reads the value in the current culture.
                If _intlCommaDelim Then
                    ' An unreadable value falls back to 1, meaning metres; a readable one is
                    ' rounded to four places.
                    If Not Single.TryParse(sUnits(1).Replace(".", ","), conv) Then
                        conv = 1.0F
                    Else
                        conv = CType(Math.Round(conv, 4), Single)
                    End If
                Else
                    If Not Single.TryParse(sUnits(1), conv) Then
                        conv = 1.0F
                    Else
                        conv = CType(Math.Round(conv, 4), Single)
                    End If
                End If

            End If

        Loop


        Finally
            SR.Close()
        End Try
        ' The root slot is created even when the file put nothing there, so the Nodes(0) reads
        ' below never meet Nothing.
        If Nodes(0) Is Nothing Then Nodes(0) = New DAENodes
        Dim N2 As Integer
        Dim N3 As Integer
        Dim N4 As Integer
        Dim T2 As Integer

        'search for embedded nodes
        For N2 = 0 To Nodes.Length - 1
            ' First link pass: every node that instances another is added once to that node's
            ' RefBy list, so instancing counts as parenthood just as nesting did during parsing.
            If Nodes(N2) IsNot Nothing Then
                If Nodes(N2).instanceNode IsNot Nothing Then
                    For N3 = 0 To Nodes(N2).instanceNode.Count - 1
                        Parent = CInt(Nodes(N2).instanceNode.Item(N3))
                        If Nodes(Parent).RefBy Is Nothing Then
                            Nodes(Parent).RefBy = New ArrayList
                        End If
                        If Not Nodes(Parent).RefBy.Contains(N2) Then
                            Nodes(Parent).RefBy.Add(N2)
                        End If
                    Next
                End If
            End If
        Next

        'search for instance nodes, deepest node has no parent, then go up the tree
        For N2 = 0 To Nodes.Length - 1
            ' Second pass turns each RefBy parent back into a child entry: node 3 nested under the
            ' root gets 3 added to Nodes(0).instanceNode, so the walk below only follows
            ' instanceNode. Contains keeps both passes from adding an entry twice.
            If Nodes(N2) IsNot Nothing Then
                If Nodes(N2).RefBy IsNot Nothing Then
                    For N3 = 0 To Nodes(N2).RefBy.Count - 1
                        Parent = CInt(Nodes(N2).RefBy.Item(N3))
                        If Nodes(Parent).instanceNode Is Nothing Then
                            Nodes(Parent).instanceNode = New ArrayList
                        End If
                        If Not Nodes(Parent).instanceNode.Contains(N2) Then
                            Nodes(Parent).instanceNode.Add(N2)
                        End If
                    Next
                End If
            End If
        Next

        Dim identity As Matrix3D = Matrix3D.Identity

        ' Slot k of matrices and NODE holds the accumulated transform and node at depth k below
        ' the root; with four slots, nodes deeper than that are not visited.
        ReDim matrices(3)
        ReDim NODE(3)
        matrices(0) = Matrix3D.Identity
        ' GeomID, indexed by geometry number, collects one world matrix per placement reached; a
        ' geometry placed twice gets two matrices and its triangles are emitted twice.
        ReDim GeomID(1000)
        'First pass, all geometries referenced by root
        If Nodes(0).instanceGeom IsNot Nothing Then
        ' Geometry instanced on the root itself uses the root matrix unchanged.
        For N2 = 0 To Nodes(0).instanceGeom.Count - 1
            VTX = CInt(Nodes(0).instanceGeom.Item(N2))
            If VTX > GeomID.Length - 1 Then ReDim Preserve GeomID(VTX + 1000)
            If GeomID(VTX) Is Nothing Then GeomID(VTX) = New IntegerArrayList
            If GeomID(VTX).AL Is Nothing Then GeomID(VTX).AL = New ArrayList
            GeomID(VTX).AL.Add(Nodes(0).Matrix)
        Next
        End If
        'second pass, assign each node and it's children, geometries
        For N2 = 1 To Nodes.Length - 1
            ' A chain starts only at nodes whose first listed parent is the root; nodes whose
            ' first parent is another node are reached through that parent's instanceNode list
            ' instead.
            If Nodes(N2) IsNot Nothing AndAlso Nodes(N2).RefBy IsNot Nothing _
            AndAlso CInt(Nodes(N2).RefBy.Item(0)) = 0 Then
                'well, this matches the ugly code,  but with the loops is a mess to debug.
                NODE(0) = N2
                ' Node matrix times root matrix applies the node's transform first under
                ' Point3D.Multiply: translating by (1,0,0) and then a root scale of 2 moves the
                ' origin to (2,0,0).
                matrices(0) = Matrix3D.Multiply(Nodes(NODE(0)).Matrix, Nodes(0).Matrix)
                If Nodes(N2) IsNot Nothing AndAlso Nodes(N2).instanceGeom IsNot Nothing Then
                    'Set this to the same as the root
                    For N3 = 0 To Nodes(N2).instanceGeom.Count - 1
                        VTX = CInt(Nodes(N2).instanceGeom.Item(N3))
                        If VTX > GeomID.Length - 1 Then ReDim Preserve GeomID(VTX + 1000)
                        If GeomID(VTX) Is Nothing Then GeomID(VTX) = New IntegerArrayList
                        GeomID(VTX).AL.Add(matrices(0))
                    Next
                End If
                'close enough, now checks nodes' instances.. because someone somewhere somehow seems to think this is okay...
                If Nodes(N2) IsNot Nothing AndAlso Nodes(N2).instanceNode IsNot Nothing Then
                    For N3 = 0 To Nodes(N2).instanceNode.Count - 1
                        NODE(1) = CInt(Nodes(N2).instanceNode.Item(N3))
                        ' Each deeper level puts the child's matrix in front of the accumulated
                        ' one, in the same order as above.
                        matrices(1) = Matrix3D.Multiply(Nodes(NODE(1)).Matrix, matrices(0))
                        If Nodes(NODE(1)) IsNot Nothing AndAlso Nodes(NODE(1)).instanceGeom IsNot Nothing Then
                            For K = 0 To Nodes(NODE(1)).instanceGeom.Count - 1
                                VTX = CInt(Nodes(NODE(1)).instanceGeom.Item(K))
                                If VTX > GeomID.Length - 1 Then ReDim Preserve GeomID(VTX + 1000)
                                If GeomID(VTX) Is Nothing Then GeomID(VTX) = New IntegerArrayList
                                GeomID(VTX).AL.Add(matrices(1))
                            Next
                        End If
                        'LEVEL2
                        If Nodes(NODE(1)) IsNot Nothing AndAlso Nodes(NODE(1)).instanceNode IsNot Nothing Then
                            For T = 0 To Nodes(NODE(1)).instanceNode.Count - 1
                                NODE(2) = CInt(Nodes(NODE(1)).instanceNode.Item(T))
                                ' Second level below a root child, accumulated and recorded the
                                ' same way.
                                matrices(2) = Matrix3D.Multiply(Nodes(NODE(2)).Matrix, matrices(1))

                                'objects
                                If Nodes(NODE(2)) IsNot Nothing AndAlso Nodes(NODE(2)).instanceGeom IsNot Nothing Then
                                    For K = 0 To Nodes(NODE(2)).instanceGeom.Count - 1
                                        VTX = CInt(Nodes(NODE(2)).instanceGeom.Item(K))
                                        If VTX > GeomID.Length - 1 Then ReDim Preserve GeomID(VTX + 1000)
                                        If GeomID(VTX) Is Nothing Then GeomID(VTX) = New IntegerArrayList
                                        GeomID(VTX).AL.Add(matrices(2))
                                    Next
                                End If

                                'LEVEL3
                                If Nodes(NODE(2)) IsNot Nothing AndAlso Nodes(NODE(2)).instanceNode IsNot Nothing Then
                                    For T2 = 0 To Nodes(NODE(2)).instanceNode.Count - 1
                                        NODE(3) = CInt(Nodes(NODE(2)).instanceNode.Item(T2))
                                        ' Third level; its instanceNode lists are not followed any
                                        ' further.
                                        matrices(3) = Matrix3D.Multiply(Nodes(NODE(3)).Matrix, matrices(2))

                                        If Nodes(NODE(3)) IsNot Nothing AndAlso Nodes(NODE(3)).instanceGeom IsNot Nothing Then
                                            For K = 0 To Nodes(NODE(3)).instanceGeom.Count - 1
                                                VTX = CInt(Nodes(NODE(3)).instanceGeom.Item(K))
                                                If VTX > GeomID.Length - 1 Then ReDim Preserve GeomID(VTX + 1000)
                                                If GeomID(VTX) Is Nothing Then GeomID(VTX) = New IntegerArrayList
                                                GeomID(VTX).AL.Add(matrices(3))
                                            Next
                                        End If

                                    Next
                                End If

                            Next
                        End If
                    Next
                End If
            End If
        Next

        'Convert each object to a point3d array and assign to stl array
        Dim F2 As Integer
        ' STL is the class-level triangle array, restarted with 100000 slots and grown by another
        ' 100000 whenever it fills.
        ReDim STL(100000)
        ' FaceID now counts emitted triangles; after the loop STL is trimmed to that count, which
        ' gives an empty array when nothing was emitted.
        FaceID = 0
        For ObjID = 0 To Obj.Length - 1
            ' A geometry is usable only with both entries: positions at AL(0) and indices at
            ' AL(1).
            If Not Obj(ObjID) Is Nothing AndAlso Not Obj(ObjID).AL Is Nothing AndAlso Obj(ObjID).AL.Count >= 2 Then
                DS = CType(Obj(ObjID).AL.Item(0), Double())
                IX = CType(Obj(ObjID).AL.Item(1), Integer())
                ' Every three doubles form one point: 9 values make DX(0) to DX(2).
                ReDim DX(DS.Length \ 3 - 1)
                J = 0
                For I = 0 To DS.Length - 1 Step 3
                    DX(J) = New Point3D(DS(I), DS(I + 1), DS(I + 2))
                    J += 1
                Next

                'assign vertices to an stl array item
                If ObjID <= GeomID.Length - 1 AndAlso GeomID(ObjID) IsNot Nothing AndAlso GeomID(ObjID).AL IsNot Nothing Then
                    For MI = 0 To GeomID(ObjID).AL.Count - 1
                        M = CType(GeomID(ObjID).AL.Item(MI), Matrix3D)
                        ' Each index triple is one triangle, transformed by the placement matrix;
                        ' the whole index list repeats for every matrix in GeomID.
                        For J = 0 To IX.Length - 1 Step 3
                            If FaceID > STL.Length - 1 Then ReDim Preserve STL(FaceID + 100000)
                            STL(FaceID) = New STLData
                            For F2 = 0 To 2
                                STL(FaceID).P(F2) = Point3D.Multiply(DX(IX(J + F2)), M)
                            Next
                            FaceID += 1
                        Next
                    Next
                End If

            End If
        Next

        'Now that we have an STL List, sort by file format
        ReDim Preserve STL(FaceID - 1)
        ' conv stays 0 without a unit element, which matches no case below. Rounding again as
        ' Double clears the Single's binary error: 0.01F widens to about 0.0099999998, which
        ' rounds back to 0.01, so the equality tests can match.
        Dim MU As Double = Math.Round(conv, 4)
        If MU = 1.0F Then
            ' Each recognised scale passes its unit name, with the configured work units, to
            ' ModifyUnits for the STL mesh.
            ModifyUnits("m", CFG.WorkUnits, MeshSource.STL)
        ElseIf MU = 0.01 Then
            ModifyUnits("cm", CFG.WorkUnits, MeshSource.STL)
        ElseIf MU = 0.001 Then
            ModifyUnits("mm", CFG.WorkUnits, MeshSource.STL)
        ElseIf MU = 0.0254 Then
            ModifyUnits("in", CFG.WorkUnits, MeshSource.STL)
        ElseIf MU = 12 * 0.0254 Then
            ModifyUnits("ft", CFG.WorkUnits, MeshSource.STL)
        Else
            ' An unrecognised scale only reports a warning; coordinates are left as read.
            StatusUpdate(LANG.Translate("Unknown unit format detected in DAE file. Scaling may not be correct", "."), True)
        End If
        StatusUpdate(" " & LANG.Translate("Done"), True)

        Dim OBJData As New ArrayList
        ' The finished STL array is the input here, and STLtoOBJ's returned list goes straight to
        ' FindOBJBodies.
        OBJData = STLtoOBJ(True)
        'After post processing, segment into objectList
        FindOBJBodies(OBJData)
    End Sub

End Class
