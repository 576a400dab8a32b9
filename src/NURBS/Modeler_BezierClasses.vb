' Evaluates Bezier curves and solves for cubic control points. ParametricLine stores a start point
' and a direction vector, and returns start + t·vector for a parameter t. BezierConverter
' evaluates a curve at t by repeated linear interpolation. It turns the control points into
' segments, takes each segment's point at t, joins those points into fewer segments, and repeats
' until one segment is left. Bezier takes four points the curve passes through and derives the two
' inner control points of the cubic that fits them.
Imports System.Windows.Media.Media3D

Namespace NURBS
Public Class ParametricLine
    Private _startPoint As Point3D
    Private _endPoint As Point3D
    Private _vector As Vector3D

    ''' <summary>
    ''' Default property, so line(t) also works. It reads only _startPoint and _vector, giving the
    ''' start at t=0 and start+vector at t=1, and extrapolating outside 0..1.
    ''' </summary>
    Default Public ReadOnly Property ParameterLocation(ByVal tParameter As Double) As Point3D
        Get
            Return New Point3D(_startPoint.X + tParameter * _vector.X, _startPoint.Y + tParameter * _vector.Y, _startPoint.Z + tParameter * _vector.Z)
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal StartPoint As Point3D, ByVal EndPoint As Point3D)
        _startPoint = StartPoint
        _endPoint = EndPoint
        ' The direction is fixed here as EndPoint minus StartPoint. The property setters each
        ' assign only their own field.
        _vector = Point3D.Subtract(EndPoint, StartPoint)
    End Sub

    Public Property EndPoint() As Point3D
        Get
            Return _endPoint
        End Get
        Set(ByVal value As Point3D)
            _endPoint = value
        End Set
    End Property

    Public Property StartPoint() As Point3D
        Get
            Return _startPoint
        End Get
        Set(ByVal value As Point3D)
            _startPoint = value
        End Set
    End Property

    Public Property Vector() As Vector3D
        Get
            Return _vector
        End Get
        Set(ByVal value As Vector3D)
            _vector = value
        End Set
    End Property
End Class

Public Class BezierConverter
    Private _tolerance As Double
    Private _order As Integer
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Returns the curve point at ParameterValue for the control points in KnotPoints. Example:
    ''' (0,0,0),(2,0,0),(2,2,0) at t=0.5 first gives the segment points (1,0,0) and (2,1,0), and the
    ''' single segment between those gives (1.5,0.5,0).
    ''' </summary>
    Public Function BezierPoint(ByVal KnotPoints As Point3D(), ByVal ParameterValue As Double) As Point3D
        ' Nothing or an empty array yields the default Point3D, the origin.
        If KnotPoints Is Nothing OrElse KnotPoints.Length < 1 Then Return New Point3D
        If KnotPoints.Length = 2 Then Return (New ParametricLine(KnotPoints(0), KnotPoints(1))).ParameterLocation(ParameterValue)
        If KnotPoints.Length = 1 Then Return KnotPoints(0)
        Dim initialLines As ParametricLine() = SegmentsFromPoints(KnotPoints)
        ' With n points there are n-1 segments, and the loop runs n-2 times, each pass removing
        ' one segment. That leaves exactly one segment for the final evaluation; 4 points go from
        ' 3 to 2 to 1 segment.
        Dim degree As Integer = KnotPoints.Length - 3
        ' Stores n-1, the polynomial degree of a curve with n control points.
        _order = degree + 2
        Dim lines As ParametricLine() = CType(initialLines.Clone, ParametricLine())
        For i As Integer = 0 To degree
            Dim thesePoints(lines.Length - 1) As Point3D
            For ii As Integer = 0 To lines.Length - 1
                thesePoints(ii) = lines(ii).ParameterLocation(ParameterValue)
            Next
            lines = SegmentsFromPoints(thesePoints)
        Next
        Return lines(0)(ParameterValue)
    End Function
    ''' <summary>
    ''' Joins consecutive points into segments, so n points give n-1 lines in the same order.
    ''' </summary>
    Private Function SegmentsFromPoints(ByVal Points As Point3D()) As ParametricLine()
        Dim retVal(Points.Length - 2) As ParametricLine
        For i As Integer = 0 To Points.Length - 2
            retVal(i) = New ParametricLine(Points(i), Points(i + 1))
        Next
        Return retVal
    End Function
End Class

