' Handles the selection and visibility state of a mesh made of faces, edges and vertices, builds
' those lists from body geometry, and writes the faces back out as triangle data. GenerateLocals
' fills faces, edges and vertices from _bodies, _L_edges and _L_verts. Selection routines set
' isSelected flags and keep fSelections, vSelections and eSelections in step with them. Visibility
' routines set isVisible flags and then pack them into run lists (_visibleFaces, _visibleEdges,
' _visibleVertices) of (start, end) pairs, where an end of -1 marks a single index. The width
' routines walk those run lists, so the lists must be rebuilt after the flags change.
' CommitChanges turns each face into an STLData triangle.
Option Explicit On

Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Partial Public Class windowFixer2
    Inherits Window

#Region " Class Variables "

#End Region

#Region " Selections and Visibility "

    ''' <summary>
    ''' Returns the selected faces that have at least one unselected neighbour, which is the outer
    ''' ring of the selection. It reads isSelected rather than the list, so flags and list must
    ''' agree. Exit For adds each face at most once. Example: selected {1,2,3}, and face 3 touches
    ''' unselected face 7, so 3 is returned.
    ''' </summary>
    Private Function FindSelectionsPerimeter(ByRef CurrentlySelected As List(Of Integer)) As List(Of Integer)
        Dim FacetsToRemove As New List(Of Integer)

        For i = 0 To CurrentlySelected.Count - 1

            Dim Neighbors As New List(Of Integer)(faces(CurrentlySelected(i)).Neighbor)

            For j = 0 To Neighbors.Count - 1

                If faces(Neighbors(j)).isSelected = False Then
                    FacetsToRemove.Add(CurrentlySelected(i))
                    Exit For
                End If

            Next j

        Next i

        Return FacetsToRemove
    End Function

    ''' <summary>
    ''' Grows the selection by one ring. The reference normal is taken from the most recently added
    ''' selected face, with a 360-degree angle limit.
    ''' </summary>
    Private Sub ExpandSelection()

        If fSelections.Count = 0 Then Exit Sub

        ExpandSelectedFacets(faces(fSelections(fSelections.Count - 1)).Normal, 1, 360.0)

        UpdateDisplay(True, False, False)

        UpdateToolOptions()

    End Sub
    ''' <summary>
    ''' Shrinks the selection by one ring. The whole perimeter is found before any flag is cleared,
    ''' so deselecting a face in this pass cannot turn its inner neighbours into perimeter faces in
    ''' the same call.
    ''' </summary>
    Private Sub RetractSelection()

        If fSelections.Count = 0 Then Exit Sub

        Dim FacetsToRemove As List(Of Integer) = FindSelectionsPerimeter(fSelections)

        If FacetsToRemove.Count <> 0 Then

            For i = 0 To FacetsToRemove.Count - 1

                faces(FacetsToRemove(i)).isSelected = False

                ' Removes only the first matching entry, and Exit For stops the scan right after
                ' RemoveAt so the shifted list is not indexed further.
                For j = 0 To fSelections.Count - 1

                    If (fSelections(j) = FacetsToRemove(i)) Then

                        fSelections.RemoveAt(j)

                        Exit For

                    End If

                Next j

            Next i

            UpdateDisplay(True, False, False)

            UpdateToolOptions()

        End If

    End Sub
    ''' <summary>
    ''' Hides every face that is not selected, rebuilds the face runs and the edge and vertex
    ''' visibility from that reduced set, and then drops all selections.
    ''' </summary>
    Private Sub SelectionsToReducedDisplay()

        Dim sw As New Stopwatch

        sw.Start()

        For i = 0 To faces.Count - 1
            faces(i).isVisible = False
        Next i

        For i = 0 To fSelections.Count - 1
            faces(fSelections(i)).isVisible = True
        Next i

        UpdateVisibleFaceIndices()

        UpdateEdgeVertexDisplayData(True)

        sw.Stop()

        Dim tempM As Int64 = sw.ElapsedMilliseconds

        ' The selections are cleared only after the visibility data was built from them, because
        ' the visible set is derived from fSelections.
        ClearSelections(True, True, True, True)

    End Sub
    ''' <summary>
    ''' Adds one ring of neighbouring faces to the visible set using a fixed +Z reference normal,
    ''' then rebuilds all three run lists before the full redraw.
    ''' </summary>
    Private Sub GrowVisibility()

        ExpandVisibility(New Vector3D(0, 0, 1.0), 1)

        UpdateVisibleFaceIndices()

        UpdateEdgeVertexDisplayData()

        UpdateVisibleIndices()

        UpdateDisplay(True, True, True)

        UpdateToolOptions()

    End Sub
    ''' <summary>
    ''' Clears by scanning every vertex, edge and face, so it works even if the flags and lists
    ''' disagree, at a cost proportional to mesh size. Tool options are refreshed even when the
    ''' redraw is skipped.
    ''' </summary>
    Private Sub ClearSelections(Optional ByVal RunDisplayUpdate As Boolean = True)

        For i = 0 To vertices.Count - 1
            vertices(i).isSelected = False
        Next i

        For i = 0 To edges.Count - 1
            edges(i).isSelected = False
        Next i

        For i = 0 To faces.Count - 1
            faces(i).isSelected = False
        Next i

        fSelections.Clear()

        vSelections.Clear()

        eSelections.Clear()

        If RunDisplayUpdate = True Then UpdateDisplay(True, True, True)

        UpdateToolOptions()

    End Sub
    ''' <summary>
    ''' Touches only the elements listed in each chosen selection list, so the cost scales with the
    ''' selection size. It relies on the lists and flags agreeing.
    ''' </summary>
    Private Sub ClearSelections(ByVal ClearVertSel As Boolean, ByVal ClearEdgeSel As Boolean, ByVal ClearFaceSel As Boolean, Optional ByVal RunDisplayUpdate As Boolean = True)

        If ClearVertSel = True Then

            For i = 0 To vSelections.Count - 1
                vertices(vSelections(i)).isSelected = False
            Next i

            vSelections.Clear()

        End If

        If ClearEdgeSel = True Then

            For i = 0 To eSelections.Count - 1
                edges(eSelections(i)).isSelected = False
            Next i

            eSelections.Clear()

        End If

        If ClearFaceSel = True Then

            For i = 0 To fSelections.Count - 1
                faces(fSelections(i)).isSelected = False
            Next i

            fSelections.Clear()

        End If

        If RunDisplayUpdate = True Then UpdateDisplay(True, True, True)

        UpdateToolOptions()

    End Sub

    ''' <summary>
    ''' Maps each issue centroid to a face index. A result of -1 or below means no face was found
    ''' and the centroid is skipped. Each found face is made visible and selected, and Contains
    ''' keeps fSelections free of duplicates.
    ''' </summary>
    Private Sub SelectAllIssues()

        Dim IssueFacets As New List(Of Integer)
        Dim faceIndx As Integer

        Dim DataStorage As New Dictionary(Of Point3D, Integer)

        DataStorage = Nothing

        For i = 0 To _issueCentroids.Count - 1

            faceIndx = GetFacetIndexFromIssueLoc(_issueCentroids(i), DataStorage)

            If faceIndx > -1 Then
                IssueFacets.Add(faceIndx)
            End If

        Next i

        For i = 0 To IssueFacets.Count - 1

            faceIndx = IssueFacets(i)

            faces(faceIndx).isVisible = True

            faces(faceIndx).isSelected = True

            If fSelections.Contains(faceIndx) = False Then
                fSelections.Add(faceIndx)
            End If

        Next i

        ' Faces may have just become visible, so edge and vertex visibility is recomputed from the
        ' visible faces before the redraw.
        UpdateEdgeVertexDisplayData(True)

        UpdateDisplay(True, False, False)

    End Sub
    ''' <summary>
    ''' Uses the same centroid-to-face lookup as SelectAllIssues but only deselects the faces. Their
    ''' visibility is left as it is. Remove drops the first occurrence, which is enough because
    ''' selection adds skip duplicates.
    ''' </summary>
    Private Sub ClearAllIssues()

        Dim IssueFacets As New List(Of Integer)
        Dim faceIndx As Integer

        Dim DataStorage As New Dictionary(Of Point3D, Integer)

        DataStorage = Nothing

        For i = 0 To _issueCentroids.Count - 1

            faceIndx = GetFacetIndexFromIssueLoc(_issueCentroids(i), DataStorage)

            If faceIndx > -1 Then IssueFacets.Add(faceIndx)

        Next i

        For i = 0 To IssueFacets.Count - 1

            faceIndx = IssueFacets(i)

            faces(faceIndx).isSelected = False

            If fSelections.Contains(faceIndx) Then
                fSelections.Remove(faceIndx)
            End If

        Next i

        UpdateDisplay(True, False, False)

    End Sub
    ''' <summary>
    ''' Builds _visibleFaces directly as one run covering every face instead of scanning the flags.
    ''' Example: 5 faces give (0,4), and 1 face gives (0,0), which GetVisibleIndices also reads as
    ''' just index 0. An empty mesh leaves an empty list. The selections are cleared without a
    ''' redraw so the display is drawn only once.
    ''' </summary>
    Public Sub ShowAllData()

        For i = 0 To faces.Count - 1
            faces(i).isVisible = True
        Next

        _visibleFaces = New List(Of Tuple(Of Integer, Integer))
        If faces.Count > 0 Then _visibleFaces.Add(New Tuple(Of Integer, Integer)(0, faces.Count - 1))

        UpdateEdgeVertexDisplayData()

        ClearSelections(False)

        UpdateDisplay()

        fSelections.Clear()
        vSelections.Clear()
        eSelections.Clear()

        UpdateToolOptions()

    End Sub
    ''' <summary>
    ''' Expands the run list into single indices. Example: (2,4) and (7,-1) give 2, 3, 4, 7. Returns
    ''' Nothing if the face runs were never built.
    ''' </summary>
    Private Function GetVisibleIndices() As List(Of Integer)

        If _visibleFaces Is Nothing Then Return Nothing

        Dim out As New List(Of Integer)
        Dim t As Tuple(Of Integer, Integer)

        For i = 0 To _visibleFaces.Count - 1

            t = _visibleFaces(i)

            If t.Item2 = -1 Then
                out.Add(t.Item1)
            Else
                For j = t.Item1 To t.Item2
                    out.Add(j)
                Next
            End If

        Next

        Return out

    End Function
    ''' <summary>
    ''' Rebuilds all three run lists from the current isVisible flags. None of them depends on
    ''' another, so their order does not matter.
    ''' </summary>
    Private Sub UpdateVisibleIndices()

        UpdateVisibleVertexIndices()
        UpdateVisibleEdgeIndices()
        UpdateVisibleFaceIndices()

    End Sub
    ''' <summary>
    ''' Run-length encodes the face visibility flags. sInd holds the start of the open run and ind
    ''' its last visible index, and a hidden face closes the open run. Example: visible, visible,
    ''' hidden, visible, hidden, hidden, visible, visible gives (0,1), (3,-1), (6,7).
    ''' </summary>
    Private Sub UpdateVisibleFaceIndices()

        ' With zero faces the upper bound is -1, which makes an empty array, so the scan does
        ' nothing and the list stays empty.
        Dim tempArr(faces.Count - 1) As Boolean

        For i = 0 To faces.Count - 1
            tempArr(i) = faces(i).isVisible
        Next

        _visibleFaces = New List(Of Tuple(Of Integer, Integer))

        Dim sInd As Integer = -1
        Dim ind As Integer = -1

        For i = 0 To tempArr.Length - 1

            If tempArr(i) = True Then

                ind = i

                If sInd = -1 Then
                    sInd = i
                End If

            Else

                If ind > -1 Then

                    If sInd <> ind Then
                        _visibleFaces.Add(New Tuple(Of Integer, Integer)(sInd, ind))
                    Else
                        _visibleFaces.Add(New Tuple(Of Integer, Integer)(sInd, -1))
                    End If

                    ind = -1
                    sInd = -1

                End If


            End If

        Next

        ' Closes a run that reaches the last index, since no hidden face came after it to close it
        ' inside the loop.
        If ind > -1 AndAlso sInd <> ind Then
            _visibleFaces.Add(New Tuple(Of Integer, Integer)(sInd, ind))
        ElseIf ind > -1 AndAlso sInd = ind Then
            _visibleFaces.Add(New Tuple(Of Integer, Integer)(sInd, -1))
        End If

    End Sub
    ''' <summary>
    ''' Same run encoding as for faces, applied to edge visibility.
    ''' </summary>
    Private Sub UpdateVisibleEdgeIndices()

        Dim tempArr(edges.Count - 1) As Boolean

        For i = 0 To edges.Count - 1
            tempArr(i) = edges(i).isVisible
        Next

        _visibleEdges = New List(Of Tuple(Of Integer, Integer))

        Dim sInd As Integer = -1
        Dim ind As Integer = -1

        For i = 0 To tempArr.Length - 1

            If tempArr(i) = True Then

                ind = i

                If sInd = -1 Then
                    sInd = i
                End If

            Else

                If ind > -1 Then

                    If sInd <> ind Then
                        _visibleEdges.Add(New Tuple(Of Integer, Integer)(sInd, ind))
                    Else
                        _visibleEdges.Add(New Tuple(Of Integer, Integer)(sInd, -1))
                    End If

                    ind = -1
                    sInd = -1

                End If


            End If

        Next

        If ind > -1 AndAlso sInd <> ind Then
            _visibleEdges.Add(New Tuple(Of Integer, Integer)(sInd, ind))
        ElseIf ind > -1 AndAlso sInd = ind Then
            _visibleEdges.Add(New Tuple(Of Integer, Integer)(sInd, -1))
        End If

    End Sub
    ''' <summary>
    ''' Same run encoding as for faces, applied to vertex visibility.
    ''' </summary>
    Private Sub UpdateVisibleVertexIndices()

        Dim tempArr(vertices.Count - 1) As Boolean

        For i = 0 To vertices.Count - 1
            tempArr(i) = vertices(i).isVisible
        Next

        _visibleVertices = New List(Of Tuple(Of Integer, Integer))

        Dim sInd As Integer = -1
        Dim ind As Integer = -1

        For i = 0 To tempArr.Length - 1

            If tempArr(i) = True Then

                ind = i

                If sInd = -1 Then
                    sInd = i
                End If

            Else

                If ind > -1 Then

                    If sInd <> ind Then
                        _visibleVertices.Add(New Tuple(Of Integer, Integer)(sInd, ind))
                    Else
                        _visibleVertices.Add(New Tuple(Of Integer, Integer)(sInd, -1))
                    End If

                    ind = -1
                    sInd = -1

                End If


            End If

        Next

        If ind > -1 AndAlso sInd <> ind Then
            _visibleVertices.Add(New Tuple(Of Integer, Integer)(sInd, ind))
        ElseIf ind > -1 AndAlso sInd = ind Then
            _visibleVertices.Add(New Tuple(Of Integer, Integer)(sInd, -1))
        End If


    End Sub
    ''' <summary>
    ''' In each step, neighbours of every visible face are gathered, duplicates are removed, and the
    ''' result plus the current visible faces is marked visible. From the second step on, the run
    ''' lists are rebuilt first so that newly shown faces become the front for the next step.
    ''' </summary>
    Private Sub ExpandVisibility(ReferenceNormal As Vector3D, Optional NumberOfSteps As Integer = 1)

        Dim visIndices As New List(Of Integer)(GetVisibleIndices())

        If visIndices Is Nothing OrElse visIndices.Count = 0 Then
            UpdateVisibleIndices()
            visIndices = New List(Of Integer)(GetVisibleIndices())
        End If

        For i = 0 To NumberOfSteps - 1

            If i > 0 Then
                UpdateVisibleIndices()
                visIndices = New List(Of Integer)(GetVisibleIndices())
            End If

            Dim tempNList As List(Of Integer) = FindNeighbors(visIndices, ReferenceNormal, 360.0)

            If tempNList.Count = 0 Then Exit For

            ' Removes duplicates while keeping first-seen order. Contains is a linear search, so
            ' this grows quadratically with the neighbour count.
            Dim tempNCopy As New List(Of Integer)(tempNList)

            tempNList.Clear()
            tempNList.Add(tempNCopy(0))

            For j = 1 To tempNCopy.Count - 1
                If tempNList.Contains(tempNCopy(j)) = False Then
                    tempNList.Add(tempNCopy(j))
                End If
            Next

            ' Faces that were already visible are merged in. Setting their flag again leaves them
            ' unchanged.
            For j = 0 To visIndices.Count - 1
                If tempNList.Contains(visIndices(j)) Then
                Else
                    tempNList.Add(visIndices(j))
                End If
            Next

            If tempNList.Count = 0 Then Exit For

            For j = 0 To tempNList.Count - 1
                faces(tempNList(j)).isVisible = True
            Next

        Next i

    End Sub
    ''' <summary>
    ''' A NumberOfSteps of -1 allows up to faces.Count steps, which in practice runs until a step
    ''' finds no neighbours. fSelections grows inside the loop and is passed whole each time, so
    ''' every step searches from the entire current selection. Newly selected faces are also made
    ''' visible.
    ''' </summary>
    Private Sub ExpandSelectedFacets(ReferenceNormal As Vector3D, Optional NumberOfSteps As Integer = 1, Optional AngleLimit As Double = 360.0)

        If fSelections.Count = 0 Then Exit Sub

        Dim tempStepCount As Integer

        If NumberOfSteps = -1 Then
            tempStepCount = faces.Count
        Else
            tempStepCount = NumberOfSteps
        End If

        For i = 0 To tempStepCount - 1

            Dim tempNList As List(Of Integer) = FindNeighbors(fSelections, ReferenceNormal, AngleLimit)

            If tempNList.Count = 0 Then Exit For 'we didn't find any neighbors. 

            For j = 0 To tempNList.Count - 1

                With faces(tempNList(j))
                    .isSelected = True
                    .isVisible = True

                    If fSelections.Contains(tempNList(j)) = False Then
                        fSelections.Add(tempNList(j))
                    End If
                End With

            Next j

        Next i

    End Sub

