Friend Module UiHelper
    Friend Sub SetText(ByVal label As Label, ByVal text As String)
        label.Text = text
    End Sub

    ''' <summary>
    ''' Sets the bar to fraction of its Maximum, and its tool tip to the percentage.
    ''' </summary>
    Friend Sub SetProgressBar(ByVal bar As ProgressBar, ByVal fraction As Double, ByVal toolTip As ToolTip)
        bar.Value = AppUtil.Clamp(CInt(fraction * bar.Maximum), bar.Minimum, bar.Maximum)
        toolTip.SetToolTip(bar, (fraction * 100).ToString("0") & " %")
    End Sub
End Module
