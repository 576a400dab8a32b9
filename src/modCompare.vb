' Supplies equality comparers and sort comparers for point arrays, char arrays, numbered strings,
' number-keyed tuples, point-keyed tuples and Point3Ds values. The equality comparers pair Equals
' with GetHashCode so they can key dictionaries and hash sets, while the IComparer classes order
' items for sorted lists and sorts. Point comparers order by X, then Y, then Z. The string
' comparers cut fixed-width fields with the 1-based Mid and convert them with CDbl, CLng or
' implicit conversion, so every compared string must hold numeric text at those positions. Any
' width or size property must be set before the first Compare call.
Option Compare Text
Imports System.Collections.Generic
Imports System.Windows.Media.Media3D

Module modCompare

#Region "Compare objects for equality"
#Region "Point3DArrayEqualityComparer: Compares two point arrays to see if they are equal."
    Public Class Point3DArrayEqualityComparer
        Implements IEqualityComparer(Of Point3D())

        ''' <summary>
        ''' Arrays are equal only when they have the same length and every position holds equal
        ''' points, in order; two empty arrays count as equal.
        ''' </summary>
        Public Function Equals1(ByVal b1() As System.Windows.Media.Media3D.Point3D, ByVal b2() As System.Windows.Media.Media3D.Point3D) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of System.Windows.Media.Media3D.Point3D()).Equals
            If b1.Length <> b2.Length Then
                Return False
            Else
                For i = 0 To b1.Length - 1
                    If b1(i) <> b2(i) Then
                        Return False
                    End If
                Next
            End If
            Return True
        End Function

        Public Function GetHashCode1(ByVal bx() As System.Windows.Media.Media3D.Point3D) As Integer Implements System.Collections.Generic.IEqualityComparer(Of System.Windows.Media.Media3D.Point3D()).GetHashCode
            ' The hash starts from the length and folds in each point's hash in order, so equal
            ' arrays always hash alike. For a single point with hash H it is (1 << 5) Xor H, which
            ' is 32 Xor H.
            Dim h As Integer = bx.Length
            For Each p As Point3D In bx
                ' Shifting left by 5 makes position matter, so [a, b] and [b, a] usually hash
                ' differently; high bits shifted out are dropped, not overflowed.
                h = (h << 5) Xor p.GetHashCode()
            Next
            Return h
        End Function
    End Class
#End Region

#Region "CharArrayEqualityComparer Compares two char arrays to see if they are equal."
    Public Class CharArrayEqualityComparer
        Implements IEqualityComparer(Of Char())

        ''' <summary>
        ''' Same test as Equals1, done on characters: length first, then position by position.
        ''' </summary>
        Public Function Equals2(ByVal b1() As Char, ByVal b2() As Char) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of Char()).Equals
            If b1.Length <> b2.Length Then
                Return False
            Else
                For i = 0 To b1.Length - 1
                    If b1(i) <> b2(i) Then
                        Return False
                    End If
                Next
            End If
            Return True
        End Function

        Public Function GetHashCode1(ByVal bx() As Char) As Integer Implements System.Collections.Generic.IEqualityComparer(Of Char()).GetHashCode
            ' Equal arrays always have equal lengths, so hashing by length alone stays consistent
            ' with Equals2.
            Return bx.Length
        End Function
    End Class
#End Region
#End Region

#Region "SORTERS"
#Region "Point3DComparer: Sorters for Sorted List"
    Public Class Point3DComparer
        'used to provide custom sorting for the vertexes, so it sorts relevatn to our Z > Y > X format
        Implements IComparer
        ''' <summary>
        ''' Order is X first, then Y, then Z. For (1,5,0) against (1,2,9) X ties and Y gives 5 &gt;
        ''' 2, so the result is 1. A value that is not a boxed Point3D fails the DirectCast.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim o1 As Point3D = DirectCast(x, Point3D)
            Dim o2 As Point3D = DirectCast(y, Point3D)
            If (o1.X = o2.X) AndAlso (o1.Y = o2.Y) AndAlso (o1.Z = o2.Z) Then
                Return 0
            Else
                If o1.X > o2.X Then
                    Return 1
                ElseIf o1.X < o2.X Then
                    Return -1
                Else
                    If o1.Y > o2.Y Then
                        Return 1
                    ElseIf o1.Y < o2.Y Then
                        Return -1
                    Else
                        If o1.Z > o2.Z Then
                            Return 1
                        ElseIf o1.Z < o2.Z Then
                            Return -1
                        End If
                    End If
                End If
            End If
            ' Reached when a coordinate is NaN, since every comparison on it is false; such points
            ' count as equal unless a later axis differs.
            Return 0
        End Function
    End Class
#End Region

