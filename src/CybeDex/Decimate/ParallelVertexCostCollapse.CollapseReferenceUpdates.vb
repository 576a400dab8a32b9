Imports InStep
Imports InStep.Decimate
Imports System.Windows.Media.Media3D
Imports System.Linq

Namespace Global.CybeDex.Decimate
Partial Public Class ParallelVertexCostCollapse

  ''' <summary>Updates all vertex references to facets, setting useFacet (invisible/visible)
  ''' based upon whether or not all vertex points are different.</summary>
  Private Sub UpdateAllVertexUseByData()

    ' Rebuilds every vertex's UsedBy from the facets' VertexPoints. With CheckForDoubles False,
    ' every facet is registered and UseFeature is left alone. A facet naming a vertex twice is
    ' registered twice there.
    Dim i As Integer
    Dim j As Integer
    Dim CheckForDoubles As Boolean = False

    ' We're going to dump all "UsedBy" data for facets.  This could have
    ' been a list if you wanted to keep it from being added too many times, but 
    ' arraylist is faster to just build up then drop down to an array.  The arraylist
    ' allows a flat add, then dumps to Dictionary of BOOL for quick checking opon the fly later
    ' perhaps.  The array allows quick access to referenced vertices in searching.  If a facet
    ' is a duplicate, all it's vertices point to the same location, and each other for that matter.
    ' Therefore, when any data that was dependant on that dup is changed, it also affects the original. 
    For i = 0 To _verts.Length - 1
      _verts(i).UsedBy = New ArrayList
    Next

    If CheckForDoubles Then
      ' For all facets, if it is referenced by all non-repeating point (coords) vertices, then
      ' store in the facet the usebyfeature pointer in the vertex list.
      For i = 0 To _facets.Length - 1
        With _facets(i)
          If _verts(.VertexPoints(0)).Location = _verts(.VertexPoints(1)).Location OrElse
             _verts(.VertexPoints(0)).Location = _verts(.VertexPoints(2)).Location OrElse
             _verts(.VertexPoints(2)).Location = _verts(.VertexPoints(2)).Location Then
            ' This cannot be enabled (choice is to disable or not until last min).
            .UseFeature = False
          Else
            ' Enable it and add the points:
            .UseFeature = True
            For j = 0 To .VertexPoints.Length - 1
              _verts(.VertexPoints(j)).UsedBy.Add(i)

            Next
          End If
        End With
      Next
    Else
      For i = 0 To _facets.Length - 1
        With _facets(i)
          For j = 0 To .VertexPoints.Length - 1
            _verts(.VertexPoints(j)).UsedBy.Add(i)

          Next
        End With
      Next


    End If


  End Sub

  ''' <summary>
  ''' Merges the move vertex's association list into the target's, gives the move vertex a copy, and
  ''' makes each vertex record the other. For example, target 1 with {4} and move 2 with {9} end as
  ''' 1: {4, 9, 2} and 2: {4, 9, 1}. The move vertex is then marked unused.
  ''' </summary>
  Private Sub UpdateAssociations(ByVal TargetVertex As Integer, ByVal MoveVertex As Integer)
    If _verts(TargetVertex).Association Is Nothing Then
      _verts(TargetVertex).Association = New List(Of Integer)

    End If

    Dim x1 As List(Of Integer) = CType(_verts(TargetVertex).Association, List(Of Integer))
    Dim i As Integer
    Dim x2 As List(Of Integer)
    If Not _verts(MoveVertex).Association Is Nothing Then
      x2 = CType(_verts(MoveVertex).Association, List(Of Integer))

      For i = 0 To x2.Count - 1
        If Not x1.Contains(x2(i)) Then
          x1.Add(x2(i))
        End If
      Next

    End If
    x1 = Nothing

    _verts(MoveVertex).Association = _
    New List(Of Integer)(CType(_verts(TargetVertex).Association, List(Of Integer)))


    x1 = CType(_verts(TargetVertex).Association, List(Of Integer))
    If Not x1.Contains(MoveVertex) Then
      x1.Add(MoveVertex)
    End If
    x1 = Nothing


    x1 = CType(_verts(MoveVertex).Association, List(Of Integer))
    If Not x1.Contains(TargetVertex) Then
      x1.Add(TargetVertex)
    End If
    x1 = Nothing

    _verts(MoveVertex).VertUsed = False

  End Sub

  ''' <summary>
  ''' Sets the vertex normal to the plain average of its used facets' normals, without
  ''' renormalizing. For example, two perpendicular unit normals average to a length of about 0.707.
  ''' Returns False and leaves the normal unchanged when a listed facet is Nothing, when no listed
  ''' facet is in use, or when the stored normal is exactly zero.
  ''' </summary>
  Private Function UpdateVertexNormal(ByVal VertexIndex As Integer) As Boolean
    Dim j As Integer
    Dim u As Vertex
    Dim f As Integer
    Dim FacetsUsed As Integer = 0
    Dim DirSum As Vector3D = New Vector3D(0, 0, 0)


    u = _verts(VertexIndex)
    For j = 0 To u.UsedBy.Count - 1

      f = CInt(u.UsedBy(j))

      If _facets(f) Is Nothing Then
        Return False
      End If
      If _facets(f).UseFeature Then
        DirSum.X += _facets(f).Normal.X
        DirSum.Y += _facets(f).Normal.Y
        DirSum.Z += _facets(f).Normal.Z
        FacetsUsed += 1
      End If
    Next

    If FacetsUsed > 0 Then
      DirSum.X = DirSum.X / FacetsUsed
      DirSum.Y = DirSum.Y / FacetsUsed
      DirSum.Z = DirSum.Z / FacetsUsed
    Else
      Return False
    End If
    u = Nothing

    ' A stored normal of exactly (0, 0, 0) is never replaced here.
    If _verts(VertexIndex).VertNormal.X = 0.0 Then
      If _verts(VertexIndex).VertNormal.Y = 0.0 Then
        If _verts(VertexIndex).VertNormal.Z = 0.0 Then
          Return False
        Else
          _verts(VertexIndex).VertNormal = DirSum
          Return True
        End If
      Else
        _verts(VertexIndex).VertNormal = DirSum
        Return True
      End If
    Else
      _verts(VertexIndex).VertNormal = DirSum
      Return True
    End If
  End Function

  ''' <summary>Update all vertex references for an edge or a facet that is using
  ''' a an original vertex index to the new one.</summary>
  Private Sub UpdateVertexEdgeAndFacetReferences(ByVal OriginalVertexIndex As Integer,
                                                 ByVal NewVertexIndex As Integer)

    ' Walks only the edges and facets already listed under NewVertexIndex, so those lists must be
    ' merged before this runs. In each facet, only the first occurrence of the old index is
    ' replaced.
    Dim ix1 As Integer
    Dim ix2 As Integer
    Dim e As EdgeGeom
    Dim f As FeatureGeom


    For ix1 = 0 To _verts(NewVertexIndex).UsedByEdge.Count - 1
      e = _edges(_verts(NewVertexIndex).UsedByEdge(ix1))
      If e.P(0) = OriginalVertexIndex Then
        e.P(0) = NewVertexIndex
      ElseIf e.P(1) = OriginalVertexIndex Then
        e.P(1) = NewVertexIndex
      End If
    Next

    For ix1 = 0 To _verts(NewVertexIndex).UsedBy.Count - 1
      f = _facets(CInt(_verts(NewVertexIndex).UsedBy(ix1)))
      For ix2 = 0 To f.VertexPoints.Length - 1
        If f.VertexPoints(ix2) = OriginalVertexIndex Then
          f.VertexPoints(ix2) = NewVertexIndex
          Exit For
        End If
      Next
    Next

  End Sub

  ''' <summary>Scans edges to see if a vertex needs replacing, updating a list process which updates
  ''' the total set in the calling routine.  Duplicated edges are listed separately and not updated.</summary>
  ''' <returns>The dictionary of changed but duplicate edges.</returns>
  Private Function UpdateVertexEdgeReference(ByRef Edges As List(Of Integer), ByVal OldVertex As Integer,
      ByVal NewVertex As Integer) As Dictionary(Of Integer, Integer)
    ' Rewrites OldVertex to NewVertex in every listed edge, then keeps the first edge for each
    ' unordered endpoint pair. ByRef Edges is replaced with the kept edges, and the return maps
    ' each dropped edge to its kept twin. For example, edges 10 = (3,5) and 11 = (4,5) with 4
    ' replaced by 3 give {11: 10} and Edges = [10]. Dropped edges are still rewritten in _edges.
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim UpdatedNoDoubleEdges As New List(Of Integer)
    Dim RemovedDuplicates As New Dictionary(Of Integer, Integer)
    Dim EdgeTupleDictionary As New Dictionary(Of Tuple(Of Integer, Integer), Integer)


    For i = 0 To Edges.Count - 1
      With _edges(Edges(i))
        For j = 0 To 1
          If .P(j) = OldVertex Then
            .P(j) = NewVertex
          End If
        Next

        Dim u = GetSortedTuple(.P)

        ' Check for edge duplication.
        If EdgeTupleDictionary.TryGetValue(u, k) Then
          RemovedDuplicates.Add(Edges(i), k)

        Else
          UpdatedNoDoubleEdges.Add(Edges(i))
          EdgeTupleDictionary.Add(u, Edges(i))
        End If
      End With
    Next

    Edges = New List(Of Integer)(UpdatedNoDoubleEdges)

    Return RemovedDuplicates

  End Function

  ''' <summary>Not recommended as it is using vertex to point to facets, without updating 
  ''' the facet direct vertex references.</summary>
  Private Sub UpdateVertexFacetReference_DEL(ByVal Facets As List(Of Integer), ByVal OldVertex As Integer,
      ByVal NewVertex As Integer, ByVal ReplacementDictionary As Dictionary(Of Integer, Integer))
    ' Rewrites vertex indices in the listed facets and maps edge indices through
    ' ReplacementDictionary, without touching vertex use lists.
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer

    For i = 0 To Facets.Count - 1
      With _facets(Facets(i))
        For j = 0 To .VertexPoints.Length - 1
          If .VertexPoints(j) = OldVertex Then
            .VertexPoints(j) = NewVertex
          End If
        Next

        For j = 0 To .Edge.Length - 1
          If ReplacementDictionary.TryGetValue(.Edge(j), k) Then
            .Edge(j) = k
          End If
        Next
      End With
    Next

  End Sub

  ''' <summary>
  ''' The surviving edge keeps only the facets found on exactly one of the two edges. For example,
  ''' {1, 2} and {2, 3} give {1, 3}.
  ''' </summary>
  Private Sub UpdateReplacedEdgeFacetRefs(ByVal Replacements As Dictionary(Of Integer, Integer))
    Dim j As Integer
    For Each kvp In Replacements
      Dim h As New List(Of Integer)
      Dim aa As New List(Of Integer)(_edges(kvp.Key).AssocFeats)
      Dim bb As New List(Of Integer)(_edges(kvp.Value).AssocFeats)
      For j = 0 To aa.Count - 1
        If Not bb.Contains(aa(j)) Then
          h.Add(aa(j))
        End If
      Next

      For j = 0 To bb.Count - 1
        If Not aa.Contains(bb(j)) Then
          h.Add(bb(j))
        End If
      Next

      _edges(kvp.Value).AssocFeats = New List(Of Integer)(h)
    Next
  End Sub

  ''' <summary>Takes a vertex and HARD sets information about it's use by edges and features.</summary>
  Private Sub UpdateVertexUseByData(ByVal VertexIndex As Integer, ByVal AssociatedEdges As List(Of Integer),
                                    ByVal AssociatedFacets As List(Of Integer))

    ' Copies the lists, so the vertex does not share them with the caller.
    With _verts(VertexIndex)
      .UsedByEdge = New List(Of Integer)(AssociatedEdges)
      .UsedBy = New ArrayList(AssociatedFacets)
    End With

  End Sub

  ''' <summary>Does a simple rehash of all the points in the vertex and then runs NORMALS. Does not scan unique
  ''' each one, but hashes them knowing that if one of them</summary>
  Private Function UpdateAssocFacetsVertexNormals(ByVal AssocFacets As List(Of Integer)) As List(Of Integer)
    ' Refreshes the normal of each distinct vertex of the given facets once, and always returns
    ' Nothing.
    Dim i As Integer
    Dim j As Integer
    Dim dist As New Dictionary(Of Integer, Byte)
    Dim failList As List(Of Integer)
    Dim t As FeatureGeom

    For i = 0 To AssocFacets.Count - 1
      t = _facets(AssocFacets(i))
      For j = 0 To t.VertexPoints.Length - 1
        If Not dist.ContainsKey(t.VertexPoints(j)) Then
          dist.Add(t.VertexPoints(j), CByte(1))
        End If
      Next
      t = Nothing
    Next

    failList = New List(Of Integer)

    For Each kvp In dist
      If Not UpdateVertexNormal(kvp.Key) Then
        failList.Add(kvp.Key)

      End If
    Next

    Return Nothing

  End Function

  ''' <summary>Go through and flatten out EVERY non-facet vertex.</summary>
  Private Sub RemoveCollapsedFacetFromOpVerts(ByVal CollapsedFacets As List(Of Integer),
                                              ByVal CollapseVertices() As Integer)

    ' For each collapsed facet, the first vertex not in CollapseVertices drops that facet from
    ' UsedBy.
    Dim i As Integer
    Dim j As Integer
    Dim iv As Integer

    For i = 0 To CollapsedFacets.Count - 1

      With _facets(CollapsedFacets(i))
        For j = 0 To .VertexPoints.Length - 1

          If .VertexPoints(j) <> CollapseVertices(0) AndAlso
             .VertexPoints(j) <> CollapseVertices(1) Then
            iv = .VertexPoints(j)
            Exit For
          End If
        Next
      End With

      _verts(iv).UsedBy.Remove(CollapsedFacets(i))
    Next

  End Sub

  Private Sub RemoveCollapsedReferences(ByVal CollapsedFacets As List(Of Integer), ByVal CollapsedEdge As Integer,
                                        ByVal TargetVert As Integer, ByVal MoveVert As Integer,
                                        ByVal Replacements As Dictionary(Of Integer, Integer))
    Dim i As Integer
    Dim j As Integer
    Dim OpponentVertexArray As New List(Of Integer)
    Dim iv As Integer

    ' Step 1.  Grab the irrelevant opponent vertices for removal.  Only the CollapsedFacet's
    ' vertex list can have  vertices which are not on the collapsed edge.
    For i = 0 To CollapsedFacets.Count - 1
      ' OpponentVertexArray is aligned with CollapsedFacets by index, one vertex per facet.
      With _facets(CollapsedFacets(i))
        For j = 0 To .VertexPoints.Length - 1
          If .VertexPoints(j) <> TargetVert _
              AndAlso .VertexPoints(j) <> MoveVert Then
            OpponentVertexArray.Add(.VertexPoints(j))
            Exit For
          End If
        Next
      End With

    Next

    ' Part 1.  Opponent vertexes never run into all the problems of other assignments.
    For i = 0 To CollapsedFacets.Count - 1
      iv = OpponentVertexArray(i)
      _verts(iv).UsedBy.Remove(CollapsedFacets(i))

    Next


    ' This only removes the move vertex for the replacements, not the actual "moved" edge.
    ' That will never be in use again.
    For j = 0 To OpponentVertexArray.Count - 1
      ' Every opponent vertex drops every replaced edge, whether or not it was on that edge.
      For Each kvp In Replacements
        _verts(OpponentVertexArray(j)).UsedByEdge.Remove(kvp.Key)

      Next

    Next


    ' Starts from the retired edge's facets and toggles in the survivor's, removing shared facets
    ' and adding the others. For example, {1, 2} and {2, 3} give {1, 3}.
    For Each kvp In Replacements
      Dim NewAssocFeatures As New List(Of Integer)

      For m1 = 0 To _edges(kvp.Key).AssocFeats.Count - 1
        NewAssocFeatures.Add(_edges(kvp.Key).AssocFeats(m1))
      Next

      For m1 = 0 To _edges(kvp.Value).AssocFeats.Count - 1
        If NewAssocFeatures.Contains(_edges(kvp.Value).AssocFeats(m1)) Then
          NewAssocFeatures.Remove(_edges(kvp.Value).AssocFeats(m1))
        Else
          NewAssocFeatures.Add(_edges(kvp.Value).AssocFeats(m1))
        End If
      Next

      _edges(kvp.Value).AssocFeats = New List(Of Integer)(NewAssocFeatures)


    Next

  End Sub

  ''' <summary>Remove the original collapse edge from the list.  The edge index has been
  ''' changed in the MoveVertex so that it no longer has that edge, but this is not reflected
  ''' in the new Target vertex.</summary>
  ''' <remarks>Don't change the method name from AssociatedEdges to attached, you pie-head.  Not
  ''' all edges necessarily contain the point.  You don't know this without looking over the MoveVertex
  ''' edges, which, inconveniently, have already been changed to address the target instead.</remarks>
  Private Function ExcludeCollapsedEdgeFromAssociatedEdges(ByVal AssociatedEdges As List(Of Integer),
                                                           ByVal ReplacedEdges As Dictionary(Of Integer, Integer),
                                                           ByVal DeletedEdges As List(Of Integer)) _
                                                           As List(Of Integer)
    ' Why the move vertex?  Because during the swap, ALL
    ' edges in move vertex after the replace but before the swap
    ' MUST be included in the association.  A change of angle and
    ' direction alters the quality on these, and I'm too lazy to re
    ' write this thing.
    Dim i As Integer
    ' Drops replaced edges, then tetrahedron edges when DeletedEdges is given, keeping the order
    ' of the rest.
    Dim result As New List(Of Integer)
    Dim tempAssocEdges As List(Of Integer)

    For i = 0 To AssociatedEdges.Count - 1
      If Not ReplacedEdges.ContainsKey(AssociatedEdges(i)) Then
        result.Add(AssociatedEdges(i))
      End If
    Next

    If DeletedEdges Is Nothing Then
      Return result
    End If

    ' Now see if we must temove each edge entirely.
    tempAssocEdges = New List(Of Integer)
    For i = 0 To result.Count - 1
      If Not DeletedEdges.Contains(result(i)) Then tempAssocEdges.Add(result(i))
    Next


    Return tempAssocEdges
  End Function

  ''' <summary>
  ''' Folds isolated tetrahedron tips into the collapse. Every edge and facet on the tips is
  ''' disabled and collected, and hole closure pairs are added to ReplacementEdges unless the key
  ''' exists. Each tip in OppositeVertices is swapped for its outer neighbor.
  ''' </summary>
  Private Sub IncludeHoleCollapseItems(ByRef ReplacementEdges As Dictionary(Of Integer, Integer),
      ByVal HoleCollapses As List(Of Tuple(Of Integer, Integer)), ByVal TetraVertices As List(Of Integer),
      ByRef DeleteEdges As List(Of Integer), ByRef CollapsedFacets As List(Of Integer),
      ByRef OppositeVertices As List(Of Integer), ByVal TargetVert As Integer, ByVal MoveVert As Integer)
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim edgeNum As Integer
    Dim sf As Integer


    ' Step 1.  Grab all ALL the edges used by ALL the TetraVertices.  These should
    ' all be getting killed.

    DeleteEdges = New List(Of Integer)
    For Each v In TetraVertices
      For i = 0 To _verts(v).UsedByEdge.Count - 1
        DeleteEdges.Add(_verts(v).UsedByEdge(i))
        _edges(_verts(v).UsedByEdge(i)).UseEdge = False
      Next
    Next

    For Each f In HoleCollapses
      If Not ReplacementEdges.ContainsKey(f.Item1) Then ReplacementEdges.Add(f.Item1, f.Item2)
    Next


    Dim cf = New List(Of Integer)

    For Each v In TetraVertices

      For i = 0 To _verts(v).UsedBy.Count - 1
        sf = CInt(_verts(v).UsedBy(i))
        _facets(sf).UseFeature = False
        cf.Add(sf)


      Next

    Next

    ' Alright, the collapse facets actually does NOT get changed.
    ' No facets do ANYTHING in this operation.

    ' Now override the facets here...
    For i = 0 To cf.Count - 1
      If Not CollapsedFacets.Contains(cf(i)) Then CollapsedFacets.Add(cf(i))
    Next

    ' Adjust the opposite verts to the hole verts by removing the hole verts
    ' and in it's place, put in the outer vert.
    For Each v In TetraVertices
      ' Looks for a tip neighbor that is neither another tip nor a collapse end. When several
      ' qualify the last one found wins, and when none does nothing is added.
      edgeNum = -1

      For k = 0 To _verts(v).UsedByEdge.Count - 1
        Dim edgePoints As Integer() = _edges(_verts(v).UsedByEdge(k)).P
        For j = 0 To 1
          If Not TetraVertices.Contains(edgePoints(j)) AndAlso edgePoints(j) <> MoveVert AndAlso edgePoints(j) <> TargetVert Then
            edgeNum = edgePoints(j)

          End If

        Next
      Next
      For i = 0 To TetraVertices.Count - 1
        OppositeVertices.Remove(TetraVertices(i))
      Next


      ' We were not able to find the opposite vertex (the facet triangles are all
      '  being eliminated.

      If edgeNum > -1 Then
        OppositeVertices.Add(edgeNum)
      End If
    Next



  End Sub

  Private Function ExcludeCollapsedHoleFacetsFromAssocFacets(ByRef AssociatedFacets As List(Of Integer),
      ByVal HoleVertices As List(Of Integer), ByVal CollapsedFacet As List(Of Integer)) As List(Of Integer)
    ' Removes facets on the hole vertices from the ByRef AssociatedFacets. Returns the hole facets
    ' not already in CollapsedFacet. Nothing for HoleVertices returns Nothing and leaves the list
    ' untouched.
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim f As Integer
    Dim HoleFacets As Dictionary(Of Integer, Byte)
    Dim AssocFacets2 As List(Of Integer)
    Dim AssocFacets3 As List(Of Integer)

    If HoleVertices Is Nothing Then
      Return Nothing
    End If

    HoleFacets = New Dictionary(Of Integer, Byte)
    For i = 0 To HoleVertices.Count - 1
      For j = 0 To _verts(HoleVertices(i)).UsedBy.Count - 1
        f = CInt(_verts(HoleVertices(i)).UsedBy(j))
        If Not HoleFacets.ContainsKey(f) Then HoleFacets.Add(f, CByte(1))

      Next

    Next

    AssocFacets2 = New List(Of Integer)
    For k = 0 To HoleVertices.Count - 1
      For j = 0 To AssociatedFacets.Count - 1

        If Not HoleFacets.ContainsKey(AssociatedFacets(j)) AndAlso
           Not AssocFacets2.Contains(AssociatedFacets(j)) Then
          AssocFacets2.Add(AssociatedFacets(j))

        End If
      Next

    Next

    AssociatedFacets = New List(Of Integer)(AssocFacets2)

    AssocFacets3 = New List(Of Integer)
    For Each kvp In HoleFacets
      If Not CollapsedFacet.Contains(kvp.Key) Then
        AssocFacets3.Add(kvp.Key)
      End If

    Next

    Return AssocFacets3

  End Function

  ''' <summary>Get rid of all the otherwise disconnected old facet references in
  ''' opposing vertexes.</summary>
  Private Sub RemoveFacetsFromOpposingVertices(ByVal OpposingVerts As List(Of Integer),
      ByVal CollapsedFacets As List(Of Integer))
    ' Drops the collapsed facets from the UsedBy list of every opposite vertex, keeping the order
    ' of the rest.
    Dim i As Integer
    Dim j As Integer
    Dim CollapsedFacetDictionary As New Dictionary(Of Integer, Byte)
    Dim newUsedBy As List(Of Integer)
    Dim m As Vertex

    ' Mark "collapsed" facets in a dictionary.  This is an easy find method.
    For i = 0 To CollapsedFacets.Count - 1
      ' CollapsedFacets must not repeat an index, because Dictionary.Add throws on a duplicate
      ' key.
      CollapsedFacetDictionary.Add(CollapsedFacets(i), CByte(1))

    Next

    For i = 0 To OpposingVerts.Count - 1
      newUsedBy = New List(Of Integer)


      m = _verts(OpposingVerts(i))

      For j = 0 To m.UsedBy.Count - 1
        ' Here, we eliminate the collapsed facet, which has no connection
        ' anymore to the opposite vertexs. 
        If Not CollapsedFacetDictionary.ContainsKey(CInt(m.UsedBy(j))) Then
          newUsedBy.Add(CInt(m.UsedBy(j)))
        End If
      Next

      m.UsedBy = New ArrayList(newUsedBy)
      m = Nothing


    Next


  End Sub

  Private Sub RemoveEdgesFromOpposingVertices(ByVal OpposingVerts As List(Of Integer),
      ByVal Replacements As Dictionary(Of Integer, Integer), ByVal DeletedEdges As List(Of Integer))
    ' Drops from each opposite vertex the edges being replaced by a duplicate, then any
    ' tetrahedron edges. Nothing for DeletedEdges skips the second step.
    Dim i As Integer
    Dim j As Integer

    For i = 0 To OpposingVerts.Count - 1
      Dim newUsedByEdge As New List(Of Integer)


      With _verts(OpposingVerts(i))
        For j = 0 To .UsedByEdge.Count - 1
          ' Here, we eliminate the replaced edge, as there is now a complete
          ' duplicate.
          If Not Replacements.ContainsKey(.UsedByEdge(j)) Then
            newUsedByEdge.Add(.UsedByEdge(j))
          End If
        Next
        .UsedByEdge = New List(Of Integer)(newUsedByEdge)

      End With
    Next

    If DeletedEdges Is Nothing Then
      Return
    End If

    For i = 0 To OpposingVerts.Count - 1
      Dim tempEdges As New List(Of Integer)
      With _verts(OpposingVerts(i))
        For j = 0 To .UsedByEdge.Count - 1
          If Not DeletedEdges.Contains(.UsedByEdge(j)) Then
            tempEdges.Add(.UsedByEdge(j))
          End If
        Next
        .UsedByEdge = New List(Of Integer)(tempEdges)

      End With
    Next

  End Sub

  ''' <summary>Old v new.</summary>
  Private Sub CombineFacetUseInTarget(ByVal TargetVert As Integer, ByVal MoveVert As Integer,
      ByVal CollapseFacets As List(Of Integer), ByVal ExcludedFacets As List(Of Integer))
    ' Sets the target's UsedBy to the move vertex's facets followed by its own, without the
    ' collapsed facets and ExcludedFacets. This must run before ReReferenceVerticesInFacets, which
    ' walks this list.
    Dim i As Integer
    Dim collapsedFacetDictionary As New Dictionary(Of Integer, Byte)
    Dim newUsedBy As List(Of Integer)

    ' Dictionary.Add throws if CollapseFacets repeats an index. ExcludedFacets may repeat or
    ' overlap it.
    For i = 0 To CollapseFacets.Count - 1
      collapsedFacetDictionary.Add(CollapseFacets(i), CByte(1))
    Next

    If Not ExcludedFacets Is Nothing Then
      For i = 0 To ExcludedFacets.Count - 1
        If Not collapsedFacetDictionary.ContainsKey(ExcludedFacets(i)) Then collapsedFacetDictionary.Add _
          (ExcludedFacets(i), CByte(1))
      Next
    End If

    ' This procedure is somewhat different from the others.  We're going to make a completely
    ' new list which does not include dead facets.
    newUsedBy = New List(Of Integer)

    With _verts(MoveVert)
      For i = 0 To .UsedBy.Count - 1
        If Not collapsedFacetDictionary.ContainsKey(CInt(.UsedBy(i))) Then

          newUsedBy.Add(CInt(.UsedBy(i)))
        End If
      Next

    End With

    With _verts(TargetVert)
      For i = 0 To .UsedBy.Count - 1
        ' UsedBy stores the feature index of the facet 
        If Not collapsedFacetDictionary.ContainsKey(CInt(.UsedBy(i))) Then

          newUsedBy.Add(CInt(.UsedBy(i)))
        End If
      Next
      .UsedBy = New ArrayList(newUsedBy)

    End With

  End Sub

  ''' <summary>Seriously, the edges actually dropped in are irrelevant.  None of the facets
  ''' that carry them are being eliminated.  We only keep them in case there are facets
  ''' that somehow joined the target vertex at a closer position.  IGNORE this, unless
  ''' there is still some problem with collapse when vertices are too close together.
  ''' Alternatively, we could replace the old edge here with the first one that attaches to the vertex.</summary>
  Private Sub CombineEdgeUseInTarget(ByVal TargetVert As Integer, ByVal MoveVert As Integer, ByVal CollapseEdge As Integer,
      ByVal Replacements As Dictionary(Of Integer, Integer), ByVal DeletedEdges As List(Of Integer))
    ' Appends the move vertex's edges to the target's, leaving out edges being replaced. It then
    ' removes the collapsed edge and any tetrahedron edges from the target.
    Dim i As Integer
    Dim addedCollapseEdge As Boolean

    ' This procedure is somewhat different from the others.  We're going to make a completely
    ' new list which does not include dead edges.

    If Not Replacements.ContainsKey(CollapseEdge) Then
      ' The collapsed edge sits in Replacements only during the merge loop, so it is not copied
      ' into the target. It is taken out again afterwards, and a caller's existing entry for it
      ' stays.
      Replacements.Add(CollapseEdge, -1)
      addedCollapseEdge = True
    Else
      addedCollapseEdge = False
    End If

    For i = 0 To _verts(MoveVert).UsedByEdge.Count - 1
      If Not Replacements.ContainsKey(_verts(MoveVert).UsedByEdge(i)) Then
        _verts(TargetVert).UsedByEdge.Add(_verts(MoveVert).UsedByEdge(i))

      End If
    Next

    ' List.Remove removes only the first occurrence.
    _verts(TargetVert).UsedByEdge.Remove(CollapseEdge)

    If addedCollapseEdge Then Replacements.Remove(CollapseEdge)

    ' Facets always carry the same edge index, so they should be clean.
    If DeletedEdges Is Nothing Then Exit Sub

    ' We actually don't want these in this vertex.
    Dim newUsedByEdge As New List(Of Integer)
    For i = 0 To _verts(TargetVert).UsedByEdge.Count - 1
      If Not DeletedEdges.Contains(_verts(TargetVert).UsedByEdge(i)) Then
        newUsedByEdge.Add(_verts(TargetVert).UsedByEdge(i))
      End If
    Next
    _verts(TargetVert).UsedByEdge = New List(Of Integer)(newUsedByEdge)

  End Sub

  Private Sub CombineEdgeUseInTarget_DEL(ByVal TargetVert As Integer, ByVal MoveVert As Integer,
      ByVal CollapseEdge As Integer, ByVal Replacements As Dictionary(Of Integer, Integer))
    Dim i As Integer
    Dim newUsedByEdge As New List(Of Integer)


    ' This could possibly happen.  At each point of the computation,
    ' you are using edges with the earlier replaced number.  Unfortunately,
    ' I think the value you get with more edges is valuable.  When you use the first
    ' edge, it will process again, and not repeat.  If the edge is removed,
    ' then you lose it's cost.  Leaving it here supports the possibility
    ' that a recalculation is essential.

    With _verts(MoveVert)
      For i = 0 To .UsedByEdge.Count - 1
        If .UsedByEdge(i) <> CollapseEdge _
            AndAlso Not Replacements.ContainsKey(.UsedByEdge(i)) Then
          newUsedByEdge.Add(.UsedByEdge(i))
        End If
      Next
    End With

    With _verts(TargetVert)
      For i = 0 To .UsedByEdge.Count - 1
        If .UsedByEdge(i) <> CollapseEdge Then
          newUsedByEdge.Add(.UsedByEdge(i))
        End If
      Next
      .UsedByEdge = New List(Of Integer)(newUsedByEdge)

    End With


  End Sub

  ''' <summary>Old v new.</summary>
  Private Sub ReReferenceVerticesInFacets(ByVal TargetVert As Integer, ByVal MoveVert As Integer)
    ' Replaces MoveVert with TargetVert in every facet on the target's UsedBy, then disables any
    ' facet left with a repeated vertex.
    Dim k As Integer
    Dim j As Integer
    Dim sf As Integer
    Dim vp() As Integer

    With _verts(TargetVert)
      For k = 0 To .UsedBy.Count - 1
        sf = CInt(.UsedBy(k))
        ' The index array is cloned and assigned back, so the facet ends up with an array of its
        ' own.
        vp = CType(_facets(sf).VertexPoints.Clone, Integer())

        For j = 0 To vp.Length - 1
          If vp(j) = MoveVert Then
            vp(j) = TargetVert
          End If
        Next

        _facets(sf).VertexPoints = CType(vp.Clone, Integer())

        ' Make sure that there are no mistakes about this new processing.
        CheckFacetValidity(sf)

      Next

    End With
  End Sub

  ''' <summary>There is a SHIT load of processing which is consumed using this procedure.  You
  ''' primarily handle the problem with vertexes opposing the collapsed edge facets,
  ''' facets associated with the Target or the moved vertex, edges comprised of the target and
  '''  collapsed edge.</summary>
  Private Sub ReReferenceVerticesInFacets_DEL(ByVal TargetVert As Integer, ByVal MoveVert As Integer)
    Dim k As Integer
    Dim j As Integer
    Dim sf As Integer
    Dim vp() As Integer


    With _verts(MoveVert)
      For k = 0 To .UsedBy.Count - 1
        sf = CInt(.UsedBy(k))
        vp = CType(_facets(sf).VertexPoints.Clone, Integer())

        For j = 0 To vp.Length - 1
          If vp(j) = MoveVert Then
            vp(j) = TargetVert
          End If
        Next
        _facets(sf).VertexPoints = CType(vp.Clone, Integer())

        ' Make sure this process doesn't result in something impossible.
        CheckFacetValidity(sf)

      Next

    End With

    ' Now update any target dependancies.  We can have other facets enter at this
    ' point.
    With _verts(TargetVert)
      For k = 0 To .UsedBy.Count - 1
        sf = CInt(.UsedBy(k))
        vp = CType(_facets(sf).VertexPoints.Clone, Integer())
        For j = 0 To vp.Length - 1
          If vp(j) = MoveVert Then
            vp(j) = TargetVert

          End If
        Next

        _facets(sf).VertexPoints = CType(vp.Clone, Integer())

        CheckFacetValidity(sf)
      Next

    End With

  End Sub

  ''' <summary>
  ''' Replaces MoveVert with TargetVert in the edges on both vertices' lists, and disables any edge
  ''' reduced to one point. The move vertex's list still holds its edges, because
  ''' CombineEdgeUseInTarget copies them rather than moving them.
  ''' </summary>
  Private Sub ReReferenceVerticesInEdges(ByVal TargetVert As Integer, ByVal MoveVert As Integer)

    Dim j As Integer
    Dim k As Integer
    Dim sf As Integer

    With _verts(MoveVert)

      For j = 0 To .UsedByEdge.Count - 1
        sf = .UsedByEdge(j)
        For k = 0 To 1
          If _edges(sf).P(k) = MoveVert Then
            _edges(sf).P(k) = TargetVert
          End If
        Next


        ' Make sure that the move doesn't result in false facets.
        CheckEdgeValidity(sf)
      Next


    End With

    ' Change it in the target now as well, for the new edges.
    With _verts(TargetVert)
      For j = 0 To .UsedByEdge.Count - 1
        sf = .UsedByEdge(j)
        For k = 0 To 1
          If _edges(sf).P(k) = MoveVert Then
            _edges(sf).P(k) = TargetVert

          End If
        Next
        CheckEdgeValidity(sf)

      Next

    End With

  End Sub


  ''' <summary>
  ''' For each pair with both indices valid, the surviving edge's facets become the retired edge's
  ''' facets followed by its own, without collapsed facets. Pairs with a negative index are skipped.
  ''' </summary>
  Private Sub ReReferenceFacetsInEdges(ByVal Replacements As Dictionary(Of Integer, Integer),
      ByVal CollapsedFacets As List(Of Integer))
    Dim j As Integer

    For Each kvp In Replacements
      Dim NewData As New List(Of Integer)
      If kvp.Key >= 0 AndAlso kvp.Value >= 0 Then

        With _edges(kvp.Key)
          For j = 0 To .AssocFeats.Count - 1
            If Not CollapsedFacets.Contains(.AssocFeats(j)) Then
              NewData.Add(.AssocFeats(j))
            End If
          Next
        End With

        With _edges(kvp.Value)
          For j = 0 To .AssocFeats.Count - 1
            If Not CollapsedFacets.Contains(.AssocFeats(j)) Then
              NewData.Add(.AssocFeats(j))
            End If

          Next
        End With
        _edges(kvp.Value).AssocFeats = New List(Of Integer)(NewData)

      Else

        j = j
      End If
    Next

  End Sub
  ''' <summary>
  ''' Swaps retired edge indices for their survivors in the facets' Edge arrays. FeatureGeom is a
  ''' reference type, so writes through f reach _facets.
  ''' </summary>
  Private Sub ReReferenceEdgesInFacets(ByVal AssociatedFacets As List(Of Integer),
                                       ByVal Replacements As Dictionary(Of Integer, Integer))
    Dim i As Integer
    Dim j As Integer
    Dim newEdge As Integer
    Dim f As FeatureGeom

    For i = 0 To AssociatedFacets.Count - 1
      f = _facets(AssociatedFacets(i))
      For j = 0 To f.Edge.Length - 1
        If Replacements.TryGetValue(f.Edge(j), newEdge) Then
          f.Edge(j) = newEdge
        End If
      Next
    Next


  End Sub

  ''' <summary>
  ''' Returns the first edge in Vertex1's list that Vertex2 also lists, or -1 when they share none.
  ''' </summary>
  Private Function GetEdgeIndexFromVertices(ByVal Vertex1 As Integer, ByVal Vertex2 As Integer) As Integer
    Dim i As Integer
    Dim l1 As New List(Of Integer)(_verts(Vertex1).UsedByEdge)
    Dim l2 As New List(Of Integer)(_verts(Vertex2).UsedByEdge)
    Dim r As Integer = -1

    For i = 0 To l1.Count - 1
      If l2.Contains(l1(i)) Then
        r = l1(i)
        Exit For
      End If
    Next

    Return r

  End Function

  ''' <summary>
  ''' Returns the union of the vertices' edge lists in first-seen order, each edge once, without
  ''' Exclusion.
  ''' </summary>
  Private Function GetAssociatedEdges(ByVal Vertices() As Integer, ByVal Exclusion As Integer) As List(Of Integer)
    Dim i As Integer
    Dim j As Integer
    Dim tempIndexes As List(Of Integer)
    Dim result As New List(Of Integer)

    For i = 0 To Vertices.Length - 1
      tempIndexes = _verts(Vertices(i)).UsedByEdge
      For j = 0 To tempIndexes.Count - 1

        If Not result.Contains(tempIndexes(j)) AndAlso
           tempIndexes(j) <> Exclusion Then
          result.Add(tempIndexes(j))
        End If
      Next

      tempIndexes = Nothing
    Next

    Return result
  End Function

  ''' <summary>Given an edge, returns all facets which have both its vertexes in it.</summary>
  Private Function GetAssociatedFacets(ByVal EdgeIndex As Integer) As List(Of Integer)
    Dim i As Integer
    Dim result As New List(Of Integer)
    Dim tempDic As New Dictionary(Of Integer, Byte)
    Dim CheckEdge As EdgeGeom


    CheckEdge = _edges(EdgeIndex)

    ' Now, we need to get the data for the search.
    For i = 0 To CheckEdge.AssocFeats.Count - 1
      If Not tempDic.ContainsKey(CheckEdge.AssocFeats(i)) Then
        result.Add(CheckEdge.AssocFeats(i))
        tempDic.Add(CheckEdge.AssocFeats(i), CByte(1))
      End If
    Next

    CheckEdge = Nothing

    Return result

  End Function

  ''' <summary>Procs to find out what facets are being used by a particular vertex
  ''' and makes sure that the vertex has all of the facets that are circulating around
  ''' it on facetlist.</summary>
  Private Function GetAssociatedFacets(ByVal Vertex() As Integer, ByVal Exclusions As List(Of Integer)) _
      As List(Of Integer)
    ' Returns the distinct facets on the listed vertices in first-seen order, minus Exclusions,
    ' which must not be Nothing.
    Dim i As Integer
    Dim j As Integer
    Dim nx As Integer
    Dim result As New List(Of Integer)


    For i = 0 To Vertex.Length - 1

      For j = 0 To _verts(Vertex(i)).UsedBy.Count - 1
        nx = CInt(_verts(Vertex(i)).UsedBy(j))
        If Not result.Contains(nx) AndAlso Not Exclusions.Contains(nx) Then
          result.Add(nx)
        End If

      Next

    Next

    Return result
  End Function


  Private Function GetOpposingVertices _
      (ByVal TargetVert As Integer, ByVal MoveVert As Integer, ByVal CollapsedEdge As Integer) _
      As List(Of Integer)
    ' Takes one vertex per facet on the collapsed edge: the first facet vertex that is neither
    ' end. An interior edge gives two, a border edge one, and an edge with no facets none.
    Dim i As Integer
    Dim j As Integer
    Dim result As New List(Of Integer)

    With _edges(CollapsedEdge)
      For i = 0 To .AssocFeats.Count - 1

        With _facets(.AssocFeats(i))
          For j = 0 To .VertexPoints.Length - 1
            If .VertexPoints(j) <> MoveVert AndAlso .VertexPoints(j) <> TargetVert Then
              result.Add(.VertexPoints(j))
              Exit For
            End If

          Next

        End With
      Next

    End With


    Return result

  End Function

  ''' <summary>Using the list of all opposing vertices, get the ones that are going to be duplicated
  ''' when the two vertexes are joined into one.</summary>
  Private Function GetDuplicatedEdges(ByVal TargetVert As Integer, ByVal MoveVert As Integer,
      ByVal OpposingVertices As List(Of Integer)) As Dictionary(Of Integer, Integer)
    ' Maps each edge from MoveVert to an opposite vertex onto the edge from TargetVert to that
    ' same vertex, which it duplicates once the two merge. For example, move 2, target 1 and
    ' opposites 7 and 8 give {edge(2,7): edge(1,7), edge(2,8): edge(1,8)}. Either side is -1 when
    ' the edge does not exist. OpposingVertices must hold at least one vertex.
    Dim oldEdgeIndex1 As Integer
    Dim newEdgeMoveVert1 As Integer
    Dim result As Dictionary(Of Integer, Integer)
    Dim oldEdgeIndex2 As Integer
    Dim newEdgeMoveVert2 As Integer

    oldEdgeIndex1 = GetEdgeIndexFromVertices(MoveVert, OpposingVertices(0))
    newEdgeMoveVert1 = GetEdgeIndexFromVertices(TargetVert, OpposingVertices(0))

    If OpposingVertices.Count < 2 Then
      Return New Dictionary(Of Integer, Integer) From {{oldEdgeIndex1, newEdgeMoveVert1}}
    End If

    oldEdgeIndex2 = GetEdgeIndexFromVertices(MoveVert, OpposingVertices(1))
    newEdgeMoveVert2 = GetEdgeIndexFromVertices(TargetVert, OpposingVertices(1))


    result = New Dictionary(Of Integer, Integer)
    ' We only have ONE oppositevert if the edge links to the target vertex everywhere.
    result.Add(oldEdgeIndex1, newEdgeMoveVert1)
    ' Both opposite vertices can resolve to the same move edge, and this check keeps
    ' Dictionary.Add from throwing on a repeated key.
    If oldEdgeIndex1 <> oldEdgeIndex2 Then
      result.Add(oldEdgeIndex2, newEdgeMoveVert2)
    End If

    Return result

  End Function

  Private Function GetHoleClosures(ByVal OpposingVertices As List(Of Integer), ByVal MoveVert As Integer,
      ByVal TargetVert As Integer, ByVal CollapseEdge As Integer, ByVal TipVertices As List(Of Integer)) _
      As List(Of Tuple(Of Integer, Integer))
    ' For each tip, collects the edges of its facets that are on neither the tip's edge list nor
    ' CollapseEdge. When there are at least two, it pairs the first two, keyed by the one on
    ' MoveVert. Returns Nothing when there are no tips. collapseEdges holds facet indices.
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim result As New List(Of Tuple(Of Integer, Integer))
    Dim collapseEdges As List(Of Integer)
    Dim allEdges As List(Of Integer)

    ' If there are no tips, this is not a simple tetrahedron, with two feet.
    If TipVertices Is Nothing Then Return Nothing

    For i = 0 To TipVertices.Count - 1

      allEdges = New List(Of Integer)(_verts(TipVertices(i)).UsedByEdge)
      collapseEdges = New List(Of Integer)

      For j = 0 To _verts(TipVertices(i)).UsedBy.Count - 1
        collapseEdges.Add(CInt(_verts(TipVertices(i)).UsedBy(j)))
      Next

      ' Now, scan the lists for any edge that is not associated with the
      ' outer vertex (tip) and put them in a new list.  This will be a list
      ' which have segment replacement pairs.
      Dim procList As New List(Of Integer)
      For j = 0 To collapseEdges.Count - 1
        With _facets(collapseEdges(j))
          For k = 0 To .Edge.Length - 1
            If Not allEdges.Contains(.Edge(k)) AndAlso
               .Edge(k) <> CollapseEdge Then
              procList.Add(.Edge(k))
            End If
          Next
        End With
      Next

      ' OK, if the reject list only has one thing in it, there's an eventual
      ' blowout in the works.  this should abort the collapse (and leave it
      ' be.

      If procList.Count > 1 Then
        If _edges(procList(0)).P(0) = MoveVert OrElse
           _edges(procList(0)).P(1) = MoveVert Then
          result.Add(New Tuple(Of Integer, Integer)(procList(0), procList(1)))
        Else
          result.Add(New Tuple(Of Integer, Integer)(procList(1), procList(0)))
        End If
      End If

    Next

    Return result

  End Function

  ''' <summary>Very complicated procedure.  Extracts all the lists created by a tetrahedron
  ''' collapse and all the lists it has been connected to, and removes all references to
  ''' it's Move and Target Vertexes so that when they are re-pointed AFTER the edge
  ''' collapse, they will still point to the two link vertices (now repositioned at each other).
  ''' Remember, while pointers are not real, values are.  Passing in a value passes return
  '''  changes (unlike a traditional pointer - passing reference - in C++ but not  in VB (.NET).</summary>
  ''' <returns>The new list is returned in the method.</returns>
  Private Function UpdateTetraCollapseItems(ByVal TetraVertices As List(Of Integer),
                                            ByRef OpposingVerts As List(Of Integer),
                                            ByRef CollapsedFacets As List(Of Integer),
                                            ByRef ReplacedEdges As Dictionary(Of Integer, Integer),
                                            ByRef CollapsedEdge As Integer, ByVal MoveVert As Integer,
                                            ByVal TargetVert As Integer) As List(Of Integer)
    ' Handles each tetrahedron tip in turn. Its facets join CollapsedFacets, and its edges are
    ' returned for removal. The entry for edge MoveVert-tip is replaced by one mapping
    ' MoveVert-outer onto TargetVert-outer, where outer is the tip's neighbor off both collapse
    ' ends. The tip is also replaced by outer in OpposingVerts.
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim assocMovetoOppositeEdge As Integer
    Dim assocTargettoOppositeEdge As Integer
    Dim Edge1 As Integer
    Dim CollapsedFacet As Integer
    Dim ReplacementEdge As Integer
    Dim result As List(Of Integer)
    Dim OldManOppositeVertex As Integer

    ' Each pass through, we have a CurrentSideVertex, which
    ' is neither the MoveVertex nor the TargetVertex.
    If TetraVertices Is Nothing Then
      Return Nothing
    End If

    result = New List(Of Integer)

    For j = 0 To TetraVertices.Count - 1
      assocMovetoOppositeEdge = -1
      ' This can be done once at the start each.
      For k = 0 To _verts(TetraVertices(j)).UsedByEdge.Count - 1
        ' assocMovetoOppositeEdge receives a vertex index, the tip's outer neighbor.
        With _edges(_verts(TetraVertices(j)).UsedByEdge(k))
          If .P(0) <> MoveVert AndAlso
             .P(0) <> TargetVert AndAlso
             .P(1) <> MoveVert AndAlso
             .P(1) <> TargetVert Then
            If .P(0) = TetraVertices(j) Then
              assocMovetoOppositeEdge = .P(1)

              Exit For
            ElseIf .P(1) = TetraVertices(j) Then
              assocMovetoOppositeEdge = .P(0)
              Exit For
            End If
          End If
        End With
      Next

      ' This stuff can be done AS it is being changed.  Note, it is not
      ' possible to change the edge in the facet as you are comparing it
      ' because of the possibility of flipped facets.  All the stuff
      ' between that needs to be changed can be.
      assocTargettoOppositeEdge = -1
      ReplacementEdge = -1
      CollapsedFacet = -1
      For i = 0 To _verts(TetraVertices(j)).UsedBy.Count - 1
        Edge1 = CInt(_verts(TetraVertices(j)).UsedBy(i))

        ' Check each edge in the facets for associations.
        For k = 0 To _facets(Edge1).Edge.Length - 1

          If _edges(_facets(Edge1).Edge(k)).P(0) = assocMovetoOppositeEdge OrElse
             _edges(_facets(Edge1).Edge(k)).P(1) = assocMovetoOppositeEdge Then
            ' It clearly has an association with the opposite edge.
            ' Is this edge still attached to the move vertex
            ' or is it linked to the Target vertex.
            If _edges(_facets(Edge1).Edge(k)).P(0) = MoveVert OrElse
               _edges(_facets(Edge1).Edge(k)).P(1) = MoveVert Then
              ' Has to be the collapsed edge still attached to the facet, though no an index.
              CollapsedFacet = _facets(Edge1).Edge(k)
            ElseIf _edges(_facets(Edge1).Edge(k)).P(0) = TargetVert OrElse
                   _edges(_facets(Edge1).Edge(k)).P(1) = TargetVert Then
              ' This should be the edge which will replace the move vertex in the list of
              ' edges.
              ReplacementEdge = _facets(Edge1).Edge(k)
            End If
          ElseIf (_edges(_facets(Edge1).Edge(k)).P(0) = MoveVert) OrElse
                 (_edges(_facets(Edge1).Edge(k)).P(1) = MoveVert) Then
            If ReplacedEdges.ContainsKey(_facets(Edge1).Edge(k)) Then
              assocTargettoOppositeEdge = _facets(Edge1).Edge(k)
            End If

          End If
        Next

        ' Remove the old association to the collapsed edge by replacing it with the
        ' edge associating the target vertex with the source tip vertex.
        If Not CollapsedFacets.Contains(Edge1) Then CollapsedFacets.Add(Edge1)

      Next
      If CollapsedFacet = -1 OrElse ReplacementEdge = -1 OrElse assocTargettoOppositeEdge = -1 Then
        i = i
      Else
        ' Now update items you already gathered.
        ReplacedEdges.Remove(assocTargettoOppositeEdge)
        If Not ReplacedEdges.ContainsKey(CollapsedFacet) Then
          ReplacedEdges.Add(CollapsedFacet, ReplacementEdge)
        End If
      End If

      ' Update vertexes.
      _verts(TetraVertices(j)).VertUsed = False
      ' The tip is marked unused, and all its edges go into the returned list.
      For i = 0 To _verts(TetraVertices(j)).UsedByEdge.Count - 1
        result.Add(_verts(TetraVertices(j)).UsedByEdge(i))
      Next

      ' OK, now get the opposing vertexes and change the opposingvertex list from the
      ' one opposite the MoveVert to the one opposite this side vertex.
      If assocTargettoOppositeEdge = -1 Then
        OldManOppositeVertex = -1
      ElseIf _edges(assocTargettoOppositeEdge).P(0) = MoveVert Then
        OldManOppositeVertex = _edges(assocTargettoOppositeEdge).P(1)
      ElseIf _edges(assocTargettoOppositeEdge).P(1) = MoveVert Then
        OldManOppositeVertex = _edges(assocTargettoOppositeEdge).P(0)

      Else
        i = i

      End If

      For k = 0 To OpposingVerts.Count - 1
        If OpposingVerts(k) = OldManOppositeVertex Then
          OpposingVerts(k) = assocMovetoOppositeEdge
          Exit For
        End If
      Next

    Next

    Return result
  End Function

  ''' <summary>Finds any opposing vertices that are the tips of a hole.</summary>
  Private Function GetHoleVertices(ByVal OpposingVertices As List(Of Integer), ByVal MoveVert As Integer,
      ByVal TargetVert As Integer) As List(Of Integer)
    Dim i As Integer
    Dim j As Integer
    Dim locEdge As Integer
    Dim tempDone As List(Of Boolean)
    Dim result As New List(Of Integer)


    ' An opposing vertex with exactly three edges is taken as a tetrahedron tip. Returns Nothing
    ' when there is none.
    For i = 0 To OpposingVertices.Count - 1
      If _verts(OpposingVertices(i)).UsedByEdge.Count = 3 Then result.Add(OpposingVertices(i))

    Next

    If result.Count = 0 Then Return Nothing

    Dim thingsToDo As New List(Of Integer)

    For i = 0 To result.Count - 1


      ' It is possible to have more
      ' than two edges to the outer vertex.
      tempDone = New List(Of Boolean)
      For j = 0 To _verts(result(i)).UsedByEdge.Count - 1
        ' BACKAWARDS NOW IS THAT THIS CASE YOU ARE LOOKING FOR
        ' SOMETHING ASSOCIATED WITH EITHER THE MOVE OR TARGET
        ' VERTS.
        locEdge = _verts(result(i)).UsedByEdge(j)
        If _edges(locEdge).P(0) = TargetVert OrElse _edges(locEdge).P(1) = TargetVert _
            OrElse _edges(locEdge).P(0) = MoveVert OrElse _edges(locEdge).P(1) = MoveVert Then
          tempDone.Add(True)
        End If

      Next


      If tempDone.Count = 2 Then
        thingsToDo.Add(result(i))
      Else
        tempDone.Clear()
      End If
    Next

    Return result

  End Function


  ''' <summary>Ugly, ugly command, used to check data integrity.  VERY time consuming, and not used 
  ''' for that reason.</summary>
  Private Function TEMP_CheckFullDataIntegrity(Optional ByRef location As Object = Nothing) As Boolean
    ' Runs a full consistency scan, and location receives a tuple naming the first failing item.
    ' It requires every used facet to be listed by its vertices. Every used edge must be listed by
    ' an endpoint and have exactly two facets that list it, and every used vertex's edges and
    ' facets must contain it. No two used edges may join the same vertex pair, and each used edge
    ' must lie in zero or two used facets.
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim facetTriangles As Dictionary(Of Tuple(Of Integer, Integer), Integer)


    For i = 0 To _facets.Length - 1
      If _facets(i).UseFeature Then
        With _facets(i)
          For k = 0 To .VertexPoints.Length - 1
            If Not _verts(.VertexPoints(k)).UsedBy.Contains(i) Then
              location = New Tuple(Of String, Integer)("Facet_" & i & ":Vertex_" & k, i)
              k = k
              Return False

            End If
          Next

          For j = 0 To .Edge.Length - 1
            If _edges(.Edge(j)).AssocFeats.Count < 2 OrElse
               (_edges(.Edge(j)).AssocFeats.Count <> 3 AndAlso
               _edges(.Edge(j)).AssocFeats(0) <> i AndAlso
               _edges(.Edge(j)).AssocFeats(1) <> i) Then
              j = j
              location = New Tuple(Of String, Integer)("Facet_" & i & ":Edge_" & j, i)
              Return False
            End If

          Next

        End With
      End If

    Next

    For j = 0 To _edges.Length - 1
      If _edges(j).UseEdge Then
        With _edges(j)
          If Not _verts(.P(0)).UsedByEdge.Contains(j) AndAlso Not _verts(.P(1)).UsedByEdge.Contains(j) Then
            k = k
            location = New Tuple(Of String, Integer)("Edge_" & j, j)
            Return False
          End If

          If .AssocFeats.Count <> 2 Then
            i = i
            location = New Tuple(Of String, Integer)("Edge_" & j & ":Assoc_" &
                                                      .AssocFeats.Count, j)
            Return False

          End If

          If _facets(.AssocFeats(0)).Edge(0) <> j _
              AndAlso _facets(.AssocFeats(0)).Edge(1) <> j _
              AndAlso _facets(.AssocFeats(0)).Edge(2) <> j Then
            i = i
            location = New Tuple(Of String, Integer)("Edge_" & j & ":AssocF0_", j)
            Return False
          End If

          If _facets(.AssocFeats(1)).Edge(0) <> j _
              AndAlso _facets(.AssocFeats(1)).Edge(1) <> j _
              AndAlso _facets(.AssocFeats(1)).Edge(2) <> j Then
            i = i
            location = New Tuple(Of String, Integer)("Edge_" & j & ":AssocF_1", j)
            Return False
          End If
        End With
      End If
    Next

    For k = 0 To _verts.Length - 1
      If _verts(k).VertUsed Then

        With _verts(k)
          For j = 0 To .UsedByEdge.Count - 1
            If _edges(.UsedByEdge(j)).P(0) <> k _
                AndAlso _edges(.UsedByEdge(j)).P(1) <> k Then
              j = j
              location = New Tuple(Of String, Integer)("Vert_" & k & ":Edge", k)
              Return False
            End If
          Next

          For i = 0 To .UsedBy.Count - 1
            Dim facetVertices As New List(Of Integer)(_facets(CInt(.UsedBy(i))).VertexPoints)
            If Not facetVertices.Contains(k) Then
              location = New Tuple(Of String, Integer)("Vert_" & k & ":Facet", k)
              i = i
              Return False
            End If
          Next

        End With
      End If
    Next

    facetTriangles = New Dictionary(Of Tuple(Of Integer, Integer), Integer)

    ' There should not be two edges which link the same vertices.
    For j = 0 To _edges.Length - 1

      Dim faceTup As Tuple(Of Integer, Integer) = Nothing
      If _edges(j).P(0) < _edges(j).P(1) Then
        faceTup = New Tuple(Of Integer, Integer)(_edges(j).P(0), _edges(j).P(1))
      ElseIf _edges(j).P(0) > _edges(j).P(1) Then
        faceTup = New Tuple(Of Integer, Integer)(_edges(j).P(1), _edges(j).P(0))
      Else
        If _edges(j).UseEdge Then
          j = j

          Return False
        Else
          faceTup = New Tuple(Of Integer, Integer)(_edges(j).P(0), _edges(j).P(1))
        End If

      End If

      If Not facetTriangles.ContainsKey(faceTup) AndAlso _edges(j).UseEdge Then

        facetTriangles.Add(faceTup, j)
      Else
        If _edges(j).UseEdge Then
          j = j
          Return False
        End If
      End If

    Next

    ' Check if there are any edges that have more than two facets used by the edge.
    Dim useOfEdge(_edges.Length - 1) As Integer

    For i = 0 To _facets.Length - 1
      If _facets(i).UseFeature Then
        For j = 0 To _facets(i).Edge.Length - 1
          If _edges(_facets(i).Edge(j)).UseEdge Then
            useOfEdge(_facets(i).Edge(j)) += 1
          End If
        Next
      End If
    Next

    For k = 0 To useOfEdge.Length - 1

      If useOfEdge(k) > 2 OrElse
         useOfEdge(k) = 1 Then
        k = k
        Return False
      End If

    Next

    Return True


  End Function

  ''' <summary>Essentially does a delayed insert (deletes a cell, moves all lower cells up
  ''' one, and places the item in the new spot (original position + 1).</summary>
  Private Function MoveListItem(ByVal Source As List(Of Tuple(Of Single, Integer)),
                                ByVal OldItem As Tuple(Of Single, Integer),
                                ByVal NewItem As Tuple(Of Single, Integer),
                                ByVal OldIndex As Integer, ByVal NewIndex As Integer) As List(Of Tuple(Of Single, Integer))

    ' Removes the item at the lower index, shifts the items between down one slot, and writes
    ' NewItem just before the higher index. For example, [A, B, C, D, E] with OldIndex 1 and
    ' NewIndex 4 gives [A, C, D, New, E]. Adjacent indexes just overwrite the lower slot. Equal
    ' indexes overwrite in place and return Source itself, and any other case returns a new list.
    Dim a As Integer
    Dim b As Integer

    If OldIndex < NewIndex Then
      a = OldIndex
      b = NewIndex
    ElseIf OldIndex > NewIndex Then
      b = OldIndex
      a = NewIndex
    Else
      ' Same index.  Just overwrite and return.
      Source(OldIndex) = New Tuple(Of Single, Integer)(NewItem.Item1, NewItem.Item2)
      Return Source

    End If

    Dim dest() As Tuple(Of Single, Integer)
    ReDim dest(Source.Count - 1)
    Source.CopyTo(dest)

    Dim ArraySize As Integer = b - a - 1

    Dim tempDest(ArraySize - 1) As Tuple(Of Single, Integer)
    Array.Copy(dest, a + 1, tempDest, 0, ArraySize)
    Array.Copy(tempDest, 0, dest, a, tempDest.Length)


    dest(b - 1) = New Tuple(Of Single, Integer)(NewItem.Item1, NewItem.Item2)

    Return New List(Of Tuple(Of Single, Integer))(dest)

  End Function

  Private Function GetSmallerEdgeTag(ByVal EdgeIndex As Integer) As Single
    Dim d As Double()

    d = CType(_edges(EdgeIndex).Tag, Double())

    If d(0) <= d(1) Then
      Return d(0)
    Else
      Return d(1)
    End If

  End Function

  ''' <summary>Replaces FacetDirection.  Uses referenced vertices information
  ''' to find the actual rotation used in the facet.</summary>
  Private Sub UpdateFacetNormal(ByVal FacetIndex As Integer)

    ' A NaN normal disables the facet, but the normal is still normalized afterwards.
    _facets(FacetIndex).Normal = FacetNormal(_facets(FacetIndex).VertexPoints)
    If Double.IsNaN(_facets(FacetIndex).Normal.X) Then
      _facets(FacetIndex).UseFeature = False
    End If

    _facets(FacetIndex).Normal.Normalize()


  End Sub

  ''' <summary>
  ''' Returns the unnormalized normal (v1 - v0) x (v2 - v0). Its length is twice the triangle's
  ''' area, and its direction follows the winding. For example, (0,0,0), (1,0,0), (0,1,0) give
  ''' (0,0,1), and the reverse order gives (0,0,-1). Rounding to 7 decimals turns very small cross
  ''' products into an exact zero, which callers test for.
  ''' </summary>
  Private Function FacetNormal(ByVal VertexIndices() As Integer) As Vector3D
    Dim v0 As Point3D
    Dim v1 As Point3D
    Dim v2 As Point3D
    Dim v3 As Vector3D
    Dim v4 As Vector3D
    Dim v5 As Vector3D

    v0 = _verts(VertexIndices(0)).Location
    v1 = _verts(VertexIndices(1)).Location
    v2 = _verts(VertexIndices(2)).Location

    v3 = Point3D.Subtract(v1, v0)
    v4 = Point3D.Subtract(v2, v0)
    v5 = Vector3D.CrossProduct(v3, v4)

    Return New Vector3D(Math.Round(v5.X, 7), Math.Round(v5.Y, 7), Math.Round(v5.Z, 7))

  End Function

  ''' <summary>
  ''' The same calculation for explicit points, used to test a facet before a vertex actually moves.
  ''' </summary>
  Private Function FacetNormal(ByVal Vertices As List(Of Point3D)) As Vector3D
    Dim v3 As Vector3D
    Dim v4 As Vector3D
    Dim v5 As Vector3D

    v3 = Point3D.Subtract(Vertices(1), Vertices(0))
    v4 = Point3D.Subtract(Vertices(2), Vertices(0))
    v5 = Vector3D.CrossProduct(v3, v4)

    Return New Vector3D(Math.Round(v5.X, 7), Math.Round(v5.Y, 7), Math.Round(v5.Z, 7))

  End Function


  ''' <summary>Slow, but thorough and reliable.  Updates each facet as required,
  ''' returns the list which represents any facets that MUST be re-examined later.</summary>
  Private Function UpdateFacetNormals(ByVal FacetIndices As List(Of Integer), ByVal TargetVert As Integer,
                                      ByVal OpposingVerts As List(Of Integer)) As List(Of Integer)
    ' Recomputes each facet's normal for up to 10 passes. A zero normal triggers the collinear
    ' repair. A normal more than 90 degrees from the stored one marks the facet as flipped, and it
    ' is repaired by moving a vertex. Returns the distinct edge indices to re-cost, or Nothing at
    ' the tenth pass, which makes CollapseVertices undo the collapse.
    Dim bb As Boolean
    Dim m As Vector3D
    Dim i As Integer
    Dim standby As New List(Of Integer)
    Dim isBad1 As New List(Of Integer)
    Dim ExtraVertex As Integer
    Dim dx As Integer
    Dim dupDictionary As Dictionary(Of Integer, Byte)
    Dim UnduplicatedList As List(Of Integer)
    Dim j As Integer

    Do
      bb = False
      ' This can change the facet references when there are stragglers?
      For i = 0 To FacetIndices.Count - 1


        m = FacetNormal(_facets(FacetIndices(i)).VertexPoints)

        If Double.IsNaN(m.X) Then

          m = FacetNormal(_facets(FacetIndices(i)).VertexPoints)
          _facets(FacetIndices(i)).UseFeature = False
        ElseIf m.X = 0 AndAlso m.Y = 0 AndAlso m.Z = 0 Then
          ' ABort procedure here.  It is bad to move a point on top of a colinear facet.
          Dim ColinearResult As List(Of Integer) = FixColinearEdgeCollapses(OpposingVerts, FacetIndices(i), TargetVert)
          For j = 0 To ColinearResult.Count - 1
            standby.Add(ColinearResult(j))

          Next
        Else

          ' REPAIR!!!
          m.Normalize()
          ' See if this fixed the stored value.
          If Vector3D.AngleBetween(m, _facets(FacetIndices(i)).Normal) > 90.0 Then

            ' isBad1 is never cleared, so facets flagged in an earlier pass are repaired again on
            ' every later pass.
            If Not isBad1.Contains(FacetIndices(i)) Then
              isBad1.Add(FacetIndices(i))
            End If
          End If

          ' Stored normals are replaced only by unit, nonzero results, so zero-area facets keep
          ' their old normal.
          _facets(FacetIndices(i)).Normal = m

        End If
      Next

      ' Smooth out new invalid facets.  This can screw with the vertices.
      For j = 0 To isBad1.Count - 1
        Dim ValidPoints = ModifiedFlippedFacet(isBad1(j), TargetVert, ExtraVertex)
        For i = 0 To ValidPoints.Count - 1
          standby.Add(ValidPoints(i))

        Next

        ' From here on out, we're going to test and re-evaluate everything based on
        ' the new point being ratified.  This point does need to be statistically covered
        ' (five degree search, as we need some minor flexibility).  Like any duplicated
        ' point, t3he fact that it has facet assignments that do not align with our
        ' hope for this vertex makes it easier for new erroneous assignments to occur.

        Dim nx = FacetNormal(_facets(isBad1(j)).VertexPoints)

        If nx.X = 0 AndAlso nx.Y = 0 AndAlso nx.Z = 0 Then

          Dim ColinearResult As List(Of Integer) =
              FixColinearEdgeCollapses(OpposingVerts, isBad1(j), TargetVert)

          For i = 0 To ColinearResult.Count - 1
            standby.Add(ColinearResult(i))
          Next

          nx = FacetNormal(_facets(isBad1(j)).VertexPoints)

        End If


        nx.Normalize()
        Dim h = GetFacetNeighborsByVertices(isBad1(j), ExtraVertex)
        Dim moreJunk = FindAndFixAssociatedFacetFlips(h, ExtraVertex)
        For i = 0 To moreJunk.Count - 1
          standby.Add(moreJunk(i))
        Next

        If Vector3D.AngleBetween(nx, _facets(isBad1(j)).Normal) > 90.0 Then
          bb = True
        End If

      Next

      dx += 1
    Loop While bb AndAlso dx < 10

    ' dx reaches 10 only after ten passes, and the result is then Nothing even if the last pass
    ' ended clean.
    If dx > 9 Then Return Nothing

    dupDictionary = New Dictionary(Of Integer, Byte)
    UnduplicatedList = New List(Of Integer)

    ' Do the same for associated facets involved in a vertex move.

    For i = 0 To standby.Count - 1
      If Not dupDictionary.ContainsKey(standby(i)) Then
        dupDictionary.Add(standby(i), 1)
        UnduplicatedList.Add(standby(i))
      End If
    Next

    Return UnduplicatedList

  End Function

  Private Function UpdateFacetNormals_CUR(ByVal FacetIndices As List(Of Integer), ByVal TargetVert As Integer,
      ByVal OpposingVerts As List(Of Integer)) As List(Of Integer)
    ' Performs the same repair without a pass limit, fixing each flipped facet as soon as it is
    ' found.
    Static callCount As Integer = 0
    Dim i As Integer
    Dim j As Integer
    Dim changeOnFacetFlipOccurred As Boolean
    Dim normal As Vector3D
    Dim iter As Integer
    Dim standby As List(Of Integer)
    Dim FlippedFacets As List(Of Integer)
    Dim ExtraVertex As Integer
    Dim FacetNeighbors As List(Of Integer)
    Dim f1 As List(Of Integer)

    callCount += 1


    iter = 0
    standby = New List(Of Integer)
    Do
      iter += 1
      changeOnFacetFlipOccurred = False
      ' This can change the facet references when there are stragglers?
      For i = 0 To FacetIndices.Count - 1


        normal = FacetNormal(_facets(FacetIndices(i)).VertexPoints)

        If Double.IsNaN(normal.X) Then

          normal = FacetNormal(_facets(FacetIndices(i)).VertexPoints)
          _facets(FacetIndices(i)).UseFeature = False
        ElseIf normal.X = 0 AndAlso normal.Y = 0 AndAlso normal.Z = 0 Then
          ' ABort procedure here.  It is bad to move a point on top of a colinear facet.
          Dim ColinearResult As List(Of Integer) = FixColinearEdgeCollapses(OpposingVerts, FacetIndices(i), TargetVert)
          For j = 0 To ColinearResult.Count - 1
            standby.Add(ColinearResult(j))

          Next
        Else

          ' REPAIR!!!
          normal.Normalize()
          ' See if this fixed the stored value.
          If Vector3D.AngleBetween(normal, _facets(FacetIndices(i)).Normal) > 90.0 Then
            FlippedFacets = ModifiedFlippedFacet(FacetIndices(i), TargetVert, ExtraVertex)

            For j = 0 To FlippedFacets.Count - 1
              standby.Add(FlippedFacets(j))

            Next

            normal = FacetNormal(_facets(FacetIndices(i)).VertexPoints)
            If normal.X = 0 AndAlso normal.Y = 0 AndAlso normal.Z = 0 Then
              ' ABort procedure here.  It is bad to move a point on top of a colinear facet.
              Dim f3 As List(Of Integer) = FixColinearEdgeCollapses(OpposingVerts, FacetIndices(i), TargetVert)
              For j = 0 To f3.Count - 1
                standby.Add(f3(j))

              Next
              normal = FacetNormal(_facets(FacetIndices(i)).VertexPoints)
            End If

            normal.Normalize()
            ' Part 2!  Moved internal vertex in facet should not manage to run into the facet.
            ' This is sort of a hail-mary method!  This MIGHT help.


            FacetNeighbors = GetFacetNeighborsByVertices(FacetIndices(i), ExtraVertex)
            f1 = FindAndFixAssociatedFacetFlips(FacetNeighbors, ExtraVertex)
            For j = 0 To f1.Count - 1
              standby.Add(f1(j))
            Next

            If Vector3D.AngleBetween(normal, _facets(FacetIndices(i)).Normal) > 90.0 Then
              changeOnFacetFlipOccurred = True

            End If

          End If

          _facets(FacetIndices(i)).Normal = normal

        End If
      Next

    Loop While changeOnFacetFlipOccurred

    Dim dupDictionary As New Dictionary(Of Integer, Byte)
    Dim UnduplicatedList As New List(Of Integer)

    ' Do the same for associated facets involved in a vertex move.
    Dim u As Integer
    For u = 0 To standby.Count - 1
      If Not dupDictionary.ContainsKey(standby(u)) Then
        dupDictionary.Add(standby(u), CByte(1))
        UnduplicatedList.Add(standby(u))
      End If
    Next

    Return UnduplicatedList
  End Function

End Class
End Namespace
