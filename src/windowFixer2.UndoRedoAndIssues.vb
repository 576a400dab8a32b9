' Manages the window's undo/redo history, steps through detected mesh issues, and supplies small
' geometry and list helpers. Edits become Change records appended to _changes, with _lastChange
' holding the index of the newest applied record (-1 when none is applied). Each edit follows the
' same order: RemoveUpperChanges drops the redo tail, the Change is added, _lastChange advances,
' and ApplyChanges applies that one record. Issue navigation first turns the issue lists into
' centroid points (GenerateIssueCentroids), then resolves each point to a facet through a
' rounded-coordinate lookup, and then selects and frames that facet.
Imports Microsoft.Win32
Imports HelperEX
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading

Imports InStep.moduleLANG
Imports InStep.modExtSettings
Imports InStep.modMeshClasses

Partial Public Class windowFixer2
    Inherits Window

    ''' <summary>
    ''' Sets the toolbar undo and redo buttons from the history position: enabled at full opacity
    ''' when usable, disabled at half opacity otherwise. Undo is usable while at least one applied
    ''' change remains; redo is usable while records exist above _lastChange.
    ''' </summary>
    Private Sub UpdateUndoRedoButton()

        Dim DimmedOpacity As Double = 0.5

        'update undo button
        If _changes.Count > 0 AndAlso _lastChange > -1 Then
            Dim undoButton As Button = CType(GetToolBarButtonObject("Change_Undo"), Button)
            ' A missing undo button ends the method here, so the redo button is not updated
            ' either.
            If undoButton Is Nothing Then Exit Sub
            undoButton.IsEnabled = True
            undoButton.Opacity = 1.0
        Else
            Dim undoButton As Button = CType(GetToolBarButtonObject("Change_Undo"), Button)
            If undoButton Is Nothing Then Exit Sub
            undoButton.IsEnabled = False
            undoButton.Opacity = DimmedOpacity
        End If

        'update redo button
        If _lastChange < _changes.Count - 1 Then
            Dim redoButton As Button = CType(GetToolBarButtonObject("Change_Redo"), Button)
            If redoButton IsNot Nothing Then
                redoButton.IsEnabled = True
                redoButton.Opacity = 1.0
            End If
        Else
            Dim redoButton As Button = CType(GetToolBarButtonObject("Change_Redo"), Button)
            If redoButton IsNot Nothing Then
                redoButton.IsEnabled = False
                redoButton.Opacity = DimmedOpacity
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the history position back by one and calls ApplyChanges with -1 and the new last
    ''' index; redo and new edits instead pass the same index twice.
    ''' </summary>
    Private Sub UndoChange()
        If _lastChange > 0 Then
            _lastChange -= 1
            ApplyChanges(-1, _lastChange, _changes, True)
        Else
            ' Stepping back from the first record calls ApplyChanges with -1 for both arguments;
            ' the position then becomes -1, meaning no change is applied.
            ApplyChanges(-1, -1, _changes, True)
            _lastChange -= 1
        End If
        UpdateUndoRedoButton()
        UpdateDisplay(True, True, True)
    End Sub

    ''' <summary>
    ''' Discards every record above _lastChange so that a new edit replaces the redo branch. Call it
    ''' before appending a Change.
    ''' </summary>
    Private Sub RemoveUpperChanges()
        If _changes.Count = 0 Then Return
        ' The loop bounds are fixed when the loop starts, and each pass removes the current last
        ' record. With 5 records and _lastChange = 1, it runs for i = 2 to 4, removes 3 records
        ' and leaves 2.
        For i = _lastChange + 1 To _changes.Count - 1
            _changes.RemoveAt(_changes.Count - 1)
        Next
        ' After truncation _lastChange is re-derived as the last index, so it stays consistent
        ' even if it was out of range.
        _lastChange = _changes.Count - 1
        If _changes.Count > 0 Then CType(GetToolBarButtonObject("Change_Undo"), Button).IsEnabled = True
        CType(GetToolBarButtonObject("Change_Redo"), Button).IsEnabled = False
    End Sub

    ''' <summary>
    ''' Advances the position and applies only that record. When already at the top, the index still
    ''' increments but nothing is applied.
    ''' </summary>
    Private Sub RedoChange()
        _lastChange += 1
        If _lastChange <= _changes.Count - 1 Then
            ApplyChanges(_lastChange, _lastChange, _changes, True)
        End If
        If _lastChange >= _changes.Count - 1 Then
            CType(GetToolBarButtonObject("Change_Redo"), Button).IsEnabled = False
        End If
        UpdateUndoRedoButton()
        UpdateDisplay(True, True, True)
    End Sub

    ''' <summary>
    ''' _currentIssue is moved before ShowIssue runs. ShowIssue may then move it further, in the
    ''' same direction, to the nearest issue that resolves to a facet.
    ''' </summary>
    Private Sub ShowNextIssue()
        _currentIssue += 1
        ShowIssue()
        UpdateIssueIndicators()
    End Sub
    Private Sub ShowPreviousIssue()
        _currentIssue -= 1
        ShowIssue(-1)
        UpdateIssueIndicators()
    End Sub

    ''' <summary>
    ''' Finds the facet whose key point in _faceDict matches Location, retrying at coarser rounding.
    ''' Passes use RoundInputDecimals decimals, then one fewer, down to 1. For example, with 3
    ''' decimals, location (1.004, 2, 3) misses key (1.0, 2, 3) at 3 places and matches at 2. A
    ''' dictionary passed in is reused for the first pass only; the one that matched is handed back
    ''' by reference.
    ''' </summary>
    Private Function GetFacetIndexFromIssueLoc(Location As Point3D, Optional ByRef ApproximatedDictionary As Dictionary(Of Point3D, Integer) = Nothing) As Integer
        Dim retval As Integer = -1
        Dim d As Dictionary(Of Point3D, Integer)
        Dim tempDecimals As Integer = _cfg.RoundInputDecimals
        Dim test, j As Integer
        Dim searchLoc As Point3D = Location

        ' If RoundInputDecimals is below 1, the loop body never runs and -1 is returned.
        For j = 0 To tempDecimals - 1
            If tempDecimals < 1 Then tempDecimals = 1
            d = New Dictionary(Of Point3D, Integer)
            If ApproximatedDictionary Is Nothing Then

                Dim build_dictionary As New Stopwatch
                build_dictionary.Start()
                For Each kvp In _faceDict
                    Dim rPt3 As New Point3D(Math.Round(kvp.Key.X, tempDecimals - j), Math.Round(kvp.Key.Y, tempDecimals - j), Math.Round(kvp.Key.Z, tempDecimals - j))
                    ' When several facet keys round to the same point, the first one enumerated
                    ' keeps the slot.
                    If Not d.TryGetValue(rPt3, test) Then
                        d.Add(rPt3, kvp.Value)
                    End If
                Next
                build_dictionary.Stop()
                Dim bt = build_dictionary.ElapsedMilliseconds
            Else
                ' The supplied dictionary is copied and then cleared from the ByRef argument, so
                ' the next pass rebuilds at its own precision.
                d = New Dictionary(Of Point3D, Integer)(ApproximatedDictionary)
                ApproximatedDictionary = Nothing
            End If
            Dim searchLocRounded As Point3D = New Point3D(Math.Round(searchLoc.X, tempDecimals - j), Math.Round(searchLoc.Y, tempDecimals - j), Math.Round(searchLoc.Z, tempDecimals - j))
            ' A hit ends the search and returns the dictionary to the caller.
            If d.TryGetValue(searchLocRounded, retval) Then
                ApproximatedDictionary = d
                Exit For
            End If
        Next
        If retval > -1 Then
            Return retval
        Else
            Return -1
        End If
    End Function

    Private Sub ShowIssue(Optional ByVal Direction As Integer = 1)
        'finds the next issue facet (or centroid location for patches w/o facets)
        'clears selections
        'selects facet, sets visibility
        'updates visible faces and displays
        Dim fIndex As Integer = -1
        ' The dictionary starts as Nothing, so the first lookup builds it from _faceDict.
        Dim d As New Dictionary(Of Point3D, Integer)
        Dim i As Integer

        d = Nothing
        i = _currentIssue
        ' Starts at _currentIssue and walks in Direction until an issue location resolves to a facet.
        ' The lookup dictionary is reset each time so it is rebuilt for the new location.
        Do
            ' The loop body runs before its bounds test, so _currentIssue must be a valid index
            ' into _issueCentroids on entry. Direction is +1 for forward and -1 for backward.
            fIndex = GetFacetIndexFromIssueLoc(_issueCentroids(i), d)
            If fIndex > -1 Then Exit Do
            i += Direction
            d = Nothing
        Loop While i >= 0 AndAlso i <= _issueCentroids.Count - 1
        ' The facet is selected and made visible first so that SelectionsToReducedDisplay and
        ' UpdateToolOptions work from it.
        If fIndex <> -1 Then
            _currentIssue = i
            ClearSelections(True, True, True, False)
            fSelections.Clear()
            fSelections.Add(fIndex)
            faces(fIndex).isVisible = True
            faces(fIndex).isSelected = True
            If _issueDisplayMode = True Then SelectionsToReducedDisplay()
            UpdateToolOptions()
            ' Selections are cleared again before visibility is expanded and display data rebuilt.
            ' The facet is then re-selected so that it is the only highlighted item in the
            ' refreshed display.
            ClearSelections(False, False, False, False)
            ExpandVisibility(New Vector3D(0, 0, 1), 3)
            UpdateVisibleFaceIndices()
            UpdateEdgeVertexDisplayData(True)
            fSelections.Clear()
            fSelections.Add(fIndex)
            faces(fIndex).isVisible = True
            faces(fIndex).isSelected = True
            UpdateDisplay(True, True, True)
            Dim u As Vector3D = faces(fIndex).Normal
            ' The view is reset to its default centre, turned to look along the facet normal, and
            ' then centred on the facet's reference point.
            SetCenter()
            SetLookDirection(u)
            SetCenter(faces(fIndex).RefPoint)
        End If

    End Sub

    ''' <summary>
    ''' Enables Next, All and None while a later issue exists, and Previous while _currentIssue is
    ''' above 0. Disabled buttons are dimmed to half opacity.
    ''' </summary>
    Private Sub UpdateIssueIndicators()
        Dim DimmedOpacity As Double = 0.5
        Try
            If _issueCentroids IsNot Nothing AndAlso _issueCentroids.Count > 0 Then
                Dim allButton As Button = CType(GetToolBarButtonObject("Issue_All"), Button)
                If allButton IsNot Nothing Then
                    allButton.IsEnabled = _currentIssue < _issueCentroids.Count - 1
                    If allButton.IsEnabled Then allButton.Opacity = 1.0 Else allButton.Opacity = DimmedOpacity
                End If
                Dim noneButton As Button = CType(GetToolBarButtonObject("Issue_None"), Button)
                If noneButton IsNot Nothing Then
                    noneButton.IsEnabled = _currentIssue < _issueCentroids.Count - 1
                    If noneButton.IsEnabled Then noneButton.Opacity = 1.0 Else noneButton.Opacity = DimmedOpacity
                End If

            End If
        Catch ex As Exception

        End Try
        ' Each button is handled in its own Try block. If one fails, for example when
        ' _issueCentroids is Nothing, that button keeps its old state and the remaining buttons
        ' are still updated.
        Try
            Dim nextButton As Button = CType(GetToolBarButtonObject("Issue_Next"), Button)
            If nextButton IsNot Nothing Then
                nextButton.IsEnabled = _currentIssue < _issueCentroids.Count - 1
                If nextButton.IsEnabled Then nextButton.Opacity = 1.0 Else nextButton.Opacity = DimmedOpacity
            End If
        Catch ex As Exception

        End Try
        Try
            Dim previousButton As Button = CType(GetToolBarButtonObject("Issue_Previous"), Button)
            If previousButton IsNot Nothing Then
                previousButton.IsEnabled = _currentIssue > 0
                If previousButton.IsEnabled Then previousButton.Opacity = 1.0 Else previousButton.Opacity = DimmedOpacity
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Converts issue entries into one centroid point each, taken from a body feature. Entry counts
    ''' come from category slots 0 to 99, and the entry strings are read from the slot 100 positions
    ''' higher. Returns Nothing when there are no issues; otherwise returns a list, which may be
    ''' empty.
    ''' </summary>
    Private Function GenerateIssueCentroids(_LBodies() As BodyGeom, _LEdges() As EdgeGeom) As List(Of Point3D)
        If _issues Is Nothing OrElse _issues.Length = 0 Then Return Nothing
        Dim _issueCentroids As New List(Of Point3D)
        Dim i, bNum, fNum, [eNum] As Integer
        Dim vCtr As Point3D
        Dim temp() As String
        For i = 0 To _issues.Length - 1
            Dim _issue As Integer = i
            ' Only categories 0 to 99 are scanned.
            If _issue > 99 Then Exit For
            If _issues(_issue) Is Nothing Then Continue For
            If _issues(_issue).AL Is Nothing Then Continue For
            If _issues(_issue).AL.Count > 0 Then
                For j = 0 To _issues(_issue).AL.Count - 1
                    ' Entries are split on the letters B, F and E into their numeric parts. For
                    ' example, "B2F7" gives ["2", "7"], meaning body 2 and feature 7.
                    temp = _issues(100 + _issue).AL(j).ToString.ToUpper.Split(New Char() {"B"c, "F"c, "E"c}, StringSplitOptions.RemoveEmptyEntries)
                    'Mesh Tools Issue Lists
                    Select Case _issue
                        Case 2 'Smallest Regular Patches
                            Continue For
                        Case 22 'Clean Up Undesired
                            Continue For
                        ' Category 1 entries give body and feature numbers directly. Entries whose
                        ' body index is not in _LBodies are skipped.
                        Case 1
                            bNum = CInt(temp(0))
                            fNum = CInt(temp(1))
                            If Not (bNum < _LBodies.Length) Then Continue For '''' problem w/cat input
                            vCtr = _LBodies(bNum).Feature(fNum).Centroid
                            _issueCentroids.Add(vCtr)
                        ' Categories 20, 21 and 23 give an edge number; the point used is the
                        ' centroid of the first feature associated with that edge.
                        Case 20 'Re-Mesh Issues
                            [eNum] = CInt(temp(0))
                            bNum = _LEdges([eNum]).AssocBody
                            If Not (bNum < _LBodies.Length) Then Continue For '''' problem w/cat input
                            fNum = _LEdges([eNum]).AssocFeats(0)
                            vCtr = _LBodies(bNum).Feature(fNum).Centroid
                            _issueCentroids.Add(vCtr)
                        Case 21 'Mesh Gaps
                            [eNum] = CInt(temp(0))
                            bNum = _LEdges([eNum]).AssocBody
                            If Not (bNum < _LBodies.Length) Then Continue For '''' problem w/cat input
                            fNum = _LEdges([eNum]).AssocFeats(0)
                            vCtr = _LBodies(bNum).Feature(fNum).Centroid
                            _issueCentroids.Add(vCtr)
                        Case 23 'Mesh Issue
                            [eNum] = CInt(temp(0))
                            bNum = _LEdges([eNum]).AssocBody
                            If Not (bNum < _LBodies.Length) Then Continue For '''' problem w/cat input
                            fNum = _LEdges([eNum]).AssocFeats(0)
                            vCtr = _LBodies(bNum).Feature(fNum).Centroid
                            _issueCentroids.Add(vCtr)
                        ' For enclosed issues, the first associated feature is used when it is
                        ' valid (-1 marks none). Otherwise the second is used if it is valid, and
                        ' if neither is, no point is added.
                        Case 3 'Enclosed
                            [eNum] = CInt(temp(0))
                            bNum = _LEdges([eNum]).AssocBody
                            If Not (bNum < _LBodies.Length) Then Continue For '''' problem w/cat input
                            If _LEdges([eNum]).AssocFeats.Count > 0 AndAlso _LEdges([eNum]).AssocFeats(0) > -1 Then
                                fNum = _LEdges([eNum]).AssocFeats(0)
                                vCtr = _LBodies(bNum).Feature(fNum).Centroid
                                _issueCentroids.Add(vCtr)
                            ElseIf _LEdges([eNum]).AssocFeats.Count > 1 Then
                                fNum = _LEdges([eNum]).AssocFeats(1)
                                If fNum > -1 Then
                                    vCtr = _LBodies(bNum).Feature(fNum).Centroid
                                    _issueCentroids.Add(vCtr)
                                End If
                            Else
                                fNum = -1
                            End If
                        ' Outliers give a body and feature number, like category 1, but the
                        ' feature number is parsed only after the body index is checked.
                        Case 4 'Outlier
                            bNum = CInt(temp(0))
                            If bNum < _LBodies.Length Then
                                fNum = CInt(temp(1))
                                vCtr = _LBodies(bNum).Feature(fNum).Centroid
                                _issueCentroids.Add(vCtr)
                            End If
                        Case Else
                            Continue For
                    End Select
                Next
            End If
        Next
        Return _issueCentroids
    End Function

    ''' <summary>
    ''' Returns the average of three points. For example, (0,0,0), (3,0,0) and (0,3,0) give (1,1,0).
    ''' </summary>
    Private Function GetCentroid(Point1 As Point3D, Point2 As Point3D, Point3 As Point3D) As Point3D
        Dim retPt As Point3D = Point1
        retPt.X += Point2.X
        retPt.X += Point3.X
        retPt.Y += Point2.Y
        retPt.Y += Point3.Y
        retPt.Z += Point2.Z
        retPt.Z += Point3.Z
        Return New Point3D(retPt.X / 3, retPt.Y / 3, retPt.Z / 3)
    End Function

    ''' <summary>
    ''' Returns the arithmetic mean of the points. The sum starts at the default Point3D origin.
    ''' </summary>
    Private Function GetCentroid(Points() As Point3D) As Point3D
        Dim Pt As Point3D
        Dim i As Integer
        Dim Lng As Integer = Points.Length
        For i = 0 To Points.Length - 1
            Pt.X += Points(i).X
            Pt.Y += Points(i).Y
            Pt.Z += Points(i).Z
        Next
        Return New Point3D(Pt.X / Lng, Pt.Y / Lng, Pt.Z / Lng)
    End Function

    Private Function AvgPoint(Point1 As Point3D, Point2 As Point3D) As Point3D
        Return New Point3D((Point1.X + Point2.X) / 2, (Point1.Y + Point2.Y) / 2, (Point1.Z + Point2.Z) / 2)
    End Function

    ''' <summary>
    ''' Math.Round is called without a midpoint mode, so halves round to the even digit.
    ''' </summary>
    Private Function RoundPt3(Pt As Point3D, Decimals As Integer) As Point3D
        Return New Point3D(Math.Round(Pt.X, Decimals), Math.Round(Pt.Y, Decimals), Math.Round(Pt.Z, Decimals))
    End Function

    ''' <summary>
    ''' Reports each value every time it appears after its first occurrence. For example, [3,5,3,3]
    ''' gives [3,3]. A Boolean table indexed by value marks values already seen.
    ''' </summary>
    Private Function GetDuplicates(TestList As List(Of Integer)) As List(Of Integer)
        Dim i, v As Integer
        Dim dups As New List(Of Integer)
        Dim temp(50000) As Boolean
        For i = 0 To TestList.Count - 1
            v = TestList(i)
            ' Values beyond the table grow it to the value plus 100000, so later values near it do
            ' not trigger another resize.
            If v > temp.Length - 1 Then
                ReDim Preserve temp(v + 100000)
            End If
            If temp(v) Then
                dups.Add(v)
            Else
                temp(v) = True
            End If
        Next
        Return dups
    End Function

    ''' <summary>
    ''' Removes only the first matching entry. The list passed in is modified and returned as the
    ''' same object.
    ''' </summary>
    Private Function RemoveItem(TestList As List(Of Integer), ItemToRemove As Integer) As List(Of Integer)
        For i = 0 To TestList.Count - 1
            If TestList(i) = ItemToRemove Then
                TestList.RemoveAt(i)
                Exit For
            End If
        Next
        Return TestList
    End Function

    ''' <summary>
    ''' Removes every matching entry from the list passed in, stepping the index back after each
    ''' removal so the element that shifted into that position is tested.
    ''' </summary>
    Private Function RemoveItems(TestList As List(Of Integer), ItemToRemove As Integer) As List(Of Integer)
        For i = 0 To TestList.Count - 1
            ' The loop's upper bound was fixed at the start, so this guard stops indexing once
            ' removals have shortened the list.
            If i > TestList.Count - 1 Then Exit For
            If TestList(i) = ItemToRemove Then
                TestList.RemoveAt(i)
                i -= 1
            End If
        Next
        Return TestList
    End Function

    ''' <summary>
    ''' Builds a new list that keeps the first occurrence of each value in its original order. The
    ''' input list is left unchanged.
    ''' </summary>
    Private Function RemoveDuplicates(TestList As List(Of Integer)) As List(Of Integer)
        Dim tempList As New List(Of Integer)
        For i = 0 To TestList.Count - 1
            If Not tempList.Contains(TestList(i)) Then tempList.Add(TestList(i))
        Next
        Return tempList
    End Function

    ''' <summary>
    ''' Sorts the array in place with PointTuple5Comparer, then keeps an entry only when its two
    ''' points differ from the last kept entry. A duplicate is therefore dropped only where the
    ''' comparer's ordering places it next to its match.
    ''' </summary>
    Private Function RemoveDuplicates(TestList() As Tuple(Of Point3D, Point3D, Integer, Integer, Integer)) As List(Of Tuple(Of Point3D, Point3D, Integer, Integer, Integer))
        Dim comp As New PointTuple5Comparer
        Array.Sort(TestList, comp)
        Dim retList As New List(Of Tuple(Of Point3D, Point3D, Integer, Integer, Integer))
        Dim P0, P1 As Point3D
        P0 = TestList(0).Item1
        P1 = TestList(0).Item2
        retList.Add(TestList(0))
        For i = 1 To TestList.Length - 1
            ' Only Item1 and Item2 are compared, so entries whose integer items differ still count
            ' as duplicates. The first one after sorting is kept.
            If TestList(i).Item1 <> P0 OrElse TestList(i).Item2 <> P1 Then
                P0 = TestList(i).Item1
                P1 = TestList(i).Item2
                retList.Add(TestList(i))
            End If
        Next
        Return retList
    End Function

    ''' <summary>
    ''' Does the same as the tuple-5 overload, but sorts with PointTuple2Comparer and compares only
    ''' the point.
    ''' </summary>
    Private Function RemoveDuplicates(TestList() As Tuple(Of Point3D, Integer)) As List(Of Tuple(Of Point3D, Integer))
        Dim comp As New PointTuple2Comparer
        Array.Sort(TestList, comp)
        Dim retList As New List(Of Tuple(Of Point3D, Integer))
        Dim P0 As Point3D
        P0 = TestList(0).Item1
        retList.Add(TestList(0))
        For i = 1 To TestList.Length - 1
            If TestList(i).Item1 <> P0 Then
                P0 = TestList(i).Item1
                retList.Add(TestList(i))
            End If
        Next
        Return retList
    End Function

    ''' <summary>
    ''' Puts the smaller value first, so (5,2) and (2,5) produce the same pair.
    ''' </summary>
    Private Function SortedTuple(Value1 As Integer, Value2 As Integer) As Tuple(Of Integer, Integer)
        If Value1 <= Value2 Then
            Return New Tuple(Of Integer, Integer)(Value1, Value2)
        Else
            Return New Tuple(Of Integer, Integer)(Value2, Value1)
        End If
    End Function
    ''' <summary>
    ''' Swaps the two arguments in place through ByRef.
    ''' </summary>
    Private Sub Flip(ByRef Value1 As Integer, ByRef Value2 As Integer)
        Dim localVal As Integer = Value1
        Value1 = Value2
        Value2 = localVal
    End Sub

    Private Sub Flip(ByRef Value1 As Boolean, ByRef Value2 As Boolean)
        Dim localVal As Boolean = Value1
        Value1 = Value2
        Value2 = localVal
    End Sub

    ''' <summary>
    ''' Refreshes reference points for the listed edges only. Each entry is replaced with the value
    ''' UpdateEdgeReferencePoint returns.
    ''' </summary>
    Private Sub UpdateEdgeSubsetRefPoints(IndexList As List(Of Integer))
        Dim e As gEdge
        For i = 0 To IndexList.Count - 1
            e = edges(IndexList(i))
            edges(IndexList(i)) = UpdateEdgeReferencePoint(e)
        Next
    End Sub
    Private Sub UpdateFaceSubsetRefPoints(IndexList As List(Of Integer))
        Dim f As gFace
        For i = 0 To IndexList.Count - 1
            f = faces(IndexList(i))
            faces(IndexList(i)) = UpdateFaceReferencePoint(f)
        Next

    End Sub

    ''' <summary>
    ''' Regenerates vertex lists for the listed faces, skipping indices at or beyond faces.Count,
    ''' and stores a clone of each result.
    ''' </summary>
    Private Sub UpdateFaceSubsetVertList(IndexList As List(Of Integer))
        Dim f As gFace
        For i = 0 To IndexList.Count - 1
            If IndexList(i) < faces.Count Then
                f = faces(IndexList(i))
                faces(IndexList(i)) = GenerateFaceVertList(f).Clone
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the cross product of (P0 - P1) and (P0 - P2) without normalising it, so its length
    ''' is twice the triangle's area. Its direction depends on the point order.
    ''' </summary>
    Private Function GetNormal(Points As List(Of Point3D)) As Vector3D
        Dim Vect10 = Point3D.Subtract(Points(0), Points(1))
        Dim Vect20 = Point3D.Subtract(Points(0), Points(2))
        Return Vector3D.CrossProduct(Vect10, Vect20)
    End Function

    ''' <summary>
    ''' Uses the reference points of the first three listed vertex indices.
    ''' </summary>
    Private Function GetNormal(Indices As List(Of Integer)) As Vector3D
        Dim tempList As New List(Of Point3D)
        For i = 0 To 2
            tempList.Add(vertices(Indices(i)).RefPoint)
        Next
        Return GetNormal(tempList)
    End Function

    ''' <summary>
    ''' Builds a triangle from the first two edges: both end vertices of edge 0, then one vertex of
    ''' edge 1, chosen by the Reversed flags. Reversing an edge swaps which end comes first, which
    ''' flips the sign of the normal.
    ''' </summary>
    Private Function GetNormal(_Edges() As Integer, Reversed() As Boolean) As Vector3D
        Dim tempList As New List(Of Integer)
        If Reversed(0) Then
            tempList.Add(edges(_Edges(0)).P0)
            tempList.Add(edges(_Edges(0)).P1)
        Else
            tempList.Add(edges(_Edges(0)).P1)
            tempList.Add(edges(_Edges(0)).P0)
        End If
        If Reversed(1) Then
            tempList.Add(edges(_Edges(1)).P1)
        Else
            tempList.Add(edges(_Edges(1)).P0)
        End If
        Return GetNormal(tempList)

    End Function

    ''' <summary>
    ''' Moves every selected vertex by a vector the user enters, with (0,0,1) offered as the
    ''' default. A single Change holding one (vertex, vector) pair per selected vertex is recorded
    ''' and applied.
    ''' </summary>
    Private Sub MoveVertex()
        If vSelections.Count < 1 Then Exit Sub
        Dim shift As String = InputBox(_lang.Translate("Please enter vector by which to move vertex", ": "), _lang.Translate("Translate", " "), New Vector3D(0, 0, 1).ToString)
        Dim v3 As Vector3D
        Try
            ' A vector that cannot be parsed ends the method before the history is touched.
            v3 = Vector3D.Parse(shift)
        Catch ex As Exception
            MsgBox(_lang.Translate("Input not understood"), MsgBoxStyle.Critical, _lang.Translate("Error Parsing Vector Information"))
            Exit Sub
        End Try
        ' The redo tail is dropped, the record is appended, and _lastChange is advanced before
        ' ApplyChanges applies only the new index.
        RemoveUpperChanges()
        Dim ch As New Change
        Dim movVect As New List(Of Tuple(Of Integer, Vector3D))

        For i = 0 To vSelections.Count - 1
            Dim i3 As New Tuple(Of Integer, Vector3D)(vSelections(i), v3)
            movVect.Add(i3)
        Next
        ch.moveVertex = movVect
        _changes.Add(ch)
        _lastChange += 1
        ClearSelections(True, True, True, False)
        ApplyChanges(_lastChange, _lastChange, _changes, True)
    End Sub

    ''' <summary>
    ''' Moves every other selected vertex onto the first selected vertex. For example, a target at
    ''' (0,0,0) and a vertex at (1,2,0) give a move of (-1,-2,0). At least two vertices must be
    ''' selected.
    ''' </summary>
    Private Sub CollapsePoints1st()
        If vSelections.Count < 2 Then Return
        RemoveUpperChanges()
        Dim targetPoint As Point3D = vertices(vSelections(0)).RefPoint
        Dim ch As New Change
        Dim movVect As New List(Of Tuple(Of Integer, Vector3D))
        For i = 1 To vSelections.Count - 1
            Dim v3 = Point3D.Subtract(targetPoint, vertices(vSelections(i)).RefPoint)
            Dim i3 As New Tuple(Of Integer, Vector3D)(vSelections(i), v3)
            movVect.Add(i3)
        Next
        ch.moveVertex = movVect
        ' RequireUpdate is set here, but MoveVertex does not set it.
        ch.RequireUpdate = True
        _changes.Add(ch)
        _lastChange += 1
        ClearSelections(True, True, True, False)
        ApplyChanges(_lastChange, _lastChange, _changes, True)
    End Sub

    ''' <summary>
    ''' Collapses all involved vertices to their mean position. Vertices of the selected faces and
    ''' edges are added to vSelections first, without duplicates.
    ''' </summary>
    Private Sub CollapsePointsCtr()
        Dim i, j As Integer
        Dim p As Integer
        If fSelections.Count > 0 Then
            For i = 0 To fSelections.Count - 1
                For j = 0 To faces(fSelections(i)).VertList.Count - 1
                    p = faces(fSelections(i)).VertList(j)
                    If vSelections.Contains(p) = False Then
                        vSelections.Add(p)
                    End If
                Next
            Next
        End If
        If eSelections.Count > 0 Then
            For i = 0 To eSelections.Count - 1
                p = edges(eSelections(i)).P0
                If vSelections.Contains(p) = False Then
                    vSelections.Add(p)
                End If
                p = edges(eSelections(i)).P1
                If vSelections.Contains(p) = False Then
                    vSelections.Add(p)
                End If
            Next
        End If
        ' Fewer than two distinct vertices leaves the history unchanged.
        If vSelections.Count < 2 Then Return
        RemoveUpperChanges()
        Dim ch As New Change
        Dim movVect As New List(Of Tuple(Of Integer, Vector3D))
        Dim pCtr As Point3D
        For i = 0 To vSelections.Count - 1
            Dim pTemp As Point3D = vertices(vSelections(i)).RefPoint
            pCtr.X += pTemp.X
            pCtr.Y += pTemp.Y
            pCtr.Z += pTemp.Z
        Next
        pCtr.X /= vSelections.Count
        pCtr.Y /= vSelections.Count
        pCtr.Z /= vSelections.Count
        ' Each vertex gets its own move vector toward the centre. For example, (0,0,0) and (2,0,0)
        ' give a centre of (1,0,0) and moves of (1,0,0) and (-1,0,0).
        For i = 0 To vSelections.Count - 1
            Dim v3 = Point3D.Subtract(pCtr, vertices(vSelections(i)).RefPoint)
            Dim i3 As New Tuple(Of Integer, Vector3D)(vSelections(i), v3)
            movVect.Add(i3)
        Next

        ch.moveVertex = movVect
        ch.RequireUpdate = True
        _changes.Add(ch)
        _lastChange += 1
        ClearSelections(True, True, True, False)
        ApplyChanges(_lastChange, _lastChange, _changes, True)
    End Sub

End Class
