''' <summary>
''' One member drive, opened read-only by its path. Here an image file stands in for the drive.
''' </summary>
Friend NotInheritable Class Record
    Private ReadOnly drivePath As String
    Private stream As IO.FileStream

    Friend Sub New(ByVal path As String)
        drivePath = path
        stream = New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
    End Sub

    Friend Function GetDrivePath() As String
        Return drivePath
    End Function

    Friend Function GetSerialNumber() As String
        ' Stand-in: an image file has no serial number, so its name without extension serves.
        Return IO.Path.GetFileNameWithoutExtension(drivePath)
    End Function

    Friend Function GetLength() As Long
        Return stream.Length
    End Function

    ''' <summary>
    ''' Reads count bytes from position into buffer at offset. A drive closed while the program
    ''' ends reads nothing, and the analysis stops at its next check.
    ''' </summary>
    Friend Sub ReadBlock(ByVal position As Long, ByVal buffer As Byte(), ByVal count As Long, ByVal offset As Integer, ByVal n As Integer)
        SyncLock Me
            If stream Is Nothing Then Return
            stream.Position = position
            Dim done As Long = 0
            While done < count
                Dim read As Integer = stream.Read(buffer, CInt(offset + done), CInt(count - done))
                If read = 0 Then Throw New IO.EndOfStreamException(drivePath)
                done += read
            End While
        End SyncLock
    End Sub

    Friend Sub Close()
        SyncLock Me
            If stream IsNot Nothing Then stream.Dispose()
            stream = Nothing
        End SyncLock
    End Sub
End Class
