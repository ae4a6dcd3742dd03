' Provides in-memory collections over standard .NET lists, dictionaries and hash sets, checked at
' run time with Trace.Assert. RangeSet stores a set of Long values as a sorted flat list of
' inclusive first/last pairs and finds its place in that list with BinarySearch and index parity.
' PartitionedSet and PartitionedDictionary spread their entries over several hash tables, each
' capped at 2097152 entries, and scan them in order. DualKeyMap builds on two
' PartitionedDictionary instances and moves a first key between them as its number of second keys
' crosses one. StripedBuffer keeps one locked list per stripe, and FrequencyCounter tracks a
' leading item as counts grow. The module constructor and the RangeSet shared constructor run
' assertion checks when first used, and TestRangeSetOperations runs more checks when it is called.
Imports System.Reflection
Imports System.Xml

Module RangeSetTests

    ''' <summary>
    ''' Runs once, before the module's members are first used. It walks DualKeyMap through its
    ''' storage changes: first keys 1 and 2 each start as a single entry. Adding (1,2) moves key 1
    ''' into a sorted list. Removing (1,1) and then (1,2) collapses key 1 back to a single entry and
    ''' then to nothing, and the count is checked at every step.
    ''' </summary>
    Sub New()
        Dim map As New DualKeyMap(Of Integer)()
        Trace.Assert(map.GetCount() = 0)
        map.Add(1, 1, 1)
        Trace.Assert(map.GetCount() = 1)
        Dim value As Integer
        Trace.Assert(map.TryGetElement(1, 1, value))
        Trace.Assert(value = 1)
        map.Add(2, 1, 2)
        Trace.Assert(map.GetCount() = 2)
        Trace.Assert(map.TryGetElement(2, 1, value))
        Trace.Assert(value = 2)
        ' A second key under first key 1 forces the move from the single-entry store to the
        ' sorted-list store.
        map.Add(1, 2, 3)
        Trace.Assert(map.GetCount() = 3)
        Trace.Assert(map.TryGetElement(1, 2, value))
        Trace.Assert(value = 3)
        ' Leaves one pair under key 1, so Remove turns the list back into a single entry and the
        ' lookup of (1,2) must still return 3.
        map.Remove(1, 1)
        Trace.Assert(map.GetCount() = 2)
        Trace.Assert(Not map.TryGetElement(1, 1, value))
        Trace.Assert(map.TryGetElement(1, 2, value))
        Trace.Assert(value = 3)
        map.Remove(1, 2)
        Trace.Assert(map.GetCount() = 1)
        Trace.Assert(Not map.TryGetElement(1, 1, value))
        Trace.Assert(Not map.TryGetElement(1, 2, value))
        map.Remove(2, 1)
        Trace.Assert(map.GetCount() = 0)
    End Sub

    ''' <summary>
    ''' Checks that a set holding 1..10 gives the same ContainsRange answers after a range above it
    ''' (100..199) and one below it (-200..-101) are added. Inserting those pairs must not shift
    ''' which pair the searches land on. The span 5..14 runs past 10 and 11..20 starts in the gap
    ''' after it, so both must fail.
    ''' </summary>
    Friend Sub TestRangeSetOperations()
        Dim ranges As New RangeSet
        ranges.AddRange(1, 10)
        Trace.Assert(ranges.ContainsRange(1, 10))
        Trace.Assert(ranges.ContainsRange(2, 9))
        Trace.Assert(ranges.ContainsRange(1, 9))
        Trace.Assert(ranges.ContainsRange(2, 7))
        Trace.Assert(Not ranges.ContainsRange(5, 10))
        Trace.Assert(Not ranges.ContainsRange(11, 10))
        ranges.AddRange(100, 100)
        Trace.Assert(ranges.ContainsRange(1, 10))
        Trace.Assert(ranges.ContainsRange(2, 9))
        Trace.Assert(ranges.ContainsRange(1, 9))
        Trace.Assert(ranges.ContainsRange(2, 7))
        Trace.Assert(Not ranges.ContainsRange(5, 10))
        Trace.Assert(Not ranges.ContainsRange(11, 10))
        ' Length 100 from -200 ends at -101, so the new pair is inserted at the very front of
        ' Bounds.
        ranges.AddRange(-200, 100)
        Trace.Assert(ranges.ContainsRange(1, 10))
        Trace.Assert(ranges.ContainsRange(2, 9))
        Trace.Assert(ranges.ContainsRange(1, 9))
        Trace.Assert(ranges.ContainsRange(2, 7))
        Trace.Assert(Not ranges.ContainsRange(5, 10))
        Trace.Assert(Not ranges.ContainsRange(11, 10))
    End Sub

    ''' <summary>
    ''' Accumulates a Long total per item and, as each increment arrives, records the item whose
    ''' total has just risen above every earlier maximum.
    ''' </summary>
    Friend NotInheritable Class FrequencyCounter(Of T)
        Private _maxCount As Long = 0
        ''' <summary>
        ''' Stays at the default value of T until some total exceeds zero, because _maxCount starts
        ''' at 0.
        ''' </summary>
        Private _mostFrequent As T
        Private ReadOnly _counts As New Dictionary(Of T, Long)
        ''' <summary>
        ''' Counts every item that was ever incremented, including any whose total has come back to
        ''' zero.
        ''' </summary>
        Friend Function GetDistinctCount() As Integer
            Return _counts.Count
        End Function
        Friend Sub Increment(ByVal item As T, ByVal amount As Long)
            Dim current As Long = 0
            ' TryGetValue already yields zero on a miss; the explicit reset makes an unseen item
            ' start from zero either way.
            If Not _counts.TryGetValue(item, current) Then
                current = 0
            End If
            Dim total As Long = current + amount
            _counts(item) = total
            ' The comparison is strictly greater, so on a tie the item that reached the total
            ' first keeps its place. For example, a+3 and then b+3 leaves a as the leader, and a
            ' further b+1 lets b take over at 4. _maxCount only rises, so a negative amount that
            ' lowers the leader's total leaves the answer unchanged.
            If total > _maxCount Then
                _maxCount = total
                _mostFrequent = item
            End If
        End Sub
        Friend Function GetMostFrequent() As T
            Return _mostFrequent
        End Function

    End Class

    ''' <summary>
    ''' A set whose items are spread over a list of HashSet partitions. A partition takes items only
    ''' while it holds fewer than 2097152, after which a new partition is opened. Every lookup scans
    ''' the partitions in order, so its cost grows with the number of partitions.
    ''' </summary>
    Friend NotInheritable Class PartitionedSet(Of T)
        Implements IEnumerable(Of T)
        Private ReadOnly _partitions As New List(Of HashSet(Of T))
        Friend Sub Add(ByVal item As T)
            ' The membership check across all partitions comes first because each HashSet only
            ' rejects duplicates within itself. Without it, one item could end up in two
            ' partitions.
            If Not Contains(item) Then
                If _partitions.Count = 0 Then
                    _partitions.Add(New HashSet(Of T))
                    _partitions(0).Add(item)
                Else
                    ' The item goes into the first partition below the cap; a new partition is
                    ' opened only when all existing ones are full.
                    For i As Integer = 0 To _partitions.Count - 1
                        If _partitions(i).Count < 2097152L Then
                            _partitions(i).Add(item)
                            Return
                        End If
                    Next
                    Dim newPartition As New HashSet(Of T)
                    newPartition.Add(item)
                    _partitions.Add(newPartition)
                End If
            End If
        End Sub
        Friend Function Contains(ByVal item As T) As Boolean
            For i As Integer = 0 To _partitions.Count - 1
                If _partitions(i).Contains(item) Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Drops the partitions themselves, so the next Add starts again with a fresh first
        ''' partition.
        ''' </summary>
        Friend Sub Clear()
            _partitions.Clear()
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            ' The enumerator receives its owner through an object initializer and reads the
            ' owner's partitions live on each call rather than copying them.
            Return New PartitionedSetEnumerator With {._owner = Me}
        End Function
        Private Function GetEnumeratorNonGeneric() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>
        ''' Works as a state machine. _partitionIndex is -1 before the first MoveNext and ends at
        ''' the partition count, and _currentEnumerator reads the partition at that index.
        ''' </summary>
        Friend NotInheritable Class PartitionedSetEnumerator
            Implements IEnumerator(Of T)

            Friend _owner As PartitionedSet(Of T)
            Friend _partitionIndex As Integer = -1
            Friend _currentEnumerator As IEnumerator(Of T) = Nothing
            Friend _current As T = Nothing
            Public ReadOnly Property Current As T Implements IEnumerator(Of T).Current
                Get
                    Return _current
                End Get
            End Property
            Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
                Get
                    Return _current
                End Get
            End Property
            ''' <summary>
            ''' Returns to the state before the first MoveNext, so the next call starts again at
            ''' partition 0.
            ''' </summary>
            Public Sub Reset() Implements IEnumerator.Reset
                _partitionIndex = -1
                _currentEnumerator = Nothing
                _current = Nothing
            End Sub
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                ' Tries to continue inside the current partition before moving to the next one.
                If _currentEnumerator IsNot Nothing Then
                    If _currentEnumerator.MoveNext Then
                        _current = _currentEnumerator.Current
                        Return True
                    End If
                End If
                ' Once the index has passed the last partition it stays there, so calls after the
                ' end keep returning False without advancing.
                If _partitionIndex >= _owner._partitions.Count Then
                    Return False
                Else
                    _partitionIndex += 1
                    If _partitionIndex >= _owner._partitions.Count Then
                        _currentEnumerator = Nothing
                        _current = Nothing
                        Return False
                    Else
                        _currentEnumerator = _owner._partitions(_partitionIndex).GetEnumerator
                        _current = Nothing
                        ' The recursive call reads from the new partition and passes through any
                        ' empty partitions after it, one call level per partition.
                        Return MoveNext()
                    End If
                End If
            End Function
            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Splits a collection into stripes, each with its own lock object, list, item count and
    ''' tracked capacity, so callers working on different stripes don't contend. Items leave each
    ''' stripe last-in, first-out.
    ''' </summary>
    Friend NotInheritable Class StripedBuffer(Of T)
        Private ReadOnly _stripeCount As Integer
        Private ReadOnly _locks() As Numerics.StripeLock = {}
        Private ReadOnly _lists() As List(Of T) = {}
        Private ReadOnly _counts() As Integer = {}
        Private ReadOnly _capacities() As Integer = {}
        Friend Sub New(ByVal stripeCount As Integer)
            If stripeCount = -1 Then
                ' With -1, the stripe count is half the smaller of AppUtil.WorkerCount and
                ' AppUtil.GetMinWorkerThreads, never below 1. For example, 8 and 6 give 3.
                Dim halfCount As Integer = Math.Min(AppUtil.WorkerCount \ 2, AppUtil.GetMinWorkerThreads \ 2)
                _stripeCount = Math.Max(halfCount, 1)
            Else
                _stripeCount = stripeCount
            End If
            ' ReDim is allowed on these ReadOnly arrays because it runs inside the constructor.
            ' All four arrays are indexed by the same stripe number.
            ReDim _locks(_stripeCount - 1)
            ReDim _lists(_stripeCount - 1)
            ReDim _counts(_stripeCount - 1)
            ReDim _capacities(_stripeCount - 1)
            For i As Integer = 0 To _stripeCount - 1
                _locks(i) = New Numerics.StripeLock
                ' Each list starts with room for 1024 items, matching the tracked capacity, so the
                ' growth check in Add sees the list's real size.
                _lists(i) = New List(Of T)(1024)
                _counts(i) = 0
                _capacities(i) = 1024
            Next
        End Sub
        ''' <summary>
        ''' Takes each stripe's lock in turn rather than all at once, so while other threads add or
        ''' take, the totals can mix states from different moments. It logs entry 9 with the item
        ''' type name, total capacity, total count and the fill ratio.
        ''' </summary>
        Friend Sub ReportStatistics()
            Dim totalCount As Integer = 0
            Dim totalCapacity As Integer = 0
            For i As Integer = 0 To _stripeCount - 1
                SyncLock _locks(i)
                    totalCapacity += _capacities(i)
                    totalCount += _counts(i)
                End SyncLock
            Next
            Logger.LogNumbered(9, GetType(T).FullName, totalCapacity, totalCount, CDbl(totalCount) / CDbl(totalCapacity))
        End Sub
        Friend Sub Add(ByVal item As T, ByVal stripe As Integer)
            ' Folds any stripe number onto the existing stripes; for example, 13 with 4 stripes
            ' goes to stripe 1.
            stripe = stripe Mod _stripeCount
            SyncLock _locks(stripe)
                Dim count As Integer = _counts(stripe)
                Dim capacity As Integer = _capacities(stripe)
                Dim list As List(Of T) = _lists(stripe)
                Trace.Assert(capacity >= count)
                ' Grows the list only when the tracked count reaches the tracked capacity, from
                ' 1024 to 3072 and then to 7168, so List never resizes on its own.
                If capacity = count Then
                    capacity = capacity * 2 + 1024
                    _capacities(stripe) = capacity
                    list.Capacity = capacity
                End If
                list.Add(item)
                _counts(stripe) = count + 1
            End SyncLock
        End Sub
        ''' <summary>
        ''' Appends a whole batch under a single lock acquisition. An empty batch returns before
        ''' touching any stripe.
        ''' </summary>
        Friend Sub AddRange(ByVal items As List(Of T), ByVal stripe As Integer)
            Dim capacity As Integer
            Dim itemCount As Integer = items.Count
            If itemCount <> 0 Then
                stripe = stripe Mod _stripeCount
                SyncLock _locks(stripe)
                    Dim count As Integer = _counts(stripe)
                    capacity = _capacities(stripe)
                    Dim list As List(Of T) = _lists(stripe)
                    ' Repeats the growth step until the batch fits. For example, with count 1000,
                    ' capacity 1024 and 5000 new items, the capacity grows to 3072 and then to
                    ' 7168.
                    While capacity < count + itemCount
                        capacity = capacity * 2 + 1024
                        _capacities(stripe) = capacity
                        list.Capacity = capacity
                    End While
                    Trace.Assert(capacity >= count)
                    For i As Integer = 0 To itemCount - 1
                        list.Add(items(i))
                    Next
                    _counts(stripe) = count + itemCount
                End SyncLock
            End If
        End Sub
        ''' <summary>
        ''' Removes and returns the most recently added item of the stripe, so each stripe behaves
        ''' as a stack. On an empty stripe it returns False and leaves item unchanged.
        ''' </summary>
        Friend Function TryTake(ByRef item As T, ByVal stripe As Integer) As Boolean
            Dim index As Integer = stripe Mod _stripeCount
            Dim count As Integer
            SyncLock _locks(index)
                count = _counts(index)
                Dim list As List(Of T) = _lists(index)
                ' Returning from inside SyncLock still releases the lock.
                If count = 0 Then Return False
                item = list(count - 1)
                list.RemoveAt(count - 1)
                _counts(index) = count - 1
            End SyncLock
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Maps a pair of ULong keys to a value. A first key with exactly one second key lives in
    ''' _singles as a SingleEntry; with two or more, it lives in _multiples as a SortedList ordered
    ''' by second key. A first key is never in both stores, and every list in _multiples holds at
    ''' least two pairs.
    ''' </summary>
    <DefaultMember("Element")>
    Friend NotInheritable Class DualKeyMap(Of T)
        Private ReadOnly _singles As New PartitionedDictionary(Of ULong, SingleEntry)
        Private ReadOnly _multiples As New PartitionedDictionary(Of ULong, SortedList(Of ULong, T))
        ''' <summary>
        ''' Counts pairs, not first keys. Add and Remove adjust it before their lookups run.
        ''' </summary>
        Private _count As Integer = 0
        Friend Function GetCount() As Integer
            Return _count
        End Function
        ''' <summary>
        ''' Throws KeyNotFoundException when the first key is absent or has no entry for the second
        ''' key; TryGetElement is the form that doesn't throw.
        ''' </summary>
        Friend Function GetElement(ByVal key1 As ULong, ByVal key2 As ULong) As T
            Dim result As T
            Dim entry As SingleEntry = Nothing
            ' The single-entry store is checked first. Since a first key is never in both stores,
            ' a hit there settles the lookup.
            If _singles.TryGetValue(key1, entry) Then
                If entry.Key <> key2 Then
                    Throw New KeyNotFoundException
                End If
                result = entry.Value
            Else
                Dim list As SortedList(Of ULong, T) = Nothing
                If Not _multiples.TryGetValue(key1, list) Then
                    Throw New KeyNotFoundException
                End If
                Dim found As T
                If Not list.TryGetValue(key2, found) Then
                    Throw New KeyNotFoundException
                End If
                result = found
            End If
            Return result
        End Function
        Friend Sub Remove(ByVal key1 As ULong, ByVal key2 As ULong)
            _count -= 1
            Dim entry As SingleEntry = Nothing
            If _singles.TryGetValue(key1, entry) Then
                If entry.Key <> key2 Then
                    Throw New KeyNotFoundException
                End If
                _singles.Remove(key1)
                Return
            End If
            Dim list As SortedList(Of ULong, T) = Nothing
            If Not _multiples.TryGetValue(key1, list) Then
                Throw New KeyNotFoundException
            End If
            If Not list.Remove(key2) Then
                Throw New KeyNotFoundException
            End If
            ' A list holds at least two pairs, so at least one remains after a removal. When
            ' exactly one is left, it moves back to _singles, which keeps the two-or-more rule for
            ' lists.
            If list.Count <= 1 Then
                Trace.Assert(list.Count = 1)
                entry = New SingleEntry(list.Keys(0), list.Values(0))
                _singles.Add(key1, entry)
                _multiples.Remove(key1)
            End If
        End Sub
        ''' <summary>
        ''' Handles three cases. If the first key already has a list, the pair joins it. If the
        ''' first key has a single entry, both pairs move into a new list. Otherwise the first key
        ''' is new and gets a single entry. A second key that is already present makes the
        ''' SortedList Add call throw ArgumentException.
        ''' </summary>
        Friend Sub Add(ByVal key1 As ULong, ByVal key2 As ULong, ByVal value As T)
            _count += 1
            Dim list As SortedList(Of ULong, T) = Nothing
            If _multiples.TryGetValue(key1, list) Then
                list.Add(key2, value)
            ElseIf _singles.ContainsKey(key1) Then
                list = New SortedList(Of ULong, T)
                _multiples.Add(key1, list)
                Dim existing As SingleEntry = _singles(key1)
                list.Add(existing.Key, existing.Value)
                list.Add(key2, value)
                _singles.Remove(key1)
            Else
                Dim entry As New SingleEntry(key2, value)
                ' The indexer adds the key here, since the key is in neither store.
                _singles(key1) = entry
            End If
        End Sub
        ''' <summary>
        ''' Returns False instead of throwing when either key is missing. On a miss, value is either
        ''' left unchanged or reset to its default by the SortedList lookup, so read it only after
        ''' True.
        ''' </summary>
        Friend Function TryGetElement(ByVal key1 As ULong, ByVal key2 As ULong,
                                      ByRef value As T) As Boolean
            Dim entry As SingleEntry = Nothing
            If _singles.TryGetValue(key1, entry) Then
                If entry.Key <> key2 Then Return False
                value = entry.Value
                Return True
            End If
            Dim list As SortedList(Of ULong, T) = Nothing
            If Not _multiples.TryGetValue(key1, list) Then Return False
            Return list.TryGetValue(key2, value)
        End Function

        ''' <summary>
        ''' Holds the only second key of a first key together with its value.
        ''' </summary>
        Friend NotInheritable Class SingleEntry
            Friend Value As T
            Friend Key As ULong
            Public Sub New(ByVal entryKey As ULong, ByVal entryValue As T)
                Me.Key = entryKey
                Me.Value = entryValue
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' A dictionary spread over several Dictionary partitions of at most 2097152 entries each, with
    ''' every key in exactly one partition. Lookups, updates and removals scan the partitions in
    ''' order until they find the key. Add fills the first partition with room before opening a new
    ''' one with initial capacity 1000.
    ''' </summary>
    Friend NotInheritable Class PartitionedDictionary(Of TKey, TValue)
        Implements IDictionary(Of TKey, TValue)

        Private ReadOnly _partitions As New List(Of Dictionary(Of TKey, TValue))
        Public ReadOnly Property Count As Integer Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Count
            Get
                ' Sums in a Long, and CInt throws OverflowException if the total exceeds
                ' Integer.MaxValue.
                Dim total As Long = 0
                For i As Integer = 0 To _partitions.Count - 1
                    total += _partitions(i).Count
                Next
                Return CInt(total)
            End Get
        End Property
        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).IsReadOnly
            Get
                Return False
            End Get
        End Property
        Default Public Property Item(ByVal key As TKey) As TValue Implements IDictionary(Of TKey, TValue).Item
            Get
                ' Key Is Nothing can only be True for reference types or Nullable; for other value
                ' types this check never fires.
                If key Is Nothing Then Throw New ArgumentNullException
                Dim found As TValue = Nothing
                For i As Integer = 0 To _partitions.Count - 1
                    If _partitions(i).TryGetValue(key, found) Then
                        Return found
                    End If
                Next
                Throw New KeyNotFoundException
            End Get
            Set(ByVal value As TValue)
                If key Is Nothing Then Throw New ArgumentNullException
                ' Overwrites the value in the partition that already holds the key, so an update
                ' never moves an entry or changes any partition's count.
                For i As Integer = 0 To _partitions.Count - 1
                    If _partitions(i).ContainsKey(key) Then
                        _partitions(i)(key) = value
                        Return
                    End If
                Next
                ' A new key goes through Add, which repeats the membership scan before choosing a
                ' partition.
                Add(key, value)
            End Set
        End Property
        Public ReadOnly Property Keys() As ICollection(Of TKey) Implements IDictionary(Of TKey, TValue).Keys
            Get
                ' Builds a new list from the partitions at this moment, one partition after
                ' another, so later changes to the dictionary don't show up in it.
                Dim allKeys As New List(Of TKey)(Count)
                For Each partition As Dictionary(Of TKey, TValue) In _partitions
                    allKeys.AddRange(partition.Keys)
                Next
                Return allKeys
            End Get
        End Property
        Public ReadOnly Property Values() As ICollection(Of TValue) Implements IDictionary(Of TKey, TValue).Values
            Get
                Dim allValues As New List(Of TValue)(Count)
                For Each partition As Dictionary(Of TKey, TValue) In _partitions
                    allValues.AddRange(partition.Values)
                Next
                Return allValues
            End Get
        End Property
        Public Sub Add(ByVal item As KeyValuePair(Of TKey, TValue)) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Add
            Add(item.Key, item.Value)
        End Sub
        Public Sub Add(ByVal key As TKey, ByVal value As TValue) Implements IDictionary(Of TKey, TValue).Add
            ' The cross-partition check is needed because each Dictionary only rejects keys it
            ' holds itself. A duplicate in any partition raises ArgumentException.
            If ContainsKey(key) Then Throw New ArgumentException
            For i As Integer = 0 To _partitions.Count - 1
                If _partitions(i).Count < 2097152 Then
                    _partitions(i).Add(key, value)
                    Return
                End If
            Next
            ' Reached only when every partition is at the cap, or when there are no partitions
            ' yet.
            _partitions.Add(New Dictionary(Of TKey, TValue)(1000))
            _partitions(_partitions.Count - 1).Add(key, value)
        End Sub
        ''' <summary>
        ''' Removes the partitions themselves; ClearEntries empties them instead and keeps them in
        ''' the list.
        ''' </summary>
        Public Sub Clear() Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Clear
            _partitions.Clear()
        End Sub
        ''' <summary>
        ''' Keeps every partition, so later adds refill partition 0 first, then partition 1, and so
        ''' on.
        ''' </summary>
        Friend Sub ClearEntries()
            For i As Integer = 0 To _partitions.Count - 1
                _partitions(i).Clear()
            Next
        End Sub
        Public Sub CopyTo(ByVal array() As KeyValuePair(Of TKey, TValue), ByVal arrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).CopyTo
            ' Copies each partition at a running offset, so the array receives partition 0's pairs
            ' first. The array needs room for Count pairs starting at arrayIndex.
            Dim offset As Integer = arrayIndex
            For i As Integer = 0 To _partitions.Count - 1
                CType(_partitions(i), ICollection(Of KeyValuePair(Of TKey, TValue))).CopyTo(array, offset)
                offset += _partitions(i).Count
            Next
        End Sub
        ''' <summary>
        ''' Matches both the key and the value, using each partition's own pair lookup.
        ''' </summary>
        Public Function Contains(ByVal item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Contains
            For i As Integer = 0 To _partitions.Count - 1
                If _partitions(i).Contains(item) Then
                    Return True
                End If
            Next
            Return False
        End Function
        Public Function ContainsKey(ByVal key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).ContainsKey
            For i As Integer = 0 To _partitions.Count - 1
                If _partitions(i).ContainsKey(key) Then
                    Return True
                End If
            Next
            Return False
        End Function
        Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
            Return New PartitionedDictionaryEnumerator() With {._owner = Me}
        End Function
        ''' <summary>
        ''' Removes by key alone; the value in item is not compared.
        ''' </summary>
        Public Function Remove(ByVal item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Remove
            Return Remove(item.Key)
        End Function
        Public Function Remove(ByVal key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).Remove
            If key Is Nothing Then Throw New ArgumentNullException
            For i As Integer = 0 To _partitions.Count - 1
                If _partitions(i).ContainsKey(key) Then
                    Return _partitions(i).Remove(key)
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' A partition that misses resets value to its default, so on False value holds the default
        ''' of TValue.
        ''' </summary>
        Public Function TryGetValue(ByVal key As TKey, ByRef value As TValue) As Boolean Implements IDictionary(Of TKey, TValue).TryGetValue
            If key Is Nothing Then Throw New ArgumentNullException
            For i As Integer = 0 To _partitions.Count - 1
                If _partitions(i).TryGetValue(key, value) Then
                    Return True
                End If
            Next
            Return False
        End Function
        Private Function GetEnumeratorNonGeneric() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        ''' <summary>
        ''' Skips the duplicate scan and null check that Add performs, so the caller must know the
        ''' key is absent from every partition. Otherwise, a key held in a full partition would be
        ''' stored a second time in a later one.
        ''' </summary>
        Friend Sub AddInternal(ByVal key As TKey, ByVal value As TValue)
            For i As Integer = 0 To _partitions.Count - 1
                If _partitions(i).Count < 2097152 Then
                    _partitions(i).Add(key, value)
                    Return
                End If
            Next
            _partitions.Add(New Dictionary(Of TKey, TValue)(1000))
            _partitions(_partitions.Count - 1).Add(key, value)
        End Sub

        ''' <summary>
        ''' Walks the partitions in list order with the same state machine as
        ''' PartitionedSetEnumerator. Current holds a default pair before the first MoveNext and
        ''' after the end.
        ''' </summary>
        Friend NotInheritable Class PartitionedDictionaryEnumerator
            Implements IEnumerator(Of KeyValuePair(Of TKey, TValue))

            Friend _owner As PartitionedDictionary(Of TKey, TValue)
            Friend _partitionIndex As Integer = -1
            Friend _currentEnumerator As IEnumerator(Of KeyValuePair(Of TKey, TValue)) = Nothing
            Friend _current As New KeyValuePair(Of TKey, TValue)
            Public ReadOnly Property Current As KeyValuePair(Of TKey, TValue) Implements IEnumerator(Of KeyValuePair(Of TKey, TValue)).Current
                Get
                    Return _current
                End Get
            End Property
            Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
                Get
                    Return _current
                End Get
            End Property
            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
            Public Sub Reset() Implements IEnumerator.Reset
                _partitionIndex = -1
                _currentEnumerator = Nothing
                _current = New KeyValuePair(Of TKey, TValue)
            End Sub
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                If _currentEnumerator IsNot Nothing Then
                    If _currentEnumerator.MoveNext Then
                        _current = _currentEnumerator.Current
                        Return True
                    End If
                End If
                ' Stops advancing once past the last partition, so repeated calls after the end
                ' return False.
                If _partitionIndex >= _owner._partitions.Count Then
                    Return False
                End If
                _partitionIndex += 1
                If _partitionIndex >= _owner._partitions.Count Then
                    _currentEnumerator = Nothing
                    _current = New KeyValuePair(Of TKey, TValue)
                    Return False
                End If
                _currentEnumerator = _owner._partitions(_partitionIndex).GetEnumerator
                _current = New KeyValuePair(Of TKey, TValue)
                ' The recursion passes over empty partitions until one yields a pair or the
                ' partitions run out.
                Return MoveNext()
            End Function
        End Class
    End Class

    ''' <summary>
    ''' A set of Long values stored as inclusive ranges. Bounds is a flat sorted list in which each
    ''' even index holds a range's first value and the next odd index its last, so {1..10, 100..199}
    ''' is stored as [1, 10, 100, 199]. A one-value range appears as two equal entries, and AddRange
    ''' merges ranges that overlap or touch. Queries find their place with BinarySearch and read the
    ''' parity of the resulting index.
    ''' </summary>
    Friend NotInheritable Class RangeSet
        Implements IEnumerable(Of LongRange)
        ''' <summary>
        ''' KeepResidue and Dilate replace this list outright, so code holding an earlier reference
        ''' to Bounds keeps the old list.
        ''' </summary>
        Friend Bounds As List(Of Long) = Nothing
        ''' <summary>
        ''' Cached count of values, where -1 marks it stale. Every change to Bounds must reset it.
        ''' </summary>
        Private _cardinality As Long = -1

        ''' <summary>
        ''' Checks run once before the type is first used, on the set {0..9, 20..29}. They count
        ''' values inside, across and between the ranges. KeepResidue with modulus 10 must then
        ''' leave the bounds unchanged, and Dilate with modulus 11 must leave the single range
        ''' 0..32.
        ''' </summary>
        Shared Sub New()

            Dim testSet As New RangeSet
            testSet.AddRange(0, 10)
            testSet.AddRange(20, 10)
            Trace.Assert(testSet.CountInRange(0, 1) = 1)
            Trace.Assert(testSet.CountInRange(1, 1) = 1)
            Trace.Assert(testSet.CountInRange(10, 1) = 0)
            Trace.Assert(testSet.CountInRange(10, 9) = 0)
            Trace.Assert(testSet.CountInRange(10, 10) = 0)
            ' The span 11..20 reaches only value 20 of the second range, so the count is 1.
            Trace.Assert(testSet.CountInRange(11, 10) = 1)
            ' The span 0..11 covers all ten values of 0..9 and ends before 20.
            Trace.Assert(testSet.CountInRange(0, 12) = 10)
            Trace.Assert(testSet.CountInRange(15, 100) = 10)
            testSet.KeepResidue(0, 10)
            Trace.Assert(testSet.Bounds(0) = 0)
            Trace.Assert(testSet.Bounds(1) = 9)
            Trace.Assert(testSet.Bounds(2) = 20)
            Trace.Assert(testSet.Bounds(3) = 29)
            testSet.Dilate(0, 11)
            Trace.Assert(testSet.Bounds(0) = 0)
            Trace.Assert(testSet.Bounds(1) = 32)
        End Sub

        ''' <summary>
        ''' Reserves room for 16 ranges.
        ''' </summary>
        Public Sub New()
            Bounds = New List(Of Long)(32)
        End Sub
        ''' <summary>
        ''' Reserves two bounds for each expected range.
        ''' </summary>
        Public Sub New(ByVal rangeCount As Integer)
            Bounds = New List(Of Long)(2 * rangeCount)
        End Sub
        ''' <summary>
        ''' Sums last - first + 1 over the pairs, so [1, 10, 100, 199] gives 10 + 100 = 110. The
        ''' result is kept until a change resets the cache.
        ''' </summary>
        Friend Function GetCardinality() As Long
            If _cardinality < 0 Then
                _cardinality = 0
                For i As Integer = 0 To Bounds.Count - 1 Step 2
                    _cardinality += Bounds(i + 1) - Bounds(i) + 1
                Next
            End If
            Return _cardinality
        End Function
        ''' <summary>
        ''' Fast path for values added in ascending order. A value equal to the current maximum is
        ''' already present, and maximum + 1 extends the last range in place; any other value goes
        ''' through AddRange as a one-value range.
        ''' </summary>
        Friend Sub Add(ByVal value As Long)
            Dim count As Integer = Bounds.Count
            If count > 0 Then
                ' CInt throws OverflowException when the maximum lies outside the Integer range.
                Dim last As Integer = CInt(Bounds(count - 1))
                If last = value Then Return
                If last + 1 = value Then
                    _cardinality = -1
                    Bounds(count - 1) = value
                    Return
                End If
            End If
            AddRange(value, 1)
        End Sub
        ''' <summary>
        ''' Logs entry 10 with the range count and label, then entry 11 for each range with its
        ''' index, first value, last value and length, and finally entry 12.
        ''' </summary>
        Friend Sub DebugDump(ByVal label As String)
            Logger.LogNumbered(10, Bounds.Count \ 2, label)
            For i As Integer = 0 To Bounds.Count \ 2 - 1
                Logger.LogNumbered(11, i, Bounds(i * 2), Bounds(i * 2 + 1), Bounds(i * 2 + 1) - Bounds(i * 2) + 1)
            Next
            Logger.LogNumbered(12, Bounds.Count \ 2, label)
        End Sub
        Friend Sub Remove(ByVal value As Long)
            RemoveRange(value, 1)
        End Sub
        Friend Sub Add(ByVal range As LongRange)
            AddRange(range.GetStart(), range.GetLength())
        End Sub
        Friend Sub Remove(ByVal range As LongRange)
            RemoveRange(range.GetStart(), range.GetLength())
        End Sub
        ''' <summary>
        ''' Adds first..last and merges it with every range it overlaps or touches. The merged start
        ''' ends up at startIndex and the merged end at endIndex, and everything between them is
        ''' then removed. For example, adding 11..15 to [1, 10, 100, 199] finds 10 just before 11,
        ''' so startIndex is 0. It inserts 15 twice to give [1, 10, 15, 15, 100, 199] with endIndex
        ''' 3, then removes indexes 1 and 2, leaving [1, 15, 100, 199].
        ''' </summary>
        Friend Sub AddRange(ByVal start As Long, ByVal length As Long)
            ' A zero length adds nothing and leaves the cache valid.
            If length = 0 Then Return
            _cardinality = -1
            Trace.Assert((Bounds.Count And 1) = 0)
            If Bounds.Count = 0 Then
                Bounds.Add(start)
                Bounds.Add(start + length - 1)
                Return
            End If
            Dim first As Long = start
            Dim last As Long = start + length - 1
            Dim startIndex As Integer = Bounds.BinarySearch(first)
            ' First equals an existing bound. A start is kept as it is; an end means first is
            ' already that range's last value, so the merge starts at that range's start.
            If startIndex >= 0 Then
                If startIndex Mod 2 <> 0 Then
                    startIndex -= 1
                End If
            Else
                ' Xor -1 is the bitwise complement, which turns the negative BinarySearch result
                ' into the insertion index. An even insertion index means first falls in a gap,
                ' and an odd one means it falls inside a range.
                startIndex = startIndex Xor -1
                If startIndex Mod 2 = 0 Then
                    ' The previous range ends at first - 1, so the new values continue it and the
                    ' merge starts at that range's start.
                    If startIndex > 0 AndAlso Bounds(startIndex - 1) = first - 1 Then
                        startIndex -= 2
                    ElseIf length = 1 AndAlso startIndex < Bounds.Count AndAlso Bounds(startIndex) = first + 1 Then
                        ' A one-value range that touches the next range's start lowers that start.
                        Bounds(startIndex) = first
                        Return
                    Else
                        ' Inserts first twice, as a complete pair, so startIndex points at a start
                        ' and the number of bounds stays even until the final removal.
                        EnsureCapacity()
                        Bounds.Insert(startIndex, first)
                        Bounds.Insert(startIndex, first)
                    End If
                Else
                    ' First lies inside a range, so the merge starts at that range's start.
                    startIndex -= 1
                End If
            End If
            Dim endIndex As Integer = Bounds.BinarySearch(last)
            ' Last equals an existing bound. A start means the range that begins at last joins the
            ' merge up to its end; an end is used as it is.
            If endIndex >= 0 Then
                If endIndex Mod 2 = 0 Then
                    endIndex += 1
                End If
            Else
                endIndex = endIndex Xor -1
                If endIndex Mod 2 = 0 Then
                    ' The next range starts at last + 1, so the merge runs to that range's end.
                    If endIndex < Bounds.Count AndAlso Bounds(endIndex) = last + 1 Then
                        endIndex += 1
                    Else
                        EnsureCapacity()
                        ' Inserts last twice and points endIndex at the second copy, which becomes
                        ' the merged end.
                        Bounds.Insert(endIndex, last)
                        Bounds.Insert(endIndex, last)
                        endIndex += 1
                    End If
                End If
            End If
            Trace.Assert((startIndex And 1) = 0)
            Trace.Assert(endIndex Mod 2 <> 0)
            Trace.Assert((Bounds.Count And 1) = 0)
            ' Keeps Bounds(startIndex) and Bounds(endIndex) and deletes everything between them,
            ' which drops the swallowed ranges and any duplicates inserted above.
            Bounds.RemoveRange(startIndex + 1, endIndex - startIndex - 1)
        End Sub
        ''' <summary>
        ''' Removes first..last by cutting the set at first - 1 and last + 1. Where a cut falls
        ''' inside a range, a pair of equal values is inserted: one copy becomes the new bound of
        ''' the part that is kept, and the other is deleted along with the removed values. For
        ''' example, removing 10..14 from [0, 29] gives [0, 9, 9, 29] with startIndex 2, then [0, 9,
        ''' 9, 15, 15, 29] with endIndex 3. Deleting indexes 2 and 3 leaves [0, 9, 15, 29].
        ''' </summary>
        Friend Sub RemoveRange(ByVal start As Long, ByVal length As Long)
            If Bounds.Count = 0 Then Return
            If length = 0 Then Return
            Dim first As Long = start
            Dim last As Long = start + length - 1
            ' The span lies entirely below or above the set, so nothing changes and the cache
            ' stays valid. This test also ensures that a search for first that misses lands before
            ' the last bound, so the read of Bounds(startIndex) below stays in range.
            If Bounds(0) > last OrElse Bounds(Bounds.Count - 1) < first Then Return
            _cardinality = -1
            Dim startIndex As Integer = Bounds.BinarySearch(first)
            If startIndex >= 0 Then
                ' A one-value range stores the same number twice, and stepping back makes
                ' startIndex its first copy, the range's start.
                If startIndex > 0 AndAlso Bounds(startIndex - 1) = first Then startIndex -= 1
                ' First equals a range's end, so that range is kept up to first - 1.
                If startIndex Mod 2 <> 0 Then
                    EnsureCapacity()
                    Bounds.InsertRange(startIndex, {first - 1, first - 1})
                    startIndex += 1
                End If
            Else
                startIndex = startIndex Xor -1
                If startIndex Mod 2 = 0 Then
                    ' First lies in a gap, and if the next range starts after last, no value in
                    ' the set is touched.
                    If Bounds(startIndex) > last Then
                        Return
                    End If
                Else
                    ' First lies inside a range, so first - 1 is inserted twice. The first copy
                    ' ends the left part that is kept, and startIndex moves to the second copy,
                    ' which is deleted.
                    EnsureCapacity()
                    Bounds.InsertRange(startIndex, {first - 1, first - 1})
                    startIndex += 1
                End If
            End If
            Dim endIndex As Integer = Bounds.BinarySearch(last)
            If endIndex >= 0 Then
                ' For a one-value range, this moves to the second copy, which is the range's end.
                If endIndex < Bounds.Count - 1 AndAlso Bounds(endIndex + 1) = last Then endIndex += 1
                ' Last equals a range's start, so the removal ends there. Last + 1 is inserted
                ' twice after it, and the second copy starts the rest of that range.
                If endIndex Mod 2 = 0 Then
                    EnsureCapacity()
                    Bounds.InsertRange(endIndex + 1, {last + 1, last + 1})
                    endIndex += 1
                End If
            Else
                endIndex = endIndex Xor -1
                ' Last lies in a gap, so the removal ends at the previous range's end.
                If endIndex Mod 2 = 0 Then
                    endIndex -= 1
                Else
                    EnsureCapacity()
                    ' Last lies inside a range. Inserting last + 1 twice at endIndex leaves
                    ' endIndex on the first copy, which is deleted, while the second copy starts
                    ' the rest of that range.
                    Bounds.InsertRange(endIndex, {last + 1, last + 1})
                End If
            End If
            Trace.Assert(endIndex >= startIndex)
            ' Deletes the block from startIndex to endIndex inclusive, which must leave an even
            ' number of bounds.
            Bounds.RemoveRange(startIndex, endIndex - startIndex + 1)
            Trace.Assert((Bounds.Count And 1) = 0)
        End Sub
        ''' <summary>
        ''' Returns the largest value, or 0 for an empty set, which looks the same as a set whose
        ''' maximum is 0. CInt throws for values outside the Integer range.
        ''' </summary>
        Friend Function GetMax() As Integer
            Dim count As Integer = Bounds.Count
            If count = 0 Then Return 0
            Return CInt(Bounds(count - 1))
        End Function
        ''' <summary>
        ''' Returns the smallest value, or 0 for an empty set.
        ''' </summary>
        Friend Function GetMin() As Integer
            If Bounds.Count > 0 Then
                Return CInt(Bounds(0))
            Else
                Return 0
            End If
        End Function
        ''' <summary>
        ''' Subtracts each range of other in turn, in ascending order.
        ''' </summary>
        Friend Sub Remove(ByVal other As RangeSet)
            For Each range As LongRange In other
                RemoveRange(range.GetStart(), range.GetLength())
            Next
        End Sub
        Friend Sub Add(ByVal other As RangeSet)
            For Each range As LongRange In other
                AddRange(range.GetStart(), range.GetLength())
            Next
        End Sub
        ''' <summary>
        ''' A value equal to any bound is in the set, because bounds are inclusive; otherwise an odd
        ''' insertion index means it lies between a start and its end. With [0, 9, 20, 29], the
        ''' value 5 gives insertion index 1 and is contained, while 15 gives 2 and is not.
        ''' </summary>
        Friend Function Contains(ByVal value As Long) As Boolean
            If Bounds.Count = 0 Then Return False
            Dim index As Integer = Bounds.BinarySearch(value)
            If index >= 0 Then
                Return True
            Else
                index = index Xor -1
                Return index Mod 2 = 1
            End If
        End Function
        ''' <summary>
        ''' Returns the whole range that holds value, or Nothing when value lies in a gap or the set
        ''' is empty.
        ''' </summary>
        Friend Function GetRangeContaining(ByVal value As Long) As LongRange
            If Bounds.Count = 0 Then
                Return Nothing
            End If
            Dim index As Integer = Bounds.BinarySearch(value)
            If index >= 0 Then
                ' Value is a start, so the range's end is the next bound; otherwise value is an
                ' end and the range's start is the previous bound.
                If index Mod 2 = 0 Then
                    Return New LongRange(Bounds(index), Bounds(index + 1) - Bounds(index) + 1)
                Else
                    Return New LongRange(Bounds(index - 1), Bounds(index) - Bounds(index - 1) + 1)
                End If
            Else
                index = index Xor -1
                If index Mod 2 = 0 Then
                    Return Nothing
                Else
                    Return New LongRange(Bounds(index - 1), Bounds(index) - Bounds(index - 1) + 1)
                End If
            End If
        End Function
        Public Function GetEnumerator() As IEnumerator(Of LongRange) Implements IEnumerable(Of LongRange).GetEnumerator
            Return New RangeSetEnumerator(Me)
        End Function
        Private Function GetEnumeratorNonGeneric() As IEnumerator Implements IEnumerable.GetEnumerator
            Return (New RangeSetEnumerator(Me))
        End Function
        Friend Function GetRangeCount() As Integer
            Trace.Assert((Bounds.Count And 1) = 0)
            Return Bounds.Count \ 2
        End Function
        Friend Function GetRange(ByVal index As Integer) As LongRange
            ' Only indexes from 0 to GetRangeCount() - 1 are valid; any other index raises
            ' ArgumentException.
            If index < 0 Or index >= GetRangeCount() Then
                Throw New ArgumentException("Index out of bounds.", "index")
            End If
            Dim first As Long = Bounds(index * 2)
            Dim last As Long = Bounds(index * 2 + 1)
            Return New LongRange(first, last - first + 1)
        End Function
        Friend Sub Clear()
            _cardinality = -1
            Bounds.Clear()
        End Sub
        ''' <summary>
        ''' Grows the list ahead of an insert once it is full; for example, a capacity of 32 becomes
        ''' CInt(1032 * 1.2) = 1238.
        ''' </summary>
        Private Sub EnsureCapacity()
            If Bounds.Count = Bounds.Capacity Then
                Bounds.Capacity = CInt((Bounds.Capacity + 1000) * 1.2)
            End If
        End Sub
        Friend Function ToRangeList() As List(Of LongRange)
            Dim result As New List(Of LongRange)(Bounds.Count \ 2)
            For i As Integer = 0 To Bounds.Count - 1 Step 2
                result.Add(New LongRange(Bounds(i), Bounds(i + 1) - Bounds(i) + 1))
            Next
            Return result
        End Function
        ''' <summary>
        ''' Copies the bounds into a new set, whose cache starts stale and is recomputed on demand.
        ''' </summary>
        Friend Function Clone() As RangeSet
            Dim copy As New RangeSet
            copy.Bounds.AddRange(Bounds)
            Return copy
        End Function
        Friend Sub CopyTo(ByVal target As RangeSet)
            ' AppUtil.CopyList copies the bounds, and the target's cache is marked stale because
            ' its bounds changed.
            AppUtil.CopyList(Bounds, target.Bounds)
            target._cardinality = -1
        End Sub
        ''' <summary>
        ''' Returns True only when all of first..last lies inside one stored range. Because AddRange
        ''' merges touching ranges, a span that crosses a gap is never contained.
        ''' </summary>
        Friend Function ContainsRange(ByVal start As Long, ByVal length As Long) As Boolean
            If Bounds.Count = 0 Then Return False
            Dim first As Long = start
            Dim last As Long = start + length - 1
            Dim startIndex As Integer = Bounds.BinarySearch(first)
            Dim endIndex As Integer = Bounds.BinarySearch(last)
            ' First and last are exactly one stored pair.
            If startIndex >= 0 AndAlso endIndex >= 0 AndAlso endIndex = startIndex + 1 AndAlso startIndex Mod 2 = 0 Then
                Return True
            End If
            If startIndex >= 0 Then
                ' First is a range's end, so only a span of one value fits.
                If startIndex Mod 2 <> 0 Then
                    Return length <= 1
                Else
                    ' First is a range's start, and the span fits when last doesn't pass that
                    ' range's end.
                    Return last <= Bounds(startIndex + 1)
                End If
            Else
                startIndex = startIndex Xor -1
                ' An even insertion index means first lies in a gap.
                If startIndex Mod 2 <> 1 Then
                    Return False
                End If
                ' First is inside the range whose end sits at startIndex. Last fits if it equals
                ' that end, or, when it isn't found, if its insertion index is that same position.
                If endIndex >= 0 Then
                    Return endIndex = startIndex
                End If
                endIndex = endIndex Xor -1
                Return endIndex = startIndex
            End If
        End Function
        ''' <summary>
        ''' Rebuilds the set from the bounds AppUtil.RoundUpToResidue and AppUtil.RoundDownToResidue
        ''' return for each range. Pieces whose start is not below their end are dropped. The asserts
        ''' require every range left to start at residue modulo modulus and to have a length
        ''' divisible by modulus. In the self-test, {0..9, 20..29} with residue 0 and modulus 10 is unchanged.
        ''' </summary>
        Friend Sub KeepResidue(ByVal residue As Long, ByVal modulus As Long)
            Dim result As New RangeSet(GetRangeCount())
            Dim rangeStart As Long, rangeEnd As Long
            For i As Integer = 0 To Bounds.Count - 1 Step 2
                rangeStart = AppUtil.RoundUpToResidue(Bounds(i + 0), residue, modulus)
                ' Adding 1 turns the inclusive end into an exclusive one before rounding, so
                ' rangeEnd - rangeStart is the length of the piece that is kept.
                rangeEnd = AppUtil.RoundDownToResidue(Bounds(i + 1) + 1, residue, modulus)
                If rangeStart < rangeEnd Then
                    result.AddRange(rangeStart, rangeEnd - rangeStart)
                End If
            Next
            ' Swaps in the rebuilt list and resets the cache before the asserts enumerate the set.
            Bounds = result.Bounds
            _cardinality = -1
            For Each range As LongRange In Me
                Trace.Assert(range.GetStart() Mod modulus = residue)
                Trace.Assert(range.GetLength() Mod modulus = 0)
            Next
        End Sub
        ''' <summary>
        ''' Widens each range outward: the start is rounded down and the exclusive end rounded up
        ''' with the same AppUtil helpers KeepResidue uses. AddRange then merges pieces that now
        ''' touch or overlap, as in the shared-constructor check where {0..9, 20..29} with modulus
        ''' 11 ends as the single range 0..32.
        ''' </summary>
        Friend Sub Dilate(ByVal residue As Long, ByVal modulus As Long)
            Dim rangeStart As Long
            ' Kept for the final assert, which requires that widening never shrinks the set.
            Dim oldCardinality As Long = GetCardinality()
            Dim dilated As New RangeSet(GetRangeCount())
            Dim rangeEnd As Long
            For i As Integer = 0 To Bounds.Count - 1 Step 2
                rangeStart = AppUtil.RoundDownToResidue(Bounds(i + 0), residue, modulus)
                rangeEnd = AppUtil.RoundUpToResidue(Bounds(i + 1) + 1, residue, modulus)
                dilated.AddRange(rangeStart, rangeEnd - rangeStart)
            Next
            Bounds = dilated.Bounds
            _cardinality = -1
            For Each range As LongRange In Me
                Trace.Assert(range.GetStart() Mod (modulus) = residue)
                Trace.Assert(range.GetLength() Mod (modulus) = 0)
            Next
            Trace.Assert(GetCardinality() >= oldCardinality)
        End Sub
        ''' <summary>
        ''' Counts the set's values within start..start + length - 1. A partial first range is
        ''' counted up front; then whole or clipped ranges are added while their start lies within
        ''' the span. For example, with [0, 9, 20, 29], start 5 and length 20 count 5..9 as 5 and
        ''' 20..24 as 5, for a total of 10.
        ''' </summary>
        Friend Function CountInRange(ByVal start As Long, ByVal length As Long) As Long
            If Bounds.Count = 0 Then Return 0
            Dim last As Long = start + length - 1
            Dim total As Long = 0
            Dim index As Integer = Bounds.BinarySearch(start)
            If index >= 0 Then
                ' Start equals a range's end, so that range adds one value (none for length 0),
                ' and counting resumes at the next start.
                If index Mod 2 <> 0 Then
                    total = Math.Min(length, Bounds(index) - start + 1)
                    index += 1
                    If index = Bounds.Count Then
                        Return total
                    End If
                End If
            Else
                index = index Xor -1
                ' Start lies beyond every range.
                If index = Bounds.Count Then Return 0
                If index Mod 2 <> 0 Then
                    total = Math.Min(length, Bounds(index) - start + 1)
                    index += 1
                End If
            End If
            Trace.Assert((index And 1) = 0)
            While index < Bounds.Count AndAlso Bounds(index) <= last
                ' Clips the range at last, so only the part inside the span counts.
                total += Math.Min(Bounds(index + 1), last) - Bounds(index) + 1
                index += 2
            End While
            Return total
        End Function
        ''' <summary>
        ''' Writes a RangeList element whose len attribute is the range count, with one iv element
        ''' per range carrying its first value in s and its last in e, which is the form ReadXml
        ''' reads back.
        ''' </summary>
        Friend Sub WriteXml(ByVal writer As XmlWriter)
            writer.WriteStartElement("RangeList")
            writer.WriteAttributeString("len", CStr(Bounds.Count \ 2))
            For i As Integer = 0 To Bounds.Count - 1 Step 2
                writer.WriteStartElement("iv")
                writer.WriteAttributeString("s", CStr(Bounds(i)))
                writer.WriteAttributeString("e", CStr(Bounds(i + 1)))
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
        End Sub
        Friend Sub ReadXml(ByVal node As XmlNode)
            Clear()
            ' The element name is compared without regard to case.
            If node.Name.ToLower <> "rangelist" Then
                Throw New InvalidOperationException("Wrong element name: " & node.Name & " -- expected RangeList.")
            End If
            Dim rangeCount As Integer = CInt(node.Attributes("len").Value)
            Bounds.Capacity = 2 * rangeCount
            ' Every child node counts, so the element must hold exactly len children.
            If node.ChildNodes.Count <> rangeCount Then
                Throw New InvalidOperationException("Length attribute does not match number of iv child elements.")
            End If
            For i As Integer = 0 To rangeCount - 1
                Bounds.Add(CLng(node.ChildNodes.Item(i).Attributes("s").Value))
                Bounds.Add(CLng(node.ChildNodes.Item(i).Attributes("e").Value))
            Next
            ' Sorting the flat list restores ascending order when the iv elements are out of
            ' order, and keeps the pairs aligned as long as the stored ranges don't overlap.
            Bounds.Sort()
        End Sub
        Friend Sub WriteBinary()
            ' Writes the marker 19 ahead of the list, and ReadBinary asserts the same marker, so
            ' both must read and write in the same order.
            BinarySerializer.WriteInt32(19)
            BinarySerializer.WriteList(Bounds)
        End Sub
        Friend Sub ReadBinary()
            Trace.Assert(BinarySerializer.ReadInt32() = 19)
            BinarySerializer.ReadList(Bounds)
            ' The bounds changed, so the cache is reset.
            _cardinality = -1
        End Sub

        ''' <summary>
        ''' Walks the pairs of the owner's Bounds, reading the list on every call, so a list swapped
        ''' in by KeepResidue is the one its asserts see. _index is the even position of the current
        ''' start, and it is -2 before the first MoveNext.
        ''' </summary>
        Friend NotInheritable Class RangeSetEnumerator
            Implements IEnumerator(Of LongRange)

            Private ReadOnly _owner As RangeSet = Nothing
            Private _index As Integer = -2
            Public Sub New(ByVal owner As RangeSet)
                _owner = owner
            End Sub
            Public ReadOnly Property Current As LongRange Implements IEnumerator(Of LongRange).Current
                Get
                    Dim result As LongRange
                    ' Gives Nothing before the first MoveNext or after the end; otherwise it
                    ' builds a new LongRange on each read.
                    If _index < 0 Or _index >= _owner.Bounds.Count Then
                        result = Nothing
                    Else
                        Dim first As Long = _owner.Bounds(_index)
                        Dim length As Long = _owner.Bounds(_index + 1) - first + 1
                        result = New LongRange(first, length)
                    End If
                    Return result
                End Get
            End Property
            Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property
            Public Sub Reset() Implements IEnumerator.Reset
                _index = -2
            End Sub
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                ' Moves ahead by one pair, and once past the last pair the index stops there, so
                ' further calls keep returning False. With [0, 9], the index goes from -2 to 0
                ' (True), then to 2 (False).
                If _index + 1 < _owner.Bounds.Count Then
                    _index += 2
                End If
                Return _index < _owner.Bounds.Count
            End Function
            Protected Sub OnDispose(ByVal disposing As Boolean)
            End Sub
            Public Sub Dispose() Implements IDisposable.Dispose
                OnDispose(True)
            End Sub
        End Class

        ''' <summary>
        ''' An inclusive span stored as its start and end, with the length recomputed as end - start
        ''' + 1.
        ''' </summary>
        Friend NotInheritable Class LongRange
            Private _start As Long
            Private _end As Long
            Public Sub New(ByVal start As Long, ByVal length As Long)
                Me._start = start
                Me._end = (start + length - 1)
            End Sub
            Friend Function GetStart() As Long
                Return Me._start
            End Function
            Friend Function GetEnd() As Long
                Return Me._end
            End Function
            Friend Function GetLength() As Long
                Return Me.GetEnd() - Me.GetStart() + 1
            End Function
            Public Overrides Function ToString() As String
                ' Shows the start, the length and the exclusive end; for example, start 5 and
                ' length 3 give [5+3=8].
                Return $"[{GetStart()}+{GetLength()}={GetStart() + GetLength()}]"
            End Function
        End Class

    End Class

End Module
