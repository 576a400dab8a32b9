' Reduces a triangle mesh by repeatedly collapsing the cheapest facet to one point, while keeping
' the vertex, edge and facet arrays and their cross references consistent. After construction,
' UpdateData must run: it rebuilds the vertex-to-facet and vertex-to-edge lists, use flags,
' normals, areas and costs, and ranks every used facet in _rank. IterateToFinalSize then takes the
' smallest-cost facet from _rank and calls CollapseFacet, which rewires the topology, repairs
' facets left with zero area, recosts the survivors and swaps their ranking entries. Each facet's
' Tag holds the cost it is ranked under and must not change before that entry is removed.
Imports System.Windows.Media.Media3D
Imports InStep.Decimate.modMeshClasses


Namespace Decimate
''' <summary>
''' Nothing is ever deleted from the three arrays after construction. Removed facets, edges and
''' vertices are only flagged through UseFeature, UseEdge and VertUsed, so every index stored
''' anywhere in the mesh stays valid for the object's lifetime. Every routine below works by index
''' into these arrays and rewrites the per-vertex lists rather than the arrays themselves.
''' </summary>
Public Class FacetCostCollapse

#Region "Events"
    ''' <summary>
    ''' Raised from IterateToFinalSize with the percentage of the way from the starting facet count
    ''' to the target. It fires only while the running count is still above the target. After the
    ''' first report it fires only when the value has risen by at least two over the last one
    ''' reported.
    ''' </summary>
    Public Event IncrementStatus(ByVal ProgressPercentage As Integer)
    Public Event UpdateStatus(ByVal StatusMessage As String)
    ''' <summary>
    ''' Raised together with IncrementStatus and carries the running used-facet count _curSize at
    ''' that moment.
    ''' </summary>
    Public Event UpdateSize(ByVal Size As Integer)
#End Region

#Region "Data Members"
    ''' <summary>
    ''' When True, the Normal cost pass stores the index of the winning candidate location in Info.
    ''' CollapseFacet then moves the merged vertex to that location rather than recomputing the
    ''' centroid.
    ''' </summary>
    Private Const _UseFallBackOption As Boolean = True

    ''' <summary>
    ''' Vertices, edges and facets are held as clones of the caller's data. Facets refer to vertices
    ''' through VertexPoints and to edges through Edge, both by array index. Edges refer to their
    ''' two endpoints through P and to the facets on each side through AssocFeats, where a -1 entry
    ''' is treated as no facet.
    ''' </summary>
    Private _Verts() As modMeshClasses.Vertex
    Private _edges() As modMeshClasses.EdgeGeom
    Private _facets() As modMeshClasses.FeatureGeom
    ''' <summary>
    ''' One flag per vertex index. Any facet touching a vertex whose flag is False gets
    ''' _fixedVertOffset added to every kind of cost.
    ''' </summary>
    Private _allowMove() As Boolean
    ''' <summary>
    ''' When True, IterateToFinalSize stops at the first cheapest facet whose cost exceeds
    ''' _fixedVertOffset, instead of collapsing it.
    ''' </summary>
    Private _allowMotionSwitch As Boolean = False

    Private _moveVertIndex As Integer = 0

    Private Const _startupCostCalc As CostMode = CostMode.Normal
    ''' <summary>
    ''' Cost mode that ReGenerateAllZeroCosts applies to the facets whose current cost is exactly
    ''' zero.
    ''' </summary>
    Private _zeroCostCalc As CostMode = CostMode.QualityFactor

    ''' <summary>
    ''' When True, costs are evaluated at four candidate collapse points, namely the centroid and
    ''' then each of the three corners, and the lowest is kept with its index in Info. When False,
    ''' only the centroid is evaluated.
    ''' </summary>
    Private _useLeastCostVertIterations As Boolean = False
    Private Const _MultChangeByFacetArea As Boolean = False
    ''' <summary>
    ''' Mode of the most recent cost pass. The zero-area repair routines read it to recost the
    ''' facets they rebuild in the same mode as the rest of the ranking.
    ''' </summary>
    Private _currentCostCalcMode As CostMode = CostMode.Normal
    ''' <summary>
    ''' Compared with the raw cross-product length, which is twice the triangle area. A facet
    ''' therefore counts as zero area when its geometric area is below half this value.
    ''' </summary>
    Private _zeroAreaTol As Double = 0.000005
    ''' <summary>
    ''' Number of decimal places that stored areas are rounded to.
    ''' </summary>
    Private Const _roundDigs As Integer = 12
    Private Const separateZeros As Boolean = False

    ''' <summary>
    ''' Added to the cost of any facet with a fixed vertex, so that such facets rank after all
    ''' ordinary ones. Near 1e20 a Double has a spacing of 16384, so a base cost below about 8192 is
    ''' absorbed and the sum equals exactly 1e20.
    ''' </summary>
    Private Const _fixedVertOffset As Double = 1.0E+20
    ''' <summary>
    ''' Added by ChangeInAngle when a surrounding facet's normal would turn by more than 90 degrees.
    ''' A collapse that folds the surface therefore ranks behind any collapse that does not.
    ''' </summary>
    Private Const _angleFlipPenality As Double = 1.0E+08
    ''' <summary>
    ''' Cost given to facets on an open boundary by FacetChangeCost, and to every facet that is not
    ''' recosted by ReGenerateAllZeroCosts. Both kinds rank behind ordinary costs but ahead of
    ''' fixed-vertex facets.
    ''' </summary>
    Private Const _zeroExcludeOffsets As Double = 1.0E+15

    ''' <summary>
    ''' Running count of used facets. It is decremented once for each facet flagged unused, and
    ''' resynchronised from ValidFacets by GetCurrentSize and IterateToFinalSize.
    ''' </summary>
    Private _curSize As Integer
    ''' <summary>
    ''' Ordered collection of cost and facet-index pairs. Entries are removed by passing the same
    ''' cost they were added with, so a facet's Tag must keep that cost until TryRemove has run.
    ''' </summary>
    Private _rank As New CostRanking
    ''' <summary>
    ''' Exponents that FacetChangeCost applies to the facet area and to the summed angle change.
    ''' Both default to 1, which takes the branch without the ^ operator.
    ''' </summary>
    Private _areaPower As Double = 1.0
    Private _changePower As Double = 1.0
    Private _tempIter As Integer = 0
    Private _isInZeroCostMode As Boolean = False
#End Region


#Region "Constructors"
    ''' <summary>
    ''' Create a new FacetCostCollapse
    ''' </summary>
    ''' <param name="Vertices">Full list of vertices defining the data set</param>
    ''' <param name="Edges">Full list of edges defining the data set</param>
    ''' <param name="Facets">Full list of facets defining the data set</param>
    ''' <remarks>All data passed is cloned for internal use</remarks>
    Public Sub New(ByVal Vertices() As modMeshClasses.Vertex, ByVal Edges() As modMeshClasses.EdgeGeom, ByVal Facets() As modMeshClasses.FeatureGeom, ByVal VertexCanMove() As Boolean)
        ' Each facet, edge and vertex is replaced by its Clone, element by element. An empty input
        ' array gives ReDim to -1, which is an empty array. Vertices must be filled before
        ' DefineFreeVertices runs, because that method sizes the movability flags against _Verts.
        Try
            ReDim _facets(Facets.Length - 1)
            For idx As Integer = 0 To _facets.Length - 1
                _facets(idx) = Facets(idx).Clone
            Next

            ReDim _edges(Edges.Length - 1)
            For idx As Integer = 0 To _edges.Length - 1
                _edges(idx) = Edges(idx).Clone
            Next

            ReDim _Verts(Vertices.Length - 1)
            For idx As Integer = 0 To Vertices.Length - 1
                _Verts(idx) = Vertices(idx).Clone
            Next

            ' Runs last, because the padding it does depends on _Verts.Length.
            DefineFreeVertices(VertexCanMove)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

#Region "New Methods"

#Region "High Level Functions"


    ''' <summary>
    ''' Rebuilds every derived structure from the current arrays, in dependency order. It computes
    ''' the used-facet count, then the vertex adjacency lists that the cost functions walk, then the
    ''' use flags, then the normals and areas that ChangeInAngle compares against, then Normal-mode
    ''' costs into each Tag, and finally ranking entries from those Tags. IterateToFinalSize relies
    ''' on the _curSize and _rank left behind here.
    ''' </summary>
    Public Sub UpdateData()
        Try

            ' The used-facet count is taken first, so _curSize starts in step with the UseFeature
            ' flags.
            GetCurrentSize()

            UpdateUseByData()

            UpdateDataUseValues()

            ' Ensure the normals are still accurate
            ComputeNormalsAndAreas()

            ' Always costs in Normal mode. The other modes are reached only through
            ' ReGenerateAllZeroCosts, or when a caller passes a different mode to CollapseFacet.
            GenerateAllFacetCosts(CostMode.Normal)

            GenerateRankingData()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Recomputes the normal and area of every facet, used or not. A zero-area facet keeps its
    ''' previous values, because the per-facet routine returns before assigning anything.
    ''' </summary>
    Private Sub ComputeNormalsAndAreas()
        CalcFacetNormalAndArea()
    End Sub

    ''' <summary>
    ''' Leaves _curSize at 0 for a missing or empty facet array, and otherwise sets it to the full
    ''' used-facet count.
    ''' </summary>
    Private Sub GetCurrentSize()
        If _facets Is Nothing OrElse _facets.Length = 0 Then
            _curSize = 0
        Else
            _curSize = ValidFacets
        End If
    End Sub

    ''' <summary>
    ''' Adds each used facet under the Double held in its Tag. Unused facets are never ranked, even
    ''' though they have costs.
    ''' </summary>
    Private Sub GenerateRankingData()
        For idx As Integer = 0 To _facets.Length - 1
            If _facets(idx).UseFeature Then
                _rank.TryAdd(CType(_facets(idx).Tag, Double), idx)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Clears every edge and vertex use flag, then sets them again from used facets only. An edge
    ''' or vertex therefore stays in use only if some used facet still references it.
    ''' </summary>
    Private Sub UpdateDataUseValues()
        For eB As Integer = 0 To _edges.Length - 1
            _edges(eB).UseEdge = False
        Next

        For vB As Integer = 0 To _Verts.Length - 1
            _Verts(vB).VertUsed = False
        Next

        For idX As Integer = 0 To _facets.Length - 1
            If _facets(idX).UseFeature Then
                For eidx As Integer = 0 To _facets(idX).Edge.Length - 1
                    _edges(_facets(idX).Edge(eidx)).UseEdge = True
                Next
                For vidx As Integer = 0 To _facets(idX).VertexPoints.Length - 1
                    _Verts(_facets(idX).VertexPoints(vidx)).VertUsed = True
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds UsedBy (facets per vertex) and UsedByEdge (edges per vertex) from scratch, scanning
    ''' all facets and edges, including ones already flagged unused. A facet that lists the same
    ''' vertex twice appears twice in that vertex's UsedBy.
    ''' </summary>
    Private Sub UpdateUseByData()

        For vIdx As Integer = 0 To _Verts.Length - 1
            _Verts(vIdx).UsedBy = New ArrayList
            _Verts(vIdx).UsedByEdge = New List(Of Integer)
        Next


        For fIdx As Integer = 0 To _facets.Length - 1
            For vIdx As Integer = 0 To _facets(fIdx).VertexPoints.Length - 1
                _Verts(_facets(fIdx).VertexPoints(vIdx)).UsedBy.Add(fIdx)
            Next
        Next

        For eIdx As Integer = 0 To _edges.Length - 1
            ' Each edge has exactly two endpoints in P, and both endpoints get the edge recorded.
            For vIdx As Integer = 0 To 1

                _Verts(_edges(eIdx).P(vIdx)).UsedByEdge.Add(eIdx)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Copies the caller's flags. When fewer flags than vertices are given, ReDim Preserve pads
    ''' with False, so a vertex without a flag is treated as fixed. A longer array is kept
    ''' unchanged.
    ''' </summary>
    Private Sub DefineFreeVertices(ByVal VertexCanMove() As Boolean)
        _allowMove = CType(VertexCanMove.Clone, Boolean())

        If _allowMove.Length < _Verts.Length Then

            ReDim Preserve _allowMove(_Verts.Length - 1)
        End If

    End Sub

    ''' <summary>
    ''' Writes a cost into every facet's Tag for the chosen mode and records that mode in
    ''' _currentCostCalcMode. Only the QualityFactor branch skips unused facets and inserts into
    ''' _rank itself. The other branches leave ranking to the caller, as UpdateData does with
    ''' GenerateRankingData.
    ''' </summary>
    Private Sub GenerateAllFacetCosts(ByVal CollapseMode As CostMode)
        _currentCostCalcMode = CollapseMode
        Select Case CollapseMode
            Case CostMode.Normal
                If _useLeastCostVertIterations Then
                    For fIdx As Integer = 0 To _facets.Length - 1
                        ' Slot 0 holds the centroid cost (location -1), and slots 1 to 3 hold the
                        ' costs at corners 0, 1 and 2.
                        Dim vTestValues(3) As Double
                        For idx As Integer = 0 To 3
                            vTestValues(idx) = FacetChangeCost(fIdx, idx - 1)
                        Next

                        Dim minVal As Double = vTestValues(0)
                        Dim minIdx As Integer = -1

                        ' The strict comparison keeps the earlier candidate on a tie, so the
                        ' centroid wins any tie with a corner. For costs {5, 3, 3, 7} the result
                        ' is 3 with minIdx 0, which means corner 0.
                        For idx As Integer = 1 To vTestValues.Length - 1
                            If vTestValues(idx) < minVal Then
                                minVal = vTestValues(idx)
                                minIdx = idx - 1
                            End If
                        Next idx

                        _facets(fIdx).Tag = minVal
                        If _UseFallBackOption Then
                            ' A minIdx of -1 still means the centroid. CollapseFacet passes it to
                            ' CollapseToLocation, which treats any negative index as the centroid.
                            _facets(fIdx).Info = minIdx

                        End If
                    Next fIdx

                Else
                    ' Without iteration every facet is costed at its centroid, and Info is left as
                    ' it was.
                    For fIdx As Integer = 0 To _facets.Length - 1
                        _facets(fIdx).Tag = FacetChangeCost(fIdx, -1)
                    Next fIdx

                End If
            ' Area and inverse-quality costs depend only on the current geometry, not on a
            ' collapse location, so no candidates are tried.
            Case CostMode.AreaFactor
                For fIdx As Integer = 0 To _facets.Length - 1
                    _facets(fIdx).Tag = FacetAreaCost(fIdx)
                Next fIdx
            ' Only used facets are costed in this mode, and each one is inserted into _rank as
            ' soon as its cost is known.
            Case CostMode.QualityFactor
                If _useLeastCostVertIterations Then
                    For fIdx As Integer = 0 To _facets.Length - 1
                        If _facets(fIdx).UseFeature Then
                            Dim vTestValues(3) As Double
                            For idx As Integer = 0 To 3
                                vTestValues(idx) = FacetQualityCost(fIdx, idx - 1)
                            Next

                            Dim minVal As Double = vTestValues(0)
                            Dim minIdx As Integer = -1

                            For idx As Integer = 1 To vTestValues.Length - 1
                                If vTestValues(idx) < minVal Then
                                    minVal = vTestValues(idx)
                                    minIdx = idx - 1
                                End If
                            Next idx

                            _facets(fIdx).Tag = minVal
                            _facets(fIdx).Info = minIdx
                            _rank.TryAdd(minVal, fIdx)


                        End If
                    Next fIdx

                Else
                    For fIdx As Integer = 0 To _facets.Length - 1
                        If _facets(fIdx).UseFeature Then
                            Dim ftVal As Double = FacetQualityCost(fIdx, -1)
                            _facets(fIdx).Tag = ftVal
                            _rank.TryAdd(ftVal, fIdx)
                        End If
                    Next fIdx
                End If
            Case CostMode.InverseQuality
                For fIdx As Integer = 0 To _facets.Length - 1
                    _facets(fIdx).Tag = FacetInvQualityCost(fIdx)
                Next fIdx
        End Select

    End Sub

    ''' <summary>
    ''' Re-ranks only the facets whose current cost is zero, using _zeroCostCalc. The ranking is
    ''' cleared and every Tag is set to Nothing first. After the zero facets are recosted, any facet
    ''' still without a Tag is ranked behind them with _zeroExcludeOffsets; this covers all other
    ''' facets, and also unused zero facets in the modes that check UseFeature. Returns one less
    ''' than the number of zero-cost facets, so -1 means there were none.
    ''' </summary>
    Private Function ReGenerateAllZeroCosts() As Integer
        ' Must be read before Clear, because Clear empties the ranking this list is drawn from.
        Dim ZeroFacets As List(Of Integer) = _rank.GetZeroValueData
        _rank.Clear()
        For fidx As Integer = 0 To _facets.Length - 1
            ' A Tag of Nothing marks a facet as not yet recosted, for the sweep at the end of this
            ' method.
            _facets(fidx).Tag = Nothing
        Next
        _currentCostCalcMode = _zeroCostCalc
        Select Case _zeroCostCalc
            Case CostMode.AreaFactor
                For fIdx As Integer = 0 To ZeroFacets.Count - 1
                    If _facets(ZeroFacets(fIdx)).UseFeature Then
                        Dim zRank As Double = FacetAreaCost(ZeroFacets(fIdx))
                        _facets(ZeroFacets(fIdx)).Tag = zRank
                        _rank.TryAdd(zRank, ZeroFacets(fIdx))
                    End If
                Next fIdx
            Case CostMode.InverseQuality
                For fIdx As Integer = 0 To ZeroFacets.Count - 1
                    If _facets(ZeroFacets(fIdx)).UseFeature Then
                        Dim zRank As Double = FacetInvQualityCost(ZeroFacets(fIdx))
                        _facets(ZeroFacets(fIdx)).Tag = zRank
                        _rank.TryAdd(zRank, ZeroFacets(fIdx))
                    End If
                Next fIdx
            Case CostMode.QualityFactor
                If _useLeastCostVertIterations Then
                    For fIdx As Integer = 0 To ZeroFacets.Count - 1
                        If _facets(ZeroFacets(fIdx)).UseFeature Then

                            Dim vTestValues(3) As Double
                            For idx As Integer = 0 To 3
                                vTestValues(idx) = FacetQualityCost(ZeroFacets(fIdx), idx - 1)
                            Next

                            Dim minVal As Double = vTestValues(0)
                            Dim minIdx As Integer = -1

                            For idx As Integer = 1 To vTestValues.Length - 1
                                If vTestValues(idx) < minVal Then
                                    minVal = vTestValues(idx)
                                    minIdx = idx - 1
                                End If
                            Next

                            _facets(ZeroFacets(fIdx)).Tag = minVal
                            _facets(ZeroFacets(fIdx)).Info = minIdx
                            _rank.TryAdd(minVal, ZeroFacets(fIdx))
                        End If
                    Next fIdx
                Else
                    For fidx As Integer = 0 To ZeroFacets.Count - 1
                        If _facets(ZeroFacets(fidx)).UseFeature Then
                            Dim zRank As Double = FacetQualityCost(ZeroFacets(fidx), -1)
                            _facets(ZeroFacets(fidx)).Tag = zRank
                            _rank.TryAdd(zRank, ZeroFacets(fidx))
                        End If
                    Next fidx
                End If
            ' The Normal branch recosts the zero facets without checking UseFeature, so unused
            ' ones get a real cost here.
            Case CostMode.Normal
                If _useLeastCostVertIterations Then
                    For fIdx As Integer = 0 To ZeroFacets.Count - 1
                        Dim vTestValues(3) As Double
                        For idx As Integer = 0 To 3
                            vTestValues(idx) = FacetChangeCost(ZeroFacets(fIdx), idx - 1)
                        Next

                        Dim minVal As Double = vTestValues(0)
                        Dim minIdx As Integer = -1

                        For idx As Integer = 1 To vTestValues.Length - 1
                            If vTestValues(idx) < minVal Then
                                minVal = vTestValues(idx)
                                minIdx = idx - 1
                            End If
                        Next

                        _facets(ZeroFacets(fIdx)).Tag = minVal
                        If _UseFallBackOption Then
                            _facets(ZeroFacets(fIdx)).Info = minIdx
                        End If
                        _rank.TryAdd(minVal, ZeroFacets(fIdx))
                    Next fIdx
                Else
                    For fidx As Integer = 0 To ZeroFacets.Count - 1
                        Dim zRank As Double = FacetChangeCost(ZeroFacets(fidx), -1)
                        _facets(ZeroFacets(fidx)).Tag = zRank
                        ' Clearing Info makes CollapseFacet collapse these facets to the centroid,
                        ' which matches the cost just computed.
                        _facets(ZeroFacets(fidx)).Info = Nothing
                        _rank.TryAdd(zRank, ZeroFacets(fidx))
                    Next fidx
                End If
        End Select

        ' Every facet left untagged, used or not, is ranked with the large offset. Such facets are
        ' reached only after the recosted facets that have no fixed vertex.
        For fIdx As Integer = 0 To _facets.Length - 1
            If _facets(fIdx).Tag Is Nothing Then
                _facets(fIdx).Tag = _zeroExcludeOffsets
                _rank.TryAdd(_zeroExcludeOffsets, fIdx)
            End If
        Next

        Return ZeroFacets.Count - 1
    End Function


