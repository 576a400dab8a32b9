' Represents a 3D line in Plücker coordinates, a direction V and a moment P, and compares two
' lines with the permuted inner product V·P2 + V2·P. That value is zero when the lines are
' coplanar, meaning they meet or are parallel, and its sign tells on which side one line passes
' the other. Every point-pair overload first builds a temporary line the same way the point
' constructor does, then applies the same formula.
Imports System.Windows.Media.Media3D

Public Class Pluecker

#Region " Public Variables "
    Public V As Vector3D
    Public P As Vector3D

#End Region

#Region " Constructor "
    ''' <summary>
    ''' V is Point2 − Point1 and P is Point1 × Point2, so (0,0,0)→(1,0,0) gives V=(1,0,0) and
    ''' P=(0,0,0).
    ''' </summary>
    Public Sub New(ByVal Point1 As Point3D, ByVal Point2 As Point3D)
        V = Point3D.Subtract(Point2, Point1)
        P = PxQ(Point1, Point2)

    End Sub

    Public Sub New(ByVal Vvector As Vector3D, ByVal Pvector As Vector3D)
        V = Vvector
        P = Pvector

    End Sub

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' The comparison with the zero vector is exact, so lines that are nearly parallel because of
    ''' rounding report False.
    ''' </summary>
    Public Function IsParallel(ByVal Line2 As Pluecker) As Boolean
        If Vector3D.CrossProduct(V, Line2.V) = New Vector3D(0, 0, 0) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Example: against (0,0,1)→(0,1,1), whose V=(0,1,0) and P=(−1,0,0), the line (0,0,0)→(1,0,0)
    ''' gives −1 + 0 = −1.
    ''' </summary>
    Public Function LinesIntersectValue(ByVal Line2 As Pluecker) As Double
        Return Vector3D.DotProduct(V, Line2.P) + Vector3D.DotProduct(Line2.V, P)
    End Function

    Public Function LinesIntersectValue(ByVal Line2Point1 As Point3D, ByVal Line2Point2 As Point3D) As Double
        Dim Line2 As New Pluecker(Line2Point1, Line2Point2)
        Return Vector3D.DotProduct(V, Line2.P) + Vector3D.DotProduct(Line2.V, P)
    End Function

    ''' <summary>
    ''' The side value is tested for exact zero, which also holds for parallel lines.
    ''' </summary>
    Public Function LinesIntersect(ByVal Line2 As Pluecker) As Boolean
        If Vector3D.DotProduct(V, Line2.P) + Vector3D.DotProduct(Line2.V, P) = 0 Then Return True
        Return False
    End Function

    Public Function LinesIntersect(ByVal Line2Point1 As Point3D, ByVal Line2Point2 As Point3D) As Boolean
        Dim Line2 As New Pluecker(Line2Point1, Line2Point2)
        If Vector3D.DotProduct(V, Line2.P) + Vector3D.DotProduct(Line2.V, P) = 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' True only for a strictly positive side value, so zero gives False here and in
    ''' LinesIntersectCW.
    ''' </summary>
    Public Function LinesIntersectCCW(ByVal Line2 As Pluecker) As Boolean
        If Vector3D.DotProduct(V, Line2.P) + Vector3D.DotProduct(Line2.V, P) > 0 Then Return True
        Return False
    End Function

    Public Function LinesIntersectCCW(ByVal Line2Point1 As Point3D, ByVal Line2Point2 As Point3D) As Boolean
        Dim Line2 As New Pluecker(Line2Point1, Line2Point2)
        If Vector3D.DotProduct(V, Line2.P) + Vector3D.DotProduct(Line2.V, P) > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' True only for a strictly negative side value; the example above, with a value of −1, returns
    ''' True.
    ''' </summary>
    Public Function LinesIntersectCW(ByVal Line2 As Pluecker) As Boolean
        If Vector3D.DotProduct(V, Line2.P) + Vector3D.DotProduct(Line2.V, P) < 0 Then Return True
        Return False
    End Function

    Public Function LinesIntersectCW(ByVal Line2Point1 As Point3D, ByVal Line2Point2 As Point3D) As Boolean
        Dim Line2 As New Pluecker(Line2Point1, Line2Point2)
        If Vector3D.DotProduct(V, Line2.P) + Vector3D.DotProduct(Line2.V, P) < 0 Then Return True
        Return False
    End Function

#End Region

#Region " Public Methods - Complex Object "

    ''' <summary>
    ''' Vector3D is a structure, so the copy shares no state with this line.
    ''' </summary>
    Public Function Clone() As Pluecker
        Return DirectCast(Me.MemberwiseClone(), Pluecker)
    End Function
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' Cross product Pt1 × Pt2, with the points taken as vectors from the origin.
    ''' </summary>
    Private Function PxQ(ByVal Pt1 As Point3D, ByVal Pt2 As Point3D) As Vector3D
        Return New Vector3D(Pt1.Y * Pt2.Z - Pt1.Z * Pt2.Y, Pt1.Z * Pt2.X - Pt1.X * Pt2.Z, Pt1.X * Pt2.Y - Pt1.Y * Pt2.X)
    End Function

#End Region

End Class
