''' <summary>
''' Starts the program with no arguments and checks that the window title joins the program name
''' with the enclosure-count setting and that the main tabs number two.
''' </summary>
Public Class WindowTests
    <Fact>
    Public Sub MainWindowCarriesTheTitleFromTheSettings()
        Dim title As String = Nothing
        Dim tabs As Integer
        WindowDriver.Run({}, Sub(window)
                                 title = window.Text
                                 tabs = window.MainTabs.TabCount
                             End Sub)
        Assert.Equal("RaidAnalyzer " & My.MySettings.Default.NumberOfEnclosures, title)
        Assert.Equal(2, tabs)
    End Sub
End Class
