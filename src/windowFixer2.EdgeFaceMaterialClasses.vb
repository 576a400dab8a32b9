' Defines the geometry and appearance records nested in windowFixer2: edges that turn two
' endpoints into a transformed box mesh, faces that reference edges by index, a material wrapper
' that rebuilds a WPF MaterialGroup whenever a setting changes, and a batch of pending vertex,
' edge and facet edits. Building an edge runs a fixed sequence: reset the unit box, find a
' rotation from +X to the edge direction, then compose scale, rotation and translation and apply
' it to the box corners and normals in place. Faces, edges and changes refer to other items by
' integer index, and their Clone methods are shallow.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Partial Public Class windowFixer2
    Inherits Window

#Region "Structures"
#Region "BaseObject"

#End Region
#Region "Points"

#End Region
#Region "Edges"

    Partial Private Class gEdge
        Inherits gEntity

        ''' <summary>
        ''' Point1 and Point2 are vertex indices kept in P0 and P1, while the Point3D arguments
        ''' carry the geometry; the reference point is their midpoint, so (0,0,0) and (2,4,0) give
        ''' (1,2,0).
        ''' </summary>
        Public Sub New(Point1 As Integer, Point2 As Integer,
                       Point1_3D As Point3D, Point2_3D As Point3D,
                       Width As Double)

            P0 = Point1
            P1 = Point2
            _p1 = Point1_3D
            _p2 = Point2_3D
            _width = Width

            _RefPoint = New Point3D((_p1.X + _p2.X) / 2,
                               (_p1.Y + _p2.Y) / 2,
                               (_p1.Z + _p2.Z) / 2)

            ' Must run after _p1, _p2 and _width are set, because the box is built from them.
            GenerateBox()

        End Sub

        ''' <summary>
        ''' Leaves the unit box untransformed: x from 0 to 1, y and z from -0.5 to 0.5.
        ''' </summary>
        Public Sub New()
            SetPoints(_points)
            SetNormals(_normals)

        End Sub

        Public isUsed As Boolean = False


        ''' <summary>
        ''' The list is created on first use and repeated indices are ignored, so each face is
        ''' recorded once.
        ''' </summary>
        Public Sub AddFaceUse(FaceIndex As Integer)
            If usedBy Is Nothing Then
                usedBy = New List(Of Integer)
                usedBy.Add(FaceIndex)
            ElseIf Not usedBy.Contains(FaceIndex) Then
                usedBy.Add(FaceIndex)
            End If
        End Sub

        ''' <summary>
        ''' MemberwiseClone is shallow, so reference-type fields such as the point and normal arrays
        ''' and usedBy are shared with the clone.
        ''' </summary>
        Public Function Clone() As gEdge

            Return Me.MemberwiseClone

        End Function