#End Region

#Region " Initialization Functions "

    ''' <summary>
    ''' Creates one vertex per input vertex and one edge per input edge, keeping the input order so
    ''' indices carry over. The first pass adds the first triangle of each feature. The second pass
    ''' appends every further triangle and groups those triangles with their feature's first
    ''' triangle. Example: features A, B, C where B has six edge entries give faces 0, 1, 2, then
    ''' B's extra triangle becomes face 3, and faces 1 and 3 each get the group [3,1].
    ''' </summary>
    Private Sub GenerateLocals()

        Dim iB, [iF], i, k, v1Indx, v2Indx, lastB As Integer

        Dim tempB() As modMeshClasses.BodyGeom = _bodies.Clone
        Dim tempE() As modMeshClasses.EdgeGeom = _L_edges.Clone()
        Dim tempV() As modMeshClasses.Vertex = _L_verts.Clone()

        lastB = _bodies.Length - 1

        faces = New List(Of gFace)
        edges = New List(Of gEdge)
        vertices = New List(Of gVertex)


        Dim refPoint As Point3D
        For k = 0 To tempV.Length - 1

            refPoint = tempV(k).Location

            vertices.Add(New gVertex(refPoint, vSize))

        Next

        For [iF] = 0 To tempE.Length - 1

            v1Indx = tempE([iF]).P(0)
            v2Indx = tempE([iF]).P(1)

            Dim vLoc1 As Point3D = tempV(v1Indx).Location

            Dim vLoc2 As Point3D = tempV(v2Indx).Location

            Dim cPoint As Point3D = AvgPoint(vLoc1, vLoc2)

            Dim tempGEdge As New gEdge(v1Indx, v2Indx, vLoc1, vLoc2, eSize)

            tempGEdge.isUsed = tempE([iF]).UseEdge

            edges.Add(tempGEdge)

        Next [iF]


        ' Feature order here matches the order used in the second pass, so the Nth feature's first
        ' triangle is face N.
        For iB = 0 To lastB

            For [iF] = 0 To tempB(iB).Feature.Length - 1

                Dim tempF As modMeshClasses.FeatureGeom = tempB(iB).Feature([iF])

                Dim tempEArr As Integer() = New Integer() {tempF.Edge(0), tempF.Edge(1), tempF.Edge(2)}

                Dim tempEBool As Boolean() = New Boolean() {tempF.EdgeFlip(0), tempF.EdgeFlip(1), tempF.EdgeFlip(2)}

                Dim tempGFace As New gFace(tempEArr, tempEBool, tempF.Normal)

                Dim fPoint As Point3D = GetCentroid(tempV(tempF.VertexPoints(0)).Location, tempV(tempF.VertexPoints(1)).Location, tempV(tempF.VertexPoints(2)).Location)

                tempGFace.RefPoint = fPoint

                tempGFace.VertList = New List(Of Integer)

                For i = 0 To 2
                    tempGFace.VertList.Add(tempF.VertexPoints(i))
                Next i

                faces.Add(tempGFace)

                tempF = Nothing

            Next [iF]

        Next iB

        Dim FacetGrouping As New Dictionary(Of Integer, List(Of Integer))

        ' ind counts features across all bodies in the same order as the first pass, so it equals
        ' the face index of each feature's first triangle and can serve as the grouping key.
        Dim ind As Integer = 0

        For iB = 0 To lastB

            For [iF] = 0 To tempB(iB).Feature.Length - 1

                Dim tempFeat As modMeshClasses.FeatureGeom = tempB(iB).Feature([iF])

                If tempFeat.Edge.Length > 3 Then

                    Dim tempList As New List(Of Integer)

                    ' Extra triangles follow in blocks of three edge entries, and VertexPoints and
                    ' EdgeFlip use the same positions.
                    For k = 3 To tempFeat.Edge.Length - 1 Step 3

                        Dim tempEArr As Integer() = New Integer() {tempFeat.Edge(k), tempFeat.Edge(k + 1), tempFeat.Edge(k + 2)}

                        Dim tempEBool As Boolean() = New Boolean() {tempFeat.EdgeFlip(k), tempFeat.EdgeFlip(k + 1), tempFeat.EdgeFlip(k + 2)}

                        Dim tempGFace As New gFace(tempEArr, tempEBool, tempFeat.Normal)

                        Dim fPoint As Point3D = GetCentroid(tempV(tempFeat.VertexPoints(k)).Location, tempV(tempFeat.VertexPoints(k + 1)).Location, tempV(tempFeat.VertexPoints(k + 2)).Location)

                        tempGFace.RefPoint = fPoint

                        tempGFace.VertList = New List(Of Integer)

                        For i = k To k + 2
                            tempGFace.VertList.Add(tempFeat.VertexPoints(i))
                        Next i

                        ' faces.Count read before Add is the index the new face will get.
                        tempList.Add(faces.Count)

                        faces.Add(tempGFace)

                    Next k

                    FacetGrouping.Add(ind, tempList)

                End If

                tempFeat = Nothing

                ind = ind + 1

            Next [iF]

        Next iB

        If FacetGrouping.Count > 0 Then

            For i = 0 To faces.Count - 1

                Dim tempList As New List(Of Integer)

                ' TryGetValue hands back the stored list itself. Adding the first triangle's index
                ' to it is safe because each key is visited only once.
                If FacetGrouping.TryGetValue(i, tempList) = True Then

                    tempList.Add(i)

                    For j = 0 To tempList.Count - 1
                        faces(tempList(j)).isGrouped = True
                        ' Each member receives its own copy of the group list.
                        faces(tempList(j)).Group = New List(Of Integer)(tempList)
                    Next j

                End If

            Next i

        End If

    End Sub

#End Region

#Region " Display Functions "

    ''' <summary>
    ''' The factor compounds: 2 and then 0.5 returns the original size. The refresh reapplies widths
    ''' using the current run lists and redraws with only the second flag set.
    ''' </summary>
    Private Sub ModifyEdgeDisplaySize(ByVal SizeFactor As Double, Optional ByVal RefreshDisplay As Boolean = True)

        eSize *= SizeFactor

        If RefreshDisplay = True Then
            UpdateEdgeVertexDisplayData(False)
            UpdateDisplay(False, True, False)
        End If

    End Sub
    ''' <summary>
    ''' Same as the edge version, but for vertex size, and the redraw sets only the third flag.
    ''' </summary>
    Private Sub ModifyVertexDisplaySize(ByVal SizeFactor As Double, Optional ByVal RefreshDisplay As Boolean = True)

        vSize *= SizeFactor

        If RefreshDisplay = True Then
            UpdateEdgeVertexDisplayData(False)
            UpdateDisplay(False, False, True)
        End If

    End Sub

    ''' <summary>
    ''' For each element kind that is shown, visibility is first derived from the visible faces,
    ''' then the run list is optionally rebuilt, and then widths are applied by walking that list.
    ''' If the list is not rebuilt, widths go to the indices from the previous build. Kinds that are
    ''' not shown are left untouched, and a garbage collection is forced at the end.
    ''' </summary>
    Private Sub UpdateEdgeVertexDisplayData(Optional ByVal UpdateVisibilityLists As Boolean = True)

        If _showVertices = True Then
            UpdateVertexDisplayData()
            If UpdateVisibilityLists = True Then UpdateVisibleVertexIndices()
            UpdateVertexDisplaySize()
        End If


        If _showEdges = True Then
            UpdateEdgeDisplayData()
            If UpdateVisibilityLists = True Then UpdateVisibleEdgeIndices()
            UpdateEdgeDisplaySize()
        End If

        GC.Collect()

    End Sub
    ''' <summary>
    ''' A vertex is visible only when some visible face lists it. Faces with no vertex list, and
    ''' indices at or beyond vertices.Count, are skipped.
    ''' </summary>
    Private Sub UpdateVertexDisplayData()

        For i = 0 To vertices.Count - 1
            vertices(i).isVisible = False
        Next

        For i = 0 To faces.Count - 1

            If faces(i).isVisible = True Then

                If faces(i).VertList Is Nothing = False Then
                    Dim vertList As New List(Of Integer)(faces(i).VertList)

                    For j = 0 To vertList.Count - 1

                        If vertList(j) < vertices.Count Then
                            vertices(vertList(j)).isVisible = True
                        End If
                    Next

                End If

            End If

        Next

    End Sub
    ''' <summary>
    ''' For grouped faces, an edge is hidden when the first two faces using it both belong to the
    ''' group, so a multi-triangle feature shows only its outline. Example: an edge used by faces 1
    ''' and 3 in group [3,1] is hidden. Later faces can set an edge again, so the last visible face
    ''' to touch it decides.
    ''' </summary>
    Private Sub UpdateEdgeDisplayData()

        For i = 0 To edges.Count - 1
            edges(i).isVisible = False
        Next

        For i = 0 To faces.Count - 1

            If faces(i).isVisible = True Then

                With faces(i)

                    If .isGrouped = True Then

                        For j = 0 To .Edge.Length - 1

                            Dim temp As New List(Of Integer)(edges(.Edge(j)).usedBy)

                            If temp.Count > 1 AndAlso .Group.Contains(temp(0)) AndAlso .Group.Contains(temp(1)) Then
                                edges(.Edge(j)).isVisible = False
                            Else
                                edges(.Edge(j)).isVisible = True
                            End If


                        Next j

                    Else

                        For j = 0 To .Edge.Length - 1
                            edges(.Edge(j)).isVisible = True
                        Next j

                    End If

                End With

            End If

        Next

    End Sub
    ''' <summary>
    ''' Applies vSize only to vertices in the visible runs. Hidden vertices keep whatever width they
    ''' had.
    ''' </summary>
    Private Sub UpdateVertexDisplaySize()

        For i = 0 To _visibleVertices.Count - 1

            Dim t As Tuple(Of Integer, Integer) = _visibleVertices(i)

            If t.Item2 > -1 Then

                For j = t.Item1 To t.Item2
                    vertices(j).Width = vSize
                Next

            Else
                vertices(t.Item1).Width = vSize
            End If

        Next

    End Sub
    ''' <summary>
    ''' Applies eSize only to edges in the visible runs. Hidden edges keep whatever width they had.
    ''' </summary>
    Private Sub UpdateEdgeDisplaySize()

        For i = 0 To _visibleEdges.Count - 1

            Dim t As Tuple(Of Integer, Integer) = _visibleEdges(i)

            If t.Item2 > -1 Then

                For j = t.Item1 To t.Item2
                    edges(j).Width = eSize
                Next

            Else
                edges(t.Item1).Width = eSize
            End If

        Next

    End Sub

#End Region

#Region " Other Functions "

    ''' <summary>
    ''' Calls UpdateFaceVertices first, then builds one triangle per face, in face order, from the
    ''' RefPoint of its three listed vertices. The face normal is repeated for all three corners and
    ''' every corner is coloured light gray. Each face must list three valid vertex indices. Zero
    ''' faces give an empty array.
    ''' </summary>
    Private Sub CommitChanges()

        UpdateFaceVertices()

        Dim tempSTL(faces.Count - 1) As modMeshClasses.STLData

        For i = 0 To faces.Count - 1

            tempSTL(i) = New modMeshClasses.STLData()

            With tempSTL(i)

                .Color = {Colors.LightGray, Colors.LightGray, Colors.LightGray}

                .Normal = {faces(i).Normal, faces(i).Normal, faces(i).Normal}

                .P = {vertices(faces(i).VertList(0)).RefPoint, vertices(faces(i).VertList(1)).RefPoint, vertices(faces(i).VertList(2)).RefPoint}

            End With

        Next

        STLData = tempSTL

    End Sub

#End Region

End Class
