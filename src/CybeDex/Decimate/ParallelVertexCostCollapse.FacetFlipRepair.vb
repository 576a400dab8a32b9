Imports InStep
Imports InStep.Decimate
Imports System.Windows.Media.Media3D
Imports System.Linq

Namespace Global.CybeDex.Decimate
Partial Public Class ParallelVertexCostCollapse

  Private Sub MoveVertexLocation(ByVal TargetVert As Integer, ByVal MoveVert As Integer)

    Dim tpl As Point3D

    tpl = _verts(TargetVert).Location
    _verts(MoveVert).Location = New Point3D(tpl.X, tpl.Y, tpl.Z)

  End Sub

  ''' <summary>
  ''' Disables the given vertices along with all their edges and facets. Those edges and facets are
  ''' then pruned from the use lists of every other used vertex on the removed facets. Returns the
  ''' disabled edge indices.
  ''' </summary>
  Private Function RemoveOverlappingFacets(ByVal NonManifoldVertex As List(Of Integer)) As List(Of Integer)
    Dim i As Integer
    Dim j As Integer
    Dim Results As New List(Of Integer)
    Dim SmallList As New Dictionary(Of Integer, Byte)
    Dim SpecificFacets As New Dictionary(Of Integer, Byte)
    Dim facets1() As Integer
    Dim u As Vertex
    Dim ufacet As Integer
    Dim uvertex As Integer



    For i = 0 To NonManifoldVertex.Count - 1
      u = _verts(NonManifoldVertex(i))
      u.VertUsed = False

      For j = 0 To u.UsedByEdge.Count - 1
        _edges(u.UsedByEdge(j)).UseEdge = False
        If Not SmallList.ContainsKey(u.UsedByEdge(j)) Then
          SmallList.Add(u.UsedByEdge(j), CByte(1))
        End If
      Next

      For j = 0 To u.UsedBy.Count - 1
        ufacet = CInt(u.UsedBy(j))
        If Not SpecificFacets.ContainsKey(ufacet) Then
          SpecificFacets.Add(ufacet, CByte(1))
        End If


        If _facets(ufacet).UseFeature Then
          ' Counted only while still in use, so _currentSize stays cybedex with ValidFacets.
          _currentSize -= 1
          _facets(ufacet).UseFeature = False
        End If


        For Each uVertex In _facets(ufacet).VertexPoints
          If Not Results.Contains(uVertex) Then
            If Not NonManifoldVertex.Contains(uVertex) Then

              Results.Add(uVertex)

            End If


          End If


        Next

      Next

    Next

    For i = 0 To Results.Count - 1
      Dim newByEdge As New List(Of Integer)
      Dim newByFacet As New List(Of Integer)

      Dim w As Vertex = _verts(Results(i))
      If w.VertUsed Then

        For j = 0 To w.UsedByEdge.Count - 1
          If Not SmallList.ContainsKey(w.UsedByEdge(j)) Then

            newByEdge.Add(w.UsedByEdge(j))
          End If
        Next

        For j = 0 To w.UsedBy.Count - 1
          ' Every facet that isn't an old, disabled facet can go in.
          If Not SpecificFacets.ContainsKey(CInt(w.UsedBy(j))) Then
            newByFacet.Add(CInt(w.UsedBy(j)))
          End If
        Next
        w = Nothing

        _verts(Results(i)).UsedByEdge = New List(Of Integer)(newByEdge)
        _verts(Results(i)).UsedBy = New ArrayList(newByFacet)
      End If
    Next


    ReDim facets1(SmallList.Keys.Count - 1)
    SmallList.Keys.CopyTo(facets1, 0)

    Return New List(Of Integer)(facets1)

  End Function


  ''' <summary>
  ''' A facet naming the same vertex twice has no area. It is disabled and counted off once.
  ''' </summary>
  Private Sub CheckFacetValidity(ByVal FacetIndex As Integer)
    Dim facet = _facets(FacetIndex)
    With facet

      If .VertexPoints(0) = .VertexPoints(1) OrElse .VertexPoints(0) = .VertexPoints(2) OrElse
        .VertexPoints(1) = .VertexPoints(2) Then
        If .UseFeature = True Then
          _currentSize -= 1
          .UseFeature = False

        End If
      End If
    End With
  End Sub

  ''' <summary>
  ''' An edge whose endpoints became the same vertex is disabled.
  ''' </summary>
  Private Sub CheckEdgeValidity(ByVal EdgeIndex As Integer)
    Dim edge = _edges(EdgeIndex)
    With edge
      If .P(0) = .P(1) Then
        .UseEdge = False
      End If
    End With
  End Sub

  ''' <summary>
  ''' This gives an order-independent key, so (7,3) and (3,7) produce the same tuple.
  ''' </summary>
  Private Function GetSortedTuple(ByVal Vals() As Integer) As Tuple(Of Integer, Integer)
    If Vals(0) < Vals(1) Then
      Return New Tuple(Of Integer, Integer)(Vals(0), Vals(1))
    Else
      Return New Tuple(Of Integer, Integer)(Vals(1), Vals(0))
    End If

  End Function

  ''' <summary>
  ''' Points are equal when all three coordinates match after rounding to 6 decimals, with midpoints
  ''' rounded away from zero. Closer points can still differ: 0.0000004 rounds to 0, but 0.0000005
  ''' rounds to 0.000001.
  ''' </summary>
  Private Function ComparePoints(ByVal Point1 As Point3D, ByVal Point2 As Point3D) As Boolean
    If Math.Round(Point1.X, 6, MidpointRounding.AwayFromZero) = _
        Math.Round(Point2.X, 6, MidpointRounding.AwayFromZero) Then
      If Math.Round(Point1.Y, 6, MidpointRounding.AwayFromZero) = _
          Math.Round(Point2.Y, 6, MidpointRounding.AwayFromZero) Then
        If Math.Round(Point1.Z, 6, MidpointRounding.AwayFromZero) = _
            Math.Round(Point2.Z, 6, MidpointRounding.AwayFromZero) Then
          Return True
        Else
          Return False
        End If
      Else
        Return False
      End If
    Else
      Return False
    End If
  End Function

  ''' <summary>Repairs a facet that is co-linear with the target vertex and the two opposing vertexes
  ''' (thus with no normal, until some change has been made to one of the points).  This change, in the
  ''' form of additional collapses must be done to move one of the three points by a very tiny amount.</summary>
  Private Function FixColinearEdgeCollapses(ByVal OpposingVerts As List(Of Integer), ByVal IssueFacet As Integer,
    ByVal TargetVert As Integer) As List(Of Integer)
    ' Nudges one vertex of a zero-area facet sideways so the facet regains a normal. V0 is
    ' TargetVert, and V1 is the next facet point found in OpposingVerts, else the other one. V2 is
    ' the remaining vertex, and only V1 moves. Returns V1's edges for re-costing, or an empty list
    ' when no position passed.
    Dim totalDistance As Double
    Dim V0 As Integer
    Dim V1 As Integer
    Dim V2 As Integer
    Dim i As Integer
    Dim success As Boolean = False
    Dim origv As Point3D
    Dim correctedNormal As Vector3D
    Dim v1Sign As Double
    Dim n1 As Double
    Dim notInYet As List(Of Integer)
    Dim notInYeta As List(Of Integer)


    ' In order to fix this, we try moving the point a little bit (just enough
    ' to widen the angle to where we can get a good normal.  If this fails,
    ' we return a null and simply reject this collapse.

    Select Case TargetVert
      Case _facets(IssueFacet).VertexPoints(0)
        V0 = _facets(IssueFacet).VertexPoints(0)
        If OpposingVerts.Contains(_facets(IssueFacet).VertexPoints(1)) Then
          V1 = _facets(IssueFacet).VertexPoints(1)
          V2 = _facets(IssueFacet).VertexPoints(2)
        Else
          V1 = _facets(IssueFacet).VertexPoints(2)
          V2 = _facets(IssueFacet).VertexPoints(1)
        End If

      Case _facets(IssueFacet).VertexPoints(1)
        V0 = _facets(IssueFacet).VertexPoints(1)
        If OpposingVerts.Contains(_facets(IssueFacet).VertexPoints(0)) Then
          V1 = _facets(IssueFacet).VertexPoints(0)
          V2 = _facets(IssueFacet).VertexPoints(2)
        Else
          V1 = _facets(IssueFacet).VertexPoints(2)
          V2 = _facets(IssueFacet).VertexPoints(0)
        End If

      Case _facets(IssueFacet).VertexPoints(2)
        V0 = _facets(IssueFacet).VertexPoints(2)
        If OpposingVerts.Contains(_facets(IssueFacet).VertexPoints(0)) Then
          V1 = _facets(IssueFacet).VertexPoints(0)
          V2 = _facets(IssueFacet).VertexPoints(1)
        Else
          V1 = _facets(IssueFacet).VertexPoints(1)
          V2 = _facets(IssueFacet).VertexPoints(0)
        End If

    End Select

    ' The purposeful incorrect normal can be used as a search base direction instead of
    ' using the entire direction from Source to Target.

    success = False
    notInYet = New List(Of Integer)
    notInYeta = New List(Of Integer)

    notInYet.Add(V0)
    notInYet.Add(V2)
    notInYet.Add(V1)
    notInYeta.Add(IssueFacet)
    origv = _verts(V1).Location


    ' We need to determine the direction of the move (unknown), we
    ' general plan to calculate the perpendicular to the edge V0 ->
    ' V2 - since the target is on either side of the line created
    ' by V0->V2.

    correctedNormal = Vector3D.CrossProduct(_facets(IssueFacet).Normal, Point3D.Subtract(_verts(V0).Location,
        _verts(V2).Location))
    ' The cross product of the facet normal and V0-V2 lies in the facet plane, perpendicular to
    ' V0-V2.
    correctedNormal = New Vector3D(Math.Round(correctedNormal.X, 6), Math.Round(correctedNormal.Y, 6),
      Math.Round(correctedNormal.Z, 6))
    correctedNormal.Normalize()


    ' The sign on V1Sign is purposefully opposite.
    With _verts(V0).Location
      v1Sign = -(.X * correctedNormal.X + .Y * correctedNormal.Y + .Z * correctedNormal.Z)

    End With


    ' The distance is the straight line between V0 and V2 divided by the number of tries in both directions.
    ' Once it gets too small (or negative - and too large), give up.
    totalDistance = Point3D.Subtract(_verts(V0).Location, _verts(V2).Location).Length
    success = False
    For i = 1 To 10

      ' Step sizes shrink as distance / (10 * i). A V0-V2 distance of 2 tries 0.2, 0.1, 0.067 and
      ' so on down to 0.02, then the same values in the opposite direction.
      n1 = TotalDistance / i / 10

      ' Try inward, half way first.

      _verts(V1).Location = New Point3D(origv.X + n1 * correctedNormal.X,
                                        origv.Y + n1 * correctedNormal.Y,
                                        origv.Z + n1 * correctedNormal.Z)

      ' Tests the facets around V0, V2 and V1, except the issue facet itself, against V1's new
      ' location.
      Dim x = GetCheckFacetLocations(notInYet, notInYeta)
      Dim invalidFacetTest1 As New OverlapCheck(x, {_verts(V1).Location})
      If Not invalidFacetTest1.HasOverlaps Then
        success = True
        Exit For
      End If

      v1Sign = v1Sign

    Next


    ' If that didn't work, try outward.
    If Not success Then

      For i = 1 To 10

        n1 = -TotalDistance / i / 10

        _verts(V1).Location = New Point3D(origv.X + n1 * correctedNormal.X,
                                          origv.Y + n1 * correctedNormal.Y,
                                          origv.Z + n1 * correctedNormal.Z)

        Dim x = GetCheckFacetLocations(notInYet, notInYeta)
        Dim invalidFacetTest2 As New OverlapCheck(x, {_verts(V1).Location})
        If Not invalidFacetTest2.HasOverlaps Then
          success = True
          Exit For
        End If

        v1Sign = v1Sign

      Next

    End If

    ' Calculate the new assoc facets.
    Dim tempEdges As New List(Of Integer)
    ' When both directions fail, V1 is not put back here, and the empty list is returned.
    If success Then
      tempEdges = New List(Of Integer)(_verts(V1).UsedByEdge)
    End If

    Return tempEdges


  End Function

  ''' <summary>Most important function left.  We find a current facet neighbor that, for some reason after an edge collapse, 
  ''' now has faceflip - and we have to repair it.  Unfortunately, Facets don't move - vertices do.</summary>
  Private Function ModifiedFlippedFacet(ByVal FacetIndex As Integer, ByVal StaticVertex As Integer,
      ByRef MoveVertexIndex As Integer) As List(Of Integer)
    ' Repairs a flipped facet by moving one of its two non-static vertices across the line through
    ' the other two, and StaticVertex never moves. On success, MoveVertexIndex receives the moved
    ' vertex and its edges are returned for re-costing. On failure it is -1, the list is empty and
    ' locations are restored.
    Dim inside As Boolean = True
    Dim MoveVertexCandidate As Integer
    Dim OutVertexCandidate As Integer
    Dim ValidPointFound As Boolean
    Dim v0 As Point3D


    ' The vertex nearer StaticVertex is tried first. The farther one fixes the other end of the
    ' line.
    Select Case StaticVertex
      Case _facets(FacetIndex).VertexPoints(0)
        If Point3D.Subtract(_verts(_facets(FacetIndex).VertexPoints(0)).Location,
                            _verts(_facets(FacetIndex).VertexPoints(1)).Location).Length <
           Point3D.Subtract(_verts(_facets(FacetIndex).VertexPoints(0)).Location,
                            _verts(_facets(FacetIndex).VertexPoints(2)).Location).Length Then
          MoveVertexCandidate = _facets(FacetIndex).VertexPoints(1)
          OutVertexCandidate = _facets(FacetIndex).VertexPoints(2)
        Else
          MoveVertexCandidate = _facets(FacetIndex).VertexPoints(2)
          OutVertexCandidate = _facets(FacetIndex).VertexPoints(1)
        End If
      Case _facets(FacetIndex).VertexPoints(1)
        If Point3D.Subtract(_verts(_facets(FacetIndex).VertexPoints(1)).Location,
                            _verts(_facets(FacetIndex).VertexPoints(0)).Location).Length <
           Point3D.Subtract(_verts(_facets(FacetIndex).VertexPoints(1)).Location,
                            _verts(_facets(FacetIndex).VertexPoints(2)).Location).Length Then
          MoveVertexCandidate = _facets(FacetIndex).VertexPoints(0)
          OutVertexCandidate = _facets(FacetIndex).VertexPoints(2)
        Else
          MoveVertexCandidate = _facets(FacetIndex).VertexPoints(2)
          OutVertexCandidate = _facets(FacetIndex).VertexPoints(0)
        End If
      Case _facets(FacetIndex).VertexPoints(2)
        If Point3D.Subtract(_verts(_facets(FacetIndex).VertexPoints(2)).Location,
                            _verts(_facets(FacetIndex).VertexPoints(0)).Location).Length <
           Point3D.Subtract(_verts(_facets(FacetIndex).VertexPoints(2)).Location,
                            _verts(_facets(FacetIndex).VertexPoints(1)).Location).Length Then
          MoveVertexCandidate = _facets(FacetIndex).VertexPoints(0)
          OutVertexCandidate = _facets(FacetIndex).VertexPoints(1)
        Else
          MoveVertexCandidate = _facets(FacetIndex).VertexPoints(1)
          OutVertexCandidate = _facets(FacetIndex).VertexPoints(0)
        End If
    End Select


    ValidPointFound = False
    Dim tempNormal As Vector3D = _facets(FacetIndex).Normal

    Do
      v0 = _verts(MoveVertexCandidate).Location

      ' twoVector lies in the stored facet plane, perpendicular to the Static-Out line. Rounding
      ' to 6 decimals drops floating noise before normalizing.
      Dim twoVector = Vector3D.CrossProduct(Point3D.Subtract(_verts(StaticVertex).Location,
                                                             _verts(OutVertexCandidate).Location), tempNormal)

      twoVector = New Vector3D(Math.Round(twoVector.X, 6), Math.Round(twoVector.Y, 6), Math.Round(twoVector.Z, 6))
      twoVector.Normalize()


      Dim twoSign, v1Sign As Double
      ' The sign on V1Sign is purposefully opposite.


      With _verts(StaticVertex).Location
        v1Sign = -(.X * twoVector.X + .Y * twoVector.Y + .Z * twoVector.Z)

      End With

      With _verts(MoveVertexCandidate).Location
        ' twoSign is the signed distance of the candidate from the Static-Out line, measured along
        ' twoVector.
        twoSign = (twoVector.X * .X + twoVector.Y * .Y + twoVector.Z * .Z) + v1Sign
      End With


      ValidPointFound = False

      For i = 1 To 1
        Dim n1 As Double

        For j = 1 To 10
          ' Moving by d + d/j leaves the point at -d/j from the line. For d = 0.5, j = 1 gives a
          ' mirror image at -0.5, and j = 10 gives -0.05. The second pass below pushes the other
          ' way, ending at 2d + d/j.
          n1 = twoSign + twoSign / j

          ' Try inward, half way first.

          _verts(MoveVertexCandidate).Location = New Point3D(v0.X - n1 * twoVector.X,
                                                             v0.Y - n1 * twoVector.Y,
                                                             v0.Z - n1 * twoVector.Z)

          Dim xx = GetCheckFacetLocations(MoveVertexCandidate, {StaticVertex, OutVertexCandidate}, 5)
          Dim invalidFacetTest2 As New OverlapCheck(xx, {_verts(MoveVertexCandidate).Location})
          If Not invalidFacetTest2.HasOverlaps Then
            ValidPointFound = True
            Exit For
          End If

        Next

        If Not ValidPointFound Then

          For j = 1 To 10
            n1 = -(twoSign + twoSign / j)

            _verts(MoveVertexCandidate).Location = New Point3D(v0.X - n1 * twoVector.X,
                                                               v0.Y - n1 * twoVector.Y,
                                                               v0.Z - n1 * twoVector.Z)

            Dim yy = GetCheckFacetLocations(MoveVertexCandidate, {StaticVertex, OutVertexCandidate}, 5)
            Dim invalidFacetTest3 As New OverlapCheck(yy, {_verts(MoveVertexCandidate).Location})
            If Not invalidFacetTest3.HasOverlaps Then
              ValidPointFound = True
              Exit For
            End If

          Next

        End If

        If ValidPointFound Then
          Exit For
        End If

        twoSign += twoSign

      Next

      If ValidPointFound Then
        Exit Do
      End If

      ' A failed candidate is put back before the roles swap, so each try starts from the original
      ' shape.
      _verts(MoveVertexCandidate).Location = v0

      Dim tempVert As Integer = OutVertexCandidate
      OutVertexCandidate = MoveVertexCandidate
      ' The Do loop runs at most twice. The first failure swaps the two candidates and retries,
      ' and the second ends the loop.
      MoveVertexCandidate = tempVert
      inside = Not inside
    Loop While Not inside


    ' ValidPointsFound() now holds the object we want.
    ' Set the moved vertex location to the good one, and update the moved vertex's
    ' dependancies (everything).  We're going to validate ALL facets again as a stop-gap,
    ' just to make sure that there isn't a bug.

    Dim assocEdges As New List(Of Integer)
    If ValidPointFound Then
      assocEdges = New List(Of Integer)(_verts(MoveVertexCandidate).UsedByEdge)
      MoveVertexIndex = MoveVertexCandidate
    Else
      MoveVertexIndex = -1
      ValidPointFound = ValidPointFound
    End If


    Return assocEdges


  End Function

  ' PreviousFacetNeighbor, NewFacetNeighbor, AssociatedFacets
  Private Function GetCheckFacetLocations(ByVal VertexNeighbors As Integer, ByVal StaticVert As Integer,
                                          ByVal EndVert As Integer) As List(Of Point3D())
    ' Collects the vertex triples of every facet on VertexNeighbors, plus one facet on the
    ' StaticVert-EndVert edge. That facet is the edge's second one when its first is already
    ' collected, otherwise its first. ExcludeFacet is added to the result.
    Dim j As Integer
    Dim i As Integer
    Dim FacetLocations As New List(Of Point3D())
    Dim SearchBoxArray As New Dictionary(Of Integer, Byte)
    Dim ix As Integer
    Dim vrt As Point3D()
    Dim cx As Point3D()
    Dim EdgeIndex As Integer
    Dim ExcludeFacet As Integer

    ' Find all the facets of neighbors...
    For ix = 0 To _verts(VertexNeighbors).UsedBy.Count - 1
      Dim facetNumber = CInt(_verts(VertexNeighbors).UsedBy(ix))
      cx = New Point3D(_facets(facetNumber).VertexPoints.Length - 1) {}
      For j = 0 To _facets(facetNumber).VertexPoints.Length - 1
        cx(j) = _verts(_facets(facetNumber).VertexPoints(j)).Location
      Next

      FacetLocations.Add(cx.Clone)
      SearchBoxArray.Add(facetNumber, CByte(1))
    Next

    ' Get associated facets...
    EdgeIndex = GetEdgeIndexFromVertices(StaticVert, EndVert)

    If _edges(EdgeIndex).AssocFeats.Count > 1 AndAlso SearchBoxArray.ContainsKey(_edges(EdgeIndex).AssocFeats(0)) Then
      ExcludeFacet = _edges(EdgeIndex).AssocFeats(1)
    ElseIf _edges(EdgeIndex).AssocFeats.Count > 0 Then
      ExcludeFacet = _edges(EdgeIndex).AssocFeats(0)
    Else
      ExcludeFacet = -1

    End If


    vrt = New Point3D(_facets(ExcludeFacet).VertexPoints.Length - 1) {}
    For i = 0 To _facets(ExcludeFacet).VertexPoints.Length - 1
      vrt(i) = _verts(_facets(ExcludeFacet).VertexPoints(i)).Location
    Next

    FacetLocations.Add(vrt.Clone)

    Return FacetLocations


  End Function

  ' PreviousFacetNeighbor, NewFacetNeighbor, AssociatedFacets
  Private Function GetCheckFacetLocations(ByVal UseByVertices As List(Of Integer),
                                          ByVal ExclusionFacets As List(Of Integer)) _
                                          As List(Of Point3D())
    ' Collects vertex triples, each facet once, for every facet on the given vertices except
    ' ExclusionFacets. Locations are read at call time, so a vertex moved just before is seen at
    ' its new place.
    Dim i As Integer
    Dim FacetLocations As New List(Of Point3D())
    Dim SearchBoxArray As New Dictionary(Of Integer, Byte)
    Dim ix As Integer
    Dim jx As Integer


    For jx = 0 To UseByVertices.Count - 1
      For ix = 0 To _verts(UseByVertices(jx)).UsedBy.Count - 1
        Dim FacetNumber = CInt(_verts(UseByVertices(jx)).UsedBy(ix))
        If Not ExclusionFacets.Contains(FacetNumber) AndAlso
           Not SearchBoxArray.ContainsKey(FacetNumber) Then
          Dim vrt(_facets(FacetNumber).VertexPoints.Length - 1) As Point3D
          For i = 0 To _facets(FacetNumber).VertexPoints.Length - 1
            vrt(i) = _verts(_facets(FacetNumber).VertexPoints(i)).Location
          Next

          FacetLocations.Add(vrt.Clone)
          SearchBoxArray.Add(FacetNumber, CByte(1))
        End If
      Next


    Next

    Return FacetLocations


  End Function

  ''' <summary>
  ''' Collects facets for the overlap test after MoveVertex moves. The facet made of MoveVertex and
  ''' the first two AdditionalVerts is left out and supplies the reference normal. Without such a
  ''' facet, the vertex normal is used.
  ''' </summary>
  Private Function GetCheckFacetLocations _
    (ByVal MoveVertex As Integer, ByVal AdditionalVerts() As Integer,
     Optional ByVal AngleTolerance As Double = 5.0) As List(Of Point3D())
    Dim FacetLocations As New List(Of Point3D())
    Dim SearchBoxArray As New Dictionary(Of Integer, Byte)
    Dim vrt() As Point3D
    Dim vrt2() As Point3D

    Dim ix As Integer
    Dim jx As Integer
    Dim fx As Integer
    Dim j As Integer
    Dim VertNeighbors As New List(Of Integer)
    Dim FoundFacets As New Dictionary(Of Integer, Byte)
    Dim moveVertexNormals As Vector3D
    Dim NotInYet As List(Of Integer)
    Dim AssocFacet As Integer
    Dim EdgeIndex As Integer
    Dim u As Integer


    ' Special exception on the first couple of facet orientation.  If the first point
    ' is stuffed, it is the one here that we want to check for vertical translation (overlaps).
    FoundFacets.Add(MoveVertex, CByte(0))
    ' FoundFacets is keyed by vertex index, and it keeps these vertices out of the ring below.
    For u = 0 To AdditionalVerts.Length - 1
      If Not FoundFacets.ContainsKey(AdditionalVerts(u)) Then
        FoundFacets.Add(AdditionalVerts(u), CByte(0))
      Else
        u = u

      End If

    Next
    If AdditionalVerts.Length > 1 Then
      For ix = 0 To _verts(MoveVertex).UsedBy.Count - 1
        Dim FacetNumber = CInt(_verts(MoveVertex).UsedBy(ix))
        Dim l = New List(Of Integer)(_facets(FacetNumber).VertexPoints)
        If l.Contains(MoveVertex) AndAlso l.Contains(AdditionalVerts(0)) AndAlso l.Contains(AdditionalVerts(1)) Then
          SearchBoxArray.Add(FacetNumber, CByte(99))
          moveVertexNormals = _facets(FacetNumber).Normal
          Exit For
        End If
      Next

    End If
    ' A zero vector means no reference facet was found.
    If moveVertexNormals.Length = 0.0 Then moveVertexNormals = _verts(MoveVertex).VertNormal

    ' Find all the vertices associated with the move vertex.  This is where
    ' it was before, and thus should be checked for facet flips.
    For ix = 0 To _verts(MoveVertex).UsedByEdge.Count - 1
      EdgeIndex = _verts(MoveVertex).UsedByEdge(ix)
      For jx = 0 To 1
        If Not FoundFacets.ContainsKey(_edges(EdgeIndex).P(jx)) Then
          VertNeighbors.Add(_edges(EdgeIndex).P(jx))
          FoundFacets.Add(_edges(EdgeIndex).P(jx), CByte(1))
        End If
      Next

    Next

    For ix = 0 To VertNeighbors.Count - 1
      For jx = 0 To _verts(VertNeighbors(ix)).UsedBy.Count - 1
        AssocFacet = CInt(_verts(VertNeighbors(ix)).UsedBy(jx))
        ' Ring-neighbor facets are included only within AngleTolerance degrees of the reference
        ' normal, that is, when nearly coplanar.
        If Not SearchBoxArray.ContainsKey(AssocFacet) AndAlso
           Not Vector3D.AngleBetween(_facets(AssocFacet).Normal, moveVertexNormals) > AngleTolerance Then
          vrt2 = New Point3D(_facets(AssocFacet).VertexPoints.Length - 1) {}
          For fx = 0 To vrt2.Length - 1
            vrt2(fx) = _verts(_facets(AssocFacet).VertexPoints(fx)).Location
          Next
          FacetLocations.Add(vrt2.Clone())
          SearchBoxArray.Add(AssocFacet, CByte(2))
        End If
      Next
    Next


    ' We add the edges around the moved item.
    ' These have not be moved yet, so the check will be one degree
    ' less robust.

    ' We don't see if the angles are out of whack.  The perpendicular distance
    ' should not matter.



    NotInYet = New List(Of Integer)(AdditionalVerts)
    ' Facets on MoveVertex and AdditionalVerts are always included, whatever their angle.
    NotInYet.Add(MoveVertex)
    For j = 0 To NotInYet.Count - 1
      For ix = 0 To _verts(NotInYet(j)).UsedBy.Count - 1
        AssocFacet = CInt(_verts(NotInYet(j)).UsedBy(ix))
        If Not SearchBoxArray.ContainsKey(AssocFacet) Then
          vrt = New Point3D(_facets(AssocFacet).VertexPoints.Length - 1) {}
          For fx = 0 To vrt.Length - 1
            vrt(fx) = _verts(_facets(AssocFacet).VertexPoints(fx)).Location
          Next

          FacetLocations.Add(vrt.Clone())
          SearchBoxArray.Add(AssocFacet, CByte(3))
        End If
      Next
    Next

    Return FacetLocations

  End Function

  ''' <summary>
  ''' Returns each facet that shares a vertex with FacetIndex and also contains InclusionVertex.
  ''' This includes FacetIndex itself when it contains that vertex.
  ''' </summary>
  Private Function GetFacetNeighborsByVertices(ByVal FacetIndex As Integer, ByVal InclusionVertex As Integer) _
    As List(Of Integer)
    Dim result As New List(Of Integer)
    Dim ProcessedFacets As New Dictionary(Of Integer, Byte)
    Dim i As Integer
    Dim j As Integer
    Dim sf As Integer
    Dim fOK As Boolean


    ' At this point, we find out what the actual angles are.  A facet that
    ' is now backwards against our target move vertex can result if only a
    ' single angle is changed with that move vertex.  We need to fix this
    ' by adjusting that other vertex.

    For i = 0 To _facets(FacetIndex).VertexPoints.Length - 1
      For j = 0 To _verts(_facets(FacetIndex).VertexPoints(i)).UsedBy.Count - 1
        sf = CInt(_verts(_facets(FacetIndex).VertexPoints(i)).UsedBy(j))

        fOK = (_facets(sf).VertexPoints(0) = InclusionVertex) OrElse
              (_facets(sf).VertexPoints(1) = InclusionVertex) OrElse
              (_facets(sf).VertexPoints(2) = InclusionVertex)

        If fOK Then

          If Not ProcessedFacets.ContainsKey(sf) Then
            ProcessedFacets.Add(sf, CByte(1))
            Result.Add(sf)
          End If

        End If


      Next

    Next

    Return Result
  End Function


  ''' <summary>
  ''' A facet whose recomputed normal turns more than 90 degrees from the stored one is repaired
  ''' with MoveVertex held still. Returns the distinct edge indices handed back by those repairs.
  ''' </summary>
  Private Function FindAndFixAssociatedFacetFlips(ByVal NeighborFacets As List(Of Integer),
                                                  ByVal MoveVertex As Integer) _
                                                  As List(Of Integer)
    Dim j As Integer
    Dim i As Integer
    Dim result As New List(Of Integer)
    Dim newFacets As List(Of Integer)
    Dim NewAssocReferenceFacet As Integer


    For i = 0 To NeighborFacets.Count - 1

      Dim testNormal = _facets(NeighborFacets(i)).Normal
      Dim refFacet = FacetNormal(_facets(NeighborFacets(i)).VertexPoints)

      If Vector3D.AngleBetween(testNormal, refFacet) > 90 Then

        Dim additionalVertices As List(Of Integer) =
            ModifiedFlippedFacet(NeighborFacets(i), MoveVertex, NewAssocReferenceFacet)

        For j = 0 To additionalVertices.Count - 1
          result.Add(AdditionalVertices(j))
        Next


      End If

    Next

    Dim ProcessedFacets As New Dictionary(Of Integer, Byte)
    newFacets = New List(Of Integer)

    For i = 0 To result.Count - 1
      If Not ProcessedFacets.ContainsKey(result(i)) Then
        ProcessedFacets.Add(result(i), CByte(1))
        newFacets.Add(result(i))
      End If
    Next

    Return newFacets

  End Function



End Class
End Namespace
