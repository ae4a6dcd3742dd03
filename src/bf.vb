''' <summary>
''' A bz over an array of bytes.
''' </summary>
Friend NotInheritable Class bf
    Inherits bz
    Private ReadOnly data As Byte()

    Friend Sub New(ByVal data As Byte())
        MyBase.New(New IO.MemoryStream(data, False))
        Me.data = data
    End Sub

    Friend Function aga() As Byte()
        Return data
    End Function

    Friend Function agc() As Integer
        Return CInt(ky())
    End Function

    ''' <summary>
    ''' Moves on by up to count bytes and gives how many.
    ''' </summary>
    Friend Function agd(ByVal count As Integer) As Integer
        Dim moved As Integer = CInt(Math.Min(count, data.Length - ky()))
        kz(ky() + moved)
        Return moved
    End Function

    ''' <summary>
    ''' Reads a little-endian Int32 and moves on.
    ''' </summary>
    Friend Function agk() As Integer
        Dim position As Integer = agc()
        If agd(4) < 4 Then Throw New IO.EndOfStreamException()
        Return BitConverter.ToInt32(data, position)
    End Function
End Class