#Region "Custom Sorters for 3D BSP Tree Algorithm"
#Region "Tuple Comparers: sorters for sorted list"
    Public Class TupleComparer
        Implements IComparer
        ''' <summary>
        ''' Only Item1 decides the order; Item2 is ignored, so two tuples with the same Single key
        ''' compare as 0 and a sorted list treats them as one key.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim o1 As Tuple(Of Single, Integer) = DirectCast(x, Tuple(Of Single, Integer))
            Dim o2 As Tuple(Of Single, Integer) = DirectCast(y, Tuple(Of Single, Integer))
            If (o1.Item1 = o2.Item1) Then
                Return 0
            Else
                If o1.Item1 > o2.Item1 Then
                    Return 1
                Else
                    Return -1
                End If
            End If
           

        End Function

    End Class


    Public Class TupleListComparer
        Implements IComparer(Of Tuple(Of Single, Integer))
        Public Function Compare(ByVal x As Tuple(Of Single, Integer), ByVal y As Tuple(Of Single, Integer)) As Integer Implements System.Collections.Generic.IComparer(Of System.Tuple(Of Single, Integer)).Compare

            If (x.Item1 = y.Item1) Then
                Return 0
            Else
                If x.Item1 > y.Item1 Then
                    Return 1
                Else
                    Return -1
                End If
            End If

        End Function

    End Class
    Public Class TupleListDoubleComparer
        Implements IComparer(Of Tuple(Of Double, Integer))
        ''' <summary>
        ''' Generic form of the same Item1-only order, for Double keys.
        ''' </summary>
        Public Function Compare(ByVal x As Tuple(Of Double, Integer), ByVal y As Tuple(Of Double, Integer)) As Integer Implements System.Collections.Generic.IComparer(Of System.Tuple(Of Double, Integer)).Compare

            If (x.Item1 = y.Item1) Then
                Return 0
            Else
                If x.Item1 > y.Item1 Then
                    Return 1
                Else
                    Return -1
                End If
            End If

        End Function

    End Class

    Public Class TupleDoubleComparer
        Implements IComparer
        ''' <summary>
        ''' Same result as TupleListDoubleComparer for ordinary numbers, but a NaN key gives 0 here
        ''' because both ordered tests fail, where the others give -1.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim o1 As Tuple(Of Double, Integer) = DirectCast(x, Tuple(Of Double, Integer))
            Dim o2 As Tuple(Of Double, Integer) = DirectCast(y, Tuple(Of Double, Integer))
            If o1.Item1 > o2.Item1 Then
                Return 1
            ElseIf o1.Item1 < o2.Item1 Then
                Return -1
            Else
                Return 0
            End If

        End Function

    End Class
#End Region


    Public Class StringComparer
        Implements IComparer

        Private _SearchLength As Integer
        Private _SearchGroupSize() As Integer                            'Defines the structure of the string
        Private _StartPoint() As Integer                                 'Stores the start point of the search group
        Public Property SearchGroupSize() As Integer()
            Get
                Return _SearchGroupSize
            End Get
            Set(ByVal value() As Integer)

                ' Starts at 1 because Mid counts characters from 1.
                Dim StartPoint As Integer = 1

                ' The start table is built only here, so SearchGroupSize must be set before any
                ' Compare call.
                ReDim _StartPoint(value.Length - 1)
                ReDim _SearchGroupSize(value.Length - 1)

                For i = 0 To value.Length - 1
                    _StartPoint(i) = StartPoint
                    StartPoint += value(i)
                Next
                ' With sizes {3,4} the starts are 1 and 4, and _SearchLength ends at 8, the
                ' running start after the last group.
                _SearchLength = StartPoint

                _SearchGroupSize = value
            End Set
        End Property

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

            ' Quick test: when the leading _SearchLength characters match as text, under Option
            ' Compare Text, the strings count as equal without any numeric parsing.
            If Mid(x.ToString, 1, _SearchLength) = Mid(y.ToString, 1, _SearchLength) Then
                Return 0
            Else
                ' Each group is parsed as a number and the first group that differs decides. With
                ' sizes {3,4}, "0120005" against "0090010" gives 12 > 9 in the first group, so the
                ' result is 1. A non-numeric group makes CDbl throw.
                For i = 0 To SearchGroupSize.Length - 1
                    If CDbl(Mid(x.ToString, _StartPoint(i), _SearchGroupSize(i))) > CDbl(Mid(y.ToString, _StartPoint(i), _SearchGroupSize(i))) Then
                        Return 1
                    ElseIf CDbl(Mid(x.ToString, _StartPoint(i), _SearchGroupSize(i))) < CDbl(Mid(y.ToString, _StartPoint(i), _SearchGroupSize(i))) Then
                        Return -1
                    End If
                Next
                Return 0
            End If


        End Function
    End Class

    Public Class StringFieldComparer
        Implements IComparer

        Private _FStart As Integer
        Private _FEnd As Integer

        Public Property FieldStart As Integer
            Get
                Return _FStart
            End Get
            Set(value As Integer)
                _FStart = value
            End Set
        End Property
        Public Property FieldEnd As Integer
            Get
                Return _FEnd
            End Get
            Set(value As Integer)
                _FEnd = value
            End Set
        End Property


        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

            ' The field covers FieldEnd - FieldStart characters from FieldStart, so FieldEnd is
            ' exclusive. With start 3 and end 7, characters 3 to 6 are read.
            If CDbl(Mid(x, _FStart, _FEnd - _FStart)) > CDbl(Mid(y, _FStart, _FEnd - _FStart)) Then
                Return 1
            ElseIf CDbl(Mid(x, _FStart, _FEnd - _FStart)) < CDbl(Mid(y, _FStart, _FEnd - _FStart)) Then
                Return -1
            Else
                Return 0
            End If

        End Function
    End Class

    Public Class StringGroupComparer
        Implements IComparer
        '#1234 repeating item. Find first transition point
        Private _GroupSize As Integer

        Public Property GroupSize As Integer
            Get
                Return _GroupSize
            End Get
            Set(ByVal value As Integer)
                _GroupSize = value
            End Set
        End Property

        ''' <summary>
        ''' GroupSize must be set to a positive value first; at its default of 0, Mid returns empty
        ''' text and CDbl fails.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            If x.ToString = y.ToString Then
                Return 0
            Else
                ' Longer strings sort before shorter ones, whatever their digits.
                If x.ToString.Length > y.ToString.Length Then
                    Return -1
                ElseIf x.ToString.Length < y.ToString.Length Then
                    Return 1
                Else
                    ' Equal-length strings are compared one block of GroupSize characters at a
                    ' time. With size 4, "00120005" against "00120007" ties on 12 and then gives 5
                    ' < 7, so the result is -1. A short last block is read as whatever characters
                    ' remain.
                    For i = 0 To x.ToString.Length - 1 Step _GroupSize
                        If CDbl(Mid(x.ToString, i + 1, _GroupSize)) > CDbl(Mid(y.ToString, i + 1, _GroupSize)) Then
                            Return 1
                        ElseIf CDbl(Mid(x.ToString, i + 1, _GroupSize)) < CDbl(Mid(y.ToString, i + 1, _GroupSize)) Then
                            Return -1
                        End If
                    Next
                    Return 0
                End If
            End If

        End Function
    End Class

