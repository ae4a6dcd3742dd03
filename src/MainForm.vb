' Runs a disk analysis on a background thread and shows its results in two views: a bar plot of
' per-block averages folded onto a chosen block count, and a grid of one table chosen by window
' exponent, base offset and table width. StartButton_Click fills the shared MatrixAnalysis state
' (Records, IndexMap, Dimension, table widths), builds the per-disk column controls and starts
' RunAnalysis; RefreshTimer then repaints both views and the progress bar on each tick. Averages
' are read under MatrixAnalysis.Gate, and each table is drawn while holding a lock on that table
' object. IndexMap maps display positions to record indexes, and the arrow buttons swap its
' entries. Plot clicks and the offset, window-size and block-count controls adjust the zoom box or
' BaseOffset, and most changes end in RedrawAll.
Imports System.Drawing.Drawing2D
Imports System.Threading

Partial Public NotInheritable Class MainForm
    ''' <summary>
    ''' A value of -1 means no zoom box. A left click sets it, and a second click or a change of
    ''' BlockCountBox clears it.
    ''' </summary>
    Private zoomBlock As Long = -1
    ''' <summary>
    ''' Bitmap x of zoomBlock from the last PaintPlot: its pixel in BlocksPerPixel mode, or the
    ''' first pixel of its span in PixelsPerBlock mode. Right clicks measure their distance from it
    ''' to pick a bar in the zoom box.
    ''' </summary>
    Private zoomX As Single = 0.0F
    ''' <summary>
    ''' Set by PaintPlot to the blocks folded into one pixel (BlocksPerPixel) or the pixels drawn
    ''' per block (PixelsPerBlock). The click handlers reuse it, so they map positions with the
    ''' layout of the last paint.
    ''' </summary>
    Private scaleFactor As Integer
    Private gapWidth As Integer = 0
    ''' <summary>
    ''' Edges of the 163-pixel zoom box, recomputed on each PaintPlot.
    ''' </summary>
    Private zoomLeft As Single
    Private zoomRight As Single

    ''' <summary>
    ''' Left bitmap x of the plot frame. PaintPlot centers the plot in the bitmap, and the click
    ''' handlers subtract this value to get a plot-relative x.
    ''' </summary>
    Private plotOffset As Long = 0
    ''' <summary>
    ''' Cached drawing surface, replaced by InitPlot whenever PlotBox's size differs from it.
    ''' </summary>
    Private plotBitmap As Bitmap = Nothing
    Private plotGraphics As Graphics = Nothing
    ''' <summary>
    ''' Set from ModeCombo's index; it chooses which cells PaintSpectrum shades and keeps free of
    ''' arrows.
    ''' </summary>
    Private markMode As HighlightMode = HighlightMode.None

    ''' <summary>
    ''' For each plot pixel, the block whose bar was drawn there; a right click without a zoom box
    ''' takes BaseOffset from it. It starts empty, so the bounds check rejects clicks made before
    ''' the first paint.
    ''' </summary>
    Private pixelBlocks(-1) As Integer
    Private plotScale As ScaleMode

    ''' <summary>
    ''' Runs MatrixAnalysis.RunAnalysis. StartButton_Click cancels and joins a live thread before it
    ''' resets the shared analysis state.
    ''' </summary>
    Private analysisThread As Thread = Nothing
    ''' <summary>
    ''' One checkbox per display position, rebuilt by BuildCheckTable; PaintSpectrum copies their
    ''' states into ActiveFlags.
    ''' </summary>
    Private diskChecks(-1) As CheckBox

    Private spectrumBitmap As Bitmap = Nothing
    Private spectrumGraphics As Graphics = Nothing
    ''' <summary>
    ''' Hatch that covers the columns of unchecked disks.
    ''' </summary>
    Private crossBrush As New HatchBrush(HatchStyle.DiagonalCross, Color.Black, Color.White)

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The cancellation flag is raised before the disks are closed; it is the same flag
    ''' StartButton_Click raises to stop a running analysis. The log file is closed last.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        AppUtil.CancelRequested = True
        Logger.SetGlobalText("")
        AppStartup.CloseAllDisks()
        Logger.CloseLogFile()
    End Sub

    ''' <summary>
    ''' Reads the leading number of WindowSizeBox's text into windowLength, for example 128 from
    ''' "128 blocks, 64 blocks", and its base-2 logarithm (7) into logLength. Both parameters are
    ''' ByRef, so callers write directly into MatrixAnalysis.WindowSize and WindowExponent. The
    ''' assertion holds for every item FillRangeItems produces.
    ''' </summary>
    Private Sub GetInterval(ByRef windowLength As Long, ByRef logLength As Long)
        Dim parts() As String = Split(WindowSizeBox.Text, " ")
        windowLength = CLng(parts(0))

        If windowLength = 1 Then
            logLength = 0
        Else
            ' CLng rounds the floating-point logarithm to the nearest whole number.
            logLength = CLng(Math.Log(windowLength, 2))
        End If

        Trace.Assert(Math.Pow(2, logLength) = windowLength)
    End Sub

    ''' <summary>
    ''' Fills a spinner with the twelve powers of two from 2048 down to 1, so item index i stands
    ''' for 2^(11 - i) blocks. PaintPlot and PlotBox_MouseClick depend on that mapping. The second
    ''' figure is blockSize \ 2, except for the 2048 item, which shows 2048 \ 2048 labelled MB:
    ''' "2048 blocks, 1 MB".
    ''' </summary>
    Private Sub FillRangeItems(box As DomainUpDown)
        box.Items.Clear()

        For exponent As Integer = 11 To 0 Step -1
            Dim itemText As String = String.Empty
            Dim blockSize As Integer = CInt(2 ^ exponent)

            If blockSize = 1 Then
                itemText = "1 block"
            ElseIf blockSize < 2048 Then
                itemText = CStr(blockSize) & " blocks, " & CStr(blockSize \ 2) & " blocks"
            Else
                itemText = CStr(blockSize) & " blocks, " & CStr(blockSize \ 2048) & " MB"
            End If

            box.Items.Add(itemText)
        Next
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The title carries the enclosure count from ConfigValues.
        Me.Text = "RaidAnalyzer " & CStr(ConfigValues.GetNumberOfEnclosures())
        Me.Icon = AppUtil.GetApplicationIcon()

        ' Intervalle initialisieren.
        FillRangeItems(BlockCountBox)
        Trace.Assert(BlockCountBox.Items.Count > 0)

        FillRangeItems(WindowSizeBox)
        Trace.Assert(WindowSizeBox.Items.Count > 4)

        ' BlockCountBox is set first because its handler raises WindowSizeBox's index. The following
        ' line then overrides that with index 4, which is 128 blocks.
        BlockCountBox.SelectedIndex = 0
        WindowSizeBox.SelectedIndex = 4
        ' This runs after both index handlers have finished, so it reads the final 128-block
        ' selection: WindowSize = 128 and WindowExponent = 7.
        GetInterval(MatrixAnalysis.WindowSize, MatrixAnalysis.WindowExponent)

        ' Vergleichsmodus initialisieren.
        ModeCombo.SelectedIndex = 0
        ThresholdCombo.SelectedIndex = 0

        AppStartup.Prepare()
        SequenceList.CalculateTotals()
    End Sub

    ''' <summary>
    ''' Keeps one bitmap the size of PlotBox. On a size change, the old Graphics is disposed before
    ''' the bitmap it draws on, and both are replaced.
    ''' </summary>
    Private Sub InitPlot()
        If plotBitmap Is Nothing OrElse plotBitmap.Width <> PlotBox.Width OrElse plotBitmap.Height <> PlotBox.Height Then
            If plotBitmap IsNot Nothing Then
                plotGraphics.Dispose()
                plotBitmap.Dispose()
            End If

            plotBitmap = New Bitmap(PlotBox.Width, PlotBox.Height, Imaging.PixelFormat.Format32bppRgb)
            plotGraphics = Graphics.FromImage(plotBitmap)
        End If
    End Sub

    ''' <summary>
    ''' Folds MatrixAnalysis.Averages onto the chosen block count, fits the result to PlotBox's
    ''' width and draws one vertical bar per pixel. It also stores plotOffset, scaleFactor,
    ''' pixelBlocks and zoomX, which the click handlers read back. Nothing is drawn while the setup
    ''' tab is shown.
    ''' </summary>
    Private Sub PaintPlot()
        If MainTabs.SelectedTab IsNot SetupPage Then
            InitPlot()
            plotGraphics.FillRectangle(Brushes.White, 0, 0, plotBitmap.Width, plotBitmap.Height)

            ' Index 0 gives 2048 blocks and index 4 gives 128.
            Dim blockCount As Long = CLng(2 ^ (11 - BlockCountBox.SelectedIndex))
            scaleFactor = 1

            ' Berechnen, wieviel vom Bild genutzt werden soll. Es gibt 2 Fälle:
            ' 1. Ein Pixel wird von mehreren Blöcken genutzt.
            ' 2. Jeder Block nimmt einen oder mehrere Pixel ein.

            Dim pixelCount As Integer

            ' 184 pixels of the width are kept out of the plot. For a 1000-pixel box with 2048
            ' blocks the loop tests 2232, then 184 + 1024 = 1208, then 184 + 682 = 866, which
            ' fits, so scaleFactor = 3 blocks per pixel.
            If 184 + blockCount > PlotBox.Width Then
                plotScale = ScaleMode.BlocksPerPixel

                While 184 + blockCount \ scaleFactor > PlotBox.Width
                    scaleFactor += 1
                End While
            Else
                plotScale = ScaleMode.PixelsPerBlock

                ' Grows scaleFactor until the plot no longer fits, then steps back by one. For 128
                ' blocks in 1000 pixels the loop stops at 7 (184 + 896 = 1080), and the decrement
                ' leaves 6 pixels per block.
                While 184 + blockCount * scaleFactor < PlotBox.Width
                    scaleFactor += 1
                End While

                scaleFactor -= 1
                gapWidth = CInt(Math.Floor(scaleFactor * 0.2))
            End If

            Select Case plotScale
                Case ScaleMode.BlocksPerPixel
                    ' The plot is centered in the whole bitmap, not in the width left after the
                    ' 184 reserved pixels. With 2048 blocks at 3 per pixel this gives 682 pixels
                    ' and an offset of (1000 - 682) \ 2 = 159; with 128 blocks at 6 pixels each,
                    ' 768 pixels and an offset of 116.
                    pixelCount = CInt(blockCount \ scaleFactor)
                    plotOffset = (plotBitmap.Width - blockCount \ scaleFactor) \ 2
                Case ScaleMode.PixelsPerBlock
                    pixelCount = CInt(blockCount * scaleFactor)
                    plotOffset = (plotBitmap.Width - blockCount * scaleFactor) \ 2
                Case Else
                    Throw New AppUtil.UnknownModeException()
            End Select

            ' Leaves 5 pixels above and below: the frame starts at y = 5, and bars rise from y = 5
            ' + plotHeight.
            Dim plotHeight As Integer = plotBitmap.Height - 10

            ' Above 3 pixels per block the title shows no count, and PlotBox_MouseClick ignores
            ' left clicks in that same case.
            If scaleFactor > 3 AndAlso plotScale = ScaleMode.PixelsPerBlock Then
                UiHelper.SetText(PlotTitleLabel, "1 Pixel -> More Blocks")
            ElseIf plotScale = ScaleMode.PixelsPerBlock Then
                UiHelper.SetText(PlotTitleLabel, String.Format("1 Pixel -> {0} Blocks", scaleFactor))
            Else
                UiHelper.SetText(PlotTitleLabel, String.Format("1 Block -> {0} Pixel", scaleFactor))
            End If

            plotGraphics.DrawRectangle(Pens.Black, plotOffset, 5, pixelCount, plotHeight)

            ' One slot per plotted block. Averages entry i adds into slot i Mod blockCount, so
            ' with 4 blocks, entries 0, 4 and 8 share slot 0. The Gate lock covers only this read;
            ' all drawing uses the copied sums.
            Dim sums(blockCount - 1) As Double

            ' Datenblock absperren, während die Summen gebildet werden.
            SyncLock MatrixAnalysis.Gate
                For i As Integer = 0 To MatrixAnalysis.Averages.Length - 1
                    sums(i Mod blockCount) += MatrixAnalysis.Averages(i)
                Next
            End SyncLock

            ' Subtracting the smallest sum gives the lowest block zero height, so the bars show
            ' differences between blocks rather than their shared level.
            Dim minimum As Double = sums(0)

            For i As Integer = 0 To sums.Length - 1
                minimum = Math.Min(sums(i), minimum)
            Next

            ' Minimum abziehen
            For i As Integer = 0 To sums.Length - 1
                sums(i) -= minimum
            Next

            ' Neues Array erstellen, über das die Schleife zeichnet.
            Dim heights(pixelCount - 1) As Single
            ' ReDim fills pixelBlocks with zeros. In the BlocksPerPixel loop only a strictly
            ' larger sum replaces an entry, so a pixel whose blocks are all zero keeps block 0.
            ReDim pixelBlocks(pixelCount - 1)

            Select Case plotScale
                Case ScaleMode.BlocksPerPixel
                    ' Each pixel shows the tallest of its blocks, x * scaleFactor through x *
                    ' scaleFactor + scaleFactor - 1. With 2048 blocks at 3 per pixel, the 682
                    ' pixels cover blocks 0 to 2045, and the last two blocks get no pixel.
                    For x As Integer = 0 To pixelCount - 1
                        For k As Integer = 0 To scaleFactor - 1
                            Dim block As Integer = x * scaleFactor + k

                            If sums(block) > heights(x) Then
                                pixelBlocks(x) = block
                                heights(x) = CSng(sums(block))
                            End If
                        Next
                    Next
                Case ScaleMode.PixelsPerBlock
                    ' Each block fills scaleFactor neighbouring pixels: at 6 per block, pixels 0
                    ' to 5 show block 0 and pixel 6 starts block 1.
                    For x As Integer = 0 To pixelCount - 1
                        heights(x) = CSng(sums(x \ scaleFactor))
                        pixelBlocks(x) = x \ scaleFactor
                    Next
                Case Else
                    Throw New AppUtil.UnknownModeException()
            End Select

            ' Maximum rausfinden
            Dim maximum As Double = heights(0)

            For i As Integer = 0 To heights.Length - 1
                maximum = Math.Max(maximum, heights(i))
            Next

            ' All bars share one scale, so the tallest bar fills plotHeight; the zoom box uses the
            ' same scale.
            Dim yScale As Single = CSng(plotHeight / maximum)

            ' At 6 pixels per block, pixels 5, 11, 17 and so on stay blank, leaving a gap between
            ' blocks. At 5 or fewer pixels per block, and in BlocksPerPixel mode, every pixel gets
            ' a bar.
            For x As Integer = 0 To pixelCount - 1
                ' Kein Balken im letzten Pixel eines Blocks zeichnen
                If plotScale <> ScaleMode.PixelsPerBlock OrElse
                   scaleFactor <= 5 OrElse x Mod scaleFactor <> scaleFactor - 1 Then

                    Dim barBottom As Single = 5 + plotHeight
                    Dim barTop As Single = barBottom - yScale * heights(x)
                    Dim barX As Single = plotOffset + x

                    Dim barPen As Pen = Pens.Blue

                    ' Red marks the blocks at BaseOffset + n * WindowSize: with WindowSize 128 and
                    ' BaseOffset 3, these are blocks 3, 131, 259 and so on.
                    If (pixelBlocks(x) - MatrixAnalysis.BaseOffset) Mod MatrixAnalysis.WindowSize = 0 Then
                        barPen = Pens.Red
                    End If

                    plotGraphics.DrawLine(barPen, barX, barBottom, barX, barTop)
                End If
            Next

            ' zoomBlock is reset to -1 whenever BlockCountBox changes, so a stored block always
            ' refers to the current block count.
            If zoomBlock >= 0 Then
                ' Position des Zoomfensters bestimmen.
                Select Case plotScale
                    Case ScaleMode.BlocksPerPixel
                        ' With offset 159 and 3 blocks per pixel, block 124 lies at 159 + 41 =
                        ' 200.
                        zoomX = plotOffset + zoomBlock \ scaleFactor
                    Case ScaleMode.PixelsPerBlock
                        zoomX = plotOffset + zoomBlock * scaleFactor
                    Case Else
                        Throw New AppUtil.UnknownModeException()
                End Select

                ' und darauf die Box zentrieren.
                zoomLeft = CSng(zoomX - 81.5)
                zoomRight = zoomLeft + 163

                ' 81.5 is half of the 163-pixel width. The box is filled white first, so it hides
                ' the main bars beneath it.
                plotGraphics.FillRectangle(Brushes.White, zoomLeft, 1, 163, plotBitmap.Height - 1)
                plotGraphics.DrawRectangle(Pens.Black, zoomLeft, 1, 163, plotBitmap.Height - 2)

                ' Balken zeichnen
                Dim firstBlock As Long = zoomBlock - 11

                ' Draws 23 bars, from zoomBlock - 11 to zoomBlock + 11, at a 7-pixel pitch and 5
                ' pixels wide, starting 2 pixels inside the box: 2 + 23 * 7 = 163. Bar 11 spans
                ' zoomLeft + 79 to + 84, centered on zoomX. Blocks below 0 or past the last block
                ' are left out.
                For k As Integer = 0 To 22
                    If firstBlock + k >= 0 AndAlso firstBlock + k < sums.Length Then
                        Dim barLeft As Single = zoomLeft + k * 7 + 2

                        ' Balkenhöhe
                        Dim barY As Single = CSng(plotBitmap.Height - 2 - sums(firstBlock + k) * yScale)

                        ' Heights come straight from sums, not from the per-pixel maxima, and rise
                        ' from 2 pixels above the bitmap's bottom edge. The extra >= 0 test limits
                        ' red to blocks at or after BaseOffset.
                        Dim barBrush As Brush = Brushes.Blue
                        If firstBlock + k - MatrixAnalysis.BaseOffset >= 0 AndAlso (firstBlock + k - MatrixAnalysis.BaseOffset) Mod MatrixAnalysis.WindowSize = 0 Then
                            barBrush = Brushes.Red
                        End If

                        plotGraphics.FillRectangle(barBrush, barLeft, barY, 5, yScale * CSng(sums(firstBlock + k)))
                    End If
                Next
            End If

            PlotBox.Image = plotBitmap
        End If
    End Sub

    ''' <summary>
    ''' Repaints both views after a setting changes. Only an IndexOutOfRangeException from
    ''' PaintSpectrum is swallowed; any exception from PaintPlot still reaches the caller.
    ''' </summary>
    Private Sub RedrawAll()
        PaintPlot()

        Try
            PaintSpectrum()
        Catch ex As IndexOutOfRangeException
        End Try
    End Sub

    ''' <summary>
    ''' A running analysis is cancelled and awaited first, since it works on Records, IndexMap and
    ''' the tables. IsReady is cleared before Records is emptied so that PaintSpectrum stops drawing
    ''' from stale data.
    ''' </summary>
    Private Sub StartButton_Click(sender As Object, e As EventArgs) Handles StartButton.Click
        If analysisThread IsNot Nothing AndAlso analysisThread.IsAlive Then
            AppUtil.CancelRequested = True
            analysisThread.Join()
            ' Cleared again so the new thread does not see the old stop request.
            AppUtil.CancelRequested = False
        End If
        Logger.SetStatusText(SequenceList.GetStatusText())
        MatrixAnalysis.IsReady = False
        MatrixAnalysis.Records.Clear()

        ' With fewer than two records the method returns here with Records empty and IsReady
        ' False, so PaintSpectrum draws nothing until a later start succeeds.
        If SequenceList.GetRecords().Count() < 2 Then
            MessageBox.Show(Me, "Es muss mindestens zwei Disks vorhanden sein!", String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        MatrixAnalysis.Records.AddRange(SequenceList.GetRecords())
        MatrixAnalysis.Dimension = MatrixAnalysis.Records.Count

        ' IndexMap starts as the identity, so display position i shows record i until an arrow
        ' button swaps entries.
        MatrixAnalysis.IndexMap.Clear()
        For disk_index As Integer = 0 To MatrixAnalysis.Dimension - 1
            MatrixAnalysis.IndexMap.Add(disk_index)
        Next

        SequenceList.PrepareAnalyze()
        ' BuildCheckTable needs the Dimension, Records and IndexMap set above.
        BuildCheckTable()

        ' IsReady is still False at this point, so only the plot is redrawn.
        RedrawAll()

        ' This form sets IsEnlarged but never clears it, so once set it stays in force for later
        ' starts.
        If EnlargeCheck.Checked Then
            MatrixAnalysis.IsEnlarged = True
        End If

        ' For 4 disks the widths go up to 6, or 384 when enlarged.
        MatrixAnalysis.MaxTableWidth = CInt(MatrixAnalysis.Dimension + 2)

        If MatrixAnalysis.IsEnlarged Then
            MatrixAnalysis.MaxTableWidth *= 64
        End If

        ' Value is dropped to the minimum of 2 before Maximum changes, then set to Dimension,
        ' which is within Dimension + 2. Each change also writes TableWidth through
        ' SizeUpDown_ValueChanged.
        SizeUpDown.Value = 2
        SizeUpDown.Maximum = MatrixAnalysis.MaxTableWidth
        SizeUpDown.Value = MatrixAnalysis.Dimension
        MatrixAnalysis.TableWidth = MatrixAnalysis.Dimension
        MainTabs.SelectedTab = ChartPage
        ' Reset before the thread starts, so RefreshTimer does not show the previous run's
        ' progress.
        MatrixAnalysis.IsComplete = False
        MatrixAnalysis.Progress = 0
        analysisThread = New Thread(AddressOf MatrixAnalysis.RunAnalysis)
        analysisThread.Start()

        ' From here on, the timer repaints both views and updates the progress bar on each tick.
        RefreshTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' PaintSpectrum copies every checkbox into ActiveFlags, so a repaint is enough to apply the
    ''' change.
    ''' </summary>
    Private Sub DiskCheck_CheckedChanged(sender As Object, e As EventArgs)
        PaintSpectrum()
    End Sub

    ''' <summary>
    ''' Rebuilds CheckLayout for the current Dimension with two columns per display position: row 0
    ''' holds a "&lt;" and a "&gt;" button, rows 1 and 2 hold the drive path and serial number, and
    ''' row 3 holds the checkbox, each of the last three spanning both columns. It also resets
    ''' ActiveFlags to all True and must run after Records and IndexMap are filled.
    ''' </summary>
    Private Sub BuildCheckTable()
        MatrixAnalysis.ActiveFlags = New Boolean(MatrixAnalysis.Dimension - 1) {}
        diskChecks = New CheckBox(MatrixAnalysis.Dimension - 1) {}
        ReDim diskChecks(MatrixAnalysis.Dimension - 1)

        For curr_disk As Integer = 0 To MatrixAnalysis.Dimension - 1
            MatrixAnalysis.ActiveFlags(curr_disk) = True
        Next

        ' Tabelle auf Anfangszustand bringen:
        For i As Integer = 0 To CheckLayout.ColumnStyles.Count - 1
            ' Row 0 has a button in every column, but rows 1 to 3 have controls only at even
            ' columns, because each label and checkbox starts at column 2p. The loop uses the
            ' previous column count, so it reaches every control of the old layout.
            CheckLayout.GetControlFromPosition(i, 0)?.Dispose()

            If i Mod 2 = 0 Then
                CheckLayout.GetControlFromPosition(i, 1)?.Dispose()
                CheckLayout.GetControlFromPosition(i, 2)?.Dispose()
                CheckLayout.GetControlFromPosition(i, 3)?.Dispose()
            End If
        Next

        CheckLayout.SetColumnSpan(SpectrumBox, 1)

        ' Spalten löschen
        While CheckLayout.ColumnStyles.Count > 2 * MatrixAnalysis.Dimension
            CheckLayout.ColumnStyles.RemoveAt(CheckLayout.ColumnStyles.Count - 1)
        End While

        ' Spalten einsetzen
        While CheckLayout.ColumnStyles.Count < 2 * MatrixAnalysis.Dimension
            CheckLayout.ColumnStyles.Add(New ColumnStyle())
        End While

        ' Zeilen anpassen
        CheckLayout.RowStyles(0) = New RowStyle(SizeType.Absolute, 30)
        ' Row 0 is fixed at 30 pixels for the buttons; the text and checkbox rows size to their
        ' contents.
        CheckLayout.RowStyles(2) = New RowStyle(SizeType.AutoSize)
        CheckLayout.RowStyles(3) = New RowStyle(SizeType.AutoSize)

        ' Reihenfolgenbuttons erstellen
        For curr_disk As Integer = 0 To MatrixAnalysis.Dimension - 1
            ' The "<" of position p goes in column 2p and its ">" in column 2p + 1; the click
            ' handler recovers p and the direction from that column.
            Dim left_button As New Button() With {.Text = "<", .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
            CheckLayout.Controls.Add(left_button, 2 * curr_disk + 0, 0)

            Dim right_button As New Button() With {.Text = ">", .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
            CheckLayout.Controls.Add(right_button, 2 * curr_disk + 1, 0)

            ' Buttons halten sich so nah es geht an die Trennlinie.
            left_button.Anchor = AnchorStyles.Right
            right_button.Anchor = AnchorStyles.Left

            ' Labels und Checkbox stehen jeweils über zwei Spalten.
            Dim label_title As New Label() With {.Text = MatrixAnalysis.Records(MatrixAnalysis.IndexMap(curr_disk)).GetDrivePath(), .AutoSize = True, .TextAlign = ContentAlignment.TopCenter, .Anchor = AnchorStyles.None, .Margin = New Padding(3)}
            CheckLayout.Controls.Add(label_title, 2 * curr_disk, 1)
            CheckLayout.SetColumnSpan(label_title, 2)

            Dim label_serial As New Label() With {.Text = MatrixAnalysis.Records(MatrixAnalysis.IndexMap(curr_disk)).GetSerialNumber(), .AutoSize = True, .TextAlign = ContentAlignment.TopCenter, .Anchor = AnchorStyles.None, .Margin = New Padding(3)}
            CheckLayout.Controls.Add(label_serial, 2 * curr_disk, 2)
            CheckLayout.SetColumnSpan(label_serial, 2)

            Dim diskCheck As New CheckBox() With {.Text = String.Empty, .AutoSize = True, .Checked = True, .TextAlign = ContentAlignment.TopCenter, .Anchor = AnchorStyles.None, .Margin = New Padding(3)}
            CheckLayout.Controls.Add(diskCheck, 2 * curr_disk, 3)
            CheckLayout.SetColumnSpan(diskCheck, 2)
            ' The handler is attached after Checked is set to True, so the initial check does not
            ' trigger a paint.
            AddHandler diskCheck.CheckedChanged, AddressOf DiskCheck_CheckedChanged
            diskChecks(curr_disk) = diskCheck
        Next

        CheckLayout.RowStyles(1) = New RowStyle(SizeType.AutoSize)

        For i As Integer = 0 To 2 * MatrixAnalysis.Dimension - 1
            ' The handler reads its column from the sender, not from the loop variable, so each
            ' button finds its own position. "<" at column 2p swaps positions p and p - 1, and ">"
            ' at 2p + 1 swaps p and p + 1.
            AddHandler CheckLayout.GetControlFromPosition(i, 0).Click,
                Sub(sender As Object, e As EventArgs)
                    Dim col As Integer = CheckLayout.GetColumn(sender)
                    Dim default_order As Integer = col \ 2
                    Dim dir As Integer

                    If col Mod 2 = 0 Then
                        dir = -1
                    Else
                        dir = 1
                    End If

                    ' tauschen
                    Dim tmp As Integer = MatrixAnalysis.IndexMap(default_order)
                    MatrixAnalysis.IndexMap(default_order) = MatrixAnalysis.IndexMap(default_order + dir)
                    MatrixAnalysis.IndexMap(default_order + dir) = tmp

                    ' Checkboxen anpassen
                    Dim cb1 As CheckBox = CType(CheckLayout.GetControlFromPosition(default_order * 2, 3), CheckBox)
                    Dim cb2 As CheckBox = CType(CheckLayout.GetControlFromPosition((default_order + dir) * 2, 3), CheckBox)
                    ' Checkbox states swap along with the records, so a disk keeps its checked
                    ' state as it moves. Each Checked change also fires DiskCheck_CheckedChanged.
                    Dim tmpcb As Boolean = cb1.Checked
                    cb1.Checked = cb2.Checked
                    cb2.Checked = tmpcb

                    ' Maus bewegen
                    Dim button_pos_col_old As Integer = AppUtil.Clamp(col + 2 * dir, 0, CInt(MatrixAnalysis.Dimension * 2 - 1))
                    ' The cursor jumps to the same kind of button on the moved disk's new
                    ' position: clicking ">" at column 3 moves the cursor to column 5, so repeated
                    ' clicks keep moving the same disk. Clamping keeps the column inside the
                    ' table.
                    Dim button_old As Button = CType(CheckLayout.GetControlFromPosition(button_pos_col_old, 0), Button)
                    Dim screen_x As Integer = button_old.Parent.PointToScreen(button_old.Location).X + button_old.Size.Width \ 2
                    Dim screen_y As Integer = button_old.Parent.PointToScreen(button_old.Location).Y + button_old.Size.Height \ 2
                    System.Windows.Forms.Cursor.Position = New Point(screen_x, screen_y)

                    ' aktualisieren
                    PaintSpectrum()
                End Sub
        Next

        ' Pfeile am Rande deaktivieren.
        CheckLayout.GetControlFromPosition(0, 0).Enabled = False
        ' Disabling the first "<" and the last ">" keeps every swap inside IndexMap.
        CheckLayout.GetControlFromPosition(CInt(MatrixAnalysis.Dimension * 2 - 1), 0).Enabled = False

        CheckLayout.SetColumnSpan(SpectrumBox, CInt(MatrixAnalysis.Dimension * 2))

        For i As Integer = 0 To 2 * MatrixAnalysis.Dimension - 1
            ' Every column gets the same percentage, so all columns share the width equally.
            CheckLayout.ColumnStyles(i) = New ColumnStyle(SizeType.Percent, CSng(1.0 / CSng(2 * MatrixAnalysis.Dimension)))
        Next
    End Sub

    ''' <summary>
    ''' Follows the same reuse rule as InitPlot, for SpectrumBox; HighQuality smoothing antialiases
    ''' the arrow lines.
    ''' </summary>
    Private Sub InitSpectrum()
        If spectrumBitmap Is Nothing OrElse (spectrumBitmap.Width <> SpectrumBox.Width) OrElse (spectrumBitmap.Height <> SpectrumBox.Height) Then
            If spectrumBitmap IsNot Nothing Then
                spectrumGraphics.Dispose()
                spectrumBitmap.Dispose()
            End If
            spectrumBitmap = New Bitmap(SpectrumBox.Width, SpectrumBox.Height, Imaging.PixelFormat.Format32bppRgb)
            spectrumGraphics = Graphics.FromImage(spectrumBitmap)
            spectrumGraphics.SmoothingMode = SmoothingMode.HighQuality
        End If
    End Sub

    ''' <summary>
    ''' Draws one column per display position and TableWidth rows from the table chosen by
    ''' WindowExponent, BaseOffset and TableWidth. It draws family colours, highlights and arrows.
    ''' </summary>
    Private Sub PaintSpectrum()
        Dim bestRow As Integer
        Dim targetRow As Integer
        Dim targetCol As Integer
        Dim secondRow As Integer
        Dim best As Long
        Dim second As Long

        ' Nur aktualisieren, wenn gezeichnet werden darf.
        If MatrixAnalysis.IsReady AndAlso MainTabs.SelectedTab IsNot SetupPage Then
            ' Returns without drawing while the table array has no third dimension or Tables(1, 0,
            ' 2) is still Nothing. Any exception from these probes also ends the paint.
            Try
                If UBound(MatrixAnalysis.Tables, 3) < 0 Then Return
                If MatrixAnalysis.Tables(1, 0, 2) Is Nothing Then Return
            Catch
                Return
            End Try

            Dim cellWidth As Single
            Dim cellHeight As Single
            Dim table As MatrixAnalysis.RankTable

            ' ActiveFlags is indexed by display position, copied from the checkbox at each
            ' position.
            For i As Integer = 0 To MatrixAnalysis.Dimension - 1
                MatrixAnalysis.ActiveFlags(i) = diskChecks(i).Checked
            Next

            ' Titelzeile aktualisieren
            For i As Integer = 0 To MatrixAnalysis.Dimension - 1
                UiHelper.SetText(CType(CheckLayout.GetControlFromPosition(2 * i, 1), Label), MatrixAnalysis.Records(MatrixAnalysis.IndexMap(i)).GetDrivePath())
                UiHelper.SetText(CType(CheckLayout.GetControlFromPosition(2 * i, 2), Label), MatrixAnalysis.Records(MatrixAnalysis.IndexMap(i)).GetSerialNumber())
            Next

            ' WindowExponent, BaseOffset and TableWidth must all be valid indexes into Tables. The
            ' lock on the chosen table is held until the picture is finished.
            table = MatrixAnalysis.Tables(MatrixAnalysis.WindowExponent, MatrixAnalysis.BaseOffset, MatrixAnalysis.TableWidth)

            SyncLock table
                InitSpectrum()
                spectrumGraphics.FillRectangle(Brushes.White, 0, 0, spectrumBitmap.Width, spectrumBitmap.Height)

                cellWidth = CSng(spectrumBitmap.Width) / CSng(MatrixAnalysis.Dimension)
                ' One extra row is allowed below the TableWidth grid rows.
                cellHeight = CSng(spectrumBitmap.Height) / CSng(MatrixAnalysis.TableWidth + 1)

                ' Threshold umrechnen.
                Dim threshold As Double = CDbl(Strings.Left(ThresholdCombo.Text, 2)) / 100

                ' Die Liste enthält Gruppen von Spalten, die zueinander kompatibel sind und
                ' daher auch visuell gut zusammengefasst werden können.
                Dim diskfam As New List(Of List(Of Integer))
                ' The threshold is the first two characters of ThresholdCombo's text divided by
                ' 100, so "85 %" gives 0.85. disk_skip holds record indexes: first those whose
                ' display position is unchecked, then each record placed in a family.
                Dim disk_skip As New HashSet(Of Integer)

                ' IndexOf converts record index col to the display position where its ActiveFlags
                ' entry is stored.
                For col As Integer = 0 To MatrixAnalysis.Dimension - 1
                    If Not MatrixAnalysis.ActiveFlags(MatrixAnalysis.IndexMap.IndexOf(col)) Then
                        disk_skip.Add(col)
                    End If
                Next

                ' Families are built greedily in record order and are compared only against their
                ' first member. With threshold 0.9 and Ratios(0, 1) = 0.95, Ratios(0, 2) = 0.5 and
                ' Ratios(1, 2) = 0.95, the families are {0, 1} and {2}, because record 1 is
                ' skipped once it has joined. An unchecked compatible record is marked as skipped
                ' but not added, so each active record ends up in exactly one family.
                For pos As Long = 0 To MatrixAnalysis.Dimension - 1
                    If Not disk_skip.Contains(CInt(pos)) Then
                        ' Neue Familie anfangen.
                        Dim family As New List(Of Integer) From {CInt(pos)}

                        ' Alle Disks zur Familie hinzufügen, die kompatibel sind, bereits erfasste
                        ' Disks nicht hinzufügen.
                        For other As Integer = CInt(pos + 1) To MatrixAnalysis.Dimension - 1
                            If MatrixAnalysis.Ratios(CInt(pos), other) > threshold Then
                                If Not disk_skip.Contains(other) Then
                                    family.Add(other)
                                End If

                                disk_skip.Add(other)
                            End If
                        Next

                        disk_skip.Add(CInt(pos))
                        diskfam.Add(family)
                    End If
                Next

                ' Kompatible Disks in Anzeigereihenfolge bringen.
                For Each family As List(Of Integer) In diskfam
                    ' Members are converted to display positions and sorted, so family(0) is the
                    ' leftmost column of its family.
                    For i As Integer = 0 To family.Count - 1
                        family(i) = MatrixAnalysis.IndexMap.IndexOf(family(i))
                    Next

                    family.Sort()
                Next

                ' Hintergrund einzeichnen
                For col As Integer = 0 To MatrixAnalysis.Dimension - 1
                    ' Unchecked positions are hatched over the full TableWidth + 1 rows.
                    If Not MatrixAnalysis.ActiveFlags(col) Then
                        Dim col_x As Single = cellWidth * col
                        spectrumGraphics.FillRectangle(crossBrush, col_x, 0, cellWidth, cellHeight * (MatrixAnalysis.TableWidth + 1))
                    End If
                Next

                ' Farben für die Familien berechnen.
                Dim common_colors() As Color = {Color.Red, Color.Green,
                                                Color.Blue, Color.Orange,
                                                Color.Purple, Color.Cyan,
                                                Color.Magenta, Color.Lime,
                                                Color.Pink, Color.Teal,
                                                Color.Brown, Color.Maroon,
                                                Color.Olive, Color.Lavender}

                ' Die Farben nach Helligkeit sortieren.
                Array.Sort(common_colors, New ColorBrightnessComparer())

                ' Colours are handed out in descending brightness, one per family with more than
                ' one member, and wrap around after the 14th. Single disks keep a white
                ' background. Family columns are filled to half a row below the grid.
                Dim color_index As Integer = 0

                For Each family As List(Of Integer) In diskfam
                    If family.Count <> 1 Then
                        Using Col_Brush As New SolidBrush(common_colors(color_index))
                            For Each block_index As Integer In family
                                Dim col_x As Single = cellWidth * block_index
                                spectrumGraphics.FillRectangle(Col_Brush, col_x, 0.0F, cellWidth, cellHeight * CSng(MatrixAnalysis.TableWidth + 0.5))
                            Next
                        End Using

                        color_index = (color_index + 1) Mod common_colors.Length
                    End If
                Next

                ' Spalten zeichnen
                For col As Integer = 0 To MatrixAnalysis.Dimension - 1
                    ' Nur die ausgewählten Disks zeichnen
                    If MatrixAnalysis.ActiveFlags(col) Then
                        ' In BestChoice mode the row returned in best is shaded gray; TopTwo also
                        ' shades the second row light gray. Only checked columns are shaded, and
                        ' other modes shade nothing here.
                        Select Case markMode
                            Case HighlightMode.None

                            Case HighlightMode.BestChoice
                                table.FindBestChoice(col, best)

                                Dim col_x As Single = cellWidth * col
                                Dim col_y As Single = cellHeight * best

                                spectrumGraphics.FillRectangle(Brushes.Gray, col_x, col_y, cellWidth, cellHeight)

                            Case HighlightMode.TopTwo
                                table.FindTopTwo(col, best, second)

                                Dim col_x As Single = cellWidth * col
                                Dim col_y As Single = cellHeight * best
                                Dim col_yo As Single = cellHeight * second

                                spectrumGraphics.FillRectangle(Brushes.Gray, col_x, col_y, cellWidth, cellHeight)
                                spectrumGraphics.FillRectangle(Brushes.LightGray, col_x, col_yo, cellWidth, cellHeight)

                            Case Else
                        End Select
                    End If
                Next

                ' Rechtecke aller einzeichnen
                For col As Integer = 0 To MatrixAnalysis.Dimension - 1
                    ' Outlines TableWidth rows in each column. The last column is drawn 1 pixel
                    ' narrower so its right edge stays inside the bitmap.
                    Dim col_x As Single = cellWidth * col

                    For block As Integer = 0 To MatrixAnalysis.TableWidth - 1
                        Dim col_y As Single = cellHeight * block

                        Dim col_w As Single = cellWidth
                        Dim col_h As Single = cellHeight

                        If col = MatrixAnalysis.Dimension - 1 Then col_w -= 1
                        If block = 2 * MatrixAnalysis.Dimension - 1 Then col_h -= 1

                        spectrumGraphics.DrawRectangle(Pens.Black, col_x, col_y, col_w, col_h)
                    Next
                Next

                ' Marker einblenden.
                Dim enabled_fields(MatrixAnalysis.Dimension - 1, MatrixAnalysis.TableWidth - 1) As Boolean

                ' enabled_fields marks the cells where no arrow may start or end: every cell of an
                ' unchecked column, plus the rows shaded above. Unlike the shading loop, this loop
                ' also covers unchecked columns and throws on an unknown mode.
                For col As Integer = 0 To MatrixAnalysis.Dimension - 1
                    If Not MatrixAnalysis.ActiveFlags(col) Then
                        For block As Integer = 0 To MatrixAnalysis.TableWidth - 1
                            enabled_fields(col, block) = True
                        Next
                    End If

                    Select Case markMode
                        Case HighlightMode.None

                        Case HighlightMode.BestChoice
                            table.FindBestChoice(col, bestRow)
                            enabled_fields(col, bestRow) = True

                        Case HighlightMode.TopTwo
                            table.FindTopTwo(col, bestRow, secondRow)
                            enabled_fields(col, bestRow) = True
                            enabled_fields(col, secondRow) = True

                        Case Else
                            Throw New AppUtil.UnknownModeException()
                    End Select
                Next

                ' Pfeile einzeichnen
                For Each family As List(Of Integer) In diskfam
                    ' Arrows start from each family's leftmost member. For each row, Locate gives
                    ' the target cell of (block, first), and the arrow is drawn unless either end
                    ' is marked. The row is reduced Mod TableWidth only for the marker lookup;
                    ' DrawArrow receives targetRow unchanged.
                    Dim first As Integer = family(0)

                    For block As Integer = 0 To MatrixAnalysis.TableWidth - 1
                        table.Locate(block, first, targetRow, targetCol)

                        ' Nicht zeichnen, wenn für eines der beiden Felder bereits
                        ' ein Marker gesetzt wurde
                        If Not enabled_fields(first, block Mod MatrixAnalysis.TableWidth) AndAlso
                           Not enabled_fields(targetCol, targetRow Mod MatrixAnalysis.TableWidth) Then

                            ' Familie der Zieldisk suchen.
                            Dim target_family As List(Of Integer) = Nothing

                            ' The target's family is found by display position; a target column
                            ' that belongs to no family, such as an unchecked one, gets no arrows.
                            For Each candidate As List(Of Integer) In diskfam
                                If candidate.Contains(targetCol) Then
                                    target_family = candidate
                                    Exit For
                                End If
                            Next

                            If target_family IsNot Nothing Then
                                ' Für jede Disk der Familie einen Pfeil einzeichnen.
                                For k As Integer = 0 To family.Count - 1
                                    ' Members are paired in order, and when the target family is
                                    ' smaller, the remaining members point at its last member. For
                                    ' example, {0, 2, 3} against {1, 4} gives 0 to 1, 2 to 4 and 3
                                    ' to 4, all from row block to targetRow.
                                    DrawArrow(block,
                                              family(k),
                                              targetRow,
                                              target_family(Math.Min(k, target_family.Count - 1)),
                                              cellWidth, cellHeight)
                                Next
                            End If
                        End If
                    Next
                Next
            End SyncLock

            ' Picturebox setzen.
            SpectrumBox.Image = spectrumBitmap
        End If
    End Sub

    ''' <summary>
    ''' Returns one end of an arrow: the centre of cell (row, column), moved one eighth of a cell in
    ''' the directions set in flags. Only Down, Up, Left and Right are tested. Left and Right shift
    ''' x for every point. Down moves y down and Up moves it up; for a start point with neither,
    ''' Right raises y and Left lowers it, so opposite level arrows from one cell do not overlap.
    ''' With 80 by 40 cells, a start at row 0, column 2 with Down and Left lies at (190, 25).
    ''' </summary>
    Private Sub GetArrowPoint(row As Long, column As Long, flags As ArrowFlags, cellW As Single, cellH As Single, ByRef x As Single, ByRef y As Single, isStart As Boolean)
        Dim dx As Single = CSng(cellW / 8.0)
        Dim dy As Single = CSng(cellH / 8.0)

        x = column * cellW + cellW / 2
        y = row * cellH + cellH / 2

        If (flags And ArrowFlags.Down) <> 0 Then
            y = y + dy
        ElseIf (flags And ArrowFlags.Up) <> 0 Then
            y = y - dy
        ElseIf isStart Then
            If (flags And ArrowFlags.Left) <> 0 Then
                y = y + dy
            End If
            If (flags And ArrowFlags.Right) <> 0 Then
                y = y - dy
            End If
        End If

        If (flags And ArrowFlags.Left) <> 0 Then
            x = x - dx
        End If
        If (flags And ArrowFlags.Right) <> 0 Then
            x = x + dx
        End If
    End Sub

    ''' <summary>
    ''' Draws a 2-pixel black arrow with its head at the target, unless both ends are the same cell.
    ''' The start and end flags mirror each other: a downward arrow leaves the bottom of its start
    ''' cell and enters the top of its target. Continuing the 80 by 40 example, row 0, column 2 to
    ''' row 1, column 0 runs from (190, 25) to (50, 55). A target above the start raises
    ''' ArgumentException.
    ''' </summary>
    Private Sub DrawArrow(fromRow As Long, fromColumn As Long, toRow As Long, toColumn As Long, cellW As Single, cellH As Single)
        Dim startFlags As ArrowFlags
        Dim endFlags As ArrowFlags
        Dim startX As Single
        Dim startY As Single
        Dim endX As Single
        Dim endY As Single

        If toRow <> fromRow OrElse toColumn <> fromColumn Then
            Using arrowPen As New Pen(Color.Black, 2) With {.CustomEndCap = New AdjustableArrowCap(4, 4)}
                If fromRow = toRow Then
                    startFlags = startFlags Or ArrowFlags.Level
                    endFlags = endFlags Or ArrowFlags.Level
                ElseIf fromRow < toRow Then
                    startFlags = startFlags Or ArrowFlags.Down
                    endFlags = endFlags Or ArrowFlags.Up
                Else
                    Throw New ArgumentException("Arrow must not point upwards.")
                End If

                If toColumn < fromColumn Then
                    startFlags = startFlags Or ArrowFlags.Left
                    endFlags = endFlags Or ArrowFlags.Right
                ElseIf toColumn = fromColumn Then
                    startFlags = startFlags Or ArrowFlags.Center
                    endFlags = endFlags Or ArrowFlags.Center
                ElseIf toColumn > fromColumn Then
                    startFlags = startFlags Or ArrowFlags.Right
                    endFlags = endFlags Or ArrowFlags.Left
                End If

                GetArrowPoint(fromRow, fromColumn, startFlags, cellW, cellH, startX, startY, True)
                GetArrowPoint(toRow, toColumn, endFlags, cellW, cellH, endX, endY, False)
                spectrumGraphics.DrawLine(arrowPen, startX, startY, endX, endY)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' BaseOffset chooses both the red bars and the displayed table, so both views are redrawn.
    ''' </summary>
    Private Sub OffsetUpDown_ValueChanged(sender As Object, e As EventArgs) Handles OffsetUpDown.ValueChanged
        MatrixAnalysis.BaseOffset = Convert.ToInt64(OffsetUpDown.Value)
        RedrawAll()
    End Sub

    Private Sub PlotBox_SizeChanged(sender As Object, e As EventArgs) Handles PlotBox.SizeChanged
        PaintPlot()
    End Sub

    Private Sub ModeCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ModeCombo.SelectedIndexChanged
        ' The index is cast directly, so the combo's item order must match HighlightMode's values.
        markMode = CType(ModeCombo.SelectedIndex, HighlightMode)
        Logger.SetStatusText("Set modus to ", ModeCombo.Text)
        PaintSpectrum()
    End Sub

    ''' <summary>
    ''' Runs only after StartButton_Click enables the timer, and repaints both views on each tick to
    ''' show whatever the analysis thread has written so far.
    ''' </summary>
    Private Sub RefreshTimer_Tick(sender As Object, e As EventArgs) Handles RefreshTimer.Tick
        PaintPlot()
        PaintSpectrum()

        ' Progress is only shown once ScanLength is positive, which avoids dividing by zero.
        If MatrixAnalysis.ScanLength > 0 Then
            If MatrixAnalysis.IsComplete Then
                UiHelper.SetProgressBar(ProgressBar, 1.0, ToolTip)
            Else
                UiHelper.SetProgressBar(ProgressBar, MatrixAnalysis.Progress / MatrixAnalysis.ScanLength, ToolTip)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only logs the change; PaintSpectrum reads ThresholdCombo's text itself, so the new threshold
    ''' applies on the next repaint.
    ''' </summary>
    Private Sub ThresholdCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ThresholdCombo.SelectedIndexChanged
        Logger.SetStatusText("Set threshold to ", ThresholdCombo.Text)
    End Sub

    ''' <summary>
    ''' A left click toggles the zoom box. A right click sets BaseOffset, either from a bar in the
    ''' zoom box or from the block drawn at the clicked pixel, and wraps it into 0 to WindowSize -
    ''' 1. Every click, whatever the button, ends in RedrawAll.
    ''' </summary>
    Private Sub PlotBox_MouseClick(sender As Object, e As MouseEventArgs) Handles PlotBox.MouseClick
        If e.Button = MouseButtons.Left Then
            If scaleFactor > 3 AndAlso plotScale = ScaleMode.PixelsPerBlock Then
                Return
            End If

            If zoomBlock >= 0 Then
                zoomBlock = -1
            Else
                Dim block As Long

                Select Case plotScale
                    Case ScaleMode.BlocksPerPixel
                        ' One pixel covers scaleFactor blocks. Adding half a pixel's worth below
                        ' moves the choice toward the middle of that span.
                        block = (e.Location.X - plotOffset) * scaleFactor
                    Case ScaleMode.PixelsPerBlock
                        ' Because \ truncates toward zero, a click less than scaleFactor pixels
                        ' left of the plot still gives block 0.
                        block = (e.Location.X - plotOffset) \ scaleFactor
                    Case Else
                        Throw New AppUtil.UnknownModeException()
                End Select

                ' With 3 blocks per pixel and offset 159, a click at x = 200 gives 41 * 3 = 123,
                ' plus 3 \ 2 = 1, which is block 124.
                If scaleFactor > 1 AndAlso plotScale = ScaleMode.BlocksPerPixel Then
                    block += scaleFactor \ 2
                End If

                ' Only the blocks that the plot shows can be chosen.
                If block >= 0 AndAlso block < 2 ^ (11 - BlockCountBox.SelectedIndex) Then
                    zoomBlock = block
                End If
            End If
        ElseIf e.Button = MouseButtons.Right Then
            If zoomBlock >= 0 Then
                ' The bar is found from the distance to zoomX: 3.5 pixels are removed, CInt rounds
                ' to even, and every 7 pixels after that is one block. A click 15 pixels to the
                ' right gives 11.5, which rounds to 12, then 12 \ 7 + 1 = 2, so BaseOffset =
                ' zoomBlock + 2. A click 4 pixels or less away picks zoomBlock itself.
                Dim stripediff As Integer = CInt(e.Location.X - zoomX)
                Dim stripedisp As Integer = CInt(Math.Abs(stripediff) - 2.5 - 1)

                Dim stripesteps As Integer

                If stripedisp < 1 Then
                    stripesteps = 0
                Else
                    stripesteps = stripedisp \ 7 + 1
                End If

                MatrixAnalysis.BaseOffset = zoomBlock + Math.Sign(stripediff) * stripesteps
            Else
                ' Clicks outside the plotted pixels do nothing.
                Dim cx As Long = e.Location.X - plotOffset
                If cx < 0 OrElse cx >= pixelBlocks.Length Then
                    Return
                End If
                MatrixAnalysis.BaseOffset = pixelBlocks(cx)
            End If

            ' Aktuell ausgewählten Block übernehmen.
            MatrixAnalysis.BaseOffset = MatrixAnalysis.BaseOffset Mod MatrixAnalysis.WindowSize
            ' VB's Mod keeps the sign of its left operand, so a negative result is raised by one
            ' WindowSize: zoomBlock 0 with two steps to the left gives -2, which becomes 126 for a
            ' 128-block window.
            If MatrixAnalysis.BaseOffset < 0 Then
                MatrixAnalysis.BaseOffset += MatrixAnalysis.WindowSize
            End If

            ' Maximum is widened before Value is set, because NumericUpDown rejects a Value above
            ' its Maximum, and then narrowed to WindowSize. A changed Value also runs
            ' OffsetUpDown_ValueChanged.
            OffsetUpDown.Maximum = 1000000
            OffsetUpDown.Value = MatrixAnalysis.BaseOffset
            OffsetUpDown.Maximum = MatrixAnalysis.WindowSize
        End If

        RedrawAll()
    End Sub

    ''' <summary>
    ''' Reads the new window into WindowSize and WindowExponent, then pulls the offset back inside
    ''' it: an offset of 100 with a 64-block window becomes 36. Value is reduced before Maximum
    ''' shrinks. Only IndexOutOfRangeException is swallowed.
    ''' </summary>
    Private Sub WindowSizeBox_SelectedItemChanged(sender As Object, e As EventArgs) Handles WindowSizeBox.SelectedItemChanged
        Try
            GetInterval(MatrixAnalysis.WindowSize, MatrixAnalysis.WindowExponent)

            If OffsetUpDown.Value >= MatrixAnalysis.WindowSize Then
                OffsetUpDown.Value = OffsetUpDown.Value Mod MatrixAnalysis.WindowSize
                MatrixAnalysis.BaseOffset = Convert.ToInt64(OffsetUpDown.Value)
            End If
            OffsetUpDown.Maximum = MatrixAnalysis.WindowSize

            RedrawAll()
        Catch ex As IndexOutOfRangeException
        End Try
    End Sub

    ''' <summary>
    ''' InitSpectrum recreates the bitmap when the size differs.
    ''' </summary>
    Private Sub SpectrumBox_SizeChanged(sender As Object, e As EventArgs) Handles SpectrumBox.SizeChanged
        PaintSpectrum()
    End Sub

    Private Sub SizeUpDown_ValueChanged(sender As Object, e As EventArgs) Handles SizeUpDown.ValueChanged
        ' TableWidth selects the table and sets how many rows the spectrum shows.
        MatrixAnalysis.TableWidth = Convert.ToInt64(SizeUpDown.Value)
        Logger.SetStatusText("Selected Blocks: ", MatrixAnalysis.TableWidth)
        PaintSpectrum()
    End Sub

    ''' <summary>
    ''' This keeps WindowSizeBox's index at or above BlockCountBox's, so the window is never longer
    ''' than the plotted block count. The zoom is dropped because block positions change.
    ''' </summary>
    Private Sub BlockCountBox_SelectedItemChanged(sender As Object, e As EventArgs) Handles BlockCountBox.SelectedItemChanged
        ' Setting WindowSizeBox.SelectedIndex runs WindowSizeBox_SelectedItemChanged, which
        ' updates the window and offset before this redraw. Only ArgumentOutOfRangeException is
        ' swallowed.
        Try
            If WindowSizeBox.SelectedIndex < BlockCountBox.SelectedIndex Then
                WindowSizeBox.SelectedIndex = BlockCountBox.SelectedIndex
            End If

            zoomBlock = -1
            RedrawAll()
        Catch ex As ArgumentOutOfRangeException
        End Try
    End Sub

    ''' <summary>
    ''' Orders colours by descending R + G + B, an unweighted sum: Lavender (710) sorts before Red
    ''' (255). Negating CompareTo reverses the ascending order.
    ''' </summary>
    Private NotInheritable Class ColorBrightnessComparer
        Implements IComparer(Of Color)

        Public Function Compare(colorA As Color, colorB As Color) As Integer Implements IComparer(Of Color).Compare
            Dim gray_A As Integer = CInt(colorA.R) + CInt(colorA.G) + CInt(colorA.B)
            Dim gray_B As Integer = CInt(colorB.R) + CInt(colorB.G) + CInt(colorB.B)

            Return 0 - gray_A.CompareTo(gray_B)
        End Function
    End Class
End Class
