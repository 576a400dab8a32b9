' Drives the 3D viewer's camera from the mouse wheel, mouse drags and a 3D controller, and turns
' left-button clicks into vertex, edge or face selections. MouseDown records which mode a drag is
' in (mDown) and the start point (mLastPos). MouseMove then composes a rotation, pan or zoom onto
' the current camera transform on each event and stores the new point for the next delta. The
' rotation pivot is mCenter. mMove stays True from the first drag movement until the next press,
' so a click that ends a drag is not treated as a pick or as a request to set the centre. Picking
' collects every 3D hit under the pointer. It uses the hit triangle's centroid and barycentric
' weights to decide whether the click was near a vertex, near an edge or inside a face.
Imports InStep.eis
Imports System.Windows.Shell
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Windows.Forms
Imports LogicNP.CryptoLicensing
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports System.Diagnostics.FileVersionInfo
Imports InSTEP.DataStructures
Imports System.Windows.Interop
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class windowFixer2
    Inherits System.Windows.Window

    ''' <summary>
    ''' Holds the user settings read here: the wheel, X and Y mouse sensitivities, the per-axis
    ''' controller sensitivities, and the field of view used when the cameras are rebuilt.
    ''' </summary>
    Dim _cfg As modExtSettings.ExternalSettings

    'camera settings
    ''' <summary>
    ''' Signed; the orthographic Width is its absolute value.
    ''' </summary>
    Dim _orthoW As Double

    ' Declare scene objects.
    Dim FCam3D As System.Windows.Media.Media3D.Camera

    'current state
    Dim mMove As Boolean
    ''' <summary>
    ''' Drag mode set on press: 0 is none, 1 is rotate (plain or Shift left button), 2 is zoom
    ''' (middle button or Ctrl+left), 3 is pan (plain right button).
    ''' </summary>
    Dim mDown As Integer
    ''' <summary>
    ''' Last pointer position, measured from the viewport centre with Y pointing up, so deltas can
    ''' be taken on the next move.
    ''' </summary>
    Dim mLastPos As Point
    ''' <summary>
    ''' World-space pivot for mouse and controller rotations, and the reference distance used to
    ''' scale panning.
    ''' </summary>
    Dim mCenter As Point3D

    ''' <summary>
    ''' The face, edge and vertex lists are indexed by the values found in the dictionaries, and the
    ''' selection lists store those same indices.
    ''' </summary>
    Dim faces As List(Of windowFixer2.gFace)
    Dim edges As List(Of windowFixer2.gEdge)
    Dim vertices As List(Of windowFixer2.gVertex)

    ''' <summary>
    ''' Declared WithEvents so handlers can attach to the controller's sensor, keyboard and device
    ''' events.
    ''' </summary>
    Private WithEvents TDXSensor As TDx.TDxInput.Sensor
    Private WithEvents TDXKeyboard As TDx.TDxInput.Keyboard
    Private WithEvents TDXDevice As TDx.TDxInput.Device


    ''' <summary>
    ''' Wheel zoom: ds = Delta / 1000 × wheel sensitivity, so one notch of 120 at sensitivity 1
    ''' gives 0.12. That narrows an orthographic view by 0.012, or moves a perspective camera 0.012
    ''' × LookDirection forward.
    ''' </summary>
    Private Sub Zoom_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Fixer_Track3DElement.MouseWheel
        Cursor = System.Windows.Input.Cursors.SizeNS
        Dim mat As New Transform3DGroup
        Dim ds As Double = e.Delta / 1000 * _cfg.MouseSensitivityW
        Dim CamMin As Double = 0.0005
        Dim CamMax As Double = 100

        Dim camFactor As Double = DistanceToCenterOfView()
        If camFactor = 0 Then
            camFactor = 1
        Else
            If camFactor < 0 Then
                camFactor *= 1
            End If

            If camFactor < (Math.Abs(ds) * 2.5) Then
                camFactor = (1 - CamMin) / (Math.Abs(ds) * 2.5) * camFactor + CamMin
            ElseIf camFactor > Math.Abs(ds) * 50 Then
                camFactor = (CamMax - 1) / (Math.Abs(ds) * 50) * camFactor + 1
                If camFactor > CamMax Then
                    camFactor = CamMax
                End If
            Else
                camFactor = 1
            End If
        End If

        If _useOrtho Then
            ' Works on the signed width and shows its absolute value. For example, 0.005 − 0.012 =
            ' −0.007 displays as width 0.007, so further zooming in keeps widening the view.
            _orthoW -= ds / 10
            FCam3D_Orth.Width = System.Math.Abs(_orthoW)
        Else
            ' The translation is put first in the group, ahead of the existing transform, so the
            ' step is along the camera's own look direction and is then carried into world space
            ' by the old transform.
            mat.Children.Add(New Media3D.TranslateTransform3D(ds / 10 * FCam3D_Pers.LookDirection))
        End If
        mat.Children.Add(FCam3D.Transform)
        FCam3D.Transform = mat
        Cursor = Nothing
    End Sub
    Private Sub Button_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Fixer_Track3DElement.MouseUp
        ' A middle-button (or Ctrl+left) click with no drag movement picks the surface point under
        ' the pointer as the new centre. A miss returns the default Point3D, which is (0,0,0), and
        ' that value is passed on as is. Exceptions are swallowed.
        If (mDown = 2 AndAlso Not mMove) Then
            Try
                Dim myp As Point3D = HitTestPoint3D(e)
                SetCenter(myp)
            Catch ex As Exception

            End Try
        End If
        ' Only the mode is cleared; mMove is kept until the next press so the left-button-up pick
        ' can still see that a drag happened.
        mDown = 0
        Cursor = Nothing
    End Sub
    Private Sub Button_MousePreviewDown(sender As Object, e As MouseButtonEventArgs) Handles Fixer_Track3DElement.PreviewMouseDown
        ' On a plain, non-right-button press, makes the viewport hit-testable again if it was not.
        ' Ctrl, Shift and right-button presses leave it as it is.
        If Keyboard.Modifiers <> ModifierKeys.Control AndAlso Keyboard.Modifiers <> ModifierKeys.Shift AndAlso
            e.RightButton <> MouseButtonState.Pressed AndAlso Not FV3D.IsHitTestVisible Then
            FV3D.IsHitTestVisible = True
        End If
    End Sub
    Private Sub Button_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Fixer_Track3DElement.MouseDown
        ' The branch order matters: plain left is tested before Ctrl+left, and the middle button
        ' matches with any modifier. Presses matching none of these leave the previous mode
        ' untouched.
        If e.LeftButton = MouseButtonState.Pressed AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            mDown = 1 '1 = left
            mMove = False
        ElseIf e.RightButton = MouseButtonState.Pressed AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            mDown = 3 '3 = right
            mMove = False
        ElseIf e.MiddleButton = MouseButtonState.Pressed OrElse (e.LeftButton = MouseButtonState.Pressed AndAlso Keyboard.Modifiers = ModifierKeys.Control) Then
            mDown = 2 '2 = middle
            mMove = False
        ElseIf e.LeftButton = MouseButtonState.Pressed AndAlso Keyboard.Modifiers = ModifierKeys.Shift Then
            mDown = 1
            mMove = False
        Else
            Exit Sub
        End If

        ' A double-click recentres via SetCenter() and cancels the drag mode so the second press
        ' does not start a drag.
        If e.ClickCount = 2 Then
            SetCenter()
            mDown = 0
            Cursor = Nothing
        Else
            Dim mp As Point = Mouse.GetPosition(FV3D)
            ' Converts to centre-origin coordinates with Y up. In an 800×600 area, a pointer at
            ' (500,100) becomes (100,200).
            mLastPos = New Point(mp.X - Fixer_Track3DElement.ActualWidth / 2, Fixer_Track3DElement.ActualHeight / 2 - mp.Y)
        End If
    End Sub

    Private Sub Track3D_MouseMove(ByVal sender As Object,
    ByVal e As System.Windows.Input.MouseEventArgs) Handles Fixer_Track3DElement.MouseMove

        ' Moves with no button mode set are ignored, so hovering does nothing.
        If mDown = 0 Then
            Exit Sub
        End If


        ' Determine how much the mouse moved.
        'Mouse Coord from Center of Screen

        Try
            Dim mp As Point = Mouse.GetPosition(Fixer_Track3DElement)
            Dim NewPos As Point = New Point(mp.X - Fixer_Track3DElement.ActualWidth / 2, Fixer_Track3DElement.ActualHeight / 2 - mp.Y)
            Dim deltaX As Double = NewPos.X - mLastPos.X
            Dim deltaY As Double = NewPos.Y - mLastPos.Y

            ' Deltas are scaled per axis by the configured mouse sensitivities before any mode
            ' uses them.
            deltaX *= _cfg.MouseSensitivityX
            deltaY *= _cfg.MouseSensitivityY


            Dim mT = FCam3D.Transform.Value
            Dim mAngle As Double = 0

            ' Perform the appropriate transformation.
            Dim myTransGroup As New Media3D.Transform3DGroup
            Dim myTriadTransform As New Media3D.Transform3DGroup
            Dim mHV As Double
            If (mDown = 1) Then
                'Rotate.
                mMove = True

                ' Computes a drag-direction angle from the quadrant of (deltaX, deltaY). Both
                ' branches below replace mAxis before it is used.
                If (deltaX <> 0 And deltaY <> 0) Then
                    'calculate angle
                    mAngle = Math.Asin(Math.Abs(deltaY) / Math.Sqrt(Math.Pow(deltaX, 2) + Math.Pow(deltaY, 2)))
                    If deltaX < 0 AndAlso deltaY > 0 Then
                        mAngle += (90 * Math.PI / 180)
                    ElseIf deltaX < 0 AndAlso deltaY < 0 Then
                        mAngle += (180 * Math.PI / 180)
                    ElseIf deltaX > 0 AndAlso deltaY < 0 Then
                        mAngle += (270 * Math.PI / 180)
                    End If
                ElseIf deltaX = 0 AndAlso deltaY <> 0 Then 'up down
                    mAngle = If(Math.Sign(deltaY) > 0, 90 * Math.PI / 180, 270 * Math.PI / 180)
                ElseIf deltaX <> 0 AndAlso deltaY = 0 Then 'left right
                    mAngle = If(Math.Sign(deltaX) > 0, 0, 180 * Math.PI / 180)
                End If

                Dim mAngle2 As Double = mAngle + (90 * Math.PI / 180)
                Dim mAxis As New Vector3D(Math.Cos(mAngle2) * 4, Math.Sin(mAngle2) * 4, 0)


                'Calculate a radius and limit rotation
                Dim deltaHyp As Double = (0.02 * Math.Sqrt(Math.Pow(deltaX, 2) + Math.Pow(deltaY, 2)))

                ' mHV becomes half the smaller viewport side. A pointer outside that circle around
                ' the centre rolls the view, and one inside it tumbles it like a trackball.
                mHV = FV3D.ActualHeight
                If FV3D.ActualWidth < mHV Then
                    mHV = FV3D.ActualWidth
                End If

                If mHV > 0 Then
                    mHV /= 2

                    If Math.Pow(NewPos.X, 2) + Math.Pow(NewPos.Y, 2) > Math.Pow(mHV, 2) Then
                        'Constrain rotation to Z axis
                        Dim bClockWise As Boolean
                        ' Roll direction depends on the pointer's quadrant and the drag direction.
                        ' In the upper-right quadrant, a drag with deltaX ≥ 0 and deltaY < 0 is
                        ' clockwise (positive angle). The cursor shows the matching scroll arrow.
                        If (NewPos.X >= 0 AndAlso NewPos.Y >= 0) Then
                            If Not (deltaX < 0 OrElse deltaY >= 0) Then
                                bClockWise = True
                                Cursor = System.Windows.Input.Cursors.ScrollSE
                            Else
                                bClockWise = False
                                Cursor = System.Windows.Input.Cursors.ScrollNW
                            End If
                        ElseIf NewPos.X < 0 AndAlso NewPos.Y >= 0 Then
                            If Not (deltaX >= 0 OrElse deltaY < 0) Then
                                bClockWise = True
                                Cursor = System.Windows.Input.Cursors.ScrollNE
                            Else
                                bClockWise = False
                                Cursor = System.Windows.Input.Cursors.ScrollSW
                            End If
                        ElseIf NewPos.X < 0 AndAlso NewPos.Y < 0 Then
                            If Not (deltaX >= 0 OrElse deltaY >= 0) Then
                                bClockWise = True
                                Cursor = System.Windows.Input.Cursors.ScrollNW
                            Else
                                bClockWise = False
                                Cursor = System.Windows.Input.Cursors.ScrollSE
                            End If
                        Else
                            If Not (deltaX < 0 OrElse deltaY < 0) Then

                                bClockWise = True ' clockwise
                                Cursor = System.Windows.Input.Cursors.ScrollSW
                            Else
                                bClockWise = False
                                Cursor = System.Windows.Input.Cursors.ScrollNE
                            End If
                        End If

                        ' The roll axis is the camera's local Z mapped into world space by the
                        ' current camera transform.
                        mAxis = FCam3D.Transform.Transform(New Vector3D(0, 0, 1))

                        If bClockWise = True Then
                            Dim myAxisRotation As New Media3D.QuaternionRotation3D(New Media3D.Quaternion(mAxis, deltaHyp * 180 / Math.PI))
                            ' The rotation is appended after the existing transform, so it turns
                            ' the whole camera about the world-space pivot mCenter. The triad gets
                            ' the same rotation about the origin so the axis indicator stays in
                            ' step.
                            myTransGroup.Children.Add(FCam3D.Transform)
                            myTransGroup.Children.Add(New Media3D.RotateTransform3D(myAxisRotation, mCenter))

                            myTriadTransform.Children.Add(FCam3D_Triad.Transform)
                            myTriadTransform.Children.Add(New Media3D.RotateTransform3D(myAxisRotation, New Point3D(0, 0, 0)))
                            FCam3D_Triad.Transform = myTriadTransform
                        Else
                            Dim myAxisRotation As New Media3D.QuaternionRotation3D(New Media3D.Quaternion(mAxis, -deltaHyp * 180 / Math.PI))
                            myTransGroup.Children.Add(FCam3D.Transform)
                            myTransGroup.Children.Add(New Media3D.RotateTransform3D(myAxisRotation, mCenter))

                            myTriadTransform.Children.Add(FCam3D_Triad.Transform)
                            myTriadTransform.Children.Add(New Media3D.RotateTransform3D(myAxisRotation, New Point3D(0, 0, 0)))
                            FCam3D_Triad.Transform = myTriadTransform
                        End If

                    Else
                        Cursor = System.Windows.Input.Cursors.ScrollAll
                        ' The trackball axis is perpendicular to the drag in camera space, (−dy,
                        ' dx, 0), mapped to world space.
                        mAxis = FCam3D.Transform.Transform(New Vector3D(-deltaY, deltaX, 0))
                        ' With no movement the axis would have zero length. The method returns
                        ' before building a rotation, leaving both the camera and mLastPos
                        ' unchanged.
                        If mAxis.X = 0 AndAlso mAxis.Y = 0 AndAlso mAxis.Z = 0 Then
                            Exit Sub
                        End If
                        Dim myAxisRotation As New Media3D.QuaternionRotation3D(New Media3D.Quaternion(mAxis, -deltaHyp * 180 / Math.PI))

                        myTransGroup.Children.Add(FCam3D.Transform)
                        myTransGroup.Children.Add(New Media3D.RotateTransform3D(myAxisRotation, mCenter))

                        myTriadTransform.Children.Add(FCam3D_Triad.Transform)
                        myTriadTransform.Children.Add(New Media3D.RotateTransform3D(myAxisRotation, New Point3D(0, 0, 0)))
                        FCam3D_Triad.Transform = myTriadTransform

                    End If

                End If
            ElseIf mDown = 3 Then 'target point translate

                ' Translate.
                mMove = True
                Cursor = System.Windows.Input.Cursors.SizeAll


                Dim tCamFactor As Double = 0.001
                ' A distance of 0 means the centre ray missed the model. Since 0 is below 1, it
                ' gets the smallest factor, 0.001.
                Dim camFactor As Double = DistanceToCenterOfView()
                If camFactor = 0 Then
                ElseIf camFactor < 0 Then
                    camFactor *= 1
                End If

                If (camFactor < 1) Then
                    ' Distances below 1 are mapped linearly into [0.001, 1) to slow panning close
                    ' to a surface. For example, 0.5 becomes 0.999 × 0.5 + 0.001 = 0.5005.
                    ' Distances of 1 or more leave the deltas unchanged.
                    camFactor = (1 - tCamFactor) / (1 - 0) * camFactor + tCamFactor
                    deltaX *= camFactor
                    deltaY *= camFactor
                End If

                Dim vLengthToCenter As Vector3D
                Dim ptRadius, pRatio As Double 'distance times angle from perpendicular to center = radius
                Dim mPerpendicularH, mPerpendicularV As Vector3D
                If _useOrtho Then
                    vLengthToCenter = Point3D.Subtract(mCenter, FCam3D_Orth.Position)
                    ptRadius = vLengthToCenter.Length * _orthoW / 4
                    ' The cross product of the view vector and the up direction gives the
                    ' horizontal screen direction. It is divided by its own length below, so only
                    ' its direction matters.
                    mPerpendicularH = Vector3D.CrossProduct(vLengthToCenter, FCam3D_Orth.UpDirection)
                    mPerpendicularV = -deltaY / (CType(FV3D.Parent, FrameworkElement).ActualHeight) * ptRadius * FCam3D_Orth.UpDirection -
                        deltaX / (CType(FV3D.Parent, FrameworkElement).ActualWidth) * ptRadius * mPerpendicularH / mPerpendicularH.Length
                Else
                    vLengthToCenter = Point3D.Subtract(mCenter, FCam3D_Pers.Position)
                    ' ptRadius is the half-height of the visible region at the pivot's depth. With
                    ' FOV 45° and distance 10 it is 10 × tan 22.5° ≈ 4.14. A 60-pixel vertical
                    ' drag in a 600-pixel view then moves 2 × 60 / 600 × 4.14 ≈ 0.83 units.
                    ptRadius = vLengthToCenter.Length * Math.Tan(FCam3D_Pers.FieldOfView / 2 / 180 * Math.PI)
                    mPerpendicularH = Vector3D.CrossProduct(vLengthToCenter, FCam3D_Pers.UpDirection)
                    mPerpendicularV = -2 * deltaY / (CType(FV3D.Parent, FrameworkElement).ActualHeight) * ptRadius * FCam3D_Pers.UpDirection -
                        2 * deltaX / (CType(FV3D.Parent, FrameworkElement).ActualWidth) * ptRadius * mPerpendicularH / mPerpendicularH.Length
                End If


                ' The translation comes before the existing transform, so it is applied in the
                ' camera's local frame. Its negative sign moves the camera opposite to the drag,
                ' so the scene follows the pointer.
                myTransGroup.Children.Add(New Media3D.TranslateTransform3D(mPerpendicularV))
                myTransGroup.Children.Add(FCam3D.Transform)


            ElseIf mDown = 2 Then  'scale CTRL
                mMove = True
                Cursor = System.Windows.Input.Cursors.SizeNS


                Dim tCamFactor As Double = 0.001
                Dim camFactor As Double = DistanceToCenterOfView()
                ' The distance is made non-negative, and below 1 it is remapped as in panning to
                ' damp the zoom near a surface. A zero distance leaves the delta unscaled.
                If camFactor <> 0 Then
                    If camFactor < 0 Then
                        camFactor *= -1
                    End If
                    If (camFactor < 1) Then
                        camFactor = (1 - tCamFactor) / (1 - 0) * camFactor + tCamFactor
                        deltaY *= camFactor 'change sensitivity based on distance ("camera")
                    End If
                End If

                If _useOrtho Then
                    ' Dragging up widens the orthographic view (zooms out). A deltaY of 50 adds 5
                    ' to the signed width.
                    _orthoW += deltaY / 10
                    FCam3D_Orth.Width = System.Math.Abs(_orthoW)
                Else
                    ' In perspective, dragging up moves the camera backward: a deltaY of 50 moves
                    ' it 0.5 × LookDirection.
                    myTransGroup.Children.Add(New Media3D.TranslateTransform3D(-deltaY / 100 * FCam3D_Pers.LookDirection))
                End If
                myTransGroup.Children.Add(FCam3D.Transform)
            End If
            ' For rotations the group already contains the old transform followed by the new
            ' rotation. For pan and zoom the old transform is appended last.
            FCam3D.Transform = myTransGroup
            'Save the current position so you can find
            'the delta next time the mouse moves.
            mLastPos = NewPos

        Catch ex As Exception
            ' Any error during a move replaces both cameras with new ones, shown and recentred. The
            ' near plane is 0.00001, and the far plane comes from f.zFarValue, or is 10000 if
            ' reading it throws.
            MsgBox("Viewer error; Viewer will now reset:" & vbCrLf & ex.Message)
            ' The camera fields are replaced with fresh objects rather than reset in place, and
            ' SetCamera and SetCenter run afterwards.
            FCam3D_Orth = New OrthographicCamera
            FCam3D_Pers = New PerspectiveCamera
            FCam3D_Pers.NearPlaneDistance = 0.00001
            FCam3D_Orth.NearPlaneDistance = 0.00001
            Try
                FCam3D_Pers.FarPlaneDistance = f.zFarValue
                FCam3D_Orth.FarPlaneDistance = f.zFarValue
            Catch ex2 As Exception
                FCam3D_Pers.FarPlaneDistance = 10000
                FCam3D_Orth.FarPlaneDistance = 10000
            End Try

            FCam3D_Pers.FieldOfView = _cfg.FieldOfView
            SetCamera()
            SetCenter()
        End Try
    End Sub

    ''' <summary>
    ''' Creates and connects a device only when none exists or the current one is disconnected, and
    ''' returns the connection state. Any exception yields False.
    ''' </summary>
    Private Function Init3DMouse() As Boolean
        Try
            ' Create the connexion 3D Object
            If TDXDevice Is Nothing OrElse Not TDXDevice.IsConnected Then
                TDXDevice = New TDx.TDxInput.Device()
                Me.TDXSensor = Me.TDXDevice.Sensor
                Me.TDXKeyboard = Me.TDXDevice.Keyboard

                ' Connect to the driver
                Me.TDXDevice.Connect()

                Return Me.TDXDevice.IsConnected
            Else
                Return Me.TDXDevice.IsConnected
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    Private Sub Connexion_SensorChange()
    End Sub

    Private Sub Connexion_SensorInput()
        ' One controller sample carries both a translation and an angle-axis rotation, and both
        ' are applied to the camera in one combined transform.
        Dim mT As TDx.TDxInput.Vector3D = Me.TDXSensor.Translation
        Dim mR As TDx.TDxInput.AngleAxis = Me.TDXSensor.Rotation

        Dim mRotScale As Double = 15
        Dim mPTScale As Double = 400
        Dim mZScale As Double = 1000

        Dim myTransGroup As New Media3D.Transform3DGroup
        myTransGroup.Children.Add(FCam3D.Transform)

        Dim myTriadTransform As New Media3D.Transform3DGroup
        myTriadTransform.Children.Add(FCam3D_Triad.Transform)

        Dim mLTransform3D As New Media3D.Matrix3D
        mLTransform3D = FCam3D.Transform.Value
        ' Maps the camera's local X, Y and Z axes into world space, so controller motion is
        ' relative to the current view.
        Dim mX As Vector3D = Vector3D.Multiply(New Vector3D(1, 0, 0), mLTransform3D)
        Dim mY As Vector3D = Vector3D.Multiply(New Vector3D(0, 1, 0), mLTransform3D)
        Dim mZ As Vector3D = Vector3D.Multiply(New Vector3D(0, 0, 1), mLTransform3D)

        Dim RXr1 As Double
        Dim RYr1 As Double
        Dim RZr1 As Double
        RXr1 = mR.X * _cfg.SpaceballRotSensitivityX
        RYr1 = mR.Y * _cfg.SpaceballRotSensitivityY
        RZr1 = mR.Z * _cfg.SpaceballRotSensitivityZ

        If (RXr1 <> 0 OrElse RYr1 <> 0 OrElse RZr1 <> 0) Then
            ' The rotation angle in radians is the length of the sensitivity-scaled rotation
            ' vector divided by 15. A scaled vector of length 3 gives 0.2 rad.
            Dim ptRadius As Double = (Math.Pow((Math.Pow(RXr1, 2) + Math.Pow(RYr1, 2) + Math.Pow(RZr1, 2)), 0.5) / mRotScale)

            Dim mAxis As Vector3D = Vector3D.Multiply(New Vector3D(RXr1, RYr1, RZr1), mLTransform3D)
            Dim myAxisRotation As New Media3D.QuaternionRotation3D(New Media3D.Quaternion(mAxis, -ptRadius * 180 / Math.PI))

            ' The rotation is appended after the current transform and pivots on mCenter. The
            ' triad receives the same rotation about its origin.
            myTransGroup.Children.Add(New Media3D.RotateTransform3D(myAxisRotation, mCenter))
            myTriadTransform.Children.Add(New Media3D.RotateTransform3D(myAxisRotation, New Point3D(0, 0, 0)))
            FCam3D_Triad.Transform = myTriadTransform
        End If

        '############ TRANSLATE ######################
        mMove = True
        Dim vPt3To2 As Vector3D
        Dim ptRadius2 As Double

        vPt3To2 = Point3D.Subtract(mCenter, FCam3D_Pers.Position)
        ' Panning speed is scaled by the perspective camera's half-height at the pivot depth, even
        ' in orthographic mode, so nearer pivots give finer motion.
        ptRadius2 = vPt3To2.Length * Math.Tan(FCam3D_Pers.FieldOfView / 180 / 2 * Math.PI)
        Dim vPtRadiusHelper As Vector3D = Vector3D.CrossProduct(vPt3To2, FCam3D_Pers.UpDirection)


        Dim mPTranslate As Vector3D
        Dim mPTranslate2 As Vector3D

        ' X and Y pushes pan along the camera's local axes. For example, mT.X = 100 at sensitivity
        ' 1 with radius 4 gives −100 × 4 / 400 = −1 unit along mX.
        mPTranslate = (-mT.Y) * _cfg.SpaceballTransSensitivityY * mY
        mPTranslate += (-mT.X) * _cfg.SpaceballTransSensitivityX * mX

        mPTranslate *= ptRadius2 / mPTScale

        ' Z pushes move along the camera's local Z with a larger divisor (1000 instead of 400), so
        ' dollying is slower than panning.
        mPTranslate2 = (-mT.Z * _cfg.SpaceballTransSensitivityZ * mZ) * ptRadius2 / mZScale


        ' The translation follows the rotation in the group, so it is applied in world space after
        ' the pivot rotation.
        myTransGroup.Children.Add(New Media3D.TranslateTransform3D(Vector3D.Add(mPTranslate, mPTranslate2)))
        FCam3D.Transform = myTransGroup


    End Sub

    Private Sub Connexion_Keyboard()

    End Sub

    ''' <summary>
    ''' Picks on left-button release, but only if there was no drag since the last press.
    ''' </summary>
    Private Sub HitTestBody3D(sender As Object, e As MouseButtonEventArgs) Handles Fixer_Track3DElement.MouseLeftButtonUp

        If mMove Then Exit Sub
        hitResultsList.Clear()
        ' Retrieve the coordinates of the mouse button.

        Dim FV3D As Viewport3D = Me.FV3D

        ' MyHitTestResult keeps the test going, so the list gets every hit along the ray, not just
        ' the first.
        Dim pt As Point = e.GetPosition(FV3D)
        ' Perform the hit test.

        VisualTreeHelper.HitTest(FV3D, Nothing, AddressOf MyHitTestResult, New PointHitTestParameters(pt))


        If hitResultsList.Count = 0 Then
            Exit Sub
        End If

        ' If the first reported hit is not on a mesh, the click selects nothing.
        Dim RM3DHR As RayMeshGeometry3DHitTestResult = TryCast(hitResultsList(0), RayMeshGeometry3DHitTestResult)
        If RM3DHR Is Nothing Then
            Exit Sub
        End If

        Dim pts(2) As Point3D
        Dim Centroid As Point3D
        Dim idx As Integer

        For i As Integer = 0 To hitResultsList.Count - 1 'Visual HitTestResults
            RM3DHR = TryCast(hitResultsList(i), RayMeshGeometry3DHitTestResult)
            With RM3DHR
                pts(0) = .MeshHit.Positions(.VertexIndex1)
                pts(1) = .MeshHit.Positions(.VertexIndex2)
                pts(2) = .MeshHit.Positions(.VertexIndex3)
            End With
            Centroid = GetCentroid(pts(0), pts(1), pts(2))
            ' Triangles are matched to faces by centroid. The first hit whose centroid is a known
            ' face decides the click, and the method returns after handling it.
            If _faceDict.TryGetValue(Centroid, idx) Then
                hitResultsList.Clear()
                ' Limit is the barycentric weight below which a corner counts as far from the hit.
                ' It is 0.05 when faces can be picked; otherwise it is 0.15, scaled by vSize /
                ' 0.01 when edges are off, or by eSize / 0.005 when vertices are off, and capped
                ' at 0.5. For example, vSize 0.02 gives 0.15 × 2 = 0.3.
                Dim Limit As Double = 0.05
                If Not _allowFacet Then
                    Limit = 0.15
                    If Not _allowEdge Then
                        Limit *= vSize / 0.01
                        If Limit > 0.5 Then
                            Limit = 0.5
                        End If
                    ElseIf Not _allowVertex Then
                        Limit *= eSize / 0.005
                        If Limit > 0.5 Then
                            Limit = 0.5
                        End If
                    End If
                End If
                With RM3DHR
                    Dim Vweight() As Double = {.VertexWeight1, .VertexWeight2, .VertexWeight3}
                    ' When two weights are below Limit, the hit lies close to the third corner, so
                    ' the click is treated as a vertex pick. If vertices are not allowed, nothing
                    ' is selected.
                    If .VertexWeight1 < Limit AndAlso .VertexWeight2 < Limit OrElse
        .VertexWeight2 < Limit AndAlso .VertexWeight3 < Limit OrElse
        .VertexWeight1 < Limit AndAlso .VertexWeight3 < Limit Then
                        If _allowVertex Then
                            VertexClick(Vweight, pts, Centroid, Limit)
                        End If
                    ElseIf (.VertexWeight1 > Limit AndAlso .VertexWeight2 > Limit AndAlso .VertexWeight3 < Limit) OrElse
        (.VertexWeight1 > Limit AndAlso .VertexWeight3 > Limit AndAlso .VertexWeight2 < Limit) OrElse
        (.VertexWeight2 > Limit AndAlso .VertexWeight3 > Limit AndAlso .VertexWeight1 < Limit) Then
                        ' When exactly one weight is below Limit, the hit lies near the opposite
                        ' edge. If the edge pick reports success the loop ends; otherwise the face
                        ' under it is picked.
                        If _allowEdge Then
                            If EdgeClick(Vweight, pts, Centroid, Limit) Then
                                Exit For
                            End If
                        End If
                        If _allowFacet Then
                            FacetClick(Centroid)
                        End If
                    Else
                        ' Any other case, including weights exactly equal to Limit, selects the
                        ' face.
                        If _allowFacet Then
                            FacetClick(Centroid)
                        End If
                    End If
                End With
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the surface point of the nearest mesh hit under the pointer. A miss or a non-mesh
    ''' hit returns the default Point3D, (0,0,0).
    ''' </summary>
    Private Function HitTestPoint3D(ByVal e As System.Windows.Input.MouseButtonEventArgs) As Point3D
        Dim FV3D As Viewport3D = Me.FV3D
        Dim mp As Point = e.GetPosition(FV3D)
        Dim r As RayMeshGeometry3DHitTestResult = TryCast(VisualTreeHelper.HitTest(FV3D, mp), Media3D.RayMeshGeometry3DHitTestResult)

        If Not r Is Nothing Then
            Try
                Return r.PointHit
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' Measures from the camera's transformed position to the model point at the viewport centre.
    ''' It returns 0 when the centre ray misses or an error occurs, and callers treat 0 as an
    ''' unknown distance.
    ''' </summary>
    Private Function DistanceToCenterOfView() As Double
        Dim FV3D As Viewport3D = Me.FV3D

        Dim pt As Point = New Point(FV3D.ActualWidth / 2, FV3D.ActualHeight / 2)

        Dim r As RayMeshGeometry3DHitTestResult = TryCast(VisualTreeHelper.HitTest(FV3D, pt), Media3D.RayMeshGeometry3DHitTestResult)

        If Not r Is Nothing Then
            Try
                Dim p1 As Point3D = FCam3D_Pers.Position
                If _useOrtho Then
                    p1 = FCam3D_Orth.Position
                    p1 = FCam3D_Orth.Transform.Transform(p1)
                Else
                    p1 = FCam3D_Pers.Position
                    p1 = FCam3D_Pers.Transform.Transform(p1)
                End If
                Dim v1 As Vector3D = Point3D.Subtract(r.PointHit, p1)
                Return v1.Length
            Catch ex As Exception
                Return 0
            End Try
        Else
            Return 0
        End If

    End Function

    ' // record any contact points found while hit detection 
    Public Function MyHitTestResult( _
        ByVal result As System.Windows.Media.HitTestResult) As HitTestResultBehavior

        ' Returning Continue lets the hit test record every hit rather than stopping at the first.
        hitResultsList.Add(result)
        Return HitTestResultBehavior.Continue
    End Function

    ''' <summary>
    ''' Centroid is passed ByRef and is overwritten with the chosen vertex position, which is then
    ''' used as the key into _ptDict.
    ''' </summary>
    Private Sub VertexClick(ByRef VWeight() As Double, ByRef SVertices() As Point3D, ByRef Centroid As Point3D, Optional VLimit As Double = 0.01)


        '3 Point:
        If VWeight(2) > VLimit Then
            ' The first weight above VLimit, checked from the third corner to the first, names the
            ' vertex. When two weights are below the limit, this is the one remaining corner.
            Centroid = SVertices(2)
        ElseIf VWeight(1) > VLimit Then
            Centroid = SVertices(1)
        ElseIf VWeight(0) > VLimit Then
            Centroid = SVertices(0)
        Else
            'Any other possibility is invalid;
            Exit Sub
        End If

        Dim idx As Integer
        Dim eSelsWas, fSelsWas As Boolean
        eSelsWas = False
        fSelsWas = False
        ' Clicks on positions not in the vertex dictionary, or with an index past the list, change
        ' nothing.
        If _ptDict.TryGetValue(Centroid, idx) Then
            If idx <= vertices.Count - 1 Then
                Dim selIdx As Integer
                ' In append mode, Shift removes the vertex from the selection and a plain click
                ' adds it, with the Contains check keeping each index listed once.
                If selMode = 0 Then 'append
                    If Keyboard.Modifiers = ModifierKeys.Shift Then
                        vertices(idx).isSelected = False
                        For selIdx = 0 To vSelections.Count - 1
                            If vSelections(selIdx) = idx Then
                                vSelections.RemoveAt(selIdx)
                                Exit For
                            End If
                        Next
                    Else
                        vertices(idx).isSelected = True
                        If Not vSelections.Contains(idx) Then
                            vSelections.Add(idx)
                        End If
                    End If
                ElseIf selMode = 1 Then 'exclusive
                    ' In exclusive mode, Shift toggles the vertex while a plain click replaces
                    ' every vertex, edge and face selection with just this vertex.
                    If Keyboard.Modifiers = ModifierKeys.Shift Then
                        If vSelections.Contains(idx) Then
                            vertices(idx).isSelected = False
                            For selIdx = 0 To vSelections.Count - 1
                                If vSelections(selIdx) = idx Then
                                    vSelections.RemoveAt(selIdx)
                                    Exit For
                                End If
                            Next
                        Else
                            vertices(idx).isSelected = True
                            If Not vSelections.Contains(idx) Then
                                vSelections.Add(idx)
                            End If
                        End If
                    Else
                        For selIdx = 0 To vSelections.Count - 1
                            vertices(vSelections(selIdx)).isSelected = False
                        Next
                        vSelections.Clear()
                        vertices(idx).isSelected = True
                        vSelections.Add(idx)
                        ' Records whether edge or face selections existed before clearing, so
                        ' UpdateDisplay refreshes only the kinds that changed.
                        eSelsWas = eSelections.Count > 0
                        fSelsWas = fSelections.Count > 0
                        For selIdx = 0 To eSelections.Count - 1
                            edges(eSelections(selIdx)).isSelected = False
                        Next
                        eSelections.Clear()
                        For selIdx = 0 To fSelections.Count - 1
                            faces(fSelections(selIdx)).isSelected = False
                        Next
                        fSelections.Clear()
                    End If
                End If
                ' Runs for every selMode value. For modes other than 0 and 1 the selection is
                ' unchanged, and the display is refreshed with both flags False.
                UpdateDisplay(fSelsWas, eSelsWas, True)

                UpdateToolOptions()
            End If
        End If


    End Sub

End Class
