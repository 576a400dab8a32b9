' Positions and orients this window's 3D view cameras, and builds box triangle indices, corner
' lighting and a face-neighbor search for the model. The SetCenter overloads measure the visible
' vertices through FindDisplayedCenter and store a center in mCenter. They then either reset the
' perspective camera or append a translation, and optionally a snap rotation, to the active
' camera's transform; SetLookDirection and SetView rotate it instead. Most transform methods read
' the current orientation from FCam3D.Transform and then reassign FCam3D to the camera that
' _useOrtho selects. Each camera move here also updates the triad camera, either directly or
' through UpdateTriadTransform.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.Windows.Xps
Imports System.Windows.Threading
Imports InStep.eBOMFunctions
Imports InStep.eDrawingObjects
Imports InStep.eDrawingObjects.eDrawingObj
Imports System.Xaml
Imports System.Windows.Media.Media3D

Partial Public Class windowFixer2
    Inherits Window

#Region " Camera view functions"
#End Region

    ''' <summary>
    ''' Appends 36 indices, 12 triangles with two per face, that close a box over the eight
    ''' positions starting at LastIndex. Corners 0-3 form one ring and 4-7 the other, with corner k
    ''' joined to corner k+4. The caller must already have added those eight points to
    ''' Mesh.Positions in that order. LastIndex comes back advanced by 8, so the next box starts
    ''' after them; for example, 16 uses positions 16 to 23 and returns 24.
    ''' </summary>
    Private Sub AddPointIndices(ByRef Mesh As MeshGeometry3D, ByRef LastIndex As Integer)
        ' The first and third pairs here, faces 1-2-6-5 and 3-0-4-7, are the two that
        ' AddLineIndices leaves out; the other four faces match that method's list.
        Mesh.TriangleIndices.Add(LastIndex + 1)
        Mesh.TriangleIndices.Add(LastIndex + 6)
        Mesh.TriangleIndices.Add(LastIndex + 5)

        Mesh.TriangleIndices.Add(LastIndex + 1)
        Mesh.TriangleIndices.Add(LastIndex + 2)
        Mesh.TriangleIndices.Add(LastIndex + 6)

        Mesh.TriangleIndices.Add(LastIndex + 2)
        Mesh.TriangleIndices.Add(LastIndex + 7)
        Mesh.TriangleIndices.Add(LastIndex + 6)

        Mesh.TriangleIndices.Add(LastIndex + 2)
        Mesh.TriangleIndices.Add(LastIndex + 3)
        Mesh.TriangleIndices.Add(LastIndex + 7)

        Mesh.TriangleIndices.Add(LastIndex + 3)
        Mesh.TriangleIndices.Add(LastIndex + 0)
        Mesh.TriangleIndices.Add(LastIndex + 7)

        Mesh.TriangleIndices.Add(LastIndex + 0)
        Mesh.TriangleIndices.Add(LastIndex + 4)
        Mesh.TriangleIndices.Add(LastIndex + 7)

        ''''''''''''''''''''''''''''''''''''''

        Mesh.TriangleIndices.Add(LastIndex + 1)
        Mesh.TriangleIndices.Add(LastIndex + 5)
        Mesh.TriangleIndices.Add(LastIndex + 4)

        Mesh.TriangleIndices.Add(LastIndex + 1)
        Mesh.TriangleIndices.Add(LastIndex + 4)
        Mesh.TriangleIndices.Add(LastIndex + 0)

        Mesh.TriangleIndices.Add(LastIndex + 5)
        Mesh.TriangleIndices.Add(LastIndex + 6)
        Mesh.TriangleIndices.Add(LastIndex + 7)

        Mesh.TriangleIndices.Add(LastIndex + 5)
        Mesh.TriangleIndices.Add(LastIndex + 7)
        Mesh.TriangleIndices.Add(LastIndex + 4)

        Mesh.TriangleIndices.Add(LastIndex + 1)
        Mesh.TriangleIndices.Add(LastIndex + 3)
        Mesh.TriangleIndices.Add(LastIndex + 2)

        Mesh.TriangleIndices.Add(LastIndex + 1)
        Mesh.TriangleIndices.Add(LastIndex + 0)
        Mesh.TriangleIndices.Add(LastIndex + 3)

        LastIndex = LastIndex + 8

    End Sub

    ''' <summary>
    ''' Writes eight triangles over the same eight-corner layout as AddPointIndices, covering faces
    ''' 2-3-7-6, 1-5-4-0, 4-5-6-7 and 0-1-2-3. Faces 1-2-6-5 and 3-0-4-7 stay open, so the shape is
    ''' a four-sided tube, yet LastIndex still advances by all 8 positions.
    ''' </summary>
    Private Sub AddLineIndices(ByRef Mesh As MeshGeometry3D, ByRef LastIndex As Integer)
        Mesh.TriangleIndices.Add(LastIndex + 2)
        Mesh.TriangleIndices.Add(LastIndex + 7)
        Mesh.TriangleIndices.Add(LastIndex + 6)

        Mesh.TriangleIndices.Add(LastIndex + 2)
        Mesh.TriangleIndices.Add(LastIndex + 3)
        Mesh.TriangleIndices.Add(LastIndex + 7)

        Mesh.TriangleIndices.Add(LastIndex + 1)
        Mesh.TriangleIndices.Add(LastIndex + 5)
        Mesh.TriangleIndices.Add(LastIndex + 4)

        Mesh.TriangleIndices.Add(LastIndex + 1)
        Mesh.TriangleIndices.Add(LastIndex + 4)
        Mesh.TriangleIndices.Add(LastIndex + 0)

        Mesh.TriangleIndices.Add(LastIndex + 5)
        Mesh.TriangleIndices.Add(LastIndex + 6)
        Mesh.TriangleIndices.Add(LastIndex + 7)

        Mesh.TriangleIndices.Add(LastIndex + 5)
        Mesh.TriangleIndices.Add(LastIndex + 7)
        Mesh.TriangleIndices.Add(LastIndex + 4)

        Mesh.TriangleIndices.Add(LastIndex + 1)
        Mesh.TriangleIndices.Add(LastIndex + 3)
        Mesh.TriangleIndices.Add(LastIndex + 2)

        Mesh.TriangleIndices.Add(LastIndex + 1)
        Mesh.TriangleIndices.Add(LastIndex + 0)
        Mesh.TriangleIndices.Add(LastIndex + 3)

        LastIndex = LastIndex + 8

    End Sub

    'find model center and set up perspective camera to point at center
    Private Sub SetCenter()
        ' Resets the perspective camera from scratch: its transform becomes identity, which
        ' discards earlier rotations and translations. The camera is placed on the +Z side of the
        ' visible box, looking at the box center. FCam3D is not reassigned here.
        Dim Max, Min As New Point3D
        Dim LookVector, UpVector As Vector3D
        Dim EyePoint As Point3D
        Dim MaxDistance As Double
        UpVector = New Vector3D(0, 1, 0)
        mCenter = FindDisplayedCenter(Max:=Max, Min:=Min)

        ' The extent that is larger relative to the viewport's pixel size decides which span must
        ' fit. Example: a box 10 wide and 5 tall in an 800 by 400 view gives 0.0125 on both sides,
        ' and the >= test picks the width, 10.
        If ((Max.X - Min.X) / (FV3D.ActualWidth) >= (Max.Y - Min.Y) / FV3D.ActualHeight) Then
            MaxDistance = Max.X - Min.X
        Else
            MaxDistance = Max.Y - Min.Y
        End If
        MaxDistance = MaxDistance * 2

        EyePoint = New Point3D
        EyePoint.X = (Max.X + Min.X) / 2
        EyePoint.Y = (Max.Y + Min.Y) / 2
        ' FieldOfView/360*π is half the field of view in radians, so the eye sits
        ' MaxDistance/(2·tan(FOV/2)) beyond the box's front depth Max.Z. Continuing the example,
        ' 10 doubles to 20, and a 45° field of view gives 20/(2·0.4142)≈24.14, so the view spans
        ' 20 units at that depth, twice the model's width.
        EyePoint.Z = Max.Z + (MaxDistance / (2 * Math.Tan(FCam3D_Pers.FieldOfView / 360 * Math.PI)))

        LookVector = New Vector3D
        ' X and Y cancel to 0, so the look vector points straight down -Z from the eye to the
        ' depth of the box center.
        LookVector.X = ((Max.X + Min.X) / 2) - EyePoint.X
        LookVector.Y = ((Max.Y + Min.Y) / 2) - EyePoint.Y
        LookVector.Z = ((Max.Z + Min.Z) / 2) - EyePoint.Z

        With FCam3D_Pers
            .Transform = New MatrixTransform3D()
            .Position = EyePoint
            .LookDirection = LookVector
            .UpDirection = UpVector
        End With

        ' UpdateTriadTransform reads FCam3D rather than FCam3D_Pers, so the triad follows this
        ' reset only while the perspective camera is the active one.
        UpdateTriadTransform()

    End Sub

    'center the view on the provided point
    'maintain the current viewing direction
    Private Sub SetCenter(ByVal Center As Point3D)
        'find the edges of the model in the X-Y axes
        Dim Max, Min As New Point3D
        ' Only the box corners are used here, because the view is centered on the given point. The
        ' larger corner distance from Center, doubled, is the span to fit, so an off-center point
        ' still keeps the whole box in view.
        FindDisplayedCenter(Max:=Max, Min:=Min)
        mCenter = Center

        Dim vdistToR, vdistToL, maxDist As Double
        vdistToR = Point3D.Subtract(Center, Min).Length
        vdistToL = Point3D.Subtract(Max, Center).Length

        If vdistToL >= vdistToR Then
            maxDist = 2 * vdistToL
        Else
            maxDist = 2 * vdistToR
        End If

        ' The value is negative, so stepping along the look direction by it moves back from the
        ' center toward the viewer. Example: Center (0,0,0), Min (-3,-4,0) and Max (3,4,0) give
        ' distances 5 and 5 and maxDist 10, and 45° gives -5/0.4142≈-12.07. The perspective field
        ' of view is used even in the orthographic branch.
        Dim ObjVDist As Double = -(maxDist / 2) / Math.Tan((FCam3D_Pers.FieldOfView / 2) * Math.PI / 180)

        Dim NewEye As Point3D
        Dim NewLook As Vector3D

        Dim newTrans As Transform3DGroup = New Transform3DGroup

        'For perspective viewing, diplaying models of various focal lengths is assumed

        If _useOrtho Then
            Dim TrialCam As OrthographicCamera = FCam3D_Orth
            ' The stored LookDirection and Position pass through the active camera's transform to
            ' get their world values; transforming a Vector3D ignores the translation part.
            NewLook = FCam3D.Transform.Transform(TrialCam.LookDirection)
            NewEye = FCam3D.Transform.Transform(TrialCam.Position)
            NewLook.Normalize()
            ' The target eye lies ObjVDist behind Center along the look; with look (0,0,-1) in the
            ' example, that is (0,0,12.07).
            Dim NewModelCenter As Point3D = Point3D.Add(Center, Vector3D.Multiply(ObjVDist, NewLook))
            newTrans.Children.Add(FCam3D.Transform) 'use base orientation...
            Dim v3 As Vector3D = Point3D.Subtract(NewModelCenter, NewEye)
            ' This translation is applied after the current transform, so it carries the
            ' transformed eye exactly onto the target while leaving the orientation unchanged.
            newTrans.Children.Add(New TranslateTransform3D(v3))
            TrialCam.Transform = newTrans 'apply change
            FCam3D = FCam3D_Orth
        Else
            Dim TrialCam As PerspectiveCamera = FCam3D_Pers
            NewLook = FCam3D.Transform.Transform(TrialCam.LookDirection)
            NewEye = FCam3D.Transform.Transform(TrialCam.Position)
            NewLook.Normalize()
            Dim NewModelCenter As Point3D = Point3D.Add(Center, Vector3D.Multiply(ObjVDist, NewLook))
            newTrans.Children.Add(FCam3D.Transform) 'use base orientation..
            Dim v3 As Vector3D = Point3D.Subtract(NewModelCenter, NewEye)
            newTrans.Children.Add(New TranslateTransform3D(v3))
            TrialCam.Transform = newTrans 'apply change
            FCam3D = FCam3D_Pers
        End If

        UpdateTriadTransform()

    End Sub

    'find model center and set up view so that model fills the screen
    'then rotate to the closest major view
    Private Sub SetCenter(ByVal SetToClosestView As Boolean)
        'find the edges of the model in the X-Y axes
        Dim Max, Min As New Point3D
        ' Uses the same fitting as SetCenter(Point3D), but centers on the visible box, and that
        ' center is stored in mCenter as the pivot for SetView.
        Dim Center As Point3D = FindDisplayedCenter(Max:=Max, Min:=Min)
        mCenter = Center

        Dim vdistToR, vdistToL, maxDist As Double
        vdistToR = Point3D.Subtract(Center, Min).Length
        vdistToL = Point3D.Subtract(Max, Center).Length

        If vdistToL >= vdistToR Then
            maxDist = 2 * vdistToL
        Else
            maxDist = 2 * vdistToR
        End If

        Dim ObjVDist As Double = -(maxDist / 2) / Math.Tan((FCam3D_Pers.FieldOfView / 2) * Math.PI / 180)

        Dim NewEye As Point3D
        Dim NewLook As Vector3D

        Dim newTrans As Transform3DGroup = New Transform3DGroup

        'For perspective viewing, diplaying models of various focal lengths is assumed

        Dim RotToMoveLookVector As QuaternionRotation3D
        ' A clone is placed in the new group, so it does not hold the camera's live transform
        ' object.
        Dim BaseTrans As Transform3D = FCam3D.Transform.Clone

        If _useOrtho Then
            Dim TrialCam As OrthographicCamera = FCam3D_Orth
            NewLook = FCam3D.Transform.Transform(TrialCam.LookDirection)
            NewEye = FCam3D.Transform.Transform(TrialCam.Position)
            NewLook.Normalize()
            Dim NewModelCenter As Point3D = Point3D.Add(Center, Vector3D.Multiply(ObjVDist, NewLook))
            ' The snap rotation is computed in both branches, but it is appended only when
            ' SetToClosestView is True.
            RotToMoveLookVector = Me.GetClosestView(NewLook)
            newTrans.Children.Add(BaseTrans) 'use base orientation...
            Dim v3 As Vector3D = Point3D.Subtract(NewModelCenter, NewEye)
            newTrans.Children.Add(New TranslateTransform3D(v3))
            ' This RotateTransform3D turns about the fitted center. It is applied after the
            ' translation, so the camera keeps facing the center at the same distance.
            If SetToClosestView Then newTrans.Children.Add(New RotateTransform3D(RotToMoveLookVector, Center))
            TrialCam.Transform = newTrans 'apply change
            FCam3D = FCam3D_Orth
        Else
            Dim TrialCam As PerspectiveCamera = FCam3D_Pers
            NewLook = FCam3D.Transform.Transform(TrialCam.LookDirection)
            NewEye = FCam3D.Transform.Transform(TrialCam.Position)
            NewLook.Normalize()
            Dim NewModelCenter As Point3D = Point3D.Add(Center, Vector3D.Multiply(ObjVDist, NewLook))
            RotToMoveLookVector = Me.GetClosestView(NewLook)
            newTrans.Children.Add(BaseTrans) 'use base orientation..
            Dim v3 As Vector3D = Point3D.Subtract(NewModelCenter, NewEye)
            newTrans.Children.Add(New TranslateTransform3D(v3))
            If SetToClosestView Then newTrans.Children.Add(New RotateTransform3D(RotToMoveLookVector, Center))
            TrialCam.Transform = newTrans 'apply change
            FCam3D = FCam3D_Pers
        End If

        UpdateTriadTransform()

    End Sub

    ''' <summary>
    ''' Rotate the current model view so that it looks along the provided direction
    ''' </summary>
    Private Sub SetLookDirection(ByVal NewLookDirection As Vector3D)
        Dim v1 As Vector3D
        Dim TransRot As QuaternionRotation3D
        Dim newTrans As Transform3DGroup = New Transform3DGroup

        'For perspective viewing, displaying models of various focal lengths is assumed

        If _useOrtho Then
            Dim c = FCam3D_Orth
            v1 = FCam3D.Transform.Transform(c.LookDirection)
            v1.Normalize()
            ' The turn from the current world look direction to NewLookDirection is appended after
            ' the current transform. Because the RotateTransform3D has no center, the camera's
            ' position also turns about the world origin along with its direction.
            TransRot = GetRotationQuat(v1, NewLookDirection)
            newTrans.Children.Add(FCam3D.Transform) 'this retains current orientation...
            newTrans.Children.Add(New RotateTransform3D(TransRot))
            c.Transform = newTrans 'apply change
            FCam3D = FCam3D_Orth
        Else
            Dim c = FCam3D_Pers
            v1 = FCam3D.Transform.Transform(c.LookDirection)
            v1.Normalize()
            TransRot = GetRotationQuat(v1, NewLookDirection)
            newTrans.Children.Add(FCam3D.Transform) 'this retains current orientation...
            newTrans.Children.Add(New RotateTransform3D(TransRot))
            c.Transform = newTrans 'apply change
            FCam3D = FCam3D_Pers
        End If

        UpdateTriadTransform()

    End Sub

    'determine which of the 6 major orientations is closest
    'to the provided look direction
    Private Function GetClosestView(ByVal DirectionVector As Vector3D) As QuaternionRotation3D
        ' Returns the shortest rotation that carries the direction onto the nearest of the six
        ' axis directions. DirectionVector is a structure passed ByVal, so normalizing it below
        ' leaves the caller's vector unchanged.
        Dim v1 = New Vector3D(1, 0, 0)
        Dim v2 = New Vector3D(0, 1, 0)
        Dim v3 = New Vector3D(0, 0, 1)

        DirectionVector.Normalize()

        ' Acos makes each value an angle from 0 to 180 degrees to a positive axis. An angle of 45
        ' or less means near that axis and over 135 means near its opposite, so the -45 and 215
        ' bounds never take effect.
        Dim dot1 As Double = Math.Acos(Vector3D.DotProduct(DirectionVector, v1)) * 180 / Math.PI
        Dim dot2 As Double = Math.Acos(Vector3D.DotProduct(DirectionVector, v2)) * 180 / Math.PI
        Dim dot3 As Double = Math.Acos(Vector3D.DotProduct(DirectionVector, v3)) * 180 / Math.PI

        'For the three major orientations the angles between the provided angle
        'and the angle of the x,y, and z axes
        'indicate which of the six major orientations is closest to the provided angle.
        Dim ClosestVector As New Vector3D
        ' A case matches only when one angle is near 0 or 180 and the other two lie in the middle
        ' band. Example: (0,0.6,-0.8) gives 90, 53.1 and 143.1 degrees, which matches this first
        ' case, so the target is (0,0,-1).
        If (45 < dot1 AndAlso dot1 <= 135) And (45 < dot2 AndAlso dot2 <= 135) And (135 < dot3 AndAlso dot3 <= 215) Then

            ClosestVector = New Vector3D(0, 0, -1)

        ElseIf (45 < dot1 AndAlso dot1 <= 135) And (135 < dot2 AndAlso dot2 <= 215) And (45 < dot3 AndAlso dot3 <= 135) Then

            ClosestVector = New Vector3D(0, -1, 0)

        ElseIf (45 < dot1 AndAlso dot1 <= 135) And (-45 < dot2 AndAlso dot2 <= 45) And (45 < dot3 AndAlso dot3 <= 135) Then

            ClosestVector = New Vector3D(0, 1, 0)

        ElseIf (135 < dot1 AndAlso dot1 <= 215) And (45 < dot2 AndAlso dot2 <= 135) And (45 < dot3 AndAlso dot3 <= 135) Then

            ClosestVector = New Vector3D(-1, 0, 0)

        ElseIf (-45 < dot1 AndAlso dot1 <= 45) And (45 < dot2 AndAlso dot2 <= 135) And (45 < dot3 AndAlso dot3 <= 135) Then

            ClosestVector = New Vector3D(1, 0, 0)

        ElseIf (45 < dot1 AndAlso dot1 <= 135) And (45 < dot2 AndAlso dot2 <= 135) And (-45 < dot3 AndAlso dot3 <= 45) Then

            ClosestVector = New Vector3D(0, 0, 1)

        Else

            ' A diagonal such as (0.7071,0.7071,0), with angles 45, 45 and 90, matches no case.
            ' The direction then becomes its own target, and the result is the identity rotation.
            ClosestVector = DirectionVector

        End If

        'get the rotation angle required to rotate the current direction vector to the closest axis...
        Dim RotAxis As Vector3D = Vector3D.CrossProduct(DirectionVector, ClosestVector)
        ' In the example, the axis is (0,0.6,-0.8) × (0,0,-1) = (-0.6,0,0) and the angle is
        ' acos(0.8)≈36.9°.
        Dim RotAngle As Double = Math.Acos(Vector3D.DotProduct(DirectionVector, ClosestVector)) * 180 / Math.PI 'in degrees

        If (RotAxis.X = 0 And RotAxis.Y = 0 And RotAxis.Z = 0) Or RotAngle = 0 Then
            Return New QuaternionRotation3D()
        Else
            Return New QuaternionRotation3D(New Quaternion(RotAxis, RotAngle))
        End If

    End Function

    Private Function GetRotationQuat(ByVal FromVector As Vector3D, ByVal ToVector As Vector3D) As QuaternionRotation3D

        ' Both inputs are ByVal copies. Opposite vectors also give a zero cross product, so a 180°
        ' turn between them comes back as the identity rotation, just like parallel vectors.
        FromVector.Normalize()
        ToVector.Normalize()

        Dim RotAxis As Vector3D = Vector3D.CrossProduct(FromVector, ToVector)
        Dim RotAngle As Double = Math.Acos(Vector3D.DotProduct(FromVector, ToVector)) * 180 / Math.PI 'in degrees

        If (RotAxis.X = 0 And RotAxis.Y = 0 And RotAxis.Z = 0) Or RotAngle = 0 Then
            Return New QuaternionRotation3D()
        Else
            Return New QuaternionRotation3D(New Quaternion(RotAxis, RotAngle))
        End If

    End Function

    Private Function ResetUpDirection(ByVal CurrentUpVector As Vector3D) As QuaternionRotation3D

        ' Return a quaternion rotation object that will rotate the provided up vector to the "world" -y direction
        ' exactly like the helicopter view model in the autodesk viewcube control...

        'currently define the global up direction to be -y

        Dim NewUp = New Vector3D(0, -1, 0)

        'get the rotation angle required to rotate the current up vector to the new up vector...
        Dim RotAxis As Vector3D = Vector3D.CrossProduct(NewUp, CurrentUpVector)
        ' The axis and the angle are both taken from (0,-1,0) toward CurrentUpVector, in that
        ' order, and AngleBetween already returns degrees. Example: a current up of (0,1,0) gives
        ' a zero cross product, so the identity is returned despite the 180° angle.
        Dim RotAngle As Double = Vector3D.AngleBetween(NewUp, CurrentUpVector) 'in degrees

        If (RotAxis.X = 0 And RotAxis.Y = 0 And RotAxis.Z = 0) Or RotAngle = 0 Then
            Return New QuaternionRotation3D()
        Else
            Return New QuaternionRotation3D(New Quaternion(RotAxis, RotAngle))
        End If

    End Function

    'Changing the view of the model around the center of the Object
    Private Sub SetView(ByVal View As Integer)

        ' The perspective camera's transform is replaced by a single rotation about mCenter, so
        ' any translation or turn from the other methods is discarded. The pivot is whatever a
        ' SetCenter overload last stored in mCenter.
        Dim newTrans As New Transform3DGroup 'move layer or resets the change in the camera rotate transform
        Dim newRot As New QuaternionRotation3D

        ' Any View outside 1 to 7 keeps newRot's default identity rotation, which returns the
        ' camera to its untransformed pose.
        Select Case View         'determine and make the rotation to the view selected
            Case 1 'Top
                ' A zero-degree turn, so Top is the base pose that SetCenter() sets up.
                newRot = New QuaternionRotation3D(New Quaternion(New Vector3D(1, 0, 0), 0))
            Case 2 'Bottom
                newRot = New QuaternionRotation3D(New Quaternion(New Vector3D(1, 0, 0), 180))
            Case 3 'Front
                newRot = New QuaternionRotation3D(New Quaternion(New Vector3D(-1, 0, 0), 270))
            Case 4 'Back
                ' Quaternion.Multiply combines the two turns, and swapping its operands gives a
                ' different orientation.
                newRot = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 90), New Quaternion(New Vector3D(0, 0, 1), 180)))
            Case 5 'Right
                newRot = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 270), New Quaternion(New Vector3D(0, 1, 0), 270)))
            Case 6 'Left
                newRot = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 270), New Quaternion(New Vector3D(0, 1, 0), 90)))
            Case 7    'Isometric
                newRot = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(0, 0, 1), 135), New Quaternion(New Vector3D(1, 0, 0), 54.736)))
            Case Else
        End Select
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' sets camera to the current view '
        newTrans.Children.Add(New RotateTransform3D(newRot, mCenter)) 'performs change
        ' Only FCam3D_Pers receives this transform; FCam3D and the orthographic camera are left as
        ' they were.
        Me.FCam3D_Pers.Transform = newTrans 'applies the change
        ''''''''''''''''''''''''''''''''''''''''''''''''''''

        ' sets the triad camera to the selected view '
        newTrans = New Transform3DGroup
        newTrans.Children.Clear() 'clears the transform group
        ' The triad gets the same rotation about the origin directly, so it carries no offset,
        ' just as UpdateTriadTransform would leave it.
        newTrans.Children.Add(New RotateTransform3D(newRot, New Point3D(0, 0, 0))) 'performs change but with no center point
        Me.FCam3D_Triad.Transform = newTrans 'applies the change

    End Sub

    'find the extents of the visible vertices and return their center
    Private Function FindDisplayedCenter(ByRef Max As Point3D, ByRef Min As Point3D) As Point3D
        ' Returns the center of the axis-aligned box around the visible vertices and writes that
        ' box's corners through Max and Min. With no vertices, both corners become the origin.
        ' With exactly one vertex, neither branch runs and Max and Min keep the caller's values.
        ' In both cases the returned center is (0,0,0).
        Dim Center As New Point3D
        Dim i, StartIndex As Integer

        If vertices Is Nothing OrElse vertices.Count = 0 Then
            Max = New Point3D
            Min = New Point3D
        ElseIf vertices.Count > 1 Then
            'start with the first visible vertex
            For i = 0 To vertices.Count - 1
                ' The first visible vertex seeds both corners, so Max never falls below Min and a
                ' point cannot pass both bounds at once, which makes the ElseIf tests sufficient.
                ' If no vertex is visible, the corners stay as passed in and the center is their
                ' midpoint.
                If vertices(i).isVisible Then
                    If i < vertices.Count - 1 Then
                        StartIndex = i + 1
                    End If
                    Max = vertices(i).RefPoint
                    Min = vertices(i).RefPoint
                    Exit For
                End If
            Next

            ' Example: visible points (1,2,0) and (-3,5,4) give Max (1,5,4), Min (-3,2,0) and a
            ' center of (-1,3.5,2).
            For i = StartIndex To vertices.Count - 1
                If vertices(i).isVisible Then
                    Dim p As Point3D = vertices(i).RefPoint
                    If p.X > Max.X Then
                        Max.X = p.X
                    ElseIf p.X < Min.X Then
                        Min.X = p.X
                    End If
                    If p.Y > Max.Y Then
                        Max.Y = p.Y
                    ElseIf p.Y < Min.Y Then
                        Min.Y = p.Y
                    End If
                    If p.Z > Max.Z Then
                        Max.Z = p.Z
                    ElseIf p.Z < Min.Z Then
                        Min.Z = p.Z
                    End If
                End If
            Next

            Center = New Point3D((Max.X + Min.X) / 2, (Max.Y + Min.Y) / 2, (Max.Z + Min.Z) / 2)
        End If

        Return Center
    End Function

    Private Sub SetCubeLights()
        ' Each call stores a freshly built group in _lights, replacing the previous one.
        _lights = GetCubeLights()
    End Sub

    Private Function GetCubeLights() As Model3DGroup
        Dim g As New Model3DGroup
        With g.Children
            ' One white light shines along each of the eight (±1,±1,±1) directions. For any
            ' surface normal, the light whose signs oppose the normal's components strikes it from
            ' the front, so every facet is lit by at least one light.
            .Add(New DirectionalLight(Colors.White, New Vector3D(1, 1, 1)))
            .Add(New DirectionalLight(Colors.White, New Vector3D(1, -1, 1)))
            .Add(New DirectionalLight(Colors.White, New Vector3D(-1, 1, 1)))
            .Add(New DirectionalLight(Colors.White, New Vector3D(-1, -1, 1)))
            .Add(New DirectionalLight(Colors.White, New Vector3D(1, 1, -1)))
            .Add(New DirectionalLight(Colors.White, New Vector3D(1, -1, -1)))
            .Add(New DirectionalLight(Colors.White, New Vector3D(-1, 1, -1)))
            .Add(New DirectionalLight(Colors.White, New Vector3D(-1, -1, -1)))
        End With
        Return g
    End Function

    Private Sub SetCamera()
        ' FCam3D must be chosen before UpdateTriadTransform runs, because that method reads it.
        If _useOrtho Then
            FCam3D = FCam3D_Orth
        Else
            FCam3D = FCam3D_Pers
        End If
        FV3D.Camera = FCam3D
        UpdateTriadTransform()
    End Sub

    Private Sub UpdateOrthoCamera()
        ' The position and directions are copied as new structures and the transform is cloned, so
        ' later changes to one camera's transform do not reach the other. Width comes from _orthoW
        ' rather than from the perspective field of view.
        FCam3D_Orth.Position = New Point3D(FCam3D_Pers.Position.X, FCam3D_Pers.Position.Y, FCam3D_Pers.Position.Z)
        FCam3D_Orth.LookDirection = New Vector3D(FCam3D_Pers.LookDirection.X, FCam3D_Pers.LookDirection.Y, FCam3D_Pers.LookDirection.Z)
        FCam3D_Orth.NearPlaneDistance = FCam3D_Pers.NearPlaneDistance
        FCam3D_Orth.FarPlaneDistance = FCam3D_Pers.FarPlaneDistance
        FCam3D_Orth.UpDirection = New Vector3D(FCam3D_Pers.UpDirection.X, FCam3D_Pers.UpDirection.Y, FCam3D_Pers.UpDirection.Z)
        FCam3D_Orth.Transform = FCam3D_Pers.Transform.Clone
        FCam3D_Orth.Width = _orthoW
    End Sub

    Private Sub UpdateTriadTransform()
        If FCam3D IsNot Nothing AndAlso FCam3D_Triad IsNot Nothing Then
            ' The active transform is cloned and its translation offsets are zeroed, so the triad
            ' turns with the main view but stays in place. Example: a rotation followed by a move
            ' of (0,0,12.07) reaches the triad as the rotation alone. Nothing happens until both
            ' cameras exist.
            Dim t As Transform3D = FCam3D.Transform.Clone
            Dim M As Matrix3D = t.Value
            M.OffsetX = 0
            M.OffsetY = 0
            M.OffsetZ = 0
            t = New MatrixTransform3D(M)
            FCam3D_Triad.Transform = t
        End If
    End Sub