#Region "Tuple3DList Comparer"
    Public Class PointTuple2Comparer
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' Orders by the point in Item1 with the same X, Y, Z rule as Point3DComparer; the
            ' Integer item is ignored, so tuples with equal points compare as 0.
            Dim o1 As Point3D = CType(x, Tuple(Of Point3D, Integer)).Item1
            Dim o2 As Point3D = CType(y, Tuple(Of Point3D, Integer)).Item1

            If (o1.X = o2.X) AndAlso (o1.Y = o2.Y) AndAlso (o1.Z = o2.Z) Then
                Return 0
            Else
                If o1.X > o2.X Then
                    Return 1
                ElseIf o1.X < o2.X Then
                    Return -1
                Else
                    If o1.Y > o2.Y Then
                        Return 1
                    ElseIf o1.Y < o2.Y Then
                        Return -1
                    Else
                        If o1.Z > o2.Z Then
                            Return 1
                        ElseIf o1.Z < o2.Z Then
                            Return -1
                        End If
                    End If
                End If
            End If
            Return 0
        End Function

    End Class

    Public Class PointTuple5Comparer
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim o1 As Point3D = CType(x, Tuple(Of Point3D, Point3D, Integer, Integer, Integer)).Item1
            Dim o2 As Point3D = CType(y, Tuple(Of Point3D, Point3D, Integer, Integer, Integer)).Item1


            ' Orders by Item1 on X, Y, Z; only when all three tie does Item2 decide the order, on
            ' the same axes. The three Integer items never affect the result.
            If o1.X > o2.X Then
                Return 1
            ElseIf o1.X < o2.X Then
                Return -1
            Else
                If o1.Y > o2.Y Then
                    Return 1
                ElseIf o1.Y < o2.Y Then
                    Return -1
                Else
                    If o1.Z > o2.Z Then
                        Return 1
                    ElseIf o1.Z < o2.Z Then
                        Return -1
                    Else
                        ' Item2 is read only when the first points fully tie, so most comparisons
                        ' cast each tuple once.
                        Dim o1b As Point3D = CType(x, Tuple(Of Point3D, Point3D, Integer, Integer, Integer)).Item2
                        Dim o2b As Point3D = CType(y, Tuple(Of Point3D, Point3D, Integer, Integer, Integer)).Item2


                        If o1b.X > o2b.X Then
                            Return 1
                        ElseIf o1b.X < o2b.X Then
                            Return -1
                        Else
                            If o1b.Y > o2b.Y Then
                                Return 1
                            ElseIf o1b.Y < o2b.Y Then
                                Return -1
                            Else
                                If o1b.Z > o2b.Z Then
                                    Return 1
                                ElseIf o1b.Z < o2b.Z Then
                                    Return -1
                                End If
                            End If

                        End If

                    End If
                End If
            End If
            Return 0
        End Function

    End Class
