Friend Module Numerics
    Friend Function AlignDown(ByVal value As Long, ByVal alignment As Long) As Long
        Return value - value Mod alignment
    End Function

    ''' <summary>
    ''' An object for SyncLock alone.
    ''' </summary>
    Friend NotInheritable Class StripeLock
    End Class
End Module
