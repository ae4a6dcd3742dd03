''' <summary>
''' PrimitiveReader over a ByteArrayStream and over a FileStream on a temp file.
''' </summary>
Public Class ReaderTests
    ' Stream byte j of a Single, Double or Decimal holds byte positions(j) of its value layout.
    Private Shared ReadOnly SinglePlaces As Integer() = {3, 2, 0, 1}
    Private Shared ReadOnly DoublePlaces As Integer() = {6, 1, 2, 4, 5, 3, 0, 7}
    Private Shared ReadOnly DecimalPlaces As Integer() = {13, 6, 2, 7, 5, 10, 15, 0, 14, 11, 12, 1, 8, 3, 9, 4}

    ''' <summary>
    ''' Stream byte j is value(positions(j)), so the reader has to undo exactly this order to get
    ''' the number back.
    ''' </summary>
    Private Shared Function Place(value As Byte(), positions As Integer()) As Byte()
        Return positions.Select(Function(p) value(p)).ToArray()
    End Function

    ''' <summary>
    ''' Reads through a real FileStream; the reader is closed and the file deleted even when check
    ''' throws.
    ''' </summary>
    Private Shared Sub ReadFile(data As Byte(), check As Action(Of PrimitiveReader))
        Dim path As String = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllBytes(path, data)
            Dim reader As New PrimitiveReader(New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read))
            Try
                check(reader)
            Finally
                reader.Close()
            End Try
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub FileStreamNumbersFollowEachReadersByteOrder()
        Dim decimalValue As Decimal = -1234567890123456789.012345D
        ' Decimal.GetBits gives four Int32 parts, and BitConverter turns each into four bytes,
        ' making the 16-byte layout that DecimalPlaces reorders.
        Dim decimalLayout As Byte() = Decimal.GetBits(decimalValue).SelectMany(Function(part) BitConverter.GetBytes(part)).ToArray()
        Dim data As New List(Of Byte) From {
            &H1, &H2, &HF3, &H4, &H1, &H2, &HF3, &H4,
            &H81, &H22, &H33, &H44, &H55, &H66, &H77, &H88,
            &H11, &H22, &H33, &H44, &H55, &H66, &H77, &HF8,
            &HFF, &HFE, &H1, &H2, &H2, &H0, 200, &H7}
        data.AddRange(Place(BitConverter.GetBytes(1.5F), SinglePlaces))
        data.AddRange(Place(BitConverter.GetBytes(-2.25R), DoublePlaces))
        data.AddRange(Place(decimalLayout, DecimalPlaces))
        data.Add(&H9)
        ReadFile(data.ToArray(),
            Sub(reader)
                ' The first two groups of four bytes are the same, so the signed and unsigned
                ' 32-bit reads must give the same bit pattern.
                Assert.Equal(&HF3020104, reader.ReadInt32())
                Assert.Equal(&HF3020104UI, reader.ReadUInt32())
                Assert.Equal(&H8144667733228855L, reader.ReadInt64())
                Assert.Equal(&HF822116644337755UL, reader.ReadUInt64())
                ' FF FE reads as FFFE, which is -2, while 01 02 reads as 0201, which is 513, so
                ' the two 16-bit readers take their bytes in opposite orders.
                Assert.Equal(CShort(-2), reader.ReadInt16())
                Assert.Equal(CUShort(513), reader.ReadUInt16())
                ' Any nonzero byte, here 2, reads as True.
                Assert.True(reader.ReadBoolean())
                Assert.False(reader.ReadBoolean())
                ' 200 read as a signed byte is 200 - 256 = -56.
                Assert.Equal(CSByte(-56), reader.ReadSByte())
                Assert.Equal(CByte(7), reader.ReadByte())
                Assert.Equal(1.5F, reader.ReadSingle())
                Assert.Equal(-2.25R, reader.ReadDouble())
                Assert.Equal(decimalValue, reader.ReadDecimal())
                ' One byte left: a two-byte read runs out of data and throws.
                Assert.ThrowsAny(Of Exception)(Function() reader.ReadInt16())
            End Sub)
    End Sub

    <Fact>
    Public Sub FileStreamStringsAndCharsDecodeUtf8()
        ' 127 + 3 + 3 bytes: the two-byte length prefix, and a euro sign split by the 128-byte chunk.
        Dim sample As String = New String("a"c, 127) & "€xyz"
        Dim buffer As New IO.MemoryStream()
        Using writer As New IO.BinaryWriter(buffer)
            writer.Write(sample)
            writer.Write(String.Empty)
            ' Raw UTF-8 with no length prefix, read below one character at a time.
            writer.Write(System.Text.Encoding.UTF8.GetBytes("€hé"))
        End Using
        ReadFile(buffer.ToArray(),
            Sub(reader)
                Assert.Equal(sample, reader.ReadString())
                Assert.Equal(String.Empty, reader.ReadString())
                ' PeekChar does not consume, so two peeks agree and ReadChar then returns the same
                ' euro sign.
                Assert.Equal(AscW("€"c), reader.PeekChar())
                Assert.Equal(AscW("€"c), reader.PeekChar())
                Assert.Equal("€"c, reader.ReadChar())
                ' Only two characters are left; the array is shortened to them.
                Assert.Equal("hé", New String(reader.ReadChars(5)))
                ' At the end, PeekChar and ReadCharCode return -1, while ReadChar and ReadByte
                ' throw and ReadBytes returns an empty array.
                Assert.Equal(-1, reader.PeekChar())
                Assert.Equal(-1, reader.ReadCharCode())
                Assert.ThrowsAny(Of Exception)(Function() reader.ReadChar())
                Assert.ThrowsAny(Of Exception)(Function() reader.ReadByte())
                Assert.Empty(reader.ReadBytes(3))
            End Sub)
    End Sub

    <Fact>
    Public Sub ByteArrayStreamReadsInt32LittleEndianAndCharsFromItsBuffer()
        Dim data As New List(Of Byte) From {&H1, &H2, &H3, &HF4}
        data.AddRange(System.Text.Encoding.UTF8.GetBytes("añ€"))
        data.AddRange({&H5, &H6, &H7})
        Dim reader As New PrimitiveReader(New ByteArrayStream(data.ToArray()))
        ' Over a ByteArrayStream the Int32 is little-endian: 01 02 03 F4 reads as F4030201.
        Assert.Equal(&HF4030201, reader.ReadInt32())
        Dim chars(3) As Char
        ' Three characters fill indexes 1 to 3 from 1, 2 and 3 UTF-8 bytes in turn, and index 0
        ' keeps its default.
        Assert.Equal(3, reader.ReadCharsInto(chars, 1, 3))
        Assert.Equal({ChrW(0), "a"c, "ñ"c, "€"c}, chars)
        Assert.Throws(Of ArgumentNullException)(Function() reader.ReadCharsInto(Nothing, 0, 0))
        ' Index 2 plus a count of 3 runs past the four-slot array.
        Assert.Throws(Of ArgumentException)(Function() reader.ReadCharsInto(chars, 2, 3))
        ' Only three bytes remain, so the four-byte read throws, and ReadChars afterwards finds
        ' nothing.
        Assert.Throws(Of IO.EndOfStreamException)(Function() reader.ReadInt32())
        Assert.Empty(reader.ReadChars(2))
    End Sub

    <Fact>
    Public Sub BrokenLengthsAndShortDataAreReported()
        ' A length prefix may take at most five bytes.
        Assert.Throws(Of FormatException)(Function() New PrimitiveReader(New ByteArrayStream({&HFF, &HFF, &HFF, &HFF, &HFF, &H1})).ReadString())
        ' The prefix promises ten bytes, but only three follow.
        Assert.ThrowsAny(Of Exception)(Function() New PrimitiveReader(New ByteArrayStream({&HA, &H61, &H62, &H63})).ReadString())
        Dim reader As New PrimitiveReader(New ByteArrayStream({&H1, &H2, &H3, &H4, &H5}))
        Dim bytes(3) As Byte
        ' Two bytes, 01 and 02, go into slots 2 and 3; then ReadBytes(10) returns only the three
        ' bytes left, and a further read returns 0.
        Assert.Equal(2, reader.ReadBytesInto(bytes, 2, 2))
        Assert.Equal({CByte(0), CByte(0), CByte(1), CByte(2)}, bytes)
        Assert.Equal({CByte(3), CByte(4), CByte(5)}, reader.ReadBytes(10))
        Assert.Equal(0, reader.ReadBytesInto(bytes, 0, 4))
    End Sub

    <Fact>
    Public Sub CloseDisposesTheStreamOnceAndLaterReadsFail()
        Dim stream As New CountingStream({&H1, &H2, &H3})
        Dim reader As New PrimitiveReader(stream)
        ' Two Close calls and a Dispose must dispose the stream only once, and every read after
        ' that throws.
        reader.Close()
        reader.Close()
        DirectCast(reader, IDisposable).Dispose()
        Assert.Equal(1, stream.Disposals)
        Assert.ThrowsAny(Of Exception)(Function() reader.ReadByte())
        Assert.ThrowsAny(Of Exception)(Function() reader.ReadString())
        Assert.ThrowsAny(Of Exception)(Function() reader.PeekChar())
    End Sub

    ''' <summary>
    ''' Counts only the disposals made with disposing True, the kind that Close and Dispose trigger,
    ''' and still lets the memory stream dispose itself.
    ''' </summary>
    Private NotInheritable Class CountingStream
        Inherits IO.MemoryStream
        Friend Disposals As Integer

        Friend Sub New(data As Byte())
            MyBase.New(data)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Disposals += 1
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Class