#End Region

    Public Class EdgeComparer
        'Compares the point index of an atom's vertexes (in FXXXXXXXXXXFYYYYYYYYYY format) to sort in ascending order
        Implements IComparer
        Private _StringLength() As Integer

        Public Property SearchStringLength() As Integer()
            Get
                Return _StringLength
            End Get
            Set(ByVal value() As Integer)
                _StringLength = value
            End Set
        End Property
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' Each string holds two fixed-width integer fields, sized by SearchStringLength(0) and
            ' (1). That property must be set first, and the text is converted implicitly to
            ' Integer.
            Dim F1 As Integer = Mid(x.ToString, 1, _StringLength(0))                                       'F1 = start face.
            Dim F2 As Integer = Mid(x.ToString, _StringLength(0) + 1, _StringLength(1))                    'F2 = end face
            Dim F3 As Integer = Mid(y.ToString, 1, _StringLength(0))                                       'F3 = start face of atom being compared
            Dim F4 As Integer = Mid(y.ToString, _StringLength(0) + 1, _StringLength(1))                    'F4 = end face of atom being compared

            ' When x ends on the face that y starts on, the result is 0 if x's start is below y's
            ' end, else -1. With widths {3,3}, x "005009" and y "009002" give F2 = F3 = 9 and 5 <
            ' 2 is false, so -1.
            If F2 = F3 Then
                If F1 < F4 Then
                    Return 0
                Else
                    Return -1
                End If
            Else
                ' Otherwise the difference of the start fields is returned: x "002007" against y
                ' "004001" gives 2 - 4 = -2.
                Return F1 - F3
            End If

            'values returned correspond to how far part the numerical values are. Also can be used to check if something is an edge.

        End Function

    End Class

    Public Class DictStringComparer                             'OBSOELTE
        Implements System.Collections.Generic.IEqualityComparer(Of String)

        ''' <summary>
        ''' Strings of different length are never equal here, so "12" and "012" differ even though
        ''' they hold the same number.
        ''' </summary>
        Public Function DictStringEquals(ByVal x As String, ByVal y As String) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of String).Equals
            'to use: (IEqualityComparer) (key value, value)    

            If x.Length <> y.Length Then 'if length is not same then the 2 strings are not identical 
                Return False
            Else
                ' Strings longer than 28 characters are parsed whole as Decimal and compared by
                ' value.
                If x.Length > 28 Then       'is vertex, handle separately
                    If CDec(x) = CDec(y) Then
                        Return True
                    Else
                        Return False        'not the same
                    End If
                Else
                    ' Shorter strings are compared as two Long values, the first 18 and the last
                    ' 18 characters. These overlap when the length is under 36, and both take the
                    ' whole string when it has 18 characters or fewer.
                    If CLng(Right(x, 18)) = CLng(Right(y, 18)) AndAlso CLng(Left(x, 18)) = CLng(Left(y, 18)) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If

        End Function

        Public Function DictStringGetHashCode(ByVal obj As String) As Integer Implements System.Collections.Generic.IEqualityComparer(Of String).GetHashCode
            Return obj.GetHashCode()
        End Function

    End Class

    Public Class DictPoint3DSComparer
        Implements System.Collections.Generic.IEqualityComparer(Of modMeshClasses.Point3Ds)
        Function Equals1(a As modMeshClasses.Point3Ds, b As modMeshClasses.Point3Ds) As Boolean Implements IEqualityComparer(Of modMeshClasses.Point3Ds).Equals
            If a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z Then
                Return True
            Else
                Return False
            End If

        End Function

        Function GetHashCode1(obj As modMeshClasses.Point3Ds) As Integer Implements IEqualityComparer(Of modMeshClasses.Point3Ds).GetHashCode
            ' Only X feeds the hash: its bytes are read back as an Integer from the first four.
            ' Points that differ only in Y or Z therefore share a hash, which stays consistent
            ' with Equals1, since that needs X to match.
            Return (BitConverter.ToInt32(BitConverter.GetBytes(obj.X), 0))
        End Function
    End Class

#End Region
#End Region

End Module