#End Region

#Region "Facet Cost Tag Value Calculations"
    ''' <summary>
    ''' Estimates the damage of collapsing a facet to one point. Each facet that shares a vertex but
    ''' not an edge with it is re-evaluated with those vertices moved, and ChangeInAngle sums the
    ''' normal rotations in degrees. The sum is scaled by the facet's area using the configured
    ''' exponents. Example with both powers at 1: changes of 4 and 8 degrees on a facet of stored
    ''' area 0.5 cost 12 * 0.5 = 6. With _changePower at 2 they cost 144 * 0.5 = 72.
    ''' </summary>
    Private Function FacetChangeCost(ByVal FacetIndex As Integer, ByVal VertexIndex As Integer) As Double
        Dim totCost As Double
        Dim VertexFixed As Boolean = False

        ' The facet counts as fixed if any one corner is fixed, and the scan stops at the first
        ' such vertex.
        For vIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            If _allowMove(_facets(FacetIndex).VertexPoints(vIdx)) = False Then
                VertexFixed = True
                Exit For
            End If
        Next

        ' The facet itself and its edge neighbours are left out of the angle sum, because the
        ' collapse removes them. The Byte values only fill the dictionary slot.
        Dim excludeDict As New Dictionary(Of Integer, Byte)
        excludeDict.Add(FacetIndex, CType(9, Byte))

        For EIdx As Integer = 0 To _facets(FacetIndex).Edge.Length - 1
            For adjIdx As Integer = 0 To _edges(_facets(FacetIndex).Edge(EIdx)).AssocFeats.Count - 1
                Dim adjVal As Integer = _edges(_facets(FacetIndex).Edge(EIdx)).AssocFeats(adjIdx)
                ' A -1 in AssocFeats marks an edge with only one facet. The facet then returns the
                ' boundary cost at once, before any fixed-vertex offset is applied.
                If adjVal > -1 Then
                    If excludeDict.ContainsKey(adjVal) = False Then
                        excludeDict.Add(adjVal, CType(1, Byte))
                    End If
                Else
                    Return _zeroExcludeOffsets
                End If
            Next
        Next

        Dim ModifiedVerts As New Dictionary(Of Integer, Point3D)
        Dim VertsDict As New Dictionary(Of Integer, Byte)
        Dim angleChange As Double = 0

        ' A VertexIndex of -1 gives the centroid, and 0 to 2 give that corner's position.
        Dim setPoint As Point3D = CollapseToLocation(FacetIndex, VertexIndex)

        'Set the new vertex locations for the modified facet
        For FVIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1

            Dim FVal As Integer = _facets(FacetIndex).VertexPoints(FVIdx)
            ' All corners map to the same point. The duplicate check only matters for a facet that
            ' lists one vertex more than once.
            If ModifiedVerts.ContainsKey(FVal) = False Then
                ModifiedVerts.Add(FVal, setPoint)
            End If
        Next

        'Generate a list of impacted facets
        For FVIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            ' VertsDict stops a facet that touches two of the corners from being counted twice.
            Dim FVal As Integer = _facets(FacetIndex).VertexPoints(FVIdx)
            For adjIdx As Integer = 0 To _Verts(FVal).UsedBy.Count - 1
                Dim adjVal As Integer = CInt(_Verts(FVal).UsedBy(adjIdx))
                If VertsDict.ContainsKey(adjVal) = False AndAlso excludeDict.ContainsKey(adjVal) = False Then
                    angleChange += ChangeInAngle(adjVal, ModifiedVerts)
                    VertsDict.Add(adjVal, CType(1, Byte))
                End If
            Next
        Next

        ' The four branches differ only in skipping the ^ operator when an exponent is 1. Each one
        ' computes angleChange^_changePower * Area^_areaPower, plus the fixed offset when a corner
        ' is fixed.
        If _areaPower = 1 AndAlso _changePower = 1 Then
            If VertexFixed Then
                totCost = (angleChange) * _facets(FacetIndex).Area + _fixedVertOffset
            Else
                totCost = (angleChange) * _facets(FacetIndex).Area
            End If
        ElseIf _areaPower = 1 Then
            If VertexFixed Then
                totCost = angleChange ^ _changePower * _facets(FacetIndex).Area + _fixedVertOffset
            Else
                totCost = angleChange ^ _changePower * _facets(FacetIndex).Area
            End If
        ElseIf _changePower = 1 Then
            If VertexFixed Then
                totCost = angleChange * _facets(FacetIndex).Area ^ _areaPower + _fixedVertOffset
            Else
                totCost = angleChange * _facets(FacetIndex).Area ^ _areaPower
            End If
        Else
            If VertexFixed Then
                totCost = angleChange ^ _changePower * _facets(FacetIndex).Area ^ _areaPower + _fixedVertOffset
            Else
                totCost = angleChange ^ _changePower * _facets(FacetIndex).Area ^ _areaPower

            End If

        End If

        Return totCost
    End Function

    ''' <summary>
    ''' Costs a collapse by the total stored area that would disappear: the facet itself plus every
    ''' facet across its edges, with -1 entries skipped. Three edge neighbours of area 0.3, 0.3 and
    ''' 0.4 around a facet of area 0.5 give 1.5. A fixed vertex adds _fixedVertOffset. Areas here
    ''' are the doubled cross-product measure.
    ''' </summary>
    Private Function FacetAreaCost(ByVal FacetIndex As Integer) As Double
        Dim totCost As Double
        Dim VertexFixed As Boolean = False

        For vIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            If _allowMove(_facets(FacetIndex).VertexPoints(vIdx)) = False Then
                VertexFixed = True
                Exit For
            End If
        Next

        Dim excludeDict As New Dictionary(Of Integer, Byte)
        excludeDict.Add(FacetIndex, CType(9, Byte))

        For EIdx As Integer = 0 To _facets(FacetIndex).Edge.Length - 1
            For adjIdx As Integer = 0 To _edges(_facets(FacetIndex).Edge(EIdx)).AssocFeats.Count - 1
                Dim adjVal As Integer = _edges(_facets(FacetIndex).Edge(EIdx)).AssocFeats(adjIdx)
                If adjVal > -1 Then
                    If excludeDict.ContainsKey(adjVal) = False Then
                        excludeDict.Add(adjVal, CType(1, Byte))
                    End If
                Else
                    EIdx = EIdx
                End If
            Next
        Next

        ' excludeDict already holds the facet itself, so its own area is part of the sum.
        Dim sumArea As Double = 0

        For Each KeyVal As KeyValuePair(Of Integer, Byte) In excludeDict
            sumArea += _facets(KeyVal.Key).Area

        Next

        If VertexFixed Then
            totCost = sumArea + _fixedVertOffset
        Else
            totCost = sumArea
        End If

        Return totCost
    End Function

    ''' <summary>
    ''' Scores a collapse by the shape the surviving neighbours would have. For each facet sharing a
    ''' vertex but not an edge, it rebuilds the corners with the collapsed ones moved and takes the
    ''' largest angle around the centroid, which is 120 for an equilateral triangle. It then
    ''' averages the distance from 120. Normal turns past 0.5 degrees add large flip penalties, and
    ''' a fixed vertex adds _fixedVertOffset. Unlike FacetChangeCost, open edges get no special cost
    ''' here.
    ''' </summary>
    Private Function FacetQualityCost(ByVal FacetIndex As Integer, ByVal VertexIndex As Integer) As Double
        Dim totCost As Double
        Dim FuturenegArea As Boolean = False
        Dim VertexFixed As Boolean = False

        For vIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            If _allowMove(_facets(FacetIndex).VertexPoints(vIdx)) = False Then
                VertexFixed = True
                Exit For
            End If
        Next

        ' Edge neighbours vanish in the collapse, so they are left out of the shape measure.
        Dim excludeDict As New Dictionary(Of Integer, Byte)
        excludeDict.Add(FacetIndex, CType(9, Byte))

        For EIdx As Integer = 0 To _facets(FacetIndex).Edge.Length - 1
            For adjIdx As Integer = 0 To _edges(_facets(FacetIndex).Edge(EIdx)).AssocFeats.Count - 1
                Dim adjVal As Integer = _edges(_facets(FacetIndex).Edge(EIdx)).AssocFeats(adjIdx)
                If adjVal > -1 Then
                    If excludeDict.ContainsKey(adjVal) = False Then
                        excludeDict.Add(adjVal, CType(1, Byte))
                    End If
                Else
                    EIdx = EIdx
                End If
            Next
        Next

        Dim CtLocation As Point3D = CollapseToLocation(FacetIndex, VertexIndex)
        ' Maps each corner of the collapsing facet to the new point, so that the neighbour rebuild
        ' below can substitute it.
        Dim rplDict As New Dictionary(Of Integer, Point3D)
        For vIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            rplDict.Add(_facets(FacetIndex).VertexPoints(vIdx), CtLocation)
        Next

        Dim VertsDict As New Dictionary(Of Integer, Byte)

        For vidx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            For uidx As Integer = 0 To _Verts(_facets(FacetIndex).VertexPoints(vidx)).UsedBy.Count - 1
                Dim adjVal As Integer = CType(_Verts(_facets(FacetIndex).VertexPoints(vidx)).UsedBy(uidx), Integer)
                If excludeDict.ContainsKey(adjVal) = False AndAlso VertsDict.ContainsKey(adjVal) = False Then
                    VertsDict.Add(adjVal, CType(1, Byte))
                End If
            Next
        Next


        ' FlipPenalty accumulates across all affected neighbours and is added once, after the
        ' average.
        Dim angleList As New List(Of Double)
        Dim FlipPenalty As Double = 0

        For Each KeyVal As KeyValuePair(Of Integer, Byte) In VertsDict
            Dim vertList As New List(Of Point3D)
            For fIdx As Integer = 0 To _facets(KeyVal.Key).VertexPoints.Length - 1
                Dim tValPt As Point3D
                If rplDict.TryGetValue(_facets(KeyVal.Key).VertexPoints(fIdx), tValPt) Then
                    vertList.Add(tValPt)
                Else
                    vertList.Add(_Verts(_facets(KeyVal.Key).VertexPoints(fIdx)).Location)
                End If
            Next


            Dim nFacetNormal As Vector3D = GetFaceNormal(vertList)
            Dim maxAng As Double = FacetMaxInternalAngle(vertList)
            ' A neighbour whose new cross product is shorter than the tolerance becomes
            ' degenerate. The first such neighbour adds 10000 if its normal would also turn by
            ' more than 0.5 degrees, and it sets FuturenegArea. Every later degenerate neighbour
            ' then adds 10, whatever its direction.
            If nFacetNormal.Length < _zeroAreaTol Then
                If FuturenegArea Then
                    angleList.Add(maxAng)
                    FlipPenalty += 10

                Else
                    If Vector3D.AngleBetween(_facets(KeyVal.Key).Normal, nFacetNormal) > 0.5 Then
                        angleList.Add(maxAng)
                        FlipPenalty += 10000
                        FuturenegArea = True
                    Else
                        angleList.Add(maxAng)
                        FuturenegArea = True
                    End If
                End If
            Else
                ' For a healthy new shape, a turn over 0.5 degrees costs at least 10000 and grows
                ' with the angle. A turn of 0.7 degrees adds 10000, and a turn of 30 degrees adds
                ' 300000.
                Dim cAngle As Double = Vector3D.AngleBetween(_facets(KeyVal.Key).Normal, nFacetNormal)
                If cAngle > 0.5 Then
                    angleList.Add(maxAng)
                    FlipPenalty += Math.Max(1, cAngle) * 10000
                Else
                    angleList.Add(maxAng)
                End If
            End If
        Next

        ' Worked example: a right isosceles neighbour with corners (0,0,0), (1,0,0) and (0,1,0)
        ' has centroid angles of about 108.4, 143.1 and 108.4 degrees. It therefore contributes
        ' |143.1 - 120| = 23.1.
        Dim AngleDif As Double = 0
        For fidx As Integer = 0 To angleList.Count - 1
            AngleDif += Math.Abs(angleList(fidx) - 120)
        Next

        ' Every entry of VertsDict contributes exactly one angle, so this is the mean deviation
        ' over the affected neighbours.
        AngleDif = AngleDif / VertsDict.Count
        AngleDif += FlipPenalty

        If VertexFixed Then
            totCost = AngleDif + _fixedVertOffset
        Else
            totCost = AngleDif
        End If

        Return totCost
    End Function

    ''' <summary>
    ''' Sums, over the facet and its edge neighbours, how far each one's largest centroid angle is
    ''' from 180. That angle lies between 120 and 180, so each facet contributes between 0 and 60.
    ''' Equilateral facets give the full 60, and flatter facets give less, so thin regions score
    ''' lowest. A fixed vertex adds _fixedVertOffset.
    ''' </summary>
    Private Function FacetInvQualityCost(ByVal FacetIndex As Integer) As Double
        Dim totCost As Double
        Dim VertexFixed As Boolean = False

        For vIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            If _allowMove(_facets(FacetIndex).VertexPoints(vIdx)) = False Then
                VertexFixed = True
                Exit For
            End If
        Next

        Dim excludeDict As New Dictionary(Of Integer, Byte)
        excludeDict.Add(FacetIndex, CType(9, Byte))

        For EIdx As Integer = 0 To _facets(FacetIndex).Edge.Length - 1
            For adjIdx As Integer = 0 To _edges(_facets(FacetIndex).Edge(EIdx)).AssocFeats.Count - 1
                Dim adjVal As Integer = _edges(_facets(FacetIndex).Edge(EIdx)).AssocFeats(adjIdx)
                If adjVal > -1 Then
                    If excludeDict.ContainsKey(adjVal) = False Then
                        excludeDict.Add(adjVal, CType(1, Byte))
                    End If
                Else
                    EIdx = EIdx
                End If
            Next
        Next

        Dim angleList As New List(Of Double)

        For Each KeyVal As KeyValuePair(Of Integer, Byte) In excludeDict
            angleList.Add(FacetMaxInternalAngle(KeyVal.Key))
        Next

        Dim AngleDif As Double = 0
        For fidx As Integer = 0 To angleList.Count - 1
            AngleDif += Math.Abs(angleList(fidx) - 180)
        Next

        If VertexFixed Then
            totCost = AngleDif + _fixedVertOffset
        Else
            totCost = AngleDif
        End If

        Return totCost
    End Function

    ''' <summary>
    ''' Centroid of the facet's corners, by plain averaging. For example, (0,0,0), (3,0,0) and
    ''' (0,3,0) give (1,1,0).
    ''' </summary>
    Private Function CollapseToLocation(ByVal FacetIndex As Integer) As Point3D
        Dim tPt As New Point3D

        Dim idx As Integer
        Dim tSize As Integer

        With _facets(FacetIndex)
            tSize = .VertexPoints.Length
            For idx = 0 To tSize - 1
                tPt.X += _Verts(.VertexPoints(idx)).Location.X
                tPt.Y += _Verts(.VertexPoints(idx)).Location.Y
                tPt.Z += _Verts(.VertexPoints(idx)).Location.Z
            Next
        End With

        tPt.X /= tSize
        tPt.Y /= tSize
        tPt.Z /= tSize

        Return tPt
    End Function

    ''' <summary>
    ''' The same averaging over an explicit point list. It is used when some corners have already
    ''' been replaced by a collapse point.
    ''' </summary>
    Private Function CollapseToLocation(ByVal Vertices As List(Of Point3D)) As Point3D
        Dim tPt As New Point3D

        Dim idx As Integer
        Dim tSize As Integer = Vertices.Count
        For idx = 0 To tSize - 1
            tPt.X += Vertices(idx).X
            tPt.Y += Vertices(idx).Y
            tPt.Z += Vertices(idx).Z
        Next

        tPt.X /= tSize
        tPt.Y /= tSize
        tPt.Z /= tSize

        Return tPt
    End Function


    ''' <summary>
    ''' A negative VertexIndex selects the centroid, and 0 to 2 return a new Point3D at that
    ''' corner's position.
    ''' </summary>
    Private Function CollapseToLocation(ByVal FacetIndex As Integer, ByVal VertexIndex As Integer) As Point3D
        If VertexIndex < 0 Then
            Return CollapseToLocation(FacetIndex)
        Else
            With _Verts(_facets(FacetIndex).VertexPoints(VertexIndex)).Location
                Return New Point3D(.X, .Y, .Z)
            End With
        End If
    End Function

    ''' <summary>
    ''' Rotation in degrees of one facet's normal once the corners in ModifingDict are moved,
    ''' measured against the stored unit normal. A new shape below the area tolerance returns a flat
    ''' 1000. A turn beyond 90 degrees, meaning a fold, adds _angleFlipPenality: a stored (0,0,1)
    ''' against a new (0,0,-2) gives 180 + 1e8. ModifingDict is only read.
    ''' </summary>
    Private Function ChangeInAngle(ByVal FacetIndex As Integer, ByRef ModifingDict As Dictionary(Of Integer, Point3D)) As Double
        Dim vertList As New List(Of Point3D)
        For fIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            Dim tValPt As Point3D
            If ModifingDict.TryGetValue(_facets(FacetIndex).VertexPoints(fIdx), tValPt) Then
                vertList.Add(tValPt)
            Else
                vertList.Add(_Verts(_facets(FacetIndex).VertexPoints(fIdx)).Location)
            End If
        Next


        Dim nFacetNormal As Vector3D = GetFaceNormal(vertList)
        If nFacetNormal.Length < _zeroAreaTol Then
            Return 1000
        End If

        Dim dAngle As Double = Vector3D.AngleBetween(_facets(FacetIndex).Normal, nFacetNormal)
        If dAngle > 90 Then
            dAngle += _angleFlipPenality
        End If
        Return dAngle
    End Function


    ''' <summary>
    ''' Stores the raw cross-product length, with no rounding and no tolerance check. The normal is
    ''' not touched.
    ''' </summary>
    Private Sub CalcFacetArea(ByVal FacetIndex As Integer)
        _facets(FacetIndex).Area = GetFacetArea(FacetIndex)
    End Sub

    Private Sub CalcFacetArea(ByVal Facets() As Integer)
        For fIdx As Integer = 0 To Facets.Length - 1
            CalcFacetArea(Facets(fIdx))
        Next
    End Sub

    Private Sub CalcFacetArea(ByVal Facets As List(Of Integer))
        For fIdx As Integer = 0 To Facets.Count - 1
            CalcFacetArea(Facets(fIdx))
        Next
    End Sub

    ''' <summary>
    ''' The length of (P1-P0) x (P2-P0) is twice the triangle's area. For (0,0,0), (1,0,0) and
    ''' (0,1,0) it is 1, while the area is 0.5. All areas and tolerances in this class use this
    ''' doubled measure.
    ''' </summary>
    Private Function GetFacetArea(ByVal FacetIndex As Integer) As Double

        Return GetFaceNormal(FacetIndex).Length
    End Function


    ''' <summary>
    ''' Returns False and leaves the stored normal and area untouched when the new cross product is
    ''' shorter than _zeroAreaTol. Otherwise it stores the rounded length as Area and the unit
    ''' normal as Normal.
    ''' </summary>
    Private Function CalcFacetNormalAndArea(ByVal FacetIndex As Integer, ByVal CollapseFacet As Integer, ByVal Neighbors As Dictionary(Of Integer, Byte)) As Boolean

        Dim newNormal As Vector3D = GetFaceNormal(FacetIndex)
        If newNormal.Length < _zeroAreaTol Then
            Return False
        Else
            ' Area is taken from the local, unnormalised vector. Vector3D is a structure, so
            ' normalising the stored copy does not change the local one.
            _facets(FacetIndex).Normal = newNormal
            _facets(FacetIndex).Area = Math.Round(newNormal.Length, _roundDigs)
            _facets(FacetIndex).Normal.Normalize()
        End If
        Return True
    End Function

    Private Sub CalcFacetNormalAndArea(ByVal Facets() As Integer, ByVal CollapsedFacet As Integer, ByVal Neighbors As Dictionary(Of Integer, Byte))
        For fIdx As Integer = 0 To Facets.Length - 1
            CalcFacetNormalAndArea(Facets(fIdx), CollapsedFacet, Neighbors)
        Next
    End Sub

    ''' <summary>
    ''' Full pass used by UpdateData. Zero-area facets are only skipped here, not split, because
    ''' there is no collapse to repair around.
    ''' </summary>
    Private Sub CalcFacetNormalAndArea()
        For fIdx As Integer = 0 To _facets.Length - 1
            CalcFacetNormalAndArea(fIdx, -1, Nothing)
        Next
    End Sub


    ''' <summary>
    ''' Recomputes normals for the facets touched by a collapse. Every facet that turned zero area
    ''' is passed, together with the collapse context, to SplitZeroAreaFacets for topological
    ''' repair.
    ''' </summary>
    Private Sub CalcFacetNormalAndArea(ByVal Facets As List(Of Integer), ByVal NeighborFacets As Dictionary(Of Integer, Byte), ByVal CollapsedFacet As Integer)
        Dim zeroFacets As New List(Of Integer)
        For fIdx As Integer = 0 To Facets.Count - 1
            If CalcFacetNormalAndArea(Facets(fIdx), CollapsedFacet, NeighborFacets) = False Then
                zeroFacets.Add(Facets(fIdx))
            End If
        Next

        If zeroFacets.Count > 0 Then

            SplitZeroAreaFacets(zeroFacets, CollapsedFacet, NeighborFacets)
        End If

    End Sub


    ''' <summary>
    ''' Uses only the first three corners. The order of VertexPoints fixes which way the normal
    ''' points.
    ''' </summary>
    Private Function GetFaceNormal(ByVal FacetIndex As Integer) As Vector3D
        Dim v0 As Vector3D = Point3D.Subtract(_Verts(_facets(FacetIndex).VertexPoints(1)).Location, _Verts(_facets(FacetIndex).VertexPoints(0)).Location)
        Dim v1 As Vector3D = Point3D.Subtract(_Verts(_facets(FacetIndex).VertexPoints(2)).Location, _Verts(_facets(FacetIndex).VertexPoints(0)).Location)

        Dim vertNormal As Vector3D = Vector3D.CrossProduct(v0, v1) 'ncross


        Return vertNormal
    End Function

    Private Function GetFaceNormal(ByVal Vertices As List(Of Point3D)) As Vector3D
        Dim v0 As Vector3D = Point3D.Subtract(Vertices(1), Vertices(0))
        Dim v1 As Vector3D = Point3D.Subtract(Vertices(2), Vertices(0))

        Dim vertNormal As Vector3D = Vector3D.CrossProduct(v0, v1) 'ncross


        Return vertNormal
    End Function

    Private Function GetFaceNormal(ByVal Vertices() As Point3D) As Vector3D
        Dim v0 As Vector3D = Point3D.Subtract(Vertices(1), Vertices(0))
        Dim v1 As Vector3D = Point3D.Subtract(Vertices(2), Vertices(0))

        Dim vertNormal As Vector3D = Vector3D.CrossProduct(v0, v1) 'ncross


        Return vertNormal
    End Function


    ''' <summary>
    ''' Largest of the three angles between the vectors from the centroid to each corner. The
    ''' centroid lies inside the triangle, so the three angles sum to 360 and the third is derived
    ''' from the first two. Each angle is below 180, and the largest is at least 120, exactly 120
    ''' for an equilateral triangle.
    ''' </summary>
    Private Function FacetMaxInternalAngle(ByVal FacetIndex As Integer) As Double
        Dim tocenter As Point3D = CollapseToLocation(FacetIndex)
        Dim AngList(2) As Double

        With _facets(FacetIndex)
            Dim v0 As Vector3D = Point3D.Subtract(_Verts(.VertexPoints(0)).Location, tocenter)
            Dim v1 As Vector3D = Point3D.Subtract(_Verts(.VertexPoints(1)).Location, tocenter)
            Dim v2 As Vector3D = Point3D.Subtract(_Verts(.VertexPoints(2)).Location, tocenter)

            AngList(0) = Vector3D.AngleBetween(v0, v1)
            AngList(1) = Vector3D.AngleBetween(v1, v2)
            AngList(2) = 360 - AngList(0) - AngList(1)


        End With

        If AngList(0) > AngList(1) AndAlso AngList(0) > AngList(2) Then
            Return AngList(0)

        ElseIf AngList(1) > AngList(0) AndAlso AngList(1) > AngList(2) Then
            Return AngList(1)

        Else
            Return AngList(2)
        End If
    End Function

    ''' <summary>
    ''' List-based version of the same measure, used when some corners have been substituted. It
    ''' relies on the same 360-degree sum.
    ''' </summary>
    Private Function FacetMaxInternalAngle(ByVal Vertices As List(Of Point3D)) As Double
        Dim tocenter As Point3D = CollapseToLocation(Vertices)
        Dim AngList(2) As Double

        Dim v0 As Vector3D = Point3D.Subtract(Vertices(0), tocenter)
        Dim v1 As Vector3D = Point3D.Subtract(Vertices(1), tocenter)
        Dim v2 As Vector3D = Point3D.Subtract(Vertices(2), tocenter)

        AngList(0) = Vector3D.AngleBetween(v0, v1)
        AngList(1) = Vector3D.AngleBetween(v1, v2)
        AngList(2) = 360 - AngList(0) - AngList(1)

        If AngList(0) > AngList(1) AndAlso AngList(0) > AngList(2) Then
            Return AngList(0)

        ElseIf AngList(1) > AngList(0) AndAlso AngList(1) > AngList(2) Then
            Return AngList(1)

        Else
            Return AngList(2)
        End If
    End Function


    ''' <summary>
    ''' Lists every facet sharing at least one vertex with the given one, each once, in first-seen
    ''' order. The facet itself is included because it appears in its own vertices' UsedBy lists.
    ''' CollapseFacet relies on this when it removes this list's old costs from _rank.
    ''' </summary>
    Private Function GetFacetNeighbors(ByVal FacetIndex As Integer) As List(Of Integer)
        Dim adjList As New List(Of Integer)
        Dim adjDict As New Dictionary(Of Integer, Byte)

        With _facets(FacetIndex)
            For vIdx As Integer = 0 To .VertexPoints.Length - 1
                With _Verts(.VertexPoints(vIdx))
                    For uIdx As Integer = 0 To .UsedBy.Count - 1
                        Dim adjVal As Integer = CType(.UsedBy(uIdx), Integer)
                        If adjDict.ContainsKey(adjVal) = False Then
                            adjList.Add(adjVal)
                            adjDict.Add(adjVal, CType(1, Byte))
                        End If
                    Next
                End With
            Next
        End With

        Return adjList

    End Function

    ''' <summary>
    ''' Returns the facets across the given facet's edges, without -1 entries and without the facet
    ''' itself. When every edge has two facets this gives up to three neighbours.
    ''' </summary>
    Private Function GetFacetEdgeShare(ByVal FacetIndex As Integer) As Dictionary(Of Integer, Byte)
        Dim adjDict As New Dictionary(Of Integer, Byte)

        With _facets(FacetIndex)
            For vIdx As Integer = 0 To .Edge.Length - 1
                With _edges(.Edge(vIdx))
                    For uIdx As Integer = 0 To .AssocFeats.Count - 1
                        Dim adjVal As Integer = .AssocFeats(uIdx)
                        If adjVal > -1 Then

                            If adjDict.ContainsKey(adjVal) = False Then
                                adjDict.Add(adjVal, CType(1, Byte))
                            End If
                        Else
                            vIdx = vIdx
                        End If
                    Next
                End With
            Next
        End With

        adjDict.Remove(FacetIndex)

        Return adjDict

    End Function

    ''' <summary>
    ''' Vertex neighbours minus edge neighbours and minus the facet itself. These facets survive a
    ''' collapse but have corners moved, so they need new normals and costs.
    ''' </summary>
    Private Function GetNeighborsExcldingEdgeShare(ByVal FacetIndex As Integer, ByVal Neighbors As List(Of Integer), ByVal EdgeShare As Dictionary(Of Integer, Byte)) As List(Of Integer)
        Dim reduNeigbors As New List(Of Integer)
        For nIdx As Integer = 0 To Neighbors.Count - 1
            If EdgeShare.ContainsKey(Neighbors(nIdx)) = False AndAlso Neighbors(nIdx) <> FacetIndex Then
                reduNeigbors.Add(Neighbors(nIdx))
            End If
        Next

        Return reduNeigbors
    End Function

    ''' <summary>
    ''' Maps every distinct corner to corner 0, including corner 0 to itself. Count is therefore the
    ''' number of distinct corners, and CollapseFacet only proceeds when it is 3.
    ''' </summary>
    Private Function GenerateVertexReplacementDictionary(ByVal FacetIndex As Integer) As Dictionary(Of Integer, Integer)
        Dim replDict As New Dictionary(Of Integer, Integer)
        replDict.Add(_facets(FacetIndex).VertexPoints(0), _facets(FacetIndex).VertexPoints(0))
        For vIdx As Integer = 1 To _facets(FacetIndex).VertexPoints.Length - 1
            If replDict.ContainsKey(_facets(FacetIndex).VertexPoints(vIdx)) = False Then
                replDict.Add(_facets(FacetIndex).VertexPoints(vIdx), _facets(FacetIndex).VertexPoints(0))
            End If
        Next
        Return replDict
    End Function

    ''' <summary>
    ''' Reads each Tag as a Double. A Tag of Nothing converts to 0.
    ''' </summary>
    Private Function GetCurrentFacetCosts(ByVal FacetList As List(Of Integer)) As List(Of Double)
        Dim RankValues As New List(Of Double)
        For idx As Integer = 0 To FacetList.Count - 1
            RankValues.Add(CType(_facets(FacetList(idx)).Tag, Double))
        Next
        Return RankValues
    End Function

    ''' <summary>
    ''' Renumbers corners in the listed facets. Any vertex renamed to a different index is flagged
    ''' unused, so corner 0, which maps to itself, stays in use.
    ''' </summary>
    Private Sub UpdateVertexReferencesInFacets(ByVal FacetList As List(Of Integer), ByVal ReplacementDictionary As Dictionary(Of Integer, Integer))
        For fidx As Integer = 0 To FacetList.Count - 1
            For vidx As Integer = 0 To _facets(FacetList(fidx)).VertexPoints.Length - 1
                Dim vValue As Integer = _facets(FacetList(fidx)).VertexPoints(vidx)
                If ReplacementDictionary.ContainsKey(vValue) Then
                    _facets(FacetList(fidx)).VertexPoints(vidx) = ReplacementDictionary(vValue)
                    If ReplacementDictionary(vValue) <> vValue Then
                        _Verts(vValue).VertUsed = False
                    End If
                End If
            Next vidx
        Next fidx
    End Sub

    ''' <summary>
    ''' Renames the endpoints of every edge touching the facet's three corners. UsedEdges stops an
    ''' edge shared by two corners from being processed twice. Afterwards the collapsed facet's own
    ''' edges have equal endpoints, and EdgeReplacements uses that to spot the degenerate edge in
    ''' each neighbour.
    ''' </summary>
    Private Sub UpdateVertexReferencesInEdges(ByVal FacetIndex As Integer, ByVal ReplacementDictionary As Dictionary(Of Integer, Integer))
        Dim UsedEdges As New Dictionary(Of Integer, Byte)

        With _facets(FacetIndex)

            For vidx As Integer = 0 To .VertexPoints.Length - 1
                With _Verts(.VertexPoints(vidx))
                    For uidx As Integer = 0 To .UsedByEdge.Count - 1
                        Dim eVal As Integer = .UsedByEdge(uidx)
                        If UsedEdges.ContainsKey(eVal) = False Then
                            For vtidx As Integer = 0 To 1
                                Dim VertVal As Integer = _edges(eVal).P(vtidx)
                                Dim ReplacementVal As Integer
                                If ReplacementDictionary.TryGetValue(VertVal, ReplacementVal) Then
                                    _edges(eVal).P(vtidx) = ReplacementVal
                                End If
                            Next
                            UsedEdges.Add(eVal, CType(1, Byte))
                        End If
                    Next
                End With
            Next

        End With
    End Sub

    ''' <summary>
    ''' In each of the given facets, swaps any edge index found as a key in Replacements for its
    ''' value.
    ''' </summary>
    Private Sub UpdateEdgeReferencesInFacets(ByVal AssociatedFacets As List(Of Integer), ByVal Replacements As Dictionary(Of Integer, Integer))
        For fidx As Integer = 0 To AssociatedFacets.Count - 1
            With _facets(AssociatedFacets(fidx))
                For eidx As Integer = 0 To .Edge.Length - 1
                    Dim tValue As Integer = .Edge(eidx)
                    Dim ReplVal As Integer
                    If Replacements.TryGetValue(tValue, ReplVal) Then
                        .Edge(eidx) = ReplVal
                    End If
                Next
            End With
        Next fidx
    End Sub

    ''' <summary>
    ''' Rebuilds corner 0's UsedByEdge as the union of the three corners' edges, minus the collapsed
    ''' facet's edges and the edges being replaced. The other corners' lists are left unchanged,
    ''' because those vertices are being retired.
    ''' </summary>
    Private Sub UpdateEdgeReferencesInVerts(ByVal FacetIndex As Integer, ByVal ReplEdges As Dictionary(Of Integer, Integer))
        Dim repDict As New Dictionary(Of Integer, Byte)
        Dim facDict As New Dictionary(Of Integer, Byte)

        For Each KeyVal As KeyValuePair(Of Integer, Integer) In ReplEdges
            repDict.Add(KeyVal.Key, CType(1, Byte))
        Next

        For eIdx As Integer = 0 To _facets(FacetIndex).Edge.Length - 1
            facDict.Add(_facets(FacetIndex).Edge(eIdx), CType(0, Byte))
        Next

        Dim eFinalList As New List(Of Integer)

        For vIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            With _Verts(_facets(FacetIndex).VertexPoints(vIdx))
                For eIdx As Integer = 0 To .UsedByEdge.Count - 1
                    Dim eValue As Integer = .UsedByEdge(eIdx)
                    If repDict.ContainsKey(eValue) = False AndAlso facDict.ContainsKey(eValue) = False Then
                        eFinalList.Add(eValue)
                        facDict.Add(eValue, CType(1, Byte))
                    End If
                Next
            End With
        Next

        ' Assigning a new list changes only corner 0's entry.
        _Verts(_facets(FacetIndex).VertexPoints(0)).UsedByEdge = New List(Of Integer)(eFinalList)

    End Sub

    ''' <summary>
    ''' In a neighbour across an edge of the collapsed facet, the edge whose endpoints are now equal
    ''' is degenerate, and the other two edges join the same pair of vertices. One of those two is
    ''' therefore recorded as replaced by the other. If either edge is already in the maps, the
    ''' direction is chosen to extend the existing chain. Dictionary.Add throws on a repeated key,
    ''' which sends CollapseFacet to its rollback.
    ''' </summary>
    Private Sub EdgeReplacements(ByVal FacetIndex As Integer, ByRef Replacements As Dictionary(Of Integer, Integer), ByRef InverseReplacements As Dictionary(Of Integer, Integer))
        With _facets(FacetIndex)
            ' Edge 0 is degenerate, so edge 2 maps onto edge 1, unless an existing chain forces
            ' the other direction.
            If _edges(.Edge(0)).P(0) = _edges(.Edge(0)).P(1) Then
                Dim ReplaceVal As Integer = .Edge(1)
                Dim KeyVal As Integer = .Edge(2)

                If Replacements.ContainsKey(ReplaceVal) OrElse InverseReplacements.ContainsKey(ReplaceVal) Then
                    If Replacements.ContainsKey(ReplaceVal) Then
                        Replacements.Add(KeyVal, ReplaceVal)
                        InverseReplacements.Add(ReplaceVal, KeyVal)
                    Else


                        Replacements.Add(ReplaceVal, KeyVal)
                        InverseReplacements.Add(KeyVal, ReplaceVal)
                    End If
                ElseIf Replacements.ContainsKey(KeyVal) OrElse InverseReplacements.ContainsKey(KeyVal) Then
                    If Replacements.ContainsKey(KeyVal) Then
                        Replacements.Add(ReplaceVal, KeyVal)
                        InverseReplacements.Add(KeyVal, ReplaceVal)
                    Else
                        Replacements.Add(KeyVal, ReplaceVal)
                        InverseReplacements.Add(ReplaceVal, KeyVal)

                    End If
                Else
                    Replacements.Add(KeyVal, ReplaceVal)
                    InverseReplacements.Add(ReplaceVal, KeyVal)
                End If
            ElseIf _edges(.Edge(1)).P(0) = _edges(.Edge(1)).P(1) Then

                ' Edge 1 is degenerate, so edge 2 maps onto edge 0, subject to the same chain
                ' rule.
                Dim ReplaceVal As Integer = .Edge(0)
                Dim keyVal As Integer = .Edge(2)

                If Replacements.ContainsKey(ReplaceVal) OrElse InverseReplacements.ContainsKey(ReplaceVal) Then
                    If Replacements.ContainsKey(ReplaceVal) Then
                        Replacements.Add(keyVal, ReplaceVal)
                        InverseReplacements.Add(ReplaceVal, keyVal)
                    Else
                        Replacements.Add(ReplaceVal, keyVal)
                        InverseReplacements.Add(keyVal, ReplaceVal)
                    End If
                ElseIf Replacements.ContainsKey(keyVal) OrElse InverseReplacements.ContainsKey(keyVal) Then
                    If Replacements.ContainsKey(keyVal) Then
                        Replacements.Add(ReplaceVal, keyVal)
                        InverseReplacements.Add(keyVal, ReplaceVal)
                    Else
                        Replacements.Add(keyVal, ReplaceVal)
                        InverseReplacements.Add(ReplaceVal, keyVal)

                    End If
                Else
                    Replacements.Add(keyVal, ReplaceVal)
                    InverseReplacements.Add(ReplaceVal, keyVal)
                End If

            ElseIf _edges(.Edge(2)).P(0) = _edges(.Edge(2)).P(1) Then

                ' Edge 2 is degenerate, so edge 1 maps onto edge 0, subject to the same chain
                ' rule.
                Dim ReplaceVal As Integer = .Edge(0)
                Dim blendVal As Integer = .Edge(1)

                If Replacements.ContainsKey(ReplaceVal) OrElse InverseReplacements.ContainsKey(ReplaceVal) Then
                    If Replacements.ContainsKey(ReplaceVal) Then
                        Replacements.Add(blendVal, ReplaceVal)
                        InverseReplacements.Add(ReplaceVal, blendVal)
                    Else
                        Replacements.Add(ReplaceVal, blendVal)
                        InverseReplacements.Add(blendVal, ReplaceVal)
                    End If
                ElseIf Replacements.ContainsKey(blendVal) OrElse InverseReplacements.ContainsKey(blendVal) Then
                    If Replacements.ContainsKey(blendVal) Then
                        Replacements.Add(ReplaceVal, blendVal)
                        InverseReplacements.Add(blendVal, ReplaceVal)
                    Else
                        Replacements.Add(blendVal, ReplaceVal)
                        InverseReplacements.Add(ReplaceVal, blendVal)
                    End If
                Else
                    Replacements.Add(blendVal, ReplaceVal)
                    InverseReplacements.Add(ReplaceVal, blendVal)
                End If

            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds the edge replacement map for a collapse and rewrites AssocFeats of the surviving
    ''' edges. Chains from EdgeReplacements are flattened by two composition passes, so a chain of
    ''' up to four links points straight at its end. An edge that ends up as the target of two
    ''' chains is flagged, and its endpoint off the collapsed facet goes into TetraCollapses.
    ''' Returns Nothing when a surviving edge would keep fewer than two facets.
    ''' </summary>
    Private Function UpdateFacetReferencesInEdges(ByVal FacetIndex As Integer, ByVal Neighbors As Dictionary(Of Integer, Byte), ByRef TetraCollapses As List(Of Integer)) As Dictionary(Of Integer, Integer)

        Dim newDictionary As New Dictionary(Of Integer, Integer)
        Dim replDict As New Dictionary(Of Integer, Integer)
        Dim invRepDict As New Dictionary(Of Integer, Integer)
        ' Ends up holding the last intermediate edge met while flattening, or -1 if there was
        ' none.
        Dim tetRepVal As Integer = -1


        For Each KeyVal As KeyValuePair(Of Integer, Byte) In Neighbors
            EdgeReplacements(KeyVal.Key, replDict, invRepDict)
        Next

        Dim nDictionar As New Dictionary(Of Integer, Integer)

        ' Example: enumerating {a to b, b to c} gives {a to c, b to c} after this pass, with
        ' tetRepVal set to the middle edge b.
        For Each KVal1 As KeyValuePair(Of Integer, Integer) In replDict
            If replDict.ContainsKey(KVal1.Value) Then
                nDictionar.Add(KVal1.Key, replDict(KVal1.Value))
                tetRepVal = KVal1.Value
            Else
                nDictionar.Add(KVal1.Key, KVal1.Value)
            End If
        Next

        For Each KeyVal As KeyValuePair(Of Integer, Integer) In nDictionar
            If nDictionar.ContainsKey(KeyVal.Value) Then
                newDictionary.Add(KeyVal.Key, nDictionar(KeyVal.Value))
                tetRepVal = KeyVal.Value
            Else
                newDictionary.Add(KeyVal.Key, KeyVal.Value)
            End If
        Next

        Dim testCollapses As New List(Of Integer)
        Dim testDict As New Dictionary(Of Integer, Byte)

        ' Continuing the example, c is met as a value twice, so c is added to testCollapses.
        For Each KVal As KeyValuePair(Of Integer, Integer) In newDictionary
            If testDict.ContainsKey(KVal.Key) AndAlso testCollapses.Contains(KVal.Key) = False Then
                testCollapses.Add(KVal.Key)
            End If
            If testDict.ContainsKey(KVal.Value) AndAlso testCollapses.Contains(KVal.Value) = False Then
                testCollapses.Add(KVal.Value)
            End If
            If testDict.ContainsKey(KVal.Key) = False Then
                testDict.Add(KVal.Key, CType(1, Byte))
            End If
            If testDict.ContainsKey(KVal.Value) = False Then
                testDict.Add(KVal.Value, CType(1, Byte))
            End If
        Next

        If testCollapses.Count > 0 Then
            Dim feasDict As New Dictionary(Of Integer, Byte)
            ' The collapsed facet's original corners are used to decide which endpoint of each
            ' flagged edge lies off the facet.
            For vidx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
                feasDict.Add(_facets(FacetIndex).VertexPoints(vidx), CType(1, Byte))
            Next
            For cidx As Integer = 0 To testCollapses.Count - 1
                If feasDict.ContainsKey(_edges(testCollapses(cidx)).P(0)) = False Then
                    TetraCollapses.Add(_edges(testCollapses(cidx)).P(0))
                ElseIf feasDict.ContainsKey(_edges(testCollapses(cidx)).P(1)) = False Then
                    TetraCollapses.Add(_edges(testCollapses(cidx)).P(1))
                End If
            Next

        End If

        For Each KeyVal As KeyValuePair(Of Integer, Integer) In newDictionary
            ' The middle edge of a flattened chain is left with no facets, recorded as two -1
            ' entries.
            If KeyVal.Key = tetRepVal Then
                _edges(KeyVal.Key).AssocFeats = New List(Of Integer)
                _edges(KeyVal.Key).AssocFeats.Add(-1)
                _edges(KeyVal.Key).AssocFeats.Add(-1)

            Else
                ' The surviving edge inherits the facets of both merged edges, except the facets
                ' being removed. With two interior edges this leaves exactly the two outer facets.
                Dim indexList As New List(Of Integer)
                For aFeat As Integer = 0 To _edges(KeyVal.Key).AssocFeats.Count - 1

                    Dim faceVal As Integer = _edges(KeyVal.Key).AssocFeats(aFeat)
                    If faceVal > -1 Then

                        If Neighbors.ContainsKey(faceVal) = False Then
                            indexList.Add(faceVal)
                        End If
                    Else
                        aFeat = aFeat
                    End If
                Next aFeat

                For aFeat As Integer = 0 To _edges(KeyVal.Value).AssocFeats.Count - 1
                    Dim faceVal As Integer = _edges(KeyVal.Value).AssocFeats(aFeat)
                    If faceVal > -1 Then
                        If Neighbors.ContainsKey(faceVal) = False Then
                            indexList.Add(faceVal)
                        End If
                    Else
                        aFeat = aFeat
                    End If
                Next aFeat

                ' Fewer than two outer facets would leave the merged edge open, so the collapse is
                ' refused.
                If indexList.Count < 2 Then

                    Return Nothing

                Else
                    _edges(KeyVal.Value).AssocFeats = New List(Of Integer)(New Integer() {indexList(0), indexList(1)})
                End If

            End If
        Next

        Return newDictionary

    End Function

    ''' <summary>
    ''' Rebuilds corner 0's UsedBy as the union of the facets around all three corners, minus the
    ''' collapsed facet and the edge neighbours being removed.
    ''' </summary>
    Private Sub UpdateFacetReferencesInVerts(ByVal FacetIndex As Integer, ByVal Neighbors As Dictionary(Of Integer, Byte), ByVal TetraCollapse As List(Of Integer))
        Dim newList As New List(Of Integer)
        Dim Feasibles As New Dictionary(Of Integer, Byte)
        Feasibles.Add(FacetIndex, CType(0, Byte))
        For vidx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            With _Verts(_facets(FacetIndex).VertexPoints(vidx))
                For uidx As Integer = 0 To .UsedBy.Count - 1
                    Dim adjVal As Integer = CType(.UsedBy(uidx), Integer)
                    If Neighbors.ContainsKey(adjVal) = False AndAlso Feasibles.ContainsKey(adjVal) = False Then
                        newList.Add(adjVal)
                        Feasibles.Add(adjVal, CType(1, Byte))
                    End If
                Next
            End With
        Next
        _Verts(_facets(FacetIndex).VertexPoints(0)).UsedBy = New ArrayList(newList)

    End Sub


    ''' <summary>
    ''' After renaming, each edge neighbour repeats one vertex index. Its remaining vertex stays in
    ''' use but must drop the removed neighbour facets and the replaced edges. For example, a
    ''' neighbour left with corners {7, 7, 12} puts vertex 12 into dropVerts.
    ''' </summary>
    Private Sub UpdateExternalVertices(ByVal FacetIndex As Integer, ByVal Neighbors As Dictionary(Of Integer, Byte), ByVal Replacements As Dictionary(Of Integer, Integer))
        Dim dropVerts As New List(Of Integer)
        For Each KeyVal As KeyValuePair(Of Integer, Byte) In Neighbors
            With _facets(KeyVal.Key)
                If .VertexPoints(0) = .VertexPoints(1) Then
                    dropVerts.Add(.VertexPoints(2))

                ElseIf .VertexPoints(0) = .VertexPoints(2) Then
                    dropVerts.Add(.VertexPoints(1))

                ElseIf .VertexPoints(1) = .VertexPoints(2) Then
                    dropVerts.Add(.VertexPoints(0))
                End If
            End With
        Next

        For vidx As Integer = 0 To dropVerts.Count - 1
            Dim nValList As New List(Of Integer)
            Dim NewListEdgeList As New List(Of Integer)

            With _Verts(dropVerts(vidx))
                For uidx As Integer = 0 To .UsedBy.Count - 1
                    Dim cVal As Integer = CType(.UsedBy(uidx), Integer)
                    If Neighbors.ContainsKey(cVal) = False Then
                        nValList.Add(cVal)
                    End If

                Next uidx

                For uidx As Integer = 0 To .UsedByEdge.Count - 1
                    Dim cVal As Integer = .UsedByEdge(uidx)
                    If Replacements.ContainsKey(cVal) = False Then
                        NewListEdgeList.Add(cVal)
                    End If

                Next
            End With


            _Verts(dropVerts(vidx)).UsedBy = New ArrayList(nValList)
            _Verts(dropVerts(vidx)).UsedByEdge = New List(Of Integer)(NewListEdgeList)
        Next

    End Sub

    ''' <summary>
    ''' Handles the vertices that UpdateFacetReferencesInEdges placed in TetraCollapses. Each one is
    ''' merged into the collapse target, and its facets join Neighbors so they are flagged removed
    ''' with the rest. An outer edge pair around it is recorded as a replacement, and the surviving
    ''' vertices drop references to the removed facets and edges. Neighbors, UpdatedFacets and
    ''' EdgeReplacementDictionary are all changed for the caller.
    ''' </summary>
    Private Sub UpdateTetraCollapseItems(ByVal FacetIndex As Integer, ByVal TetraVerts As List(Of Integer), ByRef EdgeReplacementDictionary As Dictionary(Of Integer, Integer), ByRef Neighbors As Dictionary(Of Integer, Byte), ByRef UpdatedFacets As List(Of Integer), ByVal VertexReplacements As Dictionary(Of Integer, Integer))
        ' Extends the collapse's vertex map so that the flagged vertices are also renamed to the
        ' collapse target.
        Dim fullVertReplyacementDictionary As New Dictionary(Of Integer, Integer)(VertexReplacements)

        Dim edgeRev As New Dictionary(Of Integer, Integer)
        Dim replVert As Integer
        ' The target is the value of the first entry enumerated. Every entry in VertexReplacements
        ' has the same value, corner 0 of the collapsed facet.
        For Each Kval As KeyValuePair(Of Integer, Integer) In VertexReplacements
            replVert = Kval.Value
            Exit For
        Next
        For vidx As Integer = 0 To TetraVerts.Count - 1
            If fullVertReplyacementDictionary.ContainsKey(TetraVerts(vidx)) = False Then
                fullVertReplyacementDictionary.Add(TetraVerts(vidx), replVert)
            End If
        Next

        For vidx As Integer = 0 To TetraVerts.Count - 1
            Dim edgeList As New List(Of Integer)
            Dim edgeDictionary As New Dictionary(Of Integer, Byte)

            ' Edges of the collapsed facet and edges at the flagged vertex are excluded. This
            ' leaves the outer edges of the facets around that vertex, and edgeList(0) and
            ' edgeList(1) are then merged as a replacement.
            For eIdx As Integer = 0 To _facets(FacetIndex).Edge.Length - 1
                edgeDictionary.Add(_facets(FacetIndex).Edge(eIdx), CType(1, Byte))
            Next

            For eIdx As Integer = 0 To _Verts(TetraVerts(vidx)).UsedByEdge.Count - 1
                If edgeDictionary.ContainsKey(_Verts(TetraVerts(vidx)).UsedByEdge(eIdx)) = False Then
                    edgeDictionary.Add(_Verts(TetraVerts(vidx)).UsedByEdge(eIdx), CType(4, Byte))
                End If
            Next

            For fIdx As Integer = 0 To _Verts(TetraVerts(vidx)).UsedBy.Count - 1
                Dim facVal As Integer = CType(_Verts(TetraVerts(vidx)).UsedBy(fIdx), Integer)
                For vcCount As Integer = 0 To _facets(facVal).Edge.Length - 1
                    If edgeDictionary.ContainsKey(_facets(facVal).Edge(vcCount)) = False Then
                        edgeList.Add(_facets(facVal).Edge(vcCount))
                    End If
                Next vcCount
            Next

            ' Only the first replacement keyed by one of this vertex's edges is dropped.
            For eRol As Integer = 0 To _Verts(TetraVerts(vidx)).UsedByEdge.Count - 1
                If EdgeReplacementDictionary.ContainsKey(_Verts(TetraVerts(vidx)).UsedByEdge(eRol)) Then

                    EdgeReplacementDictionary.Remove(_Verts(TetraVerts(vidx)).UsedByEdge(eRol))
                    Exit For
                End If
            Next eRol

            If EdgeReplacementDictionary.ContainsKey(edgeList(0)) = False Then
                EdgeReplacementDictionary.Add(edgeList(0), edgeList(1))
                If edgeRev.ContainsKey(edgeList(0)) = False Then
                    edgeRev.Add(edgeList(0), edgeList(1))

                End If
            Else
                If EdgeReplacementDictionary.ContainsKey(edgeList(1)) = False Then
                    EdgeReplacementDictionary.Add(edgeList(1), edgeList(0))
                    If edgeRev.ContainsKey(edgeList(1)) = False Then
                        edgeRev.Add(edgeList(1), edgeList(0))
                    End If

                End If
            End If

            ' Facets around the flagged vertex join Neighbors, so UpdateUseMarker later flags them
            ' unused and lowers _curSize once for each.
            For fidx As Integer = 0 To _Verts(TetraVerts(vidx)).UsedBy.Count - 1
                Dim nOut As Integer = CType(_Verts(TetraVerts(vidx)).UsedBy(fidx), Integer)
                If Neighbors.ContainsKey(nOut) = False Then
                    Neighbors.Add(nOut, CType(9, Byte))
                End If
            Next fidx

            _Verts(TetraVerts(vidx)).VertUsed = False

        Next vidx

        ' UpdatedFacets is replaced through ByRef, so the caller stops recosting facets that are
        ' now being removed.
        Dim updList As New List(Of Integer)
        For uCount As Integer = 0 To UpdatedFacets.Count - 1
            If Neighbors.ContainsKey(UpdatedFacets(uCount)) = False Then
                updList.Add(UpdatedFacets(uCount))
            End If
        Next
        UpdatedFacets = New List(Of Integer)(updList)

        ' For each flagged vertex, the facets around it are renamed with the extended map, and
        ' their other corners drop the facet and edge references of that region.
        For fIdx As Integer = 0 To TetraVerts.Count - 1
            Dim replVertList As New Dictionary(Of Integer, Byte)
            Dim regionFaceTree As New Dictionary(Of Integer, Byte)
            Dim regionEdgeTree As New Dictionary(Of Integer, Byte)


            For vidx As Integer = 0 To _Verts(TetraVerts(fIdx)).UsedBy.Count - 1
                Dim usedFace As Integer = CType(_Verts(TetraVerts(fIdx)).UsedBy(vidx), Integer)
                For vEIdx As Integer = 0 To _facets(usedFace).VertexPoints.Length - 1
                    If replVertList.ContainsKey(_facets(usedFace).VertexPoints(vEIdx)) = False Then
                        replVertList.Add(_facets(usedFace).VertexPoints(vEIdx), CType(1, Byte))
                    End If
                Next vEIdx

                If regionFaceTree.ContainsKey(usedFace) = False Then
                    regionFaceTree.Add(usedFace, CType(2, Byte))
                End If
            Next vidx

            replVertList.Remove(TetraVerts(fIdx))

            For vrIdx As Integer = 0 To _Verts(TetraVerts(fIdx)).UsedByEdge.Count - 1
                regionEdgeTree.Add(_Verts(TetraVerts(fIdx)).UsedByEdge(vrIdx), CType(5, Byte))
            Next

            For Each KeyVal As KeyValuePair(Of Integer, Byte) In regionFaceTree
                For vFidx As Integer = 0 To _facets(KeyVal.Key).VertexPoints.Length - 1
                    If fullVertReplyacementDictionary.ContainsKey(_facets(KeyVal.Key).VertexPoints(vFidx)) Then
                        _facets(KeyVal.Key).VertexPoints(vFidx) = fullVertReplyacementDictionary(_facets(KeyVal.Key).VertexPoints(vFidx))
                    End If
                Next vFidx
            Next

            For Each KeyVal As KeyValuePair(Of Integer, Byte) In replVertList

                Dim faceIndexList As New List(Of Integer)
                For fdx As Integer = 0 To _Verts(KeyVal.Key).UsedBy.Count - 1
                    Dim nval As Integer = CType(_Verts(KeyVal.Key).UsedBy(fdx), Integer)
                    If regionFaceTree.ContainsKey(nval) = False Then
                        faceIndexList.Add(nval)
                    End If
                Next
                _Verts(KeyVal.Key).UsedBy = New ArrayList(faceIndexList)

                Dim edgeIndexList As New List(Of Integer)
                For eIdx As Integer = 0 To _Verts(KeyVal.Key).UsedByEdge.Count - 1
                    Dim nVal As Integer = _Verts(KeyVal.Key).UsedByEdge(eIdx)
                    If regionEdgeTree.ContainsKey(nVal) = False Then
                        edgeIndexList.Add(nVal)
                    End If
                Next

                _Verts(KeyVal.Key).UsedByEdge = New List(Of Integer)(edgeIndexList)
            Next

        Next

        ' Each recorded merge gives the surviving edge the outer facets of both edges, leaving out
        ' facets in Neighbors.
        For Each Kval As KeyValuePair(Of Integer, Integer) In edgeRev
            Dim assList As New List(Of Integer)

            For aIdx As Integer = 0 To _edges(Kval.Key).AssocFeats.Count - 1
                Dim nVal As Integer = _edges(Kval.Key).AssocFeats(aIdx)
                If nVal > -1 Then

                    If Neighbors.ContainsKey(nVal) = False Then
                        assList.Add(nVal)
                    End If
                Else
                    aIdx = aIdx
                End If
            Next

            For aIdx As Integer = 0 To _edges(Kval.Value).AssocFeats.Count - 1
                Dim nVal As Integer = _edges(Kval.Value).AssocFeats(aIdx)
                If nVal > -1 Then
                    If Neighbors.ContainsKey(nVal) = False Then
                        assList.Add(nVal)
                    End If
                Else
                    aIdx = aIdx
                End If
            Next

            Dim nofAssocFaces As Integer = assList.Count

            ' This needs at least two entries. With fewer, the List indexer throws
            ' ArgumentOutOfRangeException, which reaches CollapseFacet's On Error handler and
            ' rolls the collapse back.
            _edges(Kval.Value).AssocFeats = New List(Of Integer)(New Integer() {assList(0), assList(1)})

        Next

        ' Every edge still listed at a flagged vertex is retired.
        For tcount As Integer = 0 To TetraVerts.Count - 1
            For eidx As Integer = 0 To _Verts(TetraVerts(tcount)).UsedByEdge.Count - 1
                _edges(_Verts(TetraVerts(tcount)).UsedByEdge(eidx)).UseEdge = False
            Next
        Next

    End Sub

    ''' <summary>
    ''' Repairs facets that a collapse left with zero area. A facet that is alone, or that shares no
    ''' edge with another zero-area facet in the list, is fixed by itself with an edge flip in
    ''' UpdateZeroAreaCollapseItems. Facets that touch each other across edges are passed together
    ''' to UpdateGroupedZeroAreaCollapseItems.
    ''' </summary>
    Private Sub SplitZeroAreaFacets(ByVal FacetIndices As List(Of Integer), ByVal CollapsedFacet As Integer, ByVal Neighbors As Dictionary(Of Integer, Byte))
        If FacetIndices.Count = 1 Then
            UpdateZeroAreaCollapseItems(FacetIndices(0), CollapsedFacet, Neighbors)
        Else
            Dim faceLookup As New Dictionary(Of Integer, Byte)
            Dim fIdx As Integer

            For fIdx = 0 To FacetIndices.Count - 1
                faceLookup.Add(FacetIndices(fIdx), CType(1, Byte))
            Next

            Dim groupOneList As New List(Of Integer)
            Dim groupTwoList As New List(Of Integer)

            fIdx = 0
            Do While fIdx <= FacetIndices.Count - 1
                Dim isConnected As Boolean = False
                Dim eIdx As Integer
                For eIdx = 0 To _facets(FacetIndices(fIdx)).Edge.Length - 1
                    Dim bValue As Integer = _facets(FacetIndices(fIdx)).Edge(eIdx)
                    For aIdx As Integer = 0 To 1
                        Dim cFac As Integer = _edges(bValue).AssocFeats(aIdx)
                        ' A -1 entry, the facet itself, or a facet outside the list does not count
                        ' as a connection.
                        If cFac > -1 AndAlso cFac <> FacetIndices(fIdx) AndAlso faceLookup.ContainsKey(cFac) Then
                            isConnected = True
                            Exit For
                        End If
                    Next

                    If isConnected Then
                        Exit For
                    End If
                Next
                ' Isolated facets are repaired one at a time, and all connected ones are then
                ' handled in a single grouped call.
                If isConnected = False Then
                    groupOneList.Add(FacetIndices(fIdx))
                Else
                    groupTwoList.Add(FacetIndices(fIdx))
                End If

                fIdx += 1
            Loop

            For groupIdx As Integer = 0 To groupOneList.Count - 1
                UpdateZeroAreaCollapseItems(groupOneList(groupIdx), CollapsedFacet, Neighbors)
            Next

            If groupTwoList.Count <> 0 Then

                UpdateGroupedZeroAreaCollapseItems(groupTwoList, CollapsedFacet, Neighbors)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Flips the longest edge of a flat facet. The edge opposite its largest angle is shared with
    ''' nFace, and both facets are rebuilt around a new edge joining their two opposite vertices:
    ''' tetVert in this facet and tetAdj in nFace. Edge sets, AssocFeats, UsedBy and UsedByEdge of
    ''' all touched vertices are then rewritten, and both facets are recosted and re-ranked.
    ''' </summary>
    Private Sub UpdateZeroAreaCollapseItems(ByVal FacetIndex As Integer, ByVal CollapseFacet As Integer, ByVal Neighbors As Dictionary(Of Integer, Byte))
        Dim nEdge As Integer = -1
        Dim nFace As Integer = -1
        Dim invFace As Integer = -1
        Dim invEdge As Integer = -1
        Dim newVert As Integer
        Dim eIdx As Integer
        Dim tptIdx As Integer
        Dim tetVert As Integer = -1
        Dim tetAdj As Integer = -1
        Dim zeroLink As Integer
        Dim balanceLink As Integer
        ' collapseVert is the collapse target, corner 0 of the collapsed facet. It decides which
        ' end of the flipped edge goes to which rebuilt facet.
        Dim collapseVert As Integer = _facets(CollapseFacet).VertexPoints(0)
        'First Update the affected edge length
        With _facets(FacetIndex)
            For eIdx = 0 To .Edge.Length - 1
                Dim eVal As Integer = .Edge(eIdx)
                _edges(eVal).Length = Point3D.Subtract(_Verts(_edges(eVal).P(0)).Location, _Verts(_edges(eVal).P(1)).Location).Length
            Next
        End With

        ' a0 is the angle at corner 1, a1 the angle at corner 2, and a2 the remainder at corner 0.
        ' The edge opposite the largest angle, joining corners zeroLink and balanceLink, is the
        ' one flipped. For corners (0,0,0), (2,0,0) and (1,0.001,0), the angle at corner 2 is near
        ' 180, so the pair is 0 and 1.
        Dim v0 As Vector3D = Point3D.Subtract(_Verts(_facets(FacetIndex).VertexPoints(0)).Location, _Verts(_facets(FacetIndex).VertexPoints(1)).Location) 'ncross
        Dim v2 As Vector3D = Point3D.Subtract(_Verts(_facets(FacetIndex).VertexPoints(2)).Location, _Verts(_facets(FacetIndex).VertexPoints(1)).Location) 'ncross
        Dim v1 As Vector3D = Point3D.Subtract(_Verts(_facets(FacetIndex).VertexPoints(2)).Location, _Verts(_facets(FacetIndex).VertexPoints(0)).Location) 'ncross
        Dim a0 As Double = Vector3D.AngleBetween(v0, v2)
        Dim a1 As Double = Vector3D.AngleBetween(v1, v2)
        Dim a2 As Double = 180 - a0 - a1
        If a0 >= a1 AndAlso a0 >= a2 Then
            zeroLink = 0
            balanceLink = 2
        ElseIf a1 > a0 AndAlso a1 > a2 Then
            zeroLink = 0
            balanceLink = 1
        Else
            zeroLink = 1
            balanceLink = 2
        End If

        ''Find the link that is being collapsed...
        For eidx = 0 To _facets(FacetIndex).Edge.Length - 1
            Dim cedge As Integer = _facets(FacetIndex).Edge(eidx)
            If (_edges(cedge).P(0) = _facets(FacetIndex).VertexPoints(zeroLink) AndAlso _edges(cedge).P(1) = _facets(FacetIndex).VertexPoints(balanceLink)) OrElse (_edges(cedge).P(1) = _facets(FacetIndex).VertexPoints(zeroLink) AndAlso _edges(cedge).P(0) = _facets(FacetIndex).VertexPoints(balanceLink)) Then
                ' Only an edge with two facets, one of them this facet, can be flipped. nFace is
                ' the other facet.
                If _edges(cedge).AssocFeats.Count > 1 AndAlso _edges(cedge).AssocFeats(0) = FacetIndex AndAlso _edges(cedge).AssocFeats(1) > -1 Then
                    nFace = _edges(cedge).AssocFeats(1)
                    nEdge = cedge
                    Exit For
                ElseIf _edges(cedge).AssocFeats.Count > 1 AndAlso _edges(cedge).AssocFeats(1) = FacetIndex AndAlso _edges(cedge).AssocFeats(0) > -1 Then
                    nFace = _edges(cedge).AssocFeats(0)
                    nEdge = cedge
                    Exit For
                Else
                    eidx = eidx
                End If

            End If
        Next

        ' newVert is the end of the flipped edge away from collapseVert. It stays with this facet,
        ' while collapseVert goes to nFace.
        If _edges(nEdge).P(0) = collapseVert Then
            newVert = _edges(nEdge).P(1)
        ElseIf _edges(nEdge).P(1) = collapseVert Then
            newVert = _edges(nEdge).P(0)
        Else
            tptIdx = tptIdx
        End If


        ' tetVert is the corner of this facet that is off the flipped edge.
        For tcount As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            If _edges(nEdge).P(0) <> _facets(FacetIndex).VertexPoints(tcount) AndAlso _edges(nEdge).P(1) <> _facets(FacetIndex).VertexPoints(tcount) Then
                tetVert = _facets(FacetIndex).VertexPoints(tcount)
            End If
        Next

        'Sent get the vertex that should be replaced by the tetVert above
        For tcount As Integer = 0 To _facets(nFace).VertexPoints.Length - 1
            If _edges(nEdge).P(0) <> _facets(nFace).VertexPoints(tcount) AndAlso _edges(nEdge).P(1) <> _facets(nFace).VertexPoints(tcount) Then
                tetAdj = _facets(nFace).VertexPoints(tcount)

            End If
        Next

        ' invEdge is nFace's edge away from collapseVert. The loop below puts nFace's remaining
        ' edge index into invFace.
        For tcount As Integer = 0 To _facets(nFace).Edge.Length - 1
            If _edges(_facets(nFace).Edge(tcount)).P(0) <> collapseVert AndAlso _edges(_facets(nFace).Edge(tcount)).P(1) <> collapseVert Then
                invEdge = _facets(nFace).Edge(tcount)
            End If
        Next

        For tcount As Integer = 0 To _facets(nFace).Edge.Length - 1
            If _facets(nFace).Edge(tcount) <> nEdge AndAlso _facets(nFace).Edge(tcount) <> invEdge Then
                If invFace > -1 Then
                    tcount = tcount

                End If
                invFace = _facets(nFace).Edge(tcount)
            End If
        Next

        Dim tEdge As Integer = -1


        ' tEdge and uEdge split this facet's other two edges in the same way, by whether they
        ' touch collapseVert.
        For tcount As Integer = 0 To _facets(FacetIndex).Edge.Length - 1
            If _edges(_facets(FacetIndex).Edge(tcount)).P(0) <> collapseVert AndAlso _edges(_facets(FacetIndex).Edge(tcount)).P(1) <> collapseVert Then
                tEdge = _facets(FacetIndex).Edge(tcount)
            End If
        Next

        Dim uEdge As Integer = -1

        For tcount As Integer = 0 To _facets(FacetIndex).Edge.Length - 1
            If _facets(FacetIndex).Edge(tcount) <> nEdge AndAlso _facets(FacetIndex).Edge(tcount) <> tEdge Then
                uEdge = _facets(FacetIndex).Edge(tcount)

            End If
        Next

        ' After the flip, this facet is bounded by the flipped edge and the two edges that avoid
        ' collapseVert (invEdge from nFace and tEdge from here). nFace is bounded by the flipped
        ' edge and the two edges that touch collapseVert.
        _facets(FacetIndex).Edge = New Integer() {invEdge, nEdge, tEdge}

        ' curVec is the old unit normal. newVec is the unnormalised normal of the flipped
        ' triangle, taken in the order tetAdj, tetVert, newVert.
        Dim curVec As Vector3D = _facets(FacetIndex).Normal
        Dim newVec As Vector3D = GetFaceNormal(New Point3D() {_Verts(tetAdj).Location, _Verts(tetVert).Location, _Verts(newVert).Location})

        ' The winding is reversed when the flipped triangle's normal points more than 90 degrees
        ' away from the old normal, so the facet keeps facing the same side.
        If Vector3D.AngleBetween(curVec, newVec) > 90 Then
            _facets(FacetIndex).VertexPoints = New Integer() {tetAdj, newVert, tetVert}
        Else
            _facets(FacetIndex).VertexPoints = New Integer() {tetAdj, tetVert, newVert}
        End If

        _facets(nFace).Edge = New Integer() {invFace, nEdge, uEdge}

        'Below here is new code to test for flip
        Dim ncurVec As Vector3D = _facets(nFace).Normal
        Dim nnewVec As Vector3D = GetFaceNormal(New Point3D() {_Verts(tetAdj).Location, _Verts(collapseVert).Location, _Verts(tetVert).Location})

        ' nFace's winding is chosen from the same comparison made for this facet.
        If Vector3D.AngleBetween(curVec, newVec) > 90 Then
            _facets(nFace).VertexPoints = New Integer() {tetAdj, tetVert, collapseVert}
        Else
            _facets(nFace).VertexPoints = New Integer() {tetAdj, collapseVert, tetVert}
        End If
        '' end of new code


        _edges(nEdge).P = New Integer() {tetAdj, tetVert}
        ' The flipped edge's length is recomputed for its new endpoints.
        _edges(nEdge).Length = Point3D.Subtract(_Verts(tetAdj).Location, _Verts(tetVert).Location).Length

        CalcFacetNormalAndArea(FacetIndex, CollapseFacet, Neighbors)
        CalcFacetNormalAndArea(nFace, CollapseFacet, Neighbors)
        ' faceStay holds the two facets of the flip. vertStay holds the new edge's ends, which
        ' belong to both facets.
        Dim faceStay As New Dictionary(Of Integer, Byte)
        Dim vertStay As New Dictionary(Of Integer, Byte)
        faceStay.Add(nFace, CType(1, Byte))
        faceStay.Add(FacetIndex, CType(2, Byte))
        vertStay.Add(_edges(nEdge).P(0), CType(1, Byte))
        vertStay.Add(_edges(nEdge).P(1), CType(2, Byte))

        ' Each outer edge of the rebuilt facet keeps its facet on the far side and gets this facet
        ' as its second owner, replacing whichever of the flip pair it listed before.
        For EIDX = 0 To _facets(FacetIndex).Edge.Length - 1
            If _facets(FacetIndex).Edge(EIDX) <> nEdge Then
                Dim cVal As Integer = -1
                For aIdx As Integer = 0 To 1
                    Dim tVal As Integer = _edges(_facets(FacetIndex).Edge(EIDX)).AssocFeats(aIdx)
                    If faceStay.ContainsKey(tVal) = False Then
                        If cVal > -1 Then
                            aIdx = aIdx
                        End If
                        cVal = tVal
                    End If
                Next aIdx

                _edges(_facets(FacetIndex).Edge(EIDX)).AssocFeats = New List(Of Integer)(New Integer() {cVal, FacetIndex})

            End If
        Next eIdx


        ' The same rewrite is applied to nFace's outer edges.
        For EIDX = 0 To _facets(nFace).Edge.Length - 1
            If _facets(nFace).Edge(EIDX) <> nEdge Then
                Dim cVal As Integer = -1
                For aIdx As Integer = 0 To 1
                    Dim tVal As Integer = _edges(_facets(nFace).Edge(EIDX)).AssocFeats(aIdx)
                    If faceStay.ContainsKey(tVal) = False Then
                        If cVal > -1 Then
                            aIdx = aIdx
                        End If
                        cVal = tVal
                    End If
                Next aIdx

                _edges(_facets(nFace).Edge(EIDX)).AssocFeats = New List(Of Integer)(New Integer() {cVal, nFace})

            End If
        Next eIdx

        ' The flipped edge is now owned by exactly the two rebuilt facets.
        _edges(nEdge).AssocFeats = New List(Of Integer)(New Integer() {nFace, FacetIndex})

        ' All five edges of the two facets are stripped from the corners' UsedByEdge lists, then
        ' re-added only at their actual endpoints. This is needed because the flip changed owners
        ' or endpoints for most of them.
        Dim edgeReplacement As New Dictionary(Of Integer, Byte)
        edgeReplacement.Add(invEdge, CType(1, Byte))
        edgeReplacement.Add(nEdge, CType(2, Byte))
        edgeReplacement.Add(tEdge, CType(3, Byte))
        edgeReplacement.Add(invFace, CType(4, Byte))
        edgeReplacement.Add(uEdge, CType(6, Byte))

        For VIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            Dim westList As New List(Of Integer)
            Dim nvertVal As Integer = _facets(FacetIndex).VertexPoints(VIdx)
            For eIdx = 0 To _Verts(nvertVal).UsedByEdge.Count - 1
                If edgeReplacement.ContainsKey(_Verts(nvertVal).UsedByEdge(eIdx)) = False Then
                    westList.Add(_Verts(nvertVal).UsedByEdge(eIdx))
                End If
            Next
            _Verts(nvertVal).UsedByEdge = New List(Of Integer)(westList)
        Next VIdx

        For VIdx As Integer = 0 To _facets(nFace).VertexPoints.Length - 1
            Dim westList As New List(Of Integer)
            Dim nvertVal As Integer = _facets(nFace).VertexPoints(VIdx)
            For eIdx = 0 To _Verts(nvertVal).UsedByEdge.Count - 1
                If edgeReplacement.ContainsKey(_Verts(nvertVal).UsedByEdge(eIdx)) = False Then
                    westList.Add(_Verts(nvertVal).UsedByEdge(eIdx))
                End If
            Next
            _Verts(nvertVal).UsedByEdge = New List(Of Integer)(westList)
        Next VIdx

        For eIdx = 0 To _facets(FacetIndex).Edge.Length - 1
            Dim fEdge As Integer = _facets(FacetIndex).Edge(eIdx)
            For pIdx As Integer = 0 To 1
                If _Verts(_edges(fEdge).P(pIdx)).UsedByEdge.Contains(fEdge) = False Then
                    _Verts(_edges(fEdge).P(pIdx)).UsedByEdge.Add(fEdge)
                End If
            Next
        Next

        For eIdx = 0 To _facets(nFace).Edge.Length - 1
            Dim fEdge As Integer = _facets(nFace).Edge(eIdx)
            For pIdx As Integer = 0 To 1
                If _Verts(_edges(fEdge).P(pIdx)).UsedByEdge.Contains(fEdge) = False Then
                    _Verts(_edges(fEdge).P(pIdx)).UsedByEdge.Add(fEdge)
                End If
            Next
        Next


        ' UsedBy is rebuilt the same way. The two flip facets are removed, each corner gets back
        ' the facet it now belongs to, and the new edge's ends also get the other facet.
        For vIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            Dim fList As New List(Of Integer)
            Dim vVal As Integer = _facets(FacetIndex).VertexPoints(vIdx)
            With _Verts(vVal)
                For cIdx As Integer = 0 To .UsedBy.Count - 1
                    Dim fval As Integer = CType(.UsedBy(cIdx), Integer)
                    If faceStay.ContainsKey(fval) = False Then
                        fList.Add(fval)
                    End If
                Next

                fList.Add(FacetIndex)

                If vertStay.ContainsKey(vVal) AndAlso fList.Contains(nFace) = False Then
                    fList.Add(nFace)

                End If

            End With
            _Verts(_facets(FacetIndex).VertexPoints(vIdx)).UsedBy = New ArrayList(fList)

        Next


        For vIdx As Integer = 0 To _facets(nFace).VertexPoints.Length - 1
            Dim fList As New List(Of Integer)
            Dim vVal As Integer = _facets(nFace).VertexPoints(vIdx)
            With _Verts(vVal)
                For cIdx As Integer = 0 To .UsedBy.Count - 1
                    Dim fval As Integer = CType(.UsedBy(cIdx), Integer)
                    If faceStay.ContainsKey(fval) = False Then
                        fList.Add(fval)
                    End If
                Next

                fList.Add(nFace)

                If vertStay.ContainsKey(vVal) AndAlso fList.Contains(FacetIndex) = False Then
                    fList.Add(FacetIndex)

                End If

            End With
            _Verts(_facets(nFace).VertexPoints(vIdx)).UsedBy = New ArrayList(fList)

        Next

        Dim updatedList As New List(Of Integer)
        updatedList.Add(nFace)
        updatedList.Add(FacetIndex)

        ' Old costs are read before recosting, so the exact ranking entries can be removed.
        Dim origFacRank As List(Of Double) = GetCurrentFacetCosts(updatedList)

        Select Case _currentCostCalcMode
            Case CostMode.Normal
                UpdateFacetChangeCostsInModifiedFacets(updatedList)
            Case CostMode.AreaFactor
                UpdateFacetAreaCostsInModifiedFacets(updatedList)
            Case CostMode.QualityFactor
                UpdateFacetQualityCostsInModifiedFacets(updatedList)
            Case CostMode.InverseQuality
                UpdateFacetInvQualityCostsInModifiedFacets(updatedList)


        End Select

        ' Ranking entries are swapped only after both facets have been recosted.
        RemoveItemsFromRanking(updatedList, origFacRank)
        AddValuesToRanking(updatedList)

    End Sub

    ''' <summary>
    ''' Repairs chains of flat facets that share edges. If two facets of a group share an edge away
    ''' from collapseVert, the group is split and handled by RemoveDuplicateZeroCollapses or by edge
    ''' flips. Otherwise the group lies along one longer edge of an outside facet, and that facet
    ''' and the group are rewired into a fan around the outside facet's far corner, zeroColaps.
    ''' Adjacency lists, AssocFeats, normals, costs and ranking are then rebuilt for all of them.
    ''' </summary>
    Private Sub UpdateGroupedZeroAreaCollapseItems(ByVal FacetIndices As List(Of Integer), ByVal CollapseFacet As Integer, ByVal Neighbors As Dictionary(Of Integer, Byte))
        Dim idx As Integer
        Dim newVert As Integer
        Dim zaGroups As New Dictionary(Of Integer, Byte)
        ' SplitZeroAreaGroups also fills zaGroups with every facet in the list.
        Dim sepGroups As List(Of List(Of Integer)) = SplitZeroAreaGroups(FacetIndices, zaGroups, Neighbors)

        If sepGroups.Count <> 1 Then
            idx = idx
        End If

        ' collapseVert is corner 0 of the collapsed facet, the collapse target.
        Dim collapseVert As Integer = _facets(CollapseFacet).VertexPoints(0)

        For groupIdx As Integer = 0 To sepGroups.Count - 1

            Dim zeroFac As New List(Of Integer)(sepGroups(groupIdx))
            Dim replaceDict As New Dictionary(Of Integer, Integer)
            Dim reverseDict As New Dictionary(Of Integer, Integer)
            Dim tetVert As Integer = -1
            Dim edgeSwitch As Boolean = False
            ' replaceDict maps each group edge that avoids collapseVert to its facet, and
            ' reverseDict maps the facet back to that edge. An edge met twice means two group
            ' facets share it, which sets edgeSwitch.
            For fIdx As Integer = 0 To zeroFac.Count - 1
                For eIdx As Integer = 0 To _facets(zeroFac(fIdx)).Edge.Length - 1
                    Dim eVal As Integer = _facets(zeroFac(fIdx)).Edge(eIdx)
                    If _edges(eVal).P(0) <> collapseVert AndAlso _edges(eVal).P(1) <> collapseVert Then
                        If replaceDict.ContainsKey(eVal) = False Then
                            replaceDict.Add(eVal, zeroFac(fIdx))
                        Else
                            edgeSwitch = True
                        End If
                        If reverseDict.ContainsKey(zeroFac(fIdx)) = False Then
                            reverseDict.Add(zeroFac(fIdx), eVal)
                        Else
                            fIdx = fIdx
                        End If

                    End If
                Next
            Next

            ' A shared spine edge means the group is not a single strip. It is split by edge
            ' connection: singles are flipped, and sets of two or more are removed by
            ' RemoveDuplicateZeroCollapses. An empty first list matches neither branch.
            If edgeSwitch Then
                Dim subLoop As List(Of List(Of Integer)) = SeparateZeroAreaFacetsByEdgeConnection(zeroFac, collapseVert)
                For subIdx As Integer = 0 To subLoop.Count - 1
                    If subLoop(subIdx).Count = 1 Then
                        UpdateZeroAreaCollapseItems(subLoop(subIdx)(0), CollapseFacet, Neighbors)

                    ElseIf subLoop(subIdx).Count > 1 Then
                        RemoveDuplicateZeroCollapses(subLoop(subIdx), CollapseFacet, Neighbors)
                    End If
                Next
            Else


                ' Distinct positions of all corners in the group, keyed by Point3D so that
                ' coincident vertices count once.
                Dim vertLookup As New Dictionary(Of Point3D, Integer)

                For fIdx As Integer = 0 To zeroFac.Count - 1
                    Dim cFacet As Integer = zeroFac(fIdx)
                    For vidx As Integer = 0 To _facets(cFacet).VertexPoints.Length - 1
                        Dim cPt As Point3D = _Verts(_facets(cFacet).VertexPoints(vidx)).Location
                        If vertLookup.ContainsKey(cPt) = False Then
                            vertLookup.Add(cPt, _facets(cFacet).VertexPoints(vidx))
                        End If
                    Next
                Next

                ' Searches facets at collapseVert, outside the group and the neighbours, for an
                ' edge along which every group position lies. A position qualifies when it is
                ' within the tolerance of the edge's line and no farther from P(1) than the edge
                ' is long. tetVert receives that facet and newVert receives that edge index.
                For vidx As Integer = 0 To _Verts(collapseVert).UsedBy.Count - 1
                    Dim cFacet As Integer = CType(_Verts(collapseVert).UsedBy(vidx), Integer)
                    If zaGroups.ContainsKey(cFacet) = False AndAlso Neighbors.ContainsKey(cFacet) = False Then
                        For eIdx As Integer = 0 To _facets(cFacet).Edge.Length - 1
                            Dim cVect As Vector3D = Point3D.Subtract(_Verts(_edges(_facets(cFacet).Edge(eIdx)).P(0)).Location, _Verts(_edges(_facets(cFacet).Edge(eIdx)).P(1)).Location)
                            If cVect.Length <> 0 Then
                                Dim faCount As Integer = 0
                                For Each KVal As KeyValuePair(Of Point3D, Integer) In vertLookup
                                    Dim eVect As Vector3D = Point3D.Subtract(KVal.Key, _Verts(_edges(_facets(cFacet).Edge(eIdx)).P(1)).Location)
                                    Dim rVect As Vector3D = Vector3D.CrossProduct(eVect, cVect)
                                    ' rVect's length equals the distance off the edge's line times
                                    ' the edge length. The first point that is off the line, or
                                    ' past the far end, rejects the edge.
                                    If rVect.Length > _zeroAreaTol OrElse eVect.Length > cVect.Length Then
                                        Exit For
                                    Else
                                        faCount += 1
                                    End If
                                Next

                                If faCount = vertLookup.Count Then
                                    tetVert = cFacet
                                    newVert = _facets(cFacet).Edge(eIdx)
                                    Exit For
                                End If

                            End If
                        Next
                        If tetVert > -1 Then
                            Exit For
                        End If
                    End If
                Next

                If newVert = -1 Then
                    idx = idx
                End If


                Dim updatedList As New List(Of Integer)
                Dim UpdateDics As New Dictionary(Of Integer, Byte)
                Dim edgeVal As Integer = newVert

                UpdateDics.Add(tetVert, CType(0, Byte))

                ' Walks the group in order, starting from the found edge. Each step takes the
                ' group facet on the current edge and moves on to that facet's first edge that is
                ' neither a spine edge in replaceDict nor the edge just crossed. updatedList
                ' therefore follows the strip.
                For fidx As Integer = 0 To zeroFac.Count - 1
                    For aIdx As Integer = 0 To _edges(edgeVal).AssocFeats.Count - 1
                        Dim aVal As Integer = _edges(edgeVal).AssocFeats(aIdx)
                        If UpdateDics.ContainsKey(aVal) = False AndAlso zaGroups.ContainsKey(aVal) AndAlso aVal > -1 Then
                            updatedList.Add(aVal)
                            UpdateDics.Add(aVal, CType(1, Byte))

                            If replaceDict.ContainsKey(_facets(aVal).Edge(0)) = False AndAlso _facets(aVal).Edge(0) <> edgeVal Then
                                edgeVal = _facets(aVal).Edge(0)
                                Exit For
                            ElseIf replaceDict.ContainsKey(_facets(aVal).Edge(1)) = False AndAlso _facets(aVal).Edge(1) <> edgeVal Then
                                edgeVal = _facets(aVal).Edge(1)
                                Exit For
                            ElseIf replaceDict.ContainsKey(_facets(aVal).Edge(2)) = False AndAlso _facets(aVal).Edge(2) <> edgeVal Then
                                edgeVal = _facets(aVal).Edge(2)
                                Exit For
                            Else
                                fidx = fidx
                            End If
                        End If
                    Next aIdx
                Next fidx

                If updatedList.Count <> zeroFac.Count Then
                    idx = idx
                End If

                ' fullUpdatedList adds the outside facet, so it is rebuilt and recosted together
                ' with the group.
                Dim fullUpdatedList As New List(Of Integer)(updatedList)
                fullUpdatedList.Add(tetVert)

                Dim tetOutVert As Integer = -1

                'Find the fist segment that is collapsing and tetOutVert
                Dim tetSegRep As New List(Of Tuple(Of Integer, Integer))
                ' tetOutVert is the end of the found edge away from collapseVert.
                If _edges(newVert).P(0) = collapseVert Then
                    tetOutVert = _edges(newVert).P(1)
                ElseIf _edges(newVert).P(1) = collapseVert Then
                    tetOutVert = _edges(newVert).P(0)
                Else
                    idx = idx
                End If

                Dim zeroColaps As Integer = -1

                ' zeroColaps is the outside facet's third corner, the apex of the fan built below.
                For zerVidx As Integer = 0 To _facets(tetVert).VertexPoints.Length - 1
                    If _facets(tetVert).VertexPoints(zerVidx) <> tetOutVert AndAlso _facets(tetVert).VertexPoints(zerVidx) <> collapseVert Then
                        zeroColaps = _facets(tetVert).VertexPoints(zerVidx)
                    End If
                Next

                If zeroColaps = -1 Then
                    idx = idx
                End If

                'Each Point has an edge update
                Dim tetInSeg As Integer = -1

                ' tetInSeg is the outside facet's edge from collapseVert to zeroColaps.
                For zerIdx As Integer = 0 To _facets(tetVert).Edge.Length - 1
                    If _facets(tetVert).Edge(zerIdx) <> newVert Then

                        If (_edges(_facets(tetVert).Edge(zerIdx)).P(0) = collapseVert AndAlso _edges(_facets(tetVert).Edge(zerIdx)).P(1) = zeroColaps) OrElse (_edges(_facets(tetVert).Edge(zerIdx)).P(1) = collapseVert AndAlso _edges(_facets(tetVert).Edge(zerIdx)).P(0) = zeroColaps) Then
                            tetInSeg = _facets(tetVert).Edge(zerIdx)
                            Exit For
                        End If
                    End If
                Next

                Dim zeroEdges As New Dictionary(Of Integer, Byte)
                For fidx As Integer = 0 To updatedList.Count - 1
                    For eIdx As Integer = 0 To _facets(updatedList(fidx)).Edge.Length - 1
                        Dim zEdge As Integer = _facets(updatedList(fidx)).Edge(eIdx)
                        If zeroEdges.ContainsKey(zEdge) = False Then
                            zeroEdges.Add(zEdge, CType(9, Byte))
                        End If
                    Next
                Next

                ' collapseEdges holds neighbour edges with exactly one end at collapseVert.
                ' sharedEdge is the first group edge among them, and it is kept out of the
                ' endpoint rewrite further down.
                Dim collapseEdges As New Dictionary(Of Integer, Byte)
                For Each KeyVal As KeyValuePair(Of Integer, Byte) In Neighbors
                    For eIdx As Integer = 0 To _facets(KeyVal.Key).Edge.Length - 1
                        Dim nEdge As Integer = _facets(KeyVal.Key).Edge(eIdx)
                        With _edges(nEdge)
                            If .P(0) = collapseVert AndAlso .P(1) <> collapseVert Then
                                If collapseEdges.ContainsKey(nEdge) = False Then
                                    collapseEdges.Add(nEdge, CType(0, Byte))
                                End If
                            ElseIf .P(1) = collapseVert AndAlso .P(0) <> collapseVert AndAlso collapseEdges.ContainsKey(nEdge) = False Then
                                collapseEdges.Add(nEdge, CType(1, Byte))
                            End If
                        End With
                    Next
                Next

                Dim sharedEdge As Integer = -1
                For Each KeyVal As KeyValuePair(Of Integer, Byte) In zeroEdges
                    If collapseEdges.ContainsKey(KeyVal.Key) Then
                        sharedEdge = KeyVal.Key
                        Exit For
                    End If
                Next

                If sharedEdge = -1 Then
                    idx = idx
                End If

                ' tetSegRep records each facet's spine edge as a directed segment starting from
                ' tetOutVert, so Item2 of one segment is Item1 of the next.
                Dim curVert As Integer = tetOutVert
                Dim segEdge As Integer
                For fidx As Integer = 0 To updatedList.Count - 1
                    If reverseDict.TryGetValue(updatedList(fidx), segEdge) = False Then
                        fidx = fidx
                    End If
                    If _edges(segEdge).P(0) = curVert Then
                        tetSegRep.Add(New Tuple(Of Integer, Integer)(_edges(segEdge).P(0), _edges(segEdge).P(1)))
                        curVert = _edges(segEdge).P(1)
                    ElseIf _edges(segEdge).P(1) = curVert Then
                        tetSegRep.Add(New Tuple(Of Integer, Integer)(_edges(segEdge).P(1), _edges(segEdge).P(0)))
                        curVert = _edges(segEdge).P(0)
                    Else
                        fidx = fidx
                    End If
                Next

                Dim tmpDict As New Dictionary(Of Integer, Integer)

                ' Example: a spine A-B, B-C from tetOutVert A, with the outside facet {A,
                ' collapseVert, Z}. The outside facet becomes {A, B, Z}, the first group facet {B,
                ' C, Z} and the last {C, Z, collapseVert}, giving a fan around Z.
                ' ReplaceFacetVertex changes only the first match, and the order of the three
                ' calls per facet relies on that.
                If ReplaceFacetVertex(tetVert, collapseVert, tetSegRep(0).Item2) = False Then
                    idx = idx
                End If
                ReplaceEdgeVertex(newVert, tetOutVert, tetSegRep(0).Item2)
                ReplaceEdgeVertex(newVert, collapseVert, zeroColaps)
                ReplaceFacetEdge(tetVert, tetInSeg, reverseDict(updatedList(0)))

                ' Each group facet except the last takes the next segment plus zeroColaps, and its
                ' spine edge is swapped for the next facet's spine edge.
                For fidx As Integer = 0 To updatedList.Count - 2
                    If ReplaceFacetVertex(updatedList(fidx), tetSegRep(fidx).Item2, tetSegRep(fidx + 1).Item2) = False Then
                        fidx = fidx
                    End If
                    If ReplaceFacetVertex(updatedList(fidx), tetSegRep(fidx).Item1, tetSegRep(fidx).Item2) = False Then
                        fidx = fidx
                    End If
                    If ReplaceFacetVertex(updatedList(fidx), collapseVert, zeroColaps) = False Then
                        fidx = fidx
                    End If
                    ReplaceFacetEdge(updatedList(fidx), reverseDict(updatedList(fidx)), reverseDict(updatedList(fidx + 1)))
                Next

                ' The last group facet closes the fan with its segment end, zeroColaps and
                ' collapseVert, and takes tetInSeg as an edge.
                Dim lastIdx As Integer = updatedList.Count - 1
                If ReplaceFacetVertex(updatedList(lastIdx), tetSegRep(lastIdx).Item2, collapseVert) = False Then
                    idx = idx
                End If
                If ReplaceFacetVertex(updatedList(lastIdx), tetSegRep(lastIdx).Item1, tetSegRep(lastIdx).Item2) = False Then
                    idx = idx
                End If
                If ReplaceFacetVertex(updatedList(lastIdx), collapseVert, zeroColaps) = False Then
                    idx = idx
                End If
                ReplaceFacetEdge(updatedList(lastIdx), reverseDict(updatedList(lastIdx)), tetInSeg)

                ' Adding the found edge to replaceDict with a dummy value shields it from the
                ' endpoint rewrite below.
                If replaceDict.ContainsKey(newVert) = False Then
                    replaceDict.Add(newVert, 99)
                End If

                ' The remaining edges of the inner facets are renamed onto the next segment and
                ' onto zeroColaps.
                For fidx As Integer = 0 To updatedList.Count - 2
                    For eIdx As Integer = 0 To _facets(updatedList(fidx)).Edge.Length - 1
                        Dim origEdge As Integer = _facets(updatedList(fidx)).Edge(eIdx)
                        If replaceDict.ContainsKey(origEdge) = False AndAlso sharedEdge <> origEdge Then
                            ReplaceEdgeVertex(origEdge, tetSegRep(fidx + 1).Item1, tetSegRep(fidx + 1).Item2)
                            ReplaceEdgeVertex(origEdge, collapseVert, zeroColaps)
                        End If
                    Next
                Next


                ' uTree, fTree and tree gather the vertices, edges and facets of the rebuilt fan.
                ' Every such vertex first loses all references to them, then regains exactly the
                ' ones its facets and edges now imply.
                Dim fTree As New Dictionary(Of Integer, Byte)
                Dim tree As New Dictionary(Of Integer, Byte)
                Dim uTree As New Dictionary(Of Integer, Byte)

                For fidx As Integer = 0 To fullUpdatedList.Count - 1
                    For vidx As Integer = 0 To _facets(fullUpdatedList(fidx)).VertexPoints.Length - 1
                        If uTree.ContainsKey(_facets(fullUpdatedList(fidx)).VertexPoints(vidx)) = False Then
                            uTree.Add(_facets(fullUpdatedList(fidx)).VertexPoints(vidx), CType(1, Byte))
                        End If
                    Next

                    For eidx As Integer = 0 To _facets(fullUpdatedList(fidx)).Edge.Length - 1
                        If fTree.ContainsKey(_facets(fullUpdatedList(fidx)).Edge(eidx)) = False Then
                            fTree.Add(_facets(fullUpdatedList(fidx)).Edge(eidx), CType(2, Byte))
                        End If
                    Next


                    tree.Add(fullUpdatedList(fidx), CType(3, Byte))

                Next

                For Each KeVal As KeyValuePair(Of Integer, Byte) In uTree


                    Dim nList As New List(Of Integer)
                    Dim neList As New List(Of Integer)

                    For vfidx As Integer = 0 To _Verts(KeVal.Key).UsedBy.Count - 1
                        Dim cfidx As Integer = CType(_Verts(KeVal.Key).UsedBy(vfidx), Integer)
                        If tree.ContainsKey(cfidx) = False Then
                            nList.Add(cfidx)
                        End If
                    Next

                    For eidx As Integer = 0 To _Verts(KeVal.Key).UsedByEdge.Count - 1
                        Dim oVal As Integer = _Verts(KeVal.Key).UsedByEdge(eidx)
                        If fTree.ContainsKey(oVal) = False Then
                            neList.Add(oVal)
                        End If
                    Next

                    _Verts(KeVal.Key).UsedByEdge = New List(Of Integer)(neList)
                    _Verts(KeVal.Key).UsedBy = New ArrayList(nList)
                Next

                ' Re-adding checks Contains first, so the lists stay free of repeats.
                For fidx As Integer = 0 To fullUpdatedList.Count - 1
                    For vidx As Integer = 0 To _facets(fullUpdatedList(fidx)).VertexPoints.Length - 1
                        If _Verts(_facets(fullUpdatedList(fidx)).VertexPoints(vidx)).UsedBy.Contains(fullUpdatedList(fidx)) = False Then
                            _Verts(_facets(fullUpdatedList(fidx)).VertexPoints(vidx)).UsedBy.Add(fullUpdatedList(fidx))
                        End If
                    Next

                    For eidx As Integer = 0 To _facets(fullUpdatedList(fidx)).Edge.Length - 1
                        If _Verts(_edges(_facets(fullUpdatedList(fidx)).Edge(eidx)).P(0)).UsedByEdge.Contains(_facets(fullUpdatedList(fidx)).Edge(eidx)) = False Then
                            _Verts(_edges(_facets(fullUpdatedList(fidx)).Edge(eidx)).P(0)).UsedByEdge.Add(_facets(fullUpdatedList(fidx)).Edge(eidx))
                        End If

                        If _Verts(_edges(_facets(fullUpdatedList(fidx)).Edge(eidx)).P(1)).UsedByEdge.Contains(_facets(fullUpdatedList(fidx)).Edge(eidx)) = False Then
                            _Verts(_edges(_facets(fullUpdatedList(fidx)).Edge(eidx)).P(1)).UsedByEdge.Add(_facets(fullUpdatedList(fidx)).Edge(eidx))
                        End If
                    Next

                Next

                ' Recomputes AssocFeats for every fan edge from scratch. A facet counts only if
                ' its Edge array lists the edge, and only edges with exactly two such facets are
                ' rewritten.
                Dim newEdgeToNeigbors As New Dictionary(Of Integer, Dictionary(Of Integer, Byte))

                For fidx As Integer = 0 To fullUpdatedList.Count - 1
                    For eidx As Integer = 0 To _facets(fullUpdatedList(fidx)).Edge.Length - 1
                        Dim epVal As Integer = _facets(fullUpdatedList(fidx)).Edge(eidx)
                        For aidx As Integer = 0 To _edges(epVal).AssocFeats.Count - 1
                            Dim afVal As Integer = _edges(epVal).AssocFeats(aidx)
                            If afVal <> -1 AndAlso New List(Of Integer)(_facets(afVal).Edge).Contains(epVal) Then
                                If newEdgeToNeigbors.ContainsKey(epVal) = False Then
                                    Dim tDict As New Dictionary(Of Integer, Byte)
                                    tDict.Add(afVal, CType(1, Byte))
                                    newEdgeToNeigbors.Add(epVal, tDict)
                                ElseIf newEdgeToNeigbors(epVal).ContainsKey(afVal) = False Then
                                    newEdgeToNeigbors(epVal).Add(afVal, CType(2, Byte))

                                End If
                            End If
                        Next

                        If newEdgeToNeigbors.ContainsKey(epVal) = False Then
                            Dim tDict As New Dictionary(Of Integer, Byte)
                            tDict.Add(fullUpdatedList(fidx), CType(1, Byte))
                            newEdgeToNeigbors.Add(epVal, tDict)
                        ElseIf newEdgeToNeigbors(epVal).ContainsKey(fullUpdatedList(fidx)) = False Then
                            newEdgeToNeigbors(epVal).Add(fullUpdatedList(fidx), CType(2, Byte))
                        End If
                    Next

                Next


                For Each KVal As KeyValuePair(Of Integer, Dictionary(Of Integer, Byte)) In newEdgeToNeigbors
                    If KVal.Value.Count = 2 Then
                        Dim newList As New List(Of Integer)
                        For Each jidx As KeyValuePair(Of Integer, Byte) In KVal.Value
                            newList.Add(jidx.Key)
                        Next
                        _edges(KVal.Key).AssocFeats = New List(Of Integer)(New Integer() {newList(0), newList(1)})
                    Else
                        idx = idx
                    End If
                Next


                Dim zeroCost As List(Of Double) = New List(Of Double)(GetCurrentFacetCosts(fullUpdatedList))
                CalcFacetNormalAndArea(fullUpdatedList, Neighbors, CollapseFacet)
                ' Costs are read after the normal update but before recosting, so they are still
                ' the values these facets are ranked under.
                Dim rnCost As List(Of Double) = GetCurrentFacetCosts(fullUpdatedList)

                Select Case _currentCostCalcMode
                    Case CostMode.Normal
                        UpdateFacetChangeCostsInModifiedFacets(fullUpdatedList)
                    Case CostMode.AreaFactor
                        UpdateFacetAreaCostsInModifiedFacets(fullUpdatedList)
                    Case CostMode.QualityFactor
                        UpdateFacetQualityCostsInModifiedFacets(fullUpdatedList)
                    Case CostMode.InverseQuality
                        UpdateFacetInvQualityCostsInModifiedFacets(fullUpdatedList)
                End Select

                ' Entries are swapped using the costs read before recosting.
                RemoveItemsFromRanking(fullUpdatedList, rnCost)
                AddValuesToRanking(fullUpdatedList)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Partitions the facets into groups connected through shared edges, by flood fill. A seed is
    ''' the first facet not yet grouped, and each pass adds facets across the current frontier's
    ''' edges until a pass adds none. Each edge adds at most one facet per pass because of the Exit
    ''' For, and the other side is reached through the new frontier. FacetIndicesDictionary is
    ''' filled with all inputs for the caller.
    ''' </summary>
    Private Function SplitZeroAreaGroups(ByVal FacetIndices As List(Of Integer), ByRef FacetIndicesDictionary As Dictionary(Of Integer, Byte), ByVal Neigbors As Dictionary(Of Integer, Byte)) As List(Of List(Of Integer))
        Dim GroupList As New List(Of List(Of Integer))
        Dim sIdx As Integer
        Dim eIdx As Integer
        Dim TemporaryGroups As New Dictionary(Of Integer, Byte)
        Dim fAdded As Integer = 0

        For sIdx = 0 To FacetIndices.Count - 1
            FacetIndicesDictionary.Add(FacetIndices(sIdx), CType(0, Byte))
        Next

        Do
            Dim cGroup As New List(Of Integer)
            Dim cEdges As New List(Of Integer)
            For sIdx = 0 To FacetIndices.Count - 1
                Dim nFace As Integer = FacetIndices(sIdx)
                If TemporaryGroups.ContainsKey(nFace) = False Then
                    cGroup.Add(nFace)
                    TemporaryGroups.Add(nFace, CType(0, Byte))
                    fAdded += 1
                    For eIdx = 0 To _facets(nFace).Edge.Length - 1
                        cEdges.Add(_facets(nFace).Edge(eIdx))
                    Next

                    Exit For
                End If
            Next

            Do
                Dim fl As Boolean = False
                Dim newEdges As New List(Of Integer)

                For eIdx = 0 To cEdges.Count - 1
                    Dim adjVs() As Integer = _edges(cEdges(eIdx)).AssocFeats.ToArray

                    If adjVs Is Nothing Then
                        adjVs = New Integer() {-1, -1}
                    End If

                    For vIdx As Integer = 0 To 1
                        If FacetIndicesDictionary.ContainsKey(adjVs(vIdx)) AndAlso TemporaryGroups.ContainsKey(adjVs(vIdx)) = False Then


                            TemporaryGroups.Add(adjVs(vIdx), CType(1, Byte))

                            cGroup.Add(adjVs(vIdx))
                            fAdded += 1
                            fl = True
                            For cidx As Integer = 0 To _facets(adjVs(vIdx)).Edge.Length - 1
                                If newEdges.Contains(_facets(adjVs(vIdx)).Edge(cidx)) = False Then
                                    newEdges.Add(_facets(adjVs(vIdx)).Edge(cidx))
                                End If
                            Next
                            Exit For
                        End If
                    Next vIdx
                Next eIdx

                cEdges = New List(Of Integer)(newEdges)

                If fl = False Then
                    Exit Do
                End If
            Loop

            GroupList.Add(cGroup)
        Loop While fAdded < FacetIndices.Count

        Return GroupList
    End Function

    ''' <summary>
    ''' Pairs facets of a group that share an edge away from CollapsedVertex, and never pairs a
    ''' facet twice. All pairs go together into the first returned list, which is empty when none
    ''' are found. Each facet left unpaired is returned in a list of its own.
    ''' </summary>
    Private Function SeparateZeroAreaFacetsByEdgeConnection(ByVal FacetGroup As List(Of Integer), ByVal CollapsedVertex As Integer) As List(Of List(Of Integer))
        Dim groupList As New List(Of List(Of Integer))
        Dim facIdx As Integer
        Dim eIdx As Integer

        Dim setDict As New Dictionary(Of Integer, Byte)
        Dim groupedFaceDict As New Dictionary(Of Integer, Byte)

        For facIdx = 0 To FacetGroup.Count - 1
            setDict.Add(FacetGroup(facIdx), CType(0, Byte))
        Next

        Dim cGroup As New List(Of Integer)

        For facIdx = 0 To FacetGroup.Count - 1
            Dim cFacet As Integer = FacetGroup(facIdx)
            If groupedFaceDict.ContainsKey(cFacet) = False Then
                For eidx = 0 To _facets(cFacet).Edge.Length - 1
                    Dim cEdge As Integer = _facets(cFacet).Edge(eidx)
                    Dim lFac, hFac As Integer
                    If _edges(cEdge).AssocFeats.Count > 1 Then
                        lFac = _edges(cEdge).AssocFeats(0)
                        hFac = _edges(cEdge).AssocFeats(1)
                    ElseIf _edges(cEdge).AssocFeats.Count > 0 Then
                        lFac = _edges(cEdge).AssocFeats(0)
                        hFac = -1
                    Else
                        lFac = -1
                        hFac = -1
                    End If

                    ' Both sides must be ungrouped members of the set. A -1 side fails the setDict
                    ' test.
                    If groupedFaceDict.ContainsKey(lFac) = False AndAlso groupedFaceDict.ContainsKey(hFac) = False AndAlso setDict.ContainsKey(lFac) AndAlso setDict.ContainsKey(hFac) AndAlso _edges(cEdge).P(0) <> CollapsedVertex AndAlso _edges(cEdge).P(1) <> CollapsedVertex Then
                        cGroup.Add(lFac)
                        cGroup.Add(hFac)
                        groupedFaceDict.Add(lFac, CType(0, Byte))
                        groupedFaceDict.Add(hFac, CType(1, Byte))
                    End If
                Next


            End If

        Next


        groupList.Add(cGroup)

        For facIdx = 0 To FacetGroup.Count - 1
            If groupedFaceDict.ContainsKey(FacetGroup(facIdx)) = False Then
                cGroup = New List(Of Integer)
                cGroup.Add(FacetGroup(facIdx))
                groupList.Add(cGroup)
            End If
        Next

        Return groupList
    End Function

    ''' <summary>
    ''' Alternative grouping that builds one cluster per facet, made of the zero-area facets
    ''' adjacent to it across an edge that have not already been placed. Facets with no such
    ''' neighbour form no cluster. FacetIndicesDictionary is filled with all inputs.
    ''' </summary>
    Private Function SplitZeroAreaGroups_CUR(ByVal FacetIndices As List(Of Integer), ByRef FacetIndicesDictionary As Dictionary(Of Integer, Byte)) As List(Of List(Of Integer))
        Dim GroupList As New List(Of List(Of Integer))
        Dim ZeroFaceDictionary As New Dictionary(Of Integer, Byte)
        Dim ClusterSrachDictionary As New Dictionary(Of Integer, Dictionary(Of Integer, Byte))


        'Build A Dictionary of the ZeroFaceList
        For ifcount As Integer = 0 To FacetIndices.Count - 1
            FacetIndicesDictionary.Add(FacetIndices(ifcount), CType(0, Byte))
        Next

        For ifCount As Integer = 0 To FacetIndices.Count - 1
            For eCount As Integer = 0 To _facets(FacetIndices(ifCount)).Edge.Length - 1
                Dim edVal As Integer = _facets(FacetIndices(ifCount)).Edge(eCount)

                For adjCount As Integer = 0 To _edges(edVal).AssocFeats.Count - 1
                    Dim faVal As Integer = _edges(edVal).AssocFeats(adjCount)
                    If ZeroFaceDictionary.ContainsKey(faVal) = False AndAlso FacetIndicesDictionary.ContainsKey(faVal) AndAlso faVal <> FacetIndices(ifCount) Then
                        If ClusterSrachDictionary.ContainsKey(faVal) = False Then
                            If ClusterSrachDictionary.ContainsKey(FacetIndices(ifCount)) = False Then
                                Dim subDictionary As New Dictionary(Of Integer, Byte)
                                subDictionary.Add(faVal, CType(0, Byte))
                                ClusterSrachDictionary.Add(FacetIndices(ifCount), subDictionary)
                            ElseIf ClusterSrachDictionary(FacetIndices(ifCount)).ContainsKey(faVal) = False Then
                                ClusterSrachDictionary(FacetIndices(ifCount)).Add(faVal, CType(1, Byte))
                            End If
                        End If

                        If ZeroFaceDictionary.ContainsKey(faVal) = False Then
                            ZeroFaceDictionary.Add(faVal, CType(1, Byte))
                        End If
                    End If
                Next
            Next

            If ZeroFaceDictionary.ContainsKey(FacetIndices(ifCount)) = False Then
                ZeroFaceDictionary.Add(FacetIndices(ifCount), CType(0, Byte))
            End If
        Next

        For Each KeyVal As KeyValuePair(Of Integer, Dictionary(Of Integer, Byte)) In ClusterSrachDictionary
            Dim subClusterList As New List(Of Integer)
            subClusterList.Add(KeyVal.Key)

            For Each KeyVal2 As KeyValuePair(Of Integer, Byte) In KeyVal.Value
                subClusterList.Add(KeyVal2.Key)
            Next
            GroupList.Add(subClusterList)
        Next

        Return GroupList

    End Function

    ''' <summary>
    ''' Replaces only the first occurrence and reports whether one was found.
    ''' </summary>
    Private Function ReplaceFacetVertex(ByVal FacetIndex As Integer, ByVal OldVertex As Integer, ByVal NewVertex As Integer) As Boolean
        Dim wasReplaced As Boolean = False
        Dim fvx As Integer

        For fvx = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            If _facets(FacetIndex).VertexPoints(fvx) = OldVertex Then
                _facets(FacetIndex).VertexPoints(fvx) = NewVertex
                wasReplaced = True
                Exit For
            End If
        Next

        Return wasReplaced
    End Function

    ''' <summary>
    ''' Applies the same first-match rule to an edge's two endpoints.
    ''' </summary>
    Private Function ReplaceEdgeVertex(ByVal EdgeIndex As Integer, ByVal OldVertex As Integer, ByVal NewVertex As Integer) As Boolean
        Dim wasReplaced As Boolean = False
        Dim evx As Integer
        For evx = 0 To 1
            If _edges(EdgeIndex).P(evx) = OldVertex Then
                _edges(EdgeIndex).P(evx) = NewVertex
                wasReplaced = True
                Exit For
            End If

        Next

        Return wasReplaced
    End Function

    ''' <summary>
    ''' Applies the same first-match rule to a facet's edges.
    ''' </summary>
    Private Function ReplaceFacetEdge(ByVal FacetIndex As Integer, ByVal OldEdge As Integer, ByVal NewEdge As Integer) As Boolean
        Dim wasReplaced As Boolean = False
        Dim fEdge As Integer
        For fEdge = 0 To _facets(FacetIndex).Edge.Length - 1
            If _facets(FacetIndex).Edge(fEdge) = OldEdge Then
                _facets(FacetIndex).Edge(fEdge) = NewEdge
                wasReplaced = True
                Exit For
            End If
        Next

        Return wasReplaced

    End Function

    ''' <summary>
    ''' Deletes a set of flat facets joined across an internal edge. Their vertices first drop the
    ''' facets and their edges. Then each facet's first outer edge leading outside both the set and
    ''' the collapse neighbours is taken, and the two outer facets are stitched across the first of
    ''' these edges. Finally the facets are flagged unused, _curSize drops once for each, and their
    ''' ranking entries are removed.
    ''' </summary>
    Private Sub RemoveDuplicateZeroCollapses(ByVal ZeroCollapses As List(Of Integer), ByVal CollapsedFacet As Integer, ByVal Neighbors As Dictionary(Of Integer, Byte))
        Dim zfIdx As Integer
        Dim eIdx As Integer
        Dim zFacDictionary As New Dictionary(Of Integer, Byte)
        Dim insideEdges As New Dictionary(Of Integer, Byte)
        Dim zIdx As Integer

        Dim vertDictionary As New Dictionary(Of Integer, Byte)

        ' zFacDictionary, insideEdges and vertDictionary gather the set's facets, all their edges
        ' and all their corners.
        For zfIdx = 0 To ZeroCollapses.Count - 1
            zFacDictionary.Add(ZeroCollapses(zfIdx), CType(0, Byte))

            For eIdx = 0 To _facets(ZeroCollapses(zfIdx)).Edge.Length - 1
                If insideEdges.ContainsKey(_facets(ZeroCollapses(zfIdx)).Edge(eIdx)) = False Then
                    insideEdges.Add(_facets(ZeroCollapses(zfIdx)).Edge(eIdx), CType(1, Byte))
                End If
            Next

            For zIdx = 0 To _facets(ZeroCollapses(zfIdx)).VertexPoints.Length - 1
                If vertDictionary.ContainsKey(_facets(ZeroCollapses(zfIdx)).VertexPoints(zIdx)) = False Then
                    vertDictionary.Add(_facets(ZeroCollapses(zfIdx)).VertexPoints(zIdx), CType(2, Byte))
                End If
            Next

        Next

        ' Each corner keeps only the edges and facets outside the set.
        For Each KeyVal As KeyValuePair(Of Integer, Byte) In vertDictionary
            Dim fac1 As New List(Of Integer)
            Dim fac2 As New List(Of Integer)


            For eIdx = 0 To _Verts(KeyVal.Key).UsedByEdge.Count - 1
                If insideEdges.ContainsKey(_Verts(KeyVal.Key).UsedByEdge(eIdx)) = False Then
                    fac1.Add(_Verts(KeyVal.Key).UsedByEdge(eIdx))
                End If
            Next eIdx

            For zfIdx = 0 To _Verts(KeyVal.Key).UsedBy.Count - 1
                Dim cVal As Integer = CType(_Verts(KeyVal.Key).UsedBy(zfIdx), Integer)
                If zFacDictionary.ContainsKey(cVal) = False Then
                    fac2.Add(cVal)
                End If
            Next zfIdx

            _Verts(KeyVal.Key).UsedBy = New ArrayList(fac2)
            _Verts(KeyVal.Key).UsedByEdge = New List(Of Integer)(fac1)

        Next

        Dim newInternalEdge As Integer = -1

        For eIdx = 0 To _facets(ZeroCollapses(0)).Edge.Length - 1
            Dim cEdge As Integer = _facets(ZeroCollapses(0)).Edge(eIdx)
            ' The internal edge is the edge of the first facet that is shared with the second.
            If _edges(cEdge).AssocFeats.Count > 1 AndAlso _edges(cEdge).AssocFeats(0) = ZeroCollapses(0) AndAlso _edges(cEdge).AssocFeats(1) = ZeroCollapses(1) Then
                newInternalEdge = cEdge
                Exit For
            ElseIf _edges(cEdge).AssocFeats.Count > 1 AndAlso _edges(cEdge).AssocFeats(1) = ZeroCollapses(0) AndAlso _edges(cEdge).AssocFeats(0) = ZeroCollapses(1) Then
                newInternalEdge = cEdge
                Exit For
            End If
        Next

        If newInternalEdge = -1 Then
            zfIdx = zfIdx ' This is an Error State this should never happen
        End If

        Dim edgeList0 As New List(Of Integer)
        Dim edgeList1 As New List(Of Integer)

        ' For each facet only the first qualifying outer edge is kept, so edgeList0 and edgeList1
        ' are expected to hold one entry per facet.
        For zfIdx = 0 To ZeroCollapses.Count - 1
            For eIdx = 0 To _facets(ZeroCollapses(zfIdx)).Edge.Length - 1
                Dim cEdge As Integer = _facets(ZeroCollapses(zfIdx)).Edge(eIdx)
                If cEdge <> newInternalEdge Then

                    If _edges(cEdge).AssocFeats.Count > 1 AndAlso _edges(cEdge).AssocFeats(0) = ZeroCollapses(zfIdx) Then
                        If Neighbors.ContainsKey(_edges(cEdge).AssocFeats(1)) = False AndAlso zFacDictionary.ContainsKey(_edges(cEdge).AssocFeats(1)) = False Then
                            edgeList0.Add(cEdge)
                            edgeList1.Add(_edges(cEdge).AssocFeats(1))
                            Exit For
                        End If
                    ElseIf _edges(cEdge).AssocFeats.Count > 1 AndAlso _edges(cEdge).AssocFeats(1) = ZeroCollapses(zfIdx) Then
                        If Neighbors.ContainsKey(_edges(cEdge).AssocFeats(0)) = False AndAlso zFacDictionary.ContainsKey(_edges(cEdge).AssocFeats(0)) = False Then
                            edgeList0.Add(cEdge)
                            edgeList1.Add(_edges(cEdge).AssocFeats(0))
                            Exit For
                        End If
                    End If
                End If

            Next
        Next

        If edgeList0.Count <> 2 OrElse edgeList1.Count <> 2 Then
            zfIdx = zfIdx
        End If

        'The edgeList0 has the edges we want to preserve
        For zIdx = 0 To edgeList1.Count - 1

            ' Each outer facet swaps edgeList0(1) for edgeList0(0) where it has it, so both outer
            ' facets end up sharing edgeList0(0).
            ReplaceFacetEdge(edgeList1(zIdx), edgeList0(1), edgeList0(0))
        Next

        _edges(edgeList0(0)).AssocFeats = New List(Of Integer)(New Integer() {edgeList1(0), edgeList1(1)})

        ' Facets already unused are not counted again.
        For zfIdx = 0 To ZeroCollapses.Count - 1
            If _facets(ZeroCollapses(zfIdx)).UseFeature Then
                _facets(ZeroCollapses(zfIdx)).UseFeature = False
                _curSize -= 1
            End If
        Next

        For zfIdx = 0 To ZeroCollapses.Count - 1
            ' The Tags still hold the ranked costs, so the matching entries can be found.
            Dim cValue As Double = CType(_facets(ZeroCollapses(zfIdx)).Tag, Double)
            RemoveItemsFromRanking(ZeroCollapses(zfIdx), cValue)
        Next
    End Sub

    ''' <summary>
    ''' Flags the collapsed facet and each edge neighbour unused, lowering _curSize once per facet,
    ''' and retires the facet's three edges plus each replaced edge. In the common case of three
    ''' edge neighbours, the mesh loses four facets, six edges and two vertices, which leaves V - E
    ''' + F unchanged.
    ''' </summary>
    Private Sub UpdateUseMarker(ByVal FacetIndex As Integer, ByVal EdgeShare As Dictionary(Of Integer, Byte), ByVal ReplacedEdges As Dictionary(Of Integer, Integer))
        _facets(FacetIndex).UseFeature = False
        _curSize -= 1
        Dim idx As Integer

        For Each KeyVal As KeyValuePair(Of Integer, Byte) In EdgeShare
            _facets(KeyVal.Key).UseFeature = False
            _curSize -= 1
        Next KeyVal

        With _facets(FacetIndex)
            For idx = 0 To .Edge.Length - 1
                _edges(.Edge(idx)).UseEdge = False
            Next
        End With

        For Each KeyVal As KeyValuePair(Of Integer, Integer) In ReplacedEdges
            _edges(KeyVal.Key).UseEdge = False
        Next

    End Sub

    ''' <summary>
    ''' Recosts facets in Normal mode after a collapse. It returns False if any candidate cost in
    ''' the iterated variant is NaN, which makes CollapseFacet roll back. Without iteration, Info is
    ''' left unchanged, so a location chosen earlier still applies.
    ''' </summary>
    Private Function UpdateFacetChangeCostsInModifiedFacets(ByVal ModFacets As List(Of Integer)) As Boolean
        Dim idx As Integer
        If _useLeastCostVertIterations Then
            For fIdx As Integer = 0 To ModFacets.Count - 1
                Dim vTestValues(3) As Double
                For jIdx As Integer = 0 To 3
                    vTestValues(jIdx) = FacetChangeCost(ModFacets(fIdx), jIdx - 1)
                    If Double.IsNaN(vTestValues(jIdx)) Then
                        Return False
                    End If
                Next
                Dim minVal As Double = vTestValues(0)
                Dim minIdx As Integer = -1

                For jIdx As Integer = 1 To 3
                    If vTestValues(jIdx) < minVal Then
                        minVal = vTestValues(jIdx)
                        minIdx = jIdx - 1
                    End If
                Next jIdx

                _facets(ModFacets(fIdx)).Tag = minVal
                _facets(ModFacets(fIdx)).Info = minIdx
            Next
        Else

            For idx = 0 To ModFacets.Count - 1
                _facets(ModFacets(idx)).Tag = FacetChangeCost(ModFacets(idx), -1)
            Next idx
        End If

        Return True
    End Function

    ''' <summary>
    ''' Area costs need no location, so every listed facet is simply recosted.
    ''' </summary>
    Private Sub UpdateFacetAreaCostsInModifiedFacets(ByVal ModFacets As List(Of Integer))
        For idx As Integer = 0 To ModFacets.Count - 1
            _facets(ModFacets(idx)).Tag = FacetAreaCost(ModFacets(idx))
        Next idx
    End Sub

    ''' <summary>
    ''' In the iterated branch unused facets are skipped, while the plain branch recosts every
    ''' listed facet.
    ''' </summary>
    Private Sub UpdateFacetQualityCostsInModifiedFacets(ByVal ModFacets As List(Of Integer))
        If _useLeastCostVertIterations Then
            For fIdx As Integer = 0 To ModFacets.Count - 1
                If _facets(ModFacets(fIdx)).UseFeature Then
                    Dim vTestValues(3) As Double
                    For jIdx As Integer = 0 To 3
                        vTestValues(jIdx) = FacetQualityCost(ModFacets(fIdx), jIdx - 1)
                    Next

                    Dim minVal As Double = vTestValues(0)
                    Dim minIdx As Integer = -1

                    For jIdx As Integer = 1 To vTestValues.Length - 1
                        If vTestValues(jIdx) < minVal Then
                            minVal = vTestValues(jIdx)
                            minIdx = jIdx - 1
                        End If
                    Next jIdx

                    _facets(ModFacets(fIdx)).Tag = minVal
                    _facets(ModFacets(fIdx)).Info = minIdx
                End If
            Next fIdx
        Else
            For idx As Integer = 0 To ModFacets.Count - 1
                _facets(ModFacets(idx)).Tag = FacetQualityCost(ModFacets(idx), -1)
            Next idx
        End If
    End Sub

    ''' <summary>
    ''' Inverse-quality costs need no location, so every listed facet is simply recosted.
    ''' </summary>
    Private Sub UpdateFacetInvQualityCostsInModifiedFacets(ByVal ModFacets As List(Of Integer))
        For idx As Integer = 0 To ModFacets.Count - 1
            _facets(ModFacets(idx)).Tag = FacetInvQualityCost(ModFacets(idx))
        Next idx
    End Sub

    ''' <summary>
    ''' Performs one collapse: the facet's corners become corner 0 at the chosen location, the edge
    ''' neighbours are removed, edges are merged, and the facets around the corners are recosted and
    ''' re-ranked. The facet's own ranking entry is removed whatever the outcome. Any runtime error,
    ''' a NaN cost, fewer than three distinct corners or an open merged edge sends control to
    ''' nextLoop, which puts back what was captured at the start.
    ''' </summary>
    Private Function CollapseFacet(ByVal FacetIndex As Integer, ByVal CostCalc As CostMode) As Boolean
        ' The handler covers this method and any error raised inside the helpers it calls, since
        ' those helpers have no handler of their own.
        On Error GoTo nextLoop
        ' faceHold and the three dictionaries capture the facet and the vertices, edges and facets
        ' reachable from its corners, for the rollback at nextLoop.
        Dim faceHold As FeatureGeom = _facets(FacetIndex).Clone

        Dim faceDict As New Dictionary(Of Integer, FeatureGeom)
        Dim edgeDict As New Dictionary(Of Integer, EdgeGeom)
        Dim vertDict As New Dictionary(Of Integer, Vertex)

        For vIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
            Dim VertVal As Integer = _facets(FacetIndex).VertexPoints(vIdx)
            If vertDict.ContainsKey(VertVal) = False Then
                vertDict.Add(VertVal, _Verts(VertVal))
            End If

            For eIdx As Integer = 0 To _Verts(VertVal).UsedByEdge.Count - 1
                Dim EdgeVal As Integer = _Verts(VertVal).UsedByEdge(eIdx)
                If edgeDict.ContainsKey(EdgeVal) = False Then
                    edgeDict.Add(EdgeVal, _edges(EdgeVal))
                End If
            Next

            For fIdx As Integer = 0 To _Verts(VertVal).UsedBy.Count - 1
                Dim FacetVal As Integer = CType(_Verts(VertVal).UsedBy(fIdx), Integer)
                If faceDict.ContainsKey(FacetVal) = False Then
                    faceDict.Add(FacetVal, _facets(FacetVal))
                End If
            Next
        Next

        _currentCostCalcMode = CostCalc

        ' A stale entry for a facet that was already removed is simply dropped from the ranking.
        If _facets(FacetIndex).UseFeature = False Then
            RemoveItemsFromRanking(FacetIndex, CType(_facets(FacetIndex).Tag, Double))
            Return False
        Else
            ' Neighbour sets are taken before anything changes, because the updates below rewrite
            ' the lists they are built from.
            Dim AdjacentFaces As List(Of Integer) = GetFacetNeighbors(FacetIndex)
            Dim EdgeShare As Dictionary(Of Integer, Byte) = GetFacetEdgeShare(FacetIndex)
            Dim adjExcluidingEdges As List(Of Integer) = GetNeighborsExcldingEdgeShare(FacetIndex, AdjacentFaces, EdgeShare)
            Dim replacementDictionary As Dictionary(Of Integer, Integer)

            Dim newPoint As Point3D

            ' Info set by a cost pass selects the corner or centroid that the cost was computed
            ' for. Nothing means the centroid.
            If _facets(FacetIndex).Info Is Nothing Then
                newPoint = CollapseToLocation(FacetIndex)
            Else
                Dim locIndx As Integer = CType(_facets(FacetIndex).Info, Integer)
                newPoint = CollapseToLocation(FacetIndex, locIndx)
            End If

            ' Only corner 0 moves. Corners 1 and 2 are retired and renamed to corner 0 everywhere.
            _Verts(_facets(FacetIndex).VertexPoints(0)).Location = newPoint
            _Verts(_facets(FacetIndex).VertexPoints(1)).VertUsed = False
            _Verts(_facets(FacetIndex).VertexPoints(2)).VertUsed = False
            replacementDictionary = GenerateVertexReplacementDictionary(FacetIndex)

            ' Fewer than three entries means the facet already repeats a vertex, so no collapse is
            ' attempted.
            If replacementDictionary.Count >= 3 Then
                UpdateVertexReferencesInEdges(FacetIndex, replacementDictionary)
                Dim TetraVerts As New List(Of Integer)
                ' The returned map is Nothing when a merged edge would lose its second facet.
                Dim replndictionary As Dictionary(Of Integer, Integer) = UpdateFacetReferencesInEdges(FacetIndex, EdgeShare, TetraVerts)

                If replndictionary IsNot Nothing Then


                    If TetraVerts.Count > 0 Then
                        ' Runs before the vertex lists below are rebuilt, because through ByRef it
                        ' widens EdgeShare and narrows adjExcluidingEdges.
                        UpdateTetraCollapseItems(FacetIndex, TetraVerts, replndictionary, EdgeShare, adjExcluidingEdges, replacementDictionary)
                    End If

                    ' UpdateFacetReferencesInVerts and UpdateEdgeReferencesInVerts read the
                    ' collapsed facet's three original corners. UpdateVertexReferencesInFacets
                    ' then renames those corners to corner 0, because the facet itself is in
                    ' AdjacentFaces, so it must come after them.
                    UpdateFacetReferencesInVerts(FacetIndex, EdgeShare, TetraVerts)
                    UpdateEdgeReferencesInFacets(adjExcluidingEdges, replndictionary)
                    UpdateEdgeReferencesInVerts(FacetIndex, replndictionary)
                    UpdateVertexReferencesInFacets(AdjacentFaces, replacementDictionary)
                    UpdateExternalVertices(FacetIndex, EdgeShare, replndictionary)
                    UpdateUseMarker(FacetIndex, EdgeShare, replndictionary)

                    ' New normals may reveal zero-area facets. These are repaired inside this
                    ' call, before costs are read.
                    CalcFacetNormalAndArea(adjExcluidingEdges, EdgeShare, FacetIndex)

                    ' Old costs are read before recosting, so TryRemove gets the values the
                    ' entries were added with. AdjacentFaces includes the collapsed facet and its
                    ' edge neighbours, which are removed here and not re-added.
                    Dim rnCost As List(Of Double) = GetCurrentFacetCosts(AdjacentFaces)

                    Select Case CostCalc
                        Case CostMode.Normal

                            If UpdateFacetChangeCostsInModifiedFacets(adjExcluidingEdges) = False Then
                                GoTo nextLoop
                            End If
                        Case CostMode.AreaFactor
                            UpdateFacetAreaCostsInModifiedFacets(adjExcluidingEdges)
                        Case CostMode.QualityFactor
                            UpdateFacetQualityCostsInModifiedFacets(adjExcluidingEdges)
                        Case CostMode.InverseQuality
                            UpdateFacetInvQualityCostsInModifiedFacets(adjExcluidingEdges)
                    End Select

                    RemoveItemsFromRanking(AdjacentFaces, rnCost)
                    AddValuesToRanking(adjExcluidingEdges)

                    Return True
                End If
            End If
nextLoop:
            ' The facet is restored from its snapshot first, so its original corners drive the
            ' restore of vertices, edges and facets. TryGetValue writes each captured entry
            ' straight back into its array slot through the ByRef argument.
            _facets(FacetIndex) = faceHold.Clone

            For vIdx As Integer = 0 To _facets(FacetIndex).VertexPoints.Length - 1
                Dim VertVal As Integer = _facets(FacetIndex).VertexPoints(vIdx)
                If vertDict.TryGetValue(VertVal, _Verts(VertVal)) = False Then
                    vIdx = vIdx
                End If

                For eIdx As Integer = 0 To _Verts(VertVal).UsedByEdge.Count - 1
                    Dim EdgeVal As Integer = _Verts(VertVal).UsedByEdge(eIdx)
                    If edgeDict.TryGetValue(EdgeVal, _edges(EdgeVal)) = False Then
                        eIdx = eIdx

                    End If
                Next

                For fIdx As Integer = 0 To _Verts(VertVal).UsedBy.Count - 1
                    Dim FacetVal As Integer = CType(_Verts(VertVal).UsedBy(fIdx), Integer)
                    If faceDict.TryGetValue(FacetVal, _facets(FacetVal)) = False Then
                        fIdx = fIdx
                    End If
                Next
            Next


            ' The failed facet leaves the ranking, so IterateToFinalSize moves on to the next
            ' cheapest facet.
            RemoveItemsFromRanking(FacetIndex, CType(_facets(FacetIndex).Tag, Double))
            Return False
        End If

    End Function

    ''' <summary>
    ''' Removal needs the cost each facet was ranked with, and FacetValues must line up index for
    ''' index with FacetIndices.
    ''' </summary>
    Private Sub RemoveItemsFromRanking(ByVal FacetIndices As List(Of Integer), ByVal FacetValues As List(Of Double))
        For fIdx As Integer = 0 To FacetIndices.Count - 1
            If _rank.TryRemove(FacetValues(fIdx), FacetIndices(fIdx)) = False Then
                fIdx = fIdx
            End If
        Next fIdx
    End Sub

    Private Sub RemoveItemsFromRanking(ByVal FacetIndex As Integer, ByVal FacetValue As Double)
        _rank.TryRemove(FacetValue, FacetIndex)
    End Sub

    ''' <summary>
    ''' Adds each listed facet under its current Tag, so this must follow the recost.
    ''' </summary>
    Private Sub AddValuesToRanking(ByVal FacetIndices As List(Of Integer))
        For fidx As Integer = 0 To FacetIndices.Count - 1
            Dim addValue As Double = CType(_facets(FacetIndices(fidx)).Tag, Double)
            _rank.TryAdd(addValue, FacetIndices(fidx))
        Next fidx
    End Sub