#Region "TransformToPoints"

        ''' <summary>
        ''' SetPoints and SetNormals reset the arrays to the unit box before UpdateEndPoints
        ''' transforms them in place, so calling this again does not compound earlier transforms.
        ''' </summary>
        Private Sub GenerateBox()

            SetPoints(_points)
            SetNormals(_normals)
            UpdateEndPoints(_p1, _p2, _points, _normals, _width)

        End Sub


        Private Sub UpdateEndPoints(_pt1 As Point3D, _pt2 As Point3D, ByRef _pts() As Point3D, ByRef _norms() As Vector3D, ByRef _width As Double)

            Dim _vector As Vector3D = Point3D.Subtract(_pt2, _pt1)
            Dim _hlen As Double = _vector.Length

            ' A direction already along +X, or a zero-length edge, needs no rotation; with length
            ' 0 the scale collapses the box onto the first point.
            If (_vector.Y = 0 And _vector.Z = 0 And _vector.X > 0) OrElse _hlen = 0 Then
                'Already aligned!
                'Angle = 0, Translation only...
                _transform = New RotateTransform3D()

                UpdateWidth(_pt1, _pt2, _pts, _norms, _width, _hlen)
            ElseIf (_vector.Y = 0 And _vector.Z = 0 And _vector.X < 0) Then
                'Angle = 180, and translation
                _transform = New RotateTransform3D(New QuaternionRotation3D(New Quaternion(New Vector3D(0, 1, 0), 180)))
                ' A 180 degree turn about Y maps +X to -X; the cross-product branch cannot handle
                ' this case because the cross product of parallel vectors is zero.
                UpdateWidth(_pt1, _pt2, _pts, _norms, _width, _hlen)
            Else
                'Angle = X and translation
                Dim _objvec As New Vector3D(1, 0, 0)
                ' The cross product gives the rotation axis and acos of the normalized dot product
                ' gives the angle; for an edge from (0,0,0) to (0,3,0) the axis is (0,0,3) and the
                ' angle is acos(0/3) = pi/2, a 90 degree turn about Z that sends +X to +Y.
                Dim _cross As Vector3D = Vector3D.CrossProduct(_objvec, _vector)
                Dim _angle As Double = Math.Acos((Vector3D.DotProduct(_vector, _objvec) / _hlen))
                If _angle <> 0 Then
                    ' The WPF Quaternion constructor takes its angle in degrees, so the angle is
                    ' converted from radians.
                    Dim Q As New QuaternionRotation3D(New Quaternion(_cross, _angle * 180 / Math.PI))
                    _transform = New RotateTransform3D(Q)
                Else
                    _transform = New RotateTransform3D()
                End If
                ' At this point _transform holds only the rotation; UpdateWidth reads it and then
                ' replaces it with the full composed transform.
                UpdateWidth(_pt1, _pt2, _pts, _norms, _width, _hlen)
            End If
        End Sub


        ''' <summary>
        ''' Transform3DGroup applies its children in order: scale the unit box to length by width by
        ''' width, rotate it about the origin, then move its x = 0 end onto the first point, so the
        ''' far end lands on the second point.
        ''' </summary>
        Private Sub UpdateWidth(_pt1 As Point3D, _pt2 As Point3D, ByRef _pts() As Point3D, ByRef _norms() As Vector3D, ByRef _width As Double, ByRef _length As Double)
            Dim _tfg As New Transform3DGroup

            _tfg.Children.Add(New ScaleTransform3D(_length, _width, _width))
            _tfg.Children.Add(_transform.Clone)
            _tfg.Children.Add(New TranslateTransform3D(_pt1.X, _pt1.Y, _pt1.Z))

            _transform = _tfg.Clone
            TransformPoints(_pts, _norms, _tfg)

        End Sub

        Private Sub SetPoints(ByRef _points() As Point3D)
            ' ReDim allocates a fresh array and discards earlier contents; indices 0 to 3 form the
            ' z = -0.5 face and 4 to 7 the z = 0.5 face, listed in the same order.
            ReDim _points(7)
            _points(0) = New Point3D(0, -0.5, -0.5)
            _points(1) = New Point3D(1, -0.5, -0.5)
            _points(2) = New Point3D(1, 0.5, -0.5)
            _points(3) = New Point3D(0, 0.5, -0.5)

            _points(4) = New Point3D(0, -0.5, 0.5)
            _points(5) = New Point3D(1, -0.5, 0.5)
            _points(6) = New Point3D(1, 0.5, 0.5)
            _points(7) = New Point3D(0, 0.5, 0.5)
        End Sub


        Private Sub SetNormals(ByRef _normals() As Vector3D)
            ' Twelve entries, two for each of the six axis directions.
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
        End Sub

        Private Sub TransformPoints(ByRef _pts() As Point3D,
                                    ByRef _norms() As Vector3D,
                                    Transforms As Transform3DGroup)

            ' Both arrays are transformed in place; translation leaves the vectors unchanged,
            ' while scale and rotation still apply to them.
            Transforms.Transform(_pts)
            Transforms.Transform(_norms)

        End Sub


#End Region

    End Class

#End Region
#Region "Face"

    Private Class gFace
        Inherits gEntity

        Public Sub New()
        End Sub

        Public Sub New(edges() As Integer)

            ' The array is copied, so later changes to the caller's array do not alter the face.
            Edge = edges.Clone

        End Sub

        Public Sub New(edges() As Integer, reversed() As Boolean)

            Edge = edges.Clone
            Reverse = reversed.Clone

        End Sub

        Public Sub New(edges() As Integer, reversed() As Boolean, Norm As Vector3D)

            Edge = edges.Clone
            Reverse = reversed.Clone
            Normal = Norm

        End Sub

        Public Normal As Vector3D
        Public Edge() As Integer
        Public Reverse() As Boolean
        Public isGrouped As Boolean = False
        Public Group As List(Of Integer)
        Public Neighbor As List(Of Integer)
        Public VertList As List(Of Integer)

        Public RefPoint As Point3D

        ''' <summary>
        ''' As with the other Add methods, the list is created on the first call and duplicates are
        ''' skipped.
        ''' </summary>
        Public Sub AddNeighbor(NeighborIndex As Integer)
            If Neighbor Is Nothing Then
                Neighbor = New List(Of Integer)
                Neighbor.Add(NeighborIndex)
            ElseIf Not Neighbor.Contains(NeighborIndex) Then
                Neighbor.Add(NeighborIndex)
            End If
        End Sub
        Public Sub AddVertex(VertexIndex As Integer)
            If VertList Is Nothing Then
                VertList = New List(Of Integer)
                VertList.Add(VertexIndex)
            ElseIf Not VertList.Contains(VertexIndex) Then
                VertList.Add(VertexIndex)
            End If
        End Sub

        ''' <summary>
        ''' isGrouped is set only when the group list is first created and is never cleared here.
        ''' </summary>
        Public Sub AddGroupMember(FaceIndex As Integer)
            If Group Is Nothing Then
                Group = New List(Of Integer)
                Group.Add(FaceIndex)
                isGrouped = True
            ElseIf Not Group.Contains(FaceIndex) Then
                Group.Add(FaceIndex)
            End If
        End Sub

        Public Function Clone() As gFace
            ' This is a shallow copy: the clone shares Edge, Reverse and every list with the
            ' original.
            Return Me.MemberwiseClone

        End Function

    End Class

