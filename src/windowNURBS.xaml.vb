' Runs two test views in one window. The first is a 2D canvas: clicks collect points, the first
' four become Bezier control points, and buttons draw knots and curves from them. The second is a
' 3D viewport: the mouse orbits, rolls, pans and dollies the camera. Body, edge, vertex and patch
' data are injected through the write-only properties, passed to PatchSeparator, and turned into
' coloured triangles by the DefineSTLData overloads, which UpdateDisplay renders. ShowKnots must
' run before either curve button, because it fills _p3D and _knots.
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Shapes
Imports InStep.NURBS

Public Class windowNURBS

    ''' <summary>
    ''' Canvas positions in click order. Only the first four are used as control points, and
    ''' ClearData empties the list.
    ''' </summary>
    Dim _points As New List(Of Point)
    ''' <summary>
    ''' The four control points, lifted to 3D with Z = 0. ShowKnots fills this array and
    ''' ShowSegmentedBezier reads it.
    ''' </summary>
    Dim _p3D() As Point3D
    ''' <summary>
    ''' 2D copies of the points returned by Bezier.CubicKnots. ShowNETBezier and the closing line of
    ''' ShowSegmentedBezier read this array.
    ''' </summary>
    Dim _knots() As Point

    Private Sub canvasBezier_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles canvasBezier.MouseDown
        Dim pnt As Point = e.GetPosition(canvasBezier)
        _points.Add(pnt)

        Dim ell As New Ellipse
        With ell
            .Height = 3
            .Width = 3
            .Fill = New SolidColorBrush(Colors.Green)
        End With
        ' The 3x3 marker's top-left corner sits at the click, so the dot hangs just below and
        ' right of the clicked point.
        Canvas.SetTop(ell, pnt.Y)
        Canvas.SetLeft(ell, pnt.X)

        canvasBezier.Children.Add(ell)
    End Sub

    Private Sub ClearData() Handles btnClear.Click
        canvasBezier.Children.Clear()
        ' _p3D and _knots are left untouched, so the curve buttons still work on the previous four
        ' points until ShowKnots runs again.
        _points.Clear()
    End Sub

    Private Sub ShowKnots() Handles btnShowKnots.Click
        ' Both arrays are resized to four slots on every call, which drops any earlier contents.
        ReDim _p3D(3)
        ReDim _knots(3)

        ' Reads _points(0) to _points(3), so at least four clicks are needed before this button is
        ' pressed.
        For i = 0 To 3
            _p3D(i) = New Point3D(_points(i).X, _points(i).Y, 0)
        Next

        Dim bz As New Bezier(_p3D)

        Dim p() As Point3D = bz.CubicKnots

        For i = 0 To p.Length - 1

            Dim rect As New Rectangle
            With rect
                .Height = 3
                .Width = 3
                .Fill = New SolidColorBrush(Colors.Blue)
            End With
            ' The 1-pixel offset roughly centres the 3x3 square on the knot, unlike the click
            ' dots, which are anchored at their corner.
            Canvas.SetTop(rect, p(i).Y - 1)
            Canvas.SetLeft(rect, p(i).X - 1)

            ' Only the X and Y of each knot are kept, because the canvas is 2D and Z is always 0
            ' here.
            _knots(i) = New Point(p(i).X, p(i).Y)

            canvasBezier.Children.Add(rect)
        Next
    End Sub

    Private Sub ShowNETBezier() Handles btnShowBezierInternal.Click

        ' WPF's BezierSegment is cubic, taking two control points and an end point. This segment
        ' runs from the figure start at _knots(0), through controls _knots(0) and _knots(1), to
        ' _knots(2).
        Dim segment1 As New BezierSegment(_knots(0), _knots(1), _knots(2), False)
        ' The second segment starts where the first ends, at _knots(2), uses _knots(1) and
        ' _knots(2) as controls, and ends at _knots(3).
        Dim segment2 As New BezierSegment(_knots(1), _knots(2), _knots(3), False)

        Dim bzFigure As New PathFigure
        bzFigure.StartPoint = _knots(0)
        ' A closed figure adds a straight line from the last segment's end back to StartPoint when
        ' stroked.
        bzFigure.IsClosed = True

        bzFigure.Segments.Add(segment1)
        bzFigure.Segments.Add(segment2)

        Dim bzGeom As New PathGeometry
        bzGeom.Figures.Add(bzFigure)

        Dim bzPath As New Path
        bzPath.Stroke = Brushes.Red
        bzPath.StrokeThickness = 1
        bzPath.Data = bzGeom

        canvasBezier.Children.Add(bzPath)

    End Sub

    Private Sub ShowSegmentedBezier() Handles btnShowBezier.Click
        ' 100 samples. Because i runs 0..99 and is divided by 100, the parameter goes 0, 0.01,
        ' ..., 0.99 and never reaches 1.
        Dim pnts(99) As Point3D
        Dim i As Integer

        Dim bzConv As New BezierConverter
        For i = 0 To pnts.Length - 1
            ' Integer division with / yields a Double in VB, so i / pnts.Length is a fraction,
            ' e.g. 37 / 100 = 0.37.
            pnts(i) = bzConv.BezierPoint(_p3D, i / pnts.Length)
        Next

        Dim ln As Line
        ' Joins consecutive samples, giving 99 short lines for 100 points.
        For i = 0 To pnts.Length - 2
            ln = New Line
            ln.Stroke = Brushes.PaleVioletRed
            ln.StrokeThickness = 1
            ln.X1 = pnts(i).X
            ln.Y1 = pnts(i).Y
            ln.X2 = pnts(i + 1).X
            ln.Y2 = pnts(i + 1).Y
            canvasBezier.Children.Add(ln)
        Next

        ' Closes the gap between the last sample at t = 0.99 and the curve end, using the knot
        ' stored by ShowKnots.
        ln = New Line
        ln.Stroke = Brushes.PaleVioletRed
        ln.StrokeThickness = 1
        ln.X1 = pnts(pnts.Length - 1).X
        ln.Y1 = pnts(pnts.Length - 1).Y
        ln.X2 = _knots(3).X
        ln.Y2 = _knots(3).Y
        canvasBezier.Children.Add(ln)

    End Sub

    Private Sub Zoom_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles Track3DN.MouseWheel

        Me.Cursor = System.Windows.Input.Cursors.SizeNS

        Dim T As New Media3D.Transform3DGroup
        ' One standard wheel notch reports a Delta of 120, which moves the camera 0.24
        ' LookDirection lengths, forward for positive Delta and back for negative.
        Dim fLen As Double = e.Delta / 500

        Dim Zoomfactor As Double = 1
        fLen = fLen * Zoomfactor

        ' The translation is added before the existing transform, so the step is measured along
        ' the untransformed LookDirection and the earlier rotations and moves then act on top of
        ' it.
        T.Children.Add(New Media3D.TranslateTransform3D(fLen * Camera3DN.LookDirection))
        T.Children.Add(Camera3DN.Transform)
        Camera3DN.Transform = T

        Me.Cursor = Nothing


    End Sub

    ''' <summary>
    ''' Releasing any button ends the current drag mode, so the next MouseMove exits at once.
    ''' </summary>
    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Track3DN.MouseUp
        mDown = 0
        Me.Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Maps the button and modifier state to a drag mode in mDown: 1 = rotate (left, alone or with
    ''' Shift), 3 = pan (right), 2 = dolly (middle, any modifiers), 9 = Ctrl+right. The branches are
    ''' tested in order, so the first match wins.
    ''' </summary>
    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Track3DN.MouseDown
        If e.LeftButton = Input.MouseButtonState.Pressed AndAlso Input.Keyboard.Modifiers = Input.ModifierKeys.None Then
            mDown = 1
            mMove = False
        ElseIf e.RightButton = Input.MouseButtonState.Pressed AndAlso Input.Keyboard.Modifiers = Input.ModifierKeys.None Then
            mDown = 3
            mMove = False
        ElseIf e.MiddleButton = Input.MouseButtonState.Pressed Then
            mDown = 2
            mMove = False
        ElseIf e.RightButton = Input.MouseButtonState.Pressed AndAlso Input.Keyboard.Modifiers = Input.ModifierKeys.Control Then
            mDown = 9
            mMove = False
        ElseIf e.LeftButton = Input.MouseButtonState.Pressed AndAlso Input.Keyboard.Modifiers = Input.ModifierKeys.Shift Then
            mDown = 1
            mMove = False
        Else
            Exit Sub
        End If

        ' A double click cancels the drag and re-frames the model through SetCenter, which also
        ' resets the camera transform.
        If e.ClickCount = 2 Then
            mDown = 0
            mMove = False
            SetCenter()
            mLastPos = New Point(0, 0)
            Exit Sub
        End If

        Dim pos As Point = Input.Mouse.GetPosition(V3D)
        ' Stores the press point relative to the viewport centre, with Y flipped to point up,
        ' matching the actPos frame used in MouseMove.
        mLastPos = New Point(pos.X - Track3DN.ActualWidth / 2, Track3DN.ActualHeight / 2 - pos.Y)
    End Sub

    ''' <summary>
    ''' Applies one incremental camera change per mouse move, based on the delta from mLastPos. The
    ''' new transform wraps the current Camera3DN.Transform, so the changes build up over the drag.
    ''' </summary>
    Private Sub Track3D_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Track3DN.MouseMove
        If mDown = 0 Then Exit Sub

        Dim mPos As Point = Input.Mouse.GetPosition(Track3DN)
        ' Converts to a centre-origin, Y-up frame. For example, on a 400x300 viewport the pixel
        ' (250, 100) becomes (50, 50).
        Dim actPos As New Point(mPos.X - Track3DN.ActualWidth / 2, Track3DN.ActualHeight / 2 - mPos.Y)
        Dim dx As Double = actPos.X - mLastPos.X
        Dim dy As Double = actPos.Y - mLastPos.Y
        Dim camMatrix As New Matrix3D
        camMatrix = Camera3DN.Transform.Value
        Dim angle As Double = 0
        Dim radius As Double
        Dim grp As New Transform3DGroup

        If mDown = 1 Then
            mMove = True
            If dx <> 0 AndAlso dy <> 0 Then
                ' Direction of the drag. For example, dx = 3 and dy = 4 gives asin(4/5) ≈ 0.927
                ' rad with no quadrant offset.
                angle = Math.Asin(Math.Abs(dy) / Math.Sqrt(dx ^ 2 + dy ^ 2))
                If dx < 0 AndAlso dy > 0 Then
                    angle += Math.PI / 2
                ElseIf dx < 0 AndAlso dy < 0 Then
                    angle += Math.PI
                ElseIf dx > 0 AndAlso dy < 0 Then
                    angle += Math.PI * 3 / 2
                End If
            ElseIf dx = 0 AndAlso dy <> 0 Then
                angle = If(Math.Sign(dy) > 0, Math.PI / 2, Math.PI * 3 / 2)
            ElseIf dx <> 0 AndAlso dy = 0 Then
                angle = If(Math.Sign(dx) > 0, 0.0, Math.PI)
            End If

            Dim rotAngle As Double = angle + Math.PI / 2
            Dim axis As New Vector3D(Math.Cos(rotAngle) * 4, Math.Sin(rotAngle) * 4, 0)
            ' Rotation size grows with drag length. A 5-pixel drag (3, 4) gives 0.1 rad, which is
            ' passed to Quaternion as about 5.73 degrees.
            Dim rotDist As Double = 0.02 * Math.Sqrt(dx ^ 2 + dy ^ 2)

            ' The rotation region is a circle whose radius is half the smaller viewport side.
            ' Drags outside it roll the view, and drags inside it tumble the model.
            radius = V3D.ActualHeight
            If V3D.ActualWidth < radius Then radius = V3D.ActualWidth

            ' A zero radius, for example before layout, leaves grp empty, so the camera is
            ' unchanged and only mLastPos advances.
            If radius > 0 Then
                radius /= 2
                If actPos.X ^ 2 + actPos.Y ^ 2 > radius ^ 2 Then
                    Dim bClockwise As Boolean
                    ' The quadrant of the pointer and the drag direction choose the roll
                    ' direction, so a circular drag around the centre rolls consistently. The
                    ' cursor shows the chosen direction.
                    If actPos.X >= 0 AndAlso actPos.Y >= 0 Then
                        If dx >= 0 OrElse dy < 0 Then
                            bClockwise = True
                            Me.Cursor = Input.Cursors.ScrollSE
                        Else
                            bClockwise = False
                            Me.Cursor = Input.Cursors.ScrollNW
                        End If
                    ElseIf actPos.X < 0 AndAlso actPos.Y >= 0 Then
                        If dx >= 0 OrElse dy >= 0 Then
                            bClockwise = True
                            Me.Cursor = Input.Cursors.ScrollNE
                        Else
                            bClockwise = False
                            Me.Cursor = Input.Cursors.ScrollSW
                        End If
                    ElseIf actPos.X < 0 AndAlso actPos.Y < 0 Then
                        If dx < 0 OrElse dy >= 0 Then
                            bClockwise = True
                            Me.Cursor = Input.Cursors.ScrollNW
                        Else
                            bClockwise = False
                            Me.Cursor = Input.Cursors.ScrollSE
                        End If
                    Else
                        If dx < 0 OrElse dy < 0 Then
                            bClockwise = True
                            Me.Cursor = Input.Cursors.ScrollSW
                        Else
                            bClockwise = False
                            Me.Cursor = Input.Cursors.ScrollNE
                        End If
                    End If

                    ' Roll axis: the camera's local Z axis carried through the current camera
                    ' matrix.
                    axis = Vector3D.Multiply(New Vector3D(0, 0, 1), camMatrix)
                    If bClockwise Then
                        ' Quaternion takes its angle in degrees, hence the radians-to-degrees
                        ' factor. The rotation pivots about mCenter, which SetCenter sets.
                        Dim rot As New QuaternionRotation3D(New Quaternion(axis, rotDist * 180 / Math.PI))
                        grp.Children.Add(Camera3DN.Transform)
                        grp.Children.Add(New RotateTransform3D(rot, mCenter))
                    Else
                        Dim rot As New QuaternionRotation3D(New Quaternion(axis, -rotDist * 180 / Math.PI))
                        grp.Children.Add(Camera3DN.Transform)
                        grp.Children.Add(New RotateTransform3D(rot, mCenter))
                    End If
                Else
                    Me.Cursor = Input.Cursors.ScrollAll
                    ' Trackball axis: perpendicular to the drag in screen space, (-dy, dx),
                    ' carried into world space by the camera matrix.
                    axis = Vector3D.Multiply(New Vector3D(-dy, dx, 0), camMatrix)
                    ' A zero axis cannot define a rotation, so the handler leaves early. In that
                    ' case mLastPos is not advanced either.
                    If axis.X = 0 AndAlso axis.Y = 0 AndAlso axis.Z = 0 Then Exit Sub

                    Dim rot As New QuaternionRotation3D(New Quaternion(axis, -rotDist * 180 / Math.PI))
                    grp.Children.Add(Camera3DN.Transform)
                    grp.Children.Add(New RotateTransform3D(rot, mCenter))
                End If
            End If

        ElseIf mDown = 3 Then
            mMove = True
            Me.Cursor = Input.Cursors.SizeAll
            Dim camDir As Vector3D = Point3D.Subtract(mCenter, Camera3DN.Position)
            ' FieldOfView / 360 * π is half the field of view in radians, so halfHeight is half
            ' the visible extent at the pivot's distance. For example, 45° at distance 100 gives
            ' 100 · tan(22.5°) ≈ 41.4.
            Dim halfHeight As Double = camDir.Length * Math.Tan(Camera3DN.FieldOfView / 360 * Math.PI)
            Dim sideDir As Vector3D = Vector3D.CrossProduct(camDir, Camera3DN.UpDirection)
            ' Scales the pixel delta so that dragging across the full viewport moves the view by
            ' 2·halfHeight. Up motion follows UpDirection, and side motion follows the normalised
            ' cross product of view and up.
            Dim shift As Vector3D = -2 * dy / Track3DN.ActualHeight * halfHeight * Camera3DN.UpDirection - 2 * dx / Track3DN.ActualWidth * halfHeight * sideDir / sideDir.Length
            grp.Children.Add(New TranslateTransform3D(shift))
            grp.Children.Add(Camera3DN.Transform)

        ElseIf mDown = 2 Then
            mMove = True
            Me.Cursor = Input.Cursors.SizeNS
            ' Middle drag moves the camera along LookDirection, 1% of its length per pixel of
            ' vertical motion.
            grp.Children.Add(New TranslateTransform3D(-dy / 100 * Camera3DN.LookDirection))
            grp.Children.Add(Camera3DN.Transform)
        End If

        ' Each branch that moves the camera rebuilds the whole transform. mLastPos advances so the
        ' next event measures only its own delta.
        If grp.Children.Count > 0 Then Camera3DN.Transform = grp
        mLastPos = actPos
    End Sub

    Public WriteOnly Property SetPatches As List(Of Patch)
        Set(value As List(Of Patch))
            _patches = value
        End Set
    End Property
    ''' <summary>
    ''' Array.Clone is a shallow copy, so the window keeps its own array but shares the BodyGeom
    ''' elements with the caller. SetVertices and SetEdges behave the same way, while SetPatches
    ''' stores the caller's list itself.
    ''' </summary>
    Public WriteOnly Property SetBodies As BodyGeom()
        Set(value As BodyGeom())
            _bodies = CType(value.Clone, BodyGeom())
        End Set
    End Property

    Public WriteOnly Property SetVertices As Vertex()
        Set(value As Vertex())
            vertices = CType(value.Clone, Vertex())
        End Set
    End Property

    Public WriteOnly Property SetEdges As EdgeGeom()
        Set(value As EdgeGeom())
            _edges = CType(value.Clone, EdgeGeom())
        End Set
    End Property

    Private WriteOnly Property SetCandidates As List(Of Integer)
        Set(value As List(Of Integer))
            _candidates = value
        End Set
    End Property

    ''' <summary>
    ''' Pivot for rotations, set by SetCenter to the centre of the used vertices' bounding box.
    ''' </summary>
    Private mCenter As Point3D
    ''' <summary>
    ''' Drag mode set on mouse down: 0 = none, 1 = rotate, 2 = dolly, 3 = pan, 9 = Ctrl+right.
    ''' </summary>
    Private mDown As Integer
    Private mMove As Boolean
    ''' <summary>
    ''' Pointer position from the previous event, in the centre-origin, Y-up frame.
    ''' </summary>
    Private mLastPos As Point
    ''' <summary>
    ''' Triangles currently shown. Each DefineSTLData call replaces the array, and UpdateDisplay
    ''' renders it.
    ''' </summary>
    Private STL() As DisplaySTL

    ''' <summary>
    ''' One coloured triangle, ready to render: three corners, a face normal and a material built
    ''' from a single colour.
    ''' </summary>
    Private Class DisplaySTL
        Public V As Point3D()
        Public Norm As Vector3D
        Public Mat As MaterialGroup
        Public Sub New(ByVal V1 As Point3D, ByVal V2 As Point3D, ByVal V3 As Point3D, ByVal Color As Color)
            ReDim V(2)

            V(0) = V1
            V(1) = V2
            V(2) = V3

            Dim V12 As Vector3D
            V12 = Point3D.Subtract(V2, V1)
            Dim V13 As Vector3D
            V13 = Point3D.Subtract(V3, V1)

            ' The normal is not normalised. Its direction follows the vertex order,
            ' counter-clockwise when seen from the side it points to.
            Norm = Vector3D.CrossProduct(V12, V13)

            ' Emissive, diffuse and specular layers all use the triangle colour, so the colour
            ' stays visible even where the lights hit it weakly. The specular power is 50.
            Dim matDiff As New Media3D.DiffuseMaterial(New SolidColorBrush(Color))
            Dim matSpec As New Media3D.SpecularMaterial(New SolidColorBrush(Color), 50)
            Dim matEmis As New Media3D.EmissiveMaterial(New SolidColorBrush(Color))

            Mat = New MaterialGroup
            Mat.Children.Add(matEmis)
            Mat.Children.Add(matDiff)
            Mat.Children.Add(matSpec)

        End Sub
    End Class

    Private vertices() As Vertex
    Private _patches As List(Of Patch)
    Private _candidates As List(Of Integer)
    Private _bodies() As BodyGeom
    Private _edges() As EdgeGeom

    Private Sub TriggerUpdate() Handles ShowCandidates.Checked, ShowPlanar.Checked, RandomColors.Checked, txtAngleIncr.TextChanged, txtAngleRange.TextChanged
        Dim dIncr As Double
        If txtAngleIncr IsNot Nothing AndAlso Double.TryParse(txtAngleIncr.Text, dIncr) AndAlso txtAngleRange IsNot Nothing Then
            Dim dRange As Double
            Double.TryParse(txtAngleRange.Text, dRange)
        End If
    End Sub

    Private Sub _3DTabSelected()
        Dim bTab As Boolean = Tab3D.IsSelected
    End Sub

    ''' <summary>
    ''' Computes candidate features of the first body and shows them in yellow over the gray body,
    ''' using the List(Of Integer) overload of DefineSTLData.
    ''' </summary>
    Private Sub BtnShowCandidates() Handles DispCandidates.Click
        Dim p As New PatchSeparator

        Dim lst As List(Of Integer) = p.GetCandidates(_bodies(0), _edges, vertices, 0)

        STL = DefineSTLData(lst, vertices, _bodies)
        UpdateDisplay()
    End Sub

    Private Sub BtnShowRange() Handles DispRange.Click
        Dim p As New PatchSeparator()
        ' Double.Parse throws on empty or non-numeric text, so both text boxes must hold numbers
        ' before this button is pressed. The same holds for the other grouped-display buttons.
        p.AngleRange = Double.Parse(txtAngleRange.Text)
        p.IncrementalAngle = Double.Parse(txtAngleIncr.Text)

        ' Returns groups of feature indices. The List(Of List(Of Integer)) overload gives each
        ' group its own colour.
        Dim lstRng As List(Of List(Of Integer)) = p.GetRangeItems(_bodies(0), _edges, vertices, 0)

        STL = DefineSTLData(lstRng, vertices, _bodies)
        UpdateDisplay()
    End Sub

    Private Sub BtnShowConnected() Handles DispConnected.Click
        Dim p As New PatchSeparator()
        p.AngleRange = Double.Parse(txtAngleRange.Text)
        p.IncrementalAngle = Double.Parse(txtAngleIncr.Text)

        Dim lstRng As List(Of List(Of Integer)) = p.GetConnectedItems(_bodies(0), _edges, vertices, 0)

        STL = DefineSTLData(lstRng, vertices, _bodies)
        UpdateDisplay()

    End Sub

    Private Sub BtnShowIncrementals() Handles DispIncremental.Click
        Dim p As New PatchSeparator()
        p.AngleRange = Double.Parse(txtAngleRange.Text)
        p.IncrementalAngle = Double.Parse(txtAngleIncr.Text)

        Dim lstRng As List(Of List(Of Integer)) = p.GetIncrementalItems(_bodies(0), _edges, vertices, 0)

        STL = DefineSTLData(lstRng, vertices, _bodies)
        UpdateDisplay()
    End Sub

    Private Sub BtnShowPrePatch() Handles DispPrePatch.Click
        Dim p As New PatchSeparator()
        p.AngleRange = Double.Parse(txtAngleRange.Text)
        p.IncrementalAngle = Double.Parse(txtAngleIncr.Text)

        Dim lstRng As List(Of List(Of Integer)) = p.GetPatchItems(_bodies(0), _edges, vertices, 0)

        STL = DefineSTLData(lstRng, vertices, _bodies)
        UpdateDisplay()
    End Sub

    ''' <summary>
    ''' Full patch pipeline: split the first body into patches, keep the patches and NURBS
    ''' candidates in fields, then draw through the List(Of Patch) overload, which reads both.
    ''' </summary>
    Private Sub Update3DData()
        ' Does nothing until vertex and body data have been injected.
        If vertices Is Nothing OrElse _bodies Is Nothing Then Exit Sub

        Dim p As New PatchSeparator
        p.IncrementalAngle = Double.Parse(txtAngleIncr.Text)
        p.AngleRange = Double.Parse(txtAngleRange.Text)

        p.GetPatches(_bodies(0), _edges, vertices, 0)
        ' The property setters store the separator's lists themselves, so _patches and _candidates
        ' share them with p.
        SetPatches = p.Patches
        SetCandidates = p.NURBSCandidates

        STL = DefineSTLData(_patches, vertices, _bodies)
        UpdateDisplay()
    End Sub


    ''' <summary>
    ''' Builds the triangle list for whole patches. With ShowCandidates unchecked, each patch is
    ''' drawn in its own colour, with gray leftover features when ShowPlanar is checked. With
    ''' ShowCandidates checked, patch colours are ignored and candidate features of the first body
    ''' are marked dark cyan over gray.
    ''' </summary>
    Private Overloads Function DefineSTLData(ByVal Patches As List(Of Patch), ByVal Vertex() As Vertex, ByVal Bodies() As BodyGeom) As DisplaySTL()
        Dim j, k, i, n As Integer
        Dim DispList As List(Of DisplaySTL)

        ' The Nothing result leaves UpdateDisplay with nothing to draw.
        If Patches Is Nothing Then Return Nothing

        ' Holds the negation of the checkbox, so the If Not bShowPlanar branch below runs exactly
        ' when ShowPlanar is checked.
        Dim bShowPlanar As Boolean = Not ShowPlanar.IsChecked
        Dim bRandomColors As Boolean = RandomColors.IsChecked

        Dim bShowCandidates As Boolean = ShowCandidates.IsChecked

        DispList = New List(Of DisplaySTL)

        Dim e, b As Integer

        Dim patchColors(Patches.Count - 1) As Color

        ' Taking Ticks modulo Integer.MaxValue keeps the seed within the Integer range that Random
        ' accepts.
        Dim rnd As New Random(Now.Ticks Mod Integer.MaxValue)
        For j = 0 To Patches.Count - 1
            ' Without random colours, seeding with the patch index gives each patch the same
            ' colour on every run.
            Dim r As Random = If(bRandomColors, rnd, New Random(j))
            Dim rgb(2) As Byte
            r.NextBytes(rgb)
            ' The bytes are placed in R, G, B order as rgb(2), rgb(0), rgb(1). The grouped
            ' overload uses the same seed and order, so patch j and group j get identical colours.
            patchColors(j) = Color.FromArgb(255, rgb(2), rgb(0), rgb(1))
        Next

        If Not bShowCandidates Then
            For j = 0 To Patches.Count - 1
                For k = 0 To Patches(j).FeatureList.Count - 1
                    Dim ft As FeatureGeom = Bodies(Patches(j).BodyIndex).Feature(Patches(j).FeatureList(k))
                    ' VertexPoints holds vertex indices in consecutive triples, one triple per
                    ' triangle. Stepping by 3 turns each triple into one DisplaySTL.
                    For n = 0 To ft.VertexPoints.Length - 1 Step 3
                        Dim STL As New DisplaySTL(Vertex(ft.VertexPoints(n)).Location, Vertex(ft.VertexPoints(n + 1)).Location, Vertex(ft.VertexPoints(n + 2)).Location, patchColors(j))
                        DispList.Add(STL)
                    Next
                    ft = Nothing
                Next
            Next

            If Not bShowPlanar Then
                For i = 0 To Bodies.Length - 1
                    ' Collects the feature indices that any patch assigns to body i. The
                    ' ContainsKey check keeps a feature claimed by several patches from being
                    ' added twice.
                    Dim dctPatch As New Dictionary(Of Integer, Boolean)
                    For j = 0 To Patches.Count - 1
                        For k = 0 To Patches(j).FeatureList.Count - 1
                            Dim a As Integer = Patches(j).FeatureList(k)
                            If Patches(j).BodyIndex = i AndAlso Not dctPatch.ContainsKey(a) Then
                                dctPatch.Add(a, True)
                            End If
                        Next
                    Next
                    ' Every feature of the body not claimed by a patch is drawn in gray, so the
                    ' whole body stays visible around the coloured patches.
                    For k = 0 To Bodies(i).Feature.Length - 1
                        If Not dctPatch.ContainsKey(k) Then
                            Dim ftgm As FeatureGeom = Bodies(i).Feature(k)
                            For n = 0 To ftgm.VertexPoints.Length - 1 Step 3
                                Dim STL As New DisplaySTL(Vertex(ftgm.VertexPoints(n)).Location, Vertex(ftgm.VertexPoints(n + 1)).Location, Vertex(ftgm.VertexPoints(n + 2)).Location, Colors.Gray)
                                DispList.Add(STL)
                            Next
                            ftgm = Nothing
                        End If
                    Next
                Next
            End If
        Else
            Dim clrCandidate As Color = Colors.DarkCyan
            Dim clrNormal As Color = Colors.Gray

            For b = 0 To Bodies.Length - 1

                ' The array is sized per body. _candidates holds indices of the first body only, so
                ' other bodies get no candidate marks.
                Dim lstFoundIdx(Bodies(b).Feature.Length - 1) As Boolean

                For e = 0 To If(b = 0, _candidates.Count - 1, -1)
                    lstFoundIdx(_candidates(e)) = True
                Next


                For e = 0 To Bodies(b).Feature.Length - 1
                    Dim feat As FeatureGeom = Bodies(b).Feature(e)
                    If lstFoundIdx(e) Then
                        n = 0
                        Dim STL As New DisplaySTL(Vertex(feat.VertexPoints(n)).Location, Vertex(feat.VertexPoints(n + 1)).Location, Vertex(feat.VertexPoints(n + 2)).Location, clrCandidate)
                        DispList.Add(STL)
                    Else
                        For n = 0 To feat.VertexPoints.Length - 1 Step 3
                            Dim STL As New DisplaySTL(Vertex(feat.VertexPoints(n)).Location, Vertex(feat.VertexPoints(n + 1)).Location, Vertex(feat.VertexPoints(n + 2)).Location, clrNormal)
                            DispList.Add(STL)
                        Next
                    End If

                    feat = Nothing
                Next

            Next

        End If

        ' Copies the list into an array of exactly DispList.Count triangles. An empty list gives a
        ' zero-length array, which UpdateDisplay renders as no geometry.
        Dim N2(DispList.Count - 1) As DisplaySTL
        DispList.CopyTo(N2)

        Return N2

    End Function

    ''' <summary>
    ''' Draws the first body with the listed feature indices in yellow and every other feature in
    ''' gray. The Vertex array supplies the corner positions, while features are looked up in
    ''' _bodies instead of Bodies.
    ''' </summary>
    Private Overloads Function DefineSTLData(ByVal HighlightItems As List(Of Integer), ByVal Vertex() As Vertex, ByVal Bodies() As BodyGeom) As DisplaySTL()
        If HighlightItems Is Nothing Then
            Return Nothing
        End If

        Dim j, k As Integer
        Dim DispList As New List(Of DisplaySTL)

        Dim b As Integer
        Dim HighlightColor As Color = Colors.Yellow
        Dim NormalColor As Color = Colors.Gray

        Dim lstNormal As New List(Of Integer)

        ' Flag array over feature indices 0 to 100000. Marking is O(1) per item, and duplicate
        ' indices simply set the same flag again.
        Dim bFoundIdx(100000) As Boolean
        For j = 0 To HighlightItems.Count - 1
            bFoundIdx(HighlightItems(j)) = True
        Next

        ' Only the first body is drawn, so only its features are listed.
        For b = 0 To 0
            For j = 0 To _bodies(b).Feature.Length - 1
                If Not bFoundIdx(j) Then lstNormal.Add(j)
            Next
        Next

        ' The flags are only needed to build lstNormal, so the array is released before the
        ' triangles are built.
        Erase bFoundIdx

        ' Highlighted triangles are added before the normal ones, so a feature listed twice in
        ' HighlightItems produces two copies of its triangles.
        For j = 0 To HighlightItems.Count - 1
            Dim ft As FeatureGeom = _bodies(0).Feature(HighlightItems(j))
            For k = 0 To ft.VertexPoints.Length - 1 Step 3
                Dim STL As New DisplaySTL(Vertex(ft.VertexPoints(k)).Location, Vertex(ft.VertexPoints(k + 1)).Location, Vertex(ft.VertexPoints(k + 2)).Location, HighlightColor)
                DispList.Add(STL)
            Next
            ft = Nothing
        Next

        For j = 0 To lstNormal.Count - 1
            Dim ft As FeatureGeom = _bodies(0).Feature(lstNormal(j))
            For k = 0 To ft.VertexPoints.Length - 1 Step 3
                Dim STL As New DisplaySTL(Vertex(ft.VertexPoints(k)).Location, Vertex(ft.VertexPoints(k + 1)).Location, Vertex(ft.VertexPoints(k + 2)).Location, NormalColor)
                DispList.Add(STL)
            Next
            ft = Nothing
        Next

        Dim N2(DispList.Count - 1) As DisplaySTL
        DispList.CopyTo(N2)

        Return N2

    End Function

    ''' <summary>
    ''' Like the single-list overload, but each inner list is a group with its own colour. Features
    ''' in no group are gray, and only the first body is drawn.
    ''' </summary>
    Private Overloads Function DefineSTLData(ByVal HighlightItems As List(Of List(Of Integer)), ByVal Vertex() As Vertex, ByVal Bodies() As BodyGeom) As DisplaySTL()
        If HighlightItems Is Nothing Then Return Nothing

        Dim j, k, i As Integer
        Dim DispList As New List(Of DisplaySTL)

        Dim b As Integer
        Dim HighlightColors(HighlightItems.Count - 1) As Color
        Dim NormalColor As Color = Colors.Gray

        For j = 0 To HighlightItems.Count - 1
            ' Seeding with the group index makes colours repeatable: group j has the same colour
            ' on every call and on every button.
            Dim r As New Random(j)
            Dim rgb(2) As Byte
            r.NextBytes(rgb)
            HighlightColors(j) = Color.FromArgb(255, rgb(2), rgb(0), rgb(1))
        Next

        Dim lstNormal As New List(Of Integer)

        Dim bFoundIdx(100000) As Boolean
        For j = 0 To HighlightItems.Count - 1
            For k = 0 To HighlightItems(j).Count - 1
                ' A feature that appears in several groups is drawn once per group. The later
                ' group's triangles are added later in DispList.
                bFoundIdx(HighlightItems(j)(k)) = True
            Next
        Next

        For b = 0 To 0
            For j = 0 To _bodies(b).Feature.Length - 1
                If Not bFoundIdx(j) Then lstNormal.Add(j)
            Next
        Next

        Erase bFoundIdx


        For j = 0 To HighlightItems.Count - 1

            For k = 0 To HighlightItems(j).Count - 1
                Dim ft As FeatureGeom = _bodies(0).Feature(HighlightItems(j)(k))
                For i = 0 To ft.VertexPoints.Length - 1 Step 3
                    Dim STL As New DisplaySTL(Vertex(ft.VertexPoints(i)).Location, Vertex(ft.VertexPoints(i + 1)).Location, Vertex(ft.VertexPoints(i + 2)).Location, HighlightColors(j))
                    DispList.Add(STL)
                Next
                ft = Nothing
            Next
        Next

        For j = 0 To lstNormal.Count - 1
            Dim ft As FeatureGeom = _bodies(0).Feature(lstNormal(j))
            For i = 0 To ft.VertexPoints.Length - 1 Step 3
                Dim STL As New DisplaySTL(Vertex(ft.VertexPoints(i)).Location, Vertex(ft.VertexPoints(i + 1)).Location, Vertex(ft.VertexPoints(i + 2)).Location, NormalColor)
                DispList.Add(STL)
            Next
            ft = Nothing
        Next

        Dim N2(DispList.Count - 1) As DisplaySTL
        DispList.CopyTo(N2)

        Return N2

    End Function

    ''' <summary>
    ''' Rebuilds the whole 3D scene from STL. It clears Group3DN, adds one model per triangle in a
    ''' single Model3DGroup, and then adds lights again, because the Clear also removed the previous
    ''' lights.
    ''' </summary>
    Private Sub UpdateDisplay()
        If STL Is Nothing Then Exit Sub
        Dim md3GroupTemp As Media3D.Model3DGroup = New Media3D.Model3DGroup()

        Dim i As Integer
        Dim e As Integer

        ' Generate MaterialGroup

        Dim specularMaterial As New Media3D.SpecularMaterial(New SolidColorBrush(Color.FromArgb(255, 30, 30, 30)), 100)
        Dim matDiff As New Media3D.DiffuseMaterial(New SolidColorBrush(Color.FromArgb(255, 70, 70, 70)))

        Dim MtrlGrp As MaterialGroup = New MaterialGroup()
        MtrlGrp.Children.Add(specularMaterial)
        MtrlGrp.Children.Add(matDiff)

        Me.Group3DN.Children.Clear()

        For i = 0 To STL.Length - 1
            ' Each triangle gets its own mesh with three positions and indices 0, 1, 2. Every
            ' corner carries the same face normal, so the triangles shade flat.
            Dim myMesh As Media3D.MeshGeometry3D = New Media3D.MeshGeometry3D()

            With myMesh
                For e = 0 To 2
                    .Positions.Add(STL(i).V(e))
                    .Normals.Add(STL(i).Norm)
                    .TriangleIndices.Add(e)
                Next
            End With

            Dim myGeometryModel As Media3D.GeometryModel3D = New Media3D.GeometryModel3D
            myGeometryModel.Geometry = myMesh
            myGeometryModel.Material = STL(i).Mat
            ' Setting BackMaterial to the same material makes both faces visible, so the winding
            ' of the source triangles does not decide what is visible.
            myGeometryModel.BackMaterial = STL(i).Mat

            md3GroupTemp.Children.Add(myGeometryModel)

        Next


        If Not md3GroupTemp Is Nothing Then
            Me.Group3DN.Children.Add(md3GroupTemp)
        End If

        ' Must follow the Clear above, otherwise the scene would be left without its directional
        ' lights.
        Me.SetCubeLights()

    End Sub

    ''' <summary>
    ''' Frames the model. It finds the bounding box of the used vertices and makes its centre the
    ''' rotation pivot. It then places the camera on the +Z side looking back at that centre and
    ''' discards all earlier mouse transforms.
    ''' </summary>
    Private Sub SetCenter()
        Dim rMax As New Point3D()
        Dim rMin As New Point3D()

        mCenter = FindDisplayedCenter(rMax, rMin)

        Dim UpVector As New Vector3D(0, 1, 0)

        Dim ZoomDist As Double
        ' Picks the box side that is larger relative to the viewport side along the same axis. For
        ' example, a 200x100 box in an 800x400 viewport gives 0.25 against 0.25, and X wins
        ' because of >=.
        If (rMax.X - rMin.X) / Me.V3D.ActualWidth >= (rMax.Y - rMin.Y) / Me.V3D.ActualHeight Then
            ZoomDist = rMax.X - rMin.X
        Else
            ZoomDist = rMax.Y - rMin.Y
        End If
        ' Doubling the span leaves a margin, so the chosen side fills about half the view.
        ZoomDist = ZoomDist * 2

        Dim MaxPos As Media3D.Point3D
        MaxPos = New Point3D()
        MaxPos.X = (rMax.X + rMin.X) / 2
        MaxPos.Y = (rMax.Y + rMin.Y) / 2
        ' WPF's FieldOfView is horizontal, so at distance ZoomDist / (2·tan(FOV/2)) the visible
        ' width at the box front (rMax.Z) equals ZoomDist. For example, a 45° view and ZoomDist
        ' 400 put the camera about 483 units in front of the box.
        MaxPos.Z = rMax.Z + (ZoomDist / (2 * Math.Tan((Me.Camera3DN.FieldOfView / 360) * Math.PI)))

        Dim LookDir As Vector3D = New Vector3D()
        ' X and Y are zero because the camera sits over the box centre, so LookDir points straight
        ' down -Z, with a length equal to the distance to the box's middle depth.
        LookDir.X = (rMax.X + rMin.X) / 2 - MaxPos.X
        LookDir.Y = (rMax.Y + rMin.Y) / 2 - MaxPos.Y
        LookDir.Z = (rMax.Z + rMin.Z) / 2 - MaxPos.Z

        With Me.Camera3DN
            ' The identity transform drops every rotation, pan and zoom applied through the mouse
            ' handlers, so each re-frame starts from a clean camera.
            .Transform = New Media3D.MatrixTransform3D()
            .Position = MaxPos
            .LookDirection = LookDir
            .UpDirection = UpVector
        End With
    End Sub


    ''' <summary>
    ''' Returns the midpoint of the axis-aligned bounding box of vertices flagged VertUsed, and
    ''' passes the box out through Max and Min. With no vertices, Max and Min are both the origin.
    ''' </summary>
    Private Function FindDisplayedCenter(ByRef Max As Point3D, ByRef Min As Point3D) As Point3D
        Dim i, iFirst As Integer

        If vertices Is Nothing OrElse vertices.Count = 0 Then
            Max = New Point3D
            Min = New Point3D

        ElseIf vertices.Count > 1 Then

            ' Seeds Max and Min with the first used vertex and starts the scan after it, so the
            ' box is never initialised with a point that is not drawn.
            For i = 0 To vertices.Count - 1
                If vertices(i).VertUsed Then
                    If i < vertices.Count - 1 Then
                        iFirst = i + 1
                    End If
                    Max = vertices(i).Location
                    Min = vertices(i).Location
                    Exit For
                End If
            Next


            For i = iFirst To vertices.Count - 1
                If vertices(i).VertUsed Then
                    With vertices(i).Location
                        ' The Else If only tests Min when the value did not raise Max. Both bounds
                        ' begin at a real vertex, so a value above Max cannot also be below Min.
                        If .X > Max.X Then Max.X = .X Else If .X < Min.X Then Min.X = .X
                        If .Y > Max.Y Then Max.Y = .Y Else If .Y < Min.Y Then Min.Y = .Y
                        If .Z > Max.Z Then Max.Z = .Z Else If .Z < Min.Z Then Min.Z = .Z
                    End With
                End If
            Next
            Return New Point3D((Max.X + Min.X) / 2, (Max.Y + Min.Y) / 2, (Max.Z + Min.Z) / 2)
        End If
    End Function

    ''' <summary>
    ''' Adds eight white directional lights along the cube diagonals, so every face orientation
    ''' receives direct light from several directions.
    ''' </summary>
    Private Sub SetCubeLights()
        Dim mg As New Media3D.Model3DGroup()

        mg.Children.Add(New Media3D.DirectionalLight(Colors.White, New Media3D.Vector3D(1, 1, 1)))
        mg.Children.Add(New Media3D.DirectionalLight(Colors.White, New Media3D.Vector3D(1, -1, 1)))
        mg.Children.Add(New Media3D.DirectionalLight(Colors.White, New Media3D.Vector3D(-1, 1, 1)))
        mg.Children.Add(New Media3D.DirectionalLight(Colors.White, New Media3D.Vector3D(-1, -1, 1)))
        mg.Children.Add(New Media3D.DirectionalLight(Colors.White, New Media3D.Vector3D(1, 1, -1)))
        mg.Children.Add(New Media3D.DirectionalLight(Colors.White, New Media3D.Vector3D(1, -1, -1)))
        mg.Children.Add(New Media3D.DirectionalLight(Colors.White, New Media3D.Vector3D(-1, 1, -1)))
        mg.Children.Add(New Media3D.DirectionalLight(Colors.White, New Media3D.Vector3D(-1, -1, -1)))

        Me.Group3DN.Children.Add(mg)

    End Sub
End Class
