Friend Module AppUtil
    ''' <summary>
    ''' The number of workers of the parallel passes, one for each processor.
    ''' </summary>
    Friend ReadOnly WorkerCount As Integer = Environment.ProcessorCount

    ''' <summary>
    ''' Set when the window closes; the analysis loop stops at its next check.
    ''' </summary>
    Friend CancelRequested As Boolean

    Private ReadOnly random As New Random()

    ''' <summary>
    ''' The number of worker threads that the thread pool keeps ready.
    ''' </summary>
    Friend Function GetMinWorkerThreads() As Integer
        Dim workerThreads, ioThreads As Integer
        Threading.ThreadPool.GetMinThreads(workerThreads, ioThreads)
        Return workerThreads
    End Function

    ''' <summary>
    ''' A random whole number from 0 to max, both ends included.
    ''' </summary>
    Friend Function RandomLong(ByVal max As Long) As Long
        SyncLock random
            Return CLng(Math.Floor(random.NextDouble() * (max + 1)))
        End SyncLock
    End Function

    Friend Sub Swap(Of T)(ByRef first As T, ByRef second As T)
        Dim kept As T = first
        first = second
        second = kept
    End Sub

    Friend Function Clamp(ByVal value As Integer, ByVal low As Integer, ByVal high As Integer) As Integer
        Return Math.Max(low, Math.Min(high, value))
    End Function

    Friend Function GetApplicationIcon() As Icon
        Return Icon.ExtractAssociatedIcon(Application.ExecutablePath)
    End Function

    ''' <summary>
    ''' The smallest number not below value that leaves residue modulo modulus.
    ''' </summary>
    Friend Function RoundUpToResidue(ByVal value As Long, ByVal residue As Long, ByVal modulus As Long) As Long
        Dim shortfall As Long = ((residue - value) Mod modulus + modulus) Mod modulus
        Return value + shortfall
    End Function

    ''' <summary>
    ''' The largest number not above value that leaves residue modulo modulus.
    ''' </summary>
    Friend Function RoundDownToResidue(ByVal value As Long, ByVal residue As Long, ByVal modulus As Long) As Long
        Dim excess As Long = ((value - residue) Mod modulus + modulus) Mod modulus
        Return value - excess
    End Function

    Friend Sub CopyList(ByVal source As List(Of Long), ByVal target As List(Of Long))
        target.Clear()
        target.AddRange(source)
    End Sub

    Friend NotInheritable Class UnknownModeException
        Inherits Exception
    End Class
End Module
