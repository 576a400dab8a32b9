' Keeps an axis-aligned box together with a bounding sphere around it, and offers coarse tests for
' whether a facet edge or another box could touch it. Setting either corner recomputes Center, the
' midpoint, and then Radius, the distance from Center to MaxPt, in that order because the radius
' depends on the new center. The sphere tests compare the distance between centers with the sum of
' the radii, so they can report True for items that only touch the sphere and not the box.
Imports System.Windows.Media.Media3D

Public Class VolumeBox

#Region " Public Variables "
    Public IncludedFacets As New List(Of Integer)
    Public Radius As Double
    Public Center As Point3D
#End Region

#Region " Private Variables "
    Private MinPt As Point3D
    Private MaxPt As Point3D
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Leaves both corners at the origin, and Center and Radius at zero, until a corner property is
    ''' set.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal MinPoint As Point3D, ByVal MaxPoint As Point3D)
        MinPt = MinPoint
        MaxPt = MaxPoint
        ComputeCenter()
        ComputeRadius()
    End Sub
#End Region

#Region " Public Properties "
    Public Property MinPoint() As Point3D
        Get
            Return MinPt
        End Get
        Set(ByVal value As Point3D)
            MinPt = value
            ComputeCenter()
            ComputeRadius()
        End Set
    End Property

    Public Property MaxPoint() As Point3D
        Get
            Return MaxPt
        End Get
        Set(ByVal value As Point3D)
            MaxPt = value
            ComputeCenter()
            ComputeRadius()
        End Set
    End Property
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Treats the segment as a sphere whose center is its midpoint and whose radius is half its
    ''' length. Example: box (0,0,0)-(2,2,2) has Center (1,1,1) and Radius ≈1.732; segment
    ''' (4,1,1)-(6,1,1) has midpoint (5,1,1) and half-length 1, and distance 4 &gt; 2.732 gives
    ''' False.
    ''' </summary>
    Public Function FacetIsClose(ByVal Point1 As Point3D, ByVal Point2 As Point3D) As Boolean
        ' compute center of facet
        Dim vCenter As New Point3D((Point1.X + Point2.X) / 2, (Point1.Y + Point2.Y) / 2, (Point1.Z + Point2.Z) / 2)
        ' check to see if point is included in the circle
        If Point3D.Subtract(vCenter, Center).Length > (Radius + Point3D.Subtract(vCenter, Point1).Length) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Same sphere-overlap test, with the caller supplying the facet's center and radius.
    ''' </summary>
    Public Function FacetIsClose(ByVal CenterPoint As Point3D, ByVal EdgeSphereRadius As Double) As Boolean
        If Point3D.Subtract(CenterPoint, Center).Length > (Radius + EdgeSphereRadius) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Separating-axis test on X, Y and Z: the boxes are disjoint if the other box lies wholly
    ''' below or wholly above this one on any axis. Comparisons are strict, so boxes that share only
    ''' a face still count as intersecting.
    ''' </summary>
    Public Function FacetIntersectsBox(ByVal BoxMinPoint As Point3D, ByVal BoxMaxPoint As Point3D) As Boolean

        Dim MinLow As Boolean = BoxMaxPoint.X < MinPt.X OrElse BoxMaxPoint.Y < MinPt.Y OrElse BoxMaxPoint.Z < MinPt.Z
        Dim MaxHigh As Boolean = BoxMinPoint.X > MaxPt.X OrElse BoxMinPoint.Y > MaxPt.Y OrElse BoxMinPoint.Z > MaxPt.Z
        If MinLow OrElse MaxHigh Then Return False
        If Not MinLow AndAlso Not MaxHigh Then Return True
        Return False

    End Function
#End Region

#Region " Private Functions "
    Private Sub ComputeCenter()
        Center = New Point3D((MaxPt.X + MinPt.X) / 2, (MaxPt.Y + MinPt.Y) / 2, (MaxPt.Z + MinPt.Z) / 2)
    End Sub

    ''' <summary>
    ''' Must run after ComputeCenter; the result is half the box diagonal.
    ''' </summary>
    Private Sub ComputeRadius()
        Radius = Point3D.Subtract(Center, MaxPt).Length
    End Sub

#End Region


End Class
