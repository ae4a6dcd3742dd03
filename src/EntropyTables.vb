Imports System.Threading

''' <summary>
''' Shared state for the parallel passes in BuildModel. Each of the Dimension rows holds 65536
''' blocks of 512 bytes, at byte offset (row × 65536 + column) × 512.
''' </summary>
Friend Module EntropyTables
    Private blockData As Byte()
    Private entropyValues As Integer()
    Private duplicateCounts As Integer()
    Private nonEmptyCounts As Integer()
    Private histograms As Integer()()
    Private neighbourBuffers As Integer()()
    Private matchTable As Byte()
    Private entropyTerms As Integer()

    ''' <summary>
    ''' Entropy term × 10000 for a byte value seen count times in a block; index 0 stays 0. A value
    ''' seen 256 times gives 5000. A block using every value twice scores 256 × 312 = 79872, and a
    ''' uniform block scores 0.
    ''' </summary>
    Sub New()
        entropyTerms = New Integer(512) {}
        For count = 1 To 512
            entropyTerms(count) = CInt(-(count / 512) * Math.Log(count / 512, 2) * 10000)
        Next
    End Sub

    ''' <summary>
    ''' One histogram and one neighbour buffer per worker, so worker indexes must stay below
    ''' WorkerCount. Each buffer holds 2 × Dimension entries, so Dimension may not exceed 150.
    ''' </summary>
    Friend Sub InitTables()
        histograms = New Integer(AppUtil.WorkerCount - 1)() {}
        neighbourBuffers = New Integer(AppUtil.WorkerCount - 1)() {}
        For num1 = 0 To AppUtil.WorkerCount - 1
            histograms(num1) = New Integer(255) {}
            neighbourBuffers(num1) = New Integer(299) {}
        Next
    End Sub

    Private Sub ComputeColumnEntropy(ByVal column As Integer, ByVal worker As Integer)
        Dim row As Integer
        Dim currentRow As Integer()
        Dim otherRow As Integer
        Dim noOfBytes As Integer
        Dim byteIndex As Integer
        Dim bitOrdercounter As Integer
        Dim aIndex As Integer
        Dim replyCounter As Integer
        Dim totalMatchingBytes As Integer

        For row = 0 To CInt(MatrixAnalysis.Dimension - 1)
            currentRow = histograms(worker)
            Array.Clear(currentRow, 0, currentRow.Length)
            ' CInt throws once the byte offset passes Integer.MaxValue, which happens from row 64.
            aIndex = CInt((row * 65536L + column) * 512L)
            Dim total As Integer = aIndex + 512
            Dim totalSum As Integer = aIndex
            For byteIndex = totalSum To total - 1
                currentRow(blockData(byteIndex)) += 1
            Next
            ' All-zero blocks count as neither non-empty nor duplicate. Each pair is compared
            ' once, lower row first, into duplicateCounts(row × Dimension + otherRow). Columns run
            ' in parallel, so the counters use Interlocked.
            If currentRow(0) <> 512 Then
                Interlocked.Increment(nonEmptyCounts(row))
                For otherRow = row + 1 To CInt(MatrixAnalysis.Dimension - 1)
                    totalMatchingBytes = 1
                    Dim zLen As Integer = CInt((otherRow * 65536L + column) * 512L)
                    noOfBytes = 0
                    Do
                        If blockData(aIndex + noOfBytes) <> blockData(zLen + noOfBytes) Then
                            totalMatchingBytes = 0
                            Exit Do
                        End If
                        noOfBytes += 1
                    Loop While noOfBytes <= 511
                    If totalMatchingBytes <> 0 Then
                        Interlocked.Increment(duplicateCounts(CInt(row * MatrixAnalysis.Dimension + otherRow)))
                    End If
                Next
            End If
            replyCounter = 0
            bitOrdercounter = 0
            Do
                replyCounter += entropyTerms(currentRow(bitOrdercounter))
                bitOrdercounter += 1
            Loop While bitOrdercounter <= 255
            entropyValues(CInt(row * 65536L + column)) = replyCounter
        Next
    End Sub

    Private Sub ComputeNeighbourMatches(ByVal column As Integer, ByVal worker As Integer)
        Dim totalColumns As Integer
        Dim otherRow As Integer
        Dim row As Integer
        Dim candidate As Integer
        Dim bit As Integer
        Dim candidate2 As Integer
        Dim rowLimit As Integer()
        Dim numIn As Integer
        Dim sum As Integer
        Dim aValue As Integer
        Dim perRowId As Integer
        Dim a As Integer
        Dim rowPerbit As Integer
        Dim nextPerBit As Integer
        Dim aPlusBit As Integer
        Dim aPlusBitValue As Integer

        For row = 0 To CInt(MatrixAnalysis.Dimension - 1)
            bit = 0
            Do
                totalColumns = 0
                ' matchTable has 12 entries per block, one per span 1, 2, 4 … 2048; 786432 = 65536
                ' × 12.
                totalColumns = CInt(totalColumns + 786432L * row)
                totalColumns = CInt(totalColumns + column * 12L)
                totalColumns = totalColumns + bit
                ' 255 means no match. It is kept when the earlier column falls below 0 or any
                ' compared block has entropy 0.
                matchTable(totalColumns) = 255
                Dim span As Integer = 1 << bit
                ' Compares against the blocks at column - span + 1 and column + 1 in every row;
                ' column 10 with span 4 uses columns 7 and 11. column must stay below 65535 so
                ' that column + 1 stays in the same row.
                perRowId = column - span + 1
                Dim totalUniqueColumns As Integer = column + 1
                If perRowId >= 0 Then
                    rowLimit = neighbourBuffers(worker)
                    a = entropyValues(CInt(row * 65536L + column))
                    sum = 0
                    For otherRow = 0 To CInt(MatrixAnalysis.Dimension - 1)
                        rowPerbit = entropyValues(CInt(perRowId + otherRow * 65536L))
                        nextPerBit = entropyValues(CInt(totalUniqueColumns + otherRow * 65536L))
                        rowLimit(otherRow) = rowPerbit
                        rowLimit(CInt(otherRow + MatrixAnalysis.Dimension)) = nextPerBit
                        If rowPerbit = 0 Then
                            sum = 1
                        End If
                        If nextPerBit = 0 Then
                            sum = 1
                        End If
                    Next
                    If sum = 0 Then
                        aValue = 255
                        numIn = 1000000000
                        ' Picks the block with the closest entropy. Other rows at the earlier
                        ' column are coded by row number; every row at column + 1 is coded as row
                        ' + 100. The codes stay distinct only while Dimension ≤ 100. Ties keep the
                        ' earlier pick.
                        For candidate = 0 To CInt(MatrixAnalysis.Dimension - 1)
                            If row <> candidate Then
                                aPlusBit = Math.Abs(rowLimit(candidate) - a)
                                If aPlusBit < numIn Then
                                    numIn = aPlusBit
                                    aValue = candidate
                                End If
                            End If
                        Next
                        For candidate2 = 0 To CInt(MatrixAnalysis.Dimension - 1)
                            aPlusBitValue = Math.Abs(rowLimit(CInt(candidate2 + MatrixAnalysis.Dimension)) - a)
                            If aPlusBitValue < numIn Then
                                numIn = aPlusBitValue
                                aValue = candidate2 + 100
                            End If
                        Next
                        matchTable(totalColumns) = CByte(aValue)
                    End If
                End If
                bit += 1
            Loop While bit <= 11
        Next
    End Sub

    ''' <summary>
    ''' InitTables must run first. entropies needs Dimension × 65536 slots and matches needs
    ''' Dimension × 786432. rowTotals and pairTotals are added to across calls, not replaced. The
    ''' neighbour pass reads entropies of other columns, so it comes after the entropy pass.
    ''' </summary>
    Friend Sub BuildModel(ByVal data() As Byte, ByVal entropies() As Integer, ByVal matches() As Byte, ByVal pairTotals() As Long, ByVal rowTotals() As Long)
        Dim row As Integer
        Dim pair As Integer
        Dim nonEmpty As Integer() = New Integer(CInt(MatrixAnalysis.Dimension - 1)) {}
        Dim duplicates As Integer() = New Integer(CInt(MatrixAnalysis.Dimension ^ 2 - 1)) {}
        blockData = data
        entropyValues = entropies
        duplicateCounts = duplicates
        nonEmptyCounts = nonEmpty
        AppStartup.RunParallelFor(0, 65536, AddressOf ComputeColumnEntropy, AppStartup.ParallelOptions.None)
        AppStartup.WaitAll()
        matchTable = matches
        AppStartup.RunParallelFor(0, 65535, AddressOf ComputeNeighbourMatches, AppStartup.ParallelOptions.None)
        AppStartup.WaitAll()

        For row = 0 To CInt(MatrixAnalysis.Dimension - 1)
            rowTotals(row) += nonEmpty(row)
        Next
        For pair = 0 To CInt(MatrixAnalysis.Dimension ^ 2 - 1)
            pairTotals(pair) += duplicates(pair)
        Next
    End Sub
End Module
