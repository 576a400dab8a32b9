' Editing commands for the window's mesh, plus the helpers that rebuild its derived data. Each
' command reads the current selections (vSelections, eSelections, fSelections) and builds one
' Change. The Change lists facets to create or delete, edges to create or modify, vertex offsets
' or normals to flip. The command appends it to _changes, advances _lastChange, clears the
' selections and applies only that Change through ApplyChanges. The helpers rebuild usage lists,
' face vertex lists, neighbor lists and normals from each face's Edge and Reverse arrays, and
' compact vertex or edge lists while returning old-to-new index maps. UpdateFaceVertices must run
' before UpdateNormalData, because normals are read from VertList.
Option Compare Text

Imports System.Windows.Media.Media3D

Partial Class windowFixer2
    Inherits System.Windows.Window

    ''' <summary>
    ''' Supplies the translated prompts, titles and error messages used by FlattenFacetsVal and
    ''' SplitEdgeByParam.
    ''' </summary>
    Private _lang As moduleLANG.LanguageData

#Region "Edit Functions"

    ''' <summary>
    ''' Builds one triangle from either three selected vertices or three selected edges, and records
    ''' it as a single undoable Change.
    ''' </summary>
    Private Sub CreateFacet()
        Dim newChange = New Change
        Dim createEdge As List(Of Tuple(Of Integer(), Point3D)) = Nothing
        Dim newEdgeIndex As Integer = edges.Count
        Dim createFacet As New List(Of Tuple(Of Integer(), Boolean()))
        Dim newEdgeMemory As New Dictionary(Of Tuple(Of Integer, Integer), Integer)

        ' With three edges, the three corner vertices are derived from the edges and replace any
        ' vertex selection. With any other edge count, an existing selection of exactly three
        ' vertices is used as is.
        If eSelections.Count = 3 Then
            vSelections.Clear()
            ' Whichever end of edge 0 is shared with edge 1 goes second, so vSelections(0) is
            ' always the end of edge 0 that edge 2 must touch. For edges (4,7), (7,9), (9,4) the
            ' ElseIf branch gives [4,7].
            If edges(eSelections(0)).P0 = edges(eSelections(1)).P0 OrElse
                edges(eSelections(0)).P0 = edges(eSelections(1)).P1 Then
                'First edge start with first point
                vSelections.Add(edges(eSelections(0)).P1)
                vSelections.Add(edges(eSelections(0)).P0)
            ElseIf edges(eSelections(0)).P1 = edges(eSelections(1)).P1 OrElse
                edges(eSelections(0)).P1 = edges(eSelections(1)).P0 Then
                vSelections.Add(edges(eSelections(0)).P0)
                vSelections.Add(edges(eSelections(0)).P1)
            Else
                Exit Sub
            End If

            ' The third corner is the far end of edge 2 from vSelections(0). In the example, edge
            ' 2 = (9,4) has P1 = 4, so 9 is added, giving [4,7,9]. If edge 2 does not touch
            ' vSelections(0), nothing is added and the count check below exits.
            If edges(eSelections(2)).P0 = vSelections(0) Then
                vSelections.Add(edges(eSelections(2)).P1)
            ElseIf edges(eSelections(2)).P1 = vSelections(0) Then
                vSelections.Add(edges(eSelections(2)).P0)
            End If

            If vSelections.Count <> 3 Then
                'Failure or edges don't form a facet
                Exit Sub
            End If
        End If

        ' Skipped when fewer or more than three vertices are known, so a wrong selection does
        ' nothing.
        If vSelections.Count = 3 Then
            ' New edges are numbered from edges.Count. newEdgeMemory lets DefineFacet look up an
            ' edge already assigned for a vertex pair.
            createFacet.Add(DefineFacet(
                            New Integer() {vSelections(0), vSelections(1), vSelections(2)},
                            newEdgeIndex, newEdgeMemory, createEdge, Nothing))
            RemoveUpperChanges()
            newChange.createFacet = createFacet
            ' createEdge starts as Nothing and is only attached to the Change once DefineFacet has
            ' given it a value.
            If createEdge IsNot Nothing Then
                newChange.createEdge = createEdge
            End If
            ' The same tail closes every command here. The Change is appended, _lastChange is
            ' moved onto it, and ApplyChanges receives that index as both bounds, so only this new
            ' Change is applied.
            _changes.Add(newChange)
            _lastChange += 1
            ClearSelections(True, True, True, False)
            ApplyChanges(_lastChange, _lastChange, _changes, True)
        End If
    End Sub

    ''' <summary>
    ''' Records deletion of every selected facet; with nothing selected it does nothing.
    ''' </summary>
    Private Sub DeleteFacet()
        If fSelections.Count < 1 Then Exit Sub
        RemoveUpperChanges()
        Dim newChange = New Change()
        ' A separate list is made, so whatever ClearSelections later does to fSelections leaves
        ' the recorded indices intact.
        newChange.deleteFacet = New List(Of Integer)(fSelections)
        _changes.Add(newChange)
        _lastChange += 1
        ClearSelections(True, True, True, False)
        ApplyChanges(_lastChange, _lastChange, _changes, True)
    End Sub

    ''' <summary>
    ''' Swaps the diagonal shared by two adjacent triangles. Two facets across the other diagonal
    ''' replace them, and the old edge slot is reused for the new diagonal.
    ''' </summary>
    Private Sub FlipFacetEdge()
        ' Exactly one edge must be selected, with no facets or vertices.
        If eSelections.Count <> 1 OrElse fSelections.Count > 0 OrElse vSelections.Count > 0 Then Exit Sub
        Dim newChange = New Change
        Dim belongTo As New List(Of Integer)(edges(eSelections(0)).usedBy)
        Dim PerimeterVerts As New List(Of Integer)
        Dim OldEdgeIndex As Integer = eSelections(0)
        Dim PointIndex As Integer
        Dim VertIndex As Integer
        Dim CurrentVertIndex As Integer
        Dim createEdge As List(Of Tuple(Of Integer(), Point3D)) = Nothing
        Dim createFacet As New List(Of Tuple(Of Integer(), Boolean()))
        Dim edgeMemory As New Dictionary(Of Tuple(Of Integer, Integer), Integer)

        ' Only an edge used by exactly two facets can be flipped; boundary edges and edges shared
        ' by three or more facets exit silently.
        If belongTo.Count <> 2 Then Exit Sub
        ' Collects the vertices of both facets that are not on the edge. For two triangles this
        ' yields the two opposite corners, which become the new diagonal. Example: edge (3,8) in
        ' facets [3,8,5] and [8,3,2] gives 5 and 2.
        For Facet As Integer = 0 To 1
            For VertIndex = 0 To faces(belongTo(Facet)).VertList.Count - 1
                If faces(belongTo(Facet)).VertList(VertIndex) <> edges(eSelections(0)).P0 AndAlso
                    faces(belongTo(Facet)).VertList(VertIndex) <> edges(eSelections(0)).P1 Then
                    CurrentVertIndex = faces(belongTo(Facet)).VertList(VertIndex)
                    If Not PerimeterVerts.Contains(CurrentVertIndex) Then
                        PerimeterVerts.Add(CurrentVertIndex)
                    End If
                End If
            Next
        Next
        'needs exactly two. no more, no less
        If PerimeterVerts.Count <> 2 Then
            MsgBox("Error: Incorrect number of perimeter points. If input was correct, please report issue.",
                   MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' The ends are stored ascending, {2,5} in the example, and this order is also the
        ' edgeMemory key and the endpoint order given to modifyEdge.
        Dim newEdgePointIndex() As Integer
        If PerimeterVerts(0) <= PerimeterVerts(1) Then
            newEdgePointIndex = {PerimeterVerts(0), PerimeterVerts(1)}
        Else
            newEdgePointIndex = {PerimeterVerts(1), PerimeterVerts(0)}
        End If

        ' Every facet vertex that is not a perimeter vertex is an end of the old edge. In the
        ' example these are 3 and 8, and each gets one new triangle.
        Dim EndPoints As New List(Of Integer)

        For Facet As Integer = 0 To 1
            For VertIndex = 0 To faces(belongTo(Facet)).VertList.Count - 1
                With faces(belongTo(Facet))
                    If Not EndPoints.Contains(.VertList(VertIndex)) AndAlso
                        Not PerimeterVerts.Contains(.VertList(VertIndex)) Then
                        EndPoints.Add(.VertList(VertIndex))
                    End If
                End With
            Next
        Next
        'needs exactly two. no more, no less
        If EndPoints.Count <> 2 Then
            MsgBox("Error: Incorrect number of end points. If input was correct, please report issue.",
                   MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Seeding edgeMemory maps the new diagonal's vertex pair to the old edge index, so
        ' DefineFacet reuses that edge instead of creating a new one.
        edgeMemory.Add(New Tuple(Of Integer, Integer)(newEdgePointIndex(0), newEdgePointIndex(1)), OldEdgeIndex)

        'Check for index
        PointIndex = OldEdgeIndex
        ' The two triangles list the diagonal in opposite orders, {2,5,3} and {5,2,8} in the
        ' example, so they traverse their shared edge in opposite directions.
        createFacet.Add(DefineFacet(New Integer() {newEdgePointIndex(0), newEdgePointIndex(1), EndPoints(0)},
                                    PointIndex, edgeMemory, createEdge, Nothing))
        createFacet.Add(DefineFacet(New Integer() {newEdgePointIndex(1), newEdgePointIndex(0), EndPoints(1)},
                                    PointIndex, edgeMemory, createEdge, Nothing))

        newChange.createFacet = createFacet
        ' The selected edge keeps its index but is rewritten with the new endpoints and a point
        ' computed by AvgPoint from the two perimeter vertices.
        newChange.modifyEdge = New List(Of Tuple(Of Integer, Integer(), Point3D))
        newChange.modifyEdge.Add(New Tuple(Of Integer, Integer(), Point3D)(
                                 eSelections(0), CType(newEdgePointIndex.Clone, Integer()),
                                 AvgPoint(vertices(PerimeterVerts(0)).RefPoint,
                                          vertices(PerimeterVerts(1)).RefPoint)))
        ' The two original facets are deleted in the same Change, and RequireUpdate is set on it.
        newChange.deleteFacet = New List(Of Integer)(belongTo)
        newChange.RequireUpdate = True
        RemoveUpperChanges()
        _changes.Add(newChange)
        _lastChange += 1
        ClearSelections(True, True, True, False)
        ApplyChanges(_lastChange, _lastChange, _changes, True)
    End Sub

    ''' <summary>
    ''' Records a normal flip for every selected facet, as one Change.
    ''' </summary>
    Private Sub FlipNormal()
        If fSelections.Count < 1 Then Exit Sub
        RemoveUpperChanges()
        Dim newChange = New Change
        newChange.flipNormal = New List(Of Integer)(fSelections)

        _changes.Add(newChange)
        _lastChange += 1
        ClearSelections(True, True, True, False)
        ApplyChanges(_lastChange, _lastChange, _changes, True)
    End Sub

    ''' <summary>
    ''' Fills a hole bounded by at least three selected edges. The edges are chained into an ordered
    ''' vertex loop, and the loop is fanned into triangles from its first vertex.
    ''' </summary>
    Private Sub FillHole()
        Dim newChange = New Change
        Dim createEdge As List(Of Tuple(Of Integer(), Point3D)) = Nothing
        Dim newEdgeIndex As Integer
        Dim newEdgeMemory As New Dictionary(Of Tuple(Of Integer, Integer), Integer)
        If eSelections.Count < 3 Then Exit Sub
        RemoveUpperChanges()
        Dim createFacet As New List(Of Tuple(Of Integer(), Boolean()))
        Dim newFacetIndex, i, j, c As Integer
        newEdgeIndex = edges.Count
        Dim bndrVerts As New List(Of Integer)
        Dim bndrEdges As New List(Of Integer)(eSelections)
        Dim newEdge() As Integer

        ' The first selected edge must already be used by a facet. Its position c in that facet's
        ' Edge array gives the Reverse flag, which decides the loop's direction.
        newFacetIndex = edges(bndrEdges(0)).usedBy(0)
        For i = 0 To faces(newFacetIndex).Edge.Length - 1
            If faces(newFacetIndex).Edge(i) = bndrEdges(0) Then
                c = i
                Exit For
            End If
        Next
        ' A reversed edge is run P0 to P1 by its facet, as GenerateFaceVertList and DefineFacet
        ' read it. The boundary list starts in the opposite direction.
        If faces(newFacetIndex).Reverse(c) Then
            bndrVerts.Add(edges(eSelections(0)).P1)
            bndrVerts.Add(edges(eSelections(0)).P0)
        Else
            bndrVerts.Add(edges(eSelections(0)).P0)
            bndrVerts.Add(edges(eSelections(0)).P1)
        End If

        ' Each pass finds a remaining edge that starts or ends at NextPoint, appends its other end
        ' and removes it from bndrEdges. The search starts at index 1, so the first edge is never
        ' matched again. If no edge connects, the chain stops where it is.
        Dim NextPoint As Integer = bndrVerts.Item(1)
        For i = 1 To bndrEdges.Count - 1
            Dim found As Boolean = False
            For j = 1 To bndrEdges.Count - 1
                ' The For bound is evaluated once, but RemoveAt shortens bndrEdges. This check
                ' stops j from passing the current end of the list.
                If j > bndrEdges.Count - 1 Then Exit For
                With edges(bndrEdges(j))
                    If .P0 = NextPoint Then
                        bndrVerts.Add(.P1)
                        NextPoint = .P1
                        bndrEdges.RemoveAt(j)
                        found = True
                        Exit For
                    ElseIf .P1 = NextPoint Then
                        bndrVerts.Add(.P0)
                        NextPoint = .P0
                        bndrEdges.RemoveAt(j)
                        found = True
                        Exit For
                    End If
                End With
            Next
            If Not found Then Exit For
        Next
        ' A closed loop returns to its start vertex, so that duplicate is dropped. For loop
        ' 10-11-12-13-10 this leaves [10,11,12,13].
        If bndrVerts(0) = bndrVerts(bndrVerts.Count - 1) Then
            bndrVerts.RemoveAt(bndrVerts.Count - 1)
        End If
        ' n boundary vertices give n-2 triangles sharing bndrVerts(0). [10,11,12,13] yields
        ' {10,11,12} and {10,12,13}.
        For i = 1 To bndrVerts.Count - 2
            newEdge = {bndrVerts(0), bndrVerts(i), bndrVerts(i + 1)}
            createFacet.Add(DefineFacet(newEdge, newEdgeIndex, newEdgeMemory, createEdge, Nothing))
        Next
        newChange.createFacet = createFacet
        If createEdge IsNot Nothing Then
            newChange.createEdge = createEdge
        End If
        _changes.Add(newChange)
        _lastChange += 1
        ClearSelections(True, True, True, False)
        ApplyChanges(_lastChange, _lastChange, _changes, True)
    End Sub

    ''' <summary>
    ''' Projects every vertex of the second and later selected facets onto the plane of the first
    ''' selected facet.
    ''' </summary>
    Private Sub FlattenFacets1st()
        Dim verts As New List(Of Integer)
        Dim points As New List(Of Point3D)
        If fSelections.Count < 2 Then Exit Sub
        RemoveUpperChanges()
        ' Vector3D is a structure, so normalizing this local copy leaves the facet's stored Normal
        ' unchanged.
        Dim norm As Vector3D = faces(fSelections(0)).Normal
        norm.Normalize()
        Dim pnt As Point3D = vertices(faces(fSelections(0)).VertList(0)).RefPoint
        ' dd makes the plane equation n·p + dd = 0 hold for the first facet's first vertex.
        Dim dd As Double = -(pnt.X * norm.X + pnt.Y * norm.Y + pnt.Z * norm.Z)

        ' Starts at 1: vertices of the first facet are gathered only if they also belong to
        ' another selected facet. Each vertex is listed once.
        For s1 = 1 To fSelections.Count - 1
            With faces(fSelections(s1))
                For s2 = 0 To .VertList.Count - 1
                    If Not verts.Contains(.VertList(s2)) Then
                        verts.Add(.VertList(s2))
                        points.Add(vertices(.VertList(s2)).RefPoint)
                    End If
                Next
            End With
        Next
        Dim newPoints As New List(Of Vector3D)
        For s1 = 0 To verts.Count - 1
            Dim pnt2 As Point3D = points(s1)
            ' The offset is minus the signed distance to the plane, along the normal. Normal
            ' (0,0,1) through z=2 gives dd=-2. Point (1,1,5) then gets -(5)-(-2) = -3, an offset
            ' of (0,0,-3) that lands it on z=2.
            Dim SB As Vector3D = Vector3D.Multiply(-(pnt2.X * norm.X + pnt2.Y * norm.Y + pnt2.Z * norm.Z) - dd, norm)
            newPoints.Add(SB)
        Next
        RemoveUpperChanges()
        Dim newChange = New Change
        ' moveVertex holds per-vertex displacement vectors, not target positions.
        newChange.moveVertex = New List(Of Tuple(Of Integer, Vector3D))
        For s1 = 0 To verts.Count - 1
            Dim entry As New Tuple(Of Integer, Vector3D)(verts(s1), newPoints(s1))
            newChange.moveVertex.Add(entry)
        Next
        _changes.Add(newChange)
        _lastChange += 1

        ClearSelections(True, True, True, False)
        ApplyChanges(_lastChange, _lastChange, _changes, True)
    End Sub

    ''' <summary>
    ''' Projects every vertex of all selected facets onto a plane typed in as a point and a normal.
    ''' The projection is the same as in FlattenFacets1st, but the first facet is included and the
    ''' plane comes from the user.
    ''' </summary>
    Private Sub FlattenFacetsVal()
        Dim verts As New List(Of Integer)
        Dim points As New List(Of Point3D)
        If fSelections.Count < 2 Then Exit Sub
        Dim Inputstring As String

        Dim norm As Vector3D
        Dim pnt As Point3D
        Dim dd As Double
        Dim s1, s2 As Integer

        Inputstring = InputBox(_lang.Translate("Please enter Point in Plane", ": "),
                               _lang.Translate("Define Plane", " "),
                               New Point3D(0, 0, 0).ToString)

        ' InputBox returns an empty string when cancelled, so an empty reply leaves silently,
        ' before any Change is made.
        If Inputstring = "" Then Exit Sub
        Try
            pnt = Point3D.Parse(Inputstring)
        Catch ex As Exception
            MsgBox(_lang.Translate("Input not understood"), MsgBoxStyle.Critical,
                   _lang.Translate("Error Parsing Point Information"))
            Exit Sub
        End Try
        Inputstring = InputBox(_lang.Translate("Please enter Plane Normal", ": "),
                               _lang.Translate("Define Plane", " "),
                               New Vector3D(0, 0, 1).ToString)
        If Inputstring = "" Then Exit Sub
        Try
            norm = Vector3D.Parse(Inputstring)
        Catch ex As Exception
            MsgBox(_lang.Translate("Input not understood"), MsgBoxStyle.Critical,
                   _lang.Translate("Error Parsing Vector Information"))
            Exit Sub
        End Try

        norm.Normalize()
        dd = -(pnt.X * norm.X + pnt.Y * norm.Y + pnt.Z * norm.Z)

        ' Here the loop starts at 0, so the first selected facet is moved as well, yet two
        ' selections are still required.
        For s1 = 0 To fSelections.Count - 1
            With faces(fSelections(s1))
                For s2 = 0 To .VertList.Count - 1
                    If Not verts.Contains(.VertList(s2)) Then
                        verts.Add(.VertList(s2))
                        points.Add(vertices(.VertList(s2)).RefPoint)
                    End If
                Next
            End With
        Next
        Dim newPoints As New List(Of Vector3D)
        For s1 = 0 To verts.Count - 1
            Dim pnt2 As Point3D = points(s1)
            Dim SB As Vector3D = Vector3D.Multiply(-(pnt2.X * norm.X + pnt2.Y * norm.Y + pnt2.Z * norm.Z) - dd, norm)
            newPoints.Add(SB)
        Next
        RemoveUpperChanges()
        Dim newChange = New Change
        newChange.moveVertex = New List(Of Tuple(Of Integer, Vector3D))
        For s1 = 0 To verts.Count - 1
            Dim entry As New Tuple(Of Integer, Vector3D)(verts(s1), newPoints(s1))
            newChange.moveVertex.Add(entry)
        Next
        _changes.Add(newChange)
        _lastChange += 1

        ClearSelections(True, True, True, False)
        ApplyChanges(_lastChange, _lastChange, _changes, True)
    End Sub

    ''' <summary>
    ''' Splits the first selected edge at ratio 0.5. SplitEdgeOperation builds the Change, and this
    ''' method records and applies it.
    ''' </summary>
    Private Sub SplitEdge()
        If eSelections IsNot Nothing AndAlso eSelections.Count >= 1 Then
            Dim edgeIndex As Integer = eSelections(0)
            RemoveUpperChanges()
            ' Only eSelections(0) is used; other selected edges are ignored.
            Dim newChange As Change = SplitEdgeOperation(0.5, edgeIndex)
            newChange.RequireUpdate = True
            _changes.Add(newChange)
            _lastChange += 1
            ClearSelections(True, True, True, False)
            ApplyChanges(_lastChange, _lastChange, _changes, True)
        End If
    End Sub

    ''' <summary>
    ''' Like SplitEdge, but the ratio is typed in. The parsed value is passed to SplitEdgeOperation
    ''' unchanged.
    ''' </summary>
    Private Sub SplitEdgeByParam()
        If eSelections.Count < 1 Then Exit Sub
        Dim InputString As String
        Dim InputPosition As Double
        InputString = InputBox(_lang.Translate("Enter Split Ratio", " :"), _lang.Translate("Split Edge by parameter"), 0.5F.ToString)
        ' An empty reply, as from Cancel, also fails TryParse and shows the error message.
        If Not Double.TryParse(InputString, InputPosition) Then
            MsgBox(_lang.Translate("Input not understood"), MsgBoxStyle.Critical, _lang.Translate("Error Parsing Value Information"))
            Exit Sub
        End If

        Dim selection As Integer = eSelections(0)
        RemoveUpperChanges()
        Dim newChange As Change = SplitEdgeOperation(InputPosition, selection)
        newChange.RequireUpdate = True
        _changes.Add(newChange)
        _lastChange += 1

        ClearSelections(True, True, True, False)
        ApplyChanges(_lastChange, _lastChange, _changes, True)
    End Sub

    ''' <summary>
    ''' Rebuilds edge and vertex usage from scratch using only the faces' Edge arrays. Edges or
    ''' vertices that no face reaches end with empty lists.
    ''' </summary>
    Private Sub updateVertexEdgeUseBy()
        For i1 = 0 To vertices.Count - 1
            vertices(i1).usedByEdge = New List(Of Integer)
            vertices(i1).usedByFace = New List(Of Integer)
        Next
        For i1 = 0 To edges.Count - 1
            edges(i1).usedBy = New List(Of Integer)
        Next
        ' Each face registers through each of its edges. A vertex is therefore offered the same
        ' face once per incident edge of that face, and AddFaceUse and AddEdgeUse receive those
        ' repeats.
        For i1 = 0 To faces.Count - 1
            With faces(i1)
                For i2 = 0 To .Edge.Length - 1
                    Dim i3 As Integer = .Edge(i2)
                    edges(i3).AddFaceUse(i1)
                    vertices(edges(i3).P0).AddFaceUse(i1)
                    vertices(edges(i3).P1).AddFaceUse(i1)
                    vertices(edges(i3).P0).AddEdgeUse(i3)
                    vertices(edges(i3).P1).AddEdgeUse(i3)
                Next
            End With
        Next
    End Sub

    ''' <summary>
    ''' Same vertex rebuild as updateVertexEdgeUseBy, but edges' usedBy lists are left as they are.
    ''' </summary>
    Private Sub updateVertexUseBy()
        For i1 = 0 To vertices.Count - 1
            vertices(i1).usedByEdge = New List(Of Integer)
            vertices(i1).usedByFace = New List(Of Integer)
        Next
        For i1 = 0 To faces.Count - 1
            With faces(i1)
                For i2 = 0 To .Edge.Length - 1
                    Dim i3 As Integer = .Edge(i2)
                    vertices(edges(i3).P0).AddFaceUse(i1)
                    vertices(edges(i3).P1).AddFaceUse(i1)
                    vertices(edges(i3).P0).AddEdgeUse(i3)
                    vertices(edges(i3).P1).AddEdgeUse(i3)
                Next
            End With
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds only each edge's usedBy list, from every face that lists the edge.
    ''' </summary>
    Private Sub updateEdgeUseBy()
        For i2 = 0 To edges.Count - 1
            edges(i2).usedBy = New List(Of Integer)
        Next
        For i = 0 To faces.Count - 1
            With faces(i)
                For i2 = 0 To .Edge.Length - 1
                    edges(.Edge(i2)).AddFaceUse(i)
                Next
            End With
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds every face's VertList from its Edge and Reverse arrays, so its length always equals
    ''' Edge.Length.
    ''' </summary>
    Private Sub UpdateFaceVertices()
        For i1 = 0 To faces.Count - 1
            With faces(i1)
                .VertList.Clear()
                ' VertList(i) is the start of Edge(i) in traversal order: P0 if reversed, P1
                ' otherwise. An unreversed edge runs from P1 to P0.
                For i2 = 0 To .Edge.Length - 1
                    If .Reverse(i2) Then
                        .VertList.Add(edges(.Edge(i2)).P0)
                    Else
                        .VertList.Add(edges(.Edge(i2)).P1)
                    End If
                Next
            End With
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds every face's Neighbor list. The underlying usage lists are rebuilt first only when
    ''' UpdateNeighborData is True; otherwise they must already be current.
    ''' </summary>
    Private Sub UpdateNeighborInfo(Optional UseVertexNeighbor As Boolean = False, Optional UpdateNeighborData As Boolean = False)
        Dim j, j2, i1 As Integer
        Dim neighborList As New List(Of Integer)
        If UpdateNeighborData Then
            If UseVertexNeighbor Then
                updateVertexUseBy()
            Else
                updateEdgeUseBy()
            End If
        End If
        For i1 = 0 To faces.Count - 1
            faces(i1).Neighbor = New List(Of Integer)
        Next

        ' Vertex mode counts faces that share only a corner as neighbors; edge mode needs a shared
        ' edge. The face itself is skipped in both modes.
        If UseVertexNeighbor Then
            For i = 0 To faces.Count - 1
                With faces(i)
                    For j = 0 To .VertList.Count - 1
                        neighborList = vertices(.VertList(j)).usedByFace
                        For j2 = 0 To neighborList.Count - 1
                            If neighborList(j2) <> i Then .AddNeighbor(neighborList(j2))
                        Next
                    Next
                End With
            Next
        Else
            For i = 0 To faces.Count - 1
                With faces(i)
                    For j = 0 To .Edge.Length - 1
                        neighborList = edges(.Edge(j)).usedBy
                        For j2 = 0 To neighborList.Count - 1
                            If neighborList(j2) <> i Then .AddNeighbor(neighborList(j2))
                        Next
                    Next
                End With
            Next
        End If
    End Sub

    ''' <summary>
    ''' Keeps only faces none of whose edge indices is -1, the marker RemoveCollapsedEdges gives
    ''' dropped edges.
    ''' </summary>
    Private Function RemoveZeroAreaFaces(_faces As List(Of gFace)) As List(Of gFace)
        RemoveZeroAreaFaces = New List(Of gFace)
        For i = 0 To _faces.Count - 1
            If Not _faces(i).Edge.Contains(-1) Then
                RemoveZeroAreaFaces.Add(_faces(i))
            End If
        Next
    End Function

    ''' <summary>
    ''' Drops edges whose two ends are the same vertex. It returns the kept clones and a map from
    ''' every old index to its new index, or -1 if dropped.
    ''' </summary>
    Private Function RemoveCollapsedEdges(_edges As List(Of gEdge)) _
        As Tuple(Of List(Of gEdge), Dictionary(Of Integer, Integer))
        Dim newIndex As Integer = 0
        Dim return1 As New List(Of gEdge)
        Dim memory As New Dictionary(Of Integer, Integer)
        For i = 0 To _edges.Count - 1
            With _edges(i)
                ' Example: edges (1,2), (3,3), (2,4) give two edges and the map {0:0, 1:-1, 2:1}.
                If .P0 <> .P1 Then
                    return1.Add(_edges(i).Clone)
                    memory.Add(i, newIndex)
                    newIndex += 1
                Else
                    memory.Add(i, -1)
                End If
            End With
        Next
        Return New Tuple(Of List(Of gEdge), Dictionary(Of Integer, Integer))(return1, memory)
    End Function

    ''' <summary>
    ''' Merges vertices whose RefPoint is exactly equal, keeping the first occurrence. The map sends
    ''' every old index to its surviving index.
    ''' </summary>
    Private Function RemoveIdenticalVertices(_vertices As List(Of gVertex)) _
        As Tuple(Of List(Of gVertex), Dictionary(Of Integer, Integer))
        Dim newVert As New List(Of gVertex)
        Dim vertLoc As New Dictionary(Of Windows.Media.Media3D.Point3D, Integer)
        Dim revTranslation As New Dictionary(Of Integer, Integer)
        Dim newIndex As Integer = 0
        Dim vIndex As Integer

        For i = 0 To _vertices.Count - 1
            ' The dictionary compares Point3D values exactly, so points that differ by any
            ' rounding stay separate. Example: points A, B, A give two vertices and the map {0:0,
            ' 1:1, 2:0}.
            If Not vertLoc.TryGetValue(_vertices(i).RefPoint, vIndex) Then
                vertLoc.Add(_vertices(i).RefPoint, newIndex)
                newVert.Add(_vertices(i))
                revTranslation.Add(i, newIndex)
                newIndex += 1
            Else
                revTranslation.Add(i, vIndex)
            End If
        Next

        Return New Tuple(Of List(Of gVertex), Dictionary(Of Integer, Integer))(newVert, revTranslation)
    End Function

    ''' <summary>
    ''' Keeps the first edge for each SortedTuple key of its endpoints and maps every old index to
    ''' the surviving index. It can also collect the facets that used discarded duplicates.
    ''' </summary>
    Private Function RemoveIdenticalEdges(_edges As List(Of gEdge), Optional GenerateListOfAffectedFaces As Boolean = False) _
                    As Tuple(Of List(Of gEdge), List(Of Integer), Dictionary(Of Integer, Integer))
        Dim newEdges As New List(Of gEdge)
        Dim edgeTranslation As New Dictionary(Of Integer, Integer)
        Dim vertList As New Dictionary(Of Tuple(Of Integer, Integer), Integer)
        Dim newIndex As Integer = 0
        Dim i4, i5 As Integer
        Dim TupleKey As Tuple(Of Integer, Integer)
        Dim FacetAffected As New List(Of Integer)

        For i = 0 To _edges.Count - 1
            With _edges(i)
                TupleKey = SortedTuple(.P0, .P1)
                If Not vertList.TryGetValue(TupleKey, i5) Then
                    newEdges.Add(_edges(i))
                    vertList.Add(TupleKey, newIndex)
                    edgeTranslation.Add(i, newIndex)
                    newIndex += 1
                Else
                    ' Only facets of the discarded edges are collected, not those of the edge that
                    ' survives. An edge with no usedBy list adds nothing.
                    If GenerateListOfAffectedFaces AndAlso .usedBy IsNot Nothing Then
                        For i4 = 0 To .usedBy.Count - 1
                            If Not FacetAffected.Contains(.usedBy(i4)) Then
                                FacetAffected.Add(.usedBy(i4))
                            End If
                        Next
                    End If
                    edgeTranslation.Add(i, i5)
                End If
            End With
        Next

        Return New Tuple(Of List(Of gEdge), List(Of Integer), Dictionary(Of Integer, Integer))(newEdges, FacetAffected, edgeTranslation)
    End Function

    ''' <summary>
    ''' Sets each face's unit normal from its first three VertList vertices, so every face needs at
    ''' least three.
    ''' </summary>
    Private Sub UpdateNormalData()
        Dim p1 As Point3D
        Dim u1, v1, n1 As Vector3D
        For i1 = 0 To faces.Count - 1
            With faces(i1)
                p1 = vertices(.VertList(0)).RefPoint
                u1 = Point3D.Subtract(vertices(.VertList(1)).RefPoint, p1)
                v1 = Point3D.Subtract(vertices(.VertList(2)).RefPoint, p1)
                ' The cross product of (v1-v0) and (v2-v0) follows the right-hand rule, so the
                ' normal's direction depends on VertList order. For (0,0,0), (1,0,0), (0,1,0) it
                ' is (0,0,1).
                n1 = Vector3D.CrossProduct(u1, v1)
                n1.Normalize()
                .Normal = n1
            End With
        Next
    End Sub
#End Region

End Class