#End Region

#End Region

#Region "Properties"
    ''' <summary>
    ''' Counts facets with UseFeature set by scanning the full array. _curSize is the cheaper
    ''' running estimate of the same number.
    ''' </summary>
    Public ReadOnly Property ValidFacets() As Integer
        Get
            Dim idx As Integer

            Try
                Dim RetVal As Integer = 0
                For idx = 0 To _facets.Length - 1
                    If _facets(idx).UseFeature Then
                        RetVal += 1
                    End If
                Next

                Return RetVal
            Catch ex As Exception
                Throw ex
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Counts vertices flagged VertUsed by scanning the full array.
    ''' </summary>
    Public ReadOnly Property ValidVertices() As Integer
        Get
            Dim idx As Integer

            Try
                Dim RetVal As Integer = 0

                For idx = 0 To _Verts.Length - 1
                    If _Verts(idx).VertUsed Then
                        RetVal += 1
                    End If
                Next

                Return RetVal
            Catch ex As Exception
                Throw ex
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Returns the internal array itself, not a copy, so any change the caller makes affects this
    ''' object's state.
    ''' </summary>
    Public ReadOnly Property GetFacets() As modMeshClasses.FeatureGeom()
        Get
            Return _facets
        End Get

    End Property

    Public ReadOnly Property GetEdges() As modMeshClasses.EdgeGeom()
        Get
            Return _edges
        End Get
    End Property

    Public ReadOnly Property GetVertices() As modMeshClasses.Vertex()
        Get
            Return _Verts
        End Get
    End Property

    ''' <summary>
    ''' Exponent on the facet area in Normal-mode costs. A value of 1 takes the branch without the ^
    ''' operator.
    ''' </summary>
    Public Property SetAreaPower() As Double
        Get
            Return _areaPower
        End Get
        Set(ByVal Value As Double)
            _areaPower = Value
        End Set
    End Property


    ''' <summary>
    ''' Exponent on the summed angle change in Normal-mode costs.
    ''' </summary>
    Public Property SetAnglePower() As Double
        Get
            Return _changePower
        End Get
        Set(ByVal Value As Double)
            _changePower = Value
        End Set
    End Property


    Public Property OverrideMotionFix() As Boolean
        Get
            Return _allowMotionSwitch
        End Get
        Set(ByVal value As Boolean)
            _allowMotionSwitch = value
        End Set
    End Property

    Public Property ZeroCostCalculation() As CostMode
        Get
            Return _zeroCostCalc
        End Get
        Set(ByVal value As CostMode)
            _zeroCostCalc = value
        End Set
    End Property

    ''' <summary>
    ''' Switches every later cost pass between centroid only and the best of four candidate
    ''' locations. Costs already stored in Tag are not redone.
    ''' </summary>
    Public Property IterateCollapseToLocation() As Boolean
        Get
            Return _useLeastCostVertIterations
        End Get
        Set(ByVal value As Boolean)
            _useLeastCostVertIterations = value
        End Set
    End Property

    ''' <summary>
    ''' Threshold on the doubled-area cross-product length, used by every zero-area test.
    ''' </summary>
    Public Property ZeroAreaTolerance() As Double
        Get
            Return _zeroAreaTol
        End Get
        Set(ByVal value As Double)
            _zeroAreaTol = value
        End Set
    End Property
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Normal scores normal rotation of surrounding facets times area. QualityFactor scores
    ''' deviation from an equilateral shape. InverseQuality scores closeness of centroid angles to
    ''' 180. AreaFactor scores the area removed.
    ''' </summary>
    Public Enum CostMode
        Normal = 0
        QualityFactor = 1
        InverseQuality = 2
        AreaFactor = 3
    End Enum
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Collapses the cheapest facets until the used count reaches FinalSize, attempting at most one
    ''' collapse per entry of the facet array, and a failed collapse still uses up an attempt.
    ''' Progress is reported as the share of the way from the starting count to the target. Going
    ''' from 1000 to 200, a current count of 600 gives (1 - 400/800) * 100 = 50 percent.
    ''' </summary>
    Public Sub IterateToFinalSize(ByVal FinalSize As Integer)
        Dim lastAmount As Integer = -1
        Dim origSize As Integer = _curSize
        Dim idx As Integer

        RaiseEvent UpdateStatus("Checking Initial Collapses")
        RaiseEvent UpdateStatus("Collapsing Facets")

        For idx = 0 To _facets.Length - 1
            ' _curSize is a running estimate. Once it claims the target is reached, the real count
            ' is taken, and the loop continues if facets remain above the target.
            If _curSize <= FinalSize Then
                Dim ValidFaceCount As Integer = ValidFacets
                If ValidFaceCount <= FinalSize Then
                    Exit For
                Else
                    _curSize = ValidFaceCount
                End If
            Else
                Dim PercentComplete As Integer = CInt((1 - ((_curSize - FinalSize) / (origSize - FinalSize))) * 100)
                ' The first report fires at 1 percent or more, and later ones only once the value
                ' has risen by at least two.
                If PercentComplete > lastAmount + 1 Then
                    lastAmount = PercentComplete
                    RaiseEvent IncrementStatus(PercentComplete)
                    RaiseEvent UpdateSize(_curSize)
                End If
            End If

            ' This needs _rank to have been filled by UpdateData. Each collapse here is always
            ' costed in Normal mode.
            Dim nSmallest As Integer = _rank.NextSmallestIndex
            ' With the switch off, the cheapest facet is collapsed even when its cost includes
            ' _fixedVertOffset.
            If _allowMotionSwitch AndAlso CType(_facets(nSmallest).Tag, Double) > _fixedVertOffset Then
                Exit For
            End If
            ' The Boolean result is ignored. A failure only removes that facet from the ranking.
            CollapseFacet(nSmallest, CostMode.Normal)
        Next
    End Sub

