' Computes and ranks the cost of collapsing each edge for the decimation. Each edge's Tag holds a
' two-element Double array: the cost of moving P(0) onto P(1), then the cost of moving P(1) onto
' P(0). Each cost is built from edge length, the angle between the vertex normals and a blended
' direction, and a penalty for facets that would degenerate or flip. GenerateEdgeCosts fills every
' Tag up front, and UpdateEdgeCosts recomputes a subset in parallel batches after a collapse. The
' finders and GetOriginalCosts read the smaller of the pair, and GetTargetAndSourceIDs uses the
' pair to choose which vertex moves, so every Tag must be set before any of them casts it to
' Double().
Imports InStep
Imports InStep.Decimate
Imports System.Windows.Media.Media3D

Namespace Global.CybeDex.Decimate
Partial Public Class ParallelVertexCostCollapse

  ''' <summary>
  ''' Pairs each live edge with the smaller of its two directional costs, then sorts with
  ''' TupleListDoubleComparer; for example, a Tag of {3.2, 1.5} for edge i yields (1.5, i). Edges
  ''' with UseEdge off are skipped.
  ''' </summary>
  Private Function FindLowestVertexCosts() As List(Of Tuple(Of Double, Integer))
    Dim i As Integer
    Dim result As New List(Of Tuple(Of Double, Integer))

    For i = 0 To _edges.Length - 1
      If _edges(i).UseEdge Then
        Dim d = CType(_edges(i).Tag, Double())
        If d(0) <= d(1) Then
          result.Add(New Tuple(Of Double, Integer)(d(0), i))
        Else
          result.Add(New Tuple(Of Double, Integer)(d(1), i))
        End If
      End If
    Next

    Dim myComparer As New TupleListDoubleComparer
    result.Sort(myComparer)
    Return New List(Of Tuple(Of Double, Integer))(result)

  End Function

  ''' <summary>
  ''' Collects live edges where either directional cost is exactly zero, keyed by edge length as a
  ''' Single, and sorts them with TupleComparer.
  ''' </summary>
  Private Function FindLowestZeroVertexCostsByEdgeLength() As List(Of Tuple(Of Single, Integer))
    Dim i As Integer
    Dim tempData() As Tuple(Of Single, Integer)
    Dim d() As Double
    Dim counter As Integer


    ' Sized for twice the edge count, then cut down to the counter entries actually filled before
    ' sorting.
    ReDim tempData(_edges.Length * 2 - 1)
    counter = 0

    Dim myComparer As TupleComparer

    For i = 0 To _edges.Length - 1
      If i = 6694 Then
        i = i
      End If
      If _edges(i).UseEdge Then
        d = CType(_edges(i).Tag, Double())

        If d(0) = 0 OrElse d(1) = 0 Then
          tempData(counter) = New Tuple(Of Single, Integer) _
            (CSng(_edges(i).Length), i)

          counter += 1
        End If
      End If

    Next

    If counter < tempData.Length Then
      ReDim Preserve tempData(counter - 1)
    End If
    myComparer = New TupleComparer
    Array.Sort(tempData, myComparer)

    For i = 0 To tempData.Length - 1
      If tempData(i).Item2 > _edges.Length - 1 Then
            i = i
      End If
      If tempData(i).Item2 = 6694 Then i = i
    Next


    Return New List(Of Tuple(Of Single, Integer))(tempData)


  End Function

  ''' <summary>
  ''' Covers unused edges too, so every later cast of Tag to Double() has an array to read.
  ''' </summary>
  Private Sub GenerateEdgeCosts()
    Dim i As Integer

    For i = 0 To _edges.Length - 1
      _edges(i).Tag = UpdateEdgeCost(i)
    Next

  End Sub

  Private Function UpdateEdgeCost(ByVal EdgeIndex As Integer) As Double()

    ' The length is refreshed first because GetEdgeCost multiplies by it. A zero-length edge gets
    ' {-1, -1}, and CollapseVertices only re-adds costs that are zero or more, so such edges drop
    ' out of the ranking.
    UpdateEdgeLength(EdgeIndex)
    If _edges(EdgeIndex).Length = 0 Then
      UpdateEdgeCost = {-1, -1}
      Return UpdateEdgeCost
    End If

    UpdateEdgeCost = GetEdgeCost(_edges(EdgeIndex))

  End Function

  Private Function UpdateEdgeCosts(ByVal EdgeIndices As List(Of Integer)) As List(Of Double)

    Dim i As Integer

    Dim result As New List(Of Double)
    ' The tasks only compute costs through this object; every Tag is written back below on the
    ' calling thread after each batch finishes.
    Dim mypec As New ParallelEdgeCost(Facets, Edges, Vertices, _vertexPower, _edgePower)
    Dim t(_numProc - 1) As Task(Of Object)
    Dim indexKey As Integer = 0

    ' Unused edges get no computation, but MaxValue goes in both slots so the minimum read at the
    ' end still finds an array.
    Dim filteredEdgeIndices As New List(Of Integer)
    For i = 0 To EdgeIndices.Count - 1
      If _edges(EdgeIndices(i)).UseEdge Then
        filteredEdgeIndices.Add(EdgeIndices(i))
      Else
        _edges(EdgeIndices(i)).Tag = {Double.MaxValue, Double.MaxValue}
      End If

    Next

    ' Runs in batches of _numProc. With 5 edges and _numProc 2, batches start at i = 0, 2 and 4
    ' with sizes 2, 2 and 1. t is resized each time so WaitAll only waits on tasks that were
    ' started.
    For i = 0 To filteredEdgeIndices.Count - 1 Step _numProc
      Dim batchCount As Integer = Math.Min(_numProc, filteredEdgeIndices.Count - i)
      ReDim t(batchCount - 1)

      For indexKey = 0 To batchCount - 1
        ' A per-iteration local lets each lambda capture its own edge index instead of the loop
        ' counter, which changes before the task runs.
        Dim edgeIndex As Integer = filteredEdgeIndices(i + indexKey)
        t(indexKey) = Task(Of Object).Factory _
           .StartNew(Function()
                       Return mypec.GetCost(edgeIndex)
                     End Function)

      Next


      Task.WaitAll(t)

      For indexKey = 0 To batchCount - 1
        _edges(filteredEdgeIndices(i + indexKey)).Tag = t(indexKey).Result
      Next
    Next


    ' One result per entry of EdgeIndices, in the same order, including unused edges that read
    ' MaxValue. CollapseVertices pairs NewCosts(z) with oldAttachedEdges(z) by position.
    For i = 0 To EdgeIndices.Count - 1


      Dim d = CType(_edges(EdgeIndices(i)).Tag, Double())

      If d(0) < d(1) Then
        result.Add(d(0))
      Else
        result.Add(d(1))
      End If
    Next

    t = Nothing
    mypec = Nothing
    Return result

  End Function

  Private Sub UpdateEdgeLength(ByVal EdgeIndex As Integer)
    _edges(EdgeIndex).Length = Point3D.Subtract(_verts(_edges(EdgeIndex).P(0)).Location,
                                                _verts(_edges(EdgeIndex).P(1)).Location).Length
  End Sub

  ''' <summary>
  ''' r1, the facet count of P(0), scales both vertex normals, and up to two adjacent facet normals
  ''' are subtracted to form als and als2. Their sum av is compared with each vertex normal. Each
  ''' end's angle in degrees times the edge length, each optionally raised to a power, plus that
  ''' direction's penalty and rounded to 7 places, gives the pair of costs.
  ''' </summary>
  Private Function GetEdgeCost(ByVal edge As EdgeGeom) As Double()
    Dim uv1 As Vector3D
    Dim uv2 As Vector3D

    Dim r1 As Integer


    Dim vm1 As Vector3D
    Dim vm2 As Vector3D
    Dim als As Vector3D
    Dim als2 As Vector3D
    Dim av As Vector3D

    With edge

      uv1 = _verts(.P(0)).VertNormal
      uv2 = _verts(.P(1)).VertNormal


      ' Rounding to 5 places keeps tiny numeric noise in the normals from shifting the angles.
      uv1 = New Vector3D(Math.Round(uv1.X, 5), Math.Round(uv1.Y, 5), Math.Round(uv1.Z, 5))
      uv2 = New Vector3D(Math.Round(uv2.X, 5), Math.Round(uv2.Y, 5), Math.Round(uv2.Z, 5))

      ' Calculate angle quality factors...
      r1 = _verts(.P(0)).UsedBy.Count
      vm1 = _facets(.AssocFeats(0)).Normal
      vm2 = New Vector3D(0, 0, 0)

      ' An edge with a single facet keeps a zero vector for the second normal, so only one facet
      ' normal is subtracted.
      If .AssocFeats.Count > 1 Then
        vm2 = _facets(.AssocFeats(1)).Normal
      End If
      als = New Vector3D(uv1.X * r1 - vm1.X - vm2.X, uv1.Y * r1 - vm1.Y - vm2.Y, uv1.Z * r1 - vm1.Z - vm2.Z)
      als2 = New Vector3D(uv2.X * r1 - vm1.X - vm2.X, uv2.Y * r1 - vm1.Y - vm2.Y, uv2.Z * r1 - vm1.Z - vm2.Z)

      ' Get a qualifying average angle between the vertex normals.
      av = Vector3D.Add(als, als2)


      ' Weigh this...
      Dim AngleQualityN1 = Vector3D.AngleBetween(av, uv1)
      Dim AngleQualityN2 = Vector3D.AngleBetween(av, uv2)


      ' Now we get some penalty cost.  When collapsing, does anything get flipped?
      ' We want to avoid this.
      Dim penaltyArray = GetCollapsePenalty(.P(0), .P(1))

      ' Powers of 1 skip exponentiation. For example, length 2, angle 10 degrees and penalty 0
      ' give a cost of 20.
      If _edgePower = 1 AndAlso _vertexPower = 1 Then
        Return New Double() {Math.Round(edge.Length * AngleQualityN1 + penaltyArray(0), 7),
                             Math.Round(edge.Length * AngleQualityN2 + penaltyArray(1), 7)}

      Else

        If _edgePower = 1 Then

          Return New Double() _
            {Math.Round(edge.Length * Math.Pow(AngleQualityN1, _vertexPower) + penaltyArray(0), 7),
             Math.Round(edge.Length * Math.Pow(AngleQualityN2, _vertexPower) + penaltyArray(1), 7)}

        ElseIf _vertexPower = 1 Then

          Dim tempDouble As Double = edge.Length ^ _edgePower
          Return New Double() {Math.Round(tempDouble * AngleQualityN1 + penaltyArray(0), 7),
                               Math.Round(tempDouble * AngleQualityN2 + penaltyArray(1), 7)}

        Else
          Dim tempDouble As Double = edge.Length ^ _edgePower

          Return New Double() _
            {Math.Round(tempDouble * AngleQualityN1 ^ _vertexPower + penaltyArray(0), 7),
             Math.Round(tempDouble * AngleQualityN2 ^ _vertexPower + penaltyArray(1), 7)}

        End If
      End If

    End With

  End Function

  Private Function GetOriginalCosts(ByVal EdgeIndices As List(Of Integer)) As List(Of Double)

    Dim result As New List(Of Double)

    For i = 0 To EdgeIndices.Count - 1
      Dim d = CType(_edges(EdgeIndices(i)).Tag, Double())

      If d(0) < d(1) Then
        result.Add(d(0))
      Else
        result.Add(d(1))
      End If
    Next

    Return result
  End Function

  ''' <summary>
  ''' Slot 0 tests moving P0 onto P1: each facet of P0 is rebuilt with P1's location in place of P0.
  ''' Facets holding both points are skipped, since they vanish in the collapse. A new normal
  ''' shorter than 1e-6 adds 1000, and one more than 90 degrees from the stored normal adds 100000.
  ''' Slot 1 mirrors this for P1. A Nothing facet returns MaxValue for both directions.
  ''' </summary>
  Private Function GetCollapsePenalty(ByVal P0 As Integer, ByVal P1 As Integer) As Double()
    ' Cannot flip facets.  If the facet normals are messed with in a collapse, there
    ' will be problems.  If such a flip is to occur, we throw out the possiblity (but only
    ' for that direction of collapse.
    Dim penaltyValue(1) As Double
    Dim p0Location = _verts(P0).Location
    Dim p1Location = _verts(P1).Location
    Dim i As Integer

    ' Check P0 for results with facet.  Put in P1 for all occurences of P0.
    For x As Integer = 0 To _verts(P0).UsedBy.Count - 1
      Dim fi = CInt(_verts(P0).UsedBy(x))
      If _facets(fi) Is Nothing Then
        Return {Double.MaxValue, Double.MaxValue}
      End If

      Dim testPointList As New List(Of Point3D)
      Dim problemFound As Boolean = False

      For i = 0 To _facets(fi).VertexPoints.Length - 1
        Dim f = _facets(fi).VertexPoints(i)

        If f = P0 Then
          testPointList.Add(p1Location)
        Else
          If f = P1 Then problemFound = True
          testPointList.Add(_verts(f).Location)
        End If
      Next

      If Not problemFound Then
        Dim v As Vector3D = FacetNormal(testPointList)
        If v.Length < 0.000001 Then
          penaltyValue(0) += 1000

        Else
          If Vector3D.AngleBetween(_facets(fi).Normal, v) > 90 Then
            penaltyValue(0) += 100000
          End If

        End If
      End If
    Next

    ' Check P1 for results with facet. Put in P0 for all occurences of P1.
    For y As Integer = 0 To _verts(P1).UsedBy.Count - 1
      Dim fi = CInt(_verts(P1).UsedBy(y))
      If _facets(fi) Is Nothing Then
        Return {Double.MaxValue, Double.MaxValue}
      End If

      Dim testPointList As New List(Of Point3D)
      Dim problemFound As Boolean = False

      For i = 0 To _facets(fi).VertexPoints.Length - 1
        Dim f = _facets(fi).VertexPoints(i)

        If f = P1 Then
          testPointList.Add(p0Location)
        Else
          If f = P0 Then problemFound = True
          testPointList.Add(_verts(f).Location)
        End If
      Next

      If Not problemFound Then
        Dim v As Vector3D = FacetNormal(testPointList)
        If v.Length < 0.000001 Then
          penaltyValue(1) += 1000
        Else
          If Vector3D.AngleBetween(_facets(fi).Normal, v) > 90 Then
            penaltyValue(1) += 100000
          End If

        End If

      End If
    Next


    Return penaltyValue
  End Function

  ''' <summary>
  ''' _currentSize drops only for facets still in use, so facets that were already disabled are not
  ''' counted twice. Only the keys of ReplacedEdges are retired; the edges they map to stay live.
  ''' </summary>
  Private Sub MarkUnusedItems(ByVal UnusedVertex As Integer, ByVal UnusedEdge As Integer,
                              ByVal UnusedFacets As List(Of Integer),
                              ByVal ReplacedEdges As Dictionary(Of Integer, Integer))
    Dim i As Integer

    _verts(UnusedVertex).VertUsed = False
    _edges(UnusedEdge).UseEdge = False

    For i = 0 To UnusedFacets.Count - 1
      If _facets(UnusedFacets(i)).UseFeature Then
        _currentSize -= 1
        _facets(UnusedFacets(i)).UseFeature = False
      End If
    Next

    For Each kvp In ReplacedEdges
      _edges(kvp.Key).UseEdge = False
    Next

  End Sub

  ''' <summary>
  ''' Returns {move, target}. An index of -1 gives {-2, -2} and an unused edge gives {-1, -1}. The
  ''' end with the lower cost moves if _allowMove permits, and ties go to P(1). If that end is
  ''' fixed, the first slot is -1, and CollapseByFinalSize then drops the entry without trying the
  ''' other direction.
  ''' </summary>
  Private Function GetTargetAndSourceIDs(ByVal EdgeIndex As Integer) As Integer()
    If EdgeIndex = -1 Then
      Return {-2, -2}
    End If

    Dim edge As EdgeGeom = _edges(EdgeIndex)
    If Not edge.UseEdge Then
      Return {-1, -1}
    End If

    Dim costs(1) As Double
    costs = CType(_edges(EdgeIndex).Tag, Double())

    If costs(0) < costs(1) Then
      If _allowMove(edge.P(0)) Then
        Return {edge.P(0), edge.P(1)}
      Else
        Return {-1, edge.P(1)}
      End If
    ElseIf _allowMove(edge.P(1)) Then
      Return {edge.P(1), edge.P(0)}
    Else
      Return {-1, edge.P(0)}
    End If

  End Function

  ''' <summary>
  ''' Edges are found through the vertex's facets rather than UsedByEdge, so only edges that a facet
  ''' still carries and that touch the vertex are returned, each once.
  ''' </summary>
  Private Function GetAttachedEdges(ByVal VertexIndex As Integer) As List(Of Integer)
    Dim facetList As New List(Of Integer)
    Dim result As New List(Of Integer)
    Dim i As Integer
    Dim j As Integer
    Dim edgeIndex As Integer

    For j = 0 To _verts(VertexIndex).UsedBy.Count - 1
      facetList.Add(CInt(_verts(VertexIndex).UsedBy(j)))
    Next

    For j = 0 To facetList.Count - 1
      For i = 0 To _facets(facetList(j)).Edge.Length - 1
        edgeIndex = _facets(facetList(j)).Edge(i)
        With _edges(edgeIndex)
          If .P(0) = VertexIndex OrElse .P(1) = VertexIndex Then
            If Not result.Contains(edgeIndex) Then
              result.Add(edgeIndex)
            End If
          End If
        End With
      Next
    Next

    Return result
  End Function

  ''' <summary>
  ''' Orders a pair ascending; equal indices return the second argument first, giving the same
  ''' values.
  ''' </summary>
  Private Function GetSortedIndex(ByVal Index1 As Integer, ByVal Index2 As Integer) As Integer()
    If Index1 < Index2 Then
      Return {Index1, Index2}
    Else
      Return {Index2, Index1}
    End If
  End Function
End Class
End Namespace
