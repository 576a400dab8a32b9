Imports System.Diagnostics
Namespace Decimate
''' <summary>
''' Ranking is a class that allows one to organize a set of integers to ranked positions. In InStep this is used to support organization
''' of data vector indexes with respect to their ranking with a Rank direction.
''' </summary>
''' <remarks>
''' <para>The intermediate data structure used to store this information is a "Dictionary" of "Lists." Int objects are used in both arrays, where the Dictionary key represents
''' the ranking value and the array index is a unique identifier of the data. The lists will generally be ordered by the identifier index, but the dictionary which 
''' orders the lists is not.</para>
''' <para>In addition to the dictionary/list data structure, there is a second data structure which uses the Data Vector index as the Dictionary key (stored as an int),
''' with a tuple containing the lists key in the first tuple value and the lists index in the second tuple value. This allows for rapid look-up of the lists containing
''' data related to an index.</para>
''' </remarks>
Public Class Ranking
    ''' <summary>
    ''' Ranking Dictionary is the core data structure where the keys represent the ranked value of the indexes included in the associated list object.
    ''' </summary>
    Private _RankingDictionary As New Dictionary(Of Integer, List(Of Integer))
    ''' <summary>
    ''' An additional data structure to supply a lookup tool to identify the ranked dictionary array location ("Key/Index" pair) for each existing index value.
    ''' </summary>
    Private _IndexInDictionary As New Dictionary(Of Integer, Tuple(Of Integer, Integer))
    ''' <summary>
    ''' A separate collection to speed lookup of the actual data associated with an index value in cases when the ranking values are integer approximations of the actual data.
    ''' </summary>
    Private _IndexData As New Dictionary(Of Integer, Single)
    ''' <summary>
    ''' An optional value that is used when generating the ranking values based on Single values being stored in the data collection. Ranking are integers and had to be used for use in index to avoid memory issues.
    ''' </summary>
    ''' <remarks>This allows for for fine tuning of the precision and memory requirements when doing fine rankings.</remarks>
    Private _stepSize As Single = 0.01
    Public Property DictionaryResolution() As Single
        Get
            Return _stepSize
        End Get
        Set(ByVal value As Single)
            ' Zero is ignored because the step is a divisor when building keys. A negative step is
            ' stored as positive, so keys keep the sign of the value.
            If value <> 0 Then _stepSize = Math.Abs(value)
        End Set
    End Property
    ''' <summary>
    ''' Checks the entire dictionary for the largest subset and reports the length of that subset.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Only for authoring support!</remarks>
    Public ReadOnly Property FindLargestSubsetLength() As Integer
        Get
            Dim x As Integer = 0
            For Each kvp As KeyValuePair(Of Integer, List(Of Integer)) In _RankingDictionary
                If kvp.Value.Count > x Then x = kvp.Value.Count
            Next

            Return x
        End Get
    End Property
    ''' <summary>
    ''' Returns the count of the number of key values in the ranking dictionary, i.e. the number of defined bins, sets or subsets.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NumberOfBinsUsed() As Integer
        Get
            ' This includes bins that hold only -1 placeholders.
            Return _RankingDictionary.Keys.Count()
        End Get
    End Property
    ''' <summary>
    ''' Returns the count of the number of empty bins within the ranking dictionary, i.e. the number of defined bins, sets or subsets that are not linked to one or more indexes.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EmptyBins() As Integer
        Get
            Dim x As Integer = 0
            ' Counts the integers from 0 to _highestValue that have no bin. For keys {0, 3} with a
            ' highest value of 3, the result is 2. Negative keys are not counted.
            For Y As Integer = 0 To _highestValue
                If Not _RankingDictionary.ContainsKey(Y) Then x += 1
            Next
            Return x
        End Get
    End Property
    ''' <summary>
    ''' IF stores do not contain every index of the Dictionary data vector collection, this function may be used to determine the total number of stored indexes from all ranking groups.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            Dim x As Integer = 0
            ' The -1 placeholders are included in this total.
            For Each lst As List(Of Integer) In Me._RankingDictionary.Values
                x += lst.Count
            Next

            Return x
        End Get
    End Property
    ''' <summary>
    ''' Checks to see if the Ranking collection contains a index value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property ContainsIndex(ByVal Index As Integer) As Boolean
        Get
            Return _IndexInDictionary.ContainsKey(Index)
        End Get
    End Property
    ''' <summary>
    ''' Returns the Dictionary key rank value for an existing index item
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrentKey(ByVal Index As Integer) As Integer
        Get
            ' Each lookup tuple holds the list position in Item1 and the bin key in Item2, so
            ' Item2 is the bin key here. A missing Index throws KeyNotFoundException.
            Return _IndexInDictionary(Index).Item2
        End Get
    End Property
    ''' <summary>
    ''' Checks to see if the Ranking collection contains a value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ContainsValue(ByVal DataValue As Single) As Boolean
        Get
            ' This tests the bin, not an exact value. With a step of 0.01, both 1.234 and 1.226
            ' map to key 123.
            Dim x As Integer = GetRoundedStepValue(DataValue)
            Return _RankingDictionary.ContainsKey(x)
        End Get
    End Property
    ''' <summary>
    ''' Groups values by their key for BinSize and returns the widest spread (largest minus
    ''' smallest) inside any one bin. An empty list or bins with a single value give 0.
    ''' </summary>
    Public Function GetLargestBinRange(ByVal SortedList As List(Of Tuple(Of Single, Integer)), ByVal BinSize As Single) As Single
        Dim T As New Stopwatch
        T.Start()
        Dim testBin As New Dictionary(Of Integer, List(Of Single))
        Dim key As Integer
        Dim largestBinRange As Single = 0
        For Each ind In SortedList
            key = GetRoundedStepValue(ind.Item1, BinSize)

            If testBin.ContainsKey(key) Then
                testBin(key).Add(ind.Item1)
            Else
                Dim I As New List(Of Single)
                I.Add(ind.Item1)
                testBin.Add(key, I)
            End If
        Next

        For Each pair In testBin
            Dim I As Single = Single.MinValue
            Dim J As Single = Single.MaxValue
            For Each v In pair.Value
                If v > I Then I = v
                If v < J Then J = v
            Next
            If I - J > largestBinRange Then largestBinRange = I - J
        Next
        T.Stop()
        Dim x As Long = T.ElapsedMilliseconds
        Return largestBinRange
    End Function
    ''' <summary>
    ''' Initializes a new Ranking object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        'Nothing at this time
    End Sub
    ''' <summary>
    ''' Generates a new ranking object from a sorted List(Of Value, Index) object and a defined size for ranking subset sizes or group bin resolution.
    ''' </summary>
    ''' <param name="SortedList">Sorted List collection to use when initializing the ranking object. The key set should include the rank Value as item 1 and the Index as item 2 in tuples representing the list.
    ''' Sorting direction can be any direction or may not have been sorted. Values should mirror those found within the DataVector collection(s) that use associated index values found in the key set</param>
    ''' <param name="BinSize">Determines the default bin size when assigning indexes to ranked (key set) groups. Key set of List(of Tuple(Value,Index)) sets must include the rank Value as item 1 and the Index as item 2.</param>
    ''' <remarks>When doing a large initialization such as at the beginning of an Epoch this is an efficient way to build the Ranking object, particularly if a previous version
    ''' exists and has been Cleared.</remarks>
    Public Sub New(ByVal SortedList As List(Of Tuple(Of Single, Integer)), ByVal BinSize As Single)
        ' A BinSize of zero leaves the default step of 0.01, because the setter ignores zero.
        Me.DictionaryResolution = BinSize
        Dim I, J As Integer
        Dim uniqueValues As New List(Of Integer)
        Dim uniqueIndexValues As New Dictionary(Of Integer, Single)
        For I = 0 To SortedList.Count - 1
            If SortedList.Item(I).Item2 = 230985 Then
                I = I
            End If
            ' Only the first occurrence of each index is kept, and later duplicates are ignored.
            ' uniqueValues keeps first-seen order, which becomes the order of indexes inside each
            ' bin.
            If Not uniqueIndexValues.ContainsKey(SortedList.Item(I).Item2) Then
                uniqueIndexValues.Add(SortedList.Item(I).Item2, SortedList.Item(I).Item1)
                uniqueValues.Add(SortedList.Item(I).Item2)
            End If
        Next

        For I = 0 To uniqueValues.Count - 1
            Dim X As Integer = uniqueValues.Item(I)
            Dim Bin As List(Of Integer) = Nothing
            J = GetRoundedStepValue(uniqueIndexValues.Item(uniqueValues.Item(I)))

            If Not _RankingDictionary.TryGetValue(J, Bin) Then
                Dim R As New List(Of Integer)
                R.Add(uniqueValues.Item(I))
                _RankingDictionary.Add(J, R)
                _IndexData.Add(uniqueValues.Item(I), uniqueIndexValues.Item(uniqueValues.Item(I)))
                If _IndexInDictionary.ContainsKey(uniqueValues.Item(I)) Then
                    I = I
                Else
                    _IndexInDictionary.Add(uniqueValues.Item(I), New Tuple(Of Integer, Integer)(R.Count - 1, J))
                End If
            Else
                _RankingDictionary.Item(J).Add(uniqueValues.Item(I))
                _IndexData.Add(uniqueValues.Item(I), uniqueIndexValues.Item(uniqueValues.Item(I)))
                If _IndexInDictionary.ContainsKey(uniqueValues.Item(I)) Then
                    I = I
                Else
                    _IndexInDictionary.Add(uniqueValues.Item(I), New Tuple(Of Integer, Integer)(_RankingDictionary.Item(J).Count - 1, J))
                End If
            End If
        Next
        ' _highestValue takes the largest key in use, whatever the order of SortedList. An empty
        ' list gives 0.
        If _RankingDictionary.Count > 0 Then _highestValue = _RankingDictionary.Keys.Max() Else _highestValue = J
    End Sub
    ''' <summary>
    ''' Adds an item to the Ranking object
    ''' </summary>
    ''' <param name="Key">Value used to locate the associated Ranking List object</param>
    ''' <param name="Index">Key value for a data item stored using the index Key value</param>
    ''' <param name="Value">A value that could be used more precisely than the Integer Ranking value.  
    ''' Note that if you have a negative objective optimization, then this value could be greater than the Ranking key value</param>
    ''' <remarks>Values lower than the current sorting value cannot be properly inserted due to iterator problems, so will be assigned to the active ranking group.</remarks>
    Public Sub AddItem(ByVal Key As Integer, ByVal Index As Integer, ByVal Value As Single)
        ' The stored value is refreshed even when the method exits early because the index is
        ' already in the bin.
        If Not _IndexData.ContainsKey(Index) Then _IndexData.Add(Index, Value) Else _IndexData.Item(Index) = Value

        Dim MaxReset As Boolean = False

        Dim Bin As List(Of Integer) = Nothing
        ' A key below the bin being walked is moved up into that bin, so NextIndex can still reach
        ' it. MaxReset then places it right after the cursor instead of at the end.
        If Key < _currentValue Then
            Key = _currentValue
            MaxReset = True
        End If
        If _RankingDictionary.TryGetValue(Key, Bin) Then
            ' The cursor is only compared against when it is not on the last item. A -1 at the
            ' cursor is a placeholder, so the scan moves forward to the first real index and
            ' compares its stored value with the new one.
            If _currentListIndex > -1 AndAlso _currentListIndex < Bin.Count - 1 AndAlso Not MaxReset Then
                Dim TstIndex As Integer = _RankingDictionary(Key).Item(_currentListIndex)
                If TstIndex > -1 Then
                    If _IndexData(TstIndex) > Value Then
                        MaxReset = True
                    End If
                Else
                    For I = _currentListIndex To Bin.Count - 1
                        TstIndex = _RankingDictionary(Key).Item(I)
                        If TstIndex > -1 Then
                            If _IndexData(TstIndex) > Value Then MaxReset = True Else Exit For
                        End If
                    Next
                End If
            End If
            Dim Pos As Integer
            If MaxReset Then
                'If this is a larger value then we are currently sorting on then set it as current.

                'Maybe removed because already in list, adjust position in ranking dictionary so item can be inserted in proper ranking order
                If _currentListIndex + 1 < Bin.Count - 1 Then
                    Pos = _currentListIndex + 1
                    Bin.Insert(Pos, Index)
                    ShiftLookupAfterInsert(Key, Bin, Pos)
                Else
                    Bin.Add(Index)
                    Pos = Bin.Count - 1
                End If

            Else
                ' The index is already in this bin and no reordering is needed, so the lookup
                ' stays unchanged.
                If Bin.Contains(Index) Then
                    Exit Sub
                Else
                    Bin.Add(Index)
                    Pos = Bin.Count - 1
                End If
            End If
            'Add to lookup table or update in it
            If _IndexInDictionary.ContainsKey(Index) Then
                If _RankingDictionary(_IndexInDictionary(Index).Item2)(_IndexInDictionary(Index).Item1) = -1 Then
                    _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(Pos, Key)
                Else
                    ' The old slot is overwritten with -1 instead of being removed. This keeps the
                    ' stored positions of every other entry in that list valid. Walks and counts
                    ' still see the -1 placeholder.
                    _RankingDictionary(_IndexInDictionary(Index).Item2)(_IndexInDictionary(Index).Item1) = -1
                    _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(Pos, Key)
                End If
            Else
                _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(Pos, Key)
            End If
        Else
            Dim Rk As New List(Of Integer)
            Rk.Add(Index)
            _RankingDictionary.Add(Key, Rk)
            'Add to lookup table or update in it
            If _IndexInDictionary.ContainsKey(Index) Then
                If _RankingDictionary(_IndexInDictionary(Index).Item2)(_IndexInDictionary(Index).Item1) = -1 Then
                    _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(0, Key)
                Else
                    _RankingDictionary(_IndexInDictionary(Index).Item2)(_IndexInDictionary(Index).Item1) = -1
                    _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(0, Key)
                End If

            Else
                _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(0, Key)
            End If
        End If

        ' _highestValue only grows here. Removals never lower it.
        If Key > _highestValue Then
            _highestValue = Key
        End If
    End Sub
    ''' <summary>
    ''' Same as AddItem, except that only a key below the current walk value triggers placement
    ''' after the cursor. Stored values are not compared.
    ''' </summary>
    Public Sub AddItem_CUR(ByVal Key As Integer, ByVal Index As Integer, ByVal Value As Single)
        If Not _IndexData.ContainsKey(Index) Then _IndexData.Add(Index, Value) Else _IndexData.Item(Index) = Value

        Dim MaxReset As Boolean = False

        Dim Bin As List(Of Integer) = Nothing
        If Key < _currentValue Then
            Key = _currentValue
            MaxReset = True
        End If
        If _RankingDictionary.TryGetValue(Key, Bin) Then
            Dim Pos As Integer
            If MaxReset Then
                'If this is a larger value then we are currently sorting on then set it as current.

                'Maybe removed because already in list, adjust position in ranking dictionary so item can be inserted in proper ranking order
                If _currentListIndex + 1 < Bin.Count - 1 Then
                    Pos = _currentListIndex + 1
                    Bin.Insert(Pos, Index)
                    ShiftLookupAfterInsert(Key, Bin, Pos)
                Else
                    Bin.Add(Index)
                    Pos = Bin.Count - 1
                End If

            Else
                If Bin.Contains(Index) Then
                    Exit Sub
                Else
                    Bin.Add(Index)
                    Pos = Bin.Count - 1
                End If
            End If
            'Add to lookup table or update in it
            If _IndexInDictionary.ContainsKey(Index) Then
                If _RankingDictionary(_IndexInDictionary(Index).Item2)(_IndexInDictionary(Index).Item1) = -1 Then
                    _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(Pos, Key)
                Else
                    _RankingDictionary(_IndexInDictionary(Index).Item2)(_IndexInDictionary(Index).Item1) = -1
                    _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(Pos, Key)
                End If
            Else
                _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(Pos, Key)
            End If
        Else
            Dim Rk As New List(Of Integer)
            Rk.Add(Index)
            _RankingDictionary.Add(Key, Rk)
            'Add to lookup table or update in it
            If _IndexInDictionary.ContainsKey(Index) Then
                If _RankingDictionary(_IndexInDictionary(Index).Item2)(_IndexInDictionary(Index).Item1) = -1 Then
                    _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(0, Key)
                Else
                    _RankingDictionary(_IndexInDictionary(Index).Item2)(_IndexInDictionary(Index).Item1) = -1
                    _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(0, Key)
                End If

            Else
                _IndexInDictionary(Index) = New Tuple(Of Integer, Integer)(0, Key)
            End If
        End If

        If Key > _highestValue Then
            _highestValue = Key
        End If
    End Sub
    ''' <summary>
    ''' Modifies the Index value for a supplied Dictionary key and List Index
    ''' </summary>
    ''' <param name="Index">Data Vector Index that will be inserted into the Ranking Dictionary list pair</param>
    ''' <param name="Value">Integer ranking value</param>
    ''' <remarks></remarks>
    Public Sub ModifyIndex(ByVal Index As Integer, ByVal Value As Integer)
        ' Overwrites the list slot held by Index with Value. The lookup entry for Index is not
        ' changed. An unknown Index changes nothing.
        Dim Key, Iindex As Integer
        If _IndexInDictionary.ContainsKey(Index) Then
            Key = _IndexInDictionary.Item(Index).Item2
            Iindex = _IndexInDictionary.Item(Index).Item1
        Else
            Key = Key
            Exit Sub
        End If

        If _RankingDictionary.ContainsKey(Key) AndAlso _RankingDictionary.Item(Key).Count > Iindex Then
            _RankingDictionary(Key).Item(Iindex) = Value
        Else
            Key = Key
        End If
    End Sub
    ''' <summary>
    ''' Removes an Index from the Ranking Dictionary
    ''' </summary>
    ''' <param name="Index">Data Vector Index that will be removed from the Ranking Dictionary list pair</param>
    ''' <remarks></remarks>
    Public Sub RemoveIndex(ByVal Index As Integer)
        ' The order matters. The items after the slot are collected before RemoveAt shifts them
        ' down by one, and only then are their stored positions reduced by one. An Index that is
        ' not in the lookup removes nothing from the bins.
        Dim Key, Iindex As Integer
        If _IndexInDictionary.ContainsKey(Index) Then
            Key = _IndexInDictionary.Item(Index).Item2
            Iindex = _IndexInDictionary.Item(Index).Item1
        Else
            Key = Key
            If _IndexData.ContainsKey(Index) Then _IndexData.Remove(Index)
            Exit Sub
        End If
        'Get a list of index values that have to be updated after the removal of thei item
        Dim ToUpdate As List(Of Integer) = GetItemsToUpdate(Key, Iindex)
        'Remove item from dictionary
        RemoveIndexFromRankingDictionary(Key, Iindex)
        'Update lookup values of items whose indexes were shifted down after the removal of the item
        UpdateLookupItems(ToUpdate)
        'Remove item from lookup
        RemoveIndexFromLookUp(Index)
        If _IndexData.ContainsKey(Index) Then _IndexData.Remove(Index)
    End Sub
    ''' <summary>
    ''' These are variables used to support NextIndex
    ''' </summary>
    ''' <remarks></remarks>
    Private _currentValue As Integer = 0
    Private _currentListIndex As Integer = -1
    Private _highestValue As Integer
    ''' <summary>
    ''' Returns the next id per the ranked dictionary.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>If the id is negative than this has no index associated with it. Otherwise id is the associated index value</remarks>
    Public Function NextIndex() As Integer
        ' The cursor advances before the read, so the first call returns position 0 of the
        ' starting bin. A -1 placeholder is returned as it is.
        _currentListIndex += 1
        Dim retVal As Integer
        Dim Bin As List(Of Integer) = Nothing
        If _RankingDictionary.TryGetValue(_currentValue, Bin) Then
            If _currentListIndex < Bin.Count Then
                retVal = _RankingDictionary.Item(_currentValue).Item(_currentListIndex)
            Else
                _currentValue = FindNextUsedValue(_currentValue)
                If _currentValue > -1 Then
                    _currentListIndex = 0
                    retVal = _RankingDictionary.Item(_currentValue).Item(_currentListIndex)
                Else
                    ' When no further bin exists, -1 is returned and _currentValue is left at -1.
                    ' The next call then searches again from key 0.
                    _currentListIndex = 0
                    retVal = -1
                End If
            End If
        Else
            _currentValue = FindNextUsedValue(_currentValue)
            If _currentValue > -1 Then
                _currentListIndex = 0
                retVal = _RankingDictionary.Item(_currentValue).Item(_currentListIndex)
            Else
                _currentListIndex = 0
                retVal = -1
            End If
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Probes every integer from the start up to _highestValue instead of scanning the dictionary
    ''' keys.
    ''' </summary>
    Private Function FindNextUsedValue_CUR(ByVal StartValue As Integer) As Integer
        Dim K, L As Integer
        If StartValue > 0 Then
            L = StartValue + 1
        Else
            L = 0
        End If
        Dim newValue As Integer = -1
        For K = L To _highestValue
            If _RankingDictionary.ContainsKey(K) AndAlso _RankingDictionary.Item(K).Count > 0 Then
                newValue = K
                Exit For
            End If
        Next
        Return newValue
    End Function
    ''' <summary>
    ''' A start of zero or above searches strictly above it. A negative start searches from 0
    ''' inclusive, so negative keys are never reached. Every call scans all keys.
    ''' </summary>
    Private Function FindNextUsedValue(ByVal StartValue As Integer) As Integer
        Dim K, L As Integer
        If StartValue >= 0 Then
            L = StartValue + 1
        Else
            L = 0
        End If
        Dim newValue As Integer = Integer.MaxValue
        Dim F As Boolean = False
        For Each I In _RankingDictionary.Keys
            If I >= L AndAlso I < newValue AndAlso _RankingDictionary.Item(I).Count > 0 Then
                newValue = I : F = True
            End If
        Next
        If F Then K = newValue Else K = -1
        Return K
    End Function
    ''' <summary>
    ''' Generates a ranking integer from the Single value supplied based on a universal resolution defined by _stepSize
    ''' </summary>
    ''' <param name="Value">Existing single value that must be converted to an integer ranking key.</param>
    ''' <returns></returns>
    ''' <remarks>Values that do not result in a value less than Int32.MaxValue will be set to that value minus 1.</remarks>
    Public Function GetRoundedStepValue(ByVal Value As Single) As Integer
        Try
            If Not Single.IsNaN(Value) Then
                ' For example, 1.234 with a step of 0.01 gives 123.4, which rounds to 123. 0.005
                ' gives 0.5, which rounds away from zero to 1.
                Dim I As Long = Math.Round(Value / _stepSize, MidpointRounding.AwayFromZero)
                Return Math.Min(Int32.MaxValue, I)
            Else
                ' All NaN values share this one fixed key.
                Return 214748364
            End If
        Catch ex As Exception
            Return 214748364
        End Try
    End Function
    ''' <summary>
    ''' Generates a ranking integer from the Single value supplied defined by BinSize variable
    ''' </summary>
    ''' <param name="Value">Existing single value that must be converted to an integer ranking key.</param>
    ''' <param name="BinSize">Bin size used to define the ranking</param>
    ''' <returns></returns>
    ''' <remarks>Does not limit the value but should not result in a value outside the range +- Int32.MaxValue</remarks>
    Public Function GetRoundedStepValue(ByVal Value As Single, ByVal BinSize As Single) As Integer
        Try
            If Not Single.IsNaN(Value) Then
                Dim I As Long = Math.Round(Value / BinSize, MidpointRounding.AwayFromZero)
                ' This overload differs from the one above. A result over Int32.MaxValue gives
                ' Int32.MaxValue - 1, and a failure gives Int32.MaxValue.
                If I <= Int32.MaxValue Then Return I Else Return Int32.MaxValue - 1
            Else
                Return 214748364
            End If
        Catch ex As Exception
            Return Int32.MaxValue
        End Try
    End Function
    ''' <summary>
    ''' Creates a list of index values that need to have their List Index values updated when an index is removed from a ranking array
    ''' </summary>
    ''' <param name="DictionaryKey">Value used to locate the associated Ranking List object</param>
    ''' <param name="DictionaryIndex">Location within the associated Ranking List object</param>
    ''' <returns>List(of Integer) object containing the index values that need to be adjusted after one is removed.</returns>
    ''' <remarks></remarks>
    Private Function GetItemsToUpdate(ByVal DictionaryKey As Integer, ByVal DictionaryIndex As Integer) As List(Of Integer)
        Dim ret As New List(Of Integer)
        Dim I As Integer
        If _RankingDictionary.ContainsKey(DictionaryKey) AndAlso DictionaryIndex < _RankingDictionary(DictionaryKey).Count Then
            For I = DictionaryIndex + 1 To _RankingDictionary.Item(DictionaryKey).Count - 1
                ret.Add(_RankingDictionary.Item(DictionaryKey).Item(I))
            Next
        Else
            I = I
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Removes an Index from the Ranking Dictionary array
    ''' </summary>
    ''' <param name="DictionaryKey">Value used to locate the associated Ranking List object</param>
    ''' <param name="DictionaryIndex">Location within the associated Ranking List object</param>
    ''' <remarks></remarks>
    Private Sub RemoveIndexFromRankingDictionary(ByVal DictionaryKey As Integer, ByVal DictionaryIndex As Integer)
        If _RankingDictionary.ContainsKey(DictionaryKey) Then
            _RankingDictionary(DictionaryKey).RemoveAt(DictionaryIndex)
            ' A bin that becomes empty is removed from the dictionary. A bin that holds only -1
            ' placeholders is kept.
            If _RankingDictionary(DictionaryKey).Count = 0 Then
                _RankingDictionary.Remove(DictionaryKey)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Updates the DictionaryIndex values for Index values in the look-up table found in _RankingDictionary
    ''' </summary>
    ''' <param name="ToUpdate">List(of Integer) of index values that need to have their List Index values adjusted.</param>
    ''' <remarks>Passed ToUpdate may contain Null values as placeholders for List indexes at the beginning of a List that have been removed by deletion or movement to a new list position.</remarks>
    Private Sub UpdateLookupItems(ByVal ToUpdate As List(Of Integer))
        If ToUpdate IsNot Nothing Then
            Dim I As Integer
            For I = 0 To ToUpdate.Count - 1
                If _IndexInDictionary.ContainsKey(ToUpdate(I)) Then
                    Dim index As Integer = _IndexInDictionary.Item(ToUpdate(I)).Item1
                    Dim key As Integer = _IndexInDictionary.Item(ToUpdate(I)).Item2
                    ' Positions never go below 0.
                    If index > 0 Then index -= 1 Else I = I
                    _IndexInDictionary(ToUpdate(I)) = New Tuple(Of Integer, Integer)(index, key)
                Else
                    If ToUpdate(I) <> -1 Then I = I
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Removes an Index from the lookup table contained in _RankingDictionary
    ''' </summary>
    ''' <param name="Index">Data Vector Index that will be removed from the lookup table in _RankingDictionary item pairs. Index points to a Key Index and a Dictionary Item index location.</param>
    ''' <remarks></remarks>
    Private Sub RemoveIndexFromLookUp(ByVal Index As Integer)
        If _IndexInDictionary.ContainsKey(Index) Then
            _IndexInDictionary.Remove(Index)
        End If
    End Sub
    ''' <summary>
    ''' After an insert at Pos, moves the stored position of each later entry in the bin up by one.
    ''' </summary>
    Private Sub ShiftLookupAfterInsert(ByVal Key As Integer, ByVal Bin As List(Of Integer), ByVal Pos As Integer)
        For P As Integer = Pos + 1 To Bin.Count - 1
            Dim Loc As Tuple(Of Integer, Integer) = Nothing
            If _IndexInDictionary.TryGetValue(Bin(P), Loc) AndAlso Loc.Item2 = Key AndAlso Loc.Item1 = P - 1 Then
                _IndexInDictionary(Bin(P)) = New Tuple(Of Integer, Integer)(P, Key)
            End If
        Next
    End Sub
End Class
''' <summary>
''' Creates a sorted list of costs where Smallest Delta may be accessed by SmallestValue
''' This is used to prevent full sorts at the start of each epoch
''' </summary>
Public Class CostRanking
    ''' <summary>
    ''' Maps a rounded cost to the set of indexes at that cost, with the Byte unused. _sizes holds
    ''' exactly the distinct keys of _dict in sorted order, so the smallest cost is read without a
    ''' sort.
    ''' </summary>
    Private _dict As New Dictionary(Of Double, Dictionary(Of Integer, Byte))
    Private _sizes As New SortedSet(Of Double)
    Private Const _roundDig As Integer = 8
    Public Sub Remove(ByVal Value As Double, ByVal Index As Integer)
        Try
            ' Every lookup rounds to 8 decimals first, so costs that differ only past that digit
            ' share one key. For example, 0.123456789 becomes 0.12345679.
            Value = Math.Round(Value, _roundDig)
            ' An absent cost throws KeyNotFoundException. An absent index under an existing cost
            ' changes nothing.
            _dict(Value).Remove(Index)
            If _dict(Value).Values.Count = 0 Then _dict.Remove(Value)
            ' The cost leaves _sizes only once no index remains under it.
            RemoveValueFromSizeList(Value)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Function TryRemove(ByVal Value As Double, ByVal Index As Integer) As Boolean
        Try
            Value = Math.Round(Value, _roundDig)
            If _dict.ContainsKey(Value) Then
                If _dict(Value).ContainsKey(Index) Then
                    _dict(Value).Remove(Index)
                    If _dict(Value).Values.Count = 0 Then _dict.Remove(Value)
                    RemoveValueFromSizeList(Value)
                    Return True
                Else
                    Return False
                End If

            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function TryRemoveSmallest() As Boolean
        Try
            ' On an empty set, SortedSet.Min returns 0. The lookup then fails and False is
            ' returned.
            Dim x As Double = Math.Round(_sizes.Min, _roundDig)
            Dim y As Integer
            Dim dict As Dictionary(Of Integer, Byte) = Nothing
            If _dict.TryGetValue(x, dict) Then
                ' Dictionary enumeration order decides which of several indexes with equal cost is
                ' removed.
                y = dict.Keys.ElementAt(0)
                _dict(x).Remove(y)
                If _dict(x).Values.Count = 0 Then _dict.Remove(x)
                RemoveValueFromSizeList(x)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Sub Add(ByVal Value As Double, ByVal Index As Integer)
        Try
            Value = Math.Round(Value, _roundDig)
            If _dict.ContainsKey(Value) Then
                ' A repeated (Value, Index) pair throws ArgumentException here, while TryAdd
                ' returns False instead. Nothing stops one index from being held under two costs.
                _dict(Value).Add(Index, CByte(0))
            Else
                Dim x As New Dictionary(Of Integer, Byte)
                x.Add(Index, CByte(0))
                _dict.Add(Value, x)
            End If
            ' SortedSet.Add ignores a cost that is already present.
            AddValueToSizeList(Value)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Function TryAdd(ByVal Value As Double, ByVal Index As Integer) As Boolean
        Try
            Value = Math.Round(Value, _roundDig)
            If _dict.ContainsKey(Value) Then
                If _dict(Value).ContainsKey(Index) Then
                    Return False
                Else
                    _dict(Value).Add(Index, CByte(0))
                    AddValueToSizeList(Value)
                    Return True
                End If
            Else
                Dim x As New Dictionary(Of Integer, Byte)
                x.Add(Index, CByte(0))
                _dict.Add(Value, x)
                AddValueToSizeList(Value)
                Return True

            End If
        Catch
            ' Any failure reports False.
            Return False
        End Try
    End Function
    Public Sub Clear()
        Try

            ' Fresh instances replace the cleared ones.
            _sizes.Clear()
            _sizes = New SortedSet(Of Double)

            _dict.Clear()
            _dict = New Dictionary(Of Double, Dictionary(Of Integer, Byte))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public ReadOnly Property SmallestValue() As Double
        Get
            Try
                ' An empty set gives 0.
                Return Math.Round(_sizes.Min, _roundDig)
            Catch ex As Exception
                Throw ex
            End Try
        End Get
    End Property
    Public ReadOnly Property NextSmallestIndex() As Integer
        Get
            Try
                Dim x As Dictionary(Of Integer, Byte) = Nothing
                ' 0 is returned both when nothing is held and when index 0 has the smallest cost.
                If Not _dict.TryGetValue(SmallestValue, x) Then Return 0
                For Each y As KeyValuePair(Of Integer, Byte) In x
                    Return y.Key
                Next
            Catch
                Return 0
            End Try
        End Get
    End Property
    Public ReadOnly Property UnsortedValues() As List(Of Tuple(Of Double, Integer))
        Get
            Try
                Dim ret As New List(Of Tuple(Of Double, Integer))
                For Each x As KeyValuePair(Of Double, Dictionary(Of Integer, Byte)) In _dict
                    For Each y As KeyValuePair(Of Integer, Byte) In x.Value
                        ret.Add(New Tuple(Of Double, Integer)(x.Key, y.Key))
                    Next
                Next

                Return ret
            Catch
                ' Returns Nothing on failure, not an empty list.
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property GetZeroValueData() As List(Of Integer)
        Get
            Dim ret As New List(Of Integer)
            Dim x As Dictionary(Of Integer, Byte) = Nothing
            Dim d(_sizes.Count - 1) As Double
            ' CopyTo fills the array in ascending order.
            _sizes.CopyTo(d)

            For k = 0 To d.Length - 1
                ' The loop stops at the first cost that is not 0. Zero-cost indexes are therefore
                ' returned only when no negative cost is held.
                If d(k) = 0 Then
                    If _dict.TryGetValue(d(k), x) Then
                        For Each y As KeyValuePair(Of Integer, Byte) In x
                            ret.Add(y.Key)
                        Next
                    Else
                        k = k
                    End If
                Else
                    Exit For
                End If
            Next
            Return ret
        End Get
    End Property

    Private Sub AddValueToSizeList(ByVal Value As Double)
        Try
            _sizes.Add(Value)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Private Sub RemoveValueFromSizeList(ByVal Value As Double)
        Try
            ' A cost stays in _sizes while any index remains under it in _dict.
            If Not _dict.ContainsKey(Value) Then _sizes.Remove(Value)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class

End Namespace
