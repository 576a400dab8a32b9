' Positions and orients the window's WPF 3D cameras: a main camera, a stereo camera shifted by
' _AnaglyphOffset for anaglyph viewing, and a triad camera that shows orientation only. Bounds
' come either from body extents in Bodies, filtered by BodiesDisplay, or from the used entries of
' Vertices, and their midpoint becomes the pivot kept in mCenter. Fit methods place the camera far
' enough back for the field of view. View methods replace the camera transform with a fixed
' rotation about a pivot. After such changes the triad camera gets the same rotation without
' translation, and view rotations pivot about whatever mCenter last received.
Option Compare Text

#Region " Imports "

Imports InStep.eApiMode
Imports InStep.Easm

Imports System
Imports System.Math
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading

Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports ScrollBar = System.Windows.Controls.Primitives.ScrollBar
Imports Thickness = System.Windows.Thickness
Imports ToolBar = System.Windows.Controls.ToolBar


#End Region

Partial Public Class f
    Inherits System.Windows.Window

#Region " Components "


#End Region

#Region " Variables "

#End Region

#Region " Properties "
#Region " Anaglyph Offset "

#End Region

#End Region

#Region " Methods "

#Region " Model Orientation "

    ''' <summary>
    ''' Sets an absolute orientation: the camera transform is replaced, not added to, by one
    ''' rotation about mCenter, so repeated calls do not accumulate. Each case builds a quaternion
    ''' from an axis and an angle in degrees, and the two-factor cases merge two turns into one
    ''' rotation. View.Tri and any unmatched value leave M at its default identity, which returns
    ''' both cameras to their untransformed pose.
    ''' </summary>
    Private Sub SetView(ByVal View As View)
        Dim TransformationGroup As Transform3DGroup = New Transform3DGroup
        Dim M As QuaternionRotation3D = New QuaternionRotation3D

        If View = View.Top Then
            M = New QuaternionRotation3D(New Quaternion(New Vector3D(1, 0, 0), 0))
        ElseIf View = View.Bottom Then
            M = New QuaternionRotation3D(New Quaternion(New Vector3D(1, 0, 0), 180))
        ElseIf View = View.Front Then
            M = New QuaternionRotation3D(New Quaternion(New Vector3D(-1, 0, 0), 270))
        ElseIf View = View.Back Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 90), New Quaternion(New Vector3D(0, 0, 1), 180)))
        ElseIf View = View.Left Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 270), New Quaternion(New Vector3D(0, 1, 0), 270)))
        ElseIf View = View.Right Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 270), New Quaternion(New Vector3D(0, 1, 0), 90)))
        ElseIf View = View.Iso Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(0, 0, 1), 135), New Quaternion(New Vector3D(1, 0, 0), 54.736)))
        ElseIf View = View.Tri Then
        End If

        ' The main and stereo cameras share this one group, so they turn together about the same
        ' pivot and keep their relative offset.
        TransformationGroup.Children.Add(New RotateTransform3D(M, mCenter))
        Camera3D.Transform = TransformationGroup
        Camera3D_Stereo.Transform = TransformationGroup

        ' A new group is needed because the first one is now referenced by both cameras; adding
        ' the triad rotation to it would change their transform as well.
        TransformationGroup = Nothing
        TransformationGroup = New Transform3DGroup
        TransformationGroup.Children.Clear()
        ' Pivoting the triad at the origin keeps only the orientation, so the triad camera turns
        ' in place without following the model's center.
        TransformationGroup.Children.Add(New RotateTransform3D(M, New Point3D(0, 0, 0)))
        Camera3D_Triad.Transform = TransformationGroup
    End Sub

    ''' <summary>
    ''' Button handler with the same rotation table as SetView(View), chosen by which button raised
    ''' the event; an unmatched sender keeps the identity rotation. It pivots about the center of
    ''' the non-suppressed bodies rather than mCenter, then resets mCenter to the origin, so a later
    ''' SetView(View) or SetView_2 pivots about the origin until a fit or center call sets it again.
    ''' </summary>
    Private Sub SetView(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnTop.Click,
                                                                                                    BtnBottom.Click,
                                                                                                    BtnFront.Click,
                                                                                                    BtnBack.Click,
                                                                                                    BtnLeft.Click,
                                                                                                    BtnRight.Click,
                                                                                                    BtnIso.Click

        SetCulture(AppInfo.AppCulture)
        Dim TransformationGroup As Transform3DGroup = New Transform3DGroup
        Dim M As QuaternionRotation3D = New QuaternionRotation3D
        Dim PosPt As Point3D = GetBodiesCenter()

        If sender.Equals(BtnTop) Then
            M = New QuaternionRotation3D(New Quaternion(New Vector3D(1, 0, 0), 0))
        ElseIf sender.Equals(BtnBottom) Then
            M = New QuaternionRotation3D(New Quaternion(New Vector3D(1, 0, 0), 180))
        ElseIf sender.Equals(BtnFront) Then
            M = New QuaternionRotation3D(New Quaternion(New Vector3D(-1, 0, 0), 270))
        ElseIf sender.Equals(BtnBack) Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 90), New Quaternion(New Vector3D(0, 0, 1), 180)))
        ElseIf sender.Equals(BtnLeft) Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 270), New Quaternion(New Vector3D(0, 1, 0), 270)))
        ElseIf sender.Equals(BtnRight) Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 270), New Quaternion(New Vector3D(0, 1, 0), 90)))
        ElseIf sender.Equals(BtnIso) Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(0, 0, 1), 135), New Quaternion(New Vector3D(1, 0, 0), 54.736)))
        End If

        TransformationGroup.Children.Add(New RotateTransform3D(M, PosPt))
        Camera3D.Transform = TransformationGroup
        Camera3D_Stereo.Transform = TransformationGroup

        TransformationGroup = Nothing
        TransformationGroup = New Transform3DGroup
        TransformationGroup.Children.Clear()
        TransformationGroup.Children.Add(New RotateTransform3D(M, New Point3D(0, 0, 0)))
        Camera3D_Triad.Transform = TransformationGroup
        mCenter = New Point3D(0, 0, 0)
    End Sub

    ''' <summary>
    ''' Fits all bodies regardless of suppression: the camera sits on the line through the box
    ''' center parallel to Z, above Max.Z, looking straight down -Z with Y up. Both transforms are
    ''' reset to identity, so any earlier view rotation is discarded.
    ''' </summary>
    Private Sub SetCenter_1()
        Dim Max As New Point3D
        Dim Min As New Point3D
        mCenter = CenterRotation(Max, Min)

        Dim LookDir As Vector3D
        Dim Up As New System.Windows.Media.Media3D.Vector3D(0, 1, 0)
        Dim Pos As Point3D
        Dim DeltaMax As Double

        ' The axis chosen is the one that fills more of the viewport per pixel. Example: a model
        ' 10 wide and 4 tall in an 800 by 400 viewport gives 0.0125 against 0.01, so the width of
        ' 10 is used.
        If (Max.X - Min.X) / V3D.ActualWidth >= (Max.Y - Min.Y) / V3D.ActualHeight Then
            DeltaMax = Max.X - Min.X
        Else
            DeltaMax = Max.Y - Min.Y
        End If

        ' The margin factor 2.5 is larger than the 2 used by SetCenter, so this fit leaves more
        ' room around the model.
        DeltaMax = 2.5 * DeltaMax

        Pos = New Point3D
        Pos.X = (Max.X + Min.X) / 2
        Pos.Y = (Max.Y + Min.Y) / 2
        ' FieldOfView is in degrees, and FieldOfView / 360 * PI is half of it in radians; a span
        ' of DeltaMax fills the view at distance DeltaMax / (2 tan(half angle)). Example:
        ' FieldOfView 45 and DeltaMax 25 give 25 / (2 × 0.4142) ≈ 30.2 above Max.Z.
        Pos.Z = Max.Z + DeltaMax / (2 * Math.Tan(Camera3D.FieldOfView / 360 * Math.PI))

        LookDir = New Vector3D
        ' X and Y of LookDir come out zero because Pos sits over the box center; only Z is
        ' nonzero, pointing down to the box's mid-depth.
        LookDir.X = (Max.X + Min.X) / 2 - Pos.X
        LookDir.Y = (Max.Y + Min.Y) / 2 - Pos.Y
        LookDir.Z = (Max.Z + Min.Z) / 2 - Pos.Z

        With Camera3D
            .Transform = New MatrixTransform3D
            .Position = Pos
            .LookDirection = LookDir
            .UpDirection = Up
        End With

        With Camera3D_Stereo
            .Transform = New MatrixTransform3D
            ' The stereo camera keeps the same look and up directions, so the two views stay
            ' parallel and differ only by _AnaglyphOffset.
            .Position = Pos + _AnaglyphOffset
            .LookDirection = LookDir
            .UpDirection = Up
        End With
    End Sub

    ''' <summary>
    ''' Turns both cameras to face Center from where they stand, without moving them, and stores
    ''' Center in mCenter as the pivot for later view rotations.
    ''' </summary>
    Private Sub SetCenter_1(ByRef Center As System.Windows.Media.Media3D.Point3D)
        mCenter = Center

        Camera3D.LookDirection = Center - Camera3D.Position
        Camera3D_Stereo.LookDirection = Center - Camera3D_Stereo.Position
    End Sub

    ''' <summary>
    ''' Returns the midpoint of the box around all Bodies extents and hands the box back through Max
    ''' and Min. Starting Max at Double.MinValue and Min at Double.MaxValue lets the first body
    ''' replace both on every axis. An empty, non-Nothing array leaves them at those extremes; since
    ''' Double.MinValue is minus Double.MaxValue, each sum is exactly zero and the returned center
    ''' is the origin.
    ''' </summary>
    Private Function CenterRotation(ByRef Max As Point3D, ByRef Min As Point3D) As Point3D
        Max = New Point3D(Double.MinValue, Double.MinValue, Double.MinValue)
        Min = New Point3D(Double.MaxValue, Double.MaxValue, Double.MaxValue)

        ' When Bodies is Nothing, Max and Min are returned at the origin.
        If Bodies Is Nothing Then
            Max = New Point3D(0, 0, 0)
            Min = New Point3D(0, 0, 0)
            Return New Point3D(0, 0, 0)
        Else
            For i As Integer = 0 To Bodies.Length - 1
                With Bodies(i)
                    If .ExtentMax.X > Max.X Then Max.X = .ExtentMax.X
                    If .ExtentMax.Y > Max.Y Then Max.Y = .ExtentMax.Y
                    If .ExtentMax.Z > Max.Z Then Max.Z = .ExtentMax.Z

                    If .ExtentMin.X < Min.X Then Min.X = .ExtentMin.X
                    If .ExtentMin.Y < Min.Y Then Min.Y = .ExtentMin.Y
                    If .ExtentMin.Z < Min.Z Then Min.Z = .ExtentMin.Z
                End With
            Next

            Return New Point3D((Max.X + Min.X) * 0.5, (Max.Y + Min.Y) * 0.5, (Max.Z + Min.Z) * 0.5)
        End If
    End Function

    ''' <summary>
    ''' Aims only the main camera at the center of the non-suppressed bodies; its position, up
    ''' direction and transform stay as they are.
    ''' </summary>
    Private Sub ReCenterCamera()
        Dim Pt As Point3D = GetBodiesCenter()

        Camera3D.LookDirection = Point3D.Subtract(Pt, Camera3D.Position)

    End Sub

    ''' <summary>
    ''' Returns the box midpoint of the bodies not marked suppressed, reading Bodies and
    ''' BodiesDisplay at the same index, so BodiesDisplay needs at least as many entries as Bodies.
    ''' The origin is returned when either array is Nothing or Bodies is empty.
    ''' </summary>
    Private Function GetBodiesCenter() As System.Windows.Media.Media3D.Point3D
        Dim Max As New System.Windows.Media.Media3D.Point3D(Double.MinValue, Double.MinValue, Double.MinValue)
        Dim Min As New System.Windows.Media.Media3D.Point3D(Double.MaxValue, Double.MaxValue, Double.MaxValue)

        If BodiesDisplay Is Nothing OrElse Bodies Is Nothing OrElse Bodies.Length = 0 Then
            Max = New System.Windows.Media.Media3D.Point3D(0, 0, 0)
            Min = New System.Windows.Media.Media3D.Point3D(0, 0, 0)
            Return New System.Windows.Media.Media3D.Point3D((Max.X + Min.X) / 2, (Max.Y + Min.Y) / 2, (Max.Z + Min.Z) / 2)
        End If

        ' Suppressed bodies are skipped, and under Option Compare Text the match ignores case.
        ' When body 0 is suppressed, Max and Min keep their start values, so the bodies from
        ' index 1 set them.
        If BodiesDisplay(0).Representation <> "SUPPRESSED" Then
            Max = Bodies(0).ExtentMax
            Min = Bodies(0).ExtentMin
        Else
            If Bodies.Length <= 1 Then
                Max = New System.Windows.Media.Media3D.Point3D(0, 0, 0)
                Min = New System.Windows.Media.Media3D.Point3D(0, 0, 0)
            End If
        End If

        ' With two or more bodies all suppressed, Max and Min stay at Double.MinValue and
        ' Double.MaxValue; their sums are exactly zero, so the returned center is the origin.
        If Bodies.Length > 1 Then
            For i As Integer = 1 To Bodies.Length - 1
                If BodiesDisplay(i).Representation = "SUPPRESSED" Then Continue For
                With Bodies(i)
                    If .ExtentMax.X > Max.X Then Max.X = .ExtentMax.X
                    If .ExtentMax.Y > Max.Y Then Max.Y = .ExtentMax.Y
                    If .ExtentMax.Z > Max.Z Then Max.Z = .ExtentMax.Z

                    If .ExtentMin.X < Min.X Then Min.X = .ExtentMin.X
                    If .ExtentMin.Y < Min.Y Then Min.Y = .ExtentMin.Y
                    If .ExtentMin.Z < Min.Z Then Min.Z = .ExtentMin.Z
                End With
            Next
        End If

        Return New System.Windows.Media.Media3D.Point3D((Max.X + Min.X) / 2, (Max.Y + Min.Y) / 2, (Max.Z + Min.Z) / 2)
    End Function

    ''' <summary>
    ''' Same top-down fit as SetCenter_1, but the bounds come from the used vertices, the margin
    ''' factor is 2 instead of 2.5, and only the main camera changes, so the stereo camera keeps its
    ''' previous pose.
    ''' </summary>
    Private Sub SetCenter()
        Dim Max As New Point3D
        Dim Min As New Point3D
        mCenter = FindDisplayedCenter(Max, Min)

        Dim LookDir As Vector3D
        Dim Up As New System.Windows.Media.Media3D.Vector3D(0, 1, 0)
        Dim Pos As Point3D
        Dim DeltaMax As Double

        If (Max.X - Min.X) / V3D.ActualWidth >= (Max.Y - Min.Y) / V3D.ActualHeight Then
            DeltaMax = Max.X - Min.X
        Else
            DeltaMax = Max.Y - Min.Y
        End If

        DeltaMax = 2 * DeltaMax

        Pos = New Point3D
        Pos.X = (Max.X + Min.X) / 2
        Pos.Y = (Max.Y + Min.Y) / 2
        ' Example with the factor 2: a model 10 wide at FieldOfView 60 gives 20 / (2 × 0.5774) ≈
        ' 17.3 above Max.Z.
        Pos.Z = Max.Z + DeltaMax / (2 * Math.Tan(Camera3D.FieldOfView / 360 * Math.PI))

        LookDir = New Vector3D
        LookDir.X = (Max.X + Min.X) / 2 - Pos.X
        LookDir.Y = (Max.Y + Min.Y) / 2 - Pos.Y
        LookDir.Z = (Max.Z + Min.Z) / 2 - Pos.Z

        With Camera3D
            .Transform = New MatrixTransform3D
            .Position = Pos
            .LookDirection = LookDir
            .UpDirection = Up
        End With
    End Sub

    ''' <summary>
    ''' Keeps the current orientation and slides the camera so that Center lies on its view axis and
    ''' a sphere around Center fits the field of view. The box from FindDisplayedCenter is used only
    ''' for distances; its own midpoint is discarded in favor of Center.
    ''' </summary>
    Private Sub SetCenter(ByVal Center As System.Windows.Media.Media3D.Point3D)
        Dim Max As New System.Windows.Media.Media3D.Point3D
        Dim Min As New System.Windows.Media.Media3D.Point3D
        FindDisplayedCenter(Max, Min)
        mCenter = Center

        '//Save the old distance
        Dim V1 As Vector3D = (Point3D.Subtract(Center, Min))
        Dim DistOldMin As Double = V1.Length
        V1 = (Point3D.Subtract(Max, Center))
        Dim DistOldMax As Double = V1.Length
        Dim DeltaDist As Double

        ' The radius is the larger of Center's distances to the two box corners, so an off-center
        ' point still keeps the far corner in view; doubling here and halving below leave
        ' DeltaDist / 2 equal to that radius.
        If DistOldMax >= DistOldMin Then
            DeltaDist = 2 * DistOldMax
        Else
            DeltaDist = 2 * DistOldMin
        End If

        '//Calculate the new distance for the camera
        Dim DistNew As Double = -(DeltaDist / 2) / Math.Tan(((Camera3D.FieldOfView / 2) * Math.PI) / 180)

        '//Apply transform
        Dim TransformationGroup As New Transform3DGroup
        Dim DirVector As Vector3D
        Dim LookAtPoint As Point3D
        With Camera3D

            ' DistNew is negative, minus the radius over tan(half field of view), so adding
            ' DistNew times the unit direction steps back from Center against the view. Example:
            ' radius 5 and FieldOfView 90 give tan 45° = 1 and DistNew = -5, putting the camera 5
            ' units behind Center. Direction and position are taken through the existing
            ' transform, so both are in world space, and LookAtPoint holds the camera's
            ' transformed position.
            DirVector = Camera3D.Transform.Transform(.LookDirection)
            LookAtPoint = Camera3D.Transform.Transform(.Position)
            DirVector.Normalize()

            Dim NewLookAtPoint As Point3D = Point3D.Add(Center, Vector3D.Multiply(DistNew, DirVector))
            ' The existing transform comes first and the translation is appended, so the
            ' orientation is unchanged and only the world position moves from LookAtPoint to
            ' NewLookAtPoint.
            TransformationGroup.Children.Add(Camera3D.Transform)
            Dim V2 As Vector3D = Point3D.Subtract(NewLookAtPoint, LookAtPoint)
            TransformationGroup.Children.Add(New TranslateTransform3D(V2))
            .Transform = TransformationGroup
        End With

        ' The triad then follows the rotation part of the new transform.
        UpdateTriadTransform()
    End Sub

    ''' <summary>
    ''' Same fit as SetCenter(Center), pivoting on the midpoint of the used vertices; when
    ''' SetToClosestView is True it also snaps the view direction to the nearest principal axis.
    ''' </summary>
    Private Sub SetCenter(ByVal SetToClosestView As Boolean)
        Dim Max As New System.Windows.Media.Media3D.Point3D
        Dim Min As New System.Windows.Media.Media3D.Point3D
        Dim Pt As Point3D = FindDisplayedCenter(Max, Min)
        mCenter = Pt

        '//Save the old distance
        Dim V1 As Vector3D = (Point3D.Subtract(Pt, Min))
        Dim DistOldMin As Double = V1.Length
        V1 = (Point3D.Subtract(Max, Pt))
        Dim DistOldMax As Double = V1.Length
        Dim DeltaDist As Double

        If DistOldMax >= DistOldMin Then
            DeltaDist = 2 * DistOldMax
        Else
            DeltaDist = 2 * DistOldMin
        End If

        '//Calculate the new distance for the camera
        Dim DistNew As Double = -(DeltaDist / 2) / Math.Tan(((Camera3D.FieldOfView / 2) * Math.PI) / 180)

        '//Apply transform
        Dim TransformationGroup As New Transform3DGroup
        Dim DirVector As Vector3D
        Dim LookAtPoint As Point3D
        Dim Rotation As QuaternionRotation3D
        ' The clone gives the group its own copy of the current transform before the camera's
        ' Transform property is replaced by that group.
        Dim TempMatrix As Transform3D = Camera3D.Transform.Clone()
        With Camera3D
            DirVector = Camera3D.Transform.Transform(.LookDirection)
            LookAtPoint = Camera3D.Transform.Transform(.Position)
            DirVector.Normalize()

            Dim NewLookAtPoint As Point3D = Point3D.Add(Pt, Vector3D.Multiply(DistNew, DirVector))
            ' Computed from the world-space direction before the translation; a translation does
            ' not change direction, so the result still fits afterwards.
            Rotation = GetClosestView(DirVector)
            TransformationGroup.Children.Add(TempMatrix)
            Dim V2 As Vector3D = Point3D.Subtract(NewLookAtPoint, LookAtPoint)
            TransformationGroup.Children.Add(New TranslateTransform3D(V2))
            ' Group children apply in order, so this rotation comes after the translation. It turns
            ' about the fitted center, so the camera keeps facing it at the same distance.
            If SetToClosestView Then TransformationGroup.Children.Add(New RotateTransform3D(Rotation, Pt))
            .Transform = TransformationGroup
        End With

        UpdateTriadTransform()
    End Sub

    ''' <summary>
    ''' Maps a view direction to the nearest of six axis directions and returns the rotation that
    ''' turns it onto that axis. Angles come from Acos in degrees, so they lie in 0 to 180, and the
    ''' 215 and -45 bounds act as 180 and 0. A case matches when the angle to one axis is at most
    ''' 45, or over 135, and the other two lie over 45 and up to 135. Example: (0, 0.5, -0.866)
    ''' gives 90, 60 and 150, so the first case picks (0, 0, -1).
    ''' </summary>
    Private Function GetClosestView(ByVal DirectionVector As Vector3D) As QuaternionRotation3D
        Dim AxisX As New Vector3D(1, 0, 0)
        Dim AxisY As New Vector3D(0, 1, 0)
        Dim AxisZ As New Vector3D(0, 0, 1)
        Dim AngleX, AngleY, AngleZ As Double

        DirectionVector.Normalize()
        AngleX = Math.Acos(Vector3D.DotProduct(DirectionVector, AxisX)) * 180 / Math.PI
        AngleY = Math.Acos(Vector3D.DotProduct(DirectionVector, AxisY)) * 180 / Math.PI
        AngleZ = Math.Acos(Vector3D.DotProduct(DirectionVector, AxisZ)) * 180 / Math.PI

        Dim ClosestView As New Vector3D

        If (45 < AngleX And AngleX <= 135) And
           (45 < AngleY And AngleY <= 135) And
           (135 < AngleZ And AngleZ <= 215) Then
            ClosestView = New Vector3D(0, 0, -1)
        ElseIf (45 < AngleX And AngleX <= 135) And
            (135 < AngleY And AngleY <= 215) And
            (45 < AngleZ And AngleZ <= 135) Then
            ClosestView = New Vector3D(0, -1, 0)
        ElseIf (45 < AngleX And AngleX <= 135) And
            (-45 < AngleY And AngleY <= 45) And
            (45 < AngleZ And AngleZ <= 135) Then
            ClosestView = New Vector3D(0, 1, 0)
        ElseIf (135 < AngleX And AngleX <= 215) And
            (45 < AngleY And AngleY <= 135) And
            (45 < AngleZ And AngleZ <= 135) Then
            ClosestView = New Vector3D(-1, 0, 0)
        ElseIf (-45 < AngleX And AngleX <= 45) And
            (45 < AngleY And AngleY <= 135) And
            (45 < AngleZ And AngleZ <= 135) Then
            ClosestView = New Vector3D(1, 0, 0)
        ElseIf (45 < AngleX And AngleX <= 135) And
            (45 < AngleY And AngleY <= 135) And
            (-45 < AngleZ And AngleZ <= 45) Then
            ClosestView = New Vector3D(0, 0, 1)
        Else
            ' A direction in no band, such as one exactly 45 degrees from two axes, is kept as it
            ' is, so the cross product below is zero and the identity rotation results.
            ClosestView = DirectionVector
        End If

        ' The axis is the cross product and the angle is the Acos of the dot product in degrees,
        ' the unit Quaternion takes. Example: (0, 0.5, -0.866) toward (0, 0, -1) has dot 0.866,
        ' giving 30 degrees about (-0.5, 0, 0).
        Dim RotAxis As Vector3D = Vector3D.CrossProduct(DirectionVector, ClosestView)
        Dim RotAngle As Double = Math.Acos(Vector3D.DotProduct(DirectionVector, ClosestView)) * 180 / Math.PI

        ' A zero axis arises when the vectors are parallel or opposite, and the identity rotation
        ' is returned then.
        If RotAxis.X <> 0 Or RotAxis.Y <> 0 Or RotAxis.Z <> 0 Then
            If RotAngle <> 0 Then
                Return New QuaternionRotation3D(New Quaternion(RotAxis, RotAngle))
            Else
                Return New QuaternionRotation3D()
            End If
        Else
            Return New QuaternionRotation3D()
        End If
    End Function

    ''' <summary>
    ''' Returns the rotation taking (0, -1, 0) onto CurrentUpVector, with the axis from their cross
    ''' product and the angle in degrees from Vector3D.AngleBetween; parallel or opposite vectors
    ''' give a zero axis and the identity.
    ''' </summary>
    Private Function ResetUpDirection(ByVal CurrentUpVector As Vector3D) As QuaternionRotation3D
        Dim AxisY As New Vector3D(0, -1, 0)
        Dim RotAxis As Vector3D = Vector3D.CrossProduct(AxisY, CurrentUpVector)
        Dim RotAngle As Double = Vector3D.AngleBetween(AxisY, CurrentUpVector)

        If RotAxis.X <> 0 Or RotAxis.Y <> 0 Or RotAxis.Z <> 0 Then
            If RotAngle <> 0 Then
                Return New QuaternionRotation3D(New Quaternion(RotAxis, RotAngle))
            Else
                Return New QuaternionRotation3D
            End If
        Else
            Return New QuaternionRotation3D
        End If
    End Function

    ''' <summary>
    ''' Integer form of SetView(View): codes 1 to 7 follow Top, Bottom, Front, Back, Left, Right and
    ''' Iso in that order, and 8 or any other value leaves the identity. Only the main camera turns,
    ''' so the stereo camera's transform is left as it was.
    ''' </summary>
    Private Sub SetView_2(ByVal View As Integer)
        Dim TransformationGroup As Transform3DGroup = New Transform3DGroup
        Dim M As QuaternionRotation3D = New QuaternionRotation3D

        If View = 1 Then
            M = New QuaternionRotation3D(New Quaternion(New Vector3D(1, 0, 0), 0))
        ElseIf View = 2 Then
            M = New QuaternionRotation3D(New Quaternion(New Vector3D(1, 0, 0), 180))
        ElseIf View = 3 Then
            M = New QuaternionRotation3D(New Quaternion(New Vector3D(-1, 0, 0), 270))
        ElseIf View = 4 Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 90), New Quaternion(New Vector3D(0, 0, 1), 180)))
        ElseIf View = 5 Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 270), New Quaternion(New Vector3D(0, 1, 0), 270)))
        ElseIf View = 6 Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(-1, 0, 0), 270), New Quaternion(New Vector3D(0, 1, 0), 90)))
        ElseIf View = 7 Then
            M = New QuaternionRotation3D(Quaternion.Multiply(New Quaternion(New Vector3D(0, 0, 1), 135), New Quaternion(New Vector3D(1, 0, 0), 54.736)))
        ElseIf View = 8 Then
        End If

        TransformationGroup.Children.Add(New RotateTransform3D(M, mCenter))
        Camera3D.Transform = TransformationGroup

        ' As in SetView(View), a new group keeps the triad rotation out of the group the main
        ' camera now holds.
        TransformationGroup = Nothing
        TransformationGroup = New Transform3DGroup
        TransformationGroup.Children.Clear()
        TransformationGroup.Children.Add(New RotateTransform3D(M, New Point3D(0, 0, 0)))
        Camera3D_Triad.Transform = TransformationGroup
    End Sub

#End Region

#Region " Viewport Transformations "

    ''' <summary>
    ''' Returns the midpoint of the box around the vertices with VertUsed set and passes the box
    ''' back through Max and Min. The first loop seeds both corners with the first used vertex, and
    ''' the second scans from the next index on. If no vertex is used, Max and Min keep the values
    ''' the caller passed in, and their midpoint is returned.
    ''' </summary>
    Private Function FindDisplayedCenter(ByRef Max As System.Windows.Media.Media3D.Point3D, ByRef Min As System.Windows.Media.Media3D.Point3D) As System.Windows.Media.Media3D.Point3D
        ' When Vertices is Nothing or empty, the function returns the default Point3D, the origin.
        If Vertices Is Nothing OrElse Vertices.Count = 0 Then
            Max = New Point3D
            Min = New Point3D
        ElseIf Vertices.Count >= 1 Then
            Dim StartPt As Integer
            For i As Integer = 0 To Vertices.Count - 1
                If Vertices(i).VertUsed = True Then
                    ' When the first used vertex is the last one, StartPt stays 0 and the second
                    ' loop rescans from the start, comparing only points already inside the box.
                    If i < Vertices.Count - 1 Then
                        StartPt = i + 1
                    End If
                    Max = Vertices(i).Location
                    Min = Vertices(i).Location
                    Exit For
                End If
            Next i

            For i As Integer = StartPt To Vertices.Count - 1
                If Vertices(i).VertUsed = True Then
                    With Vertices(i).Location
                        ' ElseIf is enough because Min never exceeds Max: a coordinate above Max
                        ' cannot also lie below Min.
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
                End If
            Next i

            Return New Point3D((Max.X + Min.X) / 2, (Max.Y + Min.Y) / 2, (Max.Z + Min.Z) / 2)
        End If

    End Function

    ''' <summary>
    ''' Gives the triad camera the main camera's transform without its translation. The Matrix3D
    ''' offsets hold the translation, so zeroing them keeps the rotation and any scale, and the
    ''' triad turns with the view while staying centered on its own axes.
    ''' </summary>
    Private Sub UpdateTriadTransform()
        Dim M As Transform3D = Camera3D.Transform.Clone()
        Dim V As Matrix3D = M.Value
        V.OffsetX = 0
        V.OffsetY = 0
        V.OffsetZ = 0
        M = New MatrixTransform3D(V)

        Camera3D_Triad.Transform = M
    End Sub

#End Region

#End Region

End Class
