' Represents a mesh vertex as a reference point drawn as a cube whose side is Width. Any change of
' location or width runs GenerateBox. GenerateBox resets Points and Normals to a unit cube, and
' UpdateEndPoints then builds a scale-rotate-translate transform that is applied in place to those
' arrays. usedByFace and usedByEdge record, without duplicates, the indices passed to AddFaceUse
' and AddEdgeUse.
Imports System.Windows.Media.Media3D

Partial Public Class windowFixer2

#Region " Vertices "
    Private Class gVertex
        Inherits gEntity

        Public usedByFace As List(Of Integer)
        Public usedByEdge As List(Of Integer)
        Public isUsed As Boolean

        Public _transform As Transform3D
        Private _RefPoint As Point3D

        Public Points() As Point3D
        Public Normals() As Vector3D

        Public WriteOnly Property SetLocation As Point3D
            Set(value As Point3D)
                _RefPoint = value
                Me.GenerateBox()
            End Set
        End Property


        Private _width As Double
        'Public Properties "Getters"
        Public ReadOnly Property RefPoint() As Point3D
            Get
                Return _RefPoint
            End Get
        End Property
        ''' <summary>
        ''' Each coordinate is rounded with Math.Round's default to-even midpoint rule, and Decimals
        ''' must lie in 0..15 or Math.Round throws.
        ''' </summary>
        Public ReadOnly Property RefPointRounded(Optional ByVal Decimals As Integer = 12) As Point3D
            Get
                Return New Point3D(Math.Round(_RefPoint.X, Decimals), Math.Round(_RefPoint.Y, Decimals), Math.Round(_RefPoint.Z, Decimals))
            End Get
        End Property
        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(value As Double)
                _width = value
                Me.GenerateBox()
            End Set
        End Property


