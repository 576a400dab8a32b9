Option Compare Text

Imports System.Windows.Media.Media3D
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Loads COLLADA Version 1.4.1 models with the ".dae" extension using tags from that version.
    ''' 1 - The Unit Meter tag does not define the relationship between model units and inches or feet.
    ''' 2 - Transformations in the visual scene library are limited to a single matrix instead of 
    '''     rotations, translations, and scaling
    ''' 3 - Deals with only the Triangles Tag, not Trifans or Tristrips
    ''' 5 - Only loads mesh data from the NODE information in the LIBRARY_NODES and the INSTANCE_GEOMETRY and
    '''     INSTANCE_NODES tags. Does not look at NODE information in the VISUAL SCENE library
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <remarks></remarks>
    Private Sub LoadDAE_PREV(ByRef FileName As String)
        ' The reader is opened before the Try, so the Finally that ends the parsing loop closes it
        ' whether the loop finishes or throws on malformed content.
        Dim SR As New StreamReader(FileName)
        Dim Line As String
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim t() As String
        ' Splitting on the double quote alone puts attribute values at odd indexes: for <node
        ' id="id12" name="a"> the pieces are "<node id=", "id12", " name=", "a", ">", so index 1
        ' holds the first value and index 3 the second.
        Dim sp() As Char = {CChar(ControlChars.Quote)}
        ' Breaking on quotes, spaces and angle brackets as well leaves only the number tokens from
        ' a line of matrix values, with empty pieces dropped.
        Dim SplitChar() As Char = {CChar(ControlChars.Quote), CChar(" "), CType(">", Char), CType("<", Char)}
        Dim cNormCheck As New ArrayList
        Dim Units As Single
        Dim SplitList() As Char
        Dim Matrix() As Double
        Dim Valid As Boolean
        ' Node, geometry and instance data are kept in arrays indexed directly by the number left
        ' after stripping "id" from each id, so "id42" goes to slot 42. Each slot's AL list is
        ' created on first use, and an array is grown by ReDim Preserve when a larger number
        ' appears. A negative or non-numeric id makes CInt or the index throw.
        Dim NodeGeom(1000) As modMeshClasses.IntegerArrayList
        Dim CurNode As Integer
        Dim CurGeom As Integer
        Dim Nodes(1000) As modMeshClasses.IntegerArrayList
        Dim NewNodes(1000) As modMeshClasses.IntegerArrayList
        Dim Geom(1000) As modMeshClasses.IntegerArrayList
        Dim CurID As Integer
        Dim ID As Integer
        Dim OffsetID As Integer
        Dim rNodes() As Integer
        Dim AL2 As ArrayList
        Dim Offsets() As Double
        Dim Offset As New ArrayList
        Dim OffsetV As Integer
        Dim OffsetIndex As Integer
        Dim GeomMatrix() As Double
        Dim Matrix3DD As Matrix3D
        Dim PV3D() As Point3D
        ' The row-major 4x4 identity substitutes for a matrix that fails to parse and for an
        ' instanced node that has no matrix.
        Dim IMatrix() As Double = {1, 0, 0, 0, _
                                                 0, 1, 0, 0, _
                                                 0, 0, 1, 0, _
                                                 0, 0, 0, 1}
        Dim RoundD As Double = 0.0
        Dim RoundInputDecimals As Double
        Dim B() As Integer
        Dim Indexes() As Integer
        Dim StatFix As Boolean
        'Need to test for Rounding bug fix:
        If Format(0.1F, "0.0") = "0.1" Then StatFix = False Else StatFix = True
        RoundInputDecimals = CFG.RoundInputDecimals
        StatusUpdate(LANG.Translate("Loading Collada File", "..."), False)
        Try
        ' Each line is tested against every section opening in turn. A section handler consumes
        ' lines up to its closing tag and leaves that line in Line, so the later tests in the same
        ' pass see it before the next read.
        Do Until SR.EndOfStream
            Line = SR.ReadLine
            'Read Scene Geometry Instances
            If InStr(Line.ToLower, "<library_visual_scenes>", CompareMethod.Text) > 0 Then
                ' Inside the visual scene library each node opening starts or extends a record in
                ' Nodes, keyed by its ID, that holds a transform matrix followed by the IDs of the
                ' nodes it instances.
                Do Until InStr(Line.ToLower, "</library_visual_scenes>", CompareMethod.Text) > 0
                    'NOTE: Instance Nodes and Geometry are stored in the Nodes and Geom Variables based on their ID #
                    If InStr(Line.ToLower, "<node id=", CompareMethod.Text) > 0 Then
                        ' t(1) is the id value. Replace removes every "id" substring, so "id7"
                        ' becomes 7, and CInt throws if anything non-numeric is left.
                        t = Line.ToLower.Split(sp)
                        CurNode = CInt(t(1).Replace("id", ""))
                        ' This inner loop reads before testing, so the node's opening line is not
                        ' checked again. It stops at a closing node tag or at the next node
                        ' opening, which the outer loop then handles without reading past it.
                        Do
                            Line = SR.ReadLine
                            If InStr(Line.ToLower, "<matrix>", CompareMethod.Text) > 0 Then
                                Line = Line.ToLower.Replace("<matrix>", "") 'Needed if the  <matrix> tag is on the same line
                                Line = Line.ToLower.Replace("</matrix>", "") 'Needed if the  <matrix> tag is on the same line
                                ' Stripping the tags first keeps numbers that share a line with
                                ' <matrix> and </matrix> from being glued to the tag text.
                                t = Line.Split(SplitChar, StringSplitOptions.RemoveEmptyEntries)
                                'DO NOT USE SINGLE HERE. SINGLES DO NOT HAVE ENOUGH RESOLUTION. YOUR MESH WILL BE DISTORTED!!!
                                ReDim Matrix(t.Length - 1)
                                ' Every token must parse as a Double. The first failure stops the
                                ' loop and the whole matrix falls back to the identity. A line
                                ' with fewer than 16 numbers yields a shorter array.
                                For i = 0 To t.Length - 1
                                    Valid = Double.TryParse(t(i), Matrix(i))
                                    If Not Valid Then Exit For
                                Next
                                ' Matrix becomes the IMatrix array itself rather than a copy, so
                                ' this entry follows any later in-place change to IMatrix.
                                If Not Valid Then Matrix = IMatrix
                                If CurNode > Nodes.Length - 1 Then ReDim Preserve Nodes(CurNode + 1000)
                                If Nodes(CurNode).AL Is Nothing Then Nodes(CurNode).AL = New ArrayList
                                Nodes(CurNode).AL.Add(Matrix)
                            ElseIf InStr(Line.ToLower, "<instance_node url=", CompareMethod.Text) > 0 Then
                                t = Line.ToLower.Split(sp)
                                ' url="#id3" becomes "3" once "#id" is removed.
                                t(1) = t(1).Replace("#id", "")
                                If CurNode > Nodes.Length - 1 Then ReDim Preserve Nodes(CurNode + 1000)
                                ' A node that instances another node before any matrix first gets
                                ' a cloned identity. This keeps its list in matrix-then-IDs order
                                ' for the instance pass after parsing.
                                If Nodes(CurNode).AL Is Nothing Then
                                    Nodes(CurNode).AL = New ArrayList
                                    Nodes(CurNode).AL.Add(CType(IMatrix.Clone(), Double()))
                                End If
                                ' Instanced node IDs are appended after the matrix, so several
                                ' instance lines add several IDs in a row.
                                Nodes(CurNode).AL.Add(CInt(t(1)))
                            End If
                        Loop Until InStr(Line.ToLower, "/node", CompareMethod.Text) > 0 Or InStr(Line.ToLower, "<node id=", CompareMethod.Text) > 0
                    End If
                    ' The next line is read only when the current line is not a node opening. A
                    ' node opening that ended the inner loop must be handled by the next
                    ' iteration.
                    If InStr(Line.ToLower, "<node id=", CompareMethod.Text) = 0 Then Line = SR.ReadLine
                Loop
            End If
            'Read Node Geometry instances
            If InStr(Line.ToLower, "<library_nodes>", CompareMethod.Text) > 0 Then
                Do Until InStr(Line.ToLower, "</library_nodes>", CompareMethod.Text) > 0
                    'NOTE: Instance Nodes and Geometry are stored in the Nodes and Geom Variables based on their ID #
                    If InStr(Line.ToLower, "<node id", CompareMethod.Text) > 0 Then
                        t = Line.ToLower.Split(sp)
                        t(1) = t(1).Replace("id", "")
                        CurNode = CInt(t(1))
                        If CurNode > NodeGeom.Length - 1 Then ReDim Preserve NodeGeom(CurNode + 1000)
                        If NodeGeom(CurNode).AL Is Nothing Then NodeGeom(CurNode).AL = New ArrayList
                        ' Unlike the scene loop, this one tests the current line before reading,
                        ' so the node's opening line itself passes through the checks below.
                        Do
                            If InStr(Line.ToLower, "<instance_geometry url=", CompareMethod.Text) > 0 Then
                                t = Line.ToLower.Split(sp)
                                ' A geometry URL such as "#id5" yields geometry ID 5.
                                t(1) = t(1).Replace("#id", "")
                                NodeGeom(CurNode).AL.Add(CInt(t(1)))
                            End If
                            If InStr(Line.ToLower, "<matrix>", CompareMethod.Text) > 0 Then
                                Line = Line.ToLower.Replace("<matrix>", "") 'Needed if the  <matrix> tag is on the same line
                                Line = Line.ToLower.Replace("</matrix>", "") 'Needed if the  <matrix> tag is on the same line
                                t = Line.Split(SplitChar, StringSplitOptions.RemoveEmptyEntries)
                                'DO NOT USE SINGLE HERE. SINGLES DO NOT HAVE ENOUGH RESOLUTION. YOUR MESH WILL BE DISTORTED!!!
                                ReDim Matrix(t.Length - 1)
                                For i = 0 To t.Length - 1
                                    Valid = Double.TryParse(t(i), Matrix(i))
                                    If Not Valid Then Exit For
                                Next
                                If Not Valid Then Matrix = IMatrix
                                If CurNode > Nodes.Length - 1 Then ReDim Preserve Nodes(CurNode + 1000)
                                If Nodes(CurNode).AL Is Nothing Then Nodes(CurNode).AL = New ArrayList
                                ' The matrix and then CurNode are written to the slot chosen by
                                ' CurGeom, which was set on the node's opening line.
                                Nodes(CurGeom).AL.Add(Matrix)
                                Nodes(CurGeom).AL.Add(CurNode)
                            ElseIf InStr(Line.ToLower, "<instance_node url=", CompareMethod.Text) > 0 Then
                                t = Line.ToLower.Split(sp)
                                t(1) = t(1).Replace("#id", "")
                                Nodes(CurNode).AL.Add(CInt(t(1)))
                            End If
                            ' This branch only fires on the node's own opening line, because any
                            ' later node opening ends the loop at the read below. So CurGeom
                            ' equals CurNode, and that node's slot in Nodes begins with its own
                            ' ID.
                            If InStr(Line.ToLower, "<node id=", CompareMethod.Text) > 0 Then
                                t = Line.ToLower.Split(sp)
                                t(1) = t(1).Replace("id", "")
                                CurGeom = CInt(t(1))
                                If CurGeom > Nodes.Length - 1 Then ReDim Preserve Nodes(CurGeom + 1000)
                                If Nodes(CurGeom).AL Is Nothing Then Nodes(CurGeom).AL = New ArrayList
                                Nodes(CurGeom).AL.Add(CurGeom)
                            End If
                            Line = SR.ReadLine
                        Loop Until InStr(Line.ToLower, "</node", CompareMethod.Text) > 0 Or InStr(Line.ToLower, "<node id=", CompareMethod.Text) > 0
                    End If
                    If InStr(Line.ToLower, "<node id=", CompareMethod.Text) = 0 Then Line = SR.ReadLine
                Loop
            End If
            'Read Geometry and fill triangles
            If InStr(Line.ToLower, "<library_geometries>", CompareMethod.Text) > 0 Then
                ' This loop also stops at end of stream. It reads before testing, so the library's
                ' opening line is skipped.
                Do Until InStr(Line.ToLower, "</library_geometries>", CompareMethod.Text) > 0 Or SR.EndOfStream = True
                    Line = SR.ReadLine
                    If InStr(Line.ToLower, "<geometry id=", CompareMethod.Text) > 0 Then
                        t = Line.ToLower.Split(sp)
                        CurID = CInt(t(1).Replace("id", ""))
                        If CurID > Geom.Length - 1 Then ReDim Preserve Geom(CurID + 1000)
                        ' Each geometry opening replaces its slot with a fresh list, so a repeated
                        ' ID keeps only the last definition.
                        Geom(CurID).AL = New ArrayList
                        Do
                            ' Source IDs and their float arrays are appended alternately, giving
                            ' [sourceID, Double()] pairs that the vertices step searches.
                            If InStr(Line.ToLower, "<source", CompareMethod.Text) > 0 Then
                                t = Line.ToLower.Split(sp)
                                ID = CInt(t(1).Replace("id", ""))
                                Geom(CurID).AL.Add(ID)
                            End If
                            If InStr(Line.ToLower, "<float_array", CompareMethod.Text) > 0 Then
                                ' Splitting on angle brackets separates tag text from numbers. In
                                ' "   <float_array id="id4" count="3">1 2 3</float_array>" the
                                ' pieces are the indentation, the tag text, "1 2 3" and
                                ' "/float_array", so an indented line keeps its values at index 2
                                ' and an unindented one at index 1. Only spaces count as
                                ' indentation here.
                                t = Line.ToLower.Split(New Char() {CType(">", Char), CType("<", Char)}, StringSplitOptions.RemoveEmptyEntries)
                                'Omit the 'Count=" section
                                If Len(t(0).Replace(" ", "")) > 1 Then
                                    t = t(1).Split(New Char() {CType(" ", Char)})
                                Else
                                    t = t(2).Split(New Char() {CType(" ", Char)})
                                End If
                                ReDim Offsets(t.Length - 1)
                                For i = 0 To Offsets.Length - 1
                                    ' Both branches convert the separator to the one the culture
                                    ' expects before CDbl. Under a comma culture "1.5" becomes
                                    ' "1,5"; otherwise any "," becomes ".". Values must be split
                                    ' by single spaces, since a double space makes an empty token
                                    ' that CDbl rejects.
                                    If StatFix Then
                                        Offsets(i) = CDbl(t(i).Replace(CChar("."), CChar(",")))
                                    Else
                                        Offsets(i) = CDbl(t(i).Replace(CChar(","), CChar(".")))
                                    End If
                                Next
                                Geom(CurID).AL.Add(Offsets)
                            End If
                            If InStr(Line.ToLower, "<vertices", CompareMethod.Text) > 0 Then
                                'Find positions offsetID used in TRIANGLES section
                                Do
                                    Line = SR.ReadLine
                                    ' The POSITION input's second quoted value is its source, so
                                    ' source="#id9" gives OffsetID 9. The search stops at the
                                    ' first POSITION input.
                                    If InStr(Line.ToUpper, "POSITION", CompareMethod.Text) > 0 Then
                                        t = Line.ToLower.Split(sp)
                                        t(3) = t(3).Replace("#id", "")
                                        OffsetID = CInt(t(3))
                                        Exit Do
                                    End If
                                Loop Until InStr(Line.ToLower, "</vertices", CompareMethod.Text) > 0
                                'Now find the vertices
                                With Geom(CurID).AL
                                    ' Starting from an empty array means an unmatched source
                                    ' leaves the geometry with no positions. The list is then cut
                                    ' down to the position array alone, so the triangle index
                                    ' arrays that follow sit at index 1 onward.
                                    Offsets = New Double() {}
                                    For i = 0 To .Count - 1 Step 2
                                        If CInt(.Item(i)) = OffsetID Then
                                            Offsets = CType(.Item(i + 1), Double())
                                            Exit For
                                        End If
                                    Next
                                    .Clear()
                                    .Add(Offsets)
                                End With
                            End If
                            If InStr(Line.ToLower, "<triangles", CompareMethod.Text) > 0 Then
                                ' The first quoted attribute of the triangles tag is taken as the
                                ' triangle count, so B gets count × 3 slots. For example,
                                ' count="4" gives 12.
                                t = Line.Split(sp)
                                ReDim B(CInt(t(1)) * 3 - 1)
                                Offset.Clear()
                                Do
                                    ' For <input offset="1" semantic="NORMAL" .../> the offset is
                                    ' quoted value 1 and the semantic is value 3. They are stored
                                    ' as semantic-then-offset pairs until the line holding <p> is
                                    ' reached.
                                    If InStr(Line.ToLower, "<input offset", CompareMethod.Text) > 0 Then
                                        t = Line.ToLower.Split(sp)
                                        Offset.Add(t(3))
                                        Offset.Add(CInt(t(1)))
                                    End If
                                    Line = SR.ReadLine
                                Loop Until InStr(Line.ToLower, "<p>", CompareMethod.Text) > 0
                                ' The largest input offset plus one is the number of indexes per
                                ' vertex in <p>. OffsetV is the position of the VERTEX index
                                ' within each group and defaults to 0.
                                OffsetIndex = 0
                                For i = 1 To Offset.Count - 1 Step 2
                                    If CInt(Offset(i)) > OffsetIndex Then OffsetIndex = CInt(Offset(i))
                                Next
                                OffsetV = 0
                                For i = 0 To Offset.Count - 1 Step 2
                                    If CStr(Offset(i)).ToLower = "vertex" Then
                                        OffsetV = CInt(Offset(i + 1))
                                        Exit For
                                    End If
                                Next
                                t = Line.ToLower.Split(New Char() {CType(">", Char), CType("<", Char)}, StringSplitOptions.RemoveEmptyEntries)
                                'Omit the ">" and "<"s
                                If Len(t(0).Replace(" ", "")) = 0 Then
                                    t = t(2).Split(New Char() {CType(" ", Char)})
                                Else
                                    t = t(1).Split(New Char() {CType(" ", Char)})
                                End If
                                j = 0
                                ' VERTEX at offset 0 and NORMAL at offset 1 give a stride of 2, so
                                ' "<p>0 5 1 6 2 7</p>" yields B = {0, 1, 2}. More groups than
                                ' count × 3 overrun B and throw.
                                For i = OffsetV To t.Length - 1 Step OffsetIndex + 1
                                    B(j) = CInt(t(i))
                                    j += 1
                                Next
                                ' Each triangles element appends its own index array, so a
                                ' geometry can end up with several of them.
                                Geom(CurID).AL.Add(B)
                            End If
                            'Read the next line
                            Line = SR.ReadLine
                        Loop Until InStr(Line.ToLower, "</geometry", CompareMethod.Text) > 0
                    End If
                Loop
            End If

            'Read Unit Meter
            If InStr(Line.ToLower, "<unit meter=", CompareMethod.Text) > 0 Then
                ' Splitting on "=" and quotes leaves the meter value at index 1. For example,
                ' <unit meter="0.0254" name="inch"/> gives "0.0254".
                SplitList = New Char() {CType("=", Char), CType("""", Char)}
                t = Line.Split(SplitList, StringSplitOptions.RemoveEmptyEntries)
                ' Under _intlCommaDelim the "." becomes "," before parsing. An unparsable value
                ' gives 1; otherwise Units is rounded to four decimals. With no unit tag at all,
                ' Units stays 0.
                If _intlCommaDelim Then
                    If Not Single.TryParse(t(1).Replace(".", ","), Units) Then Units = 1.0F Else Units = CSng(Math.Round(CDbl(Units), 4))
                Else
                    If Not Single.TryParse(t(1), Units) Then Units = 1.0F Else Units = CSng(Math.Round(CDbl(Units), 4))
                End If
            End If
        Loop
        Finally
            ' Closing here releases the file even when CInt or CDbl throws on malformed content
            ' inside the loop.
            SR.Close()
        End Try
        'Now Parse GeomInst vertices to Triangles
        'Step 1: Read Instance Node Geometry
        Dim NodesTriangles(1000) As modMeshClasses.IntegerArrayList ' Triangles indexed by NodeID#
        Dim GeomID As Integer
        For i = 0 To Nodes.Length - 1
            If Nodes(i).AL IsNot Nothing Then
                ' Each scene list is read as a matrix followed by a node ID. The referenced node's
                ' NodeGeom list supplies the geometry IDs that receive that matrix.
                For j = 0 To Nodes(i).AL.Count - 1 Step 2
                    GeomMatrix = CType(Nodes(i).AL(j), Double())
                    CurNode = CInt(Nodes(i).AL(j + 1))
                    ' When the referenced ID has no NodeGeom list, the run of integers after the
                    ' matrix is taken directly as geometry IDs, and j is advanced past them.
                    If NodeGeom(CurNode).AL Is Nothing Then
                        AL2 = New ArrayList
                        For k = j + 1 To Nodes(i).AL.Count - 1
                            If Not (TypeOf Nodes(i).AL(k) Is Integer) Then Exit For
                            AL2.Add(Nodes(i).AL(k))
                            j += 1
                        Next
                        ReDim rNodes(AL2.Count - 1)
                        For k = 0 To AL2.Count - 1
                            rNodes(k) = CInt(AL2(k))
                        Next
                    Else
                        ReDim rNodes(NodeGeom(CurNode).AL.Count - 1)
                        For k = 0 To NodeGeom(CurNode).AL.Count - 1
                            rNodes(k) = CInt(NodeGeom(CurNode).AL.Item(k))
                        Next
                    End If
                    ' Each listed geometry receives a reference to the same GeomMatrix array. The
                    ' array grows when a geometry ID is beyond its current bound.
                    For k = 0 To rNodes.Length - 1
                        If NodesTriangles.Length - 1 < rNodes(k) Then ReDim Preserve NodesTriangles(rNodes(k) + 1000)
                        With NodesTriangles(rNodes(k))
                            If .AL Is Nothing Then .AL = New ArrayList
                            .AL.Add(GeomMatrix)
                        End With
                        GeomID += 1
                    Next
                Next
            End If
        Next
        'Step 2: Clear out remaining data
        Dim GeomParse As New ArrayList
        ' Only geometries shaped as [positions, index arrays...] are kept; any other shape becomes
        ' Nothing and is skipped when triangles are built. This includes a geometry with no
        ' vertices element, whose first item is still a source ID.
        For i = 0 To Geom.Length - 1
            With Geom(i)
                If .AL IsNot Nothing Then
                    If .AL.Count > 1 Then
                        'Someone could screw up the file, so close check everything
                        If Not TypeOf .AL.Item(0) Is Double() Then .AL = Nothing
                        If .AL IsNot Nothing Then
                            For j = .AL.Count - 1 To 1 Step -1
                                If Not TypeOf .AL.Item(j) Is Integer() Then
                                    .AL.RemoveAt(j)
                                End If
                            Next
                            'If there was more than one ID# in the URL and all are screwed up:
                            If .AL.Count < 2 Then .AL = Nothing
                        End If
                        'IMPLODE ALLTHE BULLSHIT FOR NESTED MULTICOMPONENT TRIANGLES SUCH AS SIEMENS-NX
                        If .AL IsNot Nothing AndAlso .AL.Count > 2 Then
                            GeomParse.Clear()
                            For j = 1 To .AL.Count - 1
                                B = TryCast(.AL.Item(j), Integer())
                                If B IsNot Nothing Then
                                    For k = 0 To B.Length - 1
                                        GeomParse.Add(B(k))
                                    Next
                                End If
                            Next
                            'Rearrange to Indexes
                            If GeomParse.Count > 2 Then
                                ReDim Indexes(GeomParse.Count - 1)
                                For j = 0 To GeomParse.Count - 1
                                    Indexes(j) = CInt(GeomParse(j))
                                Next
                                ' Items are removed from index 1 until only the position array is
                                ' left, and then the merged indexes are appended.
                                Do
                                    .AL.RemoveAt(1)
                                Loop Until .AL.Count = 1
                                .AL.Add(Indexes)
                            End If
                        End If
                    Else
                        .AL = Nothing
                    End If
                End If
            End With
        Next
        ' Every entry of IMatrix, including the bottom-right one, is multiplied by 0.00001 in
        ' place. Geometries without any instance receive this array below, and entries that were
        ' assigned IMatrix itself share the change.
        For i = 0 To IMatrix.Length - 1
            IMatrix(i) *= 0.00001F
        Next
        ' STL is rebuilt from scratch with 100001 records, and it grows in blocks of 100000 as
        ' triangles are written.
        ReDim STL(100000)
        ReDim GeomMatrix(15)
        ID = 0
        For i = 0 To Geom.Length - 1
            If Geom(i).AL IsNot Nothing Then
                Offsets = CType(Geom(i).AL.Item(0), Double())
                B = CType(Geom(i).AL.Item(1), Int32())
                ' Positions are read as x, y, z triples; a trailing partial triple is dropped by
                ' the integer division.
                ReDim PV3D(Offsets.Length \ 3 - 1)
                j = 0
                For k = 0 To Offsets.Length - 1 Step 3
                    PV3D(j) = New Point3D(Offsets(k), Offsets(k + 1), Offsets(k + 2))
                    j += 1
                Next
                If i > NodesTriangles.Length - 1 Then ReDim Preserve NodesTriangles(i + 1000)
                If NodesTriangles(i).AL Is Nothing Then
                    NodesTriangles(i).AL = New ArrayList
                    NodesTriangles(i).AL.Add(IMatrix)
                End If
                For j = 0 To NodesTriangles(i).AL.Count - 1
                    GeomMatrix = CType(NodesTriangles(i).AL.Item(j), Double())
                    ' The array is row-major with translation in elements 3, 7 and 11, while
                    ' Matrix3D transforms row vectors with offsets in its fourth row, so the
                    ' constructor receives the transpose. For example, "1 0 0 5 0 1 0 0 0 0 1 0 0
                    ' 0 0 1" puts 5 in OffsetX and moves (1, 2, 3) to (6, 2, 3).
                    Matrix3DD = New Matrix3D(GeomMatrix(0), GeomMatrix(4), GeomMatrix(8), GeomMatrix(12), _
                                             GeomMatrix(1), GeomMatrix(5), GeomMatrix(9), GeomMatrix(13), _
                                             GeomMatrix(2), GeomMatrix(6), GeomMatrix(10), GeomMatrix(14), _
                                             GeomMatrix(3), GeomMatrix(7), GeomMatrix(11), GeomMatrix(15))
                    ' Each group of three indexes becomes one record, written once per matrix.
                    ' Only P is filled here; Color and Normal are just allocated three entries.
                    For k = 0 To B.Length - 1 Step 3
                        If ID > STL.Length - 1 Then ReDim Preserve STL(ID + 100000)
                        ReDim STL(ID).Color(2)
                        ReDim STL(ID).P(2)
                        ReDim STL(ID).Normal(2)
                        For m = 0 To 2
                            STL(ID).P(m) = Point3D.Multiply(PV3D(B(k + m)), Matrix3DD)
                        Next
                        ID += 1
                    Next
                Next
            End If
        Next
        ' STL is trimmed to the records actually written; if none were written it becomes empty.
        ReDim Preserve STL(ID - 1)
        RoundD = Math.Round(CDbl(Units), 4)

        'Scale Model
        If RoundD = 1.0 Then
            ModifyUnits("m", CFG.WorkUnits, MeshSource.STL)
        ElseIf RoundD = 0.01 Then
            ModifyUnits("cm", CFG.WorkUnits, MeshSource.STL)
        ElseIf RoundD = 0.001 Then
            ModifyUnits("mm", CFG.WorkUnits, MeshSource.STL)
        ElseIf RoundD = 0.0254 Then
            ModifyUnits("in", CFG.WorkUnits, MeshSource.STL)
        ElseIf RoundD = 0.30479999999999996 Then
            ModifyUnits("ft", CFG.WorkUnits, MeshSource.STL)
        Else
            StatusUpdate(LANG.Translate("Unknown unit format detected in DAE file. Scaling may not be correct", "."), True)
        End If
        StatusUpdate(" " & LANG.Translate("Done"), True)
        'Save To OBJ
        STLtoOBJ(True)
        ' This is called last, after the unit handling and the STLtoOBJ call that follows the
        ' status message.
        FindOBJBodies(Nothing)
    End Sub

End Class