#End Region


    ''' <summary>
    ''' Walks the whole mesh and returns False at the first broken rule, putting a label and an
    ''' index in location. A used facet must be in its corners' UsedBy. A used edge must be listed
    ''' by an endpoint, have exactly two facets that both list it, join two different vertices, and
    ''' be the only used edge on that vertex pair. A used vertex's edge and facet lists must point
    ''' back to it. No used edge may be counted by exactly one, or by more than two, used facets.
    ''' </summary>
    Private Function TEMP_CheckFullDataIntegrity(Optional ByRef location As Object = Nothing) As Boolean
        For fIdx As Integer = 0 To _facets.Length - 1
            If _facets(fIdx).UseFeature = True Then
                Dim cFace As FeatureGeom = _facets(fIdx)

                For VIdx As Integer = 0 To cFace.VertexPoints.Length - 1
                    With _Verts(cFace.VertexPoints(VIdx))
                        If .UsedBy.Contains(fIdx) = False Then
                            location = New Tuple(Of String, Integer)("Facet_" & fIdx & ":Vertex_" & VIdx, fIdx)
                            VIdx = VIdx
                            Return False
                        End If
                    End With
                Next VIdx

                For EIdx As Integer = 0 To cFace.Edge.Length - 1
                    ' A facet's edge fails only when its AssocFeats count is not 3 and it names
                    ' neither of its first two associated facets.
                    If (_edges(cFace.Edge(EIdx)).AssocFeats.Count <> 3) AndAlso _edges(cFace.Edge(EIdx)).AssocFeats(0) <> fIdx AndAlso _edges(cFace.Edge(EIdx)).AssocFeats(1) <> fIdx Then
                        EIdx = EIdx
                        location = New Tuple(Of String, Integer)("Facet_" & fIdx & ":Edge_" & EIdx, fIdx)
                        Return False
                    End If
                Next EIdx
            End If
        Next fIdx

        For EIdx As Integer = 0 To _edges.Length - 1
            If _edges(EIdx).UseEdge Then
                Dim cEdge As EdgeGeom = _edges(EIdx)
                If _Verts(cEdge.P(0)).UsedByEdge.Contains(EIdx) = False AndAlso _Verts(cEdge.P(1)).UsedByEdge.Contains(EIdx) = False Then
                    location = New Tuple(Of String, Integer)("Edge_" & EIdx, EIdx)
                    Return False
                End If
                If cEdge.AssocFeats.Count <> 2 Then
                    location = New Tuple(Of String, Integer)("Edge_" & EIdx & ":Assoc_" & cEdge.AssocFeats.Count, EIdx)
                    Return False
                End If
                If _facets(cEdge.AssocFeats(0)).Edge(0) <> EIdx AndAlso _facets(cEdge.AssocFeats(0)).Edge(1) <> EIdx AndAlso _facets(cEdge.AssocFeats(0)).Edge(2) <> EIdx Then
                    location = New Tuple(Of String, Integer)("Edge_" & EIdx & ":AssocF0_", EIdx)
                    Return False
                End If
                If _facets(cEdge.AssocFeats(1)).Edge(0) <> EIdx AndAlso _facets(cEdge.AssocFeats(1)).Edge(1) <> EIdx AndAlso _facets(cEdge.AssocFeats(1)).Edge(2) <> EIdx Then
                    location = New Tuple(Of String, Integer)("Edge_" & EIdx & ":AssocF_1", EIdx)
                    Return False
                End If
            End If

        Next EIdx

        For VIdx As Integer = 0 To _Verts.Length - 1
            If _Verts(VIdx).VertUsed Then
                Dim cVertex As Vertex = _Verts(VIdx)
                For eIdx As Integer = 0 To cVertex.UsedByEdge.Count - 1
                    If _edges(cVertex.UsedByEdge(eIdx)).P(0) <> VIdx AndAlso _edges(cVertex.UsedByEdge(eIdx)).P(1) <> VIdx Then
                        eIdx = eIdx
                        location = New Tuple(Of String, Integer)("Vert_" & VIdx & ":Edge", VIdx)
                        Return False
                    End If
                Next
                For fIdx As Integer = 0 To cVertex.UsedBy.Count - 1
                    Dim fList As New List(Of Integer)(_facets(CType(cVertex.UsedBy(fIdx), Integer)).VertexPoints)
                    If fList.Contains(VIdx) = False Then
                        location = New Tuple(Of String, Integer)("Vert_" & VIdx & ":Facet", VIdx)
                        fIdx = fIdx
                        Return False
                    End If
                Next fIdx
            End If
        Next

        ' Endpoint pairs are stored with the smaller index first, so A-B and B-A collide.
        Dim uList As New Dictionary(Of Tuple(Of Integer, Integer), Integer)

        For eIdx As Integer = 0 To _edges.Length - 1
            Dim addpair As Tuple(Of Integer, Integer) = Nothing
            If _edges(eIdx).P(0) < _edges(eIdx).P(1) Then
                addpair = New Tuple(Of Integer, Integer)(_edges(eIdx).P(0), _edges(eIdx).P(1))
            ElseIf _edges(eIdx).P(0) > _edges(eIdx).P(1) Then
                addpair = New Tuple(Of Integer, Integer)(_edges(eIdx).P(1), _edges(eIdx).P(0))
            Else
                If _edges(eIdx).UseEdge Then
                    eIdx = eIdx
                    Return False
                Else
                    addpair = New Tuple(Of Integer, Integer)(_edges(eIdx).P(0), _edges(eIdx).P(1))
                End If
            End If

            If uList.ContainsKey(addpair) = False AndAlso _edges(eIdx).UseEdge Then
                uList.Add(addpair, eIdx)

            ElseIf _edges(eIdx).UseEdge Then
                eIdx = eIdx
                Return False
            End If
        Next

        ' Counts, for each edge, the used facets that list it while the edge is in use. An edge
        ' with no count passes.
        Dim edgeCounts(_edges.Length - 1) As Integer

        For fIdx As Integer = 0 To _facets.Length - 1
            If _facets(fIdx).UseFeature Then
                For eIdx As Integer = 0 To _facets(fIdx).Edge.Length - 1
                    If _edges(_facets(fIdx).Edge(eIdx)).UseEdge Then
                        edgeCounts(_facets(fIdx).Edge(eIdx)) += 1
                    End If
                Next
            End If
        Next

        For fidx As Integer = 0 To edgeCounts.Length - 1
            If edgeCounts(fidx) > 2 OrElse edgeCounts(fidx) = 1 Then
                fidx = fidx
                Return False
            End If
        Next

        Return True
    End Function

End Class

End Namespace
