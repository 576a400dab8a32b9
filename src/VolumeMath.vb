' Computes the signed volume of the prism between a 3D triangle and its projection onto the floor
' plane Z = _zLowest, projecting along _vertV. Each PrismatoidVolume overload loads the points
' into _pts; some also overwrite the floor and direction, which then stay set for later calls.
' SetOffsetPoints builds the projected points, and CalcVolumes splits the prism into three
' tetrahedra whose volumes come from a Cayley–Menger determinant evaluated by Matrix5D; the sign
' comes from comparing _norm with _vertV. All intermediate arrays are instance fields reused on
' every call, so calls on one instance must not overlap. MatrixXD and MatrixException are general
' matrix helpers.
Imports System.Windows.Media.Media3D

Public Class VolumeMath

#Region " Private Variables "

    ''' <summary>
    ''' Triangle vertices for the current call; the Points() overload makes this the caller's own
    ''' array.
    ''' </summary>
    Private _pts() As Point3D
    ''' <summary>
    ''' Vertices projected onto the floor, with the same indexes as _pts.
    ''' </summary>
    Private _oPts() As Point3D
    ''' <summary>
    ''' The four corners of the tetrahedron being measured, read by getLengths.
    ''' </summary>
    Private _vPts() As Point3D
    ''' <summary>
    ''' Six squared edge lengths of that tetrahedron, in the order getLengths writes them.
    ''' </summary>
    Private _d() As Double
    ''' <summary>
    ''' 5×5 Cayley–Menger matrix built from _d.
    ''' </summary>
    Private _m(,) As Double
    Private _zLowest As Double = 0
    ''' <summary>
    ''' Projection direction; its Z must be non-zero because SetOffsetPoints divides by it.
    ''' </summary>
    Private _vertV As New Vector3D(0, 0, 1)
    Private _vol() As Double
    ''' <summary>
    ''' Triangle normal, used only to choose the sign. It stays the zero vector until SetNormal is
    ''' assigned, and while it is zero every volume comes out 0.
    ''' </summary>
    Private _norm As Vector3D

#End Region

#Region " Public Properties "
    Public Property SetZFloor() As Double
        Get
            Return _zLowest
        End Get
        Set(ByVal value As Double)
            _zLowest = value
        End Set
    End Property

    Public Property SetVerticalVector() As Vector3D
        Get
            Return _vertV
        End Get
        Set(ByVal value As Vector3D)
            _vertV = value
        End Set
    End Property

    Public Property SetNormal() As Vector3D
        Get
            Return _norm
        End Get
        Set(ByVal value As Vector3D)
            _norm = value
        End Set
    End Property
#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Stores LowestOffset and VerticalVector in the instance, so they also apply to later calls of
    ''' the shorter overloads.
    ''' </summary>
    Public Function PrismatoidVolume(ByVal Point1 As Point3D, ByVal Point2 As Point3D, ByVal Point3 As Point3D, ByRef VerticalVector As Vector3D, ByRef LowestOffset As Double) As Double
        ReDim _pts(2)
        _pts(0) = Point1
        _pts(1) = Point2
        _pts(2) = Point3
        _zLowest = LowestOffset
        _vertV = VerticalVector
        ReOrderPoints()
        SetOffsetPoints()
        Return CalcVolumes()
    End Function

    Public Function PrismatoidVolume(ByVal Point1 As Point3D, ByVal Point2 As Point3D, ByVal Point3 As Point3D, ByRef VerticalVector As Vector3D) As Double
        ReDim _pts(2)
        _pts(0) = Point1
        _pts(1) = Point2
        _pts(2) = Point3
        _vertV = VerticalVector
        ReOrderPoints()
        SetOffsetPoints()
        Return CalcVolumes()
    End Function

    ''' <summary>
    ''' Uses the floor and direction left by earlier calls, or 0 and (0,0,1) if none were given.
    ''' </summary>
    Public Function PrismatoidVolume(ByVal Point1 As Point3D, ByVal Point2 As Point3D, ByVal Point3 As Point3D) As Double
        ReDim _pts(2)
        _pts(0) = Point1
        _pts(1) = Point2
        _pts(2) = Point3
        ReOrderPoints()
        SetOffsetPoints()
        Return CalcVolumes()
    End Function

    ''' <summary>
    ''' Skips ReOrderPoints. Every point is projected, but only the first three enter the volume, so
    ''' at least three are required.
    ''' </summary>
    Public Function PrismatoidVolume(ByVal Points() As Point3D) As Double
        _pts = Points
        SetOffsetPoints()
        Return CalcVolumes()
    End Function

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Moves each point along _vertV until its Z reaches the floor, with step (floor − Z)/vertV.Z.
    ''' Example: floor 0, vertV (1,0,1) and point (2,3,10) give step −10 and projected point
    ''' (−8,3,0).
    ''' </summary>
    Private Sub SetOffsetPoints()
        ReDim _oPts(_pts.Length - 1)
        Dim x As Integer
        Dim dblOD As Double
        For x = 0 To _pts.Length - 1
            dblOD = (_zLowest - _pts(x).Z) / _vertV.Z
            _oPts(x).X = _pts(x).X + (dblOD * _vertV.X)
            _oPts(x).Y = _pts(x).Y + (dblOD * _vertV.Y)
            _oPts(x).Z = _zLowest
        Next

    End Sub

    ''' <summary>
    ''' For three points, the first pass plus the recheck of the first pair leaves them in ascending
    ''' X; for example, X order 3,1,2 becomes 1,3,2 and then 1,2,3. The last pass swaps neighbours
    ''' with equal X when the first one has the larger Y.
    ''' </summary>
    Private Sub ReOrderPoints()
        Dim x As Integer
        For x = 0 To _pts.Length - 2
            If _pts(x).X > _pts(x + 1).X Then SwitchPoints(x, x + 1)
        Next

        If _pts(0).X > _pts(1).X Then SwitchPoints(0, 1)

        For x = 0 To _pts.Length - 2
            If _pts(x).X = _pts(x + 1).X AndAlso _pts(x).Y > _pts(x + 1).Y Then SwitchPoints(x, x + 1)
        Next
    End Sub

    ''' <summary>
    ''' Returns 0, −1 or 1 from the angle between _norm and _vertV. The dot product is rounded to 12
    ''' decimals, so a normal perpendicular to the vertical gives 0. An Acos below π/2 means the dot
    ''' product is positive: a normal leaning with _vertV, such as (0,0,1) against (0,0,1), gives
    ''' −1, and one leaning against it gives 1.
    ''' </summary>
    Private Function IsVolumeNegative() As Double
        ' get normal
        Dim vA As Vector3D = Point3D.Subtract(_pts(1), _pts(0))
        Dim vB As Vector3D = Point3D.Subtract(_pts(2), _pts(0))
        Vector3D.CrossProduct(vA, vB)
        Dim dblSize As Double = Math.Round(Vector3D.DotProduct(_vertV, _norm), 12)
        If dblSize = 0 Then
            Return 0
        ElseIf Math.Abs(Math.Acos(dblSize / (_norm.Length * _vertV.Length))) < (Math.PI / 2) Then
            Return -1
        Else
            Return 1
        End If

    End Function

    Private Sub SwitchPoints(ByVal IndexFrom As Integer, ByVal IndexTo As Integer)

        ' move index from, to points
        Dim vTmp As Point3D = _pts(IndexFrom)
        _pts(IndexFrom) = _pts(IndexTo)
        _pts(IndexTo) = vTmp
    End Sub

    ''' <summary>
    ''' The tetrahedra (p0,o0,o1,o2), (p0,o1,p1,o2) and (o2,p0,p1,p2) together fill the prism
    ''' between triangle p and its projection o. Their unsigned volumes are summed and multiplied by
    ''' the sign, and a zero sign returns 0 before any volume is computed.
    ''' </summary>
    Private Function CalcVolumes() As Double
        ReDim _vol(2)
        Dim dblSign As Double = IsVolumeNegative()
        If dblSign = 0 Then Return 0
        _vol(0) = TetraVolume(New Point3D() {_pts(0), _oPts(0), _oPts(1), _oPts(2)})
        _vol(1) = TetraVolume(New Point3D() {_pts(0), _oPts(1), _pts(1), _oPts(2)})
        _vol(2) = TetraVolume(New Point3D() {_oPts(2), _pts(0), _pts(1), _pts(2)})
        Return (_vol(0) + _vol(1) + _vol(2)) * dblSign

    End Function

    ''' <summary>
    ''' Uses the Cayley–Menger relation 288·V² = det of the bordered squared-distance matrix.
    ''' Example: corners (0,0,0),(1,0,0),(0,1,0),(0,0,1) give squared edges 1,1,1,2,2,2, determinant
    ''' 8, and √(8/288) = 1/6.
    ''' </summary>
    Private Function TetraVolume(ByRef Points() As Point3D) As Double
        _vPts = Points
        getLengths()
        getMatrix()
        Dim m As New Matrix5D(_m)
        Return Math.Pow(m.Determinant / 288, 0.5)

    End Function

    ''' <summary>
    ''' Writes the squared distances for the pairs 0-1, 0-2, 0-3, 1-2, 2-3 and 1-3; getMatrix
    ''' depends on exactly this order.
    ''' </summary>
    Private Sub getLengths()
        ReDim _d(5)
        ' iterate thru the points
        _d(0) = Point3D.Subtract(_vPts(0), _vPts(1)).LengthSquared
        _d(1) = Point3D.Subtract(_vPts(0), _vPts(2)).LengthSquared
        _d(2) = Point3D.Subtract(_vPts(0), _vPts(3)).LengthSquared
        _d(3) = Point3D.Subtract(_vPts(1), _vPts(2)).LengthSquared
        _d(4) = Point3D.Subtract(_vPts(2), _vPts(3)).LengthSquared
        _d(5) = Point3D.Subtract(_vPts(1), _vPts(3)).LengthSquared
    End Sub

    ''' <summary>
    ''' Row and column 0 form a border of ones with a zero corner. Entry (i+1, j+1) is the squared
    ''' distance between corners i and j, so the matrix is symmetric with a zero diagonal.
    ''' </summary>
    Private Sub getMatrix()
        ReDim _m(4, 4)
        _m(0, 0) = 0
        _m(0, 1) = 1
        _m(0, 2) = 1
        _m(0, 3) = 1
        _m(0, 4) = 1
        _m(1, 0) = 1
        _m(1, 1) = 0
        _m(1, 2) = _d(0)
        _m(1, 3) = _d(1)
        _m(1, 4) = _d(2)
        _m(2, 0) = 1
        _m(2, 1) = _d(0)
        _m(2, 2) = 0
        _m(2, 3) = _d(3)
        _m(2, 4) = _d(5)
        _m(3, 0) = 1
        _m(3, 1) = _d(1)
        _m(3, 2) = _d(3)
        _m(3, 3) = 0
        _m(3, 4) = _d(4)
        _m(4, 0) = 1
        _m(4, 1) = _d(2)
        _m(4, 2) = _d(5)
        _m(4, 3) = _d(4)
        _m(4, 4) = 0

    End Sub