#Region "Display Box"
        Private Sub GenerateBox()


            ' Starting again from a fresh unit cube keeps transforms from piling up on points that
            ' were already transformed.
            SetPoints(Points)
            SetNormals(Normals)

            Dim ptRef As Point3D = Me.RefPoint
            ' The ends sit width/2 either side of the reference point along X. For example, ref
            ' (10,0,0) with width 2 gives (9,0,0) and (11,0,0), needs no rotation, and yields a
            ' cube spanning x 9..11 and y, z -1..1.
            UpdateEndPoints(New Point3D(ptRef.X - _width / 2, ptRef.Y, ptRef.Z), New Point3D(ptRef.X + _width / 2, ptRef.Y, ptRef.Z), Points, Normals, _width)
        End Sub

        ''' <summary>
        ''' Picks a rotation that turns +X onto the pt1→pt2 direction, stores it in _transform, and
        ''' then hands over to UpdateWidth; the _width parameter shadows the field.
        ''' </summary>
        Private Sub UpdateEndPoints(_pt1 As Point3D, _pt2 As Point3D, ByRef _pts() As Point3D, ByRef _norms() As Vector3D, ByRef _width As Double)


            Dim posVec = Point3D.Subtract(_pt2, _pt1)
            Dim vLength As Double = posVec.Length


            Dim VecYZZero As Boolean = ((posVec.Y = 0) AndAlso (posVec.Z = 0))


            ' AndAlso binds tighter than OrElse, so this reads as (direction is +X) or (zero
            ' length); neither case needs a rotation.
            If (VecYZZero) AndAlso (posVec.X > 0) OrElse (vLength = 0) Then

                '------------ NO TRANS NEEDED

                _transform = New RotateTransform3D
                Me.UpdateWidth(_pt1, _pt2, _pts, _norms, _width, vLength)

            ElseIf (VecYZZero) AndAlso (posVec.X < 0) Then


                ' For a -X direction the cross product below would be zero, so a fixed 180° turn
                ' about Y is used instead.
                Dim q As New Quaternion(New Vector3D(0, 1, 0), 180)
                Dim rotate As New QuaternionRotation3D(q)
                _transform = New RotateTransform3D(rotate)
                Me.UpdateWidth(_pt1, _pt2, _pts, _norms, _width, vLength)

            Else

                '------------------------ GENERAL CASE - CALCULATE

                Dim crossProd = Vector3D.CrossProduct(New Vector3D(1, 0, 0), posVec)
                Dim dotAns As Double = Vector3D.DotProduct(posVec, New Vector3D(1, 0, 0))
                ' The axis is X × direction, and acos(dot/length) is converted to degrees. E.g.
                ' direction (0,3,0) gives axis (0,0,3) and 90°, turning +X onto +Y.
                Dim acosAng As Double = Math.Acos(dotAns / vLength)

                If acosAng <> 0 Then
                    Dim q As New Quaternion(crossProd, acosAng * 180 / Math.PI)
                    Dim rotate As New QuaternionRotation3D(q)

                    'Apply the rotation to the model
                    _transform = New RotateTransform3D(rotate)
                Else
                    _transform = New RotateTransform3D

                End If

                Me.UpdateWidth(_pt1, _pt2, _pts, _norms, _width, vLength)

            End If

        End Sub

        'UpdateWidth changes the reference for _transform
        Private Sub UpdateWidth(_pt1 As Point3D, _pt2 As Point3D, ByRef _pts() As Point3D, ByRef _norms() As Vector3D, ByRef _width As Double, ByRef _length As Double)
            'the length change is pretty straightforward.  The width is trickier because both have to move in relation to one center
            '_width remains the same
            'start by scaling...so we have the correct length, the transform becomes:
            Dim _transGroup As New Transform3DGroup
            ' Children apply in order. First the X scale turns the cube's 0..1 into 0..length and
            ' the width is set across it. Then the cube is rotated and finally moved to pt1, so
            ' the box runs from pt1 to pt2.
            _transGroup.Children.Add(New ScaleTransform3D(_length, _width, _width))
            _transGroup.Children.Add(_transform)
            _transGroup.Children.Add(New TranslateTransform3D(_pt1.X, _pt1.Y, _pt1.Z))
            ' On entry _transform must hold only the rotation, because it is nested in the group
            ' before being replaced by a copy of that group.
            _transform = _transGroup.Clone

            ' The arrays are changed in place. Vectors skip the translation but do take the scale,
            ' so the normals' lengths follow the scale factors.
            Me.TransformPoints(_pts, _norms)

        End Sub


        Private Function SetPoints(ByRef _points() As Point3D) As Point3D()
            'set up the unit cube
            ReDim _points(7)
            ' Unit cube spanning x 0..1 and y, z -0.5..0.5, so the scaled box starts at its first
            ' end and is centred on its axis.
            _points(0) = New Point3D(0, -0.5, -0.5)
            _points(1) = New Point3D(1, -0.5, -0.5)
            _points(2) = New Point3D(1, 0.5, -0.5)
            _points(3) = New Point3D(0, 0.5, -0.5)
            _points(4) = New Point3D(0, -0.5, 0.5)
            _points(5) = New Point3D(1, -0.5, 0.5)
            _points(6) = New Point3D(1, 0.5, 0.5)
            _points(7) = New Point3D(0, 0.5, 0.5)

            Return _points
        End Function

        Private Function SetNormals(ByRef _normals() As Vector3D) As Vector3D()
            ' ReDim replaces the caller's array, which is reached ByRef, with twelve vectors, two
            ' for each cube face.
            ReDim _normals(11)
            _normals(0) = New Vector3D(1, 0, 0)
            _normals(1) = New Vector3D(1, 0, 0)
            _normals(2) = New Vector3D(0, 1, 0)
            _normals(3) = New Vector3D(0, 1, 0)
            _normals(4) = New Vector3D(-1, 0, 0)
            _normals(5) = New Vector3D(-1, 0, 0)
            _normals(6) = New Vector3D(0, -1, 0)
            _normals(7) = New Vector3D(0, -1, 0)
            _normals(8) = New Vector3D(0, 0, 1)
            _normals(9) = New Vector3D(0, 0, 1)
            _normals(10) = New Vector3D(0, 0, -1)
            _normals(11) = New Vector3D(0, 0, -1)

            Return _normals
        End Function

        Private Sub TransformPoints(ByRef _pts() As Point3D, ByRef _norms() As Vector3D)
            _transform.Transform(_pts)
            _transform.Transform(_norms)
        End Sub

#End Region

        Public Sub New(Location As Point3D, Width As Double)
            isUsed = False
            Me._width = Width
            Me._RefPoint = Location
            Me.GenerateBox()
        End Sub
        ''' <summary>
        ''' Only sets up the unit cube; _transform stays Nothing and RefPoint and width keep their
        ''' defaults until SetLocation or Width is assigned.
        ''' </summary>
        Public Sub New()
            isUsed = False
            Me.SetPoints(Points)
            Me.SetNormals(Normals)
        End Sub

        ''' <summary>
        ''' Creates the list on first use and skips an index that is already present; Contains makes
        ''' each call linear in the list length.
        ''' </summary>
        Public Sub AddFaceUse(ByVal FaceIndex As Integer)
            If usedByFace Is Nothing Then
                usedByFace = New List(Of Integer)
                usedByFace.Add(FaceIndex)
            ElseIf usedByFace.Contains(FaceIndex) = False Then
                usedByFace.Add(FaceIndex)
            End If
        End Sub
        Public Sub AddEdgeUse(ByVal EdgeIndex As Integer)
            If usedByEdge Is Nothing Then
                usedByEdge = New List(Of Integer)
                usedByEdge.Add(EdgeIndex)
            ElseIf usedByEdge.Contains(EdgeIndex) = False Then
                usedByEdge.Add(EdgeIndex)
            End If
        End Sub

    End Class
#End Region
End Class
