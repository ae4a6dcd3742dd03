''' <summary>
''' Writes the status bar and the program's log file, RaidAnalyzer.log beside the program. Each
''' call takes a text and more parts, joined as text; Nothing adds nothing.
''' </summary>
Friend Module Logger
    Private ReadOnly logPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RaidAnalyzer.log")
    Private ReadOnly logLock As New Object()
    Private logFile As IO.StreamWriter
    Private statusLabel As ToolStripStatusLabel

    ''' <summary>
    ''' Shows the text in the window's status bar; it may be called from any thread.
    ''' </summary>
    Friend Sub SetStatusText(ByVal text As String, ParamArray parts As Object())
        Dim window As MainForm = Startup.Window
        If window Is Nothing OrElse window.IsDisposed Then Return
        Dim message As String = JoinParts(text, parts)
        Try
            If window.InvokeRequired Then
                window.BeginInvoke(New Action(Of MainForm, String)(AddressOf ShowStatus), window, message)
            Else
                ShowStatus(window, message)
            End If
        Catch ex As InvalidOperationException
            ' The window went away meanwhile; there is nothing left to show the text.
        End Try
    End Sub

    Friend Sub SetGlobalText(ByVal text As String, ParamArray parts As Object())
        SetStatusText(text, parts)
    End Sub

    ''' <summary>
    ''' Appends the text as one line to the log file.
    ''' </summary>
    Friend Sub Log(ByVal text As String, ParamArray parts As Object())
        WriteLine(JoinParts(text, parts))
    End Sub

    ''' <summary>
    ''' Logs a numbered message: its code, then its parts.
    ''' </summary>
    Friend Sub LogNumbered(ByVal code As Integer, ParamArray parts As Object())
        WriteLine(code & " " & String.Join(" ", parts.Where(Function(part) part IsNot Nothing)))
    End Sub

    ''' <summary>
    ''' Closes the log file; a later line opens it again.
    ''' </summary>
    Friend Sub CloseLogFile()
        SyncLock logLock
            If logFile IsNot Nothing Then logFile.Dispose()
            logFile = Nothing
        End SyncLock
    End Sub

    Private Sub ShowStatus(ByVal window As MainForm, ByVal message As String)
        If window.IsDisposed Then Return
        If statusLabel Is Nothing OrElse statusLabel.Owner IsNot window.StatusBar Then
            statusLabel = New ToolStripStatusLabel()
            window.StatusBar.Items.Add(statusLabel)
        End If
        statusLabel.Text = message
    End Sub

    Private Sub WriteLine(ByVal line As String)
        SyncLock logLock
            If logFile Is Nothing Then logFile = New IO.StreamWriter(logPath, True) With {.AutoFlush = True}
            logFile.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & line)
        End SyncLock
    End Sub

    Private Function JoinParts(ByVal text As String, ByVal parts As Object()) As String
        Return text & String.Concat(parts)
    End Function
End Module
