' Holds one mesh edge as two end points and the box drawn for it. Each end-point setter first
' resets _RefPoint to the midpoint of the two ends. SetPoint1 and SetPoint2 then call
' UpdateEndPoints with the current width, while SetEndPoints and Width call GenerateBox. P0, P1
' and usedBy are plain integer data kept alongside. Callers read the box through Points, Normals
' and Transform.
Imports System.Windows.Media.Media3D
Partial Public Class windowFixer2
#Region " Edges "
    Partial Private Class gEdge
        Inherits gEntity


        Public P0, P1 As Integer
        Public usedBy As List(Of Integer)

        Private _points() As Point3D
        Private _normals() As Vector3D

        Private _p1 As Point3D
        Private _p2 As Point3D
        Private _width As Double
        Private _transform As Transform3D
        Private _RefPoint As Point3D


        Public WriteOnly Property SetPoint1 As Point3D
            Set(value As Point3D)
                _p1 = value
                ' Midpoint of the two ends, e.g. (0,0,0) and (2,4,6) give (1,2,3); _p2 keeps its
                ' earlier value, so setting one end alone pairs it with the other end's old
                ' position.
                _RefPoint = New Point3D((_p1.X + _p2.X) / 2, (_p1.Y + _p2.Y) / 2, (_p1.Z + _p2.Z) / 2)
                UpdateEndPoints(_p1, _p2, _points, _normals, _width)

            End Set
        End Property
        Public WriteOnly Property SetPoint2 As Point3D
            Set(value As Point3D)
                _p2 = value
                _RefPoint = New Point3D((_p1.X + _p2.X) / 2, (_p1.Y + _p2.Y) / 2, (_p1.Z + _p2.Z) / 2)
                UpdateEndPoints(_p1, _p2, _points, _normals, _width)
            End Set
        End Property
        ''' <summary>
        ''' Sets both ends before a single recomputation; SetPoint1 followed by SetPoint2 would run
        ''' UpdateEndPoints twice, the first time with a half-updated pair.
        ''' </summary>
        Public WriteOnly Property SetEndPoints As Tuple(Of Point3D, Point3D)
            Set(value As Tuple(Of Point3D, Point3D))
                _p1 = value.Item1
                _p2 = value.Item2

                _RefPoint = New Point3D((_p1.X + _p2.X) / 2, (_p1.Y + _p2.Y) / 2, (_p1.Z + _p2.Z) / 2)
                GenerateBox()
            End Set
        End Property

        Public ReadOnly Property RefPoint() As Point3D
            Get
                Return _RefPoint
            End Get
        End Property
        ''' <summary>
        ''' Replaces the midpoint without moving either end; the next end-point setter overwrites it
        ''' again.
        ''' </summary>
        Public WriteOnly Property DirectSetRefPoint As Point3D
            Set(value As Point3D)
                _RefPoint = value
            End Set
        End Property
        Public ReadOnly Property GetPoint1 As Point3D
            Get
                Return _p1
            End Get
        End Property
        Public ReadOnly Property GetPoint2 As Point3D
            Get
                Return _p2
            End Get
        End Property

#Region "Display Box"
        Public Property Width() As Double
            Get
                Return _width
            End Get
            Set(value As Double)
                ' The width is stored first so that GenerateBox sees the new value.
                _width = value

                Me.GenerateBox()
            End Set
        End Property
#End Region


        ''' <summary>
        ''' Returns the array itself, not a copy, so a caller that edits its elements changes this
        ''' edge's box.
        ''' </summary>
        Public ReadOnly Property Points() As Point3D()
            Get
                Return _points
            End Get
        End Property
        Public ReadOnly Property Normals() As Vector3D()
            Get
                Return _normals
            End Get
        End Property
        Public ReadOnly Property Transform() As Transform3D
            Get
                Return _transform
            End Get
        End Property

    End Class


#End Region
End Class