#End Region

#Region " Inner Classes "

    ''' <summary>
    ''' Wraps a square matrix and evaluates its determinant through LU decomposition.
    ''' </summary>
    Public Class Matrix5D
        Private _matrix(,) As Double

        Public Sub New(ByVal Data As Double(,))
            _matrix = Data
        End Sub

        ''' <summary>
        ''' Returns 0 for a null matrix or when the decomposition meets a pivot below 1e-20.
        ''' Otherwise MatrixDeterminant decomposes the matrix again and multiplies the diagonal.
        ''' </summary>
        Public Function Determinant() As Double
            If _matrix Is Nothing Then Return 0
            Dim perm() As Integer = Nothing
            Dim toggle As Integer
            Dim lum(,) As Double = MatrixDecompose(_matrix, perm, toggle)
            If lum Is Nothing Then Return 0
            ExtractLower(lum)
            ExtractUpper(lum)
            Return MatrixDeterminant(_matrix)

        End Function

        Private Shared Sub Main(ByVal args As String())
            Dim m(,) As Double = MatrixCreate(4, 4)
            m(0, 0) = 3
            m(0, 1) = 7
            m(0, 2) = 2
            m(0, 3) = 5
            m(1, 0) = 1
            m(1, 1) = 8
            m(1, 2) = 4
            m(1, 3) = 2
            m(2, 0) = 2
            m(2, 1) = 1
            m(2, 2) = 9
            m(2, 3) = 3
            m(3, 0) = 5
            m(3, 1) = 4
            m(3, 2) = 7
            m(3, 3) = 1

            Dim perm() As Integer = Nothing
            Dim toggle As Integer
            Dim lum(,) As Double = MatrixDecompose(m, perm, toggle)

            Dim lower(,) As Double = ExtractLower(lum)
            Dim upper(,) As Double = ExtractUpper(lum)
            Dim result As Double = MatrixDeterminant(m)
            Console.WriteLine("Determinant of m computed via decomposition = " + result.ToString("F1"))
        End Sub

        Private Shared Function MatrixCreate(ByVal rows As Integer, ByVal cols As Integer) As Double(,)
            Return New Double(rows - 1, cols - 1) {}
        End Function

        ''' <summary>
        ''' Doolittle LU decomposition with partial pivoting, done on a copy. For each column it
        ''' moves the row with the largest absolute entry onto the diagonal, records the swap in
        ''' perm and flips toggle, then stores the multipliers below the diagonal and U on and above
        ''' it. Non-square input throws, and a pivot below 1e-20 returns Nothing.
        ''' </summary>
        Private Shared Function MatrixDecompose(ByVal matrix As Double(,), ByRef perm() As Integer, ByRef toggle As Integer) As Double(,)

            Dim rowCount = matrix.GetLength(0)
            Dim colCount = matrix.GetLength(1)

            ' make sure it's a square matrix
            If rowCount <> colCount Then Throw New Exception("Attempt to MatrixDecompose a non-square mattrix")

            Dim result As Double(,) = MatrixDuplicate(matrix)

            ReDim perm(rowCount - 1)
            For i As Integer = 0 To rowCount - 1
                perm(i) = i
            Next i
            ' toggle is 1 for an even number of row swaps and −1 for an odd number; it becomes the
            ' sign of the determinant.
            toggle = 1 ' even

            For j As Integer = 0 To rowCount - 2
                Dim colMax As Double = Math.Abs(result(j, j))
                Dim piv As Integer = j
                For i As Integer = j + 1 To rowCount - 1
                    If Math.Abs(result(i, j)) > colMax Then
                        colMax = Math.Abs(result(i, j))
                        piv = i
                    End If
                Next i

                If piv <> j Then
                    Dim temp As Double() = New Double(result.GetLength(1) - 1) {}
                    For i As Integer = 0 To result.GetLength(1) - 1
                        temp(i) = result(piv, i)
                    Next

                    For i As Integer = 0 To result.GetLength(1) - 1
                        result(piv, i) = result(j, i)
                    Next

                    For i As Integer = 0 To result.GetLength(1) - 1
                        result(j, i) = temp(i)
                    Next

                    Dim tmp As Integer = perm(piv)
                    perm(piv) = perm(j)
                    perm(j) = tmp
                    toggle = -toggle

                End If

                ' Stops before dividing by a near-zero pivot.
                If Math.Abs(result(j, j)) < 0.00000000000000000001 Then Return Nothing

                For i As Integer = j + 1 To rowCount - 1
                    result(i, j) /= result(j, j)
                    For k As Integer = j + 1 To rowCount - 1
                        result(i, k) -= result(i, j) * result(j, k)
                    Next k
                Next i

            Next j

            Return result

        End Function

        ''' <summary>
        ''' The determinant is toggle × the product of U's diagonal. Example: [[1,2],[3,4]] swaps
        ''' its rows (toggle −1) and leaves U's diagonal as 3 and 2 − (1/3)·4 = 2/3, giving −1·3·2/3
        ''' = −2.
        ''' </summary>
        Private Shared Function MatrixDeterminant(ByVal matrix As Double(,)) As Double
            Dim toggle As Integer
            Dim perm() As Integer = Nothing
            Dim lum(,) As Double = MatrixDecompose(matrix, perm, toggle)
            ' Unlike Matrix5D.Determinant, a singular matrix throws here.
            If lum Is Nothing Then Throw New Exception("Unable to compute MatrixDeterminant")
            Dim result As Double = toggle

            For i As Integer = 0 To lum.GetLength(0) - 1
                result *= lum(i, i)
            Next i

            Return result
        End Function

        Private Shared Function MatrixDuplicate(ByVal matrix As Double(,)) As Double(,)
            Dim result(,) As Double = MatrixCreate(matrix.GetLength(0), matrix.GetLength(1))
            For i As Integer = 0 To matrix.GetLength(0) - 1
                For j As Integer = 0 To matrix.GetLength(1) - 1
                    result(i, j) = matrix(i, j)
                Next j
            Next i
            Return result
        End Function


        ''' <summary>
        ''' Builds L from the combined result: ones on the diagonal, the multipliers below it and
        ''' zeros above.
        ''' </summary>
        Private Shared Function ExtractLower(ByVal matrix As Double(,)) As Double(,)
            Dim rows As Integer = matrix.GetLength(0)
            Dim cols As Integer = matrix.GetLength(1)
            Dim result(,) As Double = MatrixCreate(rows, cols)

            For i As Integer = 0 To rows - 1
                For j As Integer = 0 To cols - 1
                    If i = j Then
                        result(i, j) = 1
                    ElseIf i > j Then
                        result(i, j) = matrix(i, j)
                    End If
                Next j
            Next i

            Return result
        End Function


        ''' <summary>
        ''' Builds U: the entries on and above the diagonal, with zeros below.
        ''' </summary>
        Private Shared Function ExtractUpper(ByVal matrix As Double(,)) As Double(,)
            Dim rows As Integer = matrix.GetLength(0)
            Dim cols As Integer = matrix.GetLength(1)
            Dim result(,) As Double = MatrixCreate(rows, cols)

            For i As Integer = 0 To rows - 1
                For j As Integer = 0 To cols - 1
                    If i <= j Then result(i, j) = matrix(i, j)
                Next j
            Next i
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Shared helpers on plain Double(,) arrays; the private constructor prevents creating
    ''' instances.
    ''' </summary>
    Public Class MatrixXD

#Region " Constructor "
        Private Sub New()

        End Sub
#End Region


        'Matrix Multiplication
        Public Shared Function Multiply(ByVal matrix1 As Double(,), ByVal matrix2 As Double(,)) As Double(,)

            ' matrix1's column count must equal matrix2's row count. The X×J result relies on
            ' ReDim filling it with zeros before the += sums.
            Dim Result(,) As Double
            Dim X As Integer = matrix1.GetLength(0)
            Dim Y As Integer = matrix1.GetLength(1)
            Dim I As Integer = matrix2.GetLength(0)
            Dim J As Integer = matrix2.GetLength(1)

            If Y = I Then

                ReDim Result(X - 1, J - 1)

                ' [X]x[J]<-[X]x[Y]*[I]x[J]
                For i1 As Integer = 0 To X - 1
                    For j1 As Integer = 0 To J - 1
                        For k As Integer = 0 To I - 1
                            Result(i1, j1) += matrix1(i1, k) * matrix2(k, j1)
                        Next
                    Next
                Next

                Return Result

            Else
                Throw New MatrixException("Matrices are not supported for multiplication")
            End If

        End Function

        Public Shared Function ScalarMultiply(ByVal scalar As Double, ByVal matrix As Double(,)) As Double(,)

            Dim Result(,) As Double
            Dim X As Integer = matrix.GetLength(0)
            Dim Y As Integer = matrix.GetLength(1)

            ReDim Result(X - 1, Y - 1)

            For i As Integer = 0 To X - 1
                For j As Integer = 0 To Y - 1
                    Result(i, j) = scalar * matrix(i, j)
                Next
            Next

            Return Result


        End Function

        ''' <summary>
        ''' Element-wise sum; the shapes must match exactly, or MatrixException is thrown.
        ''' </summary>
        Public Shared Function Add(ByVal matrix1 As Double(,), ByVal matrix2 As Double(,)) As Double(,)

            Dim Result(,) As Double
            Dim X1 As Integer = matrix1.GetLength(0)
            Dim Y1 As Integer = matrix1.GetLength(1)
            Dim X2 As Integer = matrix2.GetLength(0)
            Dim Y2 As Integer = matrix2.GetLength(1)

            If Y1 = Y2 AndAlso X1 = X2 Then

                ReDim Result(X1 - 1, Y1 - 1)

                For i1 As Integer = 0 To X1 - 1
                    For j1 As Integer = 0 To Y1 - 1
                        Result(i1, j1) = matrix1(i1, j1) + matrix2(i1, j1)
                    Next
                Next

                Return Result

            Else
                Throw New MatrixException("Matrices are not supported for Addition")
            End If

        End Function


        ''' <summary>
        ''' Element-wise difference, with the same shape rule as Add.
        ''' </summary>
        Public Shared Function Substract(ByVal matrix1 As Double(,), ByVal matrix2 As Double(,)) As Double(,)

            Dim Result(,) As Double
            Dim X1 As Integer = matrix1.GetLength(0)
            Dim Y1 As Integer = matrix1.GetLength(1)
            Dim X2 As Integer = matrix2.GetLength(0)
            Dim Y2 As Integer = matrix2.GetLength(1)

            If Y1 = Y2 AndAlso X1 = X2 Then

                ReDim Result(X1 - 1, Y1 - 1)

                For i1 As Integer = 0 To X1 - 1
                    For j1 As Integer = 0 To Y1 - 1
                        Result(i1, j1) = matrix1(i1, j1) - matrix2(i1, j1)
                    Next
                Next

                Return Result

            Else
                Throw New MatrixException("Matrices are not supported for Substraction")
            End If


        End Function

        ''' <summary>
        ''' Laplace expansion along row 0. For each column i it copies the minor without row 0 and
        ''' column i into partial and adds (−1)^i·matrix(0,i)·det(minor), recursing down to the 2×2
        ''' formula. The cost grows factorially with size; an empty matrix gives 0, and a non-square
        ''' one throws.
        ''' </summary>
        Public Shared Function Determinant(ByVal matrix As Double(,)) As Double

            Dim Result As Double = 0
            Dim X As Integer = matrix.GetLength(0)
            Dim Y As Integer = matrix.GetLength(1)


            If X = Y Then
                ' for that matrix has determinant
                Dim N As Integer = matrix.GetLength(0)
                If N > 2 Then

                    Dim [partial](,) As Double

                    ReDim [partial](N - 2, N - 2)

                    For i As Integer = 0 To N - 1

                        Dim II As Integer = 0
                        For I2 As Integer = 1 To N - 1
                            Dim JJ As Integer = 0
                            For J As Integer = 0 To N - 1
                                If J <> i Then
                                    [partial](II, JJ) = matrix(I2, J)
                                    JJ += 1
                                End If
                            Next J
                            II += 1
                        Next I2

                        Result += Math.Pow(-1, i) * matrix(0, i) * Determinant([partial])

                    Next i

                    Return Result

                ElseIf N = 2 Then

                    Result = matrix(0, 0) * matrix(1, 1) - matrix(0, 1) * matrix(1, 0)
                    Return Result


                ElseIf N = 1 Then

                    Return matrix(0, 0)

                Else
                    Return 0
                End If

            Else
                Throw New MatrixException("This Matrix doesn't has Determinant")
            End If


        End Function

        ''' <summary>
        ''' Works in place, and j starts at i so each off-diagonal pair is swapped only once.
        ''' Non-square input throws.
        ''' </summary>
        Public Shared Sub Transpose(ByVal matrix As Double(,))

            If matrix.GetLength(0) = matrix.GetLength(1) Then

                Dim tmp As Double

                Dim X As Integer = matrix.GetLength(0)

                For i As Integer = 0 To X - 1
                    For j As Integer = i To X - 1
                        tmp = matrix(i, j)
                        matrix(i, j) = matrix(j, i)
                        matrix(j, i) = tmp
                    Next
                Next i

            Else
                Throw New MatrixException("This Matrix can't be transpose")
            End If


        End Sub

        ''' <summary>
        ''' Adjugate method: Result(j,i) holds the cofactor of (i,j), already transposed, and the
        ''' row-0 cofactors are summed into tmpResult as the determinant. Example: [[1,2],[3,4]]
        ''' gives cofactors 4, −3, −2 and 1, determinant −2 and inverse [[−2,1],[1.5,−0.5]]. A zero
        ''' determinant, a 0×0 matrix or a non-square matrix throws.
        ''' </summary>
        Public Shared Function Inverse(ByVal matrix As Double(,)) As Double(,)

            If matrix.GetLength(0) = matrix.GetLength(1) Then

                Dim X As Integer = matrix.GetLength(0)
                If X > 1 Then

                    Dim Result(,) As Double
                    ReDim Result(X - 1, X - 1)
                    Dim tmpResult As Double = 0

                    Dim [partial](,) As Double
                    ReDim [partial](X - 2, X - 2)

                    For i As Integer = 0 To X - 1
                        For j As Integer = 0 To X - 1

                            Dim II As Integer = 0
                            For I2 As Integer = 0 To X - 1
                                Dim JJ As Integer = 0
                                For J2 As Integer = 0 To X - 1
                                    If I2 <> i AndAlso J2 <> j Then
                                        [partial](II, JJ) = matrix(I2, J2)
                                        JJ += 1
                                    End If
                                Next J2
                                If I2 <> i Then II += 1
                            Next I2


                            Result(j, i) = Math.Pow(-1, i + j) * Determinant([partial])

                            If i = 0 Then
                                tmpResult += matrix(i, j) * Result(j, i)
                            End If

                        Next j

                    Next i

                    If tmpResult <> 0 Then
                        Return ScalarMultiply(1 / tmpResult, Result)
                    Else
                        Throw New MatrixException("This matrix Determiant is 0. no inverse matrix")
                    End If

                ElseIf X = 1 Then
                    ' The 1×1 inverse is the reciprocal of its single entry.
                    Dim single1(0, 0) As Double
                    single1(0, 0) = 1 / matrix(0, 0)
                    Return single1
                Else
                    Throw New MatrixException("This is a Null matrix")
                End If
            Else
                Throw New MatrixException("This Matrix can't be inverse")
            End If

        End Function

    End Class

    ''' <summary>
    ''' The message is kept in errorMsg while the base Exception is built without it, so callers
    ''' read the text through GetErrorMessage rather than Message.
    ''' </summary>
    Public Class MatrixException
        Inherits Exception
        Private errorMsg As String

        Public Sub New()
            MyBase.New()
            errorMsg = "Input matrix is wrong"
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New()
            errorMsg = message
        End Sub
        Public Function GetErrorMessage() As String
            Return errorMsg
        End Function
    End Class
#End Region

End Class
