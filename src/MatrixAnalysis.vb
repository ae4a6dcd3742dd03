' Scans the same byte range of several records in 32 MiB blocks and gathers statistics about how
' their sectors relate. RunAnalysis picks each block, randomly while more than half the range
' remains and in order after that. ProcessSegment reads the block from every record in parallel,
' the buffers are swapped, and EntropyTables.BuildModel turns the bytes into per-sector values,
' match codes and pair counts. RunAnalysis then folds value steps into per-record histograms, runs
' ProcessWorkItem so every RankTable accumulates the block, and rebuilds Averages and Ratios. The
' buffers, CurrentBase, Dimension and IndexMap are shared module state, so each parallel run must
' finish before the next step changes them.
Partial Module MatrixAnalysis

    ''' <summary>
    ''' Highest width index built into Tables and queued as work; widths run from 2 up to this value
    ''' inclusive.
    ''' </summary>
    Friend MaxTableWidth As Integer
    Friend IsReady As Boolean
    Private mMSBOrder As Long
    Private mLSBOrder As Long
    ''' <summary>
    ''' Byte length scanned in every record: the shortest record length rounded down to whole 32 MiB
    ''' blocks.
    ''' </summary>
    Friend ScanLength As Long
    ''' <summary>
    ''' Byte offset of the block being processed; set before each parallel run and read by every
    ''' worker during it.
    ''' </summary>
    Friend CurrentBase As Long
    ''' <summary>
    ''' Bytes processed so far, one block per pass; RunAnalysis only adds to it and never resets it.
    ''' </summary>
    Friend Progress As Long
    Friend IsComplete As Boolean
    ''' <summary>
    ''' Dimension by Dimension counts, flattened row-major as row * Dimension + col, and divided by
    ''' mRowTotals into Ratios.
    ''' </summary>
    Private mPairCounts As Long()
    Private mRowTotals As Long()
    Friend Records As New List(Of Record)
    Friend IsEnlarged As Boolean = False
    Friend IndexMap As New List(Of Integer)
    Friend ActiveFlags As Boolean() = New Boolean(-1) {}
    Private mSectorValues As Integer() = New Integer(-1) {}
    ''' <summary>
    ''' Twelve bytes per sector per record; RankTable.Accumulate reads the byte at its Level, and
    ''' 255 means no code.
    ''' </summary>
    Private mSectorData As Byte() = New Byte(-1) {}
    ''' <summary>
    ''' mReadBuffer receives each block; once a pass's reads finish the two are swapped, so
    ''' mWorkBuffer holds the block BuildModel works on.
    ''' </summary>
    Private mWorkBuffer As Byte() = New Byte(-1) {}
    Private mReadBuffer As Byte() = New Byte(-1) {}
    ''' <summary>
    ''' Held while Averages is rebuilt, so code that locks it never sees a half-summed bucket.
    ''' </summary>
    Friend Gate As New StripeLock()
    Friend Averages As Double() = New Double(2047) {}
    Friend BaseOffset As Long = 0L
    Friend WindowSize As Long = 32L
    Friend WindowExponent As Long = 5L
    Friend Dimension As Long = 0L
    Friend TableWidth As Long = 2L
    ''' <summary>
    ''' Row r, column c holds mPairCounts for that pair over mRowTotals(r); locked on itself while
    ''' it is refilled.
    ''' </summary>
    Friend Ratios As Double(,) = New Double(-1, -1) {}
    ''' <summary>
    ''' Indexed by level (0 to 10), offset within the level, and width.
    ''' </summary>
    Friend Tables As RankTable(,,) = New RankTable(10, 2047, -1) {}

    Private Sub ProcessSegment(state As Object, index As Integer, worker As Integer)
        ' Record index reads the block at CurrentBase into its own 32 MiB slice of mReadBuffer,
        ' starting at index * 33554432, so the slices do not overlap.
        Records(index).ReadBlock(CurrentBase, mReadBuffer, 33554432L, CInt(index * 33554432L), 0)
    End Sub

    Private Sub ProcessWorkItem(state As Object, item As WorkItem, worker As Integer)
        ' Work items are keyed by level, offset and width, so each table is accumulated by one
        ' item per pass; the lock serialises access to that table's counts.
        Dim table As RankTable = Tables(CInt(item.Exponent), CInt(item.Offset), CInt(item.Width))
        SyncLock table
            table.Accumulate(CurrentBase, mSectorValues, mSectorData)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Dimension, MaxTableWidth, Records and IndexMap must be set before this runs, because
    ''' RankTable sizes its arrays from Dimension.
    ''' </summary>
    Friend Sub RunAnalysis()
        Dim line As String
        Dim pending As RangeSet
        Dim histograms As List(Of List(Of Long))
        Dim histogram As List(Of Long)
        Dim totalSamples As Long
        Dim lastValues As List(Of Double)
        Dim diskIndices As List(Of Object)
        Dim workItems As List(Of Object)
        Dim report As ReportWriter
        Dim counts As List(Of Long)
        Dim lastBlock As Long
        Dim previousBase As Long = -1L
        Dim startTime As DateTime = Now

        EntropyTables.InitTables()
        ' Only widths 2 to MaxTableWidth are filled, so slots for width 0 and 1 stay Nothing. Each
        ' level holds 2^level tables; level 3 gives offsets 0 to 7.
        Tables = New RankTable(10, 2047, MaxTableWidth) {}
        For width As Integer = 2 To MaxTableWidth
            For level As Long = 0 To 10
                For index As Long = 0 To CLng(2 ^ level - 1)
                    Tables(CInt(level), CInt(index), width) = New RankTable(index, level, width)
                Next
            Next
        Next

        ScanLength = Records(0).GetLength()
        lastValues = New List(Of Double)
        diskIndices = New List(Of Object)
        histograms = New List(Of List(Of Long))
        totalSamples = 0L
        ' One value per 512-byte sector: 32 MiB / 512 gives 65536 sectors per record per block.
        mSectorValues = New Integer(CInt(Dimension * 65536L - 1L)) {}
        mReadBuffer = New Byte(CInt(Dimension * 33554432L - 1L)) {}
        mWorkBuffer = New Byte(CInt(Dimension * 33554432L - 1L)) {}
        ' Twelve match-code bytes per sector, one slot per level; levels 0 to 10 use the first
        ' eleven.
        mSectorData = New Byte(CInt(65536L * Dimension * 12L - 1L)) {}
        mPairCounts = New Long(CInt(Dimension ^ 2 - 1)) {}
        mRowTotals = New Long(CInt(Dimension - 1L)) {}
        Ratios = New Double(CInt(Dimension - 1L), CInt(Dimension - 1L)) {}
        workItems = New List(Of Object)

        ' One work item per table built above, so each ProcessWorkItem run touches every table
        ' once.
        For width As Integer = 2 To MaxTableWidth
            For exponent As Long = 0 To 10
                For offset As Long = 0 To CLng(2 ^ exponent - 1)
                    workItems.Add(New WorkItem With {.Exponent = exponent, .Offset = offset, .Width = width})
                Next
            Next
        Next

        For disk As Integer = 0 To CInt(Dimension - 1L)
            ' A record of 100 MiB aligns down to 96 MiB, so ScanLength ends as the shortest
            ' whole-block length.
            ScanLength = Math.Min(ScanLength, Numerics.AlignDown(Records(disk).GetLength(), 33554432L))
            counts = New List(Of Long)
            For bucket As Integer = 0 To 2047
                counts.Add(0L)
            Next
            histograms.Add(counts)
            diskIndices.Add(disk)
            lastValues.Add(0.0)
        Next

        IsReady = True
        pending = New RangeSet()
        ' This is the index of the last whole block. A ScanLength of 96 MiB gives blocks 0 to 2.
        lastBlock = ScanLength \ 33554432L - 1L
        ' pending holds the byte ranges not yet scanned; each pass removes one block.
        pending.AddRange(0L, ScanLength)
        report = New ReportWriter(Resources.GetString(378692142))

        Do While pending.GetCardinality() <> 0L
            ' While more than half the range is unscanned, blocks are drawn at random and redrawn
            ' until one is still pending; after that the lowest pending offset is taken. With 96
            ' MiB, random picks last until at most 48 MiB remain.
            If pending.GetCardinality() > ScanLength \ 2L Then
                Do
                    CurrentBase = AppUtil.RandomLong(lastBlock) * 33554432L
                Loop Until pending.Contains(CurrentBase)
            Else
                CurrentBase = pending.Bounds(0)
            End If
            pending.RemoveRange(CurrentBase, 33554432L)
            If AppUtil.CancelRequested Then
                Exit Do
            End If

            ' Reads block CurrentBase from every record into mReadBuffer; WaitAll must return
            ' before the swap, or BuildModel could see partly read data.
            AppStartup.RunParallel(diskIndices, Nothing, AddressOf ProcessSegment, AppStartup.ParallelOptions.None)
            AppStartup.WaitAll()
            AppUtil.Swap(mReadBuffer, mWorkBuffer)
            ' Turns the block now in mWorkBuffer into the shared arrays that the rest of this pass
            ' reads.
            EntropyTables.BuildModel(mWorkBuffer, mSectorValues, mSectorData, mPairCounts, mRowTotals)

            For i As Integer = 0 To diskIndices.Count - 1
                histogram = histograms(i)
                ' This links to the last sector value kept from the previous pass, but only when
                ' that pass read the block just before this one. The block at offset 0 has no
                ' previous block, so it is skipped.
                If CurrentBase - 33554432L = previousBase Then
                    histogram(0) += Math.Abs(mSectorValues(CInt(i * 65536L)) - lastValues(i))
                End If
                ' Record i's values occupy i * 65536 to (i + 1) * 65536 - 1; each step from the
                ' previous sector is added to the bucket at that position Mod 2048.
                For pos As Integer = CInt(i * 65536L + 1L) To CInt((i + 1) * 65536L - 1L)
                    histogram(pos Mod histogram.Count) += Math.Abs(mSectorValues(pos) - mSectorValues(pos - 1))
                Next
                ' Kept so the next pass can link across the block boundary when it reads the
                ' following block.
                lastValues(i) = mSectorValues(CInt((i + 1) * 65536L - 1L))
            Next
            previousBase = CurrentBase
            ' Every record contributes 65536 samples per pass; with Dimension 2, two passes give
            ' 262144.
            totalSamples += Dimension * 65536L

            SyncLock Gate
                ' Each bucket becomes its sum over all records divided by all samples so far.
                For bucket As Integer = 0 To 2047
                    Averages(bucket) = 0
                    For disk As Integer = 0 To CInt(Dimension - 1L)
                        Averages(bucket) += histograms(disk)(bucket)
                    Next
                    Averages(bucket) = Averages(bucket) / totalSamples
                Next
            End SyncLock

            ' Runs every RankTable's Accumulate on this block; it must follow BuildModel because
            ' it reads mSectorValues and mSectorData.
            AppStartup.RunParallel(workItems, Nothing, AddressOf ProcessWorkItem, AppStartup.ParallelOptions.None)
            AppStartup.WaitAll()

            SyncLock Ratios
                For row As Integer = 0 To CInt(Dimension - 1L)
                    For col As Integer = 0 To CInt(Dimension - 1L)
                        ' Long divided by Long with / gives a Double, so a zero row total yields
                        ' NaN or infinity rather than an exception.
                        Ratios(row, col) = mPairCounts(CInt(row * Dimension + col)) / mRowTotals(row)
                    Next
                Next
            End SyncLock

            Progress += 33554432L
            report.UpdateProgress(Progress, ScanLength, String.Empty)
        Loop

        ' Reached when the range is exhausted or on cancel; IsComplete is set either way.
        report.Complete()
        IsComplete = True
        Logger.Log(Resources.GetString(378692159), Now.Subtract(startTime).TotalSeconds)

        line = String.Empty
        ' One line per bucket: each record's bucket sum over totalSamples.
        For bucket As Integer = 0 To histograms(0).Count - 1
            line = Resources.GetString(378692166) & bucket.ToString(Resources.GetString(378692190))
            For disk As Integer = 0 To CInt(Dimension - 1L)
                line = line & Resources.GetString(378692166) & (CDbl(histograms(disk)(bucket)) / CDbl(totalSamples)).ToString(Resources.GetString(378692181))
            Next
            Logger.Log(line)
        Next

        Logger.Log(Resources.GetString(378692204))
        ' Header row of column indices, then one line per row of Ratios.
        line = Resources.GetString(378692166)
        For col As Integer = 0 To CInt(Dimension - 1L)
            line = line & Resources.GetString(378692166) & col.ToString()
        Next
        Logger.Log(line)

        For row As Integer = 0 To CInt(Dimension - 1L)
            line = Resources.GetString(378692166) & row.ToString()
            For col As Integer = 0 To CInt(Dimension - 1L)
                line = line & Resources.GetString(378692166) & Ratios(row, col).ToString(Resources.GetString(378692219))
            Next
            Logger.Log(line)
        Next

        Logger.Log(Resources.GetString(378692210))
        For disk As Integer = 0 To CInt(Dimension - 1L)
            ' This logs the sectors in the scanned length that the row total does not count. A
            ' ScanLength of 1 GiB gives 2097152 sectors.
            Logger.Log(Resources.GetString(378692225), disk, ScanLength \ 512L - mRowTotals(disk))
        Next
    End Sub

    ''' <summary>
    ''' Key of one RankTable in Tables, queued once per pass.
    ''' </summary>
    Private NotInheritable Class WorkItem
        Friend Exponent As Long
        Friend Offset As Long
        Friend Width As Long
    End Class

    Partial Friend NotInheritable Class RankTable
        Friend Start As Long
        ''' <summary>
        ''' Unit length in sectors, 2 ^ Level; level 3 means 8-sector units.
        ''' </summary>
        Friend Stride As Long
        Friend Level As Long
        Friend ChoiceCount As Long
        Friend Weights As Long()
        Friend Total As Long
        Friend Grid As Long(,) = New Long(-1, -1) {}
        ''' <summary>
        ''' Indexed by phase (0 to 2 * ChoiceCount - 1), record, and match code; codes 0 to
        ''' Dimension - 1 and 100 to 100 + Dimension - 1 are counted.
        ''' </summary>
        Friend Cube As Long(,,) = New Long(-1, -1, -1) {}
        ''' <summary>
        ''' Per choice, per record, how many units that record scored highest; filled by Accumulate.
        ''' </summary>
        Friend Rows As Long()()

        Public Sub New(origin As Long, exponent As Long, choices As Long)
            Start = origin
            Stride = CLng(2 ^ exponent)
            Level = exponent
            ChoiceCount = choices
            Cube = New Long(CInt(2L * choices - 1L), CInt(Dimension - 1L), CInt(100L + Dimension - 1L)) {}
            Rows = New Long(CInt(choices - 1L))() {}
            For i As Integer = 0 To CInt(choices - 1L)
                Rows(i) = New Long(CInt(Dimension - 1L)) {}
            Next
        End Sub

        ''' <summary>
        ''' The best code picks the slot: its value Mod 100 looked up in IndexMap. Codes of 100 and
        ''' up point to the next phase's block; best 102 at phase 4 gives block 5 and slot
        ''' IndexMap.IndexOf(2).
        ''' </summary>
        Friend Sub Locate(phase As Long, column As Long, ByRef block As Long, ByRef slot As Long)
            Dim best As Integer = CInt(GetBestColumn(phase, column))
            slot = IndexMap.IndexOf(best Mod 100)
            Trace.Assert(slot >= 0L)
            If best >= 100 Then
                block = phase + 1L
                Return
            End If
            block = phase
        End Sub

        ''' <summary>
        ''' The caller's column goes through IndexMap first. Ties keep the lower choice, and a
        ''' column of all zeros returns choice 0.
        ''' </summary>
        Friend Sub FindBestChoice(column As Long, ByRef choice As Long)
            column = IndexMap(CInt(column))
            Dim bestCount As Long = 0L
            choice = 0L
            For i As Integer = 0 To CInt(ChoiceCount - 1L)
                If Rows(i)(CInt(column)) > bestCount Then
                    bestCount = Rows(i)(CInt(column))
                    choice = i
                End If
            Next
        End Sub

        ''' <summary>
        ''' Second skips first; when only one choice has counts, or none do, second stays 0 and can
        ''' equal a first of 0.
        ''' </summary>
        Friend Sub FindTopTwo(column As Long, ByRef first As Long, ByRef second As Long)
            column = IndexMap(CInt(column))
            Dim j, i As Integer
            Dim firstCount As Long = 0L
            Dim secondCount As Long = 0L
            first = 0L
            second = 0L
            For i = 0 To CInt(ChoiceCount - 1L)
                If Rows(i)(CInt(column)) > firstCount Then
                    firstCount = Rows(i)(CInt(column))
                    first = i
                End If
            Next
            For j = 0 To CInt(ChoiceCount - 1L)
                If j <> first AndAlso Rows(j)(CInt(column)) > secondCount Then
                    secondCount = Rows(j)(CInt(column))
                    second = j
                End If
            Next
        End Sub

        Private Function GetPhase(position As Long) As Long
            ' \ binds before Mod, so the unit number is taken and then folded; Start 3, Stride 4,
            ' ChoiceCount 2 puts sector 11 in unit 2, phase 2.
            Return (position - Start) \ Stride Mod (2L * ChoiceCount)
        End Function

        ''' <summary>
        ''' Searches codes 0 to Dimension - 1, then 100 and up; ties keep the earlier code, and all
        ''' zeros return 0.
        ''' </summary>
        Private Function GetBestColumn(phase As Long, column As Long) As Long
            column = IndexMap(CInt(column))
            Dim d, k As Integer
            Dim bestCount As Long = Cube(CInt(phase), CInt(column), 0)
            Dim best As Long = 0L
            For d = 1 To CInt(Dimension - 1L)
                If Cube(CInt(phase), CInt(column), d) > bestCount Then
                    bestCount = Cube(CInt(phase), CInt(column), d)
                    best = d
                End If
            Next
            For k = 100 To CInt(100L + Dimension - 1L)
                If Cube(CInt(phase), CInt(column), k) > bestCount Then
                    bestCount = Cube(CInt(phase), CInt(column), k)
                    best = k
                End If
            Next
            Return best
        End Function

        ''' <summary>
        ''' Lists, per phase, each column's best code from GetBestColumn.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sb As New System.Text.StringBuilder(Resources.GetString(378695130))
            sb.AppendLine()
            sb.AppendFormat(Resources.GetString(378695147), Stride, Start)
            Dim phase, column As Integer
            For phase = 0 To CInt(2L * ChoiceCount - 1L)
                sb.AppendFormat(Resources.GetString(378692099), phase)
                For column = 0 To CInt(Dimension - 1L)
                    sb.AppendFormat(Resources.GetString(378692121), GetBestColumn(phase, column))
                Next
                sb.AppendLine()
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Counts, for each drive and each sector of the block at byte offset base that ends one of
        ''' this table's units, where the match code says the data goes on. For each unit wholly in
        ''' the block, the drive whose unit scores highest gets one more in its row.
        ''' </summary>
        Friend Sub Accumulate(base As Long, values As Integer(), matches As Byte())
            ' Blocks are counted in 512-byte sectors, so base 32 MiB gives sector 65536.
            Dim firstSector As Long = base \ 512L
            ' Residue (Start + Stride - 1) Mod Stride is that of a unit's last sector: Start 2,
            ' Stride 4 gives residue 1, the residue of sectors 5, 9 and so on.
            Dim lastOfUnit As Long = AppUtil.RoundUpToResidue(Math.Max(firstSector, Start), (Start + Stride - 1L) Mod Stride, Stride)
            ' c is the sector's index in the block; stepping by Stride visits each unit end.
            For c As Integer = CInt(lastOfUnit - firstSector) To 65535 Step CInt(Stride)
                Dim phase As Integer = CInt(GetPhase(firstSector + c))
                For d As Integer = 0 To CInt(Dimension - 1L)
                    ' Byte Level of sector c's twelve-byte record for record d; 255 is skipped.
                    Dim code As Byte = matches(CInt((d * 65536L + c) * 12L + Level))
                    If code <> 255 Then Cube(phase, d, code) += 1L
                Next
                ' Scores only units starting inside the block, since c - Stride + 1 must be at
                ' least 0.
                If c >= Stride - 1L Then
                    Dim best As Integer = 0
                    ' Record 0 is the starting best, and a later record must score strictly
                    ' higher, so ties go to the lower record.
                    Dim bestScore As Long = CalculateScore(values, CInt(c - Stride + 1L), CInt(Stride))
                    For d As Integer = 1 To CInt(Dimension - 1L)
                        Dim score As Long = CalculateScore(values, CInt(d * 65536L + c - Stride + 1L), CInt(Stride))
                        If score > bestScore Then
                            bestScore = score
                            best = d
                        End If
                    Next
                    ' Phases p and p + ChoiceCount share row p.
                    Rows(CInt(phase Mod ChoiceCount))(best) += 1L
                End If
            Next
        End Sub

        ''' <summary>
        ''' Sum of count consecutive values from index first, accumulated as Long.
        ''' </summary>
        Friend Function CalculateScore(values As Integer(), first As Integer, count As Integer) As Long
            Dim score As Long = 0L
            For i As Integer = first To first + count - 1
                score += values(i)
            Next
            Return score
        End Function
    End Class

End Module
