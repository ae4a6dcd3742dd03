''' <summary>
''' RangeSet keeps a flat ascending list of inclusive bounds, two per range.
''' </summary>
Public Class RangeSetRuleTests
    ''' <summary>
    ''' ThrowingListener turns a failed Trace.Assert into InvalidOperationException, which the self
    ''' check and the read tests below depend on.
    ''' </summary>
    Public Sub New()
        ThrowingListener.Install()
    End Sub

    ''' <summary>
    ''' Takes inclusive start and end pairs and turns each into a start and a length, so Build(0, 9)
    ''' adds the 10 values from 0.
    ''' </summary>
    Private Shared Function Build(ParamArray bounds As Long()) As RangeSetTests.RangeSet
        Dim ranges As New RangeSetTests.RangeSet()
        For i As Integer = 0 To bounds.Length - 1 Step 2
            ranges.AddRange(bounds(i), bounds(i + 1) - bounds(i) + 1)
        Next
        Return ranges
    End Function

    <Fact>
    Public Sub SelfCheckPassesWhenFailedAssertsThrow()
        ' Any failed Trace.Assert inside the self check now throws and fails this test.
        RangeSetTests.TestRangeSetOperations()
    End Sub

    <Fact>
    Public Sub AddAndRemoveMergeAndSplitRanges()
        Dim ranges As RangeSetTests.RangeSet = Build(0, 9, 20, 29)
        ' 10..14 joins 0..9 into 0..14, but 15..19 still separates it from 20..29; the cardinality
        ' is 15 + 10 = 25.
        ranges.AddRange(10, 5)
        Assert.Equal({0L, 14, 20, 29}, ranges.Bounds)
        Assert.Equal(25, ranges.GetCardinality())
        ' 15..19 fills the gap exactly, so the two ranges merge into one.
        ranges.Add(New RangeSetTests.RangeSet.LongRange(15, 5))
        Assert.Equal({0L, 29}, ranges.Bounds)
        ' Removing 3..4, 5 and the end value 29 leaves 0..2 and 6..28, which is 3 + 23 = 26
        ' values.
        ranges.RemoveRange(3, 2)
        ranges.Remove(5)
        ranges.Remove(29)
        Assert.Equal({0L, 2, 6, 28}, ranges.Bounds)
        Assert.Equal(26, ranges.GetCardinality())
        ' Adding one value extends the last range and ignores a repeat of its end.
        ranges.Add(40)
        ranges.Add(41)
        ranges.Add(41)
        Assert.Equal({0L, 2, 6, 28, 40, 41}, ranges.Bounds)
        ' After 41 and 40 go, removing 2..6 trims the neighbours to 0..1 and 7..28; the
        ' zero-length add and the removes over absent values change nothing.
        ranges.Remove(New RangeSetTests.RangeSet.LongRange(41, 1))
        ranges.Remove(40)
        ranges.RemoveRange(2, 5)
        ranges.AddRange(-5, 3)
        ranges.AddRange(50, 0)
        ranges.RemoveRange(100, 5)
        ranges.RemoveRange(3, 2)
        ' Each range prints as its start, its length and the first value past its end, so 7..28
        ' prints as [7+22=29].
        Assert.Equal("[-5+3=-2] [0+2=2] [7+22=29]", String.Join(" ", ranges))
        Assert.Equal(27, ranges.GetCardinality())
        Assert.Equal(3, ranges.GetRangeCount())
        ' GetRange counts from zero, so index 3 is past the last range and throws
        ' ArgumentException.
        Assert.Equal(7, ranges.GetRange(2).GetStart())
        Assert.Throws(Of ArgumentException)(Function() ranges.GetRange(3))

        ' The clone has its own bounds, so the removal below leaves copy unchanged.
        Dim copy As RangeSetTests.RangeSet = ranges.Clone()
        ' Removing -4..0 and 10..11 cuts -5..-3 down to -5 and 0..1 down to 1, and splits 7..28
        ' into 7..9 and 12..28.
        ranges.Remove(Build(-4, 0, 10, 11))
        Assert.Equal({-5L, -5, 1, 1, 7, 9, 12, 28}, ranges.Bounds)
        Assert.Equal({-5L, -3, 0, 1, 7, 28}, copy.Bounds)
        ' Adding the unchanged copy back restores the union as it was.
        ranges.Add(copy)
        Assert.Equal({-5L, -3, 0, 1, 7, 28}, ranges.Bounds)
        Dim target As RangeSetTests.RangeSet = Build(100, 200)
        Assert.Equal(101, target.GetCardinality())
        ' CopyTo replaces the target's contents and its cardinality, which drops from 101 to 4.
        Build(1, 4).CopyTo(target)
        Assert.Equal({1L, 4}, target.Bounds)
        Assert.Equal(4, target.GetCardinality())
        ' -10..39 covers every range, so all of them merge into one.
        ranges.AddRange(-10, 50)
        Assert.Equal({-10L, 39}, ranges.Bounds)
        Dim touching As RangeSetTests.RangeSet = Build(8, 10)
        ' 7 lies right before 8, so it extends the range instead of starting a new one.
        touching.AddRange(7, 1)
        Assert.Equal({7L, 10}, touching.Bounds)
        ' A one-value range stores its value twice; either copy may be the one found.
        Dim singles As RangeSetTests.RangeSet = Build(5, 5, 9, 9)
        ' Removing 5 and then 7..9 empties the set, whichever stored copy of 5 or 9 the search
        ' finds.
        singles.Remove(5)
        singles.RemoveRange(7, 3)
        Assert.Empty(singles.Bounds)
    End Sub

    <Fact>
    Public Sub ContainsAndLookupsTreatBothEndsAsInside()
        Dim ranges As RangeSetTests.RangeSet = Build(1, 10, 20, 20, 30, 40)
        For Each value As Long In {1, 5, 10, 20, 30, 40}
            Assert.True(ranges.Contains(value), CStr(value))
        Next
        For Each value As Long In {0, 11, 19, 21, 41}
            Assert.False(ranges.Contains(value), CStr(value))
        Next
        Assert.True(ranges.ContainsRange(1, 10))
        Assert.True(ranges.ContainsRange(2, 9))
        ' ContainsRange takes a start and a length: (10, 1) checks 10 alone, (31, 10) checks
        ' 31..40, and (31, 11) reaches 41 and fails.
        Assert.True(ranges.ContainsRange(10, 1))
        Assert.True(ranges.ContainsRange(20, 1))
        Assert.True(ranges.ContainsRange(31, 10))
        Assert.False(ranges.ContainsRange(1, 20))
        ' 5..14 crosses the gap after 10, and 11..15 lies wholly inside that gap.
        Assert.False(ranges.ContainsRange(5, 10))
        Assert.False(ranges.ContainsRange(20, 2))
        Assert.False(ranges.ContainsRange(31, 11))
        Assert.False(ranges.ContainsRange(11, 5))
        For Each value As Long In {1, 5, 10}
            ' Any value from 1 to 10, both ends included, returns the whole range 1..10, while 15
            ' in a gap gives Nothing.
            Dim found As RangeSetTests.RangeSet.LongRange = ranges.GetRangeContaining(value)
            Assert.Equal(1, found.GetStart())
            Assert.Equal(10, found.GetLength())
        Next
        Assert.Equal(1, ranges.GetRangeContaining(20).GetLength())
        Assert.Null(ranges.GetRangeContaining(15))
        Dim empty As New RangeSetTests.RangeSet()
        Assert.False(empty.ContainsRange(1, 1))
        Assert.False(empty.Contains(0))
        Assert.Null(empty.GetRangeContaining(0))
    End Sub

    <Fact>
    Public Sub CountInRangeCountsMembersInsideTheWindowOnly()
        Dim ranges As RangeSetTests.RangeSet = Build(0, 9, 20, 29)
        ' The window is a start and a length: (5, 20) covers 5..24 and counts 5..9 and 20..24,
        ' which is 10, while (9, 12) covers 9..20 and counts only 9 and 20.
        Assert.Equal(10, ranges.CountInRange(5, 20))
        Assert.Equal(2, ranges.CountInRange(9, 12))
        Assert.Equal(3, ranges.CountInRange(2, 3))
        Assert.Equal(15, ranges.CountInRange(0, 25))
        ' A window wider than the set counts all 20 members, and a window starting just past the
        ' last value counts none.
        Assert.Equal(20, ranges.CountInRange(-5, 100))
        Assert.Equal(0, ranges.CountInRange(30, 5))
        Assert.Equal(0, New RangeSetTests.RangeSet().CountInRange(0, 5))
    End Sub

    <Fact>
    Public Sub KeepResidueKeepsWholeAlignedBlocks()
        Dim ranges As RangeSetTests.RangeSet = Build(3, 25, 30, 34, 41, 43)
        Assert.Equal(31, ranges.GetCardinality())
        ' With residue 0 and block size 5, only whole blocks starting at multiples of 5 stay:
        ' 3..25 keeps 5..24, 30..34 stays whole, and 41..43 goes because 40..44 is not all
        ' present; 20 + 5 = 25.
        ranges.KeepResidue(0, 5)
        Assert.Equal({5L, 24, 30, 34}, ranges.Bounds)
        Assert.Equal(25, ranges.GetCardinality())
        ranges = Build(0, 20)
        ' Blocks now start at values with remainder 2, so 2..6, 7..11 and 12..16 fit inside 0..20
        ' while 17..21 does not.
        ranges.KeepResidue(2, 5)
        Assert.Equal({2L, 16}, ranges.Bounds)
    End Sub

    <Fact>
    Public Sub DilateWidensEveryRangeWithoutShrinkingTheSet()
        Dim ranges As RangeSetTests.RangeSet = Build(3, 4, 12, 13)
        Assert.Equal(4, ranges.GetCardinality())
        ' Each range grows out to the aligned blocks of 5 it touches, so 3..4 becomes 0..4 and
        ' 12..13 becomes 10..14, 10 values in all.
        ranges.Dilate(0, 5)
        Assert.Equal({0L, 4, 10, 14}, ranges.Bounds)
        Assert.Equal(10, ranges.GetCardinality())
        ' A range whose last value already has the residue must keep that value.
        ranges = Build(2, 5)
        ' 2..5 ends on 5, so the range widens to the end of 5's block, giving 0..9 rather than
        ' 0..4.
        ranges.Dilate(0, 5)
        Assert.Equal({0L, 9}, ranges.Bounds)
    End Sub

    <Fact>
    Public Sub XmlRoundTripRestoresTheSet()
        Dim source As RangeSetTests.RangeSet = Build(-5, -3, 0, 0, 7, 28)
        Dim text As New System.Text.StringBuilder()
        Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(text)
            source.WriteXml(writer)
        End Using
        Dim document As New Xml.XmlDocument()
        document.LoadXml(text.ToString())
        ' The target starts with other content so the test shows that ReadXml replaces it,
        ' cardinality included, which goes from 101 to 3 + 1 + 22 = 26.
        Dim target As RangeSetTests.RangeSet = Build(100, 200)
        Assert.Equal(101, target.GetCardinality())
        target.ReadXml(document.DocumentElement)
        Assert.Equal(source.Bounds, target.Bounds)
        Assert.Equal(26, target.GetCardinality())

        ' Intervals listed out of order come back in ascending order, with s and e as inclusive
        ' ends.
        document.LoadXml("<RangeList len=""2""><iv s=""10"" e=""12""/><iv s=""1"" e=""3""/></RangeList>")
        target.ReadXml(document.DocumentElement)
        Assert.Equal({1L, 3, 10, 12}, target.Bounds)
        document.LoadXml("<RangeList len=""2""><iv s=""1"" e=""2""/></RangeList>")
        ' A len that disagrees with the number of iv elements, and a root other than RangeList,
        ' are rejected with InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() target.ReadXml(document.DocumentElement))
        document.LoadXml("<Ranges len=""0""/>")
        Assert.Throws(Of InvalidOperationException)(Sub() target.ReadXml(document.DocumentElement))
    End Sub

    <Fact>
    Public Sub BinaryRoundTripRestoresSetsInOrder()
        Dim first As RangeSetTests.RangeSet = Build(-5, -3, 7, 28)
        Dim second As RangeSetTests.RangeSet = Build(1, 1)
        Dim readFirst As RangeSetTests.RangeSet = Build(100, 200)
        Dim readSecond As RangeSetTests.RangeSet = Build(300, 310, 400, 410)
        Assert.Equal(101, readFirst.GetCardinality())
        ' BinarySerializer reads and writes one shared stream, so the sets are read in the order
        ' written, and the Finally clears the stream so no later test sees it.
        BinarySerializer.Stream = New IO.MemoryStream()
        Try
            first.WriteBinary()
            second.WriteBinary()
            ' Any Int32 other than the set tag sits where a third set would start, so the last
            ' ReadBinary meets a wrong tag.
            BinarySerializer.WriteInt32(7)
            BinarySerializer.Stream.Position = 0
            readFirst.ReadBinary()
            readSecond.ReadBinary()
            Assert.Equal(first.Bounds, readFirst.Bounds)
            ' Reading replaces the 101 old values with -5..-3 and 7..28, which is 3 + 22 = 25.
            Assert.Equal(25, readFirst.GetCardinality())
            Assert.Equal({1L, 1}, readSecond.Bounds)
            ' Anything but the RangeSet tag fails the assert.
            Assert.Throws(Of InvalidOperationException)(Sub() readSecond.ReadBinary())
        Finally
            BinarySerializer.Stream = Nothing
        End Try
    End Sub
End Class
