''' <summary>
''' The stream that PrimitiveReader reads, over any System.IO.Stream.
''' </summary>
Friend Class bz
    Private ReadOnly stream As IO.Stream

    Friend Sub New(ByVal stream As IO.Stream)
        Me.stream = stream
    End Sub

    Friend Function kt() As Boolean
        Return stream.CanRead
    End Function

    Friend Function ku() As Boolean
        Return stream.CanSeek
    End Function

    Friend Function ky() As Long
        Return stream.Position
    End Function

    Friend Sub kz(ByVal position As Long)
        stream.Position = position
    End Sub

    ''' <summary>
    ''' Reads one byte; -1 at the end.
    ''' </summary>
    Friend Function agg() As Integer
        Return stream.ReadByte()
    End Function

    ''' <summary>
    ''' Reads up to count bytes into buffer at offset and gives how many came.
    ''' </summary>
    Friend Function lc(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
        Return stream.Read(buffer, offset, count)
    End Function

    Friend Function ld(ByVal offset As Long, ByVal origin As Integer) As Long
        Return stream.Seek(offset, CType(origin, IO.SeekOrigin))
    End Function

    Friend Sub arw()
        stream.Dispose()
    End Sub
End Class
