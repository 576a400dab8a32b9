''' <summary>
''' TriSort orders exactly three values ascending and replaces the caller's array.
''' </summary>
Public Class TriSortTests

    <Theory>
    <InlineData(1, 3, 2)>
    <InlineData(3, 1, 2)>
    <InlineData(2, 3, 1)>
    <InlineData(2, 2, 1)>
    Public Sub Sort_Integers_Ascending(a As Integer, b As Integer, c As Integer)
        Dim arr() As Integer = {a, b, c}
        ' The integer cases include a repeated value, (2,2,1), and the expected result comes from
        ' Array.Sort of the same three values.
        Call New TriSort().Sort(arr)
        Dim expected() As Integer = {a, b, c}
        Array.Sort(expected)
        Assert.Equal(expected, arr)
    End Sub

    <Fact>
    Public Sub Sort_ReplacesCallersArray_ExtraElementsDropped()
        ' Four values go in and three come out sorted: 9, 4 and 7, with 1 dropped. The untouched
        ' original shows that Sort assigns a new array to the variable instead of sorting in
        ' place.
        Dim original() As Integer = {9, 4, 7, 1}
        Dim arr = original
        Call New TriSort().Sort(arr)
        Assert.Equal(New Integer() {4, 7, 9}, arr)
        Assert.Equal(New Integer() {9, 4, 7, 1}, original)
    End Sub

    <Fact>
    Public Sub Sort_Doubles_WithTieAndNegative()
        ' Both 0.5 values are kept, and the negative value moves to the front.
        Dim arr() As Double = {0.5, -1.5, 0.5}
        Call New TriSort().Sort(arr)
        Assert.Equal(New Double() {-1.5, 0.5, 0.5}, arr)
    End Sub

End Class
