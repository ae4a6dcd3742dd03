<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Turns a failed Trace.Assert into an exception, since Mono only reports it.
''' </summary>
Friend NotInheritable Class ThrowingListener
    Inherits DefaultTraceListener

    Public Overrides Sub Fail(message As String, detailMessage As String)
        Throw New InvalidOperationException("Assertion failed: " & message & " " & detailMessage)
    End Sub

    Friend Shared Sub Install()
        Trace.Listeners.Clear()
        Trace.Listeners.Add(New ThrowingListener())
    End Sub
End Class