Public Class Bezier
    Private _knots As Point3D()
    ''' <summary>
    ''' Points the curve must pass through; the cubic solver reads them as P0, the point at t=1/3,
    ''' the point at t=2/3, and P3.
    ''' </summary>
    Private _sources As Point3D()
    Private _tParams As Double()
    Private _tolerance As Double
    Private _order As Integer
    Private _maxOrder As Integer

    Public ReadOnly Property KnotPoints() As Point3D()
        Get
            Return _knots
        End Get
    End Property

    Public Property PassThroughPoints() As Point3D()
        Get
            Return _sources
        End Get
        Set(ByVal value As Point3D())
            _sources = value
        End Set
    End Property

    Public Property Tolerance() As Double
        Get
            Return _tolerance
        End Get
        Set(ByVal value As Double)
            _tolerance = value
        End Set
    End Property

    Public Property Order() As Integer
        Get
            Return _order
        End Get
        Set(ByVal value As Integer)
            _order = value
        End Set
    End Property

    Public Property MaxOrder() As Integer
        Get
            Return _maxOrder
        End Get
        Set(ByVal value As Integer)
            _maxOrder = value
        End Set
    End Property

    ''' <summary>
    ''' Recomputed on each read and cached in _knots, so KnotPoints stays Nothing until this is
    ''' read. Returns Nothing unless exactly four pass-through points are set.
    ''' </summary>
    Public ReadOnly Property CubicKnots() As Point3D()
        Get
            ' recalc from PassThroughPoints
            Dim solution As Tuple(Of Integer, Point3D()) = SolveSplitCubicBezier(PassThroughPoints)
            If solution Is Nothing Then Return Nothing
            _knots = solution.Item2
            Return _knots
        End Get
    End Property

    Public Sub New(ByVal CurvePoints As Point3D())
        PassThroughPoints = CurvePoints
    End Sub

    Private Function SolveNOrderBezier(ByVal CurvePoints As Point3D()) As Tuple(Of Integer, Point3D())
        Dim knotList As New List(Of Point3D)
        Dim termOrder As Integer

        Dim retVal(knotList.Count - 1) As Point3D
        knotList.CopyTo(retVal)

        Return New Tuple(Of Integer, Point3D())(termOrder, retVal)
    End Function

    ''' <summary>
    ''' Solves the cubic's equations at t=1/3 and t=2/3 for the inner control points, one coordinate
    ''' at a time. P1 must be found first because the P2 formula uses it. The result is P0, P1, P2,
    ''' P3, with order 3.
    ''' </summary>
    Private Function SolveSplitCubicBezier(ByVal CurvePoints As Point3D()) As Tuple(Of Integer, Point3D())
        If CurvePoints.Length <> 4 Then Return Nothing ' not a cubic bezier, we're looking for P0, S1, S2, P3
        Dim termOrder As Integer = 3
        Dim pList As New List(Of Point3D) From {CurvePoints(0)}  ' first Pi is already known
        Dim p1x As Double = p1Val(CurvePoints(0).X, CurvePoints(3).X, CurvePoints(1).X, CurvePoints(2).X)
        Dim p1y As Double = p1Val(CurvePoints(0).Y, CurvePoints(3).Y, CurvePoints(1).Y, CurvePoints(2).Y)
        Dim p1z As Double = p1Val(CurvePoints(0).Z, CurvePoints(3).Z, CurvePoints(1).Z, CurvePoints(2).Z)
        Dim p2x As Double = p2Val(CurvePoints(0).X, p1x, CurvePoints(3).X, CurvePoints(2).X)
        Dim p2y As Double = p2Val(CurvePoints(0).Y, p1y, CurvePoints(3).Y, CurvePoints(2).Y)
        Dim p2z As Double = p2Val(CurvePoints(0).Z, p1z, CurvePoints(3).Z, CurvePoints(2).Z)
        pList.Add(New Point3D(p1x, p1y, p1z))
        pList.Add(New Point3D(p2x, p2y, p2z))
        pList.Add(CurvePoints(3))
        Dim retVal(pList.Count - 1) As Point3D
        pList.CopyTo(retVal)

        Return New Tuple(Of Integer, Point3D())(termOrder, retVal)
    End Function

    ''' <summary>
    ''' Derived from 27·S1 = 8P0+12P1+6P2+P3 and 27·S2 = P0+6P1+12P2+8P3. Example: P0=0, S1=1, S2=2,
    ''' P3=3 gives 3-0-3+1 = 1.
    ''' </summary>
    Private Function p1Val(P0 As Double, P3 As Double, S1 As Double, S2 As Double) As Double
        Return 3.0 * S1 - (5.0 / 6.0) * P0 - 1.5 * S2 + P3 / 3.0
    End Function

    ''' <summary>
    ''' Rearranges the t=2/3 equation for P2, given P1. With the same values and P1=1 it gives
    ''' 4.5-0-0.5-2 = 2.
    ''' </summary>
    Private Function p2Val(P0 As Double, P1 As Double, P3 As Double, S2 As Double) As Double
        Return (9.0 / 4.0) * S2 - P0 / 12.0 - P1 / 2.0 - (2.0 / 3.0) * P3
    End Function

    ''' <summary>
    ''' The integer division is exact because the quotient is a whole number; n=4, k=2 gives 24 \
    ''' (2·2) = 6.
    ''' </summary>
    Private Function BinomialCoefficient(n As Integer, k As Integer) As Integer
        Return Factorial(n) \ (Factorial(k) * Factorial(n - k))
    End Function

    ''' <summary>
    ''' The table holds 0! through 12!, and 12! is the largest factorial that fits in a 32-bit
    ''' Integer.
    ''' </summary>
    Private Function Factorial(n As Integer) As Integer
        ' compute n! (N factorial), or n*((n-1)*((n-2)*...))
        Dim factorialTable() As Integer = {1, 1, 2, 6, 24, 120, 720, 5040, 40320, 362880, 3628800, 39916800, 479001600}
        If n <= 12 Then Return factorialTable(n)  ' table lookup to save time for values up to 12!
        Dim retVal As Integer ' overflows if n > 12
        retVal = 1
        For i As Integer = 2 To n
            retVal = retVal * n
        Next
        Return retVal
    End Function

End Class
End Namespace
