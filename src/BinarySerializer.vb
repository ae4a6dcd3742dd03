''' <summary>
''' Writes tags and lists of Long to Stream, and reads them back in the same order. The caller
''' points Stream at the file or memory to use.
''' </summary>
Friend Module BinarySerializer
    Friend Stream As IO.Stream

    Friend Sub WriteInt32(ByVal value As Integer)
        Stream.Write(BitConverter.GetBytes(value), 0, 4)
    End Sub

    Friend Sub WriteList(ByVal list As List(Of Long))
        WriteInt32(list.Count)
        For Each value As Long In list
            Stream.Write(BitConverter.GetBytes(value), 0, 8)
        Next
    End Sub

    Friend Function ReadInt32() As Integer
        Return BitConverter.ToInt32(ReadExactly(4), 0)
    End Function

    ''' <summary>
    ''' Replaces the list's contents with the list that WriteList wrote.
    ''' </summary>
    Friend Sub ReadList(ByVal list As List(Of Long))
        Dim count As Integer = ReadInt32()
        list.Clear()
        For i As Integer = 1 To count
            list.Add(BitConverter.ToInt64(ReadExactly(8), 0))
        Next
    End Sub

    Private Function ReadExactly(ByVal count As Integer) As Byte()
        Dim bytes As Byte() = New Byte(count - 1) {}
        Dim done As Integer = 0
        While done < count
            Dim read As Integer = Stream.Read(bytes, done, count - done)
            If read = 0 Then Throw New IO.EndOfStreamException()
            done += read
        End While
        Return bytes
    End Function
End Module
