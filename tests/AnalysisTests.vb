''' <summary>
''' Checks the analysis end to end through the main window on sample member images, then tests the
''' rank table and the parallel passes directly. Window tests build images, drive the window with
''' WindowDriver.Run and wait in AwaitAnalysis until MatrixAnalysis.IsComplete before reading
''' MatrixAnalysis results. Table tests share MatrixAnalysis.Dimension and IndexMap, which NewTable
''' sets before each table is built. Each parallel pass is followed by WaitAll, which joins its
''' workers and rethrows a worker's failure.
''' </summary>
Public Class AnalysisTests
    <Fact>
    Public Sub StartButtonFindsTheStripeAndTheMemberOrder()
        ' Three members of 32 MiB, exactly one 32 MiB block each, in 128-sector units: 32 * 2048 /
        ' 128 gives 512 rows of 64 KiB units.
        Dim paths As String() = SampleImages.Write(IO.Path.Combine(IO.Path.GetTempPath(), "stripe128"), 3, 128, "stripe", 32)
        Dim peaks As Integer() = Nothing
        Dim targets As New List(Of Tuple(Of Long, Long))
        Dim progress As Long
        Dim controls As Integer
        AppUtil.CancelRequested = False
        WindowDriver.Run(paths, Sub(window)
                                    ' A second start while the first analysis runs replaces it.
                                    window.StartButton.PerformClick()
                                    window.MainTabs.SelectedTab = window.SetupPage
                                    window.StartButton.PerformClick()
                                    AwaitAnalysis()
                                    progress = MatrixAnalysis.Progress
                                    controls = window.CheckLayout.Controls.Count
                                    ' Keeps the 16 highest of the 2048 bucket averages; each is
                                    ' expected to fall at a multiple of the 128-sector unit.
                                    peaks = Enumerable.Range(0, 2048).OrderByDescending(Function(bucket) MatrixAnalysis.Averages(bucket)).Take(16).ToArray()
                                    Dim table As MatrixAnalysis.RankTable = MatrixAnalysis.Tables(7, 0, 3)
                                    For column As Integer = 0 To 2
                                        Dim row, slot As Long
                                        table.Locate(0, column, row, slot)
                                        targets.Add(Tuple.Create(row, slot))
                                    Next
                                End Sub)
        Assert.All(peaks, Sub(bucket) Assert.Equal(0, bucket Mod 128))
        Assert.Equal({Tuple.Create(0L, 1L), Tuple.Create(0L, 2L), Tuple.Create(1L, 0L)}, targets)
        ' After the restarted run completes, progress is expected to have reached the whole scan
        ' length.
        Assert.Equal(MatrixAnalysis.ScanLength, progress)
        ' Each drive has two buttons, two labels and a check box above the spectrum.
        Assert.Equal(3 * 5 + 1, controls)
    End Sub

    ''' <summary>
    ''' Pumps window messages while polling every 50 ms, so work posted to the window keeps running;
    ''' it returns only once IsComplete is set.
    ''' </summary>
    Private Shared Sub AwaitAnalysis()
        While Not MatrixAnalysis.IsComplete
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>
    ''' Two drives of four blocks of zero sectors. The two sectors on each side of the boundary
    ''' before block b hold the same bytes, with 2 ^ b values, so only the link from block b - 1
    ''' adds nothing to bucket 0; the blocks are read in random order.
    ''' </summary>
    <Fact>
    Public Sub BucketZeroLinksABlockOnlyToTheBlockReadJustBeforeIt()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "boundaries")
        IO.Directory.CreateDirectory(folder)
        Dim paths As String() = {IO.Path.Combine(folder, "member1.img"), IO.Path.Combine(folder, "member2.img")}
        For Each path As String In paths
            Using file As New IO.FileStream(path, IO.FileMode.Create)
                ' Four zero-filled 32 MiB blocks; only the sectors around the three inner
                ' boundaries get data.
                file.SetLength(4 * 33554432L)
                For block As Integer = 1 To 3
                    ' For block 2, values is 4: bytes 0, 1, 2, 3 repeat, written to the last
                    ' sector of block 1 at 67108864 - 512 and to the first sector of block 2.
                    Dim values As Integer = 1 << block
                    Dim sector As Byte() = Enumerable.Range(0, 512).Select(Function(p) CByte(p Mod values)).ToArray()
                    file.Position = block * 33554432L - 512
                    file.Write(sector, 0, 512)
                    file.Write(sector, 0, 512)
                Next
            End Using
        Next
        Dim averages As Double() = Nothing
        AppUtil.CancelRequested = False
        WindowDriver.Run(paths, Sub(window)
                                    window.StartButton.PerformClick()
                                    AwaitAnalysis()
                                    averages = MatrixAnalysis.Averages.ToArray()
                                End Sub)
        Assert.Equal(0.0, averages(0))
        Assert.True(averages(1) > 0)
    End Sub

    ''' <summary>
    ''' Two drives and a table of units of 4 sectors from sector 2, with two choices.
    ''' </summary>
    Private Shared Function NewTable() As MatrixAnalysis.RankTable
        MatrixAnalysis.Dimension = 2
        MatrixAnalysis.IndexMap = New List(Of Integer) From {0, 1}
        Return New MatrixAnalysis.RankTable(2, 2, 2)
    End Function

    <Fact>
    Public Sub AccumulateCountsCodesByPhaseFromStart()
        Dim table As MatrixAnalysis.RankTable = NewTable()
        Dim values As Integer() = New Integer(2 * 65536 - 1) {}
        ' Twelve bytes per sector for two drives of 65536 sectors; drive d, sector s starts at (d
        ' * 65536 + s) * 12, byte 2 holds the code, and 255 fills the rest.
        Dim matches As Byte() = Enumerable.Repeat(CByte(255), 2 * 65536 * 12).ToArray()
        ' Sector 1 lies before Start; sectors 5, 9 and 21 end units 0, 1 and 4.
        matches(1 * 12 + 2) = 1
        matches(5 * 12 + 2) = 1
        matches(9 * 12 + 2) = 100
        matches((65536 + 21) * 12 + 2) = 100
        ' Sector 6 begins unit 1, so its code is not counted.
        matches(6 * 12 + 2) = 1
        ' Byte 1 is not the code byte, so this also stays out of the counts.
        matches(5 * 12 + 1) = 1
        table.Accumulate(0, values, matches)
        Assert.Equal(1, table.Cube(0, 0, 1))
        Assert.Equal(1, table.Cube(1, 0, 100))
        Assert.Equal(1, table.Cube(0, 1, 100))
        ' Summed over all four phases, both drives and codes 0 to 101, only the three unit ends
        ' count.
        Assert.Equal(3, Enumerable.Range(0, 4).Sum(Function(phase) Enumerable.Range(0, 102).Sum(Function(code) table.Cube(phase, 0, code) + table.Cube(phase, 1, code))))

        ' A block that starts at sector 65536 continues the phases: its sector 1 is drive sector
        ' 65537, the end of unit 16383, phase 3.
        Dim shifted As Byte() = Enumerable.Repeat(CByte(255), 2 * 65536 * 12).ToArray()
        shifted(1 * 12 + 2) = 1
        ' The offset is in bytes: 65536 sectors of 512.
        table.Accumulate(65536L * 512L, values, shifted)
        Assert.Equal(1, table.Cube(3, 0, 1))
    End Sub

    <Fact>
    Public Sub AccumulateGivesEachWholeUnitToTheHighestScoringDrive()
        Dim table As MatrixAnalysis.RankTable = NewTable()
        Dim values As Integer() = New Integer(2 * 65536 - 1) {}
        Dim matches As Byte() = Enumerable.Repeat(CByte(255), 2 * 65536 * 12).ToArray()
        ' Unit 0 (sectors 2 to 5) goes to drive 1, unit 1 (sectors 6 to 9) to drive 0, and the
        ' other 16381 units tie, which keeps the lower drive.
        values(65536 + 3) = 10
        values(2) = 5
        values(7) = 10
        values(65536 + 8) = 5
        table.Accumulate(0, values, matches)
        Assert.Equal({1L, 0L}, {table.Rows(0)(1), table.Rows(1)(1)})
        ' From sector 2, (65536 - 2) \ 4 = 16383 whole units fit; the 16381 ties plus unit 1 give
        ' drive 0 its 16382 at second index 0.
        Assert.Equal(16382L, table.Rows(0)(0) + table.Rows(1)(0))
    End Sub

    <Fact>
    Public Sub LocateAndFindBestChoiceMapRecordsToDisplayColumns()
        Dim table As MatrixAnalysis.RankTable = NewTable()
        ' Replaces the identity map that NewTable set with a swapped one, so Locate and
        ' FindBestChoice are checked through the swap.
        MatrixAnalysis.IndexMap = New List(Of Integer) From {1, 0}
        table.Cube(0, 1, 0) = 3
        table.Cube(0, 1, 100) = 5
        table.Cube(1, 0, 1) = 2
        table.Rows(1)(1) = 4
        table.Rows(0)(0) = 1
        Dim row, slot As Long
        table.Locate(0, 0, row, slot)
        Assert.Equal({1L, 1L}, {row, slot})
        table.Locate(1, 1, row, slot)
        Assert.Equal({1L, 0L}, {row, slot})
        Dim choice As Long
        table.FindBestChoice(0, choice)
        Assert.Equal(1L, choice)
        table.FindBestChoice(1, choice)
        Assert.Equal(0L, choice)
    End Sub

    <Fact>
    Public Sub ParallelPassesCallEachIndexOnceWithWorkersBelowTheCount()
        Dim calls As Integer() = New Integer(999) {}
        Dim workers As New Concurrent.ConcurrentBag(Of Integer)
        ' Indices 10 to 999 make 990 calls; Interlocked is needed because the workers increment at
        ' the same time.
        AppStartup.RunParallelFor(10, 1000, Sub(index, worker)
                                                Threading.Interlocked.Increment(calls(index))
                                                workers.Add(worker)
                                            End Sub, AppStartup.ParallelOptions.None)
        AppStartup.WaitAll()
        ' WaitAll has joined every worker, so the counts are final: zero below 10, one for each
        ' other index.
        Assert.Equal(Enumerable.Repeat(0, 10).Concat(Enumerable.Repeat(1, 990)), calls)
        Assert.All(workers, Sub(worker) Assert.InRange(worker, 0, AppUtil.WorkerCount - 1))

        Dim seen As New Concurrent.ConcurrentBag(Of Object)
        Dim items As New List(Of Object) From {"a", "b", "c"}
        AppStartup.RunParallel(items, "state", Sub(state, item, worker) seen.Add(state & item), AppStartup.ParallelOptions.None)
        AppStartup.WaitAll()
        ' Workers add in no fixed order, so the results are sorted before comparing.
        Assert.Equal({"statea", "stateb", "statec"}, seen.Select(Function(s) CStr(s)).OrderBy(Function(s) s))
    End Sub
End Class
