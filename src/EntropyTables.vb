' Builds a per-block model of a byte array laid out as Dimension rows by 65536 columns of 512-byte
' blocks. BuildModel puts the caller's arrays into shared module fields and then runs two parallel
' passes over the columns. The first pass computes each block's byte entropy, counts the non-empty
' blocks in each row and counts identical block pairs within a column. The second pass needs every
' entropy from the first. For each block and each of 12 spans, it picks the row whose neighbouring
' entropy is closest. InitTables must run beforehand so each worker has its own scratch histogram
' and neighbour buffer.
Imports System.Threading

Friend Module EntropyTables
    ''' <summary>
    ''' The flat input, where block (row, column) starts at byte (row * 65536 + column) * 512.
    ''' </summary>
    Private blockData As Byte()
    Private entropyValues As Integer()
    ''' <summary>
    ''' Indexed by row * Dimension + otherRow. It is only incremented when otherRow is greater than
    ''' row, so only the upper triangle is filled.
    ''' </summary>
    Private duplicateCounts As Integer()
    Private nonEmptyCounts As Integer()
    Private histograms As Integer()()
    Private neighbourBuffers As Integer()()
    Private matchTable As Byte()
    ''' <summary>
    ''' Entry n is -(n/512) × log2(n/512) × 10000, the share of a byte value seen n times in a
    ''' 512-byte block. Entry 0 stays 0, so absent byte values add nothing.
    ''' </summary>
    Private entropyTerms As Integer()

    Sub New()
        entropyTerms = New Integer(512) {}
        For count = 1 To 512
            ' Worked values: n = 512 gives 0. n = 256 gives 5000, so a block split evenly between
            ' two byte values scores 10000. n = 2 gives 312.5, which CInt rounds to 312, so a
            ' block using all 256 values twice each scores 79872.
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
        For worker = 0 To AppUtil.WorkerCount - 1
            histograms(worker) = New Integer(255) {}
            neighbourBuffers(worker) = New Integer(299) {}
        Next
    End Sub

    Private Sub ComputeColumnEntropy(ByVal column As Integer, ByVal worker As Integer)
        Dim row As Integer
        Dim histogram As Integer()
        Dim otherRow As Integer
        Dim offset As Integer
        Dim byteIndex As Integer
        Dim byteValue As Integer
        Dim blockStart As Integer
        Dim entropy As Integer
        Dim matching As Integer

        For row = 0 To CInt(MatrixAnalysis.Dimension - 1)
            ' The worker's own histogram is reused for every block, so it is cleared each time.
            histogram = histograms(worker)
            Array.Clear(histogram, 0, histogram.Length)
            blockStart = CInt((row * 65536L + column) * 512L)
            For byteIndex = blockStart To blockStart + 511
                histogram(blockData(byteIndex)) += 1
            Next
            ' Only blocks that are not made entirely of zero bytes are counted and compared. An
            ' all-zero block still gets an entropy of 0 below.
            If histogram(0) <> 512 Then
                ' Interlocked is needed because every worker, whatever column it handles,
                ' increments these shared counters.
                Interlocked.Increment(nonEmptyCounts(row))
                For otherRow = row + 1 To CInt(MatrixAnalysis.Dimension - 1)
                    matching = 1
                    Dim otherStart As Integer = CInt((otherRow * 65536L + column) * 512L)
                    offset = 0
                    ' Compares byte by byte and stops at the first difference. matching stays 1
                    ' only when all 512 bytes agree.
                    Do
                        If blockData(blockStart + offset) <> blockData(otherStart + offset) Then
                            matching = 0
                            Exit Do
                        End If
                        offset += 1
                    Loop While offset <= 511
                    If matching <> 0 Then
                        Interlocked.Increment(duplicateCounts(CInt(row * MatrixAnalysis.Dimension + otherRow)))
                    End If
                Next
            End If
            entropy = 0
            byteValue = 0
            Do
                ' Sums the table term for each of the 256 byte values.
                entropy += entropyTerms(histogram(byteValue))
                byteValue += 1
            Loop While byteValue <= 255
            entropyValues(CInt(row * 65536L + column)) = entropy
        Next
    End Sub

    ''' <summary>
    ''' For each row and each bit from 0 to 11, stores in matchTable a code for the block whose
    ''' entropy is nearest this block's. The candidates are the other rows at column - 2^bit + 1 and
    ''' every row at column + 1.
    ''' </summary>
    Private Sub ComputeNeighbourMatches(ByVal column As Integer, ByVal worker As Integer)
        Dim matchIndex As Integer
        Dim otherRow As Integer
        Dim row As Integer
        Dim candidate As Integer
        Dim bit As Integer
        Dim candidate2 As Integer
        Dim neighbours As Integer()
        Dim bestDistance As Integer
        Dim hasEmpty As Integer
        Dim bestCode As Integer
        Dim earlierColumn As Integer
        Dim entropy As Integer
        Dim earlierEntropy As Integer
        Dim nextEntropy As Integer
        Dim distance As Integer
        Dim nextDistance As Integer

        For row = 0 To CInt(MatrixAnalysis.Dimension - 1)
            bit = 0
            Do
                ' 786432 is 65536 × 12, so each row owns 12 consecutive bytes per column, one per
                ' bit.
                matchIndex = CInt(786432L * row + column * 12L + bit)
                ' The value 255 means no match. It remains when the earlier column falls before 0
                ' or when any candidate has entropy 0.
                matchTable(matchIndex) = 255
                Dim span As Integer = 1 << bit
                ' At column 10, bit 0 gives column 10 itself and bit 3 gives column 3. At column
                ' 5, bit 3 gives -2, so that span is skipped.
                earlierColumn = column - span + 1
                Dim nextColumn As Integer = column + 1
                If earlierColumn >= 0 Then
                    neighbours = neighbourBuffers(worker)
                    entropy = entropyValues(CInt(row * 65536L + column))
                    hasEmpty = 0
                    For otherRow = 0 To CInt(MatrixAnalysis.Dimension - 1)
                        earlierEntropy = entropyValues(CInt(earlierColumn + otherRow * 65536L))
                        nextEntropy = entropyValues(CInt(nextColumn + otherRow * 65536L))
                        ' The first Dimension entries hold the earlier column's entropies and the
                        ' next Dimension entries hold column + 1.
                        neighbours(otherRow) = earlierEntropy
                        neighbours(CInt(otherRow + MatrixAnalysis.Dimension)) = nextEntropy
                        ' A zero entropy, meaning a block of one repeated byte value, rules out
                        ' the whole span and not just that candidate.
                        If earlierEntropy = 0 Then
                            hasEmpty = 1
                        End If
                        If nextEntropy = 0 Then
                            hasEmpty = 1
                        End If
                    Next
                    If hasEmpty = 0 Then
                        bestCode = 255
                        bestDistance = 1000000000
                        ' The comparison is strict, so on a tie the lowest row wins, and the
                        ' earlier column wins over the next column.
                        For candidate = 0 To CInt(MatrixAnalysis.Dimension - 1)
                            ' The same row is skipped only in the earlier column. At bit 0 it
                            ' would be the block itself.
                            If row <> candidate Then
                                distance = Math.Abs(neighbours(candidate) - entropy)
                                If distance < bestDistance Then
                                    bestDistance = distance
                                    bestCode = candidate
                                End If
                            End If
                        Next
                        For candidate2 = 0 To CInt(MatrixAnalysis.Dimension - 1)
                            nextDistance = Math.Abs(neighbours(CInt(candidate2 + MatrixAnalysis.Dimension)) - entropy)
                            If nextDistance < bestDistance Then
                                bestDistance = nextDistance
                                ' A winner from the next column is coded as row + 100, while a
                                ' winner from the earlier column is coded as the plain row. For
                                ' example, with entropy 5000 and earlier rows at 4800 and 5300,
                                ' the best distance is 200. If row 0 at column + 1 holds 5100, the
                                ' distance 100 wins and the code is 100.
                                bestCode = candidate2 + 100
                            End If
                        Next
                        matchTable(matchIndex) = CByte(bestCode)
                    End If
                End If
                bit += 1
            Loop While bit <= 11
        Next
    End Sub

    ''' <summary>
    ''' The caller supplies data of Dimension × 65536 × 512 bytes, entropies of Dimension × 65536
    ''' entries and matches of Dimension × 786432 entries. pairTotals and rowTotals are added to,
    ''' not overwritten.
    ''' </summary>
    Friend Sub BuildModel(ByVal data() As Byte, ByVal entropies() As Integer, ByVal matches() As Byte, ByVal pairTotals() As Long, ByVal rowTotals() As Long)
        Dim row As Integer
        Dim pair As Integer
        Dim nonEmpty As Integer() = New Integer(CInt(MatrixAnalysis.Dimension - 1)) {}
        ' Dimension ^ 2 is a Double, so CInt converts the bound.
        Dim duplicates As Integer() = New Integer(CInt(MatrixAnalysis.Dimension ^ 2 - 1)) {}
        blockData = data
        entropyValues = entropies
        duplicateCounts = duplicates
        nonEmptyCounts = nonEmpty
        AppStartup.RunParallelFor(0, 65536, AddressOf ComputeColumnEntropy, AppStartup.ParallelOptions.None)
        ' Waiting here is required because the second pass reads entropies of columns that other
        ' workers write.
        AppStartup.WaitAll()
        matchTable = matches
        ' The bound is one lower than in the first pass because each column reads column + 1.
        AppStartup.RunParallelFor(0, 65535, AddressOf ComputeNeighbourMatches, AppStartup.ParallelOptions.None)
        AppStartup.WaitAll()

        ' Adding into the totals lets repeated calls sum counts across several inputs.
        For row = 0 To CInt(MatrixAnalysis.Dimension - 1)
            rowTotals(row) += nonEmpty(row)
        Next
        For pair = 0 To CInt(MatrixAnalysis.Dimension ^ 2 - 1)
            pairTotals(pair) += duplicates(pair)
        Next
    End Sub
End Module
