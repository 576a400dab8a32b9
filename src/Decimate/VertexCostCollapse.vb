' Simplifies a triangle mesh by repeatedly collapsing its cheapest edge, re-pointing one
' endpoint's facets and edges at the other, until a target facet count or a cost ceiling is
' reached. The constructor clones the vertex, edge and facet arrays. DefineFreeVertices says which
' vertices may move. UpdateData rebuilds vertex-to-facet links, normals and per-edge costs, and
' CollapseByFinalSize drives the collapses through a CostRanking. Each collapse snapshots the
' surrounding vertices, edges and facets, rewrites the cross-references between the three arrays,
' and writes the snapshot back if a check or a runtime error fails. Nothing is ever removed from
' the arrays: items are switched off through UseFeature, UseEdge and VertUsed, so every index
' stays valid for the life of the object.
Imports System.Windows.Media.Media3D

Namespace Decimate
''' <summary>
''' DefineFreeVertices must be called before CollapseByFinalSize, because GetTargetAndSourceIDs
''' indexes _allowMove by vertex index. UpdateData must also run first, so that each edge's Tag
''' holds its two-element cost array.
''' </summary>
Public Class VertexCostCollapse

#Region " Enums "
    
#End Region

#Region " Events "
    ''' <summary>
    ''' Carries the share, in whole percent, of the reduction from the starting facet count to the
    ''' requested size that is done so far. It starts at 0 and is raised only when that number
    ''' grows.
    ''' </summary>
    Public Event IncrementStatus(ProgressPercentage As Integer)
    ''' <summary>
    ''' Carries a short text at the start of each phase of UpdateData and CollapseByFinalSize.
    ''' </summary>
    Public Event UpdateStatus(StatusMessage As String)
    ''' <summary>
    ''' Raised together with IncrementStatus and carries the running facet count held in
    ''' _currentSize.
    ''' </summary>
    Public Event UpdateSize(CurrentSize As Integer)
#End Region

#Region " Variables "
    'Raw Data
    Private _verts() As Vertex
    ''' <summary>
    ''' Edges refer to vertices through P(0) and P(1), and to facets through AssocFeats. Facets
    ''' refer to vertices through VertexPoints and to edges through Edge. Vertices refer back
    ''' through UsedBy (facet indices, boxed in an ArrayList) and UsedByEdge. A collapse has to keep
    ''' all of these in step, which is why CollapseVertices chains so many small re-referencing
    ''' steps.
    ''' </summary>
    Private _edges() As EdgeGeom
    Private _facets() As FeatureGeom
    ''' <summary>
    ''' One flag per vertex index; a False vertex may still be the target of a collapse, but it is
    ''' never the one that moves.
    ''' </summary>
    Private _allowMove() As Boolean
    Private _startingSize As Integer
    ''' <summary>
    ''' Running count of used facets. MarkUnusedItems, CheckFacetValidity and
    ''' RemoveOverlappingFacets each lower it by one when they switch off a facet that was still in
    ''' use, and CollapseVertices saves and restores it around each attempt.
    ''' </summary>
    Private _currentSize As Integer
    ''' <summary>
    ''' Exponents used in GetEdgeCost: _edgePower is applied to the edge length and _vertexPower to
    ''' the normal angle. With both at 1 the cost is simply length times angle plus the penalty.
    ''' </summary>
    Private _edgePower As Single = 1
    Private _vertexPower As Single = 1

    Private Const _checkForSwitchedNormals As Boolean = True
    Private Const _allowVertexNudge As Boolean = False
    Private Const _performFixes As Boolean = False

#End Region

#Region " Properties "

    ''' <summary>
    ''' Both accessors work on _edgePower. A new value only affects costs computed afterwards, so it
    ''' must be set before UpdateData to reach every edge.
    ''' </summary>
    Public Property SetEdgePower As Single
        Get
            Return _edgePower
        End Get
        Set(value As Single)
            _edgePower = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as SetEdgePower, for the exponent on the angle term.
    ''' </summary>
    Public Property SetVertexPower As Single
        Get
            Return _vertexPower
        End Get
        Set(value As Single)
            _vertexPower = value
        End Set
    End Property

    ''' <summary>
    ''' Counts by scanning every facet's UseFeature flag, so the cost grows with the array size.
    ''' CollapseByFinalSize uses it to confirm the incrementally kept _currentSize.
    ''' </summary>
    Public ReadOnly Property ValidFacets As Integer
        Get
            Dim tri As Integer = 0
            For i As Integer = 0 To _facets.Length - 1
                If _facets(i).UseFeature Then tri += 1
            Next
            Return tri
        End Get
    End Property


    ''' <summary>
    ''' FeatureGeom is a reference type, and Array.Clone copies only the array. The caller gets a
    ''' new array that holds the same facet objects the decimator keeps editing.
    ''' </summary>
    Public ReadOnly Property Facets As FeatureGeom()
        Get
            Return CType(_facets.Clone, FeatureGeom())
        End Get
    End Property

    ''' <summary>
    ''' Returns a new array from Array.Clone, so reassigning its slots does not touch the working
    ''' edge array.
    ''' </summary>
    Public ReadOnly Property Edges As EdgeGeom()
        Get
            Return CType(_edges.Clone, EdgeGeom())
        End Get
    End Property

    ''' <summary>
    ''' Unlike Facets and Edges, this hands out the working array itself, so writes through it
    ''' change the data being decimated.
    ''' </summary>
    Public ReadOnly Property Vertices As Vertex()
        Get
            Return _verts
        End Get
    End Property

    ''' <summary>
    ''' Counts distinct positions with exact Point3D equality, so two vertices that differ by any
    ''' rounding error are counted separately. VertUsed is not consulted, so collapsed vertices
    ''' still count.
    ''' </summary>
    Public ReadOnly Property UniqueVerts As Integer
        Get
            Dim dic As New Dictionary(Of Point3D, Byte)
            For i As Integer = 0 To _verts.Length - 1
                If Not dic.ContainsKey(_verts(i).Location) Then dic.Add(_verts(i).Location, Nothing)
            Next
            Return dic.Count
        End Get
    End Property

    Private _UseZeroCostOption As Boolean = False
    Private _maxCost As Double = [Double].MaxValue
    Private _maxTimeCollapse As Long = 0
    Private _timesCollapse As New List(Of List(Of Long))

#End Region

   
    ''' <summary>
    ''' CollapseByFinalSize stops as soon as the cheapest ranked cost is above this value. The
    ''' default of Double.MaxValue leaves the facet target as the effective limit.
    ''' </summary>
    Public Property MaxCost As Double
        Get
            Return _maxCost
        End Get
        Set(value As Double)
            _maxCost = value
        End Set
    End Property

    ''' <summary>
    ''' Each input element is stored as the result of its own Clone method rather than as the
    ''' caller's instance, in arrays of the same length. An empty input gives an empty working
    ''' array.
    ''' </summary>
    Public Sub New(Vertices() As Vertex, Edges() As EdgeGeom, Facets() As FeatureGeom)

        ReDim _facets(Facets.Length - 1)
        For i As Integer = 0 To _facets.Length - 1
            _facets(i) = Facets(i).Clone
        Next
        ReDim _edges(Edges.Length - 1)
        For i As Integer = 0 To _edges.Length - 1
            _edges(i) = Edges(i).Clone
        Next
        ReDim _verts(Vertices.Length - 1)
        For i As Integer = 0 To Vertices.Length - 1
            _verts(i) = Vertices(i).Clone
        Next

    End Sub

    Public Sub DefineFreeVertices(VertexCanMove() As Boolean)
        ' The flags are copied. A shorter array is padded with False up to the vertex count, so
        ' vertices beyond the supplied flags are treated as fixed; a longer array is kept as it
        ' is.
        _allowMove = CType(VertexCanMove.Clone, Boolean())
        If _allowMove.Length < _verts.Length Then
            ReDim Preserve _allowMove(_verts.Length - 1)
        End If

    End Sub


    ''' <summary>
    ''' Switches every facet and edge back on and takes the resulting count as both the starting
    ''' size and the current size.
    ''' </summary>
    Private Sub GetStartingConditions()
        For i As Integer = 0 To _facets.Length - 1
            _facets(i).UseFeature = True
        Next
        For i As Integer = 0 To _edges.Length - 1
            _edges(i).UseEdge = True
        Next
        _startingSize = ValidFacets
        _currentSize = _startingSize
    End Sub

    ''' <summary>
    ''' Facet normals are normalized first because UpdateVertexNormal averages them, so each vertex
    ''' normal becomes an average of unit vectors.
    ''' </summary>
    Private Sub NormalizeFacetNormals()

        'Prep steps
        For i As Integer = 0 To _facets.Length - 1
            _facets(i).Normal.Normalize()
        Next
        ' At this point UseFeature still holds whatever the caller supplied, because UpdateData
        ' calls GetStartingConditions only afterwards, and UpdateVertexNormal averages only facets
        ' flagged as used.
        For i As Integer = 0 To _verts.Length - 1
            UpdateVertexNormal(i)
        Next

    End Sub

    ''' <summary>
    ''' Marks an edge fixed (AssocBody -1) when neither endpoint may move, then spreads the mark to
    ''' every edge of any facet that has two or more fixed edges. Example: a facet with edges a, b
    ''' and c, where a and b are fixed, gets c marked too. Facets are visited in index order, so a
    ''' newly marked edge can tip a later facet over the threshold but not one already passed.
    ''' _allowMove must be set first.
    ''' </summary>
    Private Sub DefineFixedEdges()
        For i As Integer = 0 To _edges.Length - 1
            If Not _allowMove(_edges(i).P(0)) AndAlso Not _allowMove(_edges(i).P(1)) Then
                _edges(i).AssocBody = -1
            Else
                _edges(i).AssocBody = 0
            End If
        Next

        For i As Integer = 0 To _facets.Length - 1
            Dim fixedEdgeCount As Integer = 0
            For j As Integer = 0 To _facets(i).Edge.Length - 1
                If _edges(_facets(i).Edge(j)).AssocBody = -1 Then
                    fixedEdgeCount += 1
                    ' Two fixed edges settle the question, so counting stops there.
                    If fixedEdgeCount > 1 Then Exit For
                End If
            Next
            If fixedEdgeCount > 1 Then
                For j As Integer = 0 To _facets(i).Edge.Length - 1
                    _edges(_facets(i).Edge(j)).AssocBody = -1
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Must run after construction and before CollapseByFinalSize. It rebuilds UsedBy, prepares the
    ''' normals, switches every facet and edge on, and writes each edge's Tag. UsedByEdge is not
    ''' rebuilt here and has to arrive already filled in on the input vertices, since
    ''' CollapseVertices walks it.
    ''' </summary>
    Public Sub UpdateData()
        

        RaiseEvent UpdateStatus("Transferring Data...")
        ' UsedBy has to be rebuilt before the normals, because UpdateVertexNormal averages over
        ' the facets it lists.
        UpdateAllVertexUseByData()
  
        NormalizeFacetNormals()
        GetStartingConditions()

        ' Costs come last because GetEdgeCost reads the vertex normals, the UsedBy counts and the
        ' facet normals prepared by the calls above.
        GenerateEdgeCosts()

    End Sub

    ''' <summary>
    ''' Repeatedly takes the cheapest ranked edge, tries to collapse it and adjusts the ranking. It
    ''' stops when the facet count reaches FinalFacetSize, when the cheapest cost exceeds MaxCost,
    ''' or after one attempt per entry of _edges.
    ''' </summary>
    Public Sub CollapseByFinalSize(FinalFacetSize As Integer)
        Dim i As Integer
        Dim collapeseCount As Integer = 0
        Dim lastStatusMessage As Integer = -1
        Dim lowestVerts As List(Of Tuple(Of Double, Integer))

        RaiseEvent UpdateStatus("Checking Initial Collapses")
        ' Every used edge is ranked by the smaller of its two directional costs; edges with a NaN
        ' cost are left out.
        lowestVerts = FindLowestVertexCosts()

        ' A fresh ranking is built on each call, replacing whatever earlier collapses left in it.
        _ranking = New CostRanking
        For i = 0 To lowestVerts.Count - 1
            _ranking.TryAdd(lowestVerts(i).Item1, lowestVerts(i).Item2)
        Next

        Dim initialFacetCount As Integer = ValidFacets
        _currentSize = initialFacetCount
        RaiseEvent UpdateStatus("Collapsing Facet Edges")
        ' Each pass takes its edge from the ranking, so the For Each only caps the number of
        ' attempts, successful or not, at the number of edges.
        For Each edge As EdgeGeom In _edges
            Dim edgeIndex As Integer = _ranking.NextSmallestIndex

            ' The stop test compares the current smallest ranked cost with MaxCost before any
            ' other work is done.
            If _ranking.SmallestValue > _maxCost Then Exit For

            ' _currentSize is kept incrementally, so reaching the target triggers an exact recount
            ' with ValidFacets. Only a confirmed count at or below FinalFacetSize ends the loop;
            ' otherwise the recount replaces the tracked value and collapsing goes on.
            If _currentSize <= FinalFacetSize Then
                Dim currentFacets As Integer = ValidFacets
                If currentFacets <= FinalFacetSize Then Exit For
                _currentSize = currentFacets
            Else
                ' Share of the required reduction already done. Example: 1000 facets at the start,
                ' a target of 400 and 700 now give 1 - 300/600 = 0.5, reported as 50. This branch
                ' runs only while _currentSize is above FinalFacetSize.
                Dim newPercentage As Integer = CType(((1 - (_currentSize - FinalFacetSize) / (initialFacetCount - FinalFacetSize)) * 100), Integer)
                If newPercentage > lastStatusMessage Then
                    lastStatusMessage = newPercentage
                    RaiseEvent IncrementStatus(newPercentage)
                    RaiseEvent UpdateSize(_currentSize)
                End If
            End If
            ' Entry 0 is the vertex to move and entry 1 the vertex it moves onto. A negative entry
            ' 0 means nothing can move; see GetTargetAndSourceIDs.
            Dim index() As Integer = GetTargetAndSourceIDs(edgeIndex)

            If index(0) > -1 Then
                ' The cost is captured before CollapseVertices runs, because the collapsed edge's
                ' own entry has to be removed under the cost it was ranked with.
                Dim edgeCost As Double = _ranking.SmallestValue
                If CollapseVertices(index(0), index(1), edgeIndex, True) Then
                    collapeseCount += 1
                    _ranking.TryRemove(edgeCost, edgeIndex)

                Else
                    ' A failed collapse leaves the mesh as it was. The entry is dropped so the
                    ' same edge is not retried at once. The edge keeps its Tag and returns to the
                    ' ranking only if a later collapse re-costs it.
                    _ranking.TryRemove(_ranking.SmallestValue, edgeIndex)

                    Continue For
                End If
                

            Else
                ' Reached for an index of -1 (result -2), for an edge already switched off, or for
                ' an edge whose cheaper endpoint is fixed. The entry is discarded, and the edge's
                ' other direction is not tried.
                If Not _ranking.TryRemoveSmallest Then
                    'the collection couldn't be removed because it is no longer the smallest
                    'so, just continue
                    Continue For
                End If
               
            End If

        Next

    End Sub

    Private _temp0 As Integer = 8200
    Private _tempIter As Integer = 0
    Private _tempIteratingOnZeros As Boolean
    ''' <summary>
    ''' Holds edge indices keyed by cost. CollapseByFinalSize fills it, and each successful
    ''' CollapseVertices swaps the old costs of every edge it touched for new ones.
    ''' </summary>
    Private _ranking As New CostRanking

    ''' <summary>
    ''' Collapses MoveVertex onto TargetVertex by rewriting references, not positions. MoveVertex's
    ''' surviving facets and edges are re-pointed at TargetVertex. The two facets on CollapsedEdge
    ''' and the MoveVertex-side edges they duplicate are switched off. Normals and costs around the
    ''' collapse are then recomputed. The result is True on success. Any failed check or runtime
    ''' error restores the snapshot and gives False.
    ''' </summary>
    Private Function CollapseVertices(MoveVertex As Integer, TargetVertex As Integer, CollapsedEdge As Integer, UpdateRankingData As Boolean) As Boolean

        _tempIter += 1

        ' A vertex cannot collapse onto itself; this test returns before any snapshot is taken.
        If MoveVertex = TargetVertex Then Return False
        Dim i As Integer, j As Integer
        Dim verts As New Dictionary(Of Integer, Vertex)
        Dim vertsPreserve As New Dictionary(Of Integer, Vertex)
        Dim newPoints As New Dictionary(Of Integer, Vertex)

        Dim badVert As New Dictionary(Of Integer, Byte)
        Dim oldNewPoints As New Dictionary(Of Integer, Byte)

        Dim oldFacets As New Dictionary(Of Integer, FeatureGeom)
        Dim oldEdges As New Dictionary(Of Integer, EdgeGeom)
        Dim oldCurrentSize As Integer = _currentSize

        ' Get the current vertices
        For i = 0 To _verts(MoveVertex).UsedByEdge.Count - 1
            For j = 0 To 1
                ' Snapshot step one clones each endpoint of each edge at MoveVertex, and below at
                ' TargetVertex, once. This covers both collapse vertices and their direct
                ' neighbours.
                Dim v As Integer = _edges(_verts(MoveVertex).UsedByEdge(i)).P(j)

                If Not verts.ContainsKey(v) Then
                    verts.Add(v, _verts(v).Clone)
                End If
            Next
        Next
        For i = 0 To _verts(TargetVertex).UsedByEdge.Count - 1
            For j = 0 To 1
                Dim v As Integer = _edges(_verts(TargetVertex).UsedByEdge(i)).P(j)

                If Not verts.ContainsKey(v) Then
                    verts.Add(v, _verts(v).Clone)
                End If
            Next
        Next

        ' Get the opposing vertices
        Dim vertex As KeyValuePair(Of Integer, Vertex)
        ' Step two widens the snapshot by one more ring: the endpoints of every edge of those
        ' vertices. They are gathered in a separate dictionary because adding to verts while
        ' enumerating it would throw.
        For Each vertex In verts
            For i = 0 To _verts(vertex.Key).UsedByEdge.Count - 1
                For j = 0 To 1
                    Dim v As Integer = _edges(_verts(vertex.Key).UsedByEdge(i)).P(j)
                    If Not newPoints.ContainsKey(v) Then newPoints.Add(v, _verts(v).Clone)

                Next
            Next
        Next

        For Each newPoint In newPoints
            If Not verts.ContainsKey(newPoint.Key) Then verts.Add(newPoint.Key, newPoint.Value)
        Next

        ' Step three clones every facet used by any snapshotted vertex, plus each edge of those
        ' facets; badVert only records which facets are already done. Rollback writes these clones
        ' back.
        For Each v1 In verts
            For i = 0 To _verts(v1.Key).UsedBy.Count - 1
                Dim facet As Integer = CInt(_verts(v1.Key).UsedBy(i))

                If Not badVert.ContainsKey(facet) Then
                    If Not oldFacets.ContainsKey(facet) Then oldFacets.Add(facet, _facets(facet).Clone)
                    For j = 0 To _facets(facet).Edge.Length - 1
                        Dim edge As Integer = _facets(facet).Edge(j)
                        If Not oldEdges.ContainsKey(edge) Then oldEdges.Add(edge, _edges(edge).Clone)
                    Next

                    badVert.Add(facet, 1)
                End If
            Next
        Next

        ' From here on, any runtime error jumps to Rollback instead of propagating to the caller.
        On Error GoTo Rollback
        ' Points now have all the cloned starting data

        Dim edgesInvolved As List(Of Integer)
        Dim originalEdgesInvolved As List(Of Integer)
        Dim originalCosts As List(Of Double)
        Dim opposingVertices As List(Of Integer)
        Dim associatedFacets As List(Of Integer), oldAssociatedFacets As List(Of Integer)
        Dim holeVertices As List(Of Integer)
        Dim duplicatedEdges As Dictionary(Of Integer, Integer), preEditDuplicatedEdges As Dictionary(Of Integer, Integer)
        Dim facetsRecheck As List(Of Integer)

        'Perform an additional check on the facets to see that this won't cause a flip.  If it does, discard.

        'see if this move can be done and an edge removed from consideration


        edgesInvolved = GetAssociatedEdges(New Integer() {MoveVertex, TargetVertex}, CollapsedEdge)
        ' edgesInvolved holds every edge at either vertex except the collapsed one. It is filtered
        ' later, so an unfiltered copy is kept. Its old ranking entries are removed using
        ' originalCosts, which must be read before UpdateEdgeCosts rewrites the Tags.
        originalEdgesInvolved = New List(Of Integer)(edgesInvolved)
        originalCosts = GetOriginalCosts(edgesInvolved)
        ' The facets on the collapsed edge are the ones that degenerate and get switched off.
        associatedFacets = GetAssociatedFacets(CollapsedEdge)
        opposingVertices = GetOpposingVertices(TargetVertex, MoveVertex, CollapsedEdge)
        ' Two opposing vertices are needed, one from each facet on the edge. An edge with a single
        ' facet therefore never collapses and falls through to Rollback.
        If opposingVertices.Count >= 2 Then
            ' The opposing vertices that have exactly three edges, or Nothing when there are none.
            holeVertices = GetHoleVertices(opposingVertices, MoveVertex, TargetVertex)
            ' Maps each edge from MoveVertex to an opposing vertex onto the matching edge from
            ' TargetVertex, the pair that coincides once MoveVertex is replaced. Nothing means a
            ' TargetVertex-side edge is missing, and control falls to Rollback.
            duplicatedEdges = GetDuplicatedEdges(TargetVertex, MoveVertex, opposingVertices)
            If duplicatedEdges IsNot Nothing Then
                If duplicatedEdges.Count = 1 Then
                    Dim v As KeyValuePair(Of Integer, Integer) = duplicatedEdges.First
                    ' A single entry with key -1 means the MoveVertex-side edge was not found.
                    If v.Key < 0 Then GoTo Rollback
                End If
                ' Returns the edges of any removed three-edge opposing vertex, or Nothing. It
                ' changes associatedFacets, duplicatedEdges and opposingVertices in place, so the
                ' calls below see the adjusted lists.
                facetsRecheck = UpdateTetraCollapseItems(holeVertices, opposingVertices, associatedFacets, duplicatedEdges, CollapsedEdge, MoveVertex, TargetVertex)
                ' Copy of the replacement map as it stands now, before CombineEdgeUseInTarget
                ' temporarily adds the collapsed edge to duplicatedEdges. ReReferenceFacetsInEdges
                ' uses this copy.
                Dim tempReplaceEdges As New Dictionary(Of Integer, Integer)(duplicatedEdges)
                ' The surviving facets of the two vertices. They are gathered while MoveVertex's
                ' UsedBy still lists its own facets, and later steps re-edge and re-normal exactly
                ' these.
                oldAssociatedFacets = GetAssociatedFacets(New Integer() {MoveVertex, TargetVertex}, associatedFacets)
                ' Discarded duplicate edges and the removed vertices' edges must not be re-costed.
                edgesInvolved = ExcludeCollapsedEdgeFromAssociatedEdges(edgesInvolved, duplicatedEdges, facetsRecheck)
                Dim deletedFacets As List(Of Integer) = Nothing
                ' Order matters. The collapsed facets and discarded edges are first taken out of
                ' the opposing vertices' lists. Then MoveVertex's lists are merged into
                ' TargetVertex's. Only after that are facet and edge references rewritten by
                ' walking TargetVertex's merged lists and MoveVertex's edge list, which is left
                ' intact.
                RemoveFacetsFromOpposingVertices(opposingVertices, associatedFacets)
                RemoveEdgesFromOpposingVertices(opposingVertices, duplicatedEdges, facetsRecheck)
                CombineFacetUseInTarget(TargetVertex, MoveVertex, associatedFacets, deletedFacets)
                CombineEdgeUseInTarget(TargetVertex, MoveVertex, CollapsedEdge, duplicatedEdges, facetsRecheck)
                ReReferenceEdgesInFacets(oldAssociatedFacets, duplicatedEdges)
                ' Facets that now list TargetVertex twice fail CheckFacetValidity and are switched
                ' off inside this call.
                ReReferenceVerticesInFacets(TargetVertex, MoveVertex)
                ReReferenceVerticesInEdges(TargetVertex, MoveVertex)
                ReReferenceFacetsInEdges(tempReplaceEdges, associatedFacets)
                ' Switches off MoveVertex, the collapsed edge, the collapsed facets (lowering
                ' _currentSize once per facet) and the discarded key edges.
                MarkUnusedItems(MoveVertex, CollapsedEdge, associatedFacets, duplicatedEdges)
                ' Nothing means a surviving facet became degenerate or a flip could not be
                ' resolved, and control drops through to Rollback.
                Dim facetChangers As List(Of Integer) = UpdateFacetNormals(oldAssociatedFacets, TargetVertex, opposingVertices)
                If facetChangers IsNot Nothing Then
                    ' Vertex normals are refreshed before the costs because GetEdgeCost reads
                    ' VertNormal.
                    UpdateAssocFacetsVertexNormals(oldAssociatedFacets)

                    ' Indices reported by UpdateFacetNormals join the set re-costed below.
                    For Each ch In facetChangers
                        If Not edgesInvolved.Contains(ch) Then edgesInvolved.Add(ch)
                    Next

                    'Update cost rankings
                    Dim newCosts As List(Of Double)
                    ' newCosts(i) belongs to edgesInvolved(i); switched-off edges come back as
                    ' Double.MaxValue.
                    newCosts = UpdateEdgeCosts(edgesInvolved)
                    ' Old entries are removed under their pre-collapse costs, pairing
                    ' originalCosts with originalEdgesInvolved by position.
                    For i = 0 To originalEdgesInvolved.Count - 1
                        _ranking.TryRemove(originalCosts(i), originalEdgesInvolved(i))
                    Next
                    For i = 0 To edgesInvolved.Count - 1
                        ' Negative costs come only from zero-length edges, for which
                        ' UpdateEdgeCost returns -1, and they are not put back into the ranking.
                        If newCosts(i) >= 0 Then
                            _ranking.TryAdd(newCosts(i), edgesInvolved(i))
                        Else
                            i = i
                        End If
                    Next

                    Return True
                End If
            End If
        End If

' Reached by falling through after a failed check, or through On Error. Every snapshotted facet,
' edge and vertex is rebuilt from its clone with the copy constructors, and _currentSize is reset.
' The ranking is changed only on the success path just before Return True. The function ends here
' without a Return, which yields the Boolean default False.
Rollback:
        ' Roll back!!
        _currentSize = oldCurrentSize
        For Each fac In oldFacets
            _facets(fac.Key) = New FeatureGeom(fac.Value)
        Next

        For Each ed In oldEdges
            _edges(ed.Key) = New EdgeGeom(ed.Value)
        Next

        For Each vert In verts
            _verts(vert.Key) = New Vertex(vert.Value)
        Next
    End Function

    ''' <summary>
    ''' Builds one (cost, edge index) entry per used edge from the smaller directional cost, with
    ''' ties taking cost 0, and sorts them with TupleListDoubleComparer. Example: Tag {2.5, 1.25}
    ''' gives (1.25, i). Edges whose Tag holds a NaN are skipped, and zero-length edges enter with
    ''' -1.
    ''' </summary>
    Private Function FindLowestVertexCosts() As List(Of Tuple(Of Double, Integer))
        Dim i As Integer
        Dim vals As New List(Of Tuple(Of Double, Integer))
        For i = 0 To _edges.Length - 1
            If _edges(i).UseEdge Then
                Dim vert As Double() = CType(_edges(i).Tag, Double())
                If Not Double.IsNaN(vert(0)) AndAlso Not Double.IsNaN(vert(1)) Then
                    If vert(0) <= vert(1) Then
                        vals.Add(New Tuple(Of Double, Integer)(vert(0), i))
                    Else
                        vals.Add(New Tuple(Of Double, Integer)(vert(1), i))
                    End If
                Else
                    i = i
                End If
            End If
        Next
        Dim comparer As New TupleListDoubleComparer
        vals.Sort(comparer)
        Return New List(Of Tuple(Of Double, Integer))(vals)
        
    End Function

    ''' <summary>
    ''' Collects the used edges where either directional cost is exactly zero, keyed by the edge
    ''' length as Single, and sorts them with TupleComparer. The array starts at twice the edge
    ''' count and is trimmed to the filled entries, so it is empty when no edge qualifies. Every Tag
    ''' must already be set by UpdateData.
    ''' </summary>
    Private Function FindLowestZeroVertexCostsByEdgeLength() As List(Of Tuple(Of Single, Integer))

        Dim i As Integer, iCount As Integer = 0
        Dim vertTestArray(_edges.Length * 2 - 1) As Tuple(Of Single, Integer)
        For i = 0 To _edges.Length - 1
            If _edges(i).UseEdge Then
                Dim vert As Double() = CType(_edges(i).Tag, Double())
                ' Exact comparison, so a cost of 1e-12 does not count as zero.
                If vert(0) = 0 OrElse vert(1) = 0 Then
                    vertTestArray(iCount) = New Tuple(Of Single, Integer)(CSng(_edges(i).Length), i)
                    iCount += 1
                End If
            End If
        Next
        If iCount < vertTestArray.Length Then ReDim Preserve vertTestArray(iCount - 1)

        Dim comparer As New TupleComparer
        Array.Sort(vertTestArray, comparer)
        Return New List(Of Tuple(Of Single, Integer))(vertTestArray)
    End Function

    ''' <summary>
    ''' Writes every edge's Tag, switched off or not, as the two-element cost array that the ranking
    ''' and GetTargetAndSourceIDs read.
    ''' </summary>
    Private Sub GenerateEdgeCosts()
        Dim i As Integer
        Try
            For i = 0 To _edges.Length - 1
                _edges(i).Tag = UpdateEdgeCost(i)
            Next
          

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the stored length from the current vertex positions first, since GetEdgeCost
    ''' multiplies by it. A zero-length edge gets {-1, -1}, while GetEdgeCost itself never returns
    ''' negative costs.
    ''' </summary>
    Private Function UpdateEdgeCost(EdgeIndex As Integer) As Double()

        Try
            UpdateEdgeLength(EdgeIndex)

            If _edges(EdgeIndex).Length = 0 Then
                Return (New Double() {-1, -1})
            Else
                Return GetEdgeCost(_edges(EdgeIndex))
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Recomputes the Tag of each listed edge and returns the smaller cost per edge in input order,
    ''' so callers can pair results with inputs by position. Switched-off edges get Double.MaxValue
    ''' in both directions instead of a real cost.
    ''' </summary>
    Private Function UpdateEdgeCosts(EdgeIndices As List(Of Integer)) As List(Of Double)
        Dim i As Integer
        Dim costs As New List(Of Double)
        For i = 0 To EdgeIndices.Count - 1
            With _edges(EdgeIndices(i))
                If .UseEdge Then
                    .Tag = UpdateEdgeCost(EdgeIndices(i))
                Else
                    .Tag = New Double() {[Double].MaxValue, [Double].MaxValue}
                End If
                Dim vals As Double() = CType(.Tag, Double())
                If vals(0) < vals(1) Then
                    costs.Add(vals(0))
                Else
                    costs.Add(vals(1))
                End If
            End With
        Next
        Return costs
    End Function

    ''' <summary>
    ''' Euclidean distance between the two endpoint locations. The stored Length is only current
    ''' after this has run for the present positions.
    ''' </summary>
    Private Sub UpdateEdgeLength(EdgeIndex As Integer)
        _edges(EdgeIndex).Length = Point3D.Subtract((_verts(_edges(EdgeIndex).P(0)).Location), (_verts(_edges(EdgeIndex).P(1)).Location)).Length

    End Sub

    'There is too much rounding of Star6 on these calcs
    Private Function GetEdgeCost(edge As EdgeGeom) As Double()

        ' The vertices attached to the edge (each has a normal)
        Dim vert0 As Vertex = _verts(edge.P(0))
        ' Returns {cost of moving P(0) onto P(1), cost of moving P(1) onto P(0)}, which is how
        ' GetTargetAndSourceIDs reads the Tag. Each cost is length^_edgePower times the angle to
        ' the kept vertex's normal raised to _vertexPower, plus the flip penalty for that
        ' direction, rounded to 7 decimals.
        Dim vert1 As Vertex = _verts(edge.P(1))

        Dim vn0 As Vector3D = vert0.VertNormal, vn1 As Vector3D = vert1.VertNormal

        vn0 = New Vector3D(Math.Round(vn0.X, 5), Math.Round(vn0.Y, 5), Math.Round(vn0.Z, 5))
        vn1 = New Vector3D(Math.Round(vn1.X, 5), Math.Round(vn1.Y, 5), Math.Round(vn1.Z, 5))

        ' UsedBy.Count counts every listed facet, used or not, while VertNormal averages only used
        ' ones; the two agree when all of a vertex's facets are in use.
        Dim vert0Usage As Integer = vert0.UsedBy.Count
        Dim vert1Usage As Integer = vert1.UsedBy.Count

        ' Only edges with two valid facets get a real cost; edges with a single facet or a -1
        ' facet get Double.MaxValue both ways.
        If edge.AssocFeats.count > 1 AndAlso edge.AssocFeats(0) >= 0 AndAlso edge.AssocFeats(1) >= 0 Then
            ' Facet normals attached to the edge (each only has one normal)
            Dim fn0 As Vector3D = _facets(edge.AssocFeats(0)).Normal
            Dim fn1 As Vector3D = New Vector3D(0, 0, 0)

            If edge.AssocFeats(1) > -1 Then fn1 = _facets(edge.AssocFeats(1)).Normal

            ' This cost function is BASED on the facet and vertex normals of the facets 
            ' using the edges.  It is not INDICATIVE of the "geometric" error, since it 
            ' doesn't account for factors such as length of the edge, angles of the 
            ' adjacent edges, etc.  Basically, it's just a quick way to calculate a cost.
            Dim sumNT0 As New Vector3D(vn0.X * vert0Usage - fn0.X - fn1.X, vn0.Y * vert0Usage - fn0.Y - fn1.Y, vn0.Z * vert0Usage - fn0.Z - fn1.Z)
            ' VertNormal is the average of a vertex's facet normals, so multiplying by the facet
            ' count gives their sum. Subtracting the two edge facets leaves the sum of that
            ' vertex's other facet normals. Example: four unit normals summing to (0,0,4), two of
            ' them (0,0,1) on the edge, give (0,0,2).
            Dim sumNT1 As New Vector3D(vn1.X * vert1Usage - fn0.X - fn1.X, vn1.Y * vert1Usage - fn0.Y - fn1.Y, vn1.Z * vert1Usage - fn0.Z - fn1.Z)

            ' This essentially gets the average of the angle differences between the current
            ' vertex normals (vn0 & vn1) and the normal created from the "average" of the 
            ' facet normals (and non-midpoint vertex of said facet).  If the two facets the 
            ' edge belongs to are roughly "flat" to one another, these values should be fairly
            ' small.
            Dim sumOfNormals As Vector3D = Vector3D.Add(sumNT0, sumNT1)
            ' Vector3D.AngleBetween returns degrees, so these angles lie between 0 and 180.
            Dim ang1 As Double = Vector3D.AngleBetween(sumOfNormals, vn0)
            Dim ang2 As Double = Vector3D.AngleBetween(sumOfNormals, vn1)
            Dim penalty As Double() = GetCollapsePenalty(edge.P(0), edge.P(1))
            ' The four branches apply the same formula and only skip the power calls when an
            ' exponent is 1. Example: length 2, ang2 of 10 degrees and no penalty give cost 0 = 20
            ' with both powers at 1, 40 with _edgePower 2, and 200 with _vertexPower 2.
            If _edgePower = 1 AndAlso _vertexPower = 1 Then
                Return (New Double() {Math.Round(((edge.Length) * ang2 + penalty(0)), 7), Math.Round(((edge.Length) * ang1 + penalty(1)), 7)})
            ElseIf _edgePower = 1 Then
                Return (New Double() {Math.Round(((edge.Length) * (ang2 ^ _vertexPower) + penalty(0)), 7), Math.Round(((edge.Length) * (ang1 ^ _vertexPower) + penalty(1)), 7)})
            ElseIf _vertexPower = 1 Then
                Dim edgeLength As Double = Math.Pow(edge.Length, _edgePower)
                Return (New Double() {Math.Round((edgeLength * ang2 + penalty(0)), 7), Math.Round((edgeLength * ang1 + penalty(1)), 7)})
            Else
                Dim edgeLength As Double = Math.Pow(edge.Length, _edgePower)
                Return (New Double() {Math.Round(((edgeLength) * (ang2 ^ _vertexPower) + penalty(0)), 7), Math.Round(((edgeLength) * (ang1 ^ _vertexPower) + penalty(1)), 7)})
            End If
        Else
            Return (New Double() {[Double].MaxValue, [Double].MaxValue})
        End If
    End Function

    ''' <summary>
    ''' Reads the cost stored in each edge's Tag without recomputing it, taking the smaller
    ''' direction, so that ranking entries can be removed under the cost they were added with. Every
    ''' listed edge needs a Tag from UpdateData.
    ''' </summary>
    Private Function GetOriginalCosts(EdgeIndices As List(Of Integer)) As List(Of Double)
        Dim i As Integer
        Dim costs As New List(Of Double)
        For i = 0 To EdgeIndices.Count - 1
            With _edges(EdgeIndices(i))
                Dim vals As Double() = CType(.Tag, Double())
                If vals(0) < vals(1) Then
                    costs.Add(vals(0))
                Else
                    costs.Add(vals(1))

                End If
            End With
        Next
        Return costs
    End Function

    ' This is a carry over of a pseudo penalty intended to punish collapses 
    ' that cause a facet to flip
    'Adapted from Star 6 (Pg. 335 (end of page))
    Private Function GetCollapsePenalty(P0 As Integer, P1 As Integer) As Double()
        ' penalties(0) scores moving P0 onto P1, and penalties(1) the reverse. For each facet of
        ' the moving vertex that does not already contain the other vertex, the moving corner is
        ' replaced by the other vertex's location and the normal is recomputed. A near-zero normal
        ' adds 1000 and a turn of more than 90 degrees adds 100000, and several bad facets add up.
        Const penalty As Double = 100000

        Dim penalties As Double() = New Double() {0, 0}
        Dim r0 As Point3D = _verts(P0).Location
        Dim r1 As Point3D = _verts(P1).Location

        ' Iterate through each of the facets that the "oldPoint" is "used by" (or
        ' if you will, belongs to).
        Dim P0F As Integer
        Dim i As Integer
        For P0F = 0 To _verts(P0).UsedBy.Count - 1
            Dim facet As Integer = CInt(_verts(P0).UsedBy(P0F))
            Dim newTri As New List(Of Point3D)

            ' Set when the facet already contains P1. Such a facet is skipped, since substituting
            ' P1's location would give it two equal corners.
            Dim doesNotIncludeP1 As Boolean = False
            For i = 0 To _facets(facet).VertexPoints.Length - 1
                Dim tempPoint As Integer = _facets(facet).VertexPoints(i)

                If tempPoint = P0 Then
                    ' note that you're replacing "oldPoint" with "newPoint"
                    ' in the current facet.
                    newTri.Add(r1)
                Else
                    If tempPoint = P1 Then
                        ' note that r1 (newPoint) belongs to the facet
                        ' that oldPoint belongs to.
                        doesNotIncludeP1 = True
                    End If

                    newTri.Add(_verts(tempPoint).Location)
                End If
            Next
            If doesNotIncludeP1 = False Then

                ' Compute the "new normal" of the new facet.
                Dim triNormal As Vector3D = FacetNormal(newTri)
                ' The cross product's length is twice the new triangle's area, so this catches a
                ' facet that would shrink to almost nothing. Example: corners (0,0,0), (1,0,0) and
                ' (2,0,0) give a zero normal and add 1000.
                If triNormal.Length < 0.000001 Then
                    penalties(0) += 1000
                Else
                    ' If the angle between the two normals is greater than 90
                    ' degrees, it means that the collapse is trying to
                    ' "flip" the facet (that is, the normal is
                    ' "incorrect").
                    Dim angle As Double = Vector3D.AngleBetween(_facets(facet).Normal, triNormal)
                    If angle > 90.0 Then
                        penalties(0) += penalty

                    End If
                End If
            End If
        Next

        ' Iterate through each of the facets that the "newPoint" is "used by" (or
        ' if you will, belongs to).
        Dim P1F As Integer
        For P1F = 0 To _verts(P1).UsedBy.Count - 1
            Dim facet As Integer = CInt(_verts(P1).UsedBy(P1F))

            ' A missing facet on P1 makes both directions cost Double.MaxValue, returned before
            ' the remaining facets of P1 are checked.
            If _facets(facet) Is Nothing Then
                GetCollapsePenalty = New Double() {Double.MaxValue, Double.MaxValue}
                Exit Function
            End If
            Dim newTri As New List(Of Point3D)

            Dim doesNotIncludeP0 As Boolean = False
            For i = 0 To _facets(facet).VertexPoints.Length - 1
                Dim tempPoint As Integer = _facets(facet).VertexPoints(i)

                If tempPoint = P1 Then
                    ' note that you're replacing "newPoint" with "oldPoint"
                    ' in the current facet.
                    newTri.Add(r0)
                Else
                    If tempPoint = P0 Then
                        ' note that r1 (oldPoint) belongs to the facet
                        ' that newPoint belongs to.
                        doesNotIncludeP0 = True
                    End If

                    newTri.Add(_verts(tempPoint).Location)
                End If
            Next
            If doesNotIncludeP0 = False Then

                ' Compute the "new normal" of the new facet.
                Dim triNormal As Vector3D = FacetNormal(newTri)
                If triNormal.Length < 0.000001 Then
                    penalties(1) += 1000
                Else
                    ' If the angle between the two normals is greater than 90
                    ' degrees, it means that the collapse is trying to
                    ' "flip" the facet (that is, the normal is
                    ' "incorrect").
                    Dim angle As Double = Vector3D.AngleBetween(_facets(facet).Normal, triNormal)
                    If angle > 90.0 Then
                        penalties(1) += penalty
                    End If
                End If
            End If
        Next
        GetCollapsePenalty = penalties
    End Function

    ''' <summary>
    ''' Also switches off every key edge of ReplacedEdges, the MoveVertex-side duplicates, while
    ''' their value edges stay in use as the survivors. Only facets still in use lower _currentSize,
    ''' so a facet already switched off by CheckFacetValidity is not counted twice.
    ''' </summary>
    Private Sub MarkUnusedItems(UnusedVertex As Integer, UnusedEdge As Integer, UnusedFacets As List(Of Integer), ReplacedEdges As Dictionary(Of Integer, Integer))
        _verts(UnusedVertex).VertUsed = False

        _edges(UnusedEdge).UseEdge = False

        For i As Integer = 0 To UnusedFacets.Count - 1
            If _facets(UnusedFacets(i)).UseFeature Then
                _currentSize -= 1
                _facets(UnusedFacets(i)).UseFeature = False
            End If
        Next

        For Each repl In ReplacedEdges
            _edges(repl.Key).UseEdge = False
        Next
    End Sub

    ''' <summary>
    ''' Chooses the collapse direction from the edge's Tag: the endpoint with the strictly lower
    ''' cost moves, and ties move P(1) onto P(0). Example: Tag {3.2, 1.5} returns {P(1), P(0)} if
    ''' P(1) may move, otherwise {-1, P(0)}. An index of -1 gives {-2, -2}, and a switched-off edge
    ''' gives {-1, -1}.
    ''' </summary>
    Private Function GetTargetAndSourceIDs(EdgeIndex As Integer) As Integer()

        If EdgeIndex = -1 Then Return New Integer() {-2, -2}
        Dim wingEdge As EdgeGeom = _edges(EdgeIndex)

        If wingEdge.UseEdge = False Then
            Return New Integer() {-1, -1}
        End If

        Dim val(1) As Double

        val = CType(_edges(EdgeIndex).Tag, Double())

        If val(0) < val(1) Then
            If _allowMove(wingEdge.P(0)) Then
                Return New Integer() {wingEdge.P(0), wingEdge.P(1)}
            Else
                Return New Integer() {-1, wingEdge.P(1)}
            End If
        Else
            If _allowMove(wingEdge.P(1)) Then
                Return New Integer() {wingEdge.P(1), wingEdge.P(0)}
            Else
                Return New Integer() {-1, wingEdge.P(0)}
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a vertex's edge list from its facets rather than from UsedByEdge. Each edge of each
    ''' facet in UsedBy is kept, once, if one of its endpoints is the vertex.
    ''' </summary>
    Private Function GetAttachedEdges(VertexIndex As Integer) As List(Of Integer)

        Dim attachedFacets As New List(Of Integer)
        Dim attachedEdges As New List(Of Integer)

        Dim i As Integer
        For i = 0 To _verts(VertexIndex).UsedBy.Count - 1
            attachedFacets.Add(CInt(_verts(VertexIndex).UsedBy(i)))
        Next

        Dim feature As Integer, vert As Integer, edge As Integer
        ' Loop through the facets that use this vertex
        For feature = 0 To attachedFacets.Count - 1
            ' Loop through the edges that each facet is made up of
            For vert = 0 To _facets(attachedFacets.Item(feature)).Edge.Length - 1
                edge = _facets(attachedFacets.Item(feature)).Edge(vert)
                ' Keep the edge if it contains the vertex
                Dim tempWingEdge As EdgeGeom = _edges(edge)
                If tempWingEdge.P(0) = VertexIndex OrElse tempWingEdge.P(1) = VertexIndex Then
                    ' Avoid duplicates
                    If Not attachedEdges.Contains(edge) Then
                        attachedEdges.Add(edge)
                    End If
                End If
                tempWingEdge = Nothing
            Next

        Next
        Return attachedEdges

    End Function

    ''' <summary>
    ''' Orders two indices ascending; equal inputs come back as the same pair.
    ''' </summary>
    Private Function GetSortedIndex(Index1 As Integer, Index2 As Integer) As Integer()
        If Index1 < Index2 Then
            Return New Integer() {Index1, Index2}
        Else
            Return New Integer() {Index2, Index1}
        End If
    End Function


    ''' <summary>
    ''' Finds an edge joining the two vertices by intersecting their UsedByEdge lists. It returns
    ''' the first shared index in Vertex1's order, or -1 when they share none. The work grows with
    ''' the product of the two list sizes.
    ''' </summary>
    Private Function GetEdgeIndexFromVertices(Vertex1 As Integer, Vertex2 As Integer) As Integer
        Dim arrV1 As New List(Of Integer)(_verts(Vertex1).UsedByEdge)
        Dim arrV2 As New List(Of Integer)(_verts(Vertex2).UsedByEdge)
        Dim returnIdx As Integer = -1

        For i As Integer = 0 To arrV1.Count - 1
            If arrV2.Contains(arrV1(i)) Then
                returnIdx = arrV1(i)
                Exit For
            End If
        Next
        Return returnIdx
    End Function

    ''' <summary>
    ''' Union of the given vertices' UsedByEdge lists in first-seen order, without repeats and
    ''' without Exclusion.
    ''' </summary>
    Private Function GetAssociatedEdges(Vertices() As Integer, Exclusion As Integer) As List(Of Integer)

        Dim lst As New List(Of Integer)
        For i As Integer = 0 To Vertices.Length - 1
            Dim vals As List(Of Integer) = _verts(Vertices(i)).UsedByEdge

            For j As Integer = 0 To vals.Count - 1
                If Not lst.Contains(vals(j)) AndAlso vals(j) <> Exclusion Then lst.Add(vals(j))
            Next
        Next
        Return lst
    End Function

    ''' <summary>
    ''' The distinct facet indices on the edge in AssocFeats order; a -1 entry is kept like any
    ''' other.
    ''' </summary>
    Private Function GetAssociatedFacets(EdgeIndex As Integer) As List(Of Integer)

        Dim lst As New List(Of Integer)
        Dim dic As New Dictionary(Of Integer, Byte)
        Dim ed As EdgeGeom = _edges(EdgeIndex)

        For i As Integer = 0 To ed.AssocFeats.Count - 1
            If Not dic.ContainsKey(ed.AssocFeats(i)) Then
                lst.Add(ed.AssocFeats(i))
                dic.Add(ed.AssocFeats(i), 1)
            End If
        Next
        ed = Nothing
        Return lst

    End Function

    ''' <summary>
    ''' Facets used by any of the given vertices, each once, in first-seen order, leaving out
    ''' Exclusions. CollapseVertices passes the collapsed edge's facets as Exclusions to get the
    ''' facets that survive.
    ''' </summary>
    Private Function GetAssociatedFacets(Vertex() As Integer, Exclusions As List(Of Integer)) As List(Of Integer)

        Dim lst As New List(Of Integer)
        For i As Integer = 0 To Vertex.Length - 1
            For cnt As Integer = 0 To _verts(Vertex(i)).UsedBy.Count - 1
                Dim facet As Integer = CInt(_verts(Vertex(i)).UsedBy(cnt))
                If Not lst.Contains(facet) AndAlso Not Exclusions.Contains(facet) Then lst.Add(facet)
            Next
        Next
        Return lst
    End Function

    ''' <summary>
    ''' For each facet on the collapsed edge, takes the first corner that is neither endpoint, so an
    ''' edge with two triangles yields its two apex vertices in AssocFeats order. A facet whose
    ''' corners are all endpoints adds nothing, and the same vertex appears twice if both facets
    ''' share an apex.
    ''' </summary>
    Private Function GetOpposingVertices(TargetVert As Integer, MoveVert As Integer, CollapsedEdge As Integer) As List(Of Integer)
        'find the vertices that are shared by both edges
        Dim lst As New List(Of Integer)
        For j As Integer = 0 To _edges(CollapsedEdge).AssocFeats.Count - 1
            Dim f As FeatureGeom = _facets(_edges(CollapsedEdge).AssocFeats(j))
            For i As Integer = 0 To f.VertexPoints.Length - 1
                If f.VertexPoints(i) <> MoveVert AndAlso f.VertexPoints(i) <> TargetVert Then
                    lst.Add(f.VertexPoints(i))
                    Exit For
                End If
            Next
            f = Nothing
        Next

        Return lst
    End Function

    Private Function GetDuplicatedEdges(TargetVert As Integer, MoveVert As Integer, OpposingVertices As List(Of Integer)) As Dictionary(Of Integer, Integer)
        ' endLeftEdge and endRightEdge join the first opposing vertex to MoveVert and to
        ' TargetVert. Once MoveVert is re-pointed at TargetVert they describe the same segment, so
        ' the left edge becomes the discarded key and the right edge the surviving value.
        Dim endLeftEdge As Integer = GetEdgeIndexFromVertices(MoveVert, OpposingVertices(0))
        Dim endRightEdge As Integer = GetEdgeIndexFromVertices(TargetVert, OpposingVertices(0))
        ' The lookups above already read OpposingVertices(0), so an empty list fails there before
        ' reaching this test.
        If OpposingVertices.Count < 2 Then
            Return New Dictionary(Of Integer, Integer) From {{endLeftEdge, endRightEdge}}

        Else
            Dim startLeftEdge As Integer = GetEdgeIndexFromVertices(MoveVert, OpposingVertices(1))
            Dim startRightEdge As Integer = GetEdgeIndexFromVertices(TargetVert, OpposingVertices(1))
            ' A missing TargetVert-side edge leaves nothing to merge into, so Nothing is returned.
            ' A missing MoveVert-side edge still goes in as key -1.
            If endRightEdge = -1 OrElse startRightEdge = -1 Then
                Return Nothing
            Else
                Dim dic As New Dictionary(Of Integer, Integer)
                dic.Add(endLeftEdge, endRightEdge)
                ' When both opposing vertices give the same MoveVert edge, only one entry is made,
                ' since the dictionary cannot hold a key twice.
                If endLeftEdge <> startLeftEdge Then
                    dic.Add(startLeftEdge, startRightEdge)
                End If
                Return dic
            End If

        End If
    End Function
    ''' <summary>
    ''' For each tip vertex, gathers the edges of its facets that are neither in the tip's own
    ''' UsedByEdge nor CollapseEdge; in a triangle these are the edges opposite the tip. With two or
    ''' more found, the first two are paired with the one touching MoveVert first, in the same
    ''' key-then-value form as GetDuplicatedEdges. Nothing in gives Nothing out.
    ''' </summary>
    Private Function GetHoleClosures(OpposingVertices As List(Of Integer), MoveVert As Integer, TargetVert As Integer,
                                     CollapseEdge As Integer, TipVertices As List(Of Integer)) As List(Of Tuple(Of Integer, Integer))

        If TipVertices Is Nothing Then Return Nothing

        Dim lst As New List(Of Tuple(Of Integer, Integer))
        For i As Integer = 0 To TipVertices.Count - 1
            Dim edgeLst As New List(Of Integer)(_verts(TipVertices(i)).UsedByEdge)
            Dim facetLst As New List(Of Integer)

            For j As Integer = 0 To _verts(TipVertices(i)).UsedBy.Count - 1
                facetLst.Add(CInt(_verts(TipVertices(i)).UsedBy(j)))
            Next
            Dim surplusEdges As New List(Of Integer)
            For j As Integer = 0 To facetLst.Count - 1
                Dim f As FeatureGeom = _facets(facetLst(j))
                For k As Integer = 0 To f.Edge.Length - 1
                    If Not edgeLst.Contains(f.Edge(k)) AndAlso f.Edge(k) <> CollapseEdge Then surplusEdges.Add(f.Edge(k))
                Next
                f = Nothing
            Next
            If surplusEdges.Count > 1 Then
                If _edges(surplusEdges(0)).P(0) = MoveVert OrElse _edges(surplusEdges(0)).P(1) = MoveVert Then
                    lst.Add(New Tuple(Of Integer, Integer)(surplusEdges(0), surplusEdges(1)))
                Else
                    lst.Add(New Tuple(Of Integer, Integer)(surplusEdges(1), surplusEdges(0)))
                End If
            End If
        Next

        Return lst
    End Function

    ''' <summary>
    ''' Handles each vertex in TetraVertices, the three-edge opposing vertices from GetHoleVertices.
    ''' k is the vertex's third neighbour, reached by the one edge touching neither MoveVert nor
    ''' TargetVert. The vertex's facets join CollapsedFacets, it is switched off, and all its edges
    ''' are returned so the caller can drop them. When the edges k–MoveVert, k–TargetVert and a
    ''' MoveVert edge already keyed in ReplacedEdges are all found, that key is swapped for the k
    ''' pair. Nothing in gives Nothing out.
    ''' </summary>
    Private Function UpdateTetraCollapseItems(TetraVertices As List(Of Integer), ByRef OpposingVerts As List(Of Integer),
                                              ByRef CollapsedFacets As List(Of Integer),
                                              ByRef ReplacedEdges As Dictionary(Of Integer, Integer),
                                              ByRef CollapsedEdge As Integer, MoveVert As Integer, TargetVert As Integer) As List(Of Integer)

        If TetraVertices Is Nothing Then Return Nothing
        Dim i As Integer, j As Integer, k As Integer, l As Integer, m As Integer, n As Integer
        Dim returnLst As New List(Of Integer)
        Dim edge As EdgeGeom
        Dim f1 As Integer, f2 As Integer
        For i = 0 To TetraVertices.Count - 1

            'find the edge to collpase
            k = -1
            ' k stays -1 if every edge of the vertex touches MoveVert or TargetVert.
            For j = 0 To _verts(TetraVertices(i)).UsedByEdge.Count - 1
                edge = _edges(_verts(TetraVertices(i)).UsedByEdge(j))
                If edge.P(0) <> MoveVert AndAlso edge.P(0) <> TargetVert AndAlso edge.P(1) <> MoveVert AndAlso edge.P(1) <> TargetVert Then
                    If edge.P(0) = TetraVertices(i) Then
                        k = edge.P(1)
                        Exit For
                    ElseIf edge.P(1) = TetraVertices(i) Then
                        k = edge.P(0)
                        Exit For
                    End If
                End If
                edge = Nothing
            Next
            Dim leftEdge As Integer = -1
            Dim rightEdge As Integer = -1
            Dim replacedEdge As Integer = -1
            For j = 0 To _verts(TetraVertices(i)).UsedBy.Count - 1
                f1 = CInt(_verts(TetraVertices(i)).UsedBy(j))
                For l = 0 To _facets(f1).Edge.Length - 1
                    ' An edge touching k counts as leftEdge if its other side is MoveVert, or
                    ' rightEdge if it is TargetVert. An edge touching MoveVert but not k counts
                    ' only if it is already a key in ReplacedEdges.
                    If _edges(_facets(f1).Edge(l)).P(0) = k OrElse
                        _edges(_facets(f1).Edge(l)).P(1) = k Then
                        If _edges(_facets(f1).Edge(l)).P(0) = MoveVert OrElse _edges(_facets(f1).Edge(l)).P(1) = MoveVert Then
                            leftEdge = _facets(f1).Edge(l)
                        ElseIf _edges(_facets(f1).Edge(l)).P(0) = TargetVert OrElse _edges(_facets(f1).Edge(l)).P(1) = TargetVert Then
                            rightEdge = _facets(f1).Edge(l)
                        End If
                    Else
                        If _edges(_facets(f1).Edge(l)).P(0) = MoveVert OrElse _edges(_facets(f1).Edge(l)).P(1) = MoveVert Then
                            If ReplacedEdges.ContainsKey(_facets(f1).Edge(l)) Then
                                replacedEdge = _facets(f1).Edge(l)
                            End If
                        End If

                    End If
                Next
                If Not CollapsedFacets.Contains(f1) Then
                    CollapsedFacets.Add(f1)
                End If
            Next
            If leftEdge = -1 OrElse rightEdge = -1 OrElse replacedEdge = -1 Then
                j = j
            Else
                ' The replaced key is swapped for leftEdge mapped to rightEdge, so the k–MoveVert
                ' edge is the one discarded in favour of k–TargetVert.
                ReplacedEdges.Remove(replacedEdge)
                If Not ReplacedEdges.ContainsKey(leftEdge) Then ReplacedEdges.Add(leftEdge, rightEdge)
            End If

            ' Switched off here directly. The vertex is an opposing vertex and therefore part of
            ' the caller's snapshot, so Rollback restores it.
            _verts(TetraVertices(i)).VertUsed = False
            For j = 0 To _verts(TetraVertices(i)).UsedByEdge.Count - 1
                returnLst.Add(_verts(TetraVertices(i)).UsedByEdge(j))
            Next
            Dim opposer As Integer
            If _edges(replacedEdge).P(0) = MoveVert Then
                opposer = _edges(replacedEdge).P(1)
            ElseIf _edges(replacedEdge).P(1) = MoveVert Then
                opposer = _edges(replacedEdge).P(0)
            Else
                j = j
            End If

            ' The vertex at the far end of the replaced edge is swapped for k in OpposingVerts;
            ' only its first occurrence is changed.
            For m = 0 To OpposingVerts.Count - 1
                If OpposingVerts(m) = opposer Then
                    OpposingVerts(m) = k
                    Exit For
                End If
            Next
        Next
        Return returnLst
    End Function

    ''' <summary>
    ''' Picks the opposing vertices whose UsedByEdge has exactly three entries, two of them
    ''' presumably leading to the collapse pair. Returns Nothing when there are none.
    ''' </summary>
    Private Function GetHoleVertices(OpposingVertices As List(Of Integer), MoveVert As Integer, TargetVert As Integer) As List(Of Integer)

        Dim holeVerts As New List(Of Integer)
        For i As Integer = 0 To OpposingVertices.Count - 1
            If _verts(OpposingVertices(i)).UsedByEdge.Count = 3 Then holeVerts.Add(OpposingVertices(i))
        Next
        If holeVerts.Count = 0 Then
            Return Nothing
        Else
            Dim lst As New List(Of Integer)
            For i As Integer = 0 To holeVerts.Count - 1
                Dim uses As New List(Of Boolean)
                For j As Integer = 0 To _verts(holeVerts(i)).UsedByEdge.Count - 1
                    Dim edgeIndex As Integer = _verts(holeVerts(i)).UsedByEdge(j)
                    If _edges(edgeIndex).P(0) = TargetVert OrElse _edges(edgeIndex).P(1) = TargetVert _
                        OrElse _edges(edgeIndex).P(0) = MoveVert OrElse _edges(edgeIndex).P(1) = MoveVert Then uses.Add(True)

                Next
                If uses.Count = 2 Then
                    lst.Add(holeVerts(i))
                Else
                    uses.Clear()
                End If
            Next
            Return holeVerts
        End If

    End Function

    Private Function TEMP_CheckFullDataIntegrity(Optional ByRef location As Object = Nothing) As Boolean

        Return True

    End Function

    Private Function MoveListItem(Source As List(Of Tuple(Of Single, Integer)),
                                  OldItem As Tuple(Of Single, Integer),
                                  NewItem As Tuple(Of Single, Integer), OldIndex As Integer,
                                  NewIndex As Integer) As List(Of Tuple(Of Single, Integer))
        Dim startIndex As Integer, endIndex As Integer

        ' With OldIndex below NewIndex, the items after OldIndex shift one place toward the start
        ' and NewItem goes into slot NewIndex - 1. Example: [a,b,c,d,e] with OldIndex 1 and
        ' NewIndex 4 becomes [a,c,d,NewItem,e]. Equal indices replace the item in place and return
        ' Source itself; otherwise a new list is returned.
        If OldIndex < NewIndex Then
            startIndex = OldIndex
            endIndex = NewIndex
        ElseIf OldIndex > NewIndex Then
            endIndex = OldIndex
            startIndex = NewIndex
        Else
            Source(OldIndex) = New Tuple(Of Single, Integer)(NewItem.Item1, NewItem.Item2)
            Return Source
        End If
        Dim elements As Integer

        Dim arry(Source.Count - 1) As Tuple(Of Single, Integer)
        Source.CopyTo(arry)

        elements = endIndex - startIndex - 1
        Dim tempArry(elements - 1) As Tuple(Of Single, Integer)

        Array.Copy(arry, startIndex + 1, tempArry, 0, elements)
        Array.Copy(tempArry, 0, arry, startIndex, tempArry.Length)

        arry(endIndex - 1) = New Tuple(Of Single, Integer)(NewItem.Item1, NewItem.Item2)
        Return New List(Of Tuple(Of Single, Integer))(arry)

    End Function

    ''' <summary>
    ''' The smaller of the edge's two directional costs, with ties taking cost 0, converted to
    ''' Single.
    ''' </summary>
    Private Function GetSmallerEdgeTag(EdgeIndex As Integer) As Single
        Dim val As Double() = CType(_edges(EdgeIndex).Tag, Double())
        If val(0) <= val(1) Then
            Return val(0)
        Else
            Return val(1)
        End If
    End Function

    ''' <summary>
    ''' Stores the recomputed, unnormalized normal, switches the facet off if its X is NaN, and then
    ''' normalizes it.
    ''' </summary>
    Private Sub UpdateFacetNormal(FacetIndex As Integer)
        _facets(FacetIndex).Normal = FacetNormal(_facets(FacetIndex).VertexPoints)
        If Double.IsNaN(_facets(FacetIndex).Normal.X) Then
            _facets(FacetIndex).UseFeature = False
        End If
        _facets(FacetIndex).Normal.Normalize()

    End Sub

    ''' <summary>
    ''' Unnormalized cross product (p1 - p0) × (p2 - p0), rounded to 7 decimals per component; only
    ''' the first three corners are read. Its direction follows the corner order by the right-hand
    ''' rule, and its length is twice the triangle's area. Example: (0,0,0), (1,0,0) and (0,1,0)
    ''' give (0,0,1). A very small triangle can round to the zero vector, which callers treat as
    ''' degenerate.
    ''' </summary>
    Private Function FacetNormal(VertexIndices() As Integer) As Vector3D
        Dim u As Vector3D, v As Vector3D, n As Vector3D
        Dim p0 As Point3D = _verts(VertexIndices(0)).Location
        Dim p1 As Point3D = _verts(VertexIndices(1)).Location
        Dim p2 As Point3D = _verts(VertexIndices(2)).Location
        u = Point3D.Subtract(p1, p0)
        v = Point3D.Subtract(p2, p0)

        n = Vector3D.CrossProduct(u, v)

        FacetNormal = New Vector3D(Math.Round(n.X, 7), Math.Round(n.Y, 7), Math.Round(n.Z, 7))
    End Function

    ''' <summary>
    ''' Same calculation from positions, which GetCollapsePenalty needs for triangles that do not
    ''' exist in the mesh yet.
    ''' </summary>
    Private Function FacetNormal(Vertices As List(Of Point3D)) As Vector3D
        Dim u As Vector3D, v As Vector3D, n As Vector3D
        u = Point3D.Subtract(Vertices(1), Vertices(0))
        v = Point3D.Subtract(Vertices(2), Vertices(0))

        n = Vector3D.CrossProduct(u, v)

        FacetNormal = New Vector3D(Math.Round(n.X, 7), Math.Round(n.Y, 7), Math.Round(n.Z, 7))
    End Function
    ''' <summary>
    ''' Recomputes each listed facet's normal after a collapse. A NaN or exactly zero normal returns
    ''' Nothing at once; otherwise the unit normal is stored. Facets whose normal turned by more
    ''' than 90 degrees are then handed to ModifiedFlippedFacet, and their neighbours to
    ''' FindAndFixAssociatedFacetFlips. A Nothing from ModifiedFlippedFacet or
    ''' FixColinearEdgeCollapses returns Nothing, which CollapseVertices treats as failure, so
    ''' normals stored here are undone by its Rollback.
    ''' </summary>
    Private Function UpdateFacetNormals(FacetIndices As List(Of Integer), TargetVert As Integer, OpposingVerts As List(Of Integer)) As List(Of Integer)

        Dim i As Integer, c As Integer
        Dim retList As New List(Of Integer)
        Dim flippedFacets As New List(Of Integer)
        Dim newNormal As Vector3D
        For i = 0 To FacetIndices.Count - 1
            newNormal = FacetNormal(_facets(FacetIndices(i)).VertexPoints)
            If Double.IsNaN(newNormal.X) Then
                Return Nothing
            End If

            ' An exactly zero normal means the facet has no area left; the rounding in FacetNormal
            ' sends very small facets here too.
            If newNormal.X = 0 AndAlso newNormal.Y = 0 AndAlso newNormal.Z = 0 Then
                Return Nothing
            End If

            newNormal.Normalize()

            ' The stored normal is still the pre-collapse one here, so this measures how far the
            ' collapse turned the facet.
            If Vector3D.AngleBetween(newNormal, _facets(FacetIndices(i)).Normal) > 90 Then
                'The facet likely must be modified and ,afterwards, opposing edges should be modified.
                If Not flippedFacets.Contains(FacetIndices(i)) Then flippedFacets.Add(FacetIndices(i))
            End If

            _facets(FacetIndices(i)).Normal = newNormal
        Next

        Dim chkCnt As Integer, neighbors As List(Of Integer)
        Dim holdPoint As Integer
        For i = 0 To flippedFacets.Count - 1

            Dim modifiedFacets As List(Of Integer) = ModifiedFlippedFacet(flippedFacets(i), TargetVert, holdPoint)

            If modifiedFacets Is Nothing Then
                Return Nothing
            End If

            For c = 0 To modifiedFacets.Count - 1
                retList.Add(modifiedFacets(c))
            Next

            Dim modifiedNormal As Vector3D
            modifiedNormal = FacetNormal(_facets(flippedFacets(i)).VertexPoints)

            If modifiedNormal.X = 0 AndAlso modifiedNormal.Y = 0 AndAlso modifiedNormal.Z = 0 Then
                'the modification to the facet resulted in a zero-length facet

                Dim editedEdges As List(Of Integer) = FixColinearEdgeCollapses(OpposingVerts, flippedFacets(i), TargetVert)
                If editedEdges Is Nothing Then
                    Return Nothing
                End If
                For c = 0 To editedEdges.Count - 1
                    retList.Add(editedEdges(c))
                Next

                modifiedNormal = FacetNormal(_facets(flippedFacets(i)).VertexPoints)

            End If
            modifiedNormal.Normalize()
            neighbors = GetFacetNeighborsByVertices(flippedFacets(i), holdPoint)

            Dim neighborsFlippedFacets As List(Of Integer) = FindAndFixAssociatedFacetFlips(neighbors, holdPoint)

            If neighborsFlippedFacets Is Nothing Then
                Return Nothing
            End If

            For c = 0 To neighborsFlippedFacets.Count - 1
                retList.Add(neighborsFlippedFacets(c))
            Next

            Dim degreesDifference As Double = Vector3D.AngleBetween(modifiedNormal, _facets(flippedFacets(i)).Normal)

        Next
        chkCnt += 1

        If chkCnt > 1 Then Return Nothing

        ' Repeated indices are dropped while first-seen order is kept.
        Dim parallelEdgeFacets As New Dictionary(Of Integer, Byte)
        Dim retListReduced As New List(Of Integer)
        For i = 0 To retList.Count - 1
            If Not parallelEdgeFacets.ContainsKey(retList(i)) Then
                parallelEdgeFacets.Add(retList(i), 1)
                retListReduced.Add(retList(i))
            End If
        Next
        Return retListReduced

    End Function

    ''' <summary>
    ''' This function is marked as obsolete.  This code might be able to be used to
    ''' calculate the "skipped" facet normals.  This function will not be called.
    ''' </summary>
    ''' <param name="FacetIndices"></param>
    ''' <param name="TargetVert"></param>
    ''' <param name="OpposingVerts"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpdateFacetNormals_CUR(FacetIndices As List(Of Integer), TargetVert As Integer, OpposingVerts As List(Of Integer)) As List(Of Integer)
        ' callCount keeps its value across calls because it is Static.
        Static callCount As Integer = 0
        callCount += 1
        Dim i As Integer
        Dim stopUpdate As Boolean
        Dim chkCnt As Integer = 0
        Dim holdPoint As Integer
        Dim retList As New List(Of Integer)
        Dim c As Integer
        ' The pass over all facets repeats while a flipped facet is still more than 90 degrees off
        ' after its neighbours have been handled.
        Do
            chkCnt += 1
            stopUpdate = False
            For i = 0 To FacetIndices.Count - 1
                Dim newNormal As Vector3D = FacetNormal(_facets(FacetIndices(i)).VertexPoints)
                If Double.IsNaN(newNormal.X) Then
                    newNormal = FacetNormal(_facets(FacetIndices(i)).VertexPoints)
                    _facets(FacetIndices(i)).UseFeature = False
                ElseIf newNormal.X = 0 AndAlso newNormal.Y = 0 AndAlso newNormal.Z = 0 Then

                    Dim editedEdges As List(Of Integer) = FixColinearEdgeCollapses(OpposingVerts, FacetIndices(i), TargetVert)
                    For c = 0 To editedEdges.Count - 1
                        retList.Add(editedEdges(c))
                    Next
                Else

                    newNormal.Normalize()
                    If Vector3D.AngleBetween(newNormal, _facets(FacetIndices(i)).Normal) > 90 Then
                        'The facet likely must be modified and ,afterwards, opposing edges should be modified.
                        Dim modifiedFacets As List(Of Integer) = ModifiedFlippedFacet(FacetIndices(i), TargetVert, holdPoint)

                        If modifiedFacets Is Nothing Then
                            Return Nothing
                        End If

                        For c = 0 To modifiedFacets.Count - 1
                            retList.Add(modifiedFacets(c))
                        Next

                        newNormal = FacetNormal(_facets(FacetIndices(i)).VertexPoints)

                        If newNormal.X = 0 AndAlso newNormal.Y = 0 AndAlso newNormal.Z = 0 Then
                            'the modification to the facet resulted in a zero-length facet

                            Dim editedEdges As List(Of Integer) = FixColinearEdgeCollapses(OpposingVerts, FacetIndices(i), TargetVert)
                            For c = 0 To editedEdges.Count - 1
                                retList.Add(editedEdges(c))
                            Next
                            newNormal = FacetNormal(_facets(FacetIndices(i)).VertexPoints)
                        End If
                        newNormal.Normalize()
                        Dim neighbors As List(Of Integer) = GetFacetNeighborsByVertices(FacetIndices(i), holdPoint)

                        Dim neighborsFlippedFacets As List(Of Integer) = FindAndFixAssociatedFacetFlips(neighbors, holdPoint)

                        For c = 0 To neighborsFlippedFacets.Count - 1
                            retList.Add(neighborsFlippedFacets(c))
                        Next



                        If Vector3D.AngleBetween(newNormal, _facets(FacetIndices(i)).Normal) > 90 Then
                            stopUpdate = True
                        End If
                    End If

                    _facets(FacetIndices(i)).Normal = newNormal
                End If
            Next
        Loop Until stopUpdate = False
        Dim parallelEdgeFacets As New Dictionary(Of Integer, Byte)
        Dim retListReduced As New List(Of Integer)
        For i = 0 To retList.Count - 1
            If Not parallelEdgeFacets.ContainsKey(retList(i)) Then
                parallelEdgeFacets.Add(retList(i), 1)
                retListReduced.Add(retList(i))
            End If
        Next
        Return retListReduced
    End Function

    ''' <summary>
    ''' Rebuilds every vertex's UsedBy from scratch as an ArrayList of facet indices, one entry per
    ''' corner, so a facet that names a vertex twice is listed twice. tempBool is False, so only the
    ''' second loop runs and facets are added whatever their UseFeature flag; UsedByEdge is left as
    ''' it is.
    ''' </summary>
    Private Sub UpdateAllVertexUseByData()
        Dim i As Integer, j As Integer
        Dim tempBool As Boolean = False 'Remove second run after integrity is confirmed
        For i = 0 To _verts.Length - 1
            _verts(i).UsedBy = New ArrayList
        Next

        'not all facets correctly reference the same vertices, that is, facets at the same location appear to have different vertices (due to floating point issues)
        If tempBool Then
            For i = 0 To _facets.Length - 1
                Dim fac As FeatureGeom = _facets(i)

                If _verts(fac.VertexPoints(0)).Location = _verts(fac.VertexPoints(1)).Location OrElse
                    _verts(fac.VertexPoints(0)).Location = _verts(fac.VertexPoints(2)).Location OrElse
                    _verts(fac.VertexPoints(2)).Location = _verts(fac.VertexPoints(2)).Location Then

                    'this facet refers to the same vertices, it should not be considered in the data structure and will be ignored
                    fac.UseFeature = False

                Else
                    fac.UseFeature = True
                    For j = 0 To fac.VertexPoints.Length - 1
                        _verts(fac.VertexPoints(j)).UsedBy.Add(i)
                    Next
                End If

                fac = Nothing
            Next
        Else
            For i = 0 To _facets.Length - 1
                Dim fac As FeatureGeom = _facets(i)

                For j = 0 To fac.VertexPoints.Length - 1
                    _verts(fac.VertexPoints(j)).UsedBy.Add(i)
                Next

                fac = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' Merges MoveVertex's association list into TargetVertex's, gives MoveVertex a copy of the
    ''' merged list, adds each vertex to the other's list and switches MoveVertex off. Example:
    ''' target {4} and move {7} become target {4,7,MoveVertex} and move {4,7,TargetVertex}.
    ''' </summary>
    Private Sub UpdateAssociations(TargetVertex As Integer, MoveVertex As Integer)
        If _verts(TargetVertex).Association Is Nothing Then
            _verts(TargetVertex).Association = New List(Of Integer)
        End If

        Dim i As Integer
        Dim a As List(Of Integer) = CType(_verts(TargetVertex).Association, List(Of Integer))
        If _verts(MoveVertex).Association IsNot Nothing Then
            Dim tempA As List(Of Integer) = CType(_verts(MoveVertex).Association, List(Of Integer))
            For i = 0 To tempA.Count - 1
                If Not a.Contains(tempA(i)) Then a.Add(tempA(i))
            Next
        End If
        a = Nothing
        _verts(MoveVertex).Association = New List(Of Integer)(CType(_verts(TargetVertex).Association, List(Of Integer)))
        Dim tA As List(Of Integer) = CType(_verts(TargetVertex).Association, List(Of Integer))
        If Not tA.Contains(MoveVertex) Then tA.Add(MoveVertex)
        tA = Nothing

        Dim mA As List(Of Integer) = CType(_verts(MoveVertex).Association, List(Of Integer))
        If Not mA.Contains(TargetVertex) Then mA.Add(TargetVertex)
        mA = Nothing

        _verts(MoveVertex).VertUsed = False
    End Sub

    ''' <summary>
    ''' Sets the vertex normal to the plain average of its used facets' normals, without
    ''' renormalizing. Example: used facets with (0,0,1) and (1,0,0) give (0.5,0,0.5). False is
    ''' returned, with the normal unchanged, when a listed facet is Nothing or none is in use. A
    ''' vertex whose current normal is exactly (0,0,0) also keeps it and returns False.
    ''' </summary>
    Private Function UpdateVertexNormal(VertexIndex As Integer) As Boolean
        'Returns if the vertex is still in use
        Dim i As Integer, j As Integer
        Dim cnt As Integer = 0
        Dim newNorm As New Vector3D(0, 0, 0)
        With _verts(VertexIndex)
            For i = 0 To .UsedBy.Count - 1
                j = CInt(.UsedBy(i))
                If _facets(j) Is Nothing Then
                    Return False

                Else
                    If _facets(j).UseFeature Then
                        newNorm.X += _facets(j).Normal.X
                        newNorm.Y += _facets(j).Normal.Y
                        newNorm.Z += _facets(j).Normal.Z
                        cnt += 1
                    End If
                End If
            Next
        End With
        If cnt > 0 Then
            newNorm.X /= cnt
            newNorm.Y /= cnt
            newNorm.Z /= cnt
        Else
            Return False
        End If

        If _verts(VertexIndex).VertNormal.X = 0 Then
            If _verts(VertexIndex).VertNormal.Y = 0 Then
                If _verts(VertexIndex).VertNormal.Z = 0 Then
                    Return False
                Else
                    _verts(VertexIndex).VertNormal = newNorm
                    Return True

                End If
            Else
                _verts(VertexIndex).VertNormal = newNorm
                Return True
            End If
        Else
            _verts(VertexIndex).VertNormal = newNorm
            Return True
        End If
    End Function

    ''' <summary>
    ''' Re-points the edges and facets listed on NewVertexIndex from OriginalVertexIndex to
    ''' NewVertexIndex. Either endpoint of an edge can match, but only the first matching corner of
    ''' a facet is changed.
    ''' </summary>
    Private Sub UpdateVertexEdgeAndFacetReferences(OriginalVertexIndex As Integer, NewVertexIndex As Integer)
        'The original vertex still has the referenced data.  The updated vertex is missing this info.
        Dim i As Integer, j As Integer

        For i = 0 To _verts(NewVertexIndex).UsedByEdge.Count - 1
            With _edges(_verts(NewVertexIndex).UsedByEdge(i))
                If .P(0) = OriginalVertexIndex Then
                    .P(0) = NewVertexIndex
                ElseIf .P(1) = OriginalVertexIndex Then
                    .P(1) = NewVertexIndex
                End If
            End With
        Next
        For i = 0 To _verts(NewVertexIndex).UsedBy.Count - 1
            With _facets(CInt(_verts(NewVertexIndex).UsedBy(i)))
                For j = 0 To .VertexPoints.Length - 1
                    If .VertexPoints(j) = OriginalVertexIndex Then
                        .VertexPoints(j) = NewVertexIndex
                        Exit For
                    End If
                Next
            End With
        Next
    End Sub

    ''' <summary>
    ''' Re-points the listed edges from OldVertex to NewVertex, then finds edges that now join the
    ''' same pair by keying on the sorted endpoints. The first edge seen for a pair is kept, and
    ''' each later one is mapped to it and dropped from Edges, which is replaced through ByRef.
    ''' Example: edge 5 (A,C) and edge 9 (B,C), with B replaced by A, give {9 → 5}, and 9 leaves
    ''' Edges.
    ''' </summary>
    Private Function UpdateVertexEdgeReference(ByRef Edges As List(Of Integer), OldVertex As Integer, NewVertex As Integer) As Dictionary(Of Integer, Integer)
        'remove the old edge (that has the move vertex)
        Dim nonDuplicateEdges As New List(Of Integer)
        Dim i As Integer, j As Integer
        Dim preReturnEdges As New Dictionary(Of Integer, Integer)
        Dim jaggedEdgeTest As New Dictionary(Of Tuple(Of Integer, Integer), Integer)
        For i = 0 To Edges.Count - 1
            With _edges(Edges(i))
                For j = 0 To 1
                    If .P(j) = OldVertex Then .P(j) = NewVertex
                Next
                Dim sortedV As Tuple(Of Integer, Integer) = GetSortedTuple(.P)
                Dim dupEdge As Integer
                If jaggedEdgeTest.TryGetValue(sortedV, dupEdge) Then
                    preReturnEdges.Add(Edges(i), dupEdge)
                Else
                    nonDuplicateEdges.Add(Edges(i))
                    jaggedEdgeTest.Add(sortedV, Edges(i))
                End If

            End With
        Next

        Edges = New List(Of Integer)(nonDuplicateEdges)
        Return preReturnEdges

    End Function

    ''' <summary>
    ''' For each (discarded, surviving) pair, the surviving edge's AssocFeats becomes the facets
    ''' found on exactly one of the two edges. Example: key facets {1,2} and value facets {2,3} give
    ''' the value edge {1,3}.
    ''' </summary>
    Private Sub UpdateReplacedEdgeFacetRefs(Replacements As Dictionary(Of Integer, Integer))

        For Each pair In Replacements

            Dim facetRef As New List(Of Integer)
            Dim keyEdgeFacets As New List(Of Integer)(_edges(pair.Key).AssocFeats)
            Dim valueEdgeFacets As New List(Of Integer)(_edges(pair.Value).AssocFeats)
            For i As Integer = 0 To keyEdgeFacets.Count - 1

                If Not valueEdgeFacets.Contains(keyEdgeFacets(i)) Then
                    facetRef.Add(keyEdgeFacets(i))
                End If
            Next
            For i As Integer = 0 To valueEdgeFacets.Count - 1
                If Not keyEdgeFacets.Contains(valueEdgeFacets(i)) Then
                    facetRef.Add(valueEdgeFacets(i))
                End If
            Next
            _edges(pair.Value).AssocFeats = New List(Of Integer)(facetRef)
        Next
    End Sub

    ''' <summary>
    ''' Replaces both lists with new copies of the given ones, so later edits to the arguments do
    ''' not reach the vertex.
    ''' </summary>
    Private Sub UpdateVertexUseByData(VertexIndex As Integer, AssociatedEdges As List(Of Integer), AssociatedFacets As List(Of Integer))
        With _verts(VertexIndex)
            .UsedByEdge = New List(Of Integer)(AssociatedEdges)
            .UsedBy = New ArrayList(AssociatedFacets)
        End With
    End Sub

    ''' <summary>
    ''' Recomputes the normal of each distinct vertex of the given facets once, after the facets'
    ''' own normals have been updated.
    ''' </summary>
    Private Function UpdateAssocFacetsVertexNormals(AssocFacets As List(Of Integer)) As List(Of Integer)
        'Given the associated facets based on an updated vertex, get a list of all the verts
        Dim AssocVerts As New Dictionary(Of Integer, Byte)
        Dim i As Integer, j As Integer
        For i = 0 To AssocFacets.Count - 1
            Dim fac As FeatureGeom = _facets(AssocFacets(i))
            For j = 0 To fac.VertexPoints.Length - 1
                If Not AssocVerts.ContainsKey(fac.VertexPoints(j)) Then
                    AssocVerts.Add(fac.VertexPoints(j), 1)
                End If
            Next
            fac = Nothing
        Next
        Dim retList As New List(Of Integer)
        For Each vert In AssocVerts
            If Not UpdateVertexNormal(vert.Key) Then
                retList.Add(vert.Key)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' For each collapsed facet, the first corner that is neither collapse vertex loses that facet
    ''' from its UsedBy. ArrayList.Remove removes only the first matching entry.
    ''' </summary>
    Private Sub RemoveCollapsedFacetFromOpVerts(CollapsedFacets As List(Of Integer), CollapseVertices() As Integer)
        Dim i As Integer, j As Integer
        Dim collapseVertex As Integer
        For i = 0 To CollapsedFacets.Count - 1
            Dim facet As FeatureGeom = _facets(CollapsedFacets(i))
            For j = 0 To facet.VertexPoints.Length - 1
                If facet.VertexPoints(j) <> CollapseVertices(0) AndAlso facet.VertexPoints(j) <> CollapseVertices(1) Then
                    collapseVertex = facet.VertexPoints(j)
                    Exit For
                End If
            Next
            _verts(collapseVertex).UsedBy.Remove(CollapsedFacets(i))
            facet = Nothing
        Next
    End Sub

    ''' <summary>
    ''' For each collapsed facet, the first corner outside the collapse pair loses that facet and
    ''' every discarded key edge. remainingVerts is paired with CollapsedFacets by position. Each
    ''' surviving edge's AssocFeats is then built by toggling: a facet found on both edges is
    ''' removed, and any other is kept.
    ''' </summary>
    Private Sub RemoveCollapsedReferences(CollapsedFacets As List(Of Integer), CollapsedEdge As Integer, TargetVert As Integer, MoveVert As Integer, Replacements As Dictionary(Of Integer, Integer))
        Dim remainingVerts As New List(Of Integer)
        Dim i As Integer, j As Integer, k As Integer
        For i = 0 To CollapsedFacets.Count - 1
            Dim facet As FeatureGeom = _facets(CollapsedFacets(i))
            For j = 0 To facet.VertexPoints.Length - 1
                If facet.VertexPoints(j) <> TargetVert AndAlso facet.VertexPoints(j) <> MoveVert Then
                    remainingVerts.Add(facet.VertexPoints(j))
                    Exit For
                End If
            Next
            facet = Nothing
        Next

        For i = 0 To CollapsedFacets.Count - 1

            _verts(remainingVerts(i)).UsedBy.Remove(CollapsedFacets(i))
        Next

        For j = 0 To remainingVerts.Count - 1

            For Each repl In Replacements

                _verts(remainingVerts(j)).UsedByEdge.Remove(repl.Key)
            Next
        Next

        For Each repl In Replacements
            Dim assocFacets As New List(Of Integer)
            For k = 0 To _edges(repl.Key).AssocFeats.Count - 1
                assocFacets.Add(_edges(repl.Key).AssocFeats(k))
            Next
            For k = 0 To _edges(repl.Value).AssocFeats.Count - 1
                If assocFacets.Contains(_edges(repl.Value).AssocFeats(k)) Then
                    assocFacets.Remove(_edges(repl.Value).AssocFeats(k))
                Else
                    assocFacets.Add(_edges(repl.Value).AssocFeats(k))
                End If
            Next
            _edges(repl.Value).AssocFeats = New List(Of Integer)(assocFacets)
        Next
   
    End Sub

    ''' <summary>
    ''' Drops the discarded key edges and, when given, DeletedEdges, keeping the order;
    ''' CollapseVertices re-costs what remains.
    ''' </summary>
    Private Function ExcludeCollapsedEdgeFromAssociatedEdges(AssociatedEdges As List(Of Integer),
                                                             ReplacedEdges As Dictionary(Of Integer, Integer), DeletedEdges As List(Of Integer)) As List(Of Integer)

        Dim replaceRemovedList As New List(Of Integer)
        Dim i As Integer
        For i = 0 To AssociatedEdges.Count - 1
            If Not ReplacedEdges.ContainsKey(AssociatedEdges(i)) Then
                replaceRemovedList.Add(AssociatedEdges(i))
            End If
        Next
        If DeletedEdges Is Nothing Then
            Return replaceRemovedList
        Else
            Dim returnData As New List(Of Integer)
            For i = 0 To replaceRemovedList.Count - 1
                If Not DeletedEdges.Contains(replaceRemovedList(i)) Then
                    returnData.Add(replaceRemovedList(i))
                End If
            Next
            Return returnData
        End If

    End Function

    ''' <summary>
    ''' Switches off every edge and facet of each tetra vertex, recording them in a new DeleteEdges
    ''' list and in CollapsedFacets. The hole-closure pairs are added to ReplacementEdges where they
    ''' are not keys yet. In OppositeVertices the tetra vertices are replaced by j, the last
    ''' neighbour found that is none of the tetra vertices, MoveVert or TargetVert.
    ''' </summary>
    Private Sub IncludeHoleCollapseItems(ByRef ReplacementEdges As Dictionary(Of Integer, Integer), HoleCollapses As List(Of Tuple(Of Integer, Integer)), TetraVertices As List(Of Integer), ByRef DeleteEdges As List(Of Integer), ByRef CollapsedFacets As List(Of Integer), ByRef OppositeVertices As List(Of Integer), TargetVert As Integer, MoveVert As Integer)
        DeleteEdges = New List(Of Integer)
        Dim i As Integer, j As Integer, k As Integer, l As Integer
        For Each vertIndex In TetraVertices
            For i = 0 To _verts(vertIndex).UsedByEdge.Count - 1
                DeleteEdges.Add(_verts(vertIndex).UsedByEdge(i))
                _edges(_verts(vertIndex).UsedByEdge(i)).UseEdge = False
            Next
        Next

        For Each collapse In HoleCollapses
            If Not ReplacementEdges.ContainsKey(collapse.Item1) Then ReplacementEdges.Add(collapse.Item1, collapse.Item2)
        Next
        Dim tempFacets As New List(Of Integer)
        For Each vertIndex In TetraVertices
            For i = 0 To _verts(vertIndex).UsedBy.Count - 1
                j = CInt(_verts(vertIndex).UsedBy(i))
                _facets(j).UseFeature = False
                tempFacets.Add(j)
            Next
        Next
        For i = 0 To tempFacets.Count - 1
            If Not CollapsedFacets.Contains(tempFacets(i)) Then
                CollapsedFacets.Add(tempFacets(i))
            End If
        Next

        For Each vertIndex In TetraVertices
            j = -1
            For k = 0 To _verts(vertIndex).UsedByEdge.Count - 1
                Dim indices() As Integer = _edges(_verts(vertIndex).UsedByEdge(k)).P
                For l = 0 To 1
                    If Not TetraVertices.Contains(indices(l)) AndAlso indices(l) <> MoveVert AndAlso indices(l) <> TargetVert Then
                        j = indices(l)
                    End If
                Next
            Next
            For k = 0 To TetraVertices.Count - 1
                OppositeVertices.Remove(TetraVertices(k))
            Next
            If j > -1 Then OppositeVertices.Add(j)
        Next

    End Sub

    ''' <summary>
    ''' Narrows AssociatedFacets, replaced through ByRef, to those not used by any hole vertex. It
    ''' returns the hole vertices' facets that are not in CollapsedFacet, or Nothing when
    ''' HoleVertices is Nothing.
    ''' </summary>
    Private Function ExcludeCollapsedHoleFacetsFromAssocFacets(ByRef AssociatedFacets As List(Of Integer), HoleVertices As List(Of Integer), CollapsedFacet As List(Of Integer)) As List(Of Integer)
        If HoleVertices Is Nothing Then Return Nothing
        Dim i As Integer, j As Integer, k As Integer

        Dim vertUsedByFacets As New Dictionary(Of Integer, Byte)
        For i = 0 To HoleVertices.Count - 1
            For j = 0 To _verts(HoleVertices(i)).UsedBy.Count - 1
                k = CInt(_verts(HoleVertices(i)).UsedBy(j))
                If Not vertUsedByFacets.ContainsKey(k) Then
                    vertUsedByFacets.Add(k, 1)
                End If
            Next
        Next
        Dim newFacets As New List(Of Integer)
        For i = 0 To HoleVertices.Count - 1
            For j = 0 To AssociatedFacets.Count - 1
                If Not vertUsedByFacets.ContainsKey(AssociatedFacets(j)) AndAlso Not newFacets.Contains(AssociatedFacets(j)) Then
                    newFacets.Add(AssociatedFacets(j))
                End If
            Next
        Next
        AssociatedFacets = New List(Of Integer)(newFacets)

        Dim holeFacets As New List(Of Integer)
        For Each facet In vertUsedByFacets

            If Not CollapsedFacet.Contains(facet.Key) Then
                holeFacets.Add(facet.Key)
            End If
        Next
        Return holeFacets
    End Function

    ''' <summary>
    ''' Rebuilds each opposing vertex's UsedBy without the collapsed facets. The Dictionary.Add
    ''' requires CollapsedFacets to have no repeats; a repeat raises an error, which inside
    ''' CollapseVertices leads to Rollback.
    ''' </summary>
    Private Sub RemoveFacetsFromOpposingVertices(OpposingVerts As List(Of Integer), CollapsedFacets As List(Of Integer))
        Dim arry As New Dictionary(Of Integer, Byte)
        Dim i As Integer, j As Integer
        For i = 0 To CollapsedFacets.Count - 1
            arry.Add(CollapsedFacets(i), 1)
        Next
        For i = 0 To OpposingVerts.Count - 1
            Dim lst As New List(Of Integer)
            With _verts(OpposingVerts(i))
                For j = 0 To .UsedBy.Count - 1
                    If Not arry.ContainsKey(CInt(.UsedBy(j))) Then lst.Add(CInt(.UsedBy(j)))
                Next
                .UsedBy = New ArrayList(lst)
            End With

        Next
    End Sub

    ''' <summary>
    ''' Rebuilds each opposing vertex's UsedByEdge without the discarded key edges and, when given,
    ''' without DeletedEdges; the surviving value edges stay listed.
    ''' </summary>
    Private Sub RemoveEdgesFromOpposingVertices(OpposingVerts As List(Of Integer), Replacements As Dictionary(Of Integer, Integer), DeletedEdges As List(Of Integer))
        Dim i As Integer, j As Integer
        For i = 0 To OpposingVerts.Count - 1
            Dim lst As New List(Of Integer)
            With _verts(OpposingVerts(i))
                For j = 0 To .UsedByEdge.Count - 1
                    If Not Replacements.ContainsKey(.UsedByEdge(j)) Then lst.Add(.UsedByEdge(j))
                Next
                .UsedByEdge = New List(Of Integer)(lst)
            End With
        Next

        If DeletedEdges IsNot Nothing Then
            For i = 0 To OpposingVerts.Count - 1
                Dim lst As New List(Of Integer)
                With _verts(OpposingVerts(i))
                    For j = 0 To .UsedByEdge.Count - 1
                        If Not DeletedEdges.Contains(.UsedByEdge(j)) Then lst.Add(.UsedByEdge(j))
                    Next
                    .UsedByEdge = New List(Of Integer)(lst)
                End With
            Next
        End If
    End Sub

    ''' <summary>
    ''' TargetVert's UsedBy becomes MoveVert's facets followed by its own, leaving out
    ''' CollapseFacets and ExcludedFacets. A facet listed on both vertices and not left out would
    ''' appear twice. CollapseFacets must hold no repeats, because each is added to the dictionary
    ''' with Add.
    ''' </summary>
    Private Sub CombineFacetUseInTarget(TargetVert As Integer, MoveVert As Integer,
                                        CollapseFacets As List(Of Integer), ExcludedFacets As List(Of Integer))
        Dim i As Integer
        Dim dic As New Dictionary(Of Integer, Byte)
        For i = 0 To CollapseFacets.Count - 1
            dic.Add(CollapseFacets(i), 1)
        Next
        If ExcludedFacets IsNot Nothing Then
            For i = 0 To ExcludedFacets.Count - 1
                If Not dic.ContainsKey(ExcludedFacets(i)) Then dic.Add(ExcludedFacets(i), 1)
            Next
        End If

        Dim replacementArr As New List(Of Integer)
        With _verts(MoveVert)
            For i = 0 To .UsedBy.Count - 1
                If Not dic.ContainsKey(CInt(.UsedBy(i))) Then replacementArr.Add(CInt(.UsedBy(i)))
            Next
        End With

        With _verts(TargetVert)
            For i = 0 To .UsedBy.Count - 1
                If Not dic.ContainsKey(CInt(.UsedBy(i))) Then replacementArr.Add(CInt(.UsedBy(i)))
            Next
            .UsedBy = New ArrayList(replacementArr)
        End With
    End Sub

    ''' <summary>
    ''' Appends MoveVert's edges to TargetVert's UsedByEdge, skipping the discarded keys, then
    ''' removes CollapseEdge. CollapseEdge is made a temporary key mapped to -1 so that MoveVert's
    ''' copy of it is skipped. It is taken out again unless it was already a key, so the caller's
    ''' map holds no -1 value when ReReferenceEdgesInFacets and MarkUnusedItems use it.
    ''' </summary>
    Private Sub CombineEdgeUseInTarget(TargetVert As Integer, MoveVert As Integer, CollapseEdge As Integer, Replacements As Dictionary(Of Integer, Integer), DeletedEdges As List(Of Integer))
        Dim i As Integer
        Dim removeTempReplace As Boolean
        If Not Replacements.ContainsKey(CollapseEdge) Then
            Replacements.Add(CollapseEdge, -1)
            removeTempReplace = True
        End If

        For i = 0 To _verts(MoveVert).UsedByEdge.Count - 1
            If Not Replacements.ContainsKey(_verts(MoveVert).UsedByEdge(i)) Then _verts(TargetVert).UsedByEdge.Add(_verts(MoveVert).UsedByEdge(i))
        Next
        ' List.Remove drops only the first occurrence of CollapseEdge.
        _verts(TargetVert).UsedByEdge.Remove(CollapseEdge)
        If removeTempReplace Then Replacements.Remove(CollapseEdge)

        'Remove deleted edges
        If DeletedEdges IsNot Nothing Then
            Dim lst As New List(Of Integer)
            For i = 0 To _verts(TargetVert).UsedByEdge.Count - 1
                If Not DeletedEdges.Contains(_verts(TargetVert).UsedByEdge(i)) Then lst.Add(_verts(TargetVert).UsedByEdge(i))
            Next
            _verts(TargetVert).UsedByEdge = New List(Of Integer)(lst)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds TargetVert's UsedByEdge as a new list from MoveVert's non-collapsed, non-discarded
    ''' edges followed by its own minus CollapseEdge, with no DeletedEdges filter.
    ''' </summary>
    Private Sub CombineEdgeUseInTarget_DEL(TargetVert As Integer, MoveVert As Integer, CollapseEdge As Integer,
                                           Replacements As Dictionary(Of Integer, Integer))
        Dim i As Integer
        Dim arr As New List(Of Integer)
        With _verts(MoveVert)
            For i = 0 To .UsedByEdge.Count - 1
                If .UsedByEdge(i) <> CollapseEdge AndAlso Not Replacements.ContainsKey(.UsedByEdge(i)) Then
                    arr.Add(.UsedByEdge(i))
                End If
            Next
        End With
        With _verts(TargetVert)
            For i = 0 To .UsedByEdge.Count - 1
                If .UsedByEdge(i) <> CollapseEdge Then arr.Add(.UsedByEdge(i))
            Next
            .UsedByEdge = New List(Of Integer)(arr)
        End With
    End Sub

    ''' <summary>
    ''' Walks TargetVert's UsedBy, which after CombineFacetUseInTarget also holds MoveVert's
    ''' surviving facets, and writes each facet a new corner array with MoveVert replaced by
    ''' TargetVert. Any facet left with two equal corners is switched off. Run before the merge, it
    ''' would miss MoveVert's facets.
    ''' </summary>
    Private Sub ReReferenceVerticesInFacets(TargetVert As Integer, MoveVert As Integer)
        Dim i As Integer, j As Integer

        With _verts(TargetVert)
            For i = 0 To .UsedBy.Count - 1
                Dim f As Integer = CInt(.UsedBy(i))
                Dim vertPoints() As Integer = CType(_facets(f).VertexPoints.Clone, Integer())

                For j = 0 To vertPoints.Length - 1
                    If vertPoints(j) = MoveVert Then
                        vertPoints(j) = TargetVert
                    End If
                Next
                _facets(f).VertexPoints = CType(vertPoints.Clone, Integer())
                CheckFacetValidity(f)
            Next
        End With
    End Sub

    ''' <summary>
    ''' For older version, it was causing problems when the MoveVert and TargetVert had common facets. The problem seems to have been fixed
    ''' and this function is to be obsolete.
    ''' </summary>
    ''' <param name="TargetVert"></param>
    ''' <param name="MoveVert"></param>
    ''' <remarks></remarks>
    Private Sub ReReferenceVerticesInFacets_DEL(TargetVert As Integer, MoveVert As Integer)
        Dim i As Integer, j As Integer

        ' Rewrites MoveVert's facets first and then TargetVert's, so a facet on both is visited
        ' twice; the second visit finds no MoveVert corner left.
        With _verts(MoveVert)
            For i = 0 To .UsedBy.Count - 1
                Dim f As Integer = CInt(.UsedBy(i))
                Dim vertPoints() As Integer = CType(_facets(f).VertexPoints.Clone, Integer())

                For j = 0 To vertPoints.Length - 1
                    If vertPoints(j) = MoveVert Then
                        vertPoints(j) = TargetVert
                    End If
                Next
                _facets(f).VertexPoints = CType(vertPoints.Clone, Integer())
                CheckFacetValidity(f)
            Next
        End With
        With _verts(TargetVert)
            For i = 0 To .UsedBy.Count - 1
                Dim f As Integer = CInt(.UsedBy(i))
                Dim vertPoints() As Integer = CType(_facets(f).VertexPoints.Clone, Integer())

                For j = 0 To vertPoints.Length - 1
                    If vertPoints(j) = MoveVert Then
                        vertPoints(j) = TargetVert
                    End If
                Next
                _facets(f).VertexPoints = CType(vertPoints.Clone, Integer())
                CheckFacetValidity(f)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Rewrites MoveVert endpoints to TargetVert on every edge in either vertex's UsedByEdge. After
    ''' the merge, TargetVert's list repeats most of MoveVert's edges, and the second visit finds
    ''' nothing left to change. The collapsed edge becomes (TargetVert, TargetVert), and
    ''' CheckEdgeValidity switches it off.
    ''' </summary>
    Private Sub ReReferenceVerticesInEdges(TargetVert As Integer, MoveVert As Integer)
        Dim i As Integer, j As Integer
        With _verts(MoveVert)
            For i = 0 To .UsedByEdge.Count - 1
                Dim c As Integer = .UsedByEdge(i)
                For j = 0 To 1
                    If _edges(c).P(j) = MoveVert Then
                        _edges(c).P(j) = TargetVert
                    End If
                Next
                CheckEdgeValidity(c)
            Next
        End With
        With _verts(TargetVert)
            For i = 0 To .UsedByEdge.Count - 1
                Dim c As Integer = .UsedByEdge(i)
                For j = 0 To 1
                    If _edges(c).P(j) = MoveVert Then
                        _edges(c).P(j) = TargetVert
                    End If
                Next
                CheckEdgeValidity(c)
            Next
        End With
    End Sub

    ''' <summary>
    ''' For each (discarded, surviving) pair with both indices at 0 or above, the surviving edge's
    ''' AssocFeats becomes the non-collapsed facets of the discarded edge followed by its own.
    ''' Example: discarded (M,O) on {c, f4} and surviving (T,O) on {c, f7}, with c collapsed, give
    ''' {f4, f7}. Pairs with a negative index are left alone.
    ''' </summary>
    Private Sub ReReferenceFacetsInEdges(Replacements As Dictionary(Of Integer, Integer), CollapsedFacets As List(Of Integer))
        Dim i As Integer
        For Each replacer In Replacements
            Dim edgeFacet As New List(Of Integer)
            If replacer.Key >= 0 AndAlso replacer.Value >= 0 Then
                With _edges(replacer.Key)
                    For i = 0 To .AssocFeats.Count - 1
                        If Not CollapsedFacets.Contains(.AssocFeats(i)) Then
                            edgeFacet.Add(.AssocFeats(i))
                        End If
                    Next
                End With
                With _edges(replacer.Value)
                    For i = 0 To .AssocFeats.Count - 1
                        If Not CollapsedFacets.Contains(.AssocFeats(i)) Then
                            edgeFacet.Add(.AssocFeats(i))
                        End If
                    Next
                End With
                _edges(replacer.Value).AssocFeats = New List(Of Integer)(edgeFacet)
            Else
                i = i
            End If
        Next
    End Sub

    ''' <summary>
    ''' In each listed facet, any edge index that is a discarded key is replaced by its surviving
    ''' value, so facets that named a MoveVert-side edge now name the TargetVert one.
    ''' </summary>
    Private Sub ReReferenceEdgesInFacets(AssociatedFacets As List(Of Integer), Replacements As Dictionary(Of Integer, Integer))
        Dim i As Integer, j As Integer, value As Integer
        For i = 0 To AssociatedFacets.Count - 1
            With _facets(AssociatedFacets(i))
                For j = 0 To .Edge.Length - 1
                    If Replacements.TryGetValue(.Edge(j), value) Then
                        .Edge(j) = value
                    End If
                Next
            End With
        Next
    End Sub

    ''' <summary>
    ''' Copies TargetVert's position into MoveVert. The collapse itself re-points references and
    ''' leaves positions untouched.
    ''' </summary>
    Private Sub MoveVertexLocation(TargetVert As Integer, MoveVert As Integer)
        With _verts(TargetVert).Location
            _verts(MoveVert).Location = New Point3D(.X, .Y, .Z)
        End With
    End Sub

    '''<summary>When a proposed collapse will be non-manifold, the facets including the vertices 
    ''' need to be raised back into consideration.  The facets cause the removal of manifolds but the
    ''' the facets' edges are kept based on another cost consideration.
    ''' This function is complicated by the need to check for other non-removed facets that may have 
    ''' a shared edge </summary>
    Private Function RemoveOverlappingFacets(NonManifoldVertex As List(Of Integer)) As List(Of Integer)
        Dim i As Integer, j As Integer, k As Integer, currentFacet As Integer, vertIndex As Integer
        Dim OverlappingVertices As New List(Of Integer)
        Dim associatedEdges As New Dictionary(Of Integer, Byte)
        Dim associatedFacets As New Dictionary(Of Integer, Byte)

        'remove features and edges, need to maintain consistency in the edges
        For i = 0 To NonManifoldVertex.Count - 1
            ' Each given vertex is switched off along with all its edges and facets. _currentSize
            ' drops once per facet that was still in use, and the other corners of those facets
            ' are collected.
            With _verts(NonManifoldVertex(i))
                .VertUsed = False

                For j = 0 To .UsedByEdge.Count - 1
                    _edges(.UsedByEdge(j)).UseEdge = False
                    If Not associatedEdges.ContainsKey(.UsedByEdge(j)) Then associatedEdges.Add(.UsedByEdge(j), 1)
                Next

                For j = 0 To .UsedBy.Count - 1
                    currentFacet = CInt(.UsedBy(j))
                    If Not associatedFacets.ContainsKey(currentFacet) Then associatedFacets.Add(currentFacet, 1)
                    If _facets(currentFacet).UseFeature Then
                        _currentSize -= 1
                        _facets(currentFacet).UseFeature = False
                    End If


                    For k = 0 To _facets(currentFacet).VertexPoints.Length - 1
                        vertIndex = _facets(currentFacet).VertexPoints(k)
                        If Not OverlappingVertices.Contains(vertIndex) AndAlso Not NonManifoldVertex.Contains(vertIndex) Then
                            OverlappingVertices.Add(vertIndex)
                        End If
                    Next
                Next
            End With
        Next


        ' Each collected vertex that is still in use keeps only the edges and facets that were not
        ' just switched off.
        For i = 0 To OverlappingVertices.Count - 1
            Dim retainEdges As New List(Of Integer)
            Dim retainFacets As New List(Of Integer)
            With _verts(OverlappingVertices(i))
                If .VertUsed Then
                    For j = 0 To .UsedByEdge.Count - 1
                        If Not associatedEdges.ContainsKey(.UsedByEdge(j)) Then
                            retainEdges.Add(.UsedByEdge(j))
                        End If
                    Next

                    For j = 0 To .UsedBy.Count - 1
                        k = CInt(.UsedBy(j))
                        If Not associatedFacets.ContainsKey(k) Then
                            retainFacets.Add(k)
                        End If
                    Next

                    _verts(OverlappingVertices(i)).UsedByEdge = New List(Of Integer)(retainEdges)
                    _verts(OverlappingVertices(i)).UsedBy = New ArrayList(retainFacets)
                End If
            End With
        Next
        ' Returns the switched-off edge indices, each once.
        Dim retList() As Integer = New Integer(associatedEdges.Keys.Count - 1) {}
        associatedEdges.Keys.CopyTo(retList, 0)
        Return New List(Of Integer)(retList)
    End Function

    ''' <summary>
    ''' A facet with two equal corner indices has collapsed. It is switched off and counted out of
    ''' _currentSize only if it was in use, so repeated checks do not count it twice. Example: (M,
    ''' T, O) becomes (T, T, O) once M is replaced by T.
    ''' </summary>
    Private Sub CheckFacetValidity(FacetIndex As Integer)
        With _facets(FacetIndex)
            If .VertexPoints(0) = .VertexPoints(1) OrElse .VertexPoints(0) = .VertexPoints(2) OrElse .VertexPoints(1) = .VertexPoints(2) Then
                If .UseFeature Then
                    _currentSize -= 1
                    .UseFeature = False
                End If
            End If

        End With

    End Sub

    ''' <summary>
    ''' An edge whose endpoints have become the same vertex is switched off.
    ''' </summary>
    Private Sub CheckEdgeValidity(EdgeIndex As Integer)
        With _edges(EdgeIndex)
            If .P(0) = .P(1) Then
                .UseEdge = False
            End If
        End With
    End Sub


    ''' <summary>
    ''' Orders an edge's endpoints so that (3,7) and (7,3) produce equal Tuple keys, since Tuple
    ''' equality compares items.
    ''' </summary>
    Private Function GetSortedTuple(Vals() As Integer) As Tuple(Of Integer, Integer)
        If Vals(0) < Vals(1) Then
            Return New Tuple(Of Integer, Integer)(Vals(0), Vals(1))
        Else
            Return New Tuple(Of Integer, Integer)(Vals(1), Vals(0))
        End If
    End Function

    ''' <summary>
    ''' Treats points as equal when each coordinate matches after rounding to 6 decimals with halves
    ''' away from zero. Close values can still round apart: 0.0000004 and 0.0000006 are 2e-7 apart
    ''' but round to 0 and 0.000001.
    ''' </summary>
    Private Function ComparePoints(Point1 As Point3D, Point2 As Point3D) As Boolean
        If Math.Round(Point1.X, 6, MidpointRounding.AwayFromZero) = Math.Round(Point2.X, 6, MidpointRounding.AwayFromZero) AndAlso
            Math.Round(Point1.Y, 6, MidpointRounding.AwayFromZero) = Math.Round(Point2.Y, 6, MidpointRounding.AwayFromZero) AndAlso
            Math.Round(Point1.Z, 6, MidpointRounding.AwayFromZero) = Math.Round(Point2.Z, 6, MidpointRounding.AwayFromZero) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function FixColinearEdgeCollapses(OpposingVerts As List(Of Integer), IssueFacet As Integer, TargetVert As Integer) _
                                                As List(Of Integer)
       
        Return Nothing
    End Function

    Private Function ModifiedFlippedFacet(FacetIndex As Integer, StaticVertex As Integer, ByRef MoveVertexIndex As Integer) As List(Of Integer)
       
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the facets that are using the input points 
    ''' </summary>
    ''' <param name="VertexNeighbors"></param>
    ''' <param name="StaticVert"></param>
    ''' <param name="EndVert"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCheckFacetLocations(VertexNeighbors As Integer, StaticVert As Integer, EndVert As Integer) As List(Of Point3D())
        Dim i As Integer, j As Integer
        Dim retList As New List(Of Point3D())
        Dim facetLst As New Dictionary(Of Integer, Byte)
        Dim vertNeighborFacet As Integer
        For i = 0 To _verts(VertexNeighbors).UsedBy.Count - 1
            vertNeighborFacet = CInt(_verts(VertexNeighbors).UsedBy(i))
            Dim lst(_facets(vertNeighborFacet).VertexPoints.Length - 1) As Point3D
            For j = 0 To _facets(vertNeighborFacet).VertexPoints.Length - 1
                lst(j) = _verts(_facets(vertNeighborFacet).VertexPoints(j)).Location
            Next
            retList.Add(CType(lst.Clone, Point3D()))
            facetLst.Add(vertNeighborFacet, 1)
        Next
        ' Besides the neighbour's own facets, this adds the facet across the StaticVert–EndVert
        ' edge: the second AssocFeats entry when the first is already listed, otherwise the first.
        Dim edgeIndex As Integer = GetEdgeIndexFromVertices(StaticVert, EndVert)
        Dim stationaryPointFacet As Integer
        If _edges(edgeIndex).AssocFeats.Count > 1 AndAlso facetLst.ContainsKey(_edges(edgeIndex).AssocFeats(0)) Then
            stationaryPointFacet = _edges(edgeIndex).AssocFeats(1)
        ElseIf _edges(edgeIndex).AssocFeats.Count > 0 Then
            stationaryPointFacet = _edges(edgeIndex).AssocFeats(0)
        Else
            stationaryPointFacet = -1
        End If

        Dim lst1(_facets(stationaryPointFacet).VertexPoints.Length - 1) As Point3D
        For j = 0 To _facets(stationaryPointFacet).VertexPoints.Length - 1
            lst1(j) = _verts(_facets(stationaryPointFacet).VertexPoints(j)).Location
        Next

        retList.Add(CType(lst1.Clone, Point3D()))

        Return retList
    End Function

    ''' <summary>
    ''' Corner positions of each facet used by the given vertices, once each, in first-seen order,
    ''' skipping ExclusionFacets.
    ''' </summary>
    Private Function GetCheckFacetLocations(UseByVertices As List(Of Integer), ExclusionFacets As List(Of Integer)) As List(Of Point3D())
        Dim j As Integer, k As Integer, facet As Integer
        Dim retList As New List(Of Point3D())
        Dim facetList As New Dictionary(Of Integer, Byte)
        For j = 0 To UseByVertices.Count - 1
            For k = 0 To _verts(UseByVertices(j)).UsedBy.Count - 1
                facet = CInt(_verts(UseByVertices(j)).UsedBy(k))
                If Not ExclusionFacets.Contains(facet) AndAlso Not facetList.ContainsKey(facet) Then
                    Dim lst(_facets(facet).VertexPoints.Length - 1) As Point3D
                    Dim i As Integer
                    For i = 0 To _facets(facet).VertexPoints.Length - 1
                        lst(i) = _verts(_facets(facet).VertexPoints(i)).Location
                    Next
                    retList.Add(CType(lst.Clone, Point3D()))
                    facetList.Add(facet, 1)
                End If
            Next
        Next

        Return retList
    End Function

    ''' <summary>
    ''' Gathers corner positions around MoveVertex. With at least two AdditionalVerts, the facet
    ''' holding MoveVertex and the first two of them supplies the reference normal; otherwise
    ''' MoveVertex's vertex normal does. Facets of MoveVertex's other neighbours are added only
    ''' within AngleTolerance degrees of that normal, then all remaining facets of MoveVertex and
    ''' AdditionalVerts are added. The reference facet enters facetList without a position array, so
    ''' it is never returned. The values 99, 2 and 3 are only markers; just the keys are tested.
    ''' </summary>
    Private Function GetCheckFacetLocations(MoveVertex As Integer, AdditionalVerts() As Integer, Optional AngleTolerance As Double = 5) _
                            As List(Of Point3D())
        Dim i As Integer, j As Integer, facet As Integer
        Dim retList As New List(Of Point3D())
        Dim facetList As New Dictionary(Of Integer, Byte)
        Dim movedVertIndices As New List(Of Integer)
        Dim edgeVerts As New Dictionary(Of Integer, Byte)
        Dim fNormal As New Vector3D
        edgeVerts.Add(MoveVertex, Nothing)
        For i = 0 To AdditionalVerts.Length - 1
            If Not edgeVerts.ContainsKey(AdditionalVerts(i)) Then
                edgeVerts.Add(AdditionalVerts(i), Nothing)
            Else
                i = i
            End If
        Next

        If AdditionalVerts.Length > 1 Then

            For i = 0 To _verts(MoveVertex).UsedBy.Count - 1
                Dim eFacet As Integer = CInt(_verts(MoveVertex).UsedBy(i))
                Dim ptList As New List(Of Integer)(_facets(eFacet).VertexPoints)
                If ptList.Contains(MoveVertex) AndAlso ptList.Contains(AdditionalVerts(0)) AndAlso ptList.Contains(AdditionalVerts(1)) Then
                    facetList.Add(eFacet, 99)
                    fNormal = _facets(eFacet).Normal
                    Exit For
                End If
            Next
        End If
        ' A zero length means no matching facet was found, since fNormal starts as the zero
        ' vector.
        If fNormal.Length = 0 Then fNormal = _verts(MoveVertex).VertNormal

        For i = 0 To _verts(MoveVertex).UsedByEdge.Count - 1
            Dim edge As Integer = _verts(MoveVertex).UsedByEdge(i)
            For j = 0 To 1
                If Not edgeVerts.ContainsKey(_edges(edge).P(j)) Then
                    movedVertIndices.Add(_edges(edge).P(j))
                    edgeVerts.Add(_edges(edge).P(j), 1)
                End If
            Next
        Next

        For i = 0 To movedVertIndices.Count - 1
            For j = 0 To _verts(movedVertIndices(i)).UsedBy.Count - 1
                Dim nFacet As Integer = CInt(_verts(movedVertIndices(i)).UsedBy(j))
                If Not facetList.ContainsKey(nFacet) Then
                    If Vector3D.AngleBetween(_facets(nFacet).Normal, fNormal) <= AngleTolerance Then
                        Dim adjFacet(_facets(nFacet).VertexPoints.Length - 1) As Point3D
                        For k As Integer = 0 To adjFacet.Length - 1
                            adjFacet(k) = _verts(_facets(nFacet).VertexPoints(k)).Location
                        Next
                        retList.Add(CType(adjFacet.Clone, Point3D()))
                        facetList.Add(nFacet, 2)
                    End If
                End If
            Next
        Next
        Dim movedVerts As New List(Of Integer)(AdditionalVerts)
        movedVerts.Add(MoveVertex)
        For i = 0 To movedVerts.Count - 1

            For j = 0 To _verts(movedVerts(i)).UsedBy.Count - 1
                Dim mvFacet As Integer = CInt(_verts(movedVerts(i)).UsedBy(j))
                If Not facetList.ContainsKey(mvFacet) Then
                    Dim facetPoints(_facets(mvFacet).VertexPoints.Length - 1) As Point3D
                    For k As Integer = 0 To facetPoints.Length - 1
                        facetPoints(k) = _verts(_facets(mvFacet).VertexPoints(k)).Location
                    Next
                    retList.Add(CType(facetPoints.Clone, Point3D()))
                    facetList.Add(mvFacet, 3)
                End If
            Next
        Next

        Return retList
    End Function

    ''' <summary>
    ''' Returns the facets around any corner of FacetIndex that also contain InclusionVertex, each
    ''' once; FacetIndex itself is included when it contains InclusionVertex. Only the first three
    ''' corners of each candidate are compared.
    ''' </summary>
    Private Function GetFacetNeighborsByVertices(FacetIndex As Integer, InclusionVertex As Integer) As List(Of Integer)
        'This function should always be associated with a specific point,
        'To break facet continuity, one of the common vertices between facets is removed and its neighbors are updated.
        'It'd seem like that these neighbors should be updated immediately before considering another move.

        Dim facetList As New List(Of Integer)
        Dim vertFacetReference As New Dictionary(Of Integer, Byte)
        Dim i As Integer, j As Integer, facet As Integer
        For i = 0 To _facets(FacetIndex).VertexPoints.Length - 1

            Dim vIndex As Integer = _facets(FacetIndex).VertexPoints(i)
            For j = 0 To _verts(vIndex).UsedBy.Count - 1
                facet = CInt(_verts(vIndex).UsedBy(j))
                If _facets(facet).VertexPoints(0) = InclusionVertex OrElse
                    _facets(facet).VertexPoints(1) = InclusionVertex OrElse
                    _facets(facet).VertexPoints(2) = InclusionVertex Then
                    If Not vertFacetReference.ContainsKey(facet) Then
                        vertFacetReference.Add(facet, 1)
                        facetList.Add(facet)
                    End If

                End If
            Next
        Next
        Return facetList
    End Function

    ''' <summary>
    ''' Compares each neighbour's stored normal with one recomputed from its corners. AngleBetween
    ''' ignores length, so the unnormalized cross product is enough. Facets turned by more than 90
    ''' degrees go to ModifiedFlippedFacet, and the gathered indices are returned once each, in
    ''' first-seen order.
    ''' </summary>
    Private Function FindAndFixAssociatedFacetFlips(NeighborFacets As List(Of Integer), MoveVertex As Integer) As List(Of Integer)
        Dim returnList As New List(Of Integer)
        Dim j As Integer, k As Integer, c As Integer, retryCount As Integer
        For k = 0 To NeighborFacets.Count - 1

            Dim currentNormal As Vector3D = _facets(NeighborFacets(k)).Normal
            Dim computedNormal As Vector3D = FacetNormal(_facets(NeighborFacets(k)).VertexPoints)

            If Vector3D.AngleBetween(currentNormal, computedNormal) > 90 Then
                'The facet likely must be modified and ,afterwards, opposing edges should be modified.
                Dim modifiedFacets As List(Of Integer) = ModifiedFlippedFacet(NeighborFacets(k), MoveVertex, retryCount)

                For j = 0 To modifiedFacets.Count - 1
                    returnList.Add(modifiedFacets(j))
                Next

            End If
        Next
        Dim parallelEdgeFacets As New Dictionary(Of Integer, Byte)
        Dim retListReduced As New List(Of Integer)
        For c = 0 To returnList.Count - 1
            If Not parallelEdgeFacets.ContainsKey(returnList(c)) Then
                parallelEdgeFacets.Add(returnList(c), 1)
                retListReduced.Add(returnList(c))
            End If
        Next
        Return retListReduced
    End Function

End Class
End Namespace
