Imports InStep
Imports InStep.Decimate
Imports System.Windows.Media.Media3D
Imports System.Linq

Namespace Global.CybeDex.Decimate
''' <summary>
''' Decimates a triangle mesh by collapsing edges in order of cost. The cheapest ranked edge moves
''' one endpoint onto the other, then the neighborhood is re-referenced and re-costed. All work is
''' done on copies made in the constructor.
''' </summary>
Public Class ParallelVertexCostCollapse

    Event IncrementStatus(ByVal ProgressPercentage As Integer)
    Event UpdateStatus(ByVal StatusMessage As String)
    Event UpdateSize(ByVal CurrentSize As Integer)

    Private _verts() As Vertex
    Private _edges() As EdgeGeom
    Private _facets() As FeatureGeom
    Private _allowMove() As Boolean

    Private _startingSize As Integer
    Private _currentSize As Integer
    Private _numProc As Integer = 2

    Private _edgePower As Single = 1.0F
    Private _vertexPower As Single = 1.0F

    Private Const _checkForSwitchedNormals As Boolean = True
    Private _UseZeroCostOption As Boolean = False
    Private _maxTimeCollapse As Long = 0
    Private _timesCollapse As New List(Of List(Of Long))
    Private _temp0 As Integer = 8200
    Private _tempIter As Integer = 0
    Private _tempIteratingOnZeros As Boolean

    Private _ranking As New CostRanking

    Sub New(ByVal Vertices() As Vertex, ByVal Edges() As EdgeGeom, ByVal Facets() As FeatureGeom)

        Dim cd As New CloneGeomData(Facets, Edges, Vertices)
        Dim t(2) As Task(Of Object)

        ' The three clones are independent, so they run as parallel tasks, and WaitAll finishes
        ' before any Result is read. Result is typed Object, so the assignments below rely on
        ' implicit conversion.
        t(0) = Task(Of Object).Factory.StartNew(Function() cd.GetClonedFacets)
        t(1) = Task(Of Object).Factory.StartNew(Function() cd.GetClonedEdges)
        t(2) = Task(Of Object).Factory.StartNew(Function() cd.GetClonedVerts)
        Task.WaitAll(t)
        _facets = t(0).Result
        _edges = t(1).Result
        _verts = t(2).Result

    End Sub

    Public Property SetEdgePower() As Single
        Get
            Return _edgePower
        End Get
        Set(value As Single)
            _edgePower = value
        End Set
    End Property

    Public Property SetVertexPower() As Single
        Get
            Return _vertexPower
        End Get
        Set(value As Single)
            _vertexPower = value
        End Set
    End Property

    Public ReadOnly Property ValidFacets() As Integer
        Get
            Dim i As Integer

            ValidFacets = 0
            For i = 0 To _facets.Length - 1
                If _facets(i).UseFeature Then ValidFacets += 1
            Next
        End Get
    End Property


    Public ReadOnly Property Facets() As FeatureGeom()
        Get
            ' Clone copies the array but not the facet objects in it, so changes made through the
            ' returned elements still reach this instance.
            Return _facets.Clone
        End Get
    End Property


    Public ReadOnly Property Edges() As EdgeGeom()
        Get
            Return _edges.Clone
        End Get
    End Property


    Public ReadOnly Property Vertices() As Vertex()
        Get
            ' Unlike Facets and Edges, this returns the internal array itself.
            Return _verts
        End Get
    End Property


    Public ReadOnly Property UniqueVerts() As Integer
        Get
            ' Counts distinct exact Location values over every vertex, including collapsed ones.
            Dim cd As New Dictionary(Of Point3D, Byte)
            Dim i As Integer
            Dim db As Byte


            '  Get count of unduplicated vertices...
            For i = 0 To _verts.Length - 1
                If Not cd.ContainsKey(_verts(i).Location) Then cd.Add(_verts(i).Location, db)
            Next
            Return cd.Count

        End Get
    End Property


    Public Sub DefineFreeVertices(ByVal VertexCanMove() As Boolean)

        ' ReDim Preserve pads missing trailing entries with False, so any vertex without an entry
        ' stays fixed. This must run before collapsing, because collapses and DefineFixedEdges
        ' index into _allowMove.
        _allowMove = VertexCanMove.Clone
        If _allowMove.Length < _verts.Length Then
            ReDim Preserve _allowMove(_verts.Length - 1)
        End If
    End Sub


    Private Sub GetStartingConditions()
        Dim i As Integer
        Dim j As Integer

        ' Re-enables every facet and edge, so the starting size counts all facets, including any
        ' marked unused earlier.
        For i = 0 To _facets.Length - 1
            _facets(i).UseFeature = True
        Next

        For j = 0 To _edges.Length - 1
            _edges(j).UseEdge = True
        Next


        _startingSize = ValidFacets
        _currentSize = _startingSize

    End Sub


    Private Sub NormalizeFacetNormals()
        Dim i As Integer

        For i = 0 To _facets.Length - 1
            _facets(i).Normal.Normalize()
        Next

        ' Update vertex normals...
        For i = 0 To _verts.Length - 1
            UpdateVertexNormal(i)
        Next
    End Sub


    Private Sub DefineFixedEdges()
        Dim i As Integer
        Dim j As Integer
        Dim fixedCount As Integer

        ' AssocBody -1 marks an edge whose endpoints are both fixed. A facet with two or more such
        ' edges then gets all three of its edges marked.
        For i = 0 To _edges.Length - 1
            If Not _allowMove(_edges(i).P(0)) AndAlso Not _allowMove(_edges(i).P(1)) Then
                _edges(i).AssocBody = -1
            Else
                _edges(i).AssocBody = 0
            End If
        Next


        For j = 0 To _facets.Length - 1
            fixedCount = 0
            For i = 0 To _facets(j).Edge.Length - 1
                If _edges(_facets(j).Edge(i)).AssocBody = -1 Then
                    fixedCount += 1
                    If fixedCount > 1 Then
                        Exit For
                    End If
                End If
            Next
            If fixedCount > 1 Then
                For i = 0 To _facets(j).Edge.Length - 1
                    _edges(_facets(j).Edge(i)).AssocBody = -1
                Next
            End If

        Next

    End Sub


    ''' <summary>Updates data for different collapse aspects.</summary>
    Public Sub UpdateData()

        ' Order matters here. UsedBy lists must exist before vertex normals are averaged over
        ' them, and normals must be current before costs are generated. Vertex normals here use
        ' the UseFeature flags as they stand before GetStartingConditions re-enables all facets.
        RaiseEvent UpdateStatus("Transferring Data...")
        UpdateAllVertexUseByData()
        NormalizeFacetNormals()
        GetStartingConditions()

        GenerateEdgeCosts()


    End Sub


    ''' <summary>Perform collapse by desired number of facets.</summary>
    Public Sub CollapseByFinalSize(ByVal FinalFacetSize As Integer)
        ' Ranks each used edge by the cheaper of its two directional costs and collapses the
        ' cheapest first until the used facet count reaches FinalFacetSize. The loop runs at most
        ' _edges.Length times, so it can end with more facets than requested.
        Dim i As Integer
        Dim j As Integer
        Dim success As Integer
        Dim ProgressPercentage As Integer = -1
        Dim percent As Integer


        RaiseEvent UpdateStatus("Checking Initial Collapses")
        Dim FoundAll = FindLowestVertexCosts()
        _ranking = New CostRanking
        For i = 0 To FoundAll.Count - 1
            _ranking.TryAdd(FoundAll(i).Item1, FoundAll(i).Item2)
        Next

        _currentSize = ValidFacets


        Dim originalSize As Integer = _currentSize
        RaiseEvent UpdateStatus("Collapsing Facets")

        For j = 0 To _edges.Length - 1
            Dim current As Integer = _ranking.NextSmallestIndex


            ' _currentSize is decremented in several places, so it is only used as a trigger. The
            ' real count from ValidFacets decides whether to stop.
            If _currentSize <= FinalFacetSize Then
                Dim validCount = ValidFacets

                If validCount <= FinalFacetSize Then
                    Exit For
                Else
                    _currentSize = validCount
                End If
            Else
                ' Progress runs from 0 to 100 as the size falls from originalSize to the target.
                ' For example, originalSize 1000, target 200 and current 600 give (1 - 400/800) *
                ' 100 = 50. If originalSize already equals the target, the branch above is taken,
                ' so this division never sees zero. The events fire only when the percentage
                ' rises.
                percent = CInt((1 - (_currentSize - FinalFacetSize) / (originalSize - FinalFacetSize)) * 100)
                If percent > ProgressPercentage Then
                    ProgressPercentage = percent
                    RaiseEvent IncrementStatus(percent)
                    RaiseEvent UpdateSize(_currentSize)
                End If
            End If

            Dim result = GetTargetAndSourceIDs(current)
            ' result(0) is -1 when the edge is unused or the endpoint with the cheaper cost may
            ' not move, and -2 when the ranking gave index -1. Those cases only drop the smallest
            ' ranking entry.
            If result(0) > -1 Then
                If CollapseVertices(result(0), result(1), current, True) Then
                    success += 1
                    ' The attempted edge leaves the ranking whether or not the collapse went
                    ' through, so the next pass picks another edge.
                    _ranking.TryRemove(_ranking.SmallestValue, current)
                Else
                    j = j


                    _ranking.TryRemove(_ranking.SmallestValue, current)
                End If
            ElseIf _ranking.TryRemoveSmallest Then

            Else
                success = success
            End If

        Next

    End Sub

    ''' <summary>
    ''' Moves MoveVertex onto TargetVertex across CollapsedEdge. Returns True only when the mesh,
    ''' the edge costs and the ranking were all updated. On False, every facet, edge and vertex that
    ''' could have changed is put back from the snapshots.
    ''' </summary>
    Private Function CollapseVertices(ByVal MoveVertex As Integer, ByVal TargetVertex As Integer,
                                      ByVal CollapsedEdge As Integer, ByVal UpdateRankingData As Boolean) As Boolean
        Dim j As Integer
        Dim i As Integer
        Dim oldFacets As Dictionary(Of Integer, FeatureGeom)
        Dim oldEdges As Dictionary(Of Integer, EdgeGeom)
        Dim oldVerts As Dictionary(Of Integer, Vertex)
        Dim oldVertsAround As Dictionary(Of Integer, Vertex)
        Dim tempDict As Dictionary(Of Integer, Byte)
        Dim tempKey As Integer
        Dim edgeKey As Integer
        Dim oldCollapse As Integer
        Dim oldEdgeReplacements As List(Of Integer)
        Dim oldAttachedEdges As List(Of Integer)
        Dim oldCosts As List(Of Double)
        Dim holeVerts As List(Of Integer)
        Dim oppositeVerts As List(Of Integer)
        Dim assocFacets As List(Of Integer)
        Dim EdgeDuplications As Dictionary(Of Integer, Integer)
        Dim tetraEdges As List(Of Integer)
        Dim deleteEdges As Dictionary(Of Integer, Integer)
        Dim assocFacets2 As List(Of Integer)
        Dim collapseFacets As List(Of Integer)
        Dim FacetsToReevaluate As List(Of Integer)
        Dim NewCosts As List(Of Double)

        ' Cannot collapse if they are the same.
        _tempIter += 1
        If MoveVertex = TargetVertex Then Return False

        ' Duplicate everything that is being modified from the source.
        oldFacets = New Dictionary(Of Integer, FeatureGeom)
        oldEdges = New Dictionary(Of Integer, EdgeGeom)
        oldVerts = New Dictionary(Of Integer, Vertex)
        oldVertsAround = New Dictionary(Of Integer, Vertex)

        ' tempDict keeps track of all processed facets.  Naturally, this should
        ' not contain the same data as oldFacets which needs to keep data before
        ' any changes are made.
        tempDict = New Dictionary(Of Integer, Byte)

        ' The snapshot covers the vertices on the edges of both endpoints, then one more ring
        ' around those, then every facet of those vertices and each edge of those facets. Anything
        ' the collapse or the later flip repairs may rewrite must lie inside this set for the
        ' restore at L0 to be complete.
        For j = 0 To _verts(MoveVertex).UsedByEdge.Count - 1
            For i = 0 To 1
                tempKey = _edges(_verts(MoveVertex).UsedByEdge(j)).P(i)
                If Not oldVerts.ContainsKey(tempKey) Then
                    oldVerts.Add(tempKey, _verts(tempKey).Clone)
                End If
            Next
        Next


        For j = 0 To _verts(TargetVertex).UsedByEdge.Count - 1
            For i = 0 To 1
                tempKey = _edges(_verts(TargetVertex).UsedByEdge(j)).P(i)
                If Not oldVerts.ContainsKey(tempKey) Then
                    oldVerts.Add(tempKey, _verts(tempKey).Clone)
                End If
            Next
        Next

        For Each kvp In oldVerts
            For j = 0 To _verts(kvp.Key).UsedByEdge.Count - 1
                For i = 0 To 1
                    tempKey = _edges(_verts(kvp.Key).UsedByEdge(j)).P(i)
                    If Not oldVertsAround.ContainsKey(tempKey) Then
                        oldVertsAround.Add(tempKey, _verts(tempKey).Clone)
                    End If
                Next
            Next
        Next


        For Each kvp In oldVertsAround
            If Not oldVerts.ContainsKey(kvp.Key) Then
                oldVerts.Add(kvp.Key, kvp.Value)
            End If
        Next


        For Each kvp In oldVerts
            For i = 0 To _verts(kvp.Key).UsedBy.Count - 1
                tempKey = CInt(_verts(kvp.Key).UsedBy(i))
                If Not tempDict.ContainsKey(tempKey) Then
                    If Not oldFacets.ContainsKey(tempKey) Then
                        oldFacets.Add(tempKey, _facets(tempKey).Clone)
                    End If
                    For j = 0 To _facets(tempKey).Edge.Length - 1
                        edgeKey = _facets(tempKey).Edge(j)
                        If Not oldEdges.ContainsKey(edgeKey) Then
                            oldEdges.Add(edgeKey, _edges(edgeKey).Clone)
                        End If
                    Next

                    tempDict.Add(tempKey, CByte(1))
                End If
            Next
        Next


        ' From here any runtime error jumps to L0, restores the snapshot and returns False. The
        ' early returns below all happen before any mesh array is written.
        On Error GoTo L0

        oldCollapse = CollapsedEdge

        ' Old costs are read now because the ranking is keyed by cost. They are needed to remove
        ' these edges' entries after the costs change.
        oldEdgeReplacements = GetAssociatedEdges _
            ({MoveVertex, TargetVertex}, oldCollapse)
        oldAttachedEdges = New List(Of Integer)(oldEdgeReplacements)
        oldCosts = GetOriginalCosts(oldEdgeReplacements)

        ' These are all the facets that MIGHT have an edge that has to be flipped
        ' during collapse.
        assocFacets = GetAssociatedFacets(oldCollapse)

        ' Find vertices on the other side of the edge where collapse occurs.  Only one
        ' edge should be attached to the target, so there should only be one vertex
        ' on the opposite side of the edge.
        oppositeVerts = GetOpposingVertices(TargetVertex, MoveVertex, oldCollapse)
        ' An edge with no facets has no opposite vertex and cannot be collapsed.
        If oppositeVerts.Count = 0 Then Return False

        ' In case the collapse is for an island tetrahedron, find those tips.
        holeVerts = GetHoleVertices(oppositeVerts, MoveVertex, TargetVertex)

        ' Find those edges which, because of the collapse, are now duplicates of
        ' other edges.  MIGHT want to adjust costs on these.
        EdgeDuplications = GetDuplicatedEdges(TargetVertex, MoveVertex, oppositeVerts)
        ' A single entry with a negative key means no edge joins MoveVertex to the only opposite
        ' vertex, so the collapse is refused.
        If EdgeDuplications.Count = 1 Then
            If EdgeDuplications.First.Key < 0 Then Return False
        End If


        ' Fix the local variables so that if a tetrahedron (island) edge collapse is occuring
        ' that all references get changed properly.
        tetraEdges = UpdateTetraCollapseItems(holeVerts, oppositeVerts, assocFacets, EdgeDuplications, oldCollapse,
            MoveVertex, TargetVertex)


        ' Get the associated facets.  MIGHT want to compare before and after, because some FACETS will have
        ' discarded edges (since they have points as both the move point and the target point)
        ' but other facets will now have MULTIPLE instances of the edge in question.
        deleteEdges = New Dictionary(Of Integer, Integer)(EdgeDuplications)


        ' Determine Facets that contain both vertices.
        assocFacets2 = GetAssociatedFacets({MoveVertex, TargetVertex}, assocFacets)

        ' At this point, we can proceed to updating the model, facets, edges, vertices,
        ' vertex-facets references, and vertex-edge references.

        oldAttachedEdges = ExcludeCollapsedEdgeFromAssociatedEdges(oldAttachedEdges, EdgeDuplications, tetraEdges)
        collapseFacets = Nothing

        RemoveFacetsFromOpposingVertices(oppositeVerts, assocFacets)
        RemoveEdgesFromOpposingVertices(oppositeVerts, EdgeDuplications, tetraEdges)

        CombineFacetUseInTarget(TargetVertex, MoveVertex, assocFacets, collapseFacets)
        CombineEdgeUseInTarget(TargetVertex, MoveVertex, oldCollapse, EdgeDuplications, tetraEdges)


        ' Replace move vertex references in all facets and update target.
        ReReferenceEdgesInFacets(assocFacets2, EdgeDuplications)


        ' This walks the target's UsedBy, so CombineFacetUseInTarget must already have merged the
        ' move vertex's facets into it.
        ReReferenceVerticesInFacets(TargetVertex, MoveVertex)

        ' Replace move vertex references in all edges and update target.
        ReReferenceVerticesInEdges(TargetVertex, MoveVertex)


        ReReferenceFacetsInEdges(deleteEdges, assocFacets)


        ' Complete the update of the deprecated data.
        MarkUnusedItems(MoveVertex, oldCollapse, assocFacets, EdgeDuplications)


        ' Update vertex normals and remove deprecated ones.
        FacetsToReevaluate = UpdateFacetNormals(assocFacets2, TargetVertex, oppositeVerts)
        UpdateAssocFacetsVertexNormals(assocFacets2)


        ' Nothing means UpdateFacetNormals gave up on its flip repairs. Execution then falls
        ' through to L0 and the whole collapse is undone.
        If Not FacetsToReevaluate Is Nothing Then

            ' Add revised edge cost data and remove old.
            For Each edge In FacetsToReevaluate
                If Not oldAttachedEdges.Contains(edge) Then oldAttachedEdges.Add(edge)
            Next

            ' NewCosts is aligned index by index with oldAttachedEdges. Edges no longer in use
            ' come back with Double.MaxValue.
            NewCosts = UpdateEdgeCosts(oldAttachedEdges)

            ' To keep the system from using old costs while re-positioning data, pull them out
            ' here.
            For z = 0 To oldEdgeReplacements.Count - 1
                ' Removal uses the costs read before the collapse, since those are the keys the
                ' entries were stored under.
                _ranking.TryRemove(oldCosts(z), oldEdgeReplacements(z))
            Next


            For z = 0 To oldAttachedEdges.Count - 1
                ' Negative costs come only from zero-length edges ({-1, -1}). They are left out of
                ' the ranking so those edges are never picked.
                If NewCosts(z) >= 0 Then
                    _ranking.TryAdd(NewCosts(z), oldAttachedEdges(z))
                Else
                    z = z
                End If
            Next

            Return True
        End If

L0:
        ' Restore all data to original state before modification.
        For Each kvp In oldFacets
            _facets(kvp.Key) = kvp.Value
        Next

        For Each kvp In oldEdges
            _edges(kvp.Key) = kvp.Value
        Next

        For Each kvp In oldVerts
            _verts(kvp.Key) = kvp.Value
        Next

        Return False

    End Function


End Class
End Namespace
