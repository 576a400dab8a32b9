Imports InStep.Decimate

' The ranking queues the decimators collapse from: CostRanking (cost -> indexes) and Ranking
' (integer bins walked in key order). Neither touches WPF types.
Public Class RankingTests

    <Fact>
    Public Sub CostRanking_GivesCheapestFirst_AndMovesOnAfterRemovingIt()
        Dim r As New CostRanking
        r.TryAdd(5.0, 1)
        r.TryAdd(2.0, 7)
        r.TryAdd(9.0, 3)
        Assert.Equal(2.0, r.SmallestValue)
        Assert.Equal(7, r.NextSmallestIndex)

        Assert.True(r.TryRemoveSmallest())
        Assert.Equal(5.0, r.SmallestValue)
        Assert.Equal(1, r.NextSmallestIndex)
    End Sub

    <Fact>
    Public Sub CostRanking_UpdateIsRemoveAtOldCostThenAddAtNew()
        Dim r As New CostRanking
        r.TryAdd(1.0, 4)
        r.TryAdd(3.0, 5)
        ' A wrong old cost finds nothing and leaves the entry in place.
        Assert.False(r.TryRemove(2.0, 4))
        Assert.Equal(4, r.NextSmallestIndex)

        Assert.True(r.TryRemove(1.0, 4))
        Assert.True(r.TryAdd(6.0, 4))
        Assert.Equal(3.0, r.SmallestValue)
        Assert.Equal(5, r.NextSmallestIndex)
        Assert.Equal(2, r.UnsortedValues.Count)
    End Sub

    <Fact>
    Public Sub CostRanking_SharedCostStaysUntilItsLastIndexGoes_AndRoundsToEightDecimals()
        Dim r As New CostRanking
        r.TryAdd(2.0, 1)
        r.TryAdd(2.0, 2)
        r.TryAdd(4.0, 3)
        Assert.False(r.TryAdd(2.0, 2))

        Assert.True(r.TryRemove(2.0, 1))
        Assert.Equal(2.0, r.SmallestValue)
        Assert.Equal(2, r.NextSmallestIndex)

        ' Costs equal to 8 decimals are one key.
        Assert.True(r.TryRemove(2.000000001, 2))
        Assert.Equal(4.0, r.SmallestValue)
        Assert.Throws(Of KeyNotFoundException)(Sub() r.Remove(2.0, 1))
    End Sub

    <Fact>
    Public Sub Ranking_NextIndexWalksBinsInAscendingKeyOrder()
        Dim items As New List(Of Tuple(Of Single, Integer)) From {
            Tuple.Create(3.0F, 10), Tuple.Create(1.0F, 11), Tuple.Create(2.0F, 12)}
        Dim r As New Ranking(items, 1.0F)
        Assert.Equal(11, r.NextIndex())
        Assert.Equal(12, r.NextIndex())
        Assert.Equal(10, r.NextIndex())

        ' Bin 0 is read once, and the end of the walk gives no index.
        r = New Ranking(New List(Of Tuple(Of Single, Integer)) From {Tuple.Create(0.0F, 5), Tuple.Create(1.0F, 6)}, 1.0F)
        Assert.Equal(5, r.NextIndex())
        Assert.Equal(6, r.NextIndex())
        Assert.True(r.NextIndex() < 0)
    End Sub

    <Fact>
    Public Sub Ranking_RemoveIndexShiftsTheLookupOfLaterItemsInTheBin()
        ' 1.0 and 1.2 share bin 1 at a bin size of 1.
        Dim items As New List(Of Tuple(Of Single, Integer)) From {
            Tuple.Create(1.0F, 5), Tuple.Create(1.2F, 6)}
        Dim r As New Ranking(items, 1.0F)
        r.RemoveIndex(5)
        Assert.False(r.ContainsIndex(5))
        Assert.Equal(1, r.CurrentKey(6))
        Assert.Equal(1, r.Count)

        ' Index 6 now sits at position 0; removing it empties and drops the bin.
        r.RemoveIndex(6)
        Assert.Equal(0, r.Count)
        Assert.Equal(0, r.NumberOfBinsUsed)
    End Sub

End Class
