''' <summary>
''' Reports a run's progress and its end to the status bar and the log.
''' </summary>
Friend NotInheritable Class ReportWriter
    Private ReadOnly name As String

    Friend Sub New(ByVal name As String)
        Me.name = name
    End Sub

    Friend Sub UpdateProgress(ByVal done As Long, ByVal total As Long, ByVal text As String)
        Dim message As String = String.Format("{0} {1:N0} / {2:N0} MiB ({3:0} %) {4}", name, done \ 1048576, total \ 1048576, done * 100 / total, text)
        Logger.SetStatusText(message)
        Logger.Log(message)
    End Sub

    Friend Sub Complete()
        Logger.SetStatusText(name, " complete")
        Logger.Log(name, " complete")
    End Sub
End Class
