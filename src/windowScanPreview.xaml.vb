Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Preview dialog that builds a triangle mesh from scanned points. After OK, STLData holds one
''' facet per triangle; after Cancel it is Nothing.
''' </summary>
Public Class windowScanPreview
    ''' <summary>
    ''' Handles the organizational for scan preview. Rounding locations, etc. Connection methods for different plate types
    ''' and eventually smoothing functions.
    ''' </summary>
    ''' <remarks></remarks>
    Private _dataUpdated As Boolean = False
    ''' <summary>
    ''' Working copy that is sorted, filled, rounded or edited in place; _tris indexes into it.
    ''' </summary>
    Private _points() As Media.Media3D.Point3D
    ''' <summary>
    ''' Scan input, never changed after the constructor; every rounding starts from here.
    ''' </summary>
    Private _origPoints() As Media.Media3D.Point3D
    ''' <summary>
    ''' Unprocessed points, rounded or not, that every UpdateData sorts and fills from.
    ''' </summary>
    Private _basePoints() As Media.Media3D.Point3D
    Private _tris As List(Of Integer())
    ''' <summary>
    ''' Result for the caller, filled only by OK.
    ''' </summary>
    Public STLData() As modMeshClasses.STLData
    ''' <summary>
    ''' After SetCamera this is the same object as PCam3D_Pers.
    ''' </summary>
    Private PCam3D As System.Windows.Media.Media3D.Camera
    Private PCam3D_Pers As New Media.Media3D.PerspectiveCamera
    ''' <summary>
    ''' 0 idle, 1 rotate, 2 drag zoom, 3 pan.
    ''' </summary>
    Private mDown As Integer
    Private mMove As Boolean
    ''' <summary>
    ''' Pivot for rotation and pan, set by the parameterless SetCenter.
    ''' </summary>
    Private mCenter As Media.Media3D.Point3D
    Private mLastPos As Point
    Private Enum DataMode
        DirectX = 0
        DirectY = 1
        PlateauX = 2
        PlateauY = 3
    End Enum

#Region "Form Actions"
    'Handles initializing the form with the passed nodes.
    Sub New(ByVal Points() As Media.Media3D.Point3D)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        'Initialize point data from what we send to the form.
        _points = Points.Clone
        _basePoints = _points
        ' Point3D is a structure, so the cloned array holds independent copies and changes to
        ' _points never reach _origPoints.
        _origPoints = Points.Clone

    End Sub

    Private Sub windowScanPreview_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Only the camera is set on load; the mesh is first built on a 3D view click or OK.
        SetCamera()
    End Sub

    Private Sub ViewChange_Click(sender As Object, e As RoutedEventArgs) Handles disp3d.Click, dispList.Click
        'switch views and then determine which list to show, adjust visibility
        If disp3d.IsChecked Then
            lstView.Visibility = Windows.Visibility.Hidden
            Preview_BackGroundFill.Opacity = 1
            PV3D.Opacity = 1
            PV3D_Triad.Opacity = 1
            ' UpdateData rebuilds _points from _basePoints through sorting and fill, so the flag
            ' keeps each switch to the 3D view from redoing that work.
            If Not _dataUpdated Then
                UpdateData()
            End If
            _dataUpdated = True

        ElseIf dispList.IsChecked Then
            ' The viewports are only made transparent, so they keep their layout size, which
            ' SetCenter and the mouse handlers divide by. lstView is the last child and draws over
            ' them.
            Preview_BackGroundFill.Opacity = 0
            PV3D.Opacity = 0
            PV3D_Triad.Opacity = 0
            ShowListData()
            lstView.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    Private Sub Inputs_Changed(sender As Object, e As RoutedEventArgs) Handles ScanX.Click, ScanY.Click, CombinePlateau.Click, chkRoundVals.Click, txtRoundVals.TextChanged
        _dataUpdated = False
        ' Only the rounding inputs rebuild _points here. Direction and plateau changes just mark
        ' the mesh stale for the next UpdateData.
        If sender.Equals(Me.chkRoundVals) OrElse sender.Equals(Me.txtRoundVals) Then
            ' Events raised while InitializeComponent runs arrive before the constructor sets
            ' _points, and possibly before dispList is assigned. The Nothing checks let those
            ' events pass.
            If _points IsNot Nothing Then
                ' Rounding always starts from _origPoints, so repeated rounding does not compound.
                ' List edits and the previous sort or fill are dropped.
                If chkRoundVals.IsChecked Then
                    _points = RoundDataValues(_origPoints)
                Else
                    _points = _origPoints.Clone
                End If
                _basePoints = _points
            End If
            If dispList?.IsChecked Then
                ShowListData()
            End If
        End If

    End Sub

    'Handles the display of the points and connection method.
    Private Sub UpdateData()
        'set connection mode
        Dim mode As DataMode
        ' ScanX and ScanY share a group, so one of them is always checked; if no branch matches,
        ' mode stays DirectX (0).
        If ScanX.IsChecked AndAlso Not CombinePlateau.IsChecked Then
            mode = DataMode.DirectX
        ElseIf ScanY.IsChecked AndAlso Not CombinePlateau.IsChecked Then
            mode = DataMode.DirectY
        ElseIf ScanX.IsChecked AndAlso CombinePlateau.IsChecked Then
            mode = DataMode.PlateauX
        ElseIf ScanY.IsChecked AndAlso CombinePlateau.IsChecked Then
            mode = DataMode.PlateauY
        End If

        'Get triangles and point data
        Dim ComputeTris As Tuple(Of List(Of Integer()), Media.Media3D.Point3D()) = ComputeTriangles(_basePoints, mode)
        ' _points and _tris must be replaced together, because the indices refer to the new point
        ' order, which is sorted and, in plateau modes, enlarged and merged. Later runs start again
        ' from _basePoints, not from filled points; direct modes only sort, so their result becomes
        ' the base and list edits on it are kept.
        _points = ComputeTris.Item2
        _tris = ComputeTris.Item1
        If mode = DataMode.DirectX OrElse mode = DataMode.DirectY Then _basePoints = _points

        'If the data is being shown in list format, update this only when clicking the button.
        If disp3d.IsChecked Then
            'Take new point and triangle and update the display
            RefreshDisplay()
            ' SetCenter resets the camera transform, so every rebuild discards rotation, pan and
            ' zoom.
            SetCenter()
        End If

    End Sub

    'Shows the formatted data in list form
    Private Sub ShowListData()
        'since this is called with every input changed, we must clear the list before writing the new data.
        lstView.Items.Clear()

        'Adds the data to the listview.
        Dim lentCheck As Integer = (_points.Length) - 1
        ' Tag holds the index into _points, so the items must be rebuilt whenever _points is
        ' replaced or reordered.
        For i As Integer = 0 To lentCheck
            'This tag will then be used to locate the point in the _points list when we attempt to change it.
            Dim lv As New ListViewItem With {.Content = _points(i), .Tag = i}
            'This handles what happens when you change the point.
            AddHandler lv.MouseDoubleClick, AddressOf UpdateItem
            lstView.Items.Add(lv)
        Next

    End Sub

    'Handles updating the _points list based on user changes.
    Private Sub UpdateItem(sender As Object, e As Input.MouseButtonEventArgs)
        Dim lstViewitem As ListViewItem = sender
        'Ask user for value first.
        Dim updatedVal As String = InputBox("New Value", , _points(CInt(lstViewitem.Tag)).ToString)
        'Set the new value and repopulate the list.
        If Not updatedVal = "" Then
            Try
                ' Point3D.Parse expects three numbers, as in the default text; anything else
                ' throws and reaches the message.
                Dim updatePoint As Media3D.Point3D = Media3D.Point3D.Parse(updatedVal)
                ' Only the working copy changes and _dataUpdated stays as it is, so existing
                ' triangles keep their indices and use the new position. A later rounding change
                ' rebuilds from _origPoints and drops the edit, as does a rebuild after a plateau mode.
                _points(CInt(lstViewitem.Tag)) = updatePoint
                ShowListData()
            Catch ex As Exception
                MsgBox(f.LANG.Translate("Input not understood"))
            End Try
        End If

    End Sub

    'Handles the point connections
    Private Function ComputeTriangles(ByVal DataPoints() As Media.Media3D.Point3D, ByVal connectionMode As DataMode) As Tuple(Of List(Of Integer()), Media.Media3D.Point3D())
        ' These locals hide the fields of the same names. The fields change only when UpdateData
        ' assigns the result.
        Dim _tris As New List(Of Integer())
        ' One-element placeholder that every Case replaces.
        Dim _points() As Media.Media3D.Point3D = New Media.Media3D.Point3D(0) {}

        'Compute triangles based on user choice.
        Select Case connectionMode
            Case DataMode.DirectX
                ' SortToGridX joins only consecutive points with matching X, so sorting must come
                ' first.
                DataPoints = SortPointsX(DataPoints)
                ' Direct modes keep the sorted points unchanged, and FormTris indices refer to
                ' this order.
                _points = DataPoints.Clone
                _tris = New List(Of Integer())(DirectConnection(DataPoints, True))
            Case DataMode.DirectY
                DataPoints = SortPointsY(DataPoints)
                _points = DataPoints.Clone
                _tris = New List(Of Integer())(DirectConnection(DataPoints, False))
            Case DataMode.PlateauX
                DataPoints = SortPointsX(DataPoints)
                Dim prom_tup As Tuple(Of List(Of Integer()), Media.Media3D.Point3D()) = PlateauConnection(DataPoints, True)
                _tris = prom_tup.Item1
                _points = prom_tup.Item2
            Case DataMode.PlateauY
                DataPoints = SortPointsY(DataPoints)
                Dim prom_tup As Tuple(Of List(Of Integer()), Media.Media3D.Point3D()) = PlateauConnection(DataPoints, False)
                _tris = prom_tup.Item1
                _points = prom_tup.Item2
        End Select

        Return New Tuple(Of List(Of Integer()), Media.Media3D.Point3D())(_tris, _points)

    End Function

    'Handles the rounding of values passed through the original point list.
    Private Function RoundDataValues(ByVal Points() As Media.Media3D.Point3D) As Media.Media3D.Point3D()
        Dim val As Double
        ' Empty or non-numeric text, as happens mid-typing, shows the message and leaves the
        ' points unrounded.
        If Not Double.TryParse(txtRoundVals.Text, val) Then
            MsgBox(f.LANG.Translate("Input not understood"))
            Return Points
        End If
        ' Zero means no rounding and also avoids dividing by zero; the input array is returned as
        ' is.
        If val = 0 Then Return Points

        Dim RoundedPoints(Points.Length - 1) As Media.Media3D.Point3D

        For i As Integer = 0 To Points.Length - 1
            Dim xPoint As Double = Points(i).X
            Dim yPoint As Double = Points(i).Y
            Dim zPoint As Double = Points(i).Z

            ' Snaps to the nearest multiple of val, and CLng rounds halves to even. With val =
            ' 0.5, X = 1.3 gives 2.6 -> 3 -> 1.5, and X = 0.25 gives 0.5 -> 0 -> 0. A quotient
            ' outside the Long range throws OverflowException.
            xPoint = CLng(xPoint / val) * val
            yPoint = CLng(yPoint / val) * val
            zPoint = CLng(zPoint / val) * val

            RoundedPoints(i) = New Media.Media3D.Point3D(xPoint, yPoint, zPoint)

        Next

        Return RoundedPoints

    End Function

