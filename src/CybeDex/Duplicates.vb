' Removes duplicates from a Vector3D or Integer array by sorting it and keeping the first item of
' each run of equal items. Vectors are turned into their ToString text, sorted and compared as
' strings, then parsed back, so they come out in text order rather than numeric order. Integers
' are sorted as numbers. A constructor loads the data, and RemoveDuplicates or
' RemoveIntegerDuplicates then does the work and returns the new array.
Option Compare Text

Imports InStep
Imports InStep.Decimate
Imports System.Windows.Media.Media3D

Namespace Global.CybeDex
Public Class Duplicates

    Private _array() As Vector3D
    Private _intArray() As Integer
    Private _strArray() As String
    Private _intlComma As Boolean

    ''' <summary>
    ''' IntlForm marks text written with a comma as the decimal separator and a semicolon between
    ''' components, which RemoveDup rewrites before parsing.
    ''' </summary>
    Public Sub New(ByRef array() As Vector3D, ByVal IntlForm As Boolean)
        ' RemoveDup reads the strings built here.
        ToStringArray(array)
        _intlComma = IntlForm
    End Sub

    Public Sub New(ByRef array() As Integer)
        _intArray = array
    End Sub

    ''' <summary>
    ''' The list is copied into a new array, so later changes to the list do not reach the stored
    ''' values.
    ''' </summary>
    Public Sub New(ByRef array As List(Of Integer))
        ReDim _intArray(array.Count - 1)
        For i As Integer = 0 To array.Count - 1
            _intArray(i) = array(i)
        Next
    End Sub

    Public Function RemoveDuplicates() As Vector3D()
        RemoveDup()
        Return _array
    End Function
    Public Function RemoveIntegerDuplicates() As Integer()
        RemoveIntDup()
        Return _intArray
    End Function
    ''' <summary>
    ''' The caller's array is replaced with the deduplicated one, and the comma handling still
    ''' follows the flag given to the constructor.
    ''' </summary>
    Public Sub RemoveDuplicates(ByRef Array() As Vector3D)
        _array = Array
        ToStringArray(Array)
        RemoveDup()
        Array = _array
    End Sub

    Private Sub RemoveDup()
        ' An empty array makes _temp zero-length, and it is returned as is.
        Dim _temp(_strArray.Length - 1) As Vector3D
        Dim i As Integer
        Dim j As Integer
        Dim checkString As String

        If _strArray.Length = 0 Then
            _array = _temp
            Return
        End If

        'Sort Array
        Array.Sort(_strArray)

        ' The rewrite comes after the sort, but identical strings stay identical, so duplicates
        ' are still next to each other. Example: "1,5;2;3" becomes "1.5,2,3" for Vector3D.Parse.
        If _intlComma Then

            For i = 0 To _strArray.Length - 1
                _strArray(i) = _strArray(i).Replace(",", ".")
                _strArray(i) = _strArray(i).Replace(";", ",")
            Next

        End If

        'Begin duplicate elimination.
        _temp(0) = Vector3D.Parse(_strArray(0))
        checkString = _strArray(0)
        For i = 1 To _strArray.Length - 1
            ' Under Option Compare Text this comparison ignores letter case.
            If _strArray(i) <> checkString Then
                j = j + 1
                _temp(j) = Vector3D.Parse(_strArray(i))
                checkString = _strArray(i)
            End If
        Next

        ReDim Preserve _temp(j)
        _array = _temp 'We now have our vertices in order with all duplicates removed.
        Return

    End Sub

    Private Sub RemoveIntDup()
        Dim _temp(_intArray.Length - 1) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim checkInt As Integer

        If _intArray.Length = 0 Then
            Return
        End If

        'Sort Array
        Array.Sort(_intArray)

        'Begin duplicate elimination.
        _temp(0) = _intArray(0)
        checkInt = _intArray(0)
        For i = 1 To _intArray.Length - 1
            If _intArray(i) <> checkInt Then
                j = j + 1
                _temp(j) = _intArray(i)
                checkInt = _intArray(i)
            End If
        Next

        ' j is the index of the last kept value, so j + 1 items remain. Example: {3,1,3,2} sorts
        ' to {1,2,3,3}, ends with j = 2 and gives {1,2,3}.
        ReDim Preserve _temp(j)
        _intArray = _temp 'We now have our values in order with all duplicates removed.
        Return

    End Sub
    Private Sub ToStringArray(ByRef _array() As Vector3D)
        ReDim _strArray(_array.Length - 1)
        For i As Integer = 0 To _array.Length - 1
            _strArray(i) = _array(i).ToString
        Next
    End Sub
End Class

End Namespace
