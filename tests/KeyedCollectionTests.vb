''' <summary>
''' The keyed collections of RangeSetTests, against the rules their comments give.
''' </summary>
Public Class KeyedCollectionTests
    ' Items per partition of PartitionedDictionary and PartitionedSet.
    Private Const PartitionSize As Integer = 2097152

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the listener is installed again every time and
    ''' failed Trace.Assert calls throw instead of only being reported.
    ''' </summary>
    Public Sub New()
        ThrowingListener.Install()
    End Sub

    <Fact>
    Public Sub DualKeyMapMovesKey1BetweenSingleEntryAndList()
        Dim map As New RangeSetTests.DualKeyMap(Of String)()
        map.Add(1, 10, "a")
        map.Add(1, 30, "c")
        map.Add(1, 20, "b")
        map.Add(2, 10, "d")
        Assert.Equal(4, map.GetCount())
        Assert.Equal("b", map.GetElement(1, 20))
        ' Two removals leave one entry under key 1, and the count falls from 4 to 2.
        map.Remove(1, 20)
        map.Remove(1, 10)
        ' One entry left under key 1: it is found again through the single-entry store.
        Dim value As String = Nothing
        Assert.True(map.TryGetElement(1, 30, value))
        Assert.Equal("c", value)
        ' When key 1 is used again, both the new entry and the older remaining one must be found.
        map.Add(1, 40, "e")
        Assert.Equal("e", map.GetElement(1, 40))
        Assert.Equal("c", map.GetElement(1, 30))
        ' Removing both entries empties key 1, and key 2's single entry is not affected.
        map.Remove(1, 30)
        map.Remove(1, 40)
        Assert.False(map.TryGetElement(1, 40, value))
        Assert.Equal("d", map.GetElement(2, 10))
        Assert.Equal(1, map.GetCount())
    End Sub

    <Fact>
    Public Sub DualKeyMapRejectsMissingPairs()
        Dim map As New RangeSetTests.DualKeyMap(Of Integer)()
        map.Add(1, 10, 5)
        map.Add(2, 10, 6)
        map.Add(2, 20, 7)
        Dim value As Integer = -1
        ' Each pair misses in a different way: key 3 is absent, key 1 has no 20, and key 2 has no
        ' 30.
        For Each pair As ULong() In {({3UL, 10UL}), ({1UL, 20UL}), ({2UL, 30UL})}
            Assert.Throws(Of KeyNotFoundException)(Function() map.GetElement(pair(0), pair(1)))
            Assert.False(map.TryGetElement(pair(0), pair(1), value))
            Assert.Throws(Of KeyNotFoundException)(Sub() map.Remove(pair(0), pair(1)))
        Next
        ' The count drops before the key is checked, even when Remove then throws.
        Assert.Equal(0, map.GetCount())
        ' Three failing removes took the count from 3 to 0, yet the entry (2, 20) is still stored
        ' and found.
        Assert.Equal(7, map.GetElement(2, 20))
    End Sub

    <Fact>
    Public Sub PartitionedDictionaryKeepsKeysUniqueAcrossPartitions()
        Dim map As New RangeSetTests.PartitionedDictionary(Of Integer, Integer)()
        ' Exactly PartitionSize keys fill the first partition, so -1 below goes beyond it.
        For key As Integer = 0 To PartitionSize - 1
            map.AddInternal(key, key)
        Next
        map.Add(-1, 1)
        ' A duplicate is rejected wherever the first copy sits: 5 is in the first partition and -1
        ' is past it.
        Assert.Throws(Of ArgumentException)(Sub() map.Add(5, 0))
        Assert.Throws(Of ArgumentException)(Sub() map.Add(-1, 0))
        ' The indexer overwrites keys that are present and adds new ones, so only -2 raises the
        ' count, to PartitionSize + 2.
        map(5) = 50
        map(-1) = 10
        map(-2) = 20
        Assert.Equal(PartitionSize + 2, map.Count)
        Assert.Equal(50, map(5))
        Assert.Equal(10, map(-1))
        Assert.True(map.Remove(-1))
        Assert.False(map.ContainsKey(-1))
        ' Enumeration still gives every key once after the removal, and the newest key, -2, comes
        ' last.
        Assert.Equal(PartitionSize + 1, Enumerable.Count(map))
        Assert.Equal(-2, map.Last().Key)
        ' After ClearEntries only the pair added next remains.
        map.ClearEntries()
        map.Add(7, 70)
        Assert.Equal({New KeyValuePair(Of Integer, Integer)(7, 70)}, map.ToArray())
    End Sub

    <Fact>
    Public Sub PartitionedDictionaryMembersFollowTheirComments()
        Dim map As New RangeSetTests.PartitionedDictionary(Of String, Integer)()
        map.Add(New KeyValuePair(Of String, Integer)("a", 1))
        map.Add("b", 2)
        Dim value As Integer
        ' A missing key throws from the indexer but only returns False from TryGetValue; a null
        ' key throws ArgumentNullException from the indexer, TryGetValue and Remove.
        Assert.Throws(Of KeyNotFoundException)(Function() map("c"))
        Assert.False(map.TryGetValue("c", value))
        Assert.Throws(Of ArgumentNullException)(Function() map(Nothing))
        Assert.Throws(Of ArgumentNullException)(Function() map.TryGetValue(Nothing, value))
        Assert.Throws(Of ArgumentNullException)(Function() map.Remove(CStr(Nothing)))
        ' Keys and Values are copies taken when asked for.
        Dim keys As ICollection(Of String) = map.Keys
        Dim values As ICollection(Of Integer) = map.Values
        map.Add("c", 3)
        ' Clearing the copied key list leaves the map's own keys alone, and the earlier Values
        ' copy does not contain the 3 added after it.
        keys.Clear()
        Assert.Equal({"a", "b", "c"}, map.Keys)
        Assert.Equal({1, 2}, values)
        Dim pairs(3) As KeyValuePair(Of String, Integer)
        ' Copying starts at slot 1 of four, so the three pairs fill slots 1 to 3 and "c" lands in
        ' the last one.
        map.CopyTo(pairs, 1)
        Assert.Equal("c", pairs(3).Key)
        ' Contains compares the value; Remove of a pair looks at the key alone.
        Assert.False(map.Contains(New KeyValuePair(Of String, Integer)("a", 9)))
        Assert.True(map.Contains(New KeyValuePair(Of String, Integer)("a", 1)))
        ' Removing ("a", 9) still removes key "a" even though its value is 1, so the later Remove
        ' by key finds nothing.
        Assert.True(map.Remove(New KeyValuePair(Of String, Integer)("a", 9)))
        Assert.False(map.Remove("a"))
        map.Clear()
        Assert.Equal(0, map.Count)
        Assert.Empty(map)
    End Sub

    <Fact>
    Public Sub PartitionedSetKeepsEachItemOnceAcrossPartitions()
        Dim items As New RangeSetTests.PartitionedSet(Of Integer)()
        For item As Integer = 0 To PartitionSize - 1
            ' After one full partition, 5 is already present and -1 is added only once in two
            ' tries, which gives PartitionSize + 1 items.
            items.Add(item)
        Next
        items.Add(-1)
        items.Add(5)
        items.Add(-1)
        Assert.True(items.Contains(-1))
        Assert.Equal(PartitionSize + 1, Enumerable.Count(items))
        items.Clear()
        Assert.False(items.Contains(5))
        Assert.Empty(items)
        items.Add(3)
        ' MoveNext keeps returning False at the end, and Reset starts the enumerator again from
        ' the first item.
        Dim walker As IEnumerator(Of Integer) = items.GetEnumerator()
        Assert.True(walker.MoveNext())
        Assert.Equal(3, walker.Current)
        Assert.False(walker.MoveNext())
        Assert.False(walker.MoveNext())
        walker.Reset()
        Assert.True(walker.MoveNext())
    End Sub

    <Fact>
    Public Sub StripedBufferTakesNewestItemOfTheFoldedStripe()
        ' The stripe argument is folded by the three stripes: 0, 3 and 6 share one stripe, 1 and 4
        ' share another, and 2 is a third.
        Dim buffer As New RangeSetTests.StripedBuffer(Of Integer)(3)
        buffer.Add(1, 0)
        buffer.Add(2, 3)
        buffer.Add(3, 1)
        Dim item As Integer
        ' Stripe 0 holds 1 and then 2, so a take returns the newer item, 2, first.
        Assert.True(buffer.TryTake(item, 6))
        Assert.Equal(2, item)
        Assert.True(buffer.TryTake(item, 0))
        Assert.Equal(1, item)
        ' A failed take leaves item at its previous value.
        Assert.False(buffer.TryTake(item, 0))
        Assert.Equal(1, item)
        Assert.False(buffer.TryTake(item, 2))
        Assert.True(buffer.TryTake(item, 4))
        Assert.Equal(3, item)
        ' Past the first capacity of 1024, through both AddRange and Add.
        buffer.AddRange(New List(Of Integer)(), 2)
        buffer.AddRange(Enumerable.Range(1, 1000).ToList(), 2)
        ' Stripes 2, 5 and 8 all fold to stripe 2.
        buffer.AddRange(Enumerable.Range(1001, 3000).ToList(), 5)
        For value As Integer = 4001 To 5000
            buffer.Add(value, 8)
        Next
        ' All 5000 items sit in one stripe, so they come back newest first, from 5000 down to 1,
        ' and the stripe is then empty.
        For expected As Integer = 5000 To 1 Step -1
            Assert.True(buffer.TryTake(item, 2))
            Assert.Equal(expected, item)
        Next
        Assert.False(buffer.TryTake(item, 2))
    End Sub

    <Fact>
    Public Sub FrequencyCounterKeepsTheFirstItemToReachTheHighestTotal()
        Dim counter As New RangeSetTests.FrequencyCounter(Of String)()
        Assert.Null(counter.GetMostFrequent())
        ' A negative total alone does not make "a" the most frequent.
        counter.Increment("a", -1)
        Assert.Null(counter.GetMostFrequent())
        counter.Increment("a", 5)
        ' "a" is at 4 after -1 + 5, "b" ties at 4, and the tie keeps "a", which got there first.
        counter.Increment("b", 4)
        Assert.Equal("a", counter.GetMostFrequent())
        counter.Increment("b", 1)
        Assert.Equal("b", counter.GetMostFrequent())
        ' "b" drops to 2 but is still returned: "c" only ties the highest total of 5 that "b"
        ' reached, and lowering "b" does not hand on the lead.
        counter.Increment("b", -3)
        counter.Increment("c", 5)
        Assert.Equal("b", counter.GetMostFrequent())
        ' "a" reaches 6, above the best of 5, and takes over.
        counter.Increment("a", 2)
        Assert.Equal("a", counter.GetMostFrequent())
        Assert.Equal(3, counter.GetDistinctCount())
    End Sub
End Class
