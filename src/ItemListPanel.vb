''' <summary>
''' The drive list of the first tab: a row for each drive with its path, serial and size, a
''' totals line below, and buttons that add drives through a file dialog and remove the selected
''' ones while EnableEdit is set.
''' </summary>
Friend NotInheritable Class ItemListPanel
    Inherits UserControl

    Private ReadOnly driveList As New ListView() With {.View = View.Details, .FullRowSelect = True, .Dock = DockStyle.Fill}
    Private ReadOnly totalsLabel As New Label() With {.Dock = DockStyle.Bottom, .Height = 24, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly buttonPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .AutoSize = True}
    Private ReadOnly addButton As New Button() With {.Text = "Hinzufügen...", .AutoSize = True}
    Private ReadOnly removeButton As New Button() With {.Text = "Entfernen", .AutoSize = True}
    Private editEnabled As Boolean

    Public Sub New()
        driveList.Columns.Add("Path", 500)
        driveList.Columns.Add("Serial", 200)
        driveList.Columns.Add("Size", 150, HorizontalAlignment.Right)
        buttonPanel.Controls.Add(addButton)
        buttonPanel.Controls.Add(removeButton)
        Controls.Add(driveList)
        Controls.Add(totalsLabel)
        Controls.Add(buttonPanel)
        AddHandler addButton.Click, AddressOf AddButton_Click
        AddHandler removeButton.Click, AddressOf RemoveButton_Click
    End Sub

    Public Property EnableEdit As Boolean
        Get
            Return editEnabled
        End Get
        Set(value As Boolean)
            editEnabled = value
            addButton.Enabled = value
            removeButton.Enabled = value
        End Set
    End Property

    Public Property MultiSelect As Boolean
        Get
            Return driveList.MultiSelect
        End Get
        Set(value As Boolean)
            driveList.MultiSelect = value
        End Set
    End Property

    Public Property ScrollBar As Boolean
        Get
            Return driveList.Scrollable
        End Get
        Set(value As Boolean)
            driveList.Scrollable = value
        End Set
    End Property

    ''' <summary>
    ''' Opens the drive and lists it; one that can't be opened is reported in the status bar and
    ''' left out.
    ''' </summary>
    Friend Sub AddDrive(ByVal path As String)
        Try
            Dim disk As Record = AppStartup.OpenDisk(path)
            driveList.Items.Add(New ListViewItem({path, disk.GetSerialNumber(), FormatSize(disk.GetLength())}) With {.Tag = disk})
            CalculateTotals()
        Catch ex As Exception
            Logger.SetStatusText("Cannot open ", path, ": ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The listed drives, in list order.
    ''' </summary>
    Friend Function GetRecords() As List(Of Record)
        Return driveList.Items.Cast(Of ListViewItem)().Select(Function(item) DirectCast(item.Tag, Record)).ToList()
    End Function

    Friend Function GetStatusText() As String
        Return totalsLabel.Text
    End Function

    ''' <summary>
    ''' Brings the totals line up to date: the number of drives and the length all of them share,
    ''' which the analysis reads in 32 MiB blocks.
    ''' </summary>
    Friend Sub CalculateTotals()
        Dim disks As List(Of Record) = GetRecords()
        Dim sharedLength As Long = If(disks.Count = 0, 0L, disks.Min(Function(disk) disk.GetLength()))
        totalsLabel.Text = String.Format("{0} drives, shared length {1}: {2} blocks of 32 MiB", disks.Count, FormatSize(sharedLength), sharedLength \ 33554432L)
    End Sub

    ''' <summary>
    ''' Keeps the list from being edited while the analysis reads its drives.
    ''' </summary>
    Friend Sub PrepareAnalyze()
        EnableEdit = False
    End Sub

    Private Sub AddButton_Click(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog() With {.Multiselect = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            For Each path As String In dialog.FileNames
                AddDrive(path)
            Next
        End Using
    End Sub

    Private Sub RemoveButton_Click(sender As Object, e As EventArgs)
        For Each item As ListViewItem In driveList.SelectedItems.Cast(Of ListViewItem)().ToList()
            driveList.Items.Remove(item)
        Next
        CalculateTotals()
    End Sub

    Private Shared Function FormatSize(ByVal length As Long) As String
        Return String.Format("{0:N0} MiB", length \ 1048576L)
    End Function
End Class