#End Region
#Region "Materials"
    ''' <summary>
    ''' Keeps Material in step with its settings: each constructor and property setter ends by
    ''' calling UpdateMaterial.
    ''' </summary>
    Private Class FacetMaterial

        Public Material As MaterialGroup


#Region "Properties"

        Private _useEmissive As Boolean = False
        Private _useDiffuse As Boolean = True
        Private _useSpecular As Boolean = False
        Private _opacity As Double = 1
        Private _color As Media.Color
        Private _specPwr As Double = 150

        Public Property Opacity As Double
            Get
                Return _opacity
            End Get
            Set(value As Double)
                _opacity = value
                UpdateMaterial()
            End Set
        End Property
        Public Property Color As Media.Color
            Get
                Return _color
            End Get
            Set(value As Media.Color)
                _color = value
                UpdateMaterial()
            End Set
        End Property
        Public Property isEmissive As Boolean
            Get
                Return _useEmissive
            End Get
            Set(value As Boolean)

                _useEmissive = value
                UpdateMaterial()
            End Set
        End Property

        Public Property isDiffuse As Boolean
            Get
                Return _useDiffuse
            End Get
            Set(value As Boolean)
                _useDiffuse = value
                UpdateMaterial()
            End Set
        End Property

        Public Property isSpecular As Boolean
            Get
                Return _useSpecular
            End Get
            Set(value As Boolean)
                _useSpecular = value
                UpdateMaterial()
            End Set
        End Property
        Public Property SpecularPower As Double
            Get
                Return _specPwr
            End Get
            Set(value As Double)
                _specPwr = value
                UpdateMaterial()
            End Set
        End Property

#End Region

        ''' <summary>
        ''' The fields are assigned directly so the material is built once, after all arguments are
        ''' stored.
        ''' </summary>
        Public Sub New(Color As Media.Color, Opacity As Double)
            _color = Color
            _opacity = Opacity
            UpdateMaterial()
        End Sub
        Public Sub New(Color As Media.Color, Opacity As Double, UseSpecular As Boolean)
            _color = Color
            _opacity = Opacity
            _useSpecular = UseSpecular
            UpdateMaterial()
        End Sub
        Public Sub New(Color As Media.Color, Opacity As Double, UseSpecular As Boolean, UseEmissive As Boolean)
            _color = Color
            _opacity = Opacity
            _useSpecular = UseSpecular
            _useEmissive = UseEmissive
            UpdateMaterial()
        End Sub
        ''' <summary>
        ''' Each call assigns a new MaterialGroup, so a reference taken earlier keeps the old
        ''' settings. Children are added in the order emissive, diffuse, specular, opacity goes on
        ''' the brushes, and with all three flags off the group is empty.
        ''' </summary>
        Private Sub UpdateMaterial()

            Dim _tmpMaterial As New MaterialGroup
            Dim _diffuse As Media.Brush = New SolidColorBrush(_color)
            _diffuse.Opacity = _opacity
            Dim _white As Media.Brush = New SolidColorBrush(Media.Colors.White)
            _white.Opacity = _opacity

            If _useEmissive Then
                ' The emissive and specular layers use white, so only the diffuse layer carries
                ' Color.
                Dim _emissive As New EmissiveMaterial(_white)
                _tmpMaterial.Children.Add(_emissive)
            End If

            If _useDiffuse Then
                Dim _diff As New DiffuseMaterial(_diffuse)
                _tmpMaterial.Children.Add(_diff)
            End If

            If _useSpecular Then
                Dim _specular As New SpecularMaterial(_white, _specPwr)
                _tmpMaterial.Children.Add(_specular)
            End If

            Material = _tmpMaterial

        End Sub

    End Class

#End Region
#Region "Changes"

    ''' <summary>
    ''' Holds one batch of edits to vertices, edges and facets, all identified by index; every list
    ''' starts as Nothing, so readers must check for it, and Clone shares the lists.
    ''' </summary>
    Private Class Change

        Public moveVertex As List(Of Tuple(Of Integer, Vector3D))
        Public deleteVertex As List(Of Integer)
        Public createVertex As List(Of Point3D)

        Public modifyEdge As List(Of Tuple(Of Integer, Integer(), Point3D))
        Public deleteEdge As List(Of Integer)
        Public createEdge As List(Of Tuple(Of Integer(), Point3D))

        Public deleteFacet As List(Of Integer)
        Public createFacet As List(Of Tuple(Of Integer(), Boolean()))

        Public flipNormal As List(Of Integer)

        Public RequireUpdate As Boolean = False

        Public Function Clone() As Change
            Return Me.MemberwiseClone
        End Function

    End Class

#End Region
#End Region
End Class
