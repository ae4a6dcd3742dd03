''' <summary>
''' Opens and closes the drives, and runs the program's parallel passes: a pass spreads its calls
''' over AppUtil.WorkerCount workers, and each call learns the number of the worker that runs it.
''' </summary>
Friend Module AppStartup
    Friend Enum ParallelOptions
        None
    End Enum

    Private ReadOnly openDisks As New List(Of Record)
    Private workers As Threading.Thread() = {}
    Private failure As Exception

    ''' <summary>
    ''' Lists each drive named on the command line.
    ''' </summary>
    Friend Sub Prepare()
        For Each path As String In AppHost.GetInstance().Arguments
            Startup.Window.SequenceList.AddDrive(path)
        Next
    End Sub

    Friend Function OpenDisk(ByVal path As String) As Record
        Dim disk As New Record(path)
        SyncLock openDisks
            openDisks.Add(disk)
        End SyncLock
        Return disk
    End Function

    Friend Sub CloseAllDisks()
        SyncLock openDisks
            For Each disk As Record In openDisks
                disk.Close()
            Next
            openDisks.Clear()
        End SyncLock
    End Sub

    Friend Sub RunParallel(ByVal items As List(Of Object), ByVal state As Object, ByVal body As Action(Of Object, Object, Integer), ByVal options As ParallelOptions)
        Start(items.Count, Sub(index, worker) body(state, items(index), worker))
    End Sub

    Friend Sub WaitAll()
        For Each thread As Threading.Thread In workers
            thread.Join()
        Next
        Dim caught As Exception = failure
        failure = Nothing
        If caught IsNot Nothing Then Throw New AggregateException(caught)
    End Sub

    ''' <summary>
    ''' Calls body for each index from first to last - 1.
    ''' </summary>
    Friend Sub RunParallelFor(ByVal first As Integer, ByVal last As Integer, ByVal body As Action(Of Integer, Integer), ByVal options As ParallelOptions)
        Start(last - first, Sub(index, worker) body(first + index, worker))
    End Sub

    Private Sub Start(ByVal count As Integer, ByVal body As Action(Of Integer, Integer))
        Dim nextIndex As Integer = -1
        workers = New Threading.Thread(AppUtil.WorkerCount - 1) {}
        For w As Integer = 0 To AppUtil.WorkerCount - 1
            Dim worker As Integer = w
            workers(w) = New Threading.Thread(
                Sub()
                    Try
                        Dim index As Integer = Threading.Interlocked.Increment(nextIndex)
                        While index < count
                            body(index, worker)
                            index = Threading.Interlocked.Increment(nextIndex)
                        End While
                    Catch ex As Exception
                        failure = ex
                    End Try
                End Sub)
            workers(w).Start()
        Next
    End Sub
End Module