#Region " Setup and workspace management functions "

    'toggle camera type
    Private Sub toggleCamera()
        ' The runtime types are compared exactly, so only a PerspectiveCamera itself switches to
        ' orthographic; any other camera sets UseOrthoDisplay to False.
        If Me.FV3D.Camera.GetType Is (New PerspectiveCamera).GetType Then
            UseOrthoDisplay = True
        Else
            UseOrthoDisplay = False
        End If
    End Sub

#End Region

    Private Sub MakeFacetsTransparent()
        ' Both transparency methods set isTransparent before calling UpdateDisplay, so the new
        ' value is in place when the display is rebuilt.
        Me.isTransparent = True
        UpdateDisplay(True, True, True)
    End Sub

    Private Sub MakeFacetsOpaque()
        Me.isTransparent = False
        UpdateDisplay(True, True, True)
    End Sub

    Private Function FindNeighbors(ByRef StartingSelections As List(Of Integer),
                                   ByVal ReferenceNormal As Vector3D,
                                   Optional ByVal LimitingAngleInDegrees As Double = 360) As List(Of Integer)

        ' Returns the faces adjacent to the starting faces that are not starting faces themselves,
        ' optionally limited to those whose normal lies within LimitingAngleInDegrees of
        ' ReferenceNormal. StartingSelections is only read.
        Dim NewNeighbors As New List(Of Integer)
        Dim NewNeighborNormals As New List(Of Vector3D)

        ' Neighbor data is rebuilt when it is flagged stale or was last built vertex-based. Both
        ' flags are then cleared to record that it is current and not vertex-based.
        If _requireNeighborRefresh OrElse _neighborInfoIsVertexBased Then
            UpdateNeighborInfo(False, False)
        End If
        _requireNeighborRefresh = False
        _neighborInfoIsVertexBased = False

        'start by adding neighbors of starting selections to the new neighbor list
        For i As Integer = 0 To StartingSelections.Count - 1
            'get the neighbors and normal of the current selection
            Dim n As New List(Of Integer)(faces(StartingSelections(i)).Neighbor)
            Dim v As Vector3D = faces(StartingSelections(i)).Normal
            ' Neighbors are appended without removing repeats, so a face next to two starting
            ' faces appears twice in the result.
            For j As Integer = 0 To n.Count - 1
                NewNeighbors.Add(n(j))
                NewNeighborNormals.Add(faces(n(j)).Normal)
            Next
        Next

        'take out any of those neighbors that are already in the list
        Dim NewNewbs As New List(Of Integer)
        Dim NewNewNorms As New List(Of Vector3D)

        For i As Integer = 0 To NewNeighbors.Count - 1
            If Not StartingSelections.Contains(NewNeighbors(i)) Then
                NewNewbs.Add(NewNeighbors(i))
                NewNewNorms.Add(NewNeighborNormals(i))
            End If
        Next

        ' The default of 360 skips the angle test. Since Acos returns 0 to 180, any limit of 180
        ' or more keeps every neighbor except one with a zero-length normal, whose NaN angle fails
        ' the comparison.
        If LimitingAngleInDegrees <> 360 Then
            Dim LimitedNeighbors As New List(Of Integer)

            For i As Integer = 0 To NewNewbs.Count - 1
                Dim n As Vector3D = NewNewNorms(i)
                ' Example: ReferenceNormal (0,0,1) and a neighbor normal (0,1,1) give 45°, so the
                ' neighbor is kept at a limit of 45 but dropped at 30.
                Dim a As Double = Math.Acos(Vector3D.DotProduct(ReferenceNormal, n) / (ReferenceNormal.Length * n.Length)) * 180 / Math.PI
                If Math.Abs(a) <= LimitingAngleInDegrees Then
                    LimitedNeighbors.Add(NewNewbs(i))
                End If
            Next

            Return LimitedNeighbors
        End If

        Return NewNewbs

    End Function

End Class
