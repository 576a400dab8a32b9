' Turns mouse, wheel and 3D-controller input on the Track3DElement viewport into camera moves and
' body picking for window f. MouseDown stores a mode in mDown (1 rotate, 2 zoom or center marker,
' 3 pan, 9 Ctrl+right) and a centered, Y-up start point in mLastPos. MouseMove then turns each
' step's pixel delta into a transform stacked onto Camera3D.Transform, copied to Camera3D_Stereo,
' with Camera3D_Triad turned to match. MouseUp and MouseLeftButtonUp act only when mMove shows no
' drag moved the camera. Holding Shift while _childTransforms exists moves, rotates or scales the
' selected body instead, and DistanceToCenterOfView damps wheel, pan and zoom steps near a
' surface.
Option Strict Off
Option Explicit On

Imports LogicNP.CryptoLicensing
Imports System.Math
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Threading
Imports System.Windows.Threading

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' When True, picking a body with a click also calls RefreshDisplayData so the new selection is
    ''' redrawn.
    ''' </summary>
    Private _ShowSelected As Boolean
    ''' <summary>
    ''' Cleared on every accepted button press and set by each drag step that moves the view.
    ''' Click-only actions in MouseUp and HitTestBody3D run only while it is still False.
    ''' </summary>
    Private mMove As Boolean
    ''' <summary>
    ''' True only if a PreviewMouseMove has arrived since the last PreviewMouseDown. MouseDown uses
    ''' it to choose the Ctrl+left mode, and MouseMove does nothing until it is set.
    ''' </summary>
    Private ismMove As Boolean
    ''' <summary>
    ''' Index into Bodies of the body last picked by a click, or -1 when the pick failed. Shift-drag
    ''' body editing indexes Bodies with it.
    ''' </summary>
    Private _SelBody As Integer



    ''' <summary>
    ''' Temporarily suppresses every body except the one named in the menu item's Tag, runs the
    ''' normal export and then restores each saved Representation. The Tag's first character is
    ''' skipped and the rest is read as the index, so a Tag of "x3" keeps body 3 FULL. RepSaved is
    ''' sized from Bodies but filled from BodiesDisplay, so both arrays must have the same length.
    ''' </summary>
    Private Sub ExportSelectedBody_OLD(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim I As Integer
        SetCulture(AppInfo.AppCulture)

        Dim menuItem As System.Windows.Controls.MenuItem = TryCast(sender, System.Windows.Controls.MenuItem)

        'remember states from BodiesDisplay, then set all but the export body to suppress
        Dim RepSaved(Bodies.Length - 1) As String
        For I = 0 To BodiesDisplay.Length - 1
            RepSaved(I) = BodiesDisplay(I).Representation
        Next I
        For I = 0 To BodiesDisplay.Length - 1
            If I <> CInt(Mid(menuItem.Tag.ToString, 2)) Then
                BodiesDisplay(I).Representation = "SUPPRESSED"
            Else
                BodiesDisplay(I).Representation = "FULL"
            End If
        Next I

        ' The export runs while the representations are overridden, so only the FULL body is
        ' marked for output.
        Call mnuExport(sender, e, Nothing) 'run the export method

        'reset to what were before the export
        For I = 0 To BodiesDisplay.Length - 1
            BodiesDisplay(I).Representation = RepSaved(I)
        Next I

        ' Redraws with the restored representations, because the loop above only changes data and
        ' not the display.
        Call RefreshDisplayData()    'put back the original

    End Sub

    Private Sub Populate_TabItems(ByRef Body As Integer, ByRef Feature As Integer, ByRef Edge As Integer, ByRef Vertex As Integer)

    End Sub

    Sub Update_TabItems(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

#Region "3D View"
    ''' <summary>
    ''' Moves both cameras along their own look directions by an amount scaled by wheel delta,
    ''' sensitivity mSensitivities(2) and the distance to whatever is under the view center. With a
    ''' delta of 120 and sensitivity 1, Mag is 0.24, giving thresholds of 1.2 (5 times Mag) and 24
    ''' (100 times Mag). A distance of 0, meaning nothing lies at the center, gives factor 1.
    ''' </summary>
    Private Sub Zoom_MouseWheel(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles Track3DElement.MouseWheel

        MainWindow.Cursor = System.Windows.Input.Cursors.SizeNS
        SetCulture(AppInfo.AppCulture)

        Dim myTransformGroup As New Transform3DGroup
        Dim Mag As Double = e.Delta / 500 * mSensitivities(2)
        Dim MinAdjustment As Double = 0.001         'adjusts how close you can get to the body when zooming
        Dim MaxAdjustment As Double = 200           'adjusts how far way you can get from the body when zooming
        Dim distToCenters As Double = DistanceToCenterOfView()

        If distToCenters = 0 Then                         ' set to 1 if center point of view is unknown or undefined
            distToCenters = 1
        Else
            If distToCenters < 0 Then
                distToCenters = distToCenters * 1         'convert unit to modeling unit for consistency
            End If

            'recalibrate magnitude based on distance to center of view
            If distToCenters < Abs(Mag) * 5 Then                      'recalibrate mag based on distance to center of view
                ' This line rises from 0.001 at distance 0 to exactly 1 at the lower threshold, so
                ' steps shrink near the surface. With a threshold of 1.2 and a distance of 0.6,
                ' the factor is 0.999/1.2*0.6+0.001 = 0.5005.
                distToCenters = (1 - MinAdjustment) / (Abs(Mag) * 5) * distToCenters + MinAdjustment

            ElseIf distToCenters > Abs(Mag) * 100 Then

                ' This line already equals MaxAdjustment at the upper threshold, so every distance
                ' above it ends at the cap of 200. With a threshold of 24 and a distance of 48,
                ' the line gives 399 and the cap cuts it to 200.
                distToCenters = (MaxAdjustment - 1) / (Abs(Mag) * 100) * distToCenters + 1
                If distToCenters > MaxAdjustment Then distToCenters = MaxAdjustment
            Else
                ' Distances between the two thresholds keep the plain wheel step.
                distToCenters = 1
            End If
        End If

        Mag = Mag * distToCenters

        ' The translation is placed before the existing camera transform in the group. The step is
        ' therefore taken along LookDirection in the camera's own frame, and a positive delta
        ' moves forward.
        myTransformGroup.Children.Add(New TranslateTransform3D(Mag * Camera3D.LookDirection))

        myTransformGroup.Children.Add(Camera3D.Transform)
        Camera3D.Transform = myTransformGroup
        ' The stereo camera gets a separate group built from its own LookDirection and transform,
        ' so it stays in step with Camera3D without sharing the object.
        myTransformGroup = New Transform3DGroup
        myTransformGroup.Children.Add(New TranslateTransform3D(Mag * Camera3D_Stereo.LookDirection))
        myTransformGroup.Children.Add(Camera3D_Stereo.Transform)
        Camera3D_Stereo.Transform = myTransformGroup

        MainWindow.Cursor = Nothing

    End Sub

    ''' <summary>
    ''' Ends any drag by clearing mDown. A middle-button click, or a mode-2 Ctrl+left click, that
    ''' did not move sets the rotation center to the surface point under the cursor.
    ''' </summary>
    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Track3DElement.MouseUp
        Dim CntrPt As Point3D

        If mDown = 2 Then 'center of rotation marker
            If mMove = False Then
                Try
                    SetCulture(AppInfo.AppCulture)

                    ' On a miss HitTestPoint3D returns Nothing, which for the Point3D structure is
                    ' the origin. SetCenter therefore receives (0,0,0).
                    CntrPt = HitTestPoint3D(e)
                    SetCenter(CntrPt)
                Catch ex As Exception
                End Try
            End If
        End If

        mDown = 0
        MainWindow.Cursor = Nothing

    End Sub

    ''' <summary>
    ''' Runs before MouseDown for the same press. It clears ismMove and makes the viewport
    ''' hit-testable again for plain left or middle presses, so picking and center hit tests can
    ''' find meshes.
    ''' </summary>
    Private Sub Button_MouseDownPreview(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Track3DElement.PreviewMouseDown
        ismMove = False

        If Keyboard.Modifiers <> ModifierKeys.Control AndAlso
                Keyboard.Modifiers <> ModifierKeys.Shift AndAlso
                e.RightButton <> MouseButtonState.Pressed Then
            If V3D.IsHitTestVisible = False Then
                V3D.IsHitTestVisible = True
            End If
        End If

    End Sub
    Private Sub Button_MouseMovePreview(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Track3DElement.PreviewMouseMove
        ismMove = True
    End Sub

    ''' <summary>
    ''' Chooses the drag mode from the button and modifiers, first match winning. Plain left or
    ''' Shift+left rotates, plain right pans, middle with any modifiers is mode 2, Ctrl+right is 9,
    ''' and Ctrl+left is 2 or 1 depending on ismMove. Other combinations return without changing
    ''' state.
    ''' </summary>
    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Track3DElement.MouseDown

        If e.LeftButton = MouseButtonState.Pressed AndAlso
                Keyboard.Modifiers = ModifierKeys.None Then
            mDown = 1
            mMove = False
        ElseIf e.RightButton = MouseButtonState.Pressed AndAlso
                Keyboard.Modifiers = ModifierKeys.None Then
            mDown = 3
            mMove = False
        ElseIf e.MiddleButton = MouseButtonState.Pressed Then
            mDown = 2
            mMove = False
        ElseIf e.LeftButton = MouseButtonState.Pressed AndAlso
                Keyboard.Modifiers = ModifierKeys.Control Then
            If ismMove Then
                mDown = 2
                mMove = False
            Else
                mDown = 1
                mMove = False
            End If
        ElseIf e.RightButton = MouseButtonState.Pressed AndAlso
                Keyboard.Modifiers = ModifierKeys.Control Then
            mDown = 9
            mMove = False
        ElseIf e.LeftButton = MouseButtonState.Pressed AndAlso
                Keyboard.Modifiers = ModifierKeys.Shift Then
            mDown = 1
            mMove = False
        Else
            'nothing
            Return
        End If

        'double middle click resets orientation, position, and zoom to home
        'double left click with no modifier keys pressed, centers to mouse point.
        If e.ClickCount = 2 Then
            mDown = 0
            mMove = False
            SetCulture(AppInfo.AppCulture)
            SetCenter()
            SetView(View.Iso)
            mLastPos = New Point(0, 0)
        Else
            'set the start point for Rotate, Pan, or zoom
            Dim p As Point = Mouse.GetPosition(V3D)
            ' Stores the press point relative to the element center with Y pointing up. On an 800
            ' by 600 element a press at (500,100) becomes (100,200), matching the mPos that
            ' MouseMove computes.
            mLastPos = New Point(p.X - (Track3DElement.ActualWidth / 2), (Track3DElement.ActualHeight / 2) - p.Y)
        End If

    End Sub
    ''' <summary>
    ''' Applies one drag step. The centered mouse position is compared with mLastPos, the delta is
    ''' scaled by mSensitivities(0) and (1), and the step goes to the selected body (Shift) or to
    ''' the camera by mDown. mLastPos is then advanced so each event uses only its own increment.
    ''' </summary>
    Private Sub Track3D_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Track3DElement.MouseMove
        Const ZGROUP As Double = 0.001

        If mDown <> 0 Then
            If ismMove Then

                SetCulture(AppInfo.AppCulture)


                Dim pos As Point = Mouse.GetPosition(Track3DElement)
                Dim Momentum As Double
                Dim aZoom As Double
                Dim myTransformGroup As New Transform3DGroup, myTransformTriadGroup As New Transform3DGroup
                Dim MaxHeightWidth As Double
                Dim mPos As New Point((pos.X - (Track3DElement.ActualWidth / 2)), ((Track3DElement.ActualHeight / 2) - pos.Y))
                Dim dx As Double = mPos.X - mLastPos.X
                Dim dy As Double = mPos.Y - mLastPos.Y

                dx = dx * mSensitivities(0)
                dy = dy * mSensitivities(1)

                Dim m As New Matrix3D()
                ' m is the camera's current world transform. Multiplying camera-space vectors by
                ' it gives the screen directions in model space.
                m = Camera3D.Transform.Value

                If Keyboard.Modifiers = ModifierKeys.Shift AndAlso _childTransforms IsNot Nothing Then
                    Try
                        'PAN/TILT/ROLL MODE (SHIFT KEY / use Float Management Window to "Teach" this capability
                        'pan moves body side to side
                        'tilt moves body front to back
                        'roll zooms

                        'Convert viewer keystroke into vectors with the 3D translations
                        Dim dV3DPan As Vector3D = Vector3D.Multiply(New Vector3D(dx, 0, 0), m)
                        Dim dV3DTilt As Vector3D = Vector3D.Multiply(New Vector3D(0, dy, 0), m)

                        'VIEW POINT has its Z pointed out of the front of the screen, UP is Y, and X = Y * -Z (or left of screen)
                        'these transforms translate X, Y to Y, X, Z to Rotate the body- NOTE: the VIEWPOINT IS NOT What is transformed.

                        'translations and rotations are in the bodies reference CS and not the beholders CS
                        'for translations, the beholder and body CS's align

                        Dim ScaleCalc As Double
                        ' Drag distance is scaled to the body's bounding-box diagonal. A diagonal
                        ' of 100 units on a 500-pixel-wide element gives ScaleCalc 100*5/500 = 1,
                        ' so one pixel moves the body one unit.
                        Dim BodyExtent As Vector3D = Point3D.Subtract(Bodies(_SelBody).ExtentMax, Bodies(_SelBody).ExtentMin)
                        ScaleCalc = BodyExtent.Length  'Body length in inches or mm
                        ScaleCalc *= 5 / Track3DElement.ActualWidth 'make something move 5 times distance of mouse, corrected so
                        'Track3D MouseMove uses modeling unit positions rather than screen location

                        Dim dV3D As Vector3D = Vector3D.Add(dV3DPan, dV3DTilt)

                        ' Indices 0 to 2 lock translation axes, 3 to 5 lock rotation axes and 6
                        ' locks scaling, each True meaning locked.
                        Dim lock As Boolean() = _childTransforms.Locked
                        If lock(0) = False OrElse lock(1) = False OrElse lock(2) = False Then
                            'only handle the locks not all set True

                            If lock(0) Then dV3D.X = 0
                            If lock(1) Then dV3D.Y = 0
                            If lock(2) Then dV3D.Z = 0

                            dV3D = ScaleCalc * dV3D     'scale to body size
                            Call Me.TranslateBody(_SelBody, dV3D, False)
                            ' The window is sent Y and X swapped relative to dV3D, so its fields
                            ' must be read in that order.
                            _childTransforms.UpdateValues(New Double() {dV3D.Y, dV3D.X, dV3D.Z})     'note: X and Y are displayed in the Body CS match beholder TCS of   UCS
                        End If
                        If lock(3) = False OrElse lock(4) = False OrElse lock(5) = False Then
                            ' The divisions and the final *10 cancel, so the rotation vector is
                            ' (-Y, X, -Z) of dV3D. When any translation axis is free, dV3D here is
                            ' already scaled and lock-zeroed. When all three are locked, it is the
                            ' raw vector from the camera matrix.
                            Dim dV3DRot As Vector3D = New Vector3D(dV3D.Y / -10, dV3D.X / 10, dV3D.Z / -10) * 10
                            'if ZCS aligns, X should pan side to side and Y should tilt front to back.
                            'translations are in modeling units so no need to scale to inches.

                            If lock(3) Then dV3DRot.X = 0
                            If lock(4) Then dV3DRot.Y = 0
                            If lock(5) Then dV3DRot.Z = 0

                            'rotations take place about the center of the body vector transformed.
                            'and include the modelling units and the ratio on X, Y body offsets
                            Dim MaxB As Point3D = Bodies(_SelBody).ExtentMax, MinB As Point3D = Bodies(_SelBody).ExtentMin
                            Dim bCenter2b As New Point3D((MaxB.X + MinB.X) / 2, (MaxB.Y + MinB.Y) / 2, (MaxB.Z + MinB.Z) / 2)
                            ' The rotation is about the center of the body's bounding box, so the
                            ' body turns in place.
                            Call RotateBody(_SelBody, dV3DRot, bCenter2b, False)
                            _childTransforms.UpdateValues(New Double() {0, 0, 0}, New Double() {dV3DRot.X, dV3DRot.Y, dV3DRot.Z})
                        End If
                        If Not lock(6) Then
                            'this can get us into trouble
                            Dim sze As Double = 1 + dy / 100

                            Dim MaxB As Point3D = Bodies(_SelBody).ExtentMax, MinB As Point3D = Bodies(_SelBody).ExtentMin
                            Dim bCenter2b As New Point3D((MaxB.X + MinB.X) / 2, (MaxB.Y + MinB.Y) / 2, (MaxB.Z + MinB.Z) / 2)

                            Call ScaleBody(_SelBody, New Vector3D(sze, sze, sze), bCenter2b, False)
                            _childTransforms.UpdateValues(New Double() {0, 0, 0}, New Double() {0, 0, 0}, sze)
                        End If
                        mLastPos = mPos
                        ' Leaving here keeps the camera still while editing a body. An exception
                        ' instead falls through the empty Catch into the camera modes below.
                        Exit Sub

                    Catch
                    End Try
                End If

                If mDown = 1 Then       ' rotation

                    mMove = True
                    Dim angle As Double = 0

                    If dx <> 0 AndAlso dy <> 0 Then
                        angle = Asin(Abs(dy) / (Math.Sqrt((dx ^ 2) + (dy ^ 2))))
                        If dx < 0 AndAlso dy > 0 Then       'quad 2
                            angle += PI / 2
                        ElseIf dx < 0 AndAlso dy < 0 Then   'quad 3
                            angle += PI
                        ElseIf dx > 0 AndAlso dy < 0 Then   'quad 4
                            angle += PI * 1.5
                        End If
                    ElseIf dx = 0 AndAlso dy <> 0 Then
                        angle = If(Math.Sign(dy) > 0, PI * 0.5, PI * 1.5)
                    ElseIf dx <> 0 AndAlso dy = 0 Then
                        angle = If(Math.Sign(dx) > 0, 0.0, PI)
                    End If

                    Dim axis2d As Double = angle + (PI / 2)

                    Dim V3DRot As New Vector3D(Cos(axis2d) * 4, Sin(axis2d) * 4, 0)
                    ' Roll is 0.02 radians per pixel of drag. A (3,4) step is 5 pixels, giving 0.1
                    ' rad, about 5.73 degrees once converted for the Quaternion constructor, which
                    ' takes degrees.
                    Dim roll As Double = 0.02 * (Math.Sqrt((dx ^ 2) + (dy ^ 2)))

                    'RESTRICT ROTATION TO NICE ROTATION AROUND CENTER OF BODY
                    'outside the circle the view rolls about the view axis, and the CAMERA_TRIAD rolls with it
                    'so that it is more clear where it is in relation to rest of space.


                    MaxHeightWidth = V3D.ActualHeight
                    ' The circle's radius is half the smaller viewport dimension. If the viewport
                    ' has no size yet, no rotation is added at all.
                    If V3D.ActualWidth < MaxHeightWidth Then
                        MaxHeightWidth = V3D.ActualWidth
                    End If
                    If MaxHeightWidth > 0 Then
                        MaxHeightWidth = MaxHeightWidth / 2
                        ' Outside the circle the drag rolls the view about the screen's Z axis.
                        ' The quadrant checks below pick the roll sign and a scroll cursor showing
                        ' which way it turns.
                        If mPos.X ^ 2 + mPos.Y ^ 2 > MaxHeightWidth ^ 2 Then
                            'is outside the bounds of the circle
                            Dim bSign As Boolean
                            If mPos.X >= 0 AndAlso mPos.Y >= 0 Then
                                'first quadrant
                                If dx >= 0 OrElse dy < 0 Then
                                    bSign = True
                                    MainWindow.Cursor = System.Windows.Input.Cursors.ScrollSE
                                Else
                                    bSign = False
                                    MainWindow.Cursor = System.Windows.Input.Cursors.ScrollNW
                                End If
                            ElseIf mPos.X < 0 AndAlso mPos.Y >= 0 Then
                                'second quadrant
                                If dx >= 0 OrElse dy >= 0 Then
                                    bSign = True
                                    MainWindow.Cursor = System.Windows.Input.Cursors.ScrollNE
                                Else
                                    bSign = False
                                    MainWindow.Cursor = System.Windows.Input.Cursors.ScrollSW
                                End If
                            ElseIf mPos.X < 0 AndAlso mPos.Y < 0 Then
                                'third quadrant
                                If dx < 0 OrElse dy >= 0 Then
                                    bSign = True
                                    MainWindow.Cursor = System.Windows.Input.Cursors.ScrollNW
                                Else
                                    bSign = False
                                    MainWindow.Cursor = System.Windows.Input.Cursors.ScrollSE
                                End If
                            Else
                                If dx < 0 OrElse dy < 0 Then
                                    'fourth quadrant
                                    bSign = True
                                    MainWindow.Cursor = System.Windows.Input.Cursors.ScrollSW
                                Else
                                    bSign = False
                                    MainWindow.Cursor = System.Windows.Input.Cursors.ScrollNE
                                End If
                            End If
                            ' The camera's Z axis in world space, so the roll is about the viewing
                            ' axis whatever the current orientation.
                            V3DRot = Vector3D.Multiply(New Vector3D(0, 0, 1), m)
                            If bSign = True Then
                                Dim aaRotation As New QuaternionRotation3D(New Quaternion(V3DRot, roll * 180 / Math.PI))
                                myTransformGroup.Children.Add(Camera3D.Transform)
                                ' Appended after the current transform, so the rotation is about
                                ' mCenter in world space. The triad gets the same rotation about
                                ' its origin so it keeps showing the model axes.
                                myTransformGroup.Children.Add(New RotateTransform3D(aaRotation, mCenter))
                                myTransformTriadGroup.Children.Add(Camera3D_Triad.Transform)
                                myTransformTriadGroup.Children.Add(New RotateTransform3D(aaRotation, New Point3D(0, 0, 0)))
                                Camera3D_Triad.Transform = myTransformTriadGroup
                            Else
                                Dim aaRotation As New QuaternionRotation3D(New Quaternion(V3DRot, roll * -180 / Math.PI))
                                myTransformGroup.Children.Add(Camera3D.Transform)
                                myTransformGroup.Children.Add(New RotateTransform3D(aaRotation, mCenter))
                                myTransformTriadGroup.Children.Add(Camera3D_Triad.Transform)
                                myTransformTriadGroup.Children.Add(New RotateTransform3D(aaRotation, New Point3D(0, 0, 0)))
                                Camera3D_Triad.Transform = myTransformTriadGroup
                            End If
                        Else
                            MainWindow.Cursor = System.Windows.Input.Cursors.ScrollAll
                            ' Inside the circle the axis is perpendicular to the drag on screen,
                            ' which gives trackball-style tumbling about mCenter.
                            V3DRot = Vector3D.Multiply(New Vector3D(-dy, dx, 0), m)
                            ' A zero-length axis cannot define a quaternion rotation, so a step
                            ' with no movement returns before building one.
                            If V3DRot.X = 0 AndAlso V3DRot.Y = 0 AndAlso V3DRot.Z = 0 Then Exit Sub    'Don't mess with if no rotation requested

                            Dim aaRotation As New QuaternionRotation3D(New Quaternion(V3DRot, roll * -180 / Math.PI))
                            myTransformGroup.Children.Add(Camera3D.Transform)
                            myTransformGroup.Children.Add(New RotateTransform3D(aaRotation, mCenter))
                            myTransformTriadGroup.Children.Add(Camera3D_Triad.Transform)
                            myTransformTriadGroup.Children.Add(New RotateTransform3D(aaRotation, New Point3D(0, 0, 0)))
                            Camera3D_Triad.Transform = myTransformTriadGroup
                        End If
                    End If

                ElseIf mDown = 3 Then       'pan MODE
                    mMove = True
                    aZoom = ZGROUP
                    ' A distance of 0 means nothing lies under the view center and leaves the step
                    ' undamped. Distances from 0 to 1 map linearly onto 0.001 to 1, so 0.5 scales
                    ' the pan by 0.5005, and 1 or more leaves it unchanged.
                    Momentum = DistanceToCenterOfView()             'convert body scale to mm for this calculation
                    If Momentum <> 0 Then
                        If Momentum < 0 Then
                            Momentum = Momentum * 1     'convert from ft or cm to inches or mm to maintain consistency.
                        End If

                        If Momentum < 1 Then
                            Momentum = (1 - aZoom) / (1) * Momentum + aZoom
                            dx = dx * Momentum                      'adjusts the zoom feed back
                            dy = dy * Momentum                      'adjusts the zoom feed back
                        End If
                    End If

                    MainWindow.Cursor = System.Windows.Input.Cursors.SizeAll
                    Dim cVect As Vector3D = Point3D.Subtract(mCenter, Camera3D.Position)
                    ' Half the view width at the distance of mCenter, since FieldOfView/360*PI is
                    ' half the field of view in radians.
                    Dim cFoV As Double = cVect.Length * Tan(Camera3D.FieldOfView / 360 * PI)
                    Dim cFoV_H As Vector3D = Vector3D.CrossProduct(cVect, Camera3D.UpDirection)
                    ' Dragging the full element width moves the camera by 2*cFoV, the whole
                    ' visible width at mCenter's distance. The minus signs move the camera
                    ' opposite the mouse, so the scene follows the cursor.
                    Dim vect As Vector3D = (-2 * dy / (Track3DElement.ActualHeight) * cFoV * Camera3D.UpDirection) -
                        (2 * dx / (Track3DElement.ActualWidth) * cFoV * cFoV_H / cFoV_H.Length)

                    myTransformGroup.Children.Add(New TranslateTransform3D(vect))
                    myTransformGroup.Children.Add(Camera3D.Transform)

                ElseIf mDown = 2 Then       'zoom MODE
                    mMove = True
                    aZoom = ZGROUP
                    Momentum = DistanceToCenterOfView()             'convert body scale to mm for this calculation

                    If Momentum <> 0 Then
                        If Momentum < 0 Then
                            Momentum = Momentum * -1     'convert from ft or cm to inches or mm to maintain consistency.
                        End If

                        If Momentum < 1 Then
                            Momentum = (1 - aZoom) / (1) * Momentum + aZoom
                            dy = dy * Momentum                      'adjusts the zoom feed back
                        End If
                    End If

                    MainWindow.Cursor = System.Windows.Input.Cursors.SizeNS

                    ' One hundred pixels of upward drag moves the camera one LookDirection length
                    ' backward, and downward drag moves it forward. The translation comes first in
                    ' the group, so it is in the camera's own frame.
                    myTransformGroup.Children.Add(New TranslateTransform3D((-dy / 100) * Camera3D.LookDirection))
                    myTransformGroup.Children.Add(Camera3D.Transform)
                End If

                ' mDown 9, and any other mode without a branch, leaves the group empty and the
                ' camera unchanged. The lines after it still run.
                If myTransformGroup.Children.Count > 0 Then Camera3D.Transform = myTransformGroup
                ' Here the stereo camera shares the same transform object rather than getting its
                ' own group as in the wheel handler.
                Camera3D_Stereo.Transform = Camera3D.Transform
                mLastPos = mPos

                Try
                    ' A failure while updating the triad ends the step silently, after the camera
                    ' and mLastPos are already updated.
                    UpdateTriadTransform()
                Catch
                    Exit Sub
                End Try


            End If  'end if move2d
        End If  'end if mdown
    End Sub

    ''' <summary>
    ''' Creates the 3D controller as a COM object from its class ID only when none exists or it is
    ''' disconnected, then connects it. Returns whether it is connected, and False if creation or
    ''' connection throws.
    ''' </summary>
    Private Function Init3DMouse() As Boolean
        Try
            If TDXDevice Is Nothing OrElse (Not TDXDevice.IsConnected) Then

                TDXDevice = CType(Activator.CreateInstance(System.Type.GetTypeFromCLSID(New Guid("{82C5AB54-C92C-4D52-AAC5-27E25E22604C}"))), TDx.TDxInput.Device)
                TDXSensor = TDXDevice.Sensor
                TDXKeyboard = TDXDevice.Keyboard
                TDXDevice.Connect()
                Return TDXDevice.IsConnected

            Else
                Return TDXDevice.IsConnected

            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub Connexion_SensorChange()

    End Sub

    ''' <summary>
    ''' Applies one controller sample. Rotation components are scaled by mSensitivities(6) to (8),
    ''' and translation by (3), (4) and (5) on X, Y and Z. Unlike mouse steps, both parts are
    ''' appended after the existing camera transform and use the camera axes in world space (x3d,
    ''' y3d, z3d).
    ''' </summary>
    Private Sub Connexion_SensorInput()

        SetCulture(AppInfo.AppCulture)

        Dim v As TDx.TDxInput.Vector3D = TDXSensor.Translation()
        Dim r As TDx.TDxInput.AngleAxis = TDXSensor.Rotation()

        Dim defaultinputratio_rotation As Double = 15       ' from solidworks API '75 subpixels - 50/(10*15)= .3336 degrees for 1 subpixel of rotation.
        Dim defaultinputratio_translation As Double = 400   ' from solidworks API
        Dim defaultinputratio_zoom As Double = 1000         ' from solidworks API

        Dim TransformGroup As New Transform3DGroup
        TransformGroup.Children.Add(Camera3D.Transform)
        Dim TriadTransformGroup As New Transform3DGroup
        TriadTransformGroup.Children.Add(Camera3D_Triad.Transform)
        Dim m As New Matrix3D()
        m = Camera3D.Transform.Value
        Dim x3d As Vector3D = Vector3D.Multiply(New Vector3D(1, 0, 0), m)
        Dim y3d As Vector3D = Vector3D.Multiply(New Vector3D(0, 1, 0), m)
        Dim z3d As Vector3D = Vector3D.Multiply(New Vector3D(0, 0, 1), m)


        Dim RotX As Double = r.X * mSensitivities(6)
        Dim RotY As Double = r.Y * mSensitivities(7)
        Dim RotZ As Double = r.Z * mSensitivities(8)

        If RotX <> 0 OrElse RotY <> 0 OrElse RotZ <> 0 Then
            ' The turn in radians is the scaled rotation vector's length over 15. X=3, Y=4, Z=0
            ' gives 5/15 = 0.333 rad, applied as -19.1 degrees about that vector's direction
            ' mapped through m.
            Dim Speed As Double = ((RotX ^ 2 + RotY ^ 2 + RotZ ^ 2) ^ 0.5) / (defaultinputratio_rotation)
            Dim axis3D As Vector3D = Vector3D.Multiply(New Vector3D(RotX, RotY, RotZ), m)

            Dim RotAxisQuaternion As New QuaternionRotation3D(New Quaternion(axis3D, -Speed * 180 / Math.PI))


            TransformGroup.Children.Add(New RotateTransform3D(RotAxisQuaternion, mCenter))
            TriadTransformGroup.Children.Add(New RotateTransform3D(RotAxisQuaternion, New Point3D(0, 0, 0)))
            Camera3D_Triad.Transform = TriadTransformGroup
        End If

        'Translate
        mMove = True

        Dim cVect As Vector3D = Point3D.Subtract(mCenter, Camera3D.Position)
        Dim cFoV As Double = cVect.Length * Tan(Camera3D.FieldOfView / 360 * PI)
        Dim cFoV_H As Vector3D = Vector3D.CrossProduct(cVect, Camera3D.UpDirection)

        ' Pan is proportional to the visible half-width cFoV, so the same push covers the same
        ' share of the screen at any distance. A push of 400 at sensitivity 1 moves one cFoV.
        Dim PanVector As Vector3D = (-v.Y * mSensitivities(4) * y3d) - (v.X * mSensitivities(3) * x3d)
        PanVector = PanVector * (cFoV / defaultinputratio_translation)
        ' Zoom moves along the camera's world Z axis, also scaled by cFoV, so it slows as the
        ' camera nears mCenter.
        Dim zoomfactor As Vector3D = -v.Z * mSensitivities(5) * z3d * cFoV / defaultinputratio_zoom

        TransformGroup.Children.Add(New TranslateTransform3D(PanVector + zoomfactor))

        Camera3D.Transform = TransformGroup
        Camera3D_Stereo.Transform = Camera3D.Transform

    End Sub

    Private Sub Connexion_Keyboard()

    End Sub

    ''' <summary>
    ''' Selects the body under a left-button click that did not drag. The first visual hit must be a
    ''' mesh. _SelUpdate is held False while BodySelected runs, and any error records no selection
    ''' (-1).
    ''' </summary>
    Private Sub HitTestBody3D(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Track3DElement.MouseLeftButtonUp
        If mMove = False Then
            SetCulture(AppInfo.AppCulture)

            Dim viewport As System.Windows.Controls.Viewport3D = V3D
            Dim pos As Point = e.GetPosition(viewport)
            Dim res As RayMeshGeometry3DHitTestResult
            res = TryCast(VisualTreeHelper.HitTest(viewport, pos), RayMeshGeometry3DHitTestResult)
            If Not (res Is Nothing) Then
                _SelUpdate = False ' disables TextBodycolor and resets NUD color/brush
                Try
                    _SelBody = FindHitTestBody(res.MeshHit)
                    Call BodySelected(-1)
                Catch ex As Exception
                    _SelBody = -1
                    Exit Sub
                End Try

                ' When the inflation window is open, it is given the new body's index, name,
                ' shortest edge and shortest spacing so its limits match the selection.
                If _childInflations IsNot Nothing AndAlso _SelBody >= 0 Then
                    _childInflations.SelectionUpdate = _SelBody
                    Dim TwoMinEdge As Double = FindShortestEdge(_SelBody, False)
                    _childInflations.SetMinEdge = TwoMinEdge
                    _childInflations.SetMinDist = FindShortestSpacing(_SelBody, False)
                    _childInflations.HeaderUpdate = "Inflate " & Bodies(_SelBody).Name
                End If

                _SelUpdate = True
                txtBodyColor.Text = txtBodyColor.Text
                If _ShowSelected Then Call RefreshDisplayData()

            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the surface point under the cursor from the first visual hit. A miss or a non-mesh
    ''' hit returns Nothing, which is the origin for Point3D.
    ''' </summary>
    Private Function HitTestPoint3D(ByVal e As System.Windows.Input.MouseButtonEventArgs) As Point3D
        Dim viewport As System.Windows.Controls.Viewport3D = V3D
        Dim pos As Point = e.GetPosition(viewport)
        Dim res As RayMeshGeometry3DHitTestResult
        res = TryCast(VisualTreeHelper.HitTest(viewport, pos), RayMeshGeometry3DHitTestResult)
        If Not (res Is Nothing) Then
            Try
                Return res.PointHit
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Maps a hit mesh back to its body index through Positions.Equals, with the first match
    ''' winning. Returns -1 when Bodies is Nothing or nothing matches, and BodyMeshes must have at
    ''' least as many entries as Bodies.
    ''' </summary>
    Private Function FindHitTestBody(ByRef Mesh As MeshGeometry3D) As Integer
        If Bodies IsNot Nothing Then
            For I As Integer = 0 To Bodies.Length - 1
                If BodyMeshes(I).Positions.Equals(Mesh.Positions) Then
                    Return I
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Hit-tests the viewport's center pixel and returns the distance from the camera, moved by its
    ''' current transform, to the hit point. Because it is a vector length it is never negative. A
    ''' miss or an error returns 0, which callers read as no surface at the center.
    ''' </summary>
    Private Function DistanceToCenterOfView() As Double
        Dim viewport As System.Windows.Controls.Viewport3D = V3D
        Dim pos As New Point(viewport.ActualWidth / 2, viewport.ActualHeight / 2)
        Dim res As RayMeshGeometry3DHitTestResult
        res = TryCast(VisualTreeHelper.HitTest(viewport, pos), RayMeshGeometry3DHitTestResult)
        If Not (res Is Nothing) Then
            Try
                Dim CamPos As Point3D = Camera3D.Position
                CamPos = Camera3D.Transform.Transform(CamPos)
                DistanceToCenterOfView = Point3D.Subtract(res.PointHit, CamPos).Length
            Catch ex As Exception
                DistanceToCenterOfView = 0
            End Try
        Else
            DistanceToCenterOfView = 0
        End If
    End Function

    ''' <summary>
    ''' Returns an empty string for any input.
    ''' </summary>
    Private Function CheckErrorHTML(ByVal Location As Object) As String
        Return ""
    End Function


#End Region


End Class
