''' <summary>
''' Sorts Integer arrays, and for three-element arrays also Double and Single, by replacing or
''' rearranging them through ByRef parameters. TriSort orders exactly three values with a fixed
''' comparison tree, with one overload each for Integer, Double and Single. QuickSort sorts an
''' Integer range with a first-element pivot: Sort calls Partition and then recurses on each side of
''' the split index.
''' </summary>
Public Class TriSort
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Only indexes 0 to 2 are read, so a shorter array throws, and extra elements are dropped when
    ''' Array is reassigned to the new three-element array.
    ''' </summary>
    Public Sub Sort(ByRef Array() As Integer)
        Dim Sorted(2) As Integer
        ' {5,3,4} fails this test, passes the next one and becomes {3,4,5}; {2,2,1} reaches the
        ' last branch and becomes {1,2,2}.
        If Array(0) <= Array(1) AndAlso Array(0) <= Array(2) Then
            Sorted(0) = Array(0)
            If Array(1) < Array(2) Then
                Sorted(1) = Array(1)
                Sorted(2) = Array(2)
            Else
                Sorted(1) = Array(2)
                Sorted(2) = Array(1)
            End If
        ElseIf Array(1) < Array(0) AndAlso Array(1) < Array(2) Then
            Sorted(0) = Array(1)
            If Array(0) < Array(2) Then
                Sorted(1) = Array(0)
                Sorted(2) = Array(2)
            Else
                Sorted(1) = Array(2)
                Sorted(2) = Array(0)
            End If
        Else
            ' Reached when index 2 is smallest or tied with index 1 as smallest, for example
            ' {3,2,2} gives {2,2,3}.
            Sorted(0) = Array(2)
            If Array(0) < Array(1) Then
                Sorted(1) = Array(0)
                Sorted(2) = Array(1)
            Else
                Sorted(1) = Array(1)
                Sorted(2) = Array(0)
            End If
        End If

        'now assign back to original array:
        Array = Sorted
    End Sub

    ''' <summary>
    ''' Same comparison tree as the Integer overload, for Double values.
    ''' </summary>
    Public Sub Sort(ByRef Array() As Double)
        Dim Sorted(2) As Double
        If Array(0) <= Array(1) AndAlso Array(0) <= Array(2) Then
            Sorted(0) = Array(0)
            If Array(1) < Array(2) Then
                Sorted(1) = Array(1)
                Sorted(2) = Array(2)
            Else
                Sorted(1) = Array(2)
                Sorted(2) = Array(1)
            End If
        ElseIf Array(1) < Array(0) AndAlso Array(1) < Array(2) Then
            Sorted(0) = Array(1)
            If Array(0) < Array(2) Then
                Sorted(1) = Array(0)
                Sorted(2) = Array(2)
            Else
                Sorted(1) = Array(2)
                Sorted(2) = Array(0)
            End If
        Else
            Sorted(0) = Array(2)
            If Array(0) < Array(1) Then
                Sorted(1) = Array(0)
                Sorted(2) = Array(1)
            Else
                Sorted(1) = Array(1)
                Sorted(2) = Array(0)
            End If
        End If

        'now assign back to original array:
        Array = Sorted
    End Sub

    ''' <summary>
    ''' Same comparison tree, for Single values.
    ''' </summary>
    Public Sub Sort(ByRef Array() As Single)
        Dim Sorted(2) As Single
        If Array(0) <= Array(1) AndAlso Array(0) <= Array(2) Then
            Sorted(0) = Array(0)
            If Array(1) < Array(2) Then
                Sorted(1) = Array(1)
                Sorted(2) = Array(2)
            Else
                Sorted(1) = Array(2)
                Sorted(2) = Array(1)
            End If
        ElseIf Array(1) < Array(0) AndAlso Array(1) < Array(2) Then
            Sorted(0) = Array(1)
            If Array(0) < Array(2) Then
                Sorted(1) = Array(0)
                Sorted(2) = Array(2)
            Else
                Sorted(1) = Array(2)
                Sorted(2) = Array(0)
            End If
        Else
            Sorted(0) = Array(2)
            If Array(0) < Array(1) Then
                Sorted(1) = Array(0)
                Sorted(2) = Array(1)
            Else
                Sorted(1) = Array(1)
                Sorted(2) = Array(0)
            End If
        End If

        'now assign back to original array:
        Array = Sorted
    End Sub

End Class



Public Class QuickSort
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Sorts a(i..j) inclusive; after Partition, no value in a(i..q) is greater than any value in
    ''' a(q+1..j), and each side is smaller than the range, so recursion ends at one-element ranges.
    ''' </summary>
    Private Function Sort(ByRef a() As Integer, ByRef i As Integer, ByRef j As Integer) As Integer()
        If i < j Then
            Dim q As Integer = Partition(a, i, j)
            a = Sort(a, i, q)
            a = Sort(a, q + 1, j)
        End If
        Return a
    End Function
    Private Function Partition(ByRef a() As Integer, ByRef p As Integer, ByRef r As Integer) As Integer
        Dim x As Integer
        Dim i As Integer
        Dim j As Integer
        ' The pivot is the first element, and each scan starts one step outside the range because
        ' its loop steps before comparing.
        x = a(p)
        i = p - 1
        j = r + 1

        While True
            j = j - 1
            While a(j) > x
                j = j - 1
            End While
            i = i + 1
            While a(i) < x
                i = i + 1
            End While
            ' For {3,1,2} with p=0 and r=2, the first pass swaps indexes 0 and 2 to give {2,1,3},
            ' and the next pass ends with i=2 and j=1, so 1 is returned.
            If i < j Then
                Dim t As Integer
                t = a(i)
                a(i) = a(j)
                a(j) = t
            Else
                Exit While
            End If
        End While
        Partition = j
        Return Partition
    End Function
End Class