#End Region

#Region "Connection Methods"

    'Collection has no sort function, so we use IComparer and Array here. (sig d x, y, return -1, 0, 1)
    'use this to sort points in X bound
    Private Function SortPointsX(ByVal Points() As Media.Media3D.Point3D) As Media.Media3D.Point3D()
        Dim SOTH As New PointComparerX()
        Dim FTSArray As Media.Media3D.Point3D() = Points.Clone
        Array.Sort(FTSArray, SOTH)

        Return FTSArray

    End Function

    'Class for sorting in direct reference of X
    Private Class PointComparerX
        Implements IComparer
        ''' <summary>
        ''' Orders by X, then by Y, ignoring Z. Points sharing X and Y compare equal, and Array.Sort
        ''' may leave them in any order.
        ''' </summary>
        Public Function Compare(Ox As Object, Oy As Object) As Integer Implements IComparer.Compare
            Dim compareVal As Integer
            Dim x As Media.Media3D.Point3D = CType(Ox, Media.Media3D.Point3D)
            Dim y As Media.Media3D.Point3D = CType(Oy, Media.Media3D.Point3D)

            If x.X > y.X Then
                compareVal = 1
            ElseIf x.X < y.X Then
                compareVal = -1
            ElseIf x.Y > y.Y Then
                compareVal = 1
            ElseIf x.Y < y.Y Then
                compareVal = -1
            Else
                compareVal = 0
            End If

            Return compareVal
        End Function
    End Class

    'Class for sorting in direct reference of Y
    Private Class PointComparerY
        Implements IComparer
        ''' <summary>
        ''' Mirror of PointComparerX, with Y first and then X.
        ''' </summary>
        Public Function Compare(Ox As Object, Oy As Object) As Integer Implements IComparer.Compare
            Dim compareVal As Integer
            Dim x As Media.Media3D.Point3D = CType(Ox, Media.Media3D.Point3D)
            Dim y As Media.Media3D.Point3D = CType(Oy, Media.Media3D.Point3D)

            If x.Y > y.Y Then
                compareVal = 1
            ElseIf x.Y < y.Y Then
                compareVal = -1
            ElseIf x.X > y.X Then
                compareVal = 1
            ElseIf x.X < y.X Then
                compareVal = -1
            Else
                compareVal = 0
            End If

            Return compareVal
        End Function
    End Class

    'similar to above
    'use this to sort points in Y bound
    Private Function SortPointsY(ByVal Points() As Media.Media3D.Point3D) As Media.Media3D.Point3D()
        Dim SOTH As New PointComparerY
        Dim FTSArray As Media.Media3D.Point3D() = Points.Clone
        Array.Sort(FTSArray, SOTH)

        Return FTSArray

    End Function

    'same as X sort
    'if array is sorted now by X
    'samples from array and groups into series
    Private Function SortToGridX(ByVal Points() As Media.Media3D.Point3D) As List(Of List(Of Media.Media3D.Point3D))
        Dim _samples As New List(Of Media.Media3D.Point3D)
        ' A point joins the group when its X is within tol of the group's first point, not the
        ' previous point, so drift cannot chain past tol. Example: a group starting at X = 1 takes
        ' 1.00000005, but 1.0000002 starts a new group.
        Dim tol As Double = 0.0000001
        Dim firstXValue As Double
        Dim _list As New List(Of List(Of Media.Media3D.Point3D))

        ' Needs at least one point; an empty array throws here.
        firstXValue = Points(0).X
        _samples.Add(Points(0))

        For i = 1 To Points.Length - 1
            If firstXValue - tol < Points(i).X AndAlso Points(i).X < firstXValue + tol Then
                _samples.Add(Points(i))
            Else
                _list.Add(_samples)
                _samples = New List(Of Media.Media3D.Point3D)
                firstXValue = Points(i).X
                _samples.Add(Points(i))
            End If

        Next

        ' The last group is added after the loop, since only a change of X closes a group.
        _list.Add(_samples)
        Return _list

    End Function

    'do the same with Y
    'sort to groups
    Private Function SortToGridY(ByVal Points() As Media.Media3D.Point3D) As List(Of List(Of Media.Media3D.Point3D))
        ' Same as SortToGridX, using Y.
        Dim _samples As New List(Of Media.Media3D.Point3D)
        Dim tol As Double = 0.0000001
        Dim firstYValue As Double
        Dim _list As New List(Of List(Of Media.Media3D.Point3D))

        firstYValue = Points(0).Y
        _samples.Add(Points(0))

        For i = 1 To Points.Length - 1
            If firstYValue - tol < Points(i).Y AndAlso Points(i).Y < firstYValue + tol Then
                _samples.Add(Points(i))
            Else
                _list.Add(_samples)
                _samples = New List(Of Media.Media3D.Point3D)
                firstYValue = Points(i).Y
                _samples.Add(Points(i))
            End If

        Next

        _list.Add(_samples)
        Return _list

    End Function

    'create triangles
    '(need 2 dimensional)
    Private Function FormTris(ByVal GridPoints As List(Of List(Of Media.Media3D.Point3D))) As List(Of Integer())
        Dim tris As New List(Of Integer())
        Dim _c As Integer = 0
        Dim _n As Integer = 0
        Dim p3p3 As New List(Of Media.Media3D.Point3D)
        Dim p3p2 As New List(Of Media.Media3D.Point3D)

        ' Each neighbouring pair of groups forms one strip of quads. Indices count points group
        ' after group in this same order, so they are valid only for a flat array laid out that
        ' way, as the sorted input or GridToPoints gives. Fewer than two groups give no triangles.
        For r = 0 To GridPoints.Count - 2
            p3p3 = New List(Of Media.Media3D.Point3D)(GridPoints(r))
            p3p2 = New List(Of Media.Media3D.Point3D)(GridPoints(r + 1))
            ' _n is the flat index of the first point of group r and _c that of group r+1. For two
            ' groups of three points, _n = 0 and _c = 3, giving {0,1,3},{1,4,3},{1,2,4},{2,5,4}.
            _c = _c + p3p3.Count

            For c = 0 To p3p3.Count - 2
                ' Points are paired by position in their groups, so a shorter next group ends the
                ' strip and the extra points of group r get no triangles.
                If c + 1 >= p3p3.Count OrElse c + 1 >= p3p2.Count Then Exit For
                ' Two triangles per quad. Points c and c+1 of group r pair with c and c+1 of group
                ' r+1, sharing the diagonal from c+1 of group r to c of group r+1.
                tris.Add({c + _n, c + _n + 1, c + _c})
                tris.Add({c + _n + 1, c + _c + 1, c + _c})

            Next

            _n = _c

        Next

        Return tris

    End Function

    'takes sorted row data, and adds points creating steps in between
    Private Function FillInStepPoints(ByVal GridPoints As List(Of List(Of Media.Media3D.Point3D)), ByVal ListIsAlongX As Boolean) As List(Of List(Of Media.Media3D.Point3D))
        ' Turns each group into a stepped profile. Between two neighbouring points it inserts two
        ' points at their XY midpoint, the first with the earlier Z and the second with the later
        ' Z, so k points become 3k - 2. Example: (0,0,1),(2,0,3) becomes
        ' (0,0,1),(1,0,1),(1,0,3),(2,0,3).
        Dim newpoint As Media.Media3D.Point3D
        Dim newpointLast As Media.Media3D.Point3D
        Dim p3newRow As New List(Of Media.Media3D.Point3D)
        Dim _list As New List(Of List(Of Media.Media3D.Point3D))
        Dim newRowB As New List(Of Media.Media3D.Point3D)

        ' The output for each pair is expanded group r followed by two in-between groups. Only the
        ' last expanded group is added after the loop, because every other group r+1 is expanded
        ' again as group r of the next pass. With a single input group the loop never runs and the
        ' result is one empty group.
        For r = 0 To GridPoints.Count - 2
            Dim p3row As New List(Of Media.Media3D.Point3D)(GridPoints(r))
            p3newRow = New List(Of Media.Media3D.Point3D)

            Dim tempx As Double
            Dim tempy As Double

            For c = 0 To p3row.Count - 2
                newpoint = p3row(c)
                newpointLast = p3row(c + 1)
                tempx = (newpoint.X + newpointLast.X) / 2
                tempy = (newpoint.Y + newpointLast.Y) / 2

                p3newRow.Add(newpoint)
                p3newRow.Add(New Media.Media3D.Point3D(tempx, tempy, newpoint.Z))
                p3newRow.Add(New Media.Media3D.Point3D(tempx, tempy, newpointLast.Z))

            Next

            p3newRow.Add(newpointLast)
            _list.Add(p3newRow)

            p3row = New List(Of Media.Media3D.Point3D)(GridPoints(r + 1))
            newRowB = New List(Of Media.Media3D.Point3D)

            For c = 0 To p3row.Count - 2
                newpoint = p3row(c)
                newpointLast = p3row(c + 1)
                tempx = (newpoint.X + newpointLast.X) / 2
                tempy = (newpoint.Y + newpointLast.Y) / 2

                newRowB.Add(newpoint)
                newRowB.Add(New Media.Media3D.Point3D(tempx, tempy, newpoint.Z))
                newRowB.Add(New Media.Media3D.Point3D(tempx, tempy, newpointLast.Z))

            Next

            newRowB.Add(newpointLast)

            ' False means the groups share Y. The in-between groups then sit at the average Y and
            ' keep each point's X; the other branch averages X and keeps Y. The first in-between
            ' group carries group r's Z and the second carries group r+1's Z, which forms the step
            ' between them.
            If ListIsAlongX = False Then

                Dim rowDuplicate As New List(Of Media.Media3D.Point3D)(p3newRow)

                ' The in-between groups pair points by index, so they are made only when both
                ' expanded groups have equal counts. Otherwise groups r and r+1 stay directly
                ' adjacent in the output.
                If newRowB.Count = rowDuplicate.Count Then

                    p3newRow = New List(Of Media.Media3D.Point3D)

                    For i = 0 To rowDuplicate.Count - 1
                        tempx = rowDuplicate(i).X
                        tempy = (rowDuplicate(i).Y + newRowB(i).Y) / 2

                        p3newRow.Add(New Media.Media3D.Point3D(tempx, tempy, rowDuplicate(i).Z))

                    Next

                    _list.Add(p3newRow)

                    p3newRow = New List(Of Media.Media3D.Point3D)

                    For i = 0 To rowDuplicate.Count - 1
                        tempx = rowDuplicate(i).X
                        tempy = (rowDuplicate(i).Y + newRowB(i).Y) / 2

                        p3newRow.Add(New Media.Media3D.Point3D(tempx, tempy, newRowB(i).Z))

                    Next

                    _list.Add(p3newRow)

                End If

            Else

                Dim rowDuplicate As New List(Of Media.Media3D.Point3D)(p3newRow)

                If newRowB.Count = rowDuplicate.Count Then

                    p3newRow = New List(Of Media.Media3D.Point3D)

                    For i = 0 To rowDuplicate.Count - 1
                        tempx = (rowDuplicate(i).X + newRowB(i).X) / 2
                        tempy = rowDuplicate(i).Y

                        p3newRow.Add(New Media.Media3D.Point3D(tempx, tempy, rowDuplicate(i).Z))

                    Next

                    _list.Add(p3newRow)

                    p3newRow = New List(Of Media.Media3D.Point3D)

                    For i = 0 To rowDuplicate.Count - 1
                        tempx = (rowDuplicate(i).X + newRowB(i).X) / 2
                        tempy = rowDuplicate(i).Y

                        p3newRow.Add(New Media.Media3D.Point3D(tempx, tempy, newRowB(i).Z))

                    Next

                    _list.Add(p3newRow)

                End If

            End If

        Next

        _list.Add(newRowB)
        Return _list

    End Function

    'converts grid points to 1 dimensional array
    Private Function GridToPoints(ByVal GridPoints As List(Of List(Of Media.Media3D.Point3D))) As Media.Media3D.Point3D()
        ' Flattens the groups in order, the layout that FormTris indexes.
        Dim pointsNew As New List(Of Media.Media3D.Point3D)
        Dim pointsRow As New List(Of Media.Media3D.Point3D)

        For r = 0 To GridPoints.Count - 1
            pointsRow = New List(Of Media.Media3D.Point3D)(GridPoints(r))

            For c = 0 To pointsRow.Count - 1
                pointsNew.Add(pointsRow(c))
            Next
        Next

        Dim pointReturn(pointsNew.Count - 1) As Media.Media3D.Point3D
        pointsNew.CopyTo(pointReturn)

        Return pointReturn

    End Function

    'on collapsed points; remove points directly on top of each other
    Private Function RemoveCollapsedItems(ByVal _pts() As Media.Media3D.Point3D, ByVal _tri As List(Of Integer())) As Tuple(Of Media.Media3D.Point3D(), List(Of Integer()))
        Dim _i As Integer
        Dim _ipr As Integer
        Dim _changeRef As New Dictionary(Of Integer, Integer)
        Dim _ptRef As New Dictionary(Of Media.Media3D.Point3D, Integer)
        Dim _trisNew As New List(Of Integer())
        Dim _pointsNew() As Media.Media3D.Point3D
        Dim collapse As List(Of Integer())

        ' Points merge only when X, Y and Z are exactly equal, as Point3D compares as a dictionary
        ' key; no tolerance applies. The first occurrence keeps its place and later copies map
        ' onto it, so new indices follow the order of first appearance.
        _ipr = 0
        'first, take out the collapsed points
        For i = 0 To _pts.Length - 1

            If _ptRef.TryGetValue(_pts(i), _i) Then
                _changeRef.Add(i, _i)
            Else
                _ptRef.Add(_pts(i), _ipr)
                _changeRef.Add(i, _ipr)
                _ipr = _ipr + 1
            End If

        Next

        'this next then takes the unique items and places in _pointsNew
        '_ptRef - find id of node -> index
        '_changeRef - given an Index find id of node

        ReDim _pointsNew(_ptRef.Count - 1)
        ' _pointsNew(k) has to hold the point whose value in _ptRef is k, or the remapped
        ' triangles point at the wrong vertices. The counter _i matches this only while the
        ' dictionary enumerates in insertion order.
        _i = 0
        For Each kvp As KeyValuePair(Of Media.Media3D.Point3D, Integer) In _ptRef
            'kvp.Value  = id of node
            'kvp.Key = value of point
            _pointsNew(_i) = kvp.Key
            _i = _i + 1
        Next

        'replace index of triangle with corresponding id
        For i = 0 To _tri.Count - 1
            ' _tri is the caller's list object, so replacing its entries here changes the caller's
            ' triangles too.
            Dim _iIndex() As Integer = _tri(i)
            _tri(i) = ({_changeRef.Item(_iIndex(0)), _changeRef.Item(_iIndex(1)), _changeRef.Item(_iIndex(2))})
        Next

        'for any collapsed triangles, note and remove
        collapse = New List(Of Integer())
        ' A triangle that lost a corner to a merge has two equal indices and no area, so it is
        ' dropped; collapse holds the triangles kept. Example: on a flat stretch the two inserted
        ' step points are both (1,0,1), so they merge and the triangles between them vanish.
        For i = 0 To _tri.Count - 1
            If _tri(i)(0) = _tri(i)(1) OrElse _tri(i)(0) = _tri(i)(2) OrElse _tri(i)(1) = _tri(i)(2) Then
                'this triangle is flagged
            Else
                collapse.Add(_tri(i))
            End If
        Next
        _trisNew = New List(Of Integer())(collapse)

        Return New Tuple(Of Media.Media3D.Point3D(), List(Of Integer()))(_pointsNew, _trisNew)

    End Function

    'makes triangles from the points provided
    'is dependent on the cattegory that enables it (sent in order)
    'determine the triangles with the direction providing the direct scan
    Private Function DirectConnection(ByVal Points() As Media.Media3D.Point3D, ByVal useXcomparison As Boolean) As List(Of Integer())
        Dim _tris As New List(Of Integer())
        Dim GridPoints As New List(Of List(Of Media.Media3D.Point3D))

        If useXcomparison = True Then
            'sort points X - two dimensions
            GridPoints = SortToGridX(Points)
        Else
            'sort points Y - two dimensions
            GridPoints = SortToGridY(Points)
        End If

        'now that 2 dimensional return above, create triangles
        _tris = FormTris(GridPoints)

        Return _tris

    End Function

    'this handles stepped data; isotropic averaging
    'collapsed into one plane
    'Determine the triangles with the direction providing the direct scan
    'Points in the opposite direction are determined by the averages of the points along the perpendicular
    Private Function PlateauConnection(ByVal Points() As Media.Media3D.Point3D, ByVal useXcomparison As Boolean) As Tuple(Of List(Of Integer()), Media.Media3D.Point3D())
        Dim _tris As New List(Of Integer())
        Dim GridPoints As New List(Of List(Of Media.Media3D.Point3D))

        'sort points - two dimensions
        'based on step provided, fill in virtual steps for isotropic continuity
        '(compare points along direction getting matching list; and then perpendicular direction; compare produced lists for averages)
        If useXcomparison = True Then
            ' FillInStepPoints needs these groups, and the groups need the sort that
            ' ComputeTriangles does first.
            GridPoints = SortToGridX(Points)
            GridPoints = FillInStepPoints(GridPoints, True)
        Else
            GridPoints = SortToGridY(Points)
            GridPoints = FillInStepPoints(GridPoints, False)
        End If

        'create a single defined array of points and return with triangles
        Points = GridToPoints(GridPoints)

        'now that 2 dimensional return above, create triangles
        _tris = FormTris(GridPoints)
        ' FormTris indexes the flattened grid before merging, so this must run afterwards to remap
        ' points and triangles together. Its tuple puts points first, the reverse of the value
        ' returned here.
        Dim TupleRet As Tuple(Of Media.Media3D.Point3D(), List(Of Integer())) = RemoveCollapsedItems(Points, _tris)

        Return New Tuple(Of List(Of Integer()), Media.Media3D.Point3D())(TupleRet.Item2, TupleRet.Item1)

    End Function

#End Region

#Region "3D Preview"
    Private Sub RefreshDisplay()
        ' Cleared first, so each refresh replaces the whole mesh and lights.
        Preview_Group3D.Children.Clear()
        Dim Model3DSet As New Media.Media3D.Model3DGroup

        ' Eight white directional lights along every diagonal keep faces lit from either side
        ' however the view turns.
        Dim _light1 As Media.Media3D.Model3D
        _light1 = New Media.Media3D.DirectionalLight(Windows.Media.Colors.White, New Media.Media3D.Vector3D(1, 1, 1))
        Model3DSet.Children.Add(_light1)

        _light1 = New Media.Media3D.DirectionalLight(Windows.Media.Colors.White, New Media.Media3D.Vector3D(1, -1, 1))
        Model3DSet.Children.Add(_light1)

        _light1 = New Media.Media3D.DirectionalLight(Windows.Media.Colors.White, New Media.Media3D.Vector3D(-1, 1, 1))
        Model3DSet.Children.Add(_light1)

        _light1 = New Media.Media3D.DirectionalLight(Windows.Media.Colors.White, New Media.Media3D.Vector3D(-1, -1, 1))
        Model3DSet.Children.Add(_light1)

        _light1 = New Media.Media3D.DirectionalLight(Windows.Media.Colors.White, New Media.Media3D.Vector3D(1, 1, -1))
        Model3DSet.Children.Add(_light1)

        _light1 = New Media.Media3D.DirectionalLight(Windows.Media.Colors.White, New Media.Media3D.Vector3D(1, -1, -1))
        Model3DSet.Children.Add(_light1)

        _light1 = New Media.Media3D.DirectionalLight(Windows.Media.Colors.White, New Media.Media3D.Vector3D(-1, 1, -1))
        Model3DSet.Children.Add(_light1)

        _light1 = New Media.Media3D.DirectionalLight(Windows.Media.Colors.White, New Media.Media3D.Vector3D(-1, -1, -1))
        Model3DSet.Children.Add(_light1)

        Dim _mesh3d As New Media.Media3D.MeshGeometry3D
        Dim MDSet As New Media.Media3D.Model3DGroup

        Dim FrontBrush As Windows.Media.Brush = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(255, 120, 120, 120))
        FrontBrush.Opacity = 1
        Dim SpecularBrush As New Media.SolidColorBrush(Windows.Media.Colors.White)
        SpecularBrush.Opacity = 0.3
        Dim DiffuseMaterial1 As New System.Windows.Media.Media3D.DiffuseMaterial(FrontBrush)
        Dim SpecularMaterial1 As New Media.Media3D.SpecularMaterial(SpecularBrush, 300)
        Dim FrontMATG As New System.Windows.Media.Media3D.MaterialGroup
        FrontMATG.Children.Add(DiffuseMaterial1)
        FrontMATG.Children.Add(SpecularMaterial1)
        Dim FrontMAT As Media.Media3D.MaterialGroup = FrontMATG

        Dim BackMATG As New Media.Media3D.MaterialGroup
        Dim BackBrush As Windows.Media.Brush = New System.Windows.Media.SolidColorBrush(Windows.Media.Colors.DarkGray)
        BackBrush.Opacity = 1
        DiffuseMaterial1 = New System.Windows.Media.Media3D.DiffuseMaterial(BackBrush)
        BackMATG.Children.Add(DiffuseMaterial1)
        BackMATG.Children.Add(SpecularMaterial1)
        Dim BackMAT As Media.Media3D.MaterialGroup = BackMATG

        Dim lent As Integer = _points.Length - 1
        For i = 0 To lent
            _mesh3d.Positions.Add(_points(i))
            'Make normal equal to plate normals. make normals point in up direction
        Next


        Dim cntDraw As Integer = 0
        Dim nVect As System.Windows.Media.Media3D.Vector3D
        Dim V1, V2 As System.Windows.Media.Media3D.Vector3D
        Dim vNormals(lent) As System.Windows.Media.Media3D.Vector3D
        For i = 0 To _tris.Count - 1
            'compute normal for triangle
            Dim _selected As Integer() = _tris(i)
            V1 = Media.Media3D.Point3D.Subtract(_points(_selected(1)), _points(_selected(0)))
            V2 = Media.Media3D.Point3D.Subtract(_points(_selected(2)), _points(_selected(0)))
            ' Corner order sets which side the normal faces, by the right-hand rule for corners 0,
            ' 1, 2.
            nVect = System.Windows.Media.Media3D.Vector3D.CrossProduct(V1, V2)
            vNormals(_selected(0)) = vNormals(_selected(0)) + nVect
            vNormals(_selected(1)) = vNormals(_selected(1)) + nVect
            vNormals(_selected(2)) = vNormals(_selected(2)) + nVect

            _mesh3d.TriangleIndices.Add(_selected(0))
            _mesh3d.TriangleIndices.Add(_selected(1))
            _mesh3d.TriangleIndices.Add(_selected(2))

        Next
        For i = 0 To lent
            _mesh3d.Normals.Add(vNormals(i))
        Next

        Dim Model3DG As Media.Media3D.Model3D
        Model3DG = New Media.Media3D.GeometryModel3D
        DirectCast(Model3DG, System.Windows.Media.Media3D.GeometryModel3D).Geometry = _mesh3d
        DirectCast(Model3DG, System.Windows.Media.Media3D.GeometryModel3D).Material = FrontMAT
        DirectCast(Model3DG, System.Windows.Media.Media3D.GeometryModel3D).BackMaterial = BackMAT
        MDSet.Children.Add(Model3DG)
        Model3DG = Nothing

        Preview_Group3D.Children.Add(MDSet)
        Preview_Group3D.Children.Add(Model3DSet)
    End Sub
#End Region

#Region "Camera"
    Private Sub SetCamera()
        'Set up cameras and bind draw items to cameras
        PCam3D = PCam3D_Pers
        PV3D.Camera = PCam3D
        UpdateTriadTransform()

    End Sub
    Private Sub SetCenter()
        'Track the center position of the plate at the time the near-far края are stored, then reset the image POV using these values
        Dim NearPoint As Media.Media3D.Point3D = New Media.Media3D.Point3D
        Dim FarPoint As Media.Media3D.Point3D = New Media.Media3D.Point3D
        ' NearPoint is passed as Max and FarPoint as Min. Both are widened from the origin values
        ' set above, so the bounds always include 0 on each axis.
        mCenter = FindDisplayedCenter(NearPoint, FarPoint)

        Dim LookDir As Media.Media3D.Vector3D
        Dim CamPosition As Media.Media3D.Point3D
        Dim UpDirection As New Media.Media3D.Vector3D(0, 1, 0)
        Dim DV As Double
        ' Uses whichever extent is larger per pixel of viewport, so the model fits across both
        ' width and height.
        If (NearPoint.X - FarPoint.X) / PV3D.ActualWidth >= (NearPoint.Y - FarPoint.Y) / PV3D.ActualHeight Then
            DV = (NearPoint.X - FarPoint.X)
        Else
            DV = (NearPoint.Y - FarPoint.Y)
        End If

        ' Doubled to leave a margin around the model.
        DV = DV * 2

        CamPosition = New Media.Media3D.Point3D
        CamPosition.X = (NearPoint.X + FarPoint.X) / 2
        CamPosition.Y = (NearPoint.Y + FarPoint.Y) / 2
        ' FieldOfView / 360 * PI is half the field of view in radians. At distance DV / (2
        ' tan(half angle)) a width of DV fills the view. With the default 45 degrees and DV = 20,
        ' the camera sits about 24.1 above the highest Z.
        CamPosition.Z = NearPoint.Z + DV / (2 * Math.Tan(PCam3D_Pers.FieldOfView / 360 * Math.PI))

        LookDir = New Media.Media3D.Vector3D
        LookDir.X = (NearPoint.X + FarPoint.X) / 2 - CamPosition.X
        LookDir.Y = (NearPoint.Y + FarPoint.Y) / 2 - CamPosition.Y
        ' CamPosition already holds the XY centre, so LookDir points straight down -Z toward the
        ' box centre. Its length equals the camera distance, which wheel and drag zoom scale by.
        LookDir.Z = (NearPoint.Z + FarPoint.Z) / 2 - CamPosition.Z

        With PCam3D_Pers
            ' A fresh transform drops all rotation, pan and zoom built up by the mouse handlers.
            .Transform = New Media.Media3D.MatrixTransform3D
            .Position = CamPosition
            .LookDirection = LookDir
            .UpDirection = UpDirection
        End With
        UpdateTriadTransform()
    End Sub

    Private Sub SetCenter(ByVal Center As Media.Media3D.Point3D)
        'Track the center position of the plate at the time the near-far края are stored, then reset the image POV using these values
        Dim NearPoint As Media.Media3D.Point3D = New Media.Media3D.Point3D
        Dim FarPoint As Media.Media3D.Point3D = New Media.Media3D.Point3D
        FindDisplayedCenter(NearPoint, FarPoint)

        Dim SeparationDistanceNear As Double
        Dim SeparationDistanceFar As Double
        Dim SeparationDistance As Double

        mCenter = Center

        SeparationDistanceFar = Media.Media3D.Point3D.Subtract(Center, FarPoint).Length
        SeparationDistanceNear = Media.Media3D.Point3D.Subtract(NearPoint, Center).Length

        If SeparationDistanceNear >= SeparationDistanceFar Then
            SeparationDistance = 2 * SeparationDistanceNear
        Else
            SeparationDistance = 2 * SeparationDistanceFar
        End If

        Dim DistanceFromCenter As Double = -(SeparationDistance / 2) / Math.Tan((PCam3D_Pers.FieldOfView / 2) * Math.PI / 180)

        Dim T3DG As New Media.Media3D.Transform3DGroup

        'Start by retrieving current look direction and current position for the 3D camera
        'Calculate the position that the camera needs to be at in order to look at the Center of the image
        'Calculate the translate transform that will move the camera from its current location to the target location
        With PCam3D_Pers
            Dim stretchVec As Media.Media3D.Vector3D = PCam3D.Transform.Transform(.LookDirection)
            Dim currentPosition As Media.Media3D.Point3D = PCam3D.Transform.Transform(.Position)
            stretchVec.Normalize()
            Dim TargetPosition As Media.Media3D.Point3D = Media.Media3D.Point3D.Add(Center, Media.Media3D.Vector3D.Multiply(DistanceFromCenter, stretchVec))

            T3DG.Children.Add(PCam3D.Transform)
            Dim moveVector As Media.Media3D.Vector3D = Media.Media3D.Point3D.Subtract(TargetPosition, currentPosition)
            T3DG.Children.Add(New Media.Media3D.TranslateTransform3D(moveVector))
            .Transform = T3DG
        End With

        PCam3D = PCam3D_Pers
        UpdateTriadTransform()

    End Sub
    Private Function FindDisplayedCenter(ByRef Max As Media.Media3D.Point3D, ByRef Min As Media.Media3D.Point3D) As Media.Media3D.Point3D
        'Take current point list and find maximum and minimum values.  Use those to calculate the average center point relative to the current view
        If _points Is Nothing OrElse _points.Length < 1 Then
            Max = New Media.Media3D.Point3D
            Min = New Media.Media3D.Point3D
            Return New Media.Media3D.Point3D
        End If

        For i As Integer = 0 To _points.Length - 1
            With _points(i)
                ' Max and Min are not reset here; they grow from the caller's values.
                If .X > Max.X Then
                    Max.X = .X
                ElseIf .X < Min.X Then
                    Min.X = .X
                End If
                If .Y > Max.Y Then
                    Max.Y = .Y
                ElseIf .Y < Min.Y Then
                    Min.Y = .Y
                End If
                If .Z > Max.Z Then
                    Max.Z = .Z
                ElseIf .Z < Min.Z Then
                    Min.Z = .Z
                End If
            End With
        Next i

        Return New Media.Media3D.Point3D((Max.X + Min.X) / 2, (Max.Y + Min.Y) / 2, (Max.Z + Min.Z) / 2)

    End Function
    Private Sub UpdateTriadTransform()
        'Graphic of ORIGIN position relative to triad
        'triad   = in the corner geometry of pointed units
        'movement = to shift view while maintaining original orientation of image.
        'Update of world axis triad camera on view change thus create readjustment transform for triad elements
        If PCam3D Is Nothing OrElse PCam3D_Triad Is Nothing Then Exit Sub
        Dim CamTr As System.Windows.Media.Media3D.Transform3D = PCam3D.Transform.Clone
        'In lieu of making this a separate matrix (trirad x TriadTr) take advantage of the back transform to get rid of movement
        Dim mtx As System.Windows.Media.Media3D.Matrix3D = CamTr.Value
        ' Zeroing the offset keeps the camera's rotation and drops its translation, so the triad
        ' turns with the view but stays centred in its corner viewport.
        mtx.OffsetX = 0
        mtx.OffsetY = 0
        mtx.OffsetZ = 0
        CamTr = New System.Windows.Media.Media3D.MatrixTransform3D(mtx)
        PCam3D_Triad.Transform = CamTr

    End Sub

    Private Sub Zoom_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles Preview_Track3DElement.MouseWheel
        'Zoom in or out by shifting the camera position
        Me.Cursor = Input.Cursors.SizeNS

        Dim TFG As New Media.Media3D.Transform3DGroup
        ' A wheel notch usually has Delta 120, giving 0.24. Since LookDirection spans camera to
        ' centre, one notch moves the camera 24% of the distance set by SetCenter.
        Dim Shift As Double = e.Delta / 500
        ' Applied before the current transform, so the step follows the camera's present view
        ' direction.
        TFG.Children.Add(New Media.Media3D.TranslateTransform3D(Shift * PCam3D_Pers.LookDirection))
        TFG.Children.Add(PCam3D.Transform)
        PCam3D.Transform = TFG
        Me.Cursor = Nothing

    End Sub
    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Preview_Track3DElement.MouseUp
        'Stop rotate or pan action on release of mouse button
        mDown = 0
        Me.Cursor = Nothing

    End Sub

    Private Sub Button_MousePreviewDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Preview_Track3DElement.PreviewMouseDown
        'Enable hit test visibility, can be disabled for other user input but is needed for mouse over of downloaded values
        If Windows.Input.Keyboard.Modifiers <> Windows.Input.ModifierKeys.Control AndAlso Windows.Input.Keyboard.Modifiers <> Windows.Input.ModifierKeys.Shift AndAlso
            Not e.RightButton = Windows.Input.MouseButtonState.Pressed AndAlso Not PV3D.IsHitTestVisible Then
            PV3D.IsHitTestVisible = True
        End If

        'Shift  +  Left-Click         = tumble (zoom in/out rotate)
        '----------------------------------------------------
        'Ctrl   +  Left-Click         = zoom in/out
        'Shift  +  Right-Click        = zoom in/out rotate (same as above)
        'Mid-button + click/drag      = zoom in/out
        '----------------------------------------------------
        'Left-Click                   = pan
        '----------------------------------------------------
        'Double Left-Click           = view from selected point or center

    End Sub
    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Preview_Track3DElement.MouseDown
        'zoom     -  right click  or shift-left click    or  ctrl-left click or middle click
        'rotate   -  left click in Track3D
        'pan      -  new left click on Bottom Canvas - not contained in this application
        '            zooms per mouse click - does not accumulate zoom
        'move view direction at center i.e. rotate   - shift-left click send mDown = pan

        If e.LeftButton = Input.MouseButtonState.Pressed AndAlso Input.Keyboard.Modifiers = Input.ModifierKeys.None Then
            mDown = 1
            mMove = False
        ElseIf e.RightButton = Input.MouseButtonState.Pressed AndAlso Input.Keyboard.Modifiers = Input.ModifierKeys.None Then
            mDown = 3
            mMove = False
        ElseIf e.MiddleButton = Input.MouseButtonState.Pressed OrElse (e.LeftButton = Input.MouseButtonState.Pressed AndAlso Input.Keyboard.Modifiers = Input.ModifierKeys.Control) Then
            mDown = 2
            mMove = False
        ElseIf e.LeftButton = Input.MouseButtonState.Pressed AndAlso Input.Keyboard.Modifiers = Input.ModifierKeys.Shift Then
            mDown = 1
            mMove = False
        Else
            Exit Sub
        End If

        ' A double click resets the view to the computed centre and ends the drag.
        If e.ClickCount = 2 Then
            SetCenter()
            mDown = 0
            Me.Cursor = Nothing
            Exit Sub
        End If

        Dim CursorPosition As Point = Input.Mouse.GetPosition(PV3D)
        ' Stored with the origin at the viewport centre and Y up, matching ImageCenter in
        ' Track3D_MouseMove. PV3D and Preview_Track3DElement fill the same grid cell.
        mLastPos = New Point(CursorPosition.X - Preview_Track3DElement.ActualWidth / 2, Preview_Track3DElement.ActualHeight / 2 - CursorPosition.Y)

    End Sub

    Private Sub Track3D_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Preview_Track3DElement.MouseMove
        'all values - Point3D, Vector3D, rotations, translations, etc. are positive in the plus x = right, +y = down, -z= toward viewer
        If mDown Then
            Try


                Dim CursorPosition As Point = Input.Mouse.GetPosition(Preview_Track3DElement)
                Dim ImageCenter As New Point(CursorPosition.X - Preview_Track3DElement.ActualWidth / 2, Preview_Track3DElement.ActualHeight / 2 - CursorPosition.Y)
                Dim DeltaX As Double = ImageCenter.X - mLastPos.X
                Dim DeltaY As Double = ImageCenter.Y - mLastPos.Y
                Dim MoveInScreenPlane As New Media.Media3D.Vector3D
                Dim CameraMatrix As Media.Media3D.Matrix3D = PCam3D.Transform.Value
                Dim Phi As Double = 0          'Angle around which look vector is rotated

                Dim Cam3DFGSpins As New Media.Media3D.Transform3DGroup   'change in view due to left click on canvas file
                Dim Cam3DFGTriad As New Media.Media3D.Transform3DGroup
                If mDown = 1 Then
                    'find the rotation angle around which the camera view vector will point
                    mMove = True
                    If DeltaX <> 0 AndAlso DeltaY <> 0 Then
                        Phi = Math.Asin(Math.Abs(DeltaY) / Math.Sqrt(Math.Pow(DeltaX, 2) + Math.Pow(DeltaY, 2)))
                        If DeltaX < 0 AndAlso DeltaY > 0 Then Phi = Phi + Math.PI / 2       'second quadrant
                        If DeltaX < 0 AndAlso DeltaY < 0 Then Phi = Phi + Math.PI           'third quadrant
                        If DeltaX > 0 AndAlso DeltaY < 0 Then Phi = Phi + 3 * Math.PI / 2     'fourth quadrant
                    ElseIf DeltaX = 0 AndAlso DeltaY <> 0 Then
                        'travel up (positive) or down (negative) on y only
                        Phi = If(Math.Sign(DeltaY) > 0, Math.PI / 2, 3 * Math.PI / 2)
                    ElseIf DeltaX <> 0 AndAlso DeltaY = 0 Then
                        'travel right (positive) or left (negative) on x only
                        Phi = If(Math.Sign(DeltaX) > 0, 0, Math.PI)
                    End If

                    Dim PhiConvert As Double = Phi + Math.PI / 2

                    'the vector below is the axis of rotation for the camera; x and y are switched from the view
                    Dim VectorConvert As New Media.Media3D.Vector3D(Math.Cos(PhiConvert) * 4, Math.Sin(PhiConvert) * 4, 0)

                    'for a left click, the change in mouse move times an increment will amount to degrees of rotation
                    Dim DegOfRotation As Double = 0.02 * Math.Sqrt(Math.Pow(DeltaX, 2) + Math.Pow(DeltaY, 2))
                    Dim minDistanceOnScreen As Double = PV3D.ActualHeight
                    If PV3D.ActualWidth < minDistanceOnScreen Then minDistanceOnScreen = PV3D.ActualWidth
                    minDistanceOnScreen = minDistanceOnScreen / 2
                    ' Outside the circle inscribed in the viewport the drag rolls the view about
                    ' its axis, and inside it tumbles. The radius is half the shorter side, e.g.
                    ' 250 in an 800 x 500 view.
                    If ImageCenter.X * ImageCenter.X + ImageCenter.Y * ImageCenter.Y > minDistanceOnScreen * minDistanceOnScreen Then
                        'rotate in the plane of the screen

                        Dim rotatingClockwise As Boolean
                        If ImageCenter.X >= 0 AndAlso ImageCenter.Y >= 0 Then
                            'first form in the upper right of screen
                            If DeltaX >= 0 OrElse DeltaY < 0 Then       'second quadrant or first left type or fourth right type
                                rotatingClockwise = True      'dragging to the point just mouse down is clockwise
                                Me.Cursor = Input.Cursors.ScrollSE
                            Else
                                rotatingClockwise = False                    'dragging to the point just mouse down counterclockwise
                                Me.Cursor = Input.Cursors.ScrollNW
                            End If
                        ElseIf ImageCenter.X < 0 AndAlso ImageCenter.Y >= 0 Then
                            'second form in the upper left of the screen
                            If DeltaX >= 0 OrElse DeltaY >= 0 Then        'third quadrant or second left type or first right type
                                rotatingClockwise = True
                                Me.Cursor = Input.Cursors.ScrollNE
                            Else
                                rotatingClockwise = False
                                Me.Cursor = Input.Cursors.ScrollSW
                            End If
                        ElseIf ImageCenter.X < 0 AndAlso ImageCenter.Y < 0 Then
                            'third form in the lower left of the screen
                            If DeltaX < 0 OrElse DeltaY >= 0 Then        'fourth quadrant or third left type or second right type
                                rotatingClockwise = True
                                Me.Cursor = Input.Cursors.ScrollNW
                            Else
                                rotatingClockwise = False
                                Me.Cursor = Input.Cursors.ScrollSE
                            End If
                        Else
                            'fourth form in the lower right of the screen
                            If DeltaX < 0 OrElse DeltaY < 0 Then
                                rotatingClockwise = True
                                Me.Cursor = Input.Cursors.ScrollSW
                            Else
                                rotatingClockwise = False
                                Me.Cursor = Input.Cursors.ScrollNE
                            End If
                        End If

                        'using the axis of rotation and an angle determine the quaternion for the camera's new view direction (Vector3D)
                        VectorConvert = PCam3D.Transform.Transform(New Media.Media3D.Vector3D(0.0, 0.0, 1.0))       'z axis vector
                        If rotatingClockwise Then       'rotate about the camera z axis converted to plate coordinates
                            Dim RotationQuaternion As New Media.Media3D.QuaternionRotation3D(New Media.Media3D.Quaternion(VectorConvert, DegOfRotation * 180 / Math.PI))

                            'the plates need to be reoriented for the new view
                            'center of rotation is the center of the plates to rotate them about their own axis, not the screen center
                            'first update the camera transform to the current.
                            Cam3DFGSpins.Children.Add(PCam3D.Transform)
                            ' Pivots about mCenter so the model turns in place rather than around
                            ' the world origin.
                            Cam3DFGSpins.Children.Add(New Media.Media3D.RotateTransform3D(RotationQuaternion, mCenter))
                            Cam3DFGTriad.Children.Add(PCam3D_Triad.Transform)
                            ' The triad gets the same rotation about its own origin to stay in
                            ' step with the main view.
                            Cam3DFGTriad.Children.Add(New Media.Media3D.RotateTransform3D(RotationQuaternion, New Media.Media3D.Point3D(0, 0, 0)))
                            PCam3D_Triad.Transform = Cam3DFGTriad

                        Else      'note - DegOfRotation in radians wants to be positive for 2D graph angles, thus cw=ccw when mouse motion is negative
                            Dim RotationQuaternion As New Media.Media3D.QuaternionRotation3D(New Media.Media3D.Quaternion(VectorConvert, -DegOfRotation * 180 / Math.PI))
                            Cam3DFGSpins.Children.Add(PCam3D.Transform)
                            Cam3DFGSpins.Children.Add(New Media.Media3D.RotateTransform3D(RotationQuaternion, mCenter))
                            Cam3DFGTriad.Children.Add(PCam3D_Triad.Transform)
                            Cam3DFGTriad.Children.Add(New Media.Media3D.RotateTransform3D(RotationQuaternion, New Media.Media3D.Point3D(0, 0, 0)))
                            PCam3D_Triad.Transform = Cam3DFGTriad

                        End If


                    Else
                        'rotate up, down, left, right
                        Me.Cursor = Input.Cursors.ScrollAll

                        'transform vector back into plate coordinates
                        VectorConvert = PCam3D.Transform.Transform(New Media.Media3D.Vector3D(-DeltaY, DeltaX, 0))
                        ' A zero axis cannot define a rotation. Leaving here also keeps mLastPos,
                        ' so this motion carries over to the next move.
                        If VectorConvert.X = 0.0 AndAlso VectorConvert.Y = 0.0 AndAlso VectorConvert.Z = 0.0 Then Exit Sub

                        Dim RotationQuaternion As New Media.Media3D.QuaternionRotation3D(New Media.Media3D.Quaternion(VectorConvert, -DegOfRotation * 180 / Math.PI))

                        Cam3DFGSpins.Children.Add(PCam3D.Transform)
                        Cam3DFGSpins.Children.Add(New Media.Media3D.RotateTransform3D(RotationQuaternion, mCenter))
                        Cam3DFGTriad.Children.Add(PCam3D_Triad.Transform)
                        Cam3DFGTriad.Children.Add(New Media.Media3D.RotateTransform3D(RotationQuaternion, New Media.Media3D.Point3D(0, 0, 0)))
                        PCam3D_Triad.Transform = Cam3DFGTriad


                    End If

                ElseIf mDown = 3 Then
                    'Pan the camera oppositely to the mouse drag
                    mMove = True
                    Me.Cursor = Input.Cursors.SizeAll
                    'Standard operating procedure is to translate the camera position
                    'in the horizontal direction
                    Dim direction As Media.Media3D.Vector3D = Media.Media3D.Point3D.Subtract(mCenter, PCam3D_Pers.Position)
                    ' Half the visible height at the distance of mCenter. A drag across the full
                    ' viewport height moves the camera 2 * PanConversion, one visible height, so
                    ' the scene tracks the cursor.
                    Dim PanConversion As Double = direction.Length * Math.Tan(PCam3D_Pers.FieldOfView / 360 * Math.PI)
                    Dim RightVector As Media.Media3D.Vector3D = System.Windows.Media.Media3D.Vector3D.CrossProduct(direction, PCam3D_Pers.UpDirection)
                    ' The camera moves opposite to the drag. The translation goes before the
                    ' current transform, so it acts in camera space.
                    MoveInScreenPlane = (-2 * DeltaY) / (Preview_Track3DElement.ActualHeight) * PanConversion * PCam3D_Pers.UpDirection - (2 * DeltaX) / (Preview_Track3DElement.ActualWidth) * PanConversion * (RightVector) / RightVector.Length

                    Cam3DFGSpins.Children.Add(New Media.Media3D.TranslateTransform3D(MoveInScreenPlane))
                    Cam3DFGSpins.Children.Add(PCam3D.Transform)

                ElseIf mDown = 2 Then
                    'track up and down motion in the plane of the screen to zoom in and out instead of a regular zoom
                    mMove = True
                    Me.Cursor = Input.Cursors.SizeNS
                    ' Dragging up (DeltaY > 0) backs away along LookDirection; 50 pixels moves
                    ' half the SetCenter distance.
                    Cam3DFGSpins.Children.Add(New Media.Media3D.TranslateTransform3D(-DeltaY / 100 * PCam3D_Pers.LookDirection))
                    Cam3DFGSpins.Children.Add(PCam3D.Transform)

                End If

                PCam3D.Transform = Cam3DFGSpins

                ' Deltas are per event, so the last position must advance after each applied step.
                mLastPos = ImageCenter
            Catch ex As Exception
                MsgBox("Viewer error; Viewer will now reset:" & vbCrLf & ex.Message)
                PCam3D_Pers = New Media.Media3D.PerspectiveCamera
                PCam3D_Pers.NearPlaneDistance = 0.000000001 * 10000
                PCam3D_Pers.FarPlaneDistance = 1000000000
                PCam3D_Pers.FieldOfView = 75
                SetCamera()
                SetCenter()
            End Try
        End If

    End Sub


#End Region

#Region "OK/Cancel"
    'Returns the point list minus any duplicate points, also returns the triangle array as well to be used for calculating
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' _tris is Nothing until UpdateData first runs, which otherwise happens only when the 3D
        ' view is chosen. This lets OK work straight from the list view.
        If Not _dataUpdated Then
            UpdateData()
        End If

        ' With no triangles, ReDim to -1 gives an empty array, not Nothing. STLData stays Nothing
        ' only after Cancel or a plain close, so callers can tell the two apart.
        ReDim STLData(_tris.Count - 1)
        Dim color As System.Windows.Media.Color = System.Windows.Media.Colors.DarkGray

        Dim V1, V2, nVect As System.Windows.Media.Media3D.Vector3D

        For i = 0 To _tris.Count - 1
            'compute normal for triangle
            Dim _selected As Integer() = _tris(i)

            V1 = Media.Media3D.Point3D.Subtract(_points(_selected(1)), _points(_selected(0)))
            V2 = Media.Media3D.Point3D.Subtract(_points(_selected(2)), _points(_selected(0)))
            ' The normal is not normalised; its length is twice the triangle area. Corners
            ' (0,0,0),(1,0,0),(0,1,0) give (0,0,1) for an area of 0.5.
            nVect = System.Windows.Media.Media3D.Vector3D.CrossProduct(V1, V2)

            ' One facet per triangle, with all three corners sharing the face normal and DarkGray.
            STLData(i) = New modMeshClasses.STLData({_points(_selected(0)), _points(_selected(1)), _points(_selected(2))},
                                   {nVect, nVect, nVect},
                                   {color, color, color})
        Next
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        STLData = Nothing
        Me.Close()
    End Sub
#End Region
End Class
