Imports System.Windows.Media.Media3D

''' <summary>
''' A facet given by its three corners, with a bounding sphere (centroid and farthest corner) for a
''' quick proximity test and a piercing test built on Pluecker lines.
''' </summary>
Public Class Triangle

    Private _pts(2) As Point3D
    Private _edges(2) As Pluecker
    Private _normal As Vector3D
    Private _centre As Point3D
    Private _radius As Double

    Public Sub New(ByVal Point1 As Point3D, ByVal Point2 As Point3D, ByVal Point3 As Point3D)
        _pts = New Point3D() {Point1, Point2, Point3}
        For i = 0 To 2
            _edges(i) = New Pluecker(_pts(i), _pts((i + 1) Mod 3))
        Next
        _normal = Vector3D.CrossProduct(Point2 - Point1, Point3 - Point1)
        _centre = New Point3D((Point1.X + Point2.X + Point3.X) / 3, (Point1.Y + Point2.Y + Point3.Y) / 3, (Point1.Z + Point2.Z + Point3.Z) / 3)
        For Each p In _pts
            _radius = Math.Max(_radius, (p - _centre).Length)
        Next
    End Sub

    ''' <summary>
    ''' True when the bounding spheres of the two triangles touch or overlap; only then can they
    ''' pierce each other.
    ''' </summary>
    Public Function IsProximate(ByVal Other As Triangle) As Boolean
        Return (Other._centre - _centre).Length <= _radius + Other._radius
    End Function

    ''' <summary>
    ''' True when an edge of either triangle passes through the interior of the other. Touching
    ''' alone (a shared edge or corner, or a corner lying on the other's plane) does not count, and
    ''' coplanar triangles never pierce.
    ''' </summary>
    Public Function Pierces(ByVal Other As Triangle) As Boolean
        For i = 0 To 2
            If Other.EdgePierces(_pts(i), _pts((i + 1) Mod 3)) Then Return True
            If EdgePierces(Other._pts(i), Other._pts((i + 1) Mod 3)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The segment's ends must lie strictly on opposite sides of the plane, and its line must pass
    ''' the three edges with one strict sign (inside the triangle).
    ''' </summary>
    Private Function EdgePierces(ByVal A As Point3D, ByVal B As Point3D) As Boolean
        Dim da As Double = Vector3D.DotProduct(_normal, A - _pts(0))
        Dim db As Double = Vector3D.DotProduct(_normal, B - _pts(0))
        If Not ((da > 0 AndAlso db < 0) OrElse (da < 0 AndAlso db > 0)) Then Return False
        Dim line As New Pluecker(A, B)
        Dim s0 As Double = line.LinesIntersectValue(_edges(0))
        Dim s1 As Double = line.LinesIntersectValue(_edges(1))
        Dim s2 As Double = line.LinesIntersectValue(_edges(2))
        Return (s0 > 0 AndAlso s1 > 0 AndAlso s2 > 0) OrElse (s0 < 0 AndAlso s1 < 0 AndAlso s2 < 0)
    End Function

End Class
