Option Compare Text

Imports System.Math
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Partial Public Class windowFixer2
    Inherits Window

    ''' <summary>
    ''' Selects the edge nearest the click when the hit lies close to one side of the triangle.
    ''' Returns False when it is not near a side, when the midpoint is not in _edgeDict, or when
    ''' nothing changed, so no redraw happens then.
    ''' </summary>
    Private Function EdgeClick(ByRef VWeight() As Double, ByRef SVertices() As Point3D, ByRef Centroid As Point3D,
                               Optional VLimit As Double = 0.01) As Boolean

        Dim ClickPts(1) As Point3D
        Dim ClickCenter As Point3D
        Dim tmpCount As Integer = eSelections.Count
        ' Snapshot of the selection before the click, compared at the end to skip a redraw when
        ' nothing changed.
        Dim tmpSel As New List(Of Integer)(eSelections)

        ' VWeight holds one weight per vertex of the hit triangle, and a small weight means the
        ' click lies near the opposite side. With VLimit 0.01 and weights (0.005, 0.6, 0.395), the
        ' side from SVertices(1) to SVertices(2) is taken. Near a corner two weights are small,
        ' and the lower index is tested first.
        If VWeight(0) < VLimit Then
            ClickCenter = AvgPoint(SVertices(1), SVertices(2))
            ClickPts(0) = SVertices(1)
            ClickPts(1) = SVertices(2)
        ElseIf VWeight(1) < VLimit Then
            ClickCenter = AvgPoint(SVertices(0), SVertices(2))
            ClickPts(0) = SVertices(0)
            ClickPts(1) = SVertices(2)
        ElseIf VWeight(2) < VLimit Then
            ClickCenter = AvgPoint(SVertices(0), SVertices(1))
            ClickPts(0) = SVertices(0)
            ClickPts(1) = SVertices(1)
        Else
            Return False
        End If

        Dim VertPtr As Integer

        'the eSelections list is used to store the indices to the edges array 
        'that represent the selected (or highlighted) edges for display

        If Not _edgeDict.TryGetValue(ClickCenter, VertPtr) Then Return False

        'now, holding down the SHIFT key will enable the selection of multiple edge objects
        Dim tSel As Integer
        Dim faceSelFound As Boolean = False
        Dim edgeSelFound As Boolean = False
        If selMode = 0 Then
            If Keyboard.Modifiers = ModifierKeys.Shift Then
                'we are removing an edge object from the selection

                'first step is to find the ptr to the select list...
                edges(VertPtr).isSelected = False
                'and then remove said ptr 
                For tSel = 0 To eSelections.Count - 1
                    If eSelections(tSel) = VertPtr Then
                        ' Leaving the loop right after RemoveAt keeps the index valid. A second
                        ' copy cannot exist, since adds check Contains.
                        eSelections.RemoveAt(tSel)
                        Exit For
                    End If
                Next
            Else
                'otherwise, add it to the list...
                edges(VertPtr).isSelected = True
                If Not eSelections.Contains(VertPtr) Then eSelections.Add(VertPtr)
            End If
        ElseIf selMode = 1 Then
            If Keyboard.Modifiers = ModifierKeys.Shift Then
                'if we are attempting to add the edge to the selection 
                'we need to check to see if the edge is already selected
                If eSelections.Contains(VertPtr) Then
                    'if it is, we will deselect it here
                    edges(VertPtr).isSelected = False
                    For tSel = 0 To eSelections.Count - 1
                        If eSelections(tSel) = VertPtr Then
                            eSelections.RemoveAt(tSel)
                            Exit For
                        End If
                    Next
                Else
                    'otherwise, add it...
                    edges(VertPtr).isSelected = True
                    If Not eSelections.Contains(VertPtr) Then eSelections.Add(VertPtr)
                End If
            Else
                'if we are starting a new selection,
                'we will need to clear the current selections first
                For tSel = 0 To eSelections.Count - 1
                    edges(eSelections(tSel)).isSelected = False
                Next
                eSelections.Clear()
                edges(VertPtr).isSelected = True
                eSelections.Add(VertPtr)

                ' Record, before clearing, whether any vertex or facet was selected. Both flags go
                ' to UpdateDisplay and force a redraw below even when the edge list ends up the
                ' same.
                faceSelFound = vSelections.Count > 0
                edgeSelFound = fSelections.Count > 0
                For tSel = 0 To vSelections.Count - 1
                    vertices(vSelections(tSel)).isSelected = False
                Next
                vSelections.Clear()
                For tSel = 0 To fSelections.Count - 1
                    faces(fSelections(tSel)).isSelected = False
                Next
                fSelections.Clear()
            End If
        End If

        ' This is an exact match, so Shift+Alt does not trigger the loop. It runs after the
        ' selection step, so in mode 1 a plain Alt click first replaces the selection with this
        ' edge and then adds the loop.
        If Keyboard.Modifiers = ModifierKeys.Alt Then
            SelectEdgeLoop(VertPtr)
        End If

        'we should also check to see if we need to refresh the display ... don't want to do that 
        'if there is no change...!
        If tmpCount = eSelections.Count AndAlso tmpSel.SequenceEqual(eSelections) _
            AndAlso Not faceSelFound AndAlso Not edgeSelFound Then Return False
        'and then redraw the view port with the selected edges highlighted
        UpdateDisplay(edgeSelFound, True, faceSelFound)
        UpdateToolOptions()

        Return True
    End Function

    ''' <summary>
    ''' Selects the facet whose centroid is Centroid, together with every facet of its group,
    ''' according to selMode and the Shift and Alt keys. Nothing happens when the centroid is not in
    ''' _faceDict. Unlike EdgeClick, every hit redraws, even without a change.
    ''' </summary>
    Private Sub FacetClick(ByRef Centroid As Point3D)
        Dim VertPtr As Integer

        If _faceDict.TryGetValue(Centroid, VertPtr) Then
            ' Guards against a dictionary entry that points past the end of faces.
            If VertPtr > faces.Count - 1 Then Exit Sub
            Dim ClickedFacet As Integer = VertPtr

            'the facet is selected together with its group, if it belongs to one
            Dim EdgePtr As Integer
            Dim faceSelFound = False
            Dim edgeSelFound = False
            Dim tList As New List(Of Integer)
            ' tList is a copy of the group, so the loops below never change the group itself. The
            ' clicked facet is appended if the group lacks it.
            If faces(VertPtr).isGrouped Then tList = New List(Of Integer)(faces(VertPtr).Group)
            If Not tList.Contains(VertPtr) Then tList.Add(VertPtr)

            'do we clear out the current selection or do we add and remove from it...
            'the shift key will toggle facet selections on the screen, 
            'so the user doesn't have to hunt/peck the tiny little triangle to get add/remove it.
            If selMode = 0 Then
                'in shift select mode 0, selection is a multi select type, and pressing the 
                'shift key indicates we should toggle the select off..
                If Keyboard.Modifiers = ModifierKeys.Shift Then
                    'we don't really need to remember that order of our selection, 
                    'we just need to get rid of any trace of this facet from our selectionCollection
                    For EdgePtr = 0 To tList.Count - 1

                        ' VertPtr is reused as the loop variable. After the loops it holds the
                        ' last facet in tList, so SelectSimilarFacets receives ClickedFacet
                        ' instead.
                        VertPtr = tList(EdgePtr)
                        faces(VertPtr).isSelected = False
                        For i = 0 To fSelections.Count - 1
                            If fSelections(i) = VertPtr Then
                                fSelections.RemoveAt(i)
                                Exit For
                            End If
                        Next
                    Next
                Else
                    For EdgePtr = 0 To tList.Count - 1
                        VertPtr = tList(EdgePtr)
                        faces(VertPtr).isSelected = True
                        If Not fSelections.Contains(VertPtr) Then fSelections.Add(VertPtr)
                    Next
                End If
            ElseIf selMode = 1 Then
                'in shift select mode 1, selection is a single click select, 
                'so just clicking on the triangle selects it - 
                'holding the SHIFT key adds/removes the new selection..

                If Keyboard.Modifiers = ModifierKeys.Shift Then
                    'we don't really need to remember that order of our selection, 
                    'we just need to get rid of any trace of this facet from our selectionCollection
                    If fSelections.Contains(VertPtr) Then

                        ' Whether the group is removed or added depends only on whether the
                        ' clicked facet was selected. The whole group then follows it.
                        For EdgePtr = 0 To tList.Count - 1
                            VertPtr = tList(EdgePtr)
                            faces(VertPtr).isSelected = False
                            For i = 0 To fSelections.Count - 1
                                If fSelections(i) = VertPtr Then
                                    fSelections.RemoveAt(i)
                                    Exit For
                                End If
                            Next
                        Next
                    Else
                        For EdgePtr = 0 To tList.Count - 1
                            VertPtr = tList(EdgePtr)
                            faces(VertPtr).isSelected = True
                            If Not fSelections.Contains(VertPtr) Then fSelections.Add(VertPtr)
                        Next
                    End If
                Else
                    'if we are starting a new selection,
                    'we will need to clear the faces first
                    For i = 0 To fSelections.Count - 1
                        faces(fSelections(i)).isSelected = False
                    Next
                    fSelections.Clear()

                    For EdgePtr = 0 To tList.Count - 1
                        VertPtr = tList(EdgePtr)
                        faces(VertPtr).isSelected = True
                        fSelections.Add(VertPtr)
                    Next

                    ' Record, before clearing them, whether vertices or edges were selected, so
                    ' UpdateDisplay redraws them.
                    faceSelFound = vSelections.Count > 0
                    edgeSelFound = eSelections.Count > 0

                    'then clear out all other selections...
                    For i = 0 To eSelections.Count - 1
                        edges(eSelections(i)).isSelected = False
                    Next
                    eSelections.Clear()

                    For i = 0 To vSelections.Count - 1
                        vertices(vSelections(i)).isSelected = False
                    Next
                    vSelections.Clear()
                End If
            End If
            ' This is an exact Alt match, as in EdgeClick. The expansion starts from the clicked
            ' facet.
            If Keyboard.Modifiers = ModifierKeys.Alt Then
                SelectSimilarFacets(ClickedFacet)
            End If

            'and then redraw the view port with the selected facets highlighted
            'no need to update normal data here...
            UpdateDisplay(True, edgeSelFound, faceSelFound)
            UpdateToolOptions()
        End If
    End Sub

    ''' <summary>
    ''' Sets the info label and enables or dims each selection and tool button from the current
    ''' counts of selected vertices, edges and facets. Call it after any change to the selection
    ''' lists.
    ''' </summary>
    Private Sub UpdateToolOptions()
        Dim eSelCount As Integer
        Dim fSelCount As Integer
        Dim vSelCount As Integer
        'we check the current selection and make determinations about how to display the tool options
        Try
            ' If any list is Nothing, all three counts fall back to zero, which disables every
            ' button that needs a selection.
            eSelCount = eSelections.Count
            fSelCount = fSelections.Count
            vSelCount = vSelections.Count
        Catch ex As Exception
            eSelCount = 0
            fSelCount = 0
            vSelCount = 0
        End Try

        'disabled buttons are shown partly transparent
        Dim dbuttonSeeThru As Double = 0.5
        Try

            ' The label is cleared first, and the conditions below exclude one another. It
            ' therefore shows at most one value, and stays empty for mixed selections or on error.
            lblInfoMain.Content = ""
            If vSelCount = 1 And fSelCount = 0 And eSelCount = 0 Then
                'we can now write out the location of the point in question to the dialog. 
                'not normally very useful unless it is the only thing selected
                Dim P1 As Point3D = vertices(vSelections(0)).RefPoint
                ' Scientific format with three decimals: 1234 shows as 1.234E03 and 0.00512 as
                ' 5.120E-03.
                lblInfoMain.Content = "Loc: " & Format(P1.X, "0.000E00") _
                   & "/" & Format(P1.Y, "0.000E00") _
                   & "/" & Format(P1.Z, "0.000E00")
            End If
            If vSelCount = 2 And fSelCount = 0 And eSelCount = 0 Then
                'display the length here, linear distance between the two points!
                lblInfoMain.Content = "Len: " & Format(
                    Point3D.Subtract _
                       (vertices(vSelections(0)).RefPoint,
                        vertices(vSelections(1)).RefPoint).Length, "0.000E00")
            End If
            'then individual edge length - that only applies if just one edge is selected. 
            If vSelCount = 0 And fSelCount = 0 And eSelCount = 1 Then
                lblInfoMain.Content = "Len: " & Format(
                    Point3D.Subtract _
                        (vertices(edges(eSelections(0)).P0).RefPoint,
                         vertices(edges(eSelections(0)).P1).RefPoint).Length, "0.000E00")
            End If
            If vSelCount = 0 And fSelCount = 1 And eSelCount = 0 Then
                'if only one facet is selected, show its area
                Dim v0 As Point3D = vertices(faces(fSelections(0)).VertList(0)).RefPoint
                Dim v1 As Point3D = vertices(faces(fSelections(0)).VertList(1)).RefPoint
                Dim v2 As Point3D = vertices(faces(fSelections(0)).VertList(2)).RefPoint
                ' The area is half the length of the cross product of two sides. With v0=(0,0,0),
                ' v1=(2,0,0) and v2=(0,3,0), the cross product is (0,0,6), its length 6, so the
                ' area is 3.
                Dim Area As Double = Vector3D.CrossProduct(Point3D.Subtract(v1, v0), Point3D.Subtract(v2, v0)).Length / 2
                lblInfoMain.Content = "Area: " & Format(Area, "0.000E00")
            End If

        Catch ex As Exception

        End Try

        ' All buttons share one Try. If a name yields no Button, the cast or the IsEnabled call
        ' throws, and every button after it keeps its previous state.
        Try
            If fSelCount > 0 Then
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Sel_Expand"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
                BTN = DirectCast(GetToolBarButtonObject("Sel_FloodFacet"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Sel_Expand"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
                BTN = DirectCast(GetToolBarButtonObject("Sel_FloodFacet"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If

            If fSelCount > 0 Then
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Vis_SelOnly"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Vis_SelOnly"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If

            'a Button is DISABLED if there is No Way it can be used in the 
            'current selection state...

            If fSelCount > 0 OrElse eSelCount > 0 OrElse vSelCount > 0 Then
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Sel_Clear"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Sel_Clear"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If

            ' Shrinking needs at least two selected facets.
            If fSelCount > 1 Then
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Sel_Shrink"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Sel_Shrink"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If

            If eSelCount > 0 Then
                Dim edgeEmpty As Boolean = False
                Dim ptr As Integer
                For ptr = 0 To eSelections.Count - 1
                    ' An edge used by exactly one facet lies on an open boundary. A selected edge
                    ' whose usedBy is Nothing counts as closed.
                    If edges(eSelections(ptr)).usedBy IsNot Nothing _
                        AndAlso edges(eSelections(ptr)).usedBy.Count = 1 Then
                        edgeEmpty = True
                        Exit For
                    End If
                Next
                If edgeEmpty Then
                    Dim BTN As Button = DirectCast(GetToolBarButtonObject("Sel_FloodEdge"), System.Windows.Controls.Button)
                    BTN.IsEnabled = True
                    BTN.Opacity = 1
                Else
                    Dim BTN As Button = DirectCast(GetToolBarButtonObject("Sel_FloodEdge"), System.Windows.Controls.Button)
                    BTN.IsEnabled = False
                    BTN.Opacity = dbuttonSeeThru
                End If
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Sel_FloodEdge"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If

            'moving vertices is only available when nothing but vertices is selected
            If vSelCount >= 1 AndAlso eSelCount = 0 AndAlso fSelCount = 0 Then
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_MoveVert"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_MoveVert"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If

            'this tool merges the selected Vertices to their center. It also works on
            'lines or facets, using the vertices connected to the selected objects.
            If vSelCount > 1 OrElse eSelCount > 0 OrElse fSelCount > 0 Then
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_MergePointsCtr"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_MergePointsCtr"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If

            'this tool merges the selected Vertices 
            'but uses the 1st selected as the base level... so vertices only.
            If vSelCount > 1 AndAlso eSelCount = 0 AndAlso fSelCount = 0 Then
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_MergePoints1st"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_MergePoints1st"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If

            'a new triangle can be made from three vertices or three edges
            If (vSelCount = 3 AndAlso eSelCount = 0 AndAlso fSelCount = 0) OrElse
                   (vSelCount = 0 AndAlso eSelCount = 3 AndAlso fSelCount = 0) Then
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_NewFacet"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_NewFacet"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If


            'the edge tools are only enabled for a single selected edge
            If vSelCount = 0 AndAlso eSelCount = 1 AndAlso fSelCount = 0 Then
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_SwitchEdges"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
                BTN = DirectCast(GetToolBarButtonObject("Tool_SplitEdgeParam"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
                BTN = DirectCast(GetToolBarButtonObject("Tool_SplitEdge"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_SwitchEdges"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
                BTN = DirectCast(GetToolBarButtonObject("Tool_SplitEdgeParam"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
                BTN = DirectCast(GetToolBarButtonObject("Tool_SplitEdge"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If


            ' Filling a hole needs at least three edges and nothing else selected.
            If vSelCount = 0 AndAlso eSelCount > 2 AndAlso fSelCount = 0 Then
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_FillHole"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_FillHole"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If

            'the facet tools are only enabled when nothing but facets is selected
            If vSelCount = 0 AndAlso eSelCount = 0 AndAlso fSelCount > 0 Then

                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_FlipNorms"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
                BTN = DirectCast(GetToolBarButtonObject("Tool_DelFacet"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
                BTN = DirectCast(GetToolBarButtonObject("Tool_Flatten1st"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
                BTN = DirectCast(GetToolBarButtonObject("Tool_FlattenVal"), System.Windows.Controls.Button)
                BTN.IsEnabled = True
                BTN.Opacity = 1
            Else
                Dim BTN As Button = DirectCast(GetToolBarButtonObject("Tool_FlipNorms"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
                BTN = DirectCast(GetToolBarButtonObject("Tool_DelFacet"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
                BTN = DirectCast(GetToolBarButtonObject("Tool_Flatten1st"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
                BTN = DirectCast(GetToolBarButtonObject("Tool_FlattenVal"), System.Windows.Controls.Button)
                BTN.IsEnabled = False
                BTN.Opacity = dbuttonSeeThru
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Adds to the edge selection the chain of open boundary edges reached from StartingEdge, one
    ''' neighboring facet at a time. It needs vertex-based neighbor data and rebuilds it when stale.
    ''' </summary>
    Private Sub SelectEdgeLoop(ByVal StartingEdge As Integer)
        'this subroutine will try to identify all of the edges in the defining loop 
        'of an edge... we start with the facet of the selected edge and then
        'attempt to expand the list until we can add no more to the list...

        'get the neighbors usedBy for an edge that belongs to only one triangle 
        'and expand the selection to include all adjacent facets...
        If _requireNeighborRefresh OrElse Not _neighborInfoIsVertexBased Then
            'if the neighbor information isn't vertex based, we will need to create it!
            UpdateNeighborInfo(True, False)
        End If
        ' The flags are set after the rebuild, so later calls reuse the same data until something
        ' marks it stale again.
        _requireNeighborRefresh = False
        _neighborInfoIsVertexBased = True

        'now, for edge loop selections, we are looking to grab only those facets 
        'for which one of the edges is on the open boundary... 

        Dim baseUsedBy As New List(Of Integer)(edges(StartingEdge).usedBy)
        ' Only an edge used by a single facet starts a loop. An edge shared by two or more facets
        ' leaves the selection as it is.
        If baseUsedBy.Count > 1 Then Exit Sub

        'our "expansion" list of facets that define the loop
        Dim usedBy As New List(Of Integer)
        'our seed list of edges that make up this thing...
        Dim defInEdges As New List(Of Integer)
        defInEdges.Add(StartingEdge)

        'our starting facet...
        usedBy.Add(baseUsedBy(0))

        Dim moreToGo As Boolean
        Dim flagPicked As Boolean
        Do
            'so we have a list of facets already which must be in the "edge selection loop"
            'now we look at the neighbors, and expand our selected facets UNTIL we get them all
            moreToGo = False
            ' Each pass looks only at the neighbors of the facet added last, so the selection
            ' follows a chain rather than spreading out from every facet.
            Dim neighbringFacets = New List(Of Integer)(faces(usedBy.Item(usedBy.Count - 1)).Neighbor)
            flagPicked = False
            For nFace = 0 To neighbringFacets.Count - 1

                'for each facet not already in the list
                If Not usedBy.Contains(neighbringFacets(nFace)) Then
                    Dim poi0 As Point3D
                    Dim pickedFacet As Integer
                    ' A neighbor joins when one of its sides, tried as 0-1, 1-2 and then 0-2, is
                    ' used by only one facet. Only the first such side is taken, so a facet with
                    ' two open sides contributes one edge.
                    Dim nFacet = faces(neighbringFacets(nFace))
                    Dim V0 As Point3D = vertices(nFacet.VertList(0)).RefPoint
                    Dim V1 As Point3D = vertices(nFacet.VertList(1)).RefPoint

                    'the edges are looked up by their midpoints
                    poi0 = AvgPoint(V0, V1)
                    If _edgeDict.TryGetValue(poi0, pickedFacet) Then
                        'so if this edge has only one facet, this facet is in line with it
                        If edges(pickedFacet).usedBy.Count = 1 Then
                            usedBy.Add(neighbringFacets(nFace))
                            defInEdges.Add(pickedFacet)
                            moreToGo = True
                            flagPicked = True
                        End If
                    End If
                    If Not flagPicked Then
                        V1 = vertices(nFacet.VertList(1)).RefPoint
                        Dim V2 As Point3D = vertices(nFacet.VertList(2)).RefPoint

                        poi0 = AvgPoint(V1, V2)
                        If _edgeDict.TryGetValue(poi0, pickedFacet) Then
                            'so if this edge has only one facet, this facet is in line with it
                            If edges(pickedFacet).usedBy.Count = 1 Then
                                usedBy.Add(neighbringFacets(nFace))
                                defInEdges.Add(pickedFacet)
                                moreToGo = True
                                flagPicked = True
                            End If
                        End If

                        If Not flagPicked Then
                            V0 = vertices(nFacet.VertList(0)).RefPoint
                            V2 = vertices(nFacet.VertList(2)).RefPoint

                            poi0 = AvgPoint(V0, V2)
                            If _edgeDict.TryGetValue(poi0, pickedFacet) Then
                                'so if this edge has only one facet, this facet is in line with it
                                If edges(pickedFacet).usedBy.Count = 1 Then
                                    usedBy.Add(neighbringFacets(nFace))
                                    defInEdges.Add(pickedFacet)
                                    moreToGo = True
                                    flagPicked = True
                                End If
                            End If
                        End If
                    End If

                    nFacet = Nothing

                End If
                ' After one pick the pass restarts from the new facet. usedBy only grows and
                ' listed facets are skipped, so the Do loop ends once the last facet has no new
                ' neighbor with an open side.
                If flagPicked Then Exit For
            Next

        Loop Until Not moreToGo


        'And then select the impacted edges...
        usedBy = Nothing

        For i = 0 To defInEdges.Count - 1
            edges(defInEdges.Item(i)).isSelected = True
            ' Loop edges are also made visible, so a hidden edge still shows once selected.
            edges(defInEdges.Item(i)).isVisible = True
            ' Each open edge belongs to one facet and each facet is added once, so defInEdges has
            ' no repeats. This check skips edges already in eSelections.
            If Not eSelections.Contains(defInEdges.Item(i)) Then
                eSelections.Add(defInEdges.Item(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Normals are refreshed first, because the expansion starts from faces(StartingFacet).Normal,
    ''' with fSelLimit passed through. FacetClick redraws again after this returns.
    ''' </summary>
    Private Sub SelectSimilarFacets(ByVal StartingFacet As Integer)
        'expand the selection to include all facets of similar orientation - with 
        'the starting facet being the base facet... 
        'really do need the normals... 
        UpdateNormalData()
        ExpandSelectedFacets(faces(StartingFacet).Normal, -1, fSelLimit)
        UpdateDisplay(True, False, False)
        UpdateToolOptions()
    End Sub

    ''' <summary>
    ''' Handles every mouse button on the label but acts only on the right one. The first match wins
    ''' in the order one vertex, two vertices, one edge, one facet. Other selected items are
    ''' ignored, unlike in the label text.
    ''' </summary>
    Private Sub DataLabel_RightClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblInfoMain.MouseDown
        ' Both clicks of a double click raise MouseDown. The first, with ClickCount 1, already
        ' copies to the clipboard before the second writes the file.
        Dim DblClick As Boolean = e.ClickCount > 1

        If e.RightButton = MouseButtonState.Pressed Then
            'if we right click on the string label, it will copy to 
            'the clipboard the entire string - mostly good for copy and paste

            Dim labelString As String = ""

            'so here, we want to populate the string with any specific data 
            'that pertains to the current selection... so 
            'if vertices are selected, show x/y/z (or the distance if two points are selected)
            'if an edge is selected, show its end points and length
            'if a facet is selected, show its area, normal and centroid

            If vSelections.Count = 1 Then
                labelString = "Location: " & vertices(vSelections(0)).RefPoint.ToString
            ElseIf vSelections.Count = 2 Then
                ' The vector runs from the first selected vertex to the second, and only its
                ' length is shown.
                Dim Vect = Point3D.Subtract(vertices(vSelections(1)).RefPoint, vertices(vSelections(0)).RefPoint)
                labelString = "From:   " & vertices(vSelections(0)).RefPoint.ToString _
                    & vbCrLf & "To:     " & vertices(vSelections(1)).RefPoint.ToString _
                    & vbCrLf & "Length: " & Vect.Length.ToString
            ElseIf eSelections.Count = 1 Then
                Dim Vect = Point3D.Subtract(edges(eSelections(0)).GetPoint1,
                    edges(eSelections(0)).GetPoint2)
                labelString = "From:   " & edges(eSelections(0)).GetPoint1.ToString _
                    & vbCrLf & "To:     " & edges(eSelections(0)).GetPoint2.ToString _
                    & vbCrLf & "Length: " & Vect.Length.ToString

            ElseIf fSelections.Count = 1 Then
                'if only one facet is selected, show its area
                Dim v0 As Point3D = vertices(faces(fSelections(0)).VertList(0)).RefPoint
                Dim v1 As Point3D = vertices(faces(fSelections(0)).VertList(1)).RefPoint
                Dim v2 As Point3D = vertices(faces(fSelections(0)).VertList(2)).RefPoint
                Dim Area As Double = Vector3D.CrossProduct(Point3D.Subtract(v1, v0), Point3D.Subtract(v2, v0)).Length / 2

                labelString = "Area:     " & Area.ToString & vbCrLf _
                    & "Normal:   " & faces(fSelections(0)).Normal.ToString & vbCrLf _
                    & "Centroid: " & faces(fSelections(0)).RefPoint.ToString

            End If

            If labelString <> "" Then
                'then stick it in the clipboard
                If DblClick = False Then
                    Clipboard.SetData(DataFormats.UnicodeText, labelString)
                Else
                    ' The name is built by plain concatenation, so AppPath needs a trailing
                    ' separator. Every entry starts with a line break. The existence check only
                    ' chooses between appending and creating, and either way the file is then
                    ' opened with its default program.
                    Dim fname = AppInfo.AppPath & "tmp.txt"
                    If My.Computer.FileSystem.FileExists(fname) Then
                        My.Computer.FileSystem.WriteAllText(fname, vbCrLf & labelString, True)
                        Process.Start(fname)
                    Else
                        My.Computer.FileSystem.WriteAllText(fname, vbCrLf & labelString, False)
                        Process.Start(fname)
                    End If
                End If
            End If


        End If

    End Sub


    Private Sub GenerateDefaultMaterials()

        'builds the default materials collection used for display

        Materials = New List(Of FacetMaterial)

        ' The trailing numbers are the list indices. Inserting or reordering entries shifts every
        ' later index.
        Materials.Add(New FacetMaterial(Colors.Black, 1, False, False)) '0 "Black"
        Materials.Add(New FacetMaterial(Colors.Red, 1, False, False)) '1 "Red"
        Materials.Add(New FacetMaterial(Colors.DarkBlue, 1, False, False)) '2 "DarkBlue"
        Materials.Add(New FacetMaterial(Colors.DeepPink, 1, False, False)) '3 "DeepPink"

        Materials.Add(New FacetMaterial(Colors.Gray, 0.85, False, False)) '4 "Gray"
        Materials.Add(New FacetMaterial(Colors.DarkOrange, 0.85, False, False)) '5 "Orangish"
        Materials.Add(New FacetMaterial(Colors.Gray, 0.4, False, False)) '6 "Gray"
        Materials.Add(New FacetMaterial(Colors.DarkOrange, 0.6, False, False)) '7 "Orangish"
        Materials.Add(New FacetMaterial(Colors.Gray, 1, False, False)) '8 "Gray"
        Materials.Add(New FacetMaterial(Colors.DarkOrange, 1, False, False)) '9 "Orangish"

        Materials.Add(New FacetMaterial(Colors.LightGray, 1, False, False)) '10 "LightGray"
        Materials.Add(New FacetMaterial(Colors.Orange, 1, False, False)) '11 "Orange"

    End Sub

End Class
