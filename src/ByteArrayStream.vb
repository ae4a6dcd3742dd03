''' <summary>
''' A MemoryStream over an array of bytes, with the reads that PrimitiveReader takes straight from
''' the array.
''' </summary>
Friend NotInheritable Class ByteArrayStream
    Inherits IO.MemoryStream

    Friend Sub New(ByVal data As Byte())
        MyBase.New(data, 0, data.Length, False, True)
    End Sub

    Friend Function GetPosition() As Integer
        Return CInt(Position)
    End Function

    ''' <summary>
    ''' Moves on by up to count bytes and gives how many.
    ''' </summary>
    Friend Function Skip(ByVal count As Integer) As Integer
        Dim moved As Integer = CInt(Math.Min(count, Length - Position))
        Position += moved
        Return moved
    End Function

    ''' <summary>
    ''' Reads a little-endian Int32 and moves on.
    ''' </summary>
    Friend Function ReadInt32() As Integer
        Dim position As Integer = GetPosition()
        If Skip(4) < 4 Then Throw New IO.EndOfStreamException()
        Return BitConverter.ToInt32(GetBuffer(), position)
    End Function
End Class
