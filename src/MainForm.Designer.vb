<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.RefreshTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.MainLayout = New TablePanel()
        Me.MainTabs = New QuietTabControl()
        Me.SetupPage = New System.Windows.Forms.TabPage()
        Me.SetupLayout = New TablePanel()
        Me.SequenceList = New ItemListPanel()
        Me.StartButton = New System.Windows.Forms.Button()
        Me.EnlargeCheck = New System.Windows.Forms.CheckBox()
        Me.ChartPage = New System.Windows.Forms.TabPage()
        Me.ChartLayout = New TablePanel()
        Me.ChartTabs = New System.Windows.Forms.TabControl()
        Me.PlotPage = New System.Windows.Forms.TabPage()
        Me.PlotLayout = New TablePanel()
        Me.PlotBox = New System.Windows.Forms.PictureBox()
        Me.PlotLegendLayout = New TablePanel()
        Me.RangeStartLabel = New System.Windows.Forms.Label()
        Me.RangeEndLabel = New System.Windows.Forms.Label()
        Me.OffsetUpDown = New System.Windows.Forms.NumericUpDown()
        Me.WindowSizeBox = New System.Windows.Forms.DomainUpDown()
        Me.PlotTitleLabel = New System.Windows.Forms.Label()
        Me.ThresholdLabel = New System.Windows.Forms.Label()
        Me.BlockCountBox = New System.Windows.Forms.DomainUpDown()
        Me.SettingsPage = New System.Windows.Forms.TabPage()
        Me.SettingsLayout = New TablePanel()
        Me.CheckLayout = New TablePanel()
        Me.SpectrumBox = New System.Windows.Forms.PictureBox()
        Me.ModeCombo = New System.Windows.Forms.ComboBox()
        Me.ModeLabel = New System.Windows.Forms.Label()
        Me.SizeUpDown = New System.Windows.Forms.NumericUpDown()
        Me.CountLabel = New System.Windows.Forms.Label()
        Me.SizeLabel = New System.Windows.Forms.Label()
        Me.ThresholdCombo = New System.Windows.Forms.ComboBox()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.StatusBar = New System.Windows.Forms.StatusStrip()
        Me.MainLayout.SuspendLayout()
        Me.MainTabs.SuspendLayout()
        Me.SetupPage.SuspendLayout()
        Me.SetupLayout.SuspendLayout()
        Me.ChartPage.SuspendLayout()
        Me.ChartLayout.SuspendLayout()
        Me.ChartTabs.SuspendLayout()
        Me.PlotPage.SuspendLayout()
        Me.PlotLayout.SuspendLayout()
        CType(Me.PlotBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PlotLegendLayout.SuspendLayout()
        CType(Me.OffsetUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SettingsPage.SuspendLayout()
        Me.SettingsLayout.SuspendLayout()
        Me.CheckLayout.SuspendLayout()
        CType(Me.SpectrumBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SizeUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RefreshTimer
        '
        Me.RefreshTimer.Interval = 1000
        '
        'MainLayout
        '
        Me.MainLayout.ColumnCount = 2
        Me.MainLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.MainLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.MainLayout.Controls.Add(Me.MainTabs, 0, 0)
        Me.MainLayout.Controls.Add(Me.StatusBar, 0, 1)
        Me.MainLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainLayout.Location = New System.Drawing.Point(0, 0)
        Me.MainLayout.Name = "MainLayout"
        Me.MainLayout.RowCount = 2
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.MainLayout.Size = New System.Drawing.Size(935, 598)
        Me.MainLayout.TabIndex = 0
        '
        'MainTabs
        '
        Me.MainLayout.SetColumnSpan(Me.MainTabs, 2)
        Me.MainTabs.Controls.Add(Me.SetupPage)
        Me.MainTabs.Controls.Add(Me.ChartPage)
        Me.MainTabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainTabs.Location = New System.Drawing.Point(3, 3)
        Me.MainTabs.Name = "MainTabs"
        Me.MainTabs.SelectedIndex = 0
        Me.MainTabs.Size = New System.Drawing.Size(929, 572)
        Me.MainTabs.TabIndex = 2
        '
        'SetupPage
        '
        Me.SetupPage.Controls.Add(Me.SetupLayout)
        Me.SetupPage.Location = New System.Drawing.Point(4, 22)
        Me.SetupPage.Name = "SetupPage"
        Me.SetupPage.Padding = New System.Windows.Forms.Padding(3)
        Me.SetupPage.Size = New System.Drawing.Size(921, 546)
        Me.SetupPage.TabIndex = 0
        Me.SetupPage.Text = "Zeiten"
        Me.SetupPage.UseVisualStyleBackColor = True
        '
        'SetupLayout
        '
        Me.SetupLayout.ColumnCount = 2
        Me.SetupLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.SetupLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.SetupLayout.Controls.Add(Me.SequenceList, 0, 0)
        Me.SetupLayout.Controls.Add(Me.StartButton, 1, 1)
        Me.SetupLayout.Controls.Add(Me.EnlargeCheck, 0, 1)
        Me.SetupLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SetupLayout.Location = New System.Drawing.Point(3, 3)
        Me.SetupLayout.Name = "SetupLayout"
        Me.SetupLayout.RowCount = 2
        Me.SetupLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.SetupLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SetupLayout.Size = New System.Drawing.Size(915, 540)
        Me.SetupLayout.TabIndex = 1
        '
        'SequenceList
        '
        Me.SetupLayout.SetColumnSpan(Me.SequenceList, 2)
        Me.SequenceList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SequenceList.EnableEdit = True
        Me.SequenceList.Location = New System.Drawing.Point(3, 3)
        Me.SequenceList.MultiSelect = True
        Me.SequenceList.Name = "SequenceList"
        Me.SequenceList.ScrollBar = False
        Me.SequenceList.Size = New System.Drawing.Size(909, 482)
        Me.SequenceList.TabIndex = 0
        '
        'StartButton
        '
        Me.StartButton.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.StartButton.Location = New System.Drawing.Point(730, 498)
        Me.StartButton.Margin = New System.Windows.Forms.Padding(10)
        Me.StartButton.Name = "StartButton"
        Me.StartButton.Size = New System.Drawing.Size(175, 32)
        Me.StartButton.TabIndex = 0
        Me.StartButton.Text = "Speichern"
        Me.StartButton.UseVisualStyleBackColor = True
        '
        'EnlargeCheck
        '
        Me.EnlargeCheck.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.EnlargeCheck.AutoSize = True
        Me.EnlargeCheck.Location = New System.Drawing.Point(10, 505)
        Me.EnlargeCheck.Margin = New System.Windows.Forms.Padding(10, 3, 3, 3)
        Me.EnlargeCheck.Name = "EnlargeCheck"
        Me.EnlargeCheck.Size = New System.Drawing.Size(251, 17)
        Me.EnlargeCheck.TabIndex = 1
        Me.EnlargeCheck.Text = "Automatisch nach Beenden des Tests Speichern"
        Me.EnlargeCheck.UseVisualStyleBackColor = True
        Me.EnlargeCheck.Visible = False
        '
        'ChartPage
        '
        Me.ChartPage.Controls.Add(Me.ChartLayout)
        Me.ChartPage.Location = New System.Drawing.Point(4, 22)
        Me.ChartPage.Name = "ChartPage"
        Me.ChartPage.Padding = New System.Windows.Forms.Padding(3)
        Me.ChartPage.Size = New System.Drawing.Size(921, 546)
        Me.ChartPage.TabIndex = 1
        Me.ChartPage.Text = "Laufwerke"
        Me.ChartPage.UseVisualStyleBackColor = True
        '
        'ChartLayout
        '
        Me.ChartLayout.ColumnCount = 1
        Me.ChartLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ChartLayout.Controls.Add(Me.ChartTabs, 0, 0)
        Me.ChartLayout.Controls.Add(Me.ProgressBar, 0, 1)
        Me.ChartLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChartLayout.Location = New System.Drawing.Point(3, 3)
        Me.ChartLayout.Name = "ChartLayout"
        Me.ChartLayout.RowCount = 2
        Me.ChartLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ChartLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.ChartLayout.Size = New System.Drawing.Size(915, 540)
        Me.ChartLayout.TabIndex = 1
        '
        'ChartTabs
        '
        Me.ChartTabs.Controls.Add(Me.PlotPage)
        Me.ChartTabs.Controls.Add(Me.SettingsPage)
        Me.ChartTabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChartTabs.Location = New System.Drawing.Point(3, 3)
        Me.ChartTabs.Name = "ChartTabs"
        Me.ChartTabs.SelectedIndex = 0
        Me.ChartTabs.Size = New System.Drawing.Size(909, 505)
        Me.ChartTabs.TabIndex = 0
        '
        'PlotPage
        '
        Me.PlotPage.Controls.Add(Me.PlotLayout)
        Me.PlotPage.Location = New System.Drawing.Point(4, 22)
        Me.PlotPage.Name = "PlotPage"
        Me.PlotPage.Padding = New System.Windows.Forms.Padding(3)
        Me.PlotPage.Size = New System.Drawing.Size(901, 479)
        Me.PlotPage.TabIndex = 0
        Me.PlotPage.Text = "Diagramm"
        Me.PlotPage.UseVisualStyleBackColor = True
        '
        'PlotLayout
        '
        Me.PlotLayout.ColumnCount = 1
        Me.PlotLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PlotLayout.Controls.Add(Me.PlotBox, 0, 0)
        Me.PlotLayout.Controls.Add(Me.PlotLegendLayout, 0, 1)
        Me.PlotLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PlotLayout.Location = New System.Drawing.Point(3, 3)
        Me.PlotLayout.Name = "PlotLayout"
        Me.PlotLayout.RowCount = 2
        Me.PlotLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PlotLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PlotLayout.Size = New System.Drawing.Size(895, 473)
        Me.PlotLayout.TabIndex = 0
        '
        'PlotBox
        '
        Me.PlotBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PlotBox.Location = New System.Drawing.Point(3, 3)
        Me.PlotBox.MinimumSize = New System.Drawing.Size(600, 200)
        Me.PlotBox.Name = "PlotBox"
        Me.PlotBox.Size = New System.Drawing.Size(889, 404)
        Me.PlotBox.TabIndex = 0
        Me.PlotBox.TabStop = False
        '
        'PlotLegendLayout
        '
        Me.PlotLegendLayout.AutoSize = True
        Me.PlotLegendLayout.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PlotLegendLayout.ColumnCount = 6
        Me.PlotLegendLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.PlotLegendLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.PlotLegendLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.PlotLegendLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.PlotLegendLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.PlotLegendLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.PlotLegendLayout.Controls.Add(Me.RangeStartLabel, 0, 1)
        Me.PlotLegendLayout.Controls.Add(Me.RangeEndLabel, 2, 1)
        Me.PlotLegendLayout.Controls.Add(Me.OffsetUpDown, 1, 1)
        Me.PlotLegendLayout.Controls.Add(Me.WindowSizeBox, 3, 1)
        Me.PlotLegendLayout.Controls.Add(Me.PlotTitleLabel, 0, 0)
        Me.PlotLegendLayout.Controls.Add(Me.ThresholdLabel, 4, 1)
        Me.PlotLegendLayout.Controls.Add(Me.BlockCountBox, 5, 1)
        Me.PlotLegendLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PlotLegendLayout.Location = New System.Drawing.Point(5, 415)
        Me.PlotLegendLayout.Margin = New System.Windows.Forms.Padding(5)
        Me.PlotLegendLayout.Name = "PlotLegendLayout"
        Me.PlotLegendLayout.RowCount = 2
        Me.PlotLegendLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PlotLegendLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PlotLegendLayout.Size = New System.Drawing.Size(885, 53)
        Me.PlotLegendLayout.TabIndex = 1
        '
        'RangeStartLabel
        '
        Me.RangeStartLabel.AutoSize = True
        Me.RangeStartLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RangeStartLabel.Location = New System.Drawing.Point(5, 28)
        Me.RangeStartLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.RangeStartLabel.Name = "RangeStartLabel"
        Me.RangeStartLabel.Size = New System.Drawing.Size(137, 20)
        Me.RangeStartLabel.TabIndex = 1
        Me.RangeStartLabel.Text = "Stripe size:"
        Me.RangeStartLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RangeEndLabel
        '
        Me.RangeEndLabel.AutoSize = True
        Me.RangeEndLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RangeEndLabel.Location = New System.Drawing.Point(299, 28)
        Me.RangeEndLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.RangeEndLabel.Name = "RangeEndLabel"
        Me.RangeEndLabel.Size = New System.Drawing.Size(137, 20)
        Me.RangeEndLabel.TabIndex = 2
        Me.RangeEndLabel.Text = "32 blocks"
        Me.RangeEndLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'OffsetUpDown
        '
        Me.OffsetUpDown.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.OffsetUpDown.Location = New System.Drawing.Point(152, 28)
        Me.OffsetUpDown.Margin = New System.Windows.Forms.Padding(5)
        Me.OffsetUpDown.Name = "OffsetUpDown"
        Me.OffsetUpDown.Size = New System.Drawing.Size(120, 20)
        Me.OffsetUpDown.TabIndex = 3
        '
        'WindowSizeBox
        '
        Me.WindowSizeBox.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.WindowSizeBox.Location = New System.Drawing.Point(446, 28)
        Me.WindowSizeBox.Margin = New System.Windows.Forms.Padding(5)
        Me.WindowSizeBox.Name = "WindowSizeBox"
        Me.WindowSizeBox.Size = New System.Drawing.Size(120, 20)
        Me.WindowSizeBox.TabIndex = 4
        '
        'PlotTitleLabel
        '
        Me.PlotTitleLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.PlotTitleLabel.AutoSize = True
        Me.PlotLegendLayout.SetColumnSpan(Me.PlotTitleLabel, 6)
        Me.PlotTitleLabel.Location = New System.Drawing.Point(308, 5)
        Me.PlotTitleLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.PlotTitleLabel.Name = "PlotTitleLabel"
        Me.PlotTitleLabel.Size = New System.Drawing.Size(269, 13)
        Me.PlotTitleLabel.TabIndex = 0
        Me.PlotTitleLabel.Text = "Messdiagramm"
        '
        'ThresholdLabel
        '
        Me.ThresholdLabel.AutoSize = True
        Me.ThresholdLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ThresholdLabel.Location = New System.Drawing.Point(591, 23)
        Me.ThresholdLabel.Name = "ThresholdLabel"
        Me.ThresholdLabel.Size = New System.Drawing.Size(141, 30)
        Me.ThresholdLabel.TabIndex = 5
        Me.ThresholdLabel.Text = "Sample:"
        Me.ThresholdLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'BlockCountBox
        '
        Me.BlockCountBox.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.BlockCountBox.Location = New System.Drawing.Point(738, 28)
        Me.BlockCountBox.Name = "BlockCountBox"
        Me.BlockCountBox.Size = New System.Drawing.Size(120, 20)
        Me.BlockCountBox.TabIndex = 6
        Me.BlockCountBox.Text = "1 - 1"
        '
        'SettingsPage
        '
        Me.SettingsPage.Controls.Add(Me.SettingsLayout)
        Me.SettingsPage.Location = New System.Drawing.Point(4, 22)
        Me.SettingsPage.Name = "SettingsPage"
        Me.SettingsPage.Padding = New System.Windows.Forms.Padding(3)
        Me.SettingsPage.Size = New System.Drawing.Size(901, 479)
        Me.SettingsPage.TabIndex = 1
        Me.SettingsPage.Text = "Zeiten"
        Me.SettingsPage.UseVisualStyleBackColor = True
        '
        'SettingsLayout
        '
        Me.SettingsLayout.ColumnCount = 6
        Me.SettingsLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.SettingsLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.SettingsLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.SettingsLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.SettingsLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.SettingsLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.SettingsLayout.Controls.Add(Me.CheckLayout, 0, 0)
        Me.SettingsLayout.Controls.Add(Me.ModeCombo, 5, 1)
        Me.SettingsLayout.Controls.Add(Me.ModeLabel, 4, 1)
        Me.SettingsLayout.Controls.Add(Me.SizeUpDown, 3, 1)
        Me.SettingsLayout.Controls.Add(Me.CountLabel, 2, 1)
        Me.SettingsLayout.Controls.Add(Me.SizeLabel, 0, 1)
        Me.SettingsLayout.Controls.Add(Me.ThresholdCombo, 1, 1)
        Me.SettingsLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SettingsLayout.Location = New System.Drawing.Point(3, 3)
        Me.SettingsLayout.Name = "SettingsLayout"
        Me.SettingsLayout.RowCount = 2
        Me.SettingsLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.SettingsLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsLayout.Size = New System.Drawing.Size(895, 473)
        Me.SettingsLayout.TabIndex = 0
        '
        'CheckLayout
        '
        Me.CheckLayout.ColumnCount = 1
        Me.SettingsLayout.SetColumnSpan(Me.CheckLayout, 6)
        Me.CheckLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.CheckLayout.Controls.Add(Me.SpectrumBox, 0, 4)
        Me.CheckLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CheckLayout.GrowStyle = System.Windows.Forms.TableLayoutPanelGrowStyle.AddColumns
        Me.CheckLayout.Location = New System.Drawing.Point(3, 3)
        Me.CheckLayout.Name = "CheckLayout"
        Me.CheckLayout.RowCount = 5
        Me.CheckLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 18.26484!))
        Me.CheckLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 18.26484!))
        Me.CheckLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 18.26484!))
        Me.CheckLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 18.08219!))
        Me.CheckLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 27.12329!))
        Me.CheckLayout.Size = New System.Drawing.Size(889, 440)
        Me.CheckLayout.TabIndex = 2
        '
        'SpectrumBox
        '
        Me.SpectrumBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SpectrumBox.Location = New System.Drawing.Point(3, 322)
        Me.SpectrumBox.Name = "SpectrumBox"
        Me.SpectrumBox.Size = New System.Drawing.Size(883, 115)
        Me.SpectrumBox.TabIndex = 0
        Me.SpectrumBox.TabStop = False
        '
        'ModeCombo
        '
        Me.ModeCombo.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.ModeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ModeCombo.FormattingEnabled = True
        Me.ModeCombo.Items.AddRange(New Object() {"Disk", "Time", "Both"})
        Me.ModeCombo.Location = New System.Drawing.Point(748, 449)
        Me.ModeCombo.Name = "ModeCombo"
        Me.ModeCombo.Size = New System.Drawing.Size(144, 21)
        Me.ModeCombo.TabIndex = 1
        '
        'ModeLabel
        '
        Me.ModeLabel.AutoSize = True
        Me.ModeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ModeLabel.Location = New System.Drawing.Point(599, 446)
        Me.ModeLabel.Name = "ModeLabel"
        Me.ModeLabel.Size = New System.Drawing.Size(143, 27)
        Me.ModeLabel.TabIndex = 0
        Me.ModeLabel.Text = "Stripe size:"
        Me.ModeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SizeUpDown
        '
        Me.SizeUpDown.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.SizeUpDown.Location = New System.Drawing.Point(450, 449)
        Me.SizeUpDown.Maximum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.SizeUpDown.Minimum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.SizeUpDown.Name = "SizeUpDown"
        Me.SizeUpDown.Size = New System.Drawing.Size(83, 20)
        Me.SizeUpDown.TabIndex = 4
        Me.SizeUpDown.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'CountLabel
        '
        Me.CountLabel.AutoSize = True
        Me.CountLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CountLabel.Location = New System.Drawing.Point(301, 446)
        Me.CountLabel.Name = "CountLabel"
        Me.CountLabel.Size = New System.Drawing.Size(143, 27)
        Me.CountLabel.TabIndex = 3
        Me.CountLabel.Text = "Zeichnen:"
        Me.CountLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SizeLabel
        '
        Me.SizeLabel.AutoSize = True
        Me.SizeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SizeLabel.Location = New System.Drawing.Point(3, 446)
        Me.SizeLabel.Name = "SizeLabel"
        Me.SizeLabel.Size = New System.Drawing.Size(143, 27)
        Me.SizeLabel.TabIndex = 5
        Me.SizeLabel.Text = "Samples:"
        Me.SizeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ThresholdCombo
        '
        Me.ThresholdCombo.Cursor = System.Windows.Forms.Cursors.Default
        Me.ThresholdCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ThresholdCombo.FormattingEnabled = True
        Me.ThresholdCombo.Items.AddRange(New Object() {"90 %", "75 %", "50 %"})
        Me.ThresholdCombo.Location = New System.Drawing.Point(152, 449)
        Me.ThresholdCombo.Name = "ThresholdCombo"
        Me.ThresholdCombo.Size = New System.Drawing.Size(121, 21)
        Me.ThresholdCombo.TabIndex = 6
        '
        'ProgressBar
        '
        Me.ProgressBar.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar.Location = New System.Drawing.Point(3, 514)
        Me.ProgressBar.Maximum = 1000
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(909, 23)
        Me.ProgressBar.TabIndex = 1
        '
        'StatusBar
        '
        Me.MainLayout.SetColumnSpan(Me.StatusBar, 2)
        Me.StatusBar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusBar.Location = New System.Drawing.Point(0, 578)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.Size = New System.Drawing.Size(935, 20)
        Me.StatusBar.TabIndex = 1
        Me.StatusBar.Text = "StatusBar"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(935, 598)
        Me.Controls.Add(Me.MainLayout)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RaidAnalyzer"
        Me.MainLayout.ResumeLayout(False)
        Me.MainLayout.PerformLayout()
        Me.MainTabs.ResumeLayout(False)
        Me.SetupPage.ResumeLayout(False)
        Me.SetupLayout.ResumeLayout(False)
        Me.SetupLayout.PerformLayout()
        Me.ChartPage.ResumeLayout(False)
        Me.ChartLayout.ResumeLayout(False)
        Me.ChartTabs.ResumeLayout(False)
        Me.PlotPage.ResumeLayout(False)
        Me.PlotLayout.ResumeLayout(False)
        Me.PlotLayout.PerformLayout()
        CType(Me.PlotBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PlotLegendLayout.ResumeLayout(False)
        Me.PlotLegendLayout.PerformLayout()
        CType(Me.OffsetUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SettingsPage.ResumeLayout(False)
        Me.SettingsLayout.ResumeLayout(False)
        Me.SettingsLayout.PerformLayout()
        Me.CheckLayout.ResumeLayout(False)
        CType(Me.SpectrumBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SizeUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MainLayout As TablePanel
    Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents MainTabs As QuietTabControl
    Friend WithEvents SetupPage As System.Windows.Forms.TabPage
    Friend WithEvents ChartPage As System.Windows.Forms.TabPage
    Friend WithEvents ChartTabs As System.Windows.Forms.TabControl
    Friend WithEvents PlotPage As System.Windows.Forms.TabPage
    Friend WithEvents SettingsPage As System.Windows.Forms.TabPage
    Friend WithEvents SequenceList As ItemListPanel
    Friend WithEvents SetupLayout As TablePanel
    Friend WithEvents PlotLayout As TablePanel
    Friend WithEvents PlotBox As System.Windows.Forms.PictureBox
    Friend WithEvents PlotLegendLayout As TablePanel
    Friend WithEvents PlotTitleLabel As System.Windows.Forms.Label
    Friend WithEvents RangeStartLabel As System.Windows.Forms.Label
    Friend WithEvents RangeEndLabel As System.Windows.Forms.Label
    Friend WithEvents OffsetUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents WindowSizeBox As System.Windows.Forms.DomainUpDown
    Friend WithEvents ChartLayout As TablePanel
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents SettingsLayout As TablePanel
    Friend WithEvents ModeLabel As System.Windows.Forms.Label
    Friend WithEvents ModeCombo As System.Windows.Forms.ComboBox
    Friend WithEvents CheckLayout As TablePanel
    Friend WithEvents SpectrumBox As System.Windows.Forms.PictureBox
    Friend WithEvents RefreshTimer As System.Windows.Forms.Timer
    Friend WithEvents StartButton As System.Windows.Forms.Button
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents CountLabel As System.Windows.Forms.Label
    Friend WithEvents SizeUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents SizeLabel As System.Windows.Forms.Label
    Friend WithEvents ThresholdCombo As System.Windows.Forms.ComboBox
    Friend WithEvents ThresholdLabel As System.Windows.Forms.Label
    Friend WithEvents BlockCountBox As System.Windows.Forms.DomainUpDown
    Friend WithEvents EnlargeCheck As System.Windows.Forms.CheckBox
End Class
