' Builds the Change records that split a mesh edge at a given ratio, flips face winding, carries
' face groups across renumbering by way of reference points, and redraws the edge, vertex and face
' layers of the 3D view. SplitEdgeOperation computes the new vertex, then calls DefineFacet once
' for each new triangle. DefineFacet resolves each side to an existing edge through _edgeDict
' (keyed by edge midpoint), to an edge already planned in the same change, or to a newly numbered
' one; GetReferenceCenter supplies those midpoints even for the vertex that does not exist yet.
' The split code reads the shared vertices, edges and faces lists and numbers new items from their
' current counts, so a Change fits only the mesh state it was built from. GetGroupedDictionary and
' UpdateGroupIndices work as a pair: groups are captured as sorted point arrays and later turned
' back into face indices through _faceDict.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Logging

Imports System
Imports System.Web
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Reflection.MethodInfo

Imports System.Windows.Interop
Imports System.Collections.Generic

Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Forms.RichTextBox

Partial Public Class windowFixer2
    Inherits System.Windows.Window


    ' for speedup of display updating, store the Model3DGroups in case they don't change

    Private Function SplitEdgeOperation_OLD(ByVal Ratio As Double, ByVal EdgeNumber As Integer) As Change
        ' Ratio value must be between 0.0 and 1.0
        Dim CChn As New Change
        ' first rewrite points to actually know where the existing edge splits, then determine which faces share the edge
        ' old vertices are same size as current list, but if those defining edge get neighbor change, add them to the list
        Dim OldVertices(1) As Point3D
        ' The two endpoints of the edge being split are read first, and the new point and all four
        ' spokes from it are measured against them.
        OldVertices(0) = vertices(edges(EdgeNumber).P0).RefPoint
        OldVertices(1) = vertices(edges(EdgeNumber).P1).RefPoint
        ' The new point lies on the straight line from P0 to P1 at fraction Ratio: with Ratio
        ' 0.25, P0 at (0,0,0) and P1 at (4,0,0), it lands at (1,0,0).
        Dim RefPoint As New Point3D(OldVertices(0).X + Ratio * (OldVertices(1).X - OldVertices(0).X), _
                                     OldVertices(0).Y + Ratio * (OldVertices(1).Y - OldVertices(0).Y), _
                                     OldVertices(0).Z + Ratio * (OldVertices(1).Z - OldVertices(0).Z))
        ' The new vertex will be appended, so its future index is the current count; the edge
        ' entries below refer to it by this index before it exists.
        Dim CreateVertexPosition As Integer = vertices.Count
        ' Needs to store information required to recreate facets
        ' first create new point (to be point index vertices.count (0-based))
        CChn.createVertex = New List(Of Point3D)
        CChn.createVertex.Add(RefPoint)

        ' one edge should get deleted
        CChn.deleteEdge = New List(Of Integer)
        ' This variant removes the split edge outright and builds replacement edges for both of
        ' its halves.
        CChn.deleteEdge.Add(EdgeNumber)

        ' will need to delete faces sharing edge and replace with 4
        ' facets using new point and replacing split edge with 3
        ' new edges
        CChn.deleteFacet = New List(Of Integer)
        ' Both faces on the edge are queued for removal; usedBy(1) is read with no count check, so
        ' the edge must be shared by two faces.
        CChn.deleteFacet.Add(edges(EdgeNumber).usedBy(0))
        CChn.deleteFacet.Add(edges(EdgeNumber).usedBy(1))
        ' now determine the geometry for the change:

        Dim ConnectVertex(1) As Integer
        ConnectVertex(0) = edges(EdgeNumber).P0
        ConnectVertex(1) = edges(EdgeNumber).P1
        ' ConnectVertex represents the points at the end of the split edge . . .

        ' find point across from ConnectVertex(0) shared with edge connecting ConnectVertex(1)
        ' ie, find third Vertex point, get point 1
        Dim usedByFaces As New List(Of Integer)
        ' Collects the distinct vertex indices of both faces, with the first face's vertices first
        ' and in their stored order; entries 0 and 1 of this list serve below as the far ends of
        ' the third and fourth spokes from the new vertex.
        For FTPA As Integer = 0 To edges(EdgeNumber).usedBy.Count - 1
            With faces(edges(EdgeNumber).usedBy(FTPA))
                For FTPApt1 As Integer = 0 To .VertList.Count - 1
                    If Not (usedByFaces.Contains(.VertList(FTPApt1))) Then usedByFaces.Add(.VertList(FTPApt1))
                Next
            End With
        Next
        ' We now have a list of vertices indicating point A at position 0 (one of the 2)
        ' Vertex 4 should be index VertexList.count
        ' Vertex 5 is vertex 1, verrex 6 existing point 2
        ' starting with ConnectVert, vertex1, vertex4, vertex 0 (new edge 1)
        CChn.createEdge = New List(Of Tuple(Of Integer(), Point3D))
        Dim EdgeFacets(3) As Integer

        ' figure out keys first so that existing edge can be reduced
        Dim tvx As Point3D = AvgPoint(RefPoint, vertices(ConnectVertex(0)).RefPoint)
        Dim cED As Tuple(Of Integer(), Point3D)
        ' Each spoke is looked up by its midpoint in _edgeDict; when no edge has that midpoint, a
        ' creation entry pairing the far vertex with the new vertex index is queued, with the
        ' midpoint as its key.
        If Not _edgeDict.TryGetValue(tvx, EdgeFacets(0)) Then
            cED = New Tuple(Of Integer(), Point3D)(New Integer() {ConnectVertex(0), CreateVertexPosition}, tvx)
            CChn.createEdge.Add(cED)
        End If

        tvx = AvgPoint(RefPoint, vertices(ConnectVertex(1)).RefPoint)
        If Not _edgeDict.TryGetValue(tvx, EdgeFacets(1)) Then
            cED = New Tuple(Of Integer(), Point3D)(New Integer() {ConnectVertex(1), CreateVertexPosition}, tvx)
            CChn.createEdge.Add(cED)
        End If

        tvx = AvgPoint(RefPoint, vertices(usedByFaces(0)).RefPoint)
        If Not _edgeDict.TryGetValue(tvx, EdgeFacets(2)) Then
            cED = New Tuple(Of Integer(), Point3D)(New Integer() {usedByFaces(0), CreateVertexPosition}, tvx)
            CChn.createEdge.Add(cED)
        End If

        tvx = AvgPoint(RefPoint, vertices(usedByFaces(1)).RefPoint)
        If Not _edgeDict.TryGetValue(tvx, EdgeFacets(3)) Then
            cED = New Tuple(Of Integer(), Point3D)(New Integer() {usedByFaces(1), CreateVertexPosition}, tvx)
            CChn.createEdge.Add(cED)
        End If


        ' now dictionary of edge vertex assignments for creation of facets:

        Dim ceDict As New Dictionary(Of Integer, Boolean)
        ' et uses IntArrayComparer so that a vertex pair built as a fresh array still finds the
        ' entry added here.
        Dim et As New Dictionary(Of Integer(), Integer)(New IntArrayComparer)

        ' For each remaining side of the two faces, the face's stored Reverse flag is kept, and
        ' the side is registered under both vertex orders so that later lookups work whichever way
        ' round the pair is written.
        For FTP As Integer = 0 To edges(EdgeNumber).usedBy.Count - 1
            With faces(edges(EdgeNumber).usedBy(FTP))
                For FTPc As Integer = 0 To .Edge.Length - 1
                    If Not (ceDict.ContainsKey(.Edge(FTPc)) Or (.Edge(FTPc) = EdgeNumber)) Then
                        ceDict.Add(.Edge(FTPc), .Reverse(FTPc))
                        et.Add(New Integer() {edges(.Edge(FTPc)).P0, edges(.Edge(FTPc)).P1}, .Edge(FTPc))
                        et.Add(New Integer() {edges(.Edge(FTPc)).P1, edges(.Edge(FTPc)).P0}, .Edge(FTPc))
                    End If
                Next
            End With
        Next

        ' now create new Face components (in order per pairing of points list)

        ' add new edge temp at end of list
        ' Now for the creation points
        CChn.createFacet = New List(Of Tuple(Of Integer(), Boolean()))
        ' Each of the four new facets starts with a surviving outer side, found by its vertex
        ' pair, followed by two spokes; only the first orientation flag comes from the original
        ' face, and the spoke flags are fixed at False and True.
        If ceDict.Item(et(New Integer() {usedByFaces(0), ConnectVertex(0)})) Then
            Dim cF0 As New Tuple(Of Integer(), Boolean())(New Integer() {et(New Integer() {usedByFaces(0), ConnectVertex(0)}), EdgeFacets(0), EdgeFacets(2)}, _
                                                          New Boolean() {True, False, True})
            CChn.createFacet.Add(cF0)

        Else
            Dim cF0 As New Tuple(Of Integer(), Boolean())(New Integer() {et(New Integer() {usedByFaces(0), ConnectVertex(0)}), EdgeFacets(0), EdgeFacets(2)}, _
                                                          New Boolean() {False, False, True})
            CChn.createFacet.Add(cF0)

        End If

        If ceDict.Item(et(New Integer() {ConnectVertex(0), usedByFaces(1)})) Then
            Dim cF0 As New Tuple(Of Integer(), Boolean())(New Integer() {et(New Integer() {ConnectVertex(0), usedByFaces(1)}), EdgeFacets(3), EdgeFacets(0)}, _
                                                          New Boolean() {True, False, True})
            CChn.createFacet.Add(cF0)

        Else
            Dim cF0 As New Tuple(Of Integer(), Boolean())(New Integer() {et(New Integer() {ConnectVertex(0), usedByFaces(1)}), EdgeFacets(3), EdgeFacets(0)}, _
                                                  New Boolean() {False, False, True})
            CChn.createFacet.Add(cF0)

        End If

        If ceDict.Item(et(New Integer() {usedByFaces(1), ConnectVertex(1)})) Then
            Dim cF0 As New Tuple(Of Integer(), Boolean())(New Integer() {et(New Integer() {usedByFaces(1), ConnectVertex(1)}), EdgeFacets(1), EdgeFacets(3)}, _
                                                  New Boolean() {True, False, True})
            CChn.createFacet.Add(cF0)
        Else
            Dim cF0 As New Tuple(Of Integer(), Boolean())(New Integer() {et(New Integer() {usedByFaces(1), ConnectVertex(1)}), EdgeFacets(1), EdgeFacets(3)}, _
                                                  New Boolean() {False, False, True})
            CChn.createFacet.Add(cF0)
        End If

        ' The fourth facet closes the fan, pairing the outer side from ConnectVertex(1) to
        ' usedByFaces(0) with spokes 2 and 1.
        If ceDict.Item(et(New Integer() {ConnectVertex(1), usedByFaces(0)})) Then
            Dim cF0 As New Tuple(Of Integer(), Boolean())(New Integer() {et(New Integer() {ConnectVertex(1), usedByFaces(0)}), EdgeFacets(2), EdgeFacets(1)}, _
                                                  New Boolean() {True, False, True})
            CChn.createFacet.Add(cF0)
        Else
            Dim cF0 As New Tuple(Of Integer(), Boolean())(New Integer() {et(New Integer() {ConnectVertex(1), usedByFaces(0)}), EdgeFacets(2), EdgeFacets(1)}, _
                                                  New Boolean() {False, False, True})
            CChn.createFacet.Add(cF0)
        End If


        ' The Change only describes the edit; this function reads the mesh lists but writes
        ' nothing to them.
        Return CChn
    End Function


    ''' <summary>
    ''' Builds the Change that splits one edge at Ratio. The existing edge is kept as the half from
    ''' PA to the new vertex, and each of the one or two adjacent faces is replaced by two triangles
    ''' around the new vertex.
    ''' </summary>
    Private Function SplitEdgeOperation(ByVal Ratio As Double, ByVal EdgeNumber As Integer) As Change
        '' Ratio value must be between 0.0 and 1.0
        RemoveUpperChanges()
        Dim EdgeFace1 As Integer = edges(EdgeNumber).usedBy(0)
        Dim EdgeFace2 As Integer
        ' A boundary edge has only one face; -1 marks the missing second face and switches off the
        ' second pair of triangles further down.
        If edges(EdgeNumber).usedBy.Count > 1 Then EdgeFace2 = edges(EdgeNumber).usedBy(1) Else EdgeFace2 = -1
        Dim CChn As New Change
        ' Similar to altogether newly defined Split Edge Change
        ' first rewrite points to actually know where the existing edge splits, then determine which faces share the edge
        ' old vertices are same size as current list, but if those defining edge get neighbor change, add them to the list
        Dim OldVertices(1) As Point3D
        OldVertices(0) = vertices(edges(EdgeNumber).P0).RefPoint
        OldVertices(1) = vertices(edges(EdgeNumber).P1).RefPoint
        ' Same interpolation as above: Ratio 0.5 on an edge from (0,0,0) to (2,2,0) gives (1,1,0).
        Dim RefPoint As New Point3D(OldVertices(0).X + Ratio * (OldVertices(1).X - OldVertices(0).X), _
                                     OldVertices(0).Y + Ratio * (OldVertices(1).Y - OldVertices(0).Y), _
                                     OldVertices(0).Z + Ratio * (OldVertices(1).Z - OldVertices(0).Z))
        ' The new vertex index is the current count because the vertex will be appended;
        ' DefineFacet recognizes it as new because it is not below vertices.Count.
        Dim CreateVertexPosition As Integer = vertices.Count
        ' Needs to store information required to recreate facets
        ' first create new point (to be point index vertices.count (0-based))
        CChn.createVertex = New List(Of Point3D)
        CChn.createVertex.Add(RefPoint)

        ' Redefine how these two facets are reconstructed
        ' redefine edge to share vertex with new vertex instead of 0 or 1 old vertex
        CChn.modifyEdge = New List(Of Tuple(Of Integer, Integer(), Point3D))
        CChn.deleteFacet = New List(Of Integer)
        CChn.deleteFacet.Add(edges(EdgeNumber).usedBy(0))
        ' The second face is queued for deletion only when it exists, which matches the EdgeFace2
        ' test.
        If edges(EdgeNumber).usedBy.Count > 1 Then CChn.deleteFacet.Add(edges(EdgeNumber).usedBy(1))
        ' now determine the geometry for the change:
        Dim [mE] As Tuple(Of Integer, Integer(), Point3D)

        Dim PA As Integer = edges(EdgeNumber).P0
        Dim PB As Integer = edges(EdgeNumber).P1
        ' first find points not on edge, Same point number for both since both have a vertex not on the split edge
        [mE] = New Tuple(Of Integer, Integer(), Point3D)(EdgeNumber, New Integer() {PA, CreateVertexPosition}, AvgPoint(vertices(PA).RefPoint, RefPoint))
        ' Instead of deleting the split edge, its entry is redefined to run from PA to the new
        ' vertex, and the midpoint of that half becomes its new lookup key; the half toward PB is
        ' created later by DefineFacet.
        CChn.modifyEdge.Add([mE])


        ' other point for both may not be on the same edge since they are facing opposite directions
        Dim PC, p2Shared As Integer
        ' PC is the first vertex of the first face that is not an endpoint of the split edge; for
        ' a triangle, that is its single opposite corner.
        With faces(EdgeFace1).VertList
            For FV As Integer = 0 To .Count - 1
                If .Item(FV) <> PA AndAlso .Item(FV) <> PB Then
                    PC = .Item(FV)
                    Exit For
                End If
            Next
        End With
        ' The second face gets its own opposite corner, because it lies on the other side of the
        ' edge and generally has a different one.
        If EdgeFace2 > -1 Then
            With faces(EdgeFace2).VertList
                For FV As Integer = 0 To .Count - 1
                    If .Item(FV) <> PA AndAlso .Item(FV) <> PB Then
                        p2Shared = .Item(FV)
                        Exit For
                    End If
                Next
            End With
        Else
            p2Shared = -1
        End If
        Dim cE As List(Of Tuple(Of Integer(), Point3D)) = Nothing
        Dim tVt As New Dictionary(Of Tuple(Of Integer, Integer), Integer)
        ' The PA half is registered under its vertex pair with the smaller index first, mapped to
        ' EdgeNumber, so DefineFacet reuses the redefined edge for that side instead of planning a
        ' new one.
        If PA <= CreateVertexPosition Then tVt.Add(New Tuple(Of Integer, Integer)(PA, CreateVertexPosition), EdgeNumber) Else tVt.Add(New Tuple(Of Integer, Integer)(CreateVertexPosition, PA), EdgeNumber)

        Dim Vtxt As New List(Of Tuple(Of Integer(), Boolean()))
        ' determine edge that includes Vertex 0 and new vertex
        ' index new Edges() 
        Dim NNE As Integer = edges.Count
        ' NNE holds the index the next created edge will get; DefineFacet advances it ByRef, so
        ' edges planned across the four calls receive consecutive numbers. SEDic lets
        ' GetReferenceCenter find the new vertex's position, which is not in vertices yet.
        Dim SEDic As New Dictionary(Of Integer, Point3D)
        SEDic.Add(CreateVertexPosition, RefPoint)

        Dim nFace As Tuple(Of Integer(), Boolean())
        Dim tV(2) As Integer
        ' Both triangles of the first face contain the side between the new vertex and PC, so the
        ' second call finds that side in tVt rather than creating it again.
        tV = {PA, CreateVertexPosition, PC}
        nFace = DefineFacet(tV, NNE, tVt, cE, SEDic)
        Vtxt.Add(nFace)
        tV = {PB, PC, CreateVertexPosition}
        Vtxt.Add(DefineFacet(tV, NNE, tVt, cE, SEDic))
        ' The second face's two triangles share the side between the new vertex and p2Shared, and
        ' they reuse the side from PB to the new vertex that was already planned for the first
        ' face.
        If EdgeFace2 > -1 And p2Shared > -1 Then
            tV = {PA, p2Shared, CreateVertexPosition}
            Vtxt.Add(DefineFacet(tV, NNE, tVt, cE, SEDic))
            tV = {PB, CreateVertexPosition, p2Shared}
            Vtxt.Add(DefineFacet(tV, NNE, tVt, cE, SEDic))

        End If
        ' facets will be placed at the end of the list
        CChn.createFacet = Vtxt
        ' createEdge stays unset when every side resolved to an existing or redefined edge.
        If Not (cE Is Nothing) Then CChn.createEdge = cE
        Return CChn
    End Function

    ''' <summary>
    ''' Resolves the three sides of a triangle, given as vertex indices, into edge indices and
    ''' orientation flags; side i runs from entry i to entry i+1, and the last side wraps to entry
    ''' 0. A side is matched first against existing edges by midpoint in _edgeDict, then by vertex
    ''' pair in ceDict against edges planned earlier in this change, and only then added to cE under
    ''' number _newEdge, which is then incremented. ceDict, cE and _newEdge therefore carry state
    ''' from one call to the next.
    ''' </summary>
    Private Function DefineFacet(ByVal VertexArray As Integer(), ByRef _newEdge As Integer, _
                                 ByRef ceDict As Dictionary(Of Tuple(Of Integer, Integer), Integer), _
                                 ByRef cE As List(Of Tuple(Of Integer(), Point3D)), _
                                 ByVal NewPointDictionary As Dictionary(Of Integer, Point3D)) As Tuple(Of Integer(), Boolean())
        ' to choose to reverse direction for each edge, consider all three points together, or just first edge at first?
        ' do first edge, and if edge not found in, add to list both for correcting second. But what about edge already 
        ' existing in list of edges to be created? Will have to check both directions if created just for this cA
        Dim cEF(2) As Integer
        Dim cER(2) As Boolean
        Dim cA As New List(Of Tuple(Of Integer(), Boolean()))
        Dim tA(2) As Integer
        ' tA is a copy, so the caller's array is left as it was.
        tA = CType(VertexArray.Clone, Integer())
        Dim MC As Point3D = GetReferenceCenter(tA(0), tA(1), NewPointDictionary)
        Dim EdgeTuple As Tuple(Of Integer, Integer) = SortedTuple(tA(0), tA(1))
        Dim cEDK As Tuple(Of Integer(), Point3D)
        ' edge determination:
        If Not _edgeDict.TryGetValue(MC, cEF(0)) Then
            If Not (ceDict.TryGetValue(EdgeTuple, cEF(0))) Then
                If cE Is Nothing Then cE = New List(Of Tuple(Of Integer(), Point3D))
                cEDK = New Tuple(Of Integer(), Point3D)(New Integer() {EdgeTuple.Item1, EdgeTuple.Item2}, MC)
                cE.Add(cEDK)
                ceDict.Add(EdgeTuple, _newEdge)
                cEF(0) = _newEdge
                _newEdge += 1
            End If
        End If
        MC = GetReferenceCenter(tA(1), tA(2), NewPointDictionary)
        EdgeTuple = SortedTuple(tA(1), tA(2))
        If Not _edgeDict.TryGetValue(MC, cEF(1)) Then
            If Not (ceDict.TryGetValue(EdgeTuple, cEF(1))) Then
                If cE Is Nothing Then cE = New List(Of Tuple(Of Integer(), Point3D))
                cEDK = New Tuple(Of Integer(), Point3D)(New Integer() {EdgeTuple.Item1, EdgeTuple.Item2}, MC)
                cE.Add(cEDK)
                ceDict.Add(EdgeTuple, _newEdge)
                cEF(1) = _newEdge
                _newEdge += 1
            End If
        End If
        ' for last edge, need to keep both ends in same order
        MC = GetReferenceCenter(tA(2), tA(0), NewPointDictionary)
        EdgeTuple = SortedTuple(tA(2), tA(0))
        If Not _edgeDict.TryGetValue(MC, cEF(2)) Then
            If Not (ceDict.TryGetValue(EdgeTuple, cEF(2))) Then
                If cE Is Nothing Then cE = New List(Of Tuple(Of Integer(), Point3D))
                cEDK = New Tuple(Of Integer(), Point3D)(New Integer() {EdgeTuple.Item1, EdgeTuple.Item2}, MC)
                cE.Add(cEDK)
                ceDict.Add(EdgeTuple, _newEdge)
                cEF(2) = _newEdge
                _newEdge += 1
            End If
        End If

        ' now orientation: 
        Dim tvd As New List(Of Integer) ' use list to add vertex numbers for points if there is no edge and also no point defined
        Dim edgeNumber As Integer
        ' A flag is True when the side starts at the edge's first stored endpoint. Existing edges
        ' are checked through P0 and P1, planned edges through their pair in cE, and, when cE is
        ' Nothing, through the pair in ceDict, where True means the side starts at the smaller
        ' index: a side from 7 to 3 against (3, 7) gives False.
        For vtl As Integer = 0 To 2
            ' if the edge already exists or is defined earlier then it is easy
            If cEF(vtl) < edges.Count Then
                ' EdgeNumber still holds its old P0 and P1 here, because its redefinition is only
                ' planned; since PA is its P0, a side starting at PA gets True, while a side
                ' starting at the new vertex falls through to the checks below.
                If edges(cEF(vtl)).P0 = tA(vtl) Or edges(cEF(vtl)).P1 = tA(vtl) Then
                    ' edge exists so use it. Goes in order in triplet
                    If edges(cEF(vtl)).P0 = tA(vtl) Then
                        cER(vtl) = True
                    Else
                        cER(vtl) = False
                    End If
                    Continue For
                End If
            End If
            If Not (cE Is Nothing) Then
                For kZ As Integer = 0 To cE.Count - 1
                    cEDK = cE(kZ)
                    ' For the first two sides, the pair is compared with entries vtl and vtl+1;
                    ' the last side compares entry 2 with entry 0.
                    If vtl < 2 Then
                        If cEDK.Item1(0) = tA((vtl)) AndAlso cEDK.Item1(1) = tA((vtl + 1)) Then cER(vtl) = True : Continue For
                        If cEDK.Item1(1) = tA((vtl)) AndAlso cEDK.Item1(0) = tA((vtl + 1)) Then cER(vtl) = False : Continue For
                    Else
                        If cEDK.Item1(0) = tA(2) AndAlso cEDK.Item1(1) = tA(0) Then cER(vtl) = True : Continue For
                        If cEDK.Item1(1) = tA(2) AndAlso cEDK.Item1(0) = tA(0) Then cER(vtl) = False : Continue For
                    End If
                Next
            Else
                Dim edgeT As Tuple(Of Integer, Integer)
                If vtl = 2 Then
                    edgeT = SortedTuple(tA(2), tA((0)))
                Else
                    edgeT = SortedTuple(tA(vtl), tA((vtl + 1)))
                End If
                If ceDict.TryGetValue(edgeT, edgeNumber) Then
                    ' will default to first point if not either
                    If tA(vtl) = edgeT.Item1 Then
                        cER(vtl) = True
                    Else
                        cER(vtl) = False
                    End If
                Else
                    ' edge should have been defined
                    tvd.Add(vtl)
                End If
            End If
        Next
        ' Only the first unresolved side is set here; the others keep the Boolean default, which
        ' is also False.
        If tvd.Count > 0 Then
            ' make sure this is corrected along the second pass
            cER(tvd(0)) = False ' just for default
        End If

        ' The caller receives copies of both arrays, independent of the locals.
        Return New Tuple(Of Integer(), Boolean())(CType(cEF.Clone, Integer()), CType(cER.Clone, Boolean()))
    End Function

    ''' <summary>
    ''' Returns the midpoint of two vertices, which is the key _edgeDict uses for edges. Indices at
    ''' or beyond vertices.Count are read from NewPointDictionary, so with 10 vertices, index 10
    ''' comes from the dictionary; an index missing from that dictionary makes Item throw
    ''' KeyNotFoundException.
    ''' </summary>
    Private Function GetReferenceCenter(ByVal Point1 As Integer, ByVal Point2 As Integer, ByRef NewPointDictionary As Dictionary(Of Integer, Point3D)) As Point3D
        Dim p1Point As Point3D
        If Point1 < vertices.Count Then
            p1Point = vertices(Point1).RefPoint
        ElseIf NewPointDictionary IsNot Nothing Then
            p1Point = NewPointDictionary.Item(Point1)
        End If
        Dim p2Point As Point3D
        If Point2 < vertices.Count Then
            p2Point = vertices(Point2).RefPoint
        ElseIf NewPointDictionary IsNot Nothing Then
            p2Point = NewPointDictionary.Item(Point2)
        End If

        Return AvgPoint(p1Point, p2Point)
    End Function

    Private Function FlipFaceNormal(ByVal FaceIndex As Integer) As gFace
        ' Looks the face up by index and returns a flipped copy; the stored face is not replaced
        ' here.
        Return FlipFaceNormal(Faces(FaceIndex))
    End Function

    ''' <summary>
    ''' Returns a new gFace with the opposite winding and a negated normal, building fresh lists and
    ''' arrays instead of editing _Face.
    ''' </summary>
    Private Function FlipFaceNormal(ByVal _Face As gFace) As gFace
        Dim nFace As New gFace
        Dim tIdx As Integer
        Dim vIdx As Integer
        Dim temp As Integer

        'since faces are not referenced by a numeric value, flip facets too
        With _Face
            ' Swapping the first and last edge indices follows from the vertex reordering below,
            ' where the old last side becomes the new first side and the middle side keeps its
            ' slot.
            nFace.Edge = CType(.Edge.Clone, Integer())
            temp = nFace.Edge(0)
            nFace.Edge(0) = nFace.Edge(2)
            nFace.Edge(2) = temp
            ' Group and Neighbor are copied element by element into new lists, so the flipped face
            ' shares no list with the original; Neighbor keeps its old order.
            If .Group IsNot Nothing Then
                nFace.Group = New List(Of Integer)
                For FNG As Integer = 0 To .Group.Count - 1
                    nFace.Group.Add(.Group(FNG))
                Next
            End If
            nFace.isGrouped = .isGrouped
            nFace.isSelected = .isSelected
            nFace.isVisible = .isVisible
            If .Neighbor IsNot Nothing Then
                ' need to find neighbor on edge after flip edges
                nFace.Neighbor = New List(Of Integer)
                For FNG As Integer = 0 To .Neighbor.Count - 1
                    nFace.Neighbor.Add(.Neighbor(FNG))
                Next
            End If
            nFace.Normal = New Vector3D(-.Normal.X, -.Normal.Y, -.Normal.Z)
            nFace.RefPoint = New Point3D(.RefPoint.X, .RefPoint.Y, .RefPoint.Z)
            ' The first vertex stays and the rest are reversed, so {a, b, c} becomes {a, c, b};
            ' the sides then run a to c, c to b and b to a, which are the old sides 2, 1 and 0
            ' walked backwards.
            If .VertList IsNot Nothing Then
                nFace.VertList = New List(Of Integer)
                nFace.VertList.Add(.VertList(0))
                For Vidx = .VertList.Count - 1 To 1 Step -1
                    nFace.VertList.Add(.VertList(Vidx))
                Next
            End If
            If .Reverse IsNot Nothing Then
                ' Every flag is negated because each side is now walked the other way. Example:
                ' {T,T,F} becomes {T,F,F}, with entries 0 and 2 also trading places.
                nFace.Reverse = New Boolean(.Reverse.Length - 1) {}
                nFace.Reverse(0) = Not (.Reverse(.Reverse.Length - 1))
                tIdx = 0
                For Vidx = .Reverse.Length - 1 To 1 Step -1
                    nFace.Reverse(Vidx) = Not (.Reverse(tIdx))
                    tIdx += 1
                Next

            End If
        End With
        Return nFace
    End Function

    ''' <summary>
    ''' Flips each face in order and returns new faces, leaving the input list untouched.
    ''' </summary>
    Private Function FlipFaceNormal(ByVal _Faces As List(Of gFace)) As List(Of gFace)
        Dim nList As New List(Of gFace)
        For I As Integer = 0 To _Faces.Count - 1
            nList.Add(FlipFaceNormal(_Faces(I)))
        Next
        Return nList
    End Function

    ''' <summary>
    ''' Captures each face group as an array of its members' reference points, sorted with
    ''' Point3DComparer, so the group can be found again after face indices change. Members with the
    ''' same Group list produce the same array, so only the first is kept, recognized by its first
    ''' sorted point: if faces 2 and 5 are grouped together, both yield the points of faces 2 and 5,
    ''' and the second copy is skipped. Returns Nothing rather than an empty list when no face is
    ''' grouped.
    ''' </summary>
    Private Function GetGroupedDictionary() As List(Of Point3D())
        ' to resolve groups, first create a dictionary of group with points for each group
        Dim nList As New List(Of Point3D)
        Dim gPoints(0) As Point3D
        Dim gList As New List(Of Point3D)
        Dim outList As New List(Of Point3D())
        For I As Integer = 0 To Faces.Count - 1
            ' A face counts only when it is flagged as grouped and also has a non-empty Group
            ' list.
            If Faces(I).isGrouped AndAlso Faces(I).Group IsNot Nothing AndAlso Faces(I).Group.Count > 0 Then
                nList = New List(Of Point3D)
                For FP As Integer = 0 To Faces(I).Group.Count - 1
                    Dim tPP As Point3D = Faces(Faces(I).Group(FP)).RefPoint
                    nList.Add(tPP)
                Next
                Dim P3DC As New Point3DComparer
                ReDim gPoints(nList.Count - 1)
                nList.CopyTo(gPoints) ' all of the points that have the same group index should be fine
                Array.Sort(gPoints, P3DC)
                ' gList records the first sorted point of every group seen, including skipped
                ' duplicates, so a later copy of the same group is also rejected.
                If Not (gList.Contains(gPoints(0))) Then outList.Add(gPoints)
                gList.Add(gPoints(0))
            End If
        Next
        If outList.Count > 0 Then
            Return outList
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Turns each captured point group back into face indices through _faceDict and gives every
    ''' face it finds the same full member list. Points with no current face are dropped, a group
    ''' whose points were all dropped is skipped, and Nothing or an empty list leaves everything
    ''' unchanged.
    ''' </summary>
    Private Sub UpdateGroupIndices(ByVal GroupList As List(Of Point3D()))
        ' convert GroupList to Point Indices and resolve
        Dim FNo As New List(Of Integer)
        Dim qGr(0) As Point3D
        If GroupList Is Nothing OrElse GroupList.Count = 0 Then Exit Sub
        For I As Integer = 0 To GroupList.Count - 1
            FNo = New List(Of Integer)
            qGr = CType(GroupList(I).Clone, Point3D())
            For J As Integer = 0 To qGr.Length - 1
                Dim n As Integer
                If _faceDict.TryGetValue(qGr(J), n) Then FNo.Add(n)
            Next
            If FNo.Count = 0 Then Continue For
            ' so long as it exists, set all face points in FNo group that are not already new group
            For J As Integer = 0 To FNo.Count - 1
                With Faces(FNo(J))
                    ' Each member's Group is cleared and refilled, so every member ends up with an
                    ' identical list that includes itself.
                    .Group.Clear()
                    For k As Integer = 0 To FNo.Count - 1
                        .Group.Add(FNo(k))
                    Next
                End With
            Next
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the scene in Fixer_Group3D from three layers: edges, vertices and faces, each
    ''' included only when its _show flag is set. A layer's Update flag chooses between rebuilding
    ''' its cached Model3DGroup and reusing the one from the last call, so after geometry changes
    ''' the matching flag must be True. Each layer holds two meshes, one for unselected and one for
    ''' selected items, each with its own material.
    ''' </summary>
    Private Sub UpdateDisplay_OLD2(ByVal UpdateFacets As Boolean, ByVal UpdateLines As Boolean, ByVal UpdatePoints As Boolean)
        Dim sw As New Stopwatch
        If faces IsNot Nothing AndAlso edges IsNot Nothing AndAlso vertices IsNot Nothing Then
            ' The group is emptied first because it is refilled from scratch at the end, including
            ' the lights.
            Fixer_Group3D.Children.Clear()
            Dim nCount, sCount As Integer
            Dim allGEOM As New Model3DGroup
            sw.Start()
            Dim fCount, eCount, vCount As Integer
            Dim changed As String
            If _showEdges Then
                If UpdateLines Then
                    ' The counters restart at zero because each layer builds fresh meshes whose
                    ' triangle indices begin at 0.
                    nCount = 0
                    sCount = 0
                    _lineGEOM = New Model3DGroup
                    If edges IsNot Nothing Then
                        ' Material slots: 2 and 3 are normal and selected edges, 0 and 1 normal
                        ' and selected vertices, 4 to 7 transparent faces, and 8 to 11 opaque
                        ' faces.
                        Dim lineMat As MaterialGroup = Materials(2).Material
                        Dim selLineMat As MaterialGroup = Materials(3).Material
                        Dim lineMesh As New MeshGeometry3D
                        Dim selLineMesh As New MeshGeometry3D
                        Dim lineModel, selLineModel As GeometryModel3D
                        For EI As Integer = 0 To edges.Count - 1
                            With edges(EI)
                                If .isVisible Then
                                    ' Edges and vertices are drawn as boxes from their own stored
                                    ' Points and Normals; the final argument to AddBoxPoints is
                                    ' False for edges and True for vertices.
                                    Dim ePoints As Point3D() = .Points
                                    Dim eNormals As Vector3D() = .Normals
                                    If .isSelected Then
                                        AddBoxPoints(selLineMesh, ePoints, eNormals, sCount, False)
                                    Else
                                        AddBoxPoints(lineMesh, ePoints, eNormals, nCount, False)
                                    End If
                                End If
                            End With
                        Next
                        lineModel = New GeometryModel3D
                        selLineModel = New GeometryModel3D
                        lineModel.Geometry = lineMesh
                        lineModel.Material = lineMat
                        selLineModel.Geometry = selLineMesh
                        selLineModel.Material = selLineMat
                        _lineGEOM.Children.Add(lineModel)
                        _lineGEOM.Children.Add(selLineModel)
                    End If
                End If
                allGEOM.Children.Add(_lineGEOM)
            End If
            sw.Stop()
            Dim edgeTime As Long = sw.ElapsedMilliseconds
            sw.Restart()
            If _showVertices Then
                If UpdatePoints Then
                    nCount = 0
                    sCount = 0
                    _pointGEOM = New Model3DGroup
                    If vertices IsNot Nothing Then
                        Dim pointMat As MaterialGroup = Materials(0).Material
                        Dim selPointMat As MaterialGroup = Materials(1).Material
                        Dim pointMesh As New MeshGeometry3D
                        Dim selPointMesh As New MeshGeometry3D
                        Dim pointModel, selPointModel As GeometryModel3D
                        For VI As Integer = 0 To vertices.Count - 1
                            With vertices(VI)
                                If .isVisible Then
                                    If .isSelected Then
                                        AddBoxPoints(selPointMesh, .Points, .Normals, sCount, True)
                                    Else
                                        AddBoxPoints(pointMesh, .Points, .Normals, nCount, True)
                                    End If
                                End If
                            End With
                        Next
                        pointModel = New GeometryModel3D
                        selPointModel = New GeometryModel3D
                        pointModel.Geometry = pointMesh
                        pointModel.Material = pointMat
                        selPointModel.Geometry = selPointMesh
                        selPointModel.Material = selPointMat
                        _pointGEOM.Children.Add(pointModel)
                        _pointGEOM.Children.Add(selPointModel)
                    End If
                End If
                allGEOM.Children.Add(_pointGEOM)
            End If
            sw.Stop()
            Dim vertexTime As Long = sw.ElapsedMilliseconds
            sw.Restart()
            If _showFaces Then
                If UpdateFacets Then
                    _facetGEOM = New Model3DGroup
                    nCount = 0
                    sCount = 0
                    Dim faceMat, faceBackMat, selFaceMat, selFaceBackMat As MaterialGroup
                    Dim faceMesh As New MeshGeometry3D
                    Dim selFaceMesh As New MeshGeometry3D
                    If isTransparent Then
                        faceMat = Materials(4).Material
                        faceBackMat = Materials(6).Material
                        selFaceMat = Materials(5).Material
                        selFaceBackMat = Materials(7).Material
                    Else
                        faceMat = Materials(8).Material
                        faceBackMat = Materials(10).Material
                        selFaceMat = Materials(9).Material
                        selFaceBackMat = Materials(11).Material
                    End If
                    Dim faceModel, selFaceModel As GeometryModel3D
                    ' Every vertex is added as a shared position with a zero normal, so unselected
                    ' faces can index the mesh by vertex number; each face then adds its normal to
                    ' its three corners, giving each corner the sum of its faces' normals.
                    For VI As Integer = 0 To vertices.Count - 1
                        faceMesh.Positions.Add(vertices(VI).RefPoint)
                        faceMesh.Normals.Add(New Vector3D())
                    Next
                    ' Only the first three entries of each VertList are drawn, so each face is
                    ' treated as a triangle.
                    For FI As Integer = 0 To faces.Count - 1
                        With faces(FI)
                            If .isVisible Then
                                If .isSelected Then
                                    ' Selected faces get three unshared positions, each with the
                                    ' face normal, so they draw flat; sCount keeps their indices
                                    ' consecutive, so the second selected face uses indices 3, 4
                                    ' and 5.
                                    selFaceMesh.Positions.Add(vertices(.VertList(0)).RefPoint)
                                    selFaceMesh.Positions.Add(vertices(.VertList(1)).RefPoint)
                                    selFaceMesh.Positions.Add(vertices(.VertList(2)).RefPoint)
                                    selFaceMesh.Normals.Add(.Normal)
                                    selFaceMesh.Normals.Add(.Normal)
                                    selFaceMesh.Normals.Add(.Normal)
                                    selFaceMesh.TriangleIndices.Add(sCount)
                                    sCount += 1
                                    selFaceMesh.TriangleIndices.Add(sCount)
                                    sCount += 1
                                    selFaceMesh.TriangleIndices.Add(sCount)
                                    sCount += 1
                                Else
                                    faceMesh.Normals(.VertList(0)) += .Normal
                                    faceMesh.Normals(.VertList(1)) += .Normal
                                    faceMesh.Normals(.VertList(2)) += .Normal
                                    faceMesh.TriangleIndices.Add(.VertList(0))
                                    faceMesh.TriangleIndices.Add(.VertList(1))
                                    faceMesh.TriangleIndices.Add(.VertList(2))
                                End If
                            End If
                        End With
                    Next
                    faceModel = New GeometryModel3D
                    selFaceModel = New GeometryModel3D
                    faceModel.Geometry = faceMesh
                    faceModel.Material = faceMat
                    ' BackMaterial gives the inside of a face its own look, so faces seen from
                    ' behind stay visible in a distinct color.
                    faceModel.BackMaterial = faceBackMat
                    selFaceModel.Geometry = selFaceMesh
                    selFaceModel.Material = selFaceMat
                    selFaceModel.BackMaterial = selFaceBackMat
                    _facetGEOM.Children.Add(faceModel)
                    _facetGEOM.Children.Add(selFaceModel)
                End If
                allGEOM.Children.Add(_facetGEOM)
            End If
            sw.Stop()
            Dim faceTime As Long = sw.ElapsedMilliseconds
            ' The lights are added after the geometry on every call, because the Clear at the
            ' start removed them too.
            Fixer_Group3D.Children.Add(allGEOM)
            Fixer_Group3D.Children.Add(_lights)
            sw.Stop()
            changed = ""
            If faces Is Nothing Then
                fCount = 0
            Else
                fCount = faces.Count
            End If
            If edges Is Nothing Then
                eCount = 0
            Else
                eCount = edges.Count
            End If
            If vertices Is Nothing Then
                vCount = 0
            Else
                vCount = vertices.Count
            End If
            ' The asterisk needs both a non-empty change list and _lastChange other than -1; with
            ' 120 faces, 180 edges and 62 vertices, the title reads "F: 120 (E: 180 V: 62) *".
            If (_changes IsNot Nothing AndAlso _changes.Count > 0) And _lastChange > -1 Then
                changed = "*"
            End If
            Title = "F: " & fCount.ToString & " (E: " & eCount.ToString & " V: " & vCount.ToString & ") " & changed
        End If
    End Sub

    ''' <summary>
    ''' Compares integer arrays by content, so two separately built arrays with the same numbers act
    ''' as one dictionary key.
    ''' </summary>
    Private Class IntArrayComparer
        Implements IEqualityComparer(Of Integer())

        Private Function ArrEquals(ByVal x As Integer(), ByVal y As Integer()) As Boolean Implements IEqualityComparer(Of Integer()).Equals
            ' Two Nothing arrays are equal, and Nothing never equals an actual array.
            If x Is Nothing OrElse y Is Nothing Then Return x Is y
            If x.Length <> y.Length Then Return False
            For i As Integer = 0 To x.Length - 1
                If x(i) <> y(i) Then Return False
            Next
            Return True
        End Function

        Private Function ArrHash(ByVal obj As Integer()) As Integer Implements IEqualityComparer(Of Integer()).GetHashCode
            Dim h As Integer = 0
            If obj Is Nothing Then Return 0
            For Each v As Integer In obj
                ' The hash depends on order: {3, 7} gives (3 shifted left 5) xor 7 = 103, while
                ' {7, 3} gives 227, which is why et stores both orders explicitly. Left shifts
                ' drop high bits, so long arrays do not overflow.
                h = (h << 5) Xor v
            Next
            Return h
        End Function
    End Class

End Class
