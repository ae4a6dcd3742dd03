''' <summary>
''' Reads values from a stream. Strings use a 7-bit length prefix. The multi-byte number readers
''' each use their own byte order, noted at each method.
''' </summary>
Friend NotInheritable Class PrimitiveReader
    Implements System.IDisposable
    ''' <summary>
    ''' Set to Nothing on close, which is what EnsureOpen tests before every read.
    ''' </summary>
    Private currentStream As IO.Stream
    ''' <summary>
    ''' Receives raw bytes from FillBuffer before each number reader reorders them.
    ''' </summary>
    Private dataBuffer As Byte()
    ''' <summary>
    ''' The decoder keeps partial multi-byte sequences between GetChars calls, so a character split
    ''' across two reads is finished on the next one.
    ''' </summary>
    Private decoder As Text.Decoder
    Private byteBuffer As Byte()
    Private charBuffer As Char()
    Private singleChar As Char()
    Private maxCharsPerBuffer As Integer
    Private isUnicode As Boolean
    Private isFastStream As Boolean
    ''' <summary>
    ''' These scratch objects are created on first use and then reused by ReadSingle, ReadDouble and
    ''' ReadDecimal.
    ''' </summary>
    Private scratchBytes() As Byte
    Private scratchStream As IO.MemoryStream
    Private scratchReader As IO.BinaryReader

    Public Sub New(ByVal stream As IO.Stream)
        Me.New(stream, New Text.UTF8Encoding())
    End Sub

    ''' <summary>
    ''' Both arguments are required and the stream must be readable. dataBuffer is at least 16 bytes
    ''' so that FillBuffer(16) in ReadDecimal fits. charBuffer holds the most characters 128 bytes
    ''' can decode to.
    ''' </summary>
    Private Sub New(ByVal stream As IO.Stream, ByVal encoding As Text.Encoding)
        If stream Is Nothing Then
            Throw New ArgumentNullException()
        End If
        If encoding Is Nothing Then
            Throw New ArgumentNullException()
        End If
        If Not stream.CanRead Then
            Throw New ArgumentException()
        End If
        currentStream = stream
        decoder = encoding.GetDecoder()
        ' Sized so that the characters decoded from one 128-byte chunk in ReadString always fit in
        ' charBuffer.
        maxCharsPerBuffer = encoding.GetMaxCharCount(128)
        ' A buffer smaller than 16 bytes is raised to 16 so the 8-byte and 16-byte readers can use
        ' it.
        Dim bufferSize As Integer = encoding.GetMaxByteCount(1)
        If bufferSize < 16 Then
            bufferSize = 16
        End If
        dataBuffer = New Byte(bufferSize - 1) {}
        charBuffer = Nothing
        byteBuffer = Nothing
        ' With the UTF-8 encoding that the public constructor passes, this is False and characters
        ' are read one byte at a time.
        isUnicode = TypeOf encoding Is Text.UnicodeEncoding
        ' When True, ReadInt32 and InternalReadChars use the ByteArrayStream members directly
        ' instead of the generic Stream calls.
        isFastStream = TypeOf currentStream Is ByteArrayStream
    End Sub

    Public Function GetStream() As IO.Stream
        Return currentStream
    End Function

    Public Sub Close()
        ReleaseResources(True)
    End Sub

    ''' <summary>
    ''' The field is cleared before the stream is closed, so a repeated Close or Dispose finds Nothing
    ''' and closes it only once. Every later read fails in EnsureOpen.
    ''' </summary>
    Private Sub ReleaseResources(ByVal disposing As Boolean)
        If disposing Then
            Dim stream As IO.Stream = currentStream
            currentStream = Nothing
            If stream IsNot Nothing Then
                stream.Close()
            End If
        End If
        ' The fields are cleared even when disposing is False, so the reader is unusable either
        ' way.
        currentStream = Nothing
        dataBuffer = Nothing
        decoder = Nothing
        byteBuffer = Nothing
        singleChar = Nothing
        charBuffer = Nothing
    End Sub

    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        ReleaseResources(True)
    End Sub

    ''' <summary>
    ''' Returns -1 when the stream can't seek. Otherwise it reads one character and restores the
    ''' position saved before, so the stream does not advance.
    ''' </summary>
    Public Function PeekChar() As Integer
        EnsureOpen()
        If Not currentStream.CanSeek Then
            Return -1
        End If
        Dim currentPosition As Long = currentStream.Position
        Dim charValue As Integer = ReadCharCode()
        currentStream.Position = currentPosition
        Return charValue
    End Function

    Public Function ReadCharCode() As Integer
        EnsureOpen()
        Return InternalReadOneChar()
    End Function

    Public Function ReadBoolean() As Boolean
        FillBuffer(1)
        Return dataBuffer(0) <> 0
    End Function

    Public Function ReadByte() As Byte
        EnsureOpen()
        Dim value As Integer = currentStream.ReadByte()
        ' ReadByte returns -1 at the end of the stream.
        If value = -1 Then
            Throw New Exception()
        End If
        Return CByte(value)
    End Function

    Public Function ReadSByte() As SByte
        FillBuffer(1)
        ' Maps bytes above 127 down by 256; for example, 200 becomes -56.
        Return CSByte(If(dataBuffer(0) > 127, CInt(dataBuffer(0)) - 256, CInt(dataBuffer(0))))
    End Function

    Public Function ReadChar() As Char
        Dim value As Integer = ReadCharCode()
        If value = -1 Then
            Throw New Exception()
        End If
        Return ChrW(value)
    End Function

    Private Shared Function DecimalFromParts(ByVal lo As Integer, ByVal mid As Integer, ByVal hi As Integer, ByVal flags As Integer) As Decimal
        ' Bit 31 of flags is the sign and bits 16 to 23 are the scale. New Decimal rejects a scale
        ' above 28.
        Dim isNegative As Boolean = (flags And Integer.MinValue) <> 0
        Dim scale As Byte = CByte((flags >> 16) And 255)
        Return New Decimal(lo, mid, hi, isNegative, scale)
    End Function

    Friend Shared Function DecimalFromBytes(ByVal c() As Byte) As Decimal
        ' Each of the four integers is read little-endian from four consecutive bytes, in the
        ' order lo, mid, hi, flags.
        Dim lo As Integer = c(0) Or CInt(c(1)) << 8 Or CInt(c(2)) << 16 Or CInt(c(3)) << 24
        Dim mid As Integer = c(4) Or CInt(c(5)) << 8 Or CInt(c(6)) << 16 Or CInt(c(7)) << 24
        Dim hi As Integer = c(8) Or CInt(c(9)) << 8 Or CInt(c(10)) << 16 Or CInt(c(11)) << 24
        Dim flags As Integer = c(12) Or CInt(c(13)) << 8 Or CInt(c(14)) << 16 Or CInt(c(15)) << 24
        Return DecimalFromParts(lo, mid, hi, flags)
    End Function

    Public Function ReadString() As String
        Dim bytesCount As Integer
        Dim currentPosition As Integer = 0
        EnsureOpen()
        ' The prefix counts bytes, not characters.
        bytesCount = Read7BitEncodedInt()
        If bytesCount < 0 Then
            Throw New IO.IOException()
        End If
        If bytesCount = 0 Then
            Return String.Empty
        End If
        If byteBuffer Is Nothing Then
            byteBuffer = New Byte(127) {}
        End If
        If charBuffer Is Nothing Then
            charBuffer = New Char(maxCharsPerBuffer - 1) {}
        End If
        Dim builder As Text.StringBuilder = Nothing
        Do
            Dim totalBytes As Integer = bytesCount - currentPosition
            ' The string is read in chunks of at most 128 bytes; a 300-byte string takes chunks of
            ' 128, 128 and 44.
            If totalBytes > 128 Then
                totalBytes = 128
            End If
            Dim bytesRead As Integer = currentStream.Read(byteBuffer, 0,
                totalBytes)
            If bytesRead = 0 Then
                Throw New Exception()
            End If
            Dim totalChars As Integer = decoder.GetChars(byteBuffer, 0, bytesRead, charBuffer, 0)
            ' When the first Read returns the whole string, it is built directly and no
            ' StringBuilder is created.
            If currentPosition = 0 AndAlso bytesRead = bytesCount Then
                Return New String(charBuffer, 0, totalChars)
            End If
            If builder Is Nothing Then
                builder = New Text.StringBuilder(bytesCount)
            End If
            builder.Append(charBuffer, 0, totalChars)
            ' Read may return fewer bytes than asked for, and the loop continues from the new
            ' position.
            currentPosition += bytesRead
        Loop While currentPosition < bytesCount
        Return builder.ToString()
    End Function

    Public Function ReadCharsInto(ByVal chars() As Char, ByVal index As Int32,
        ByVal count As Int32) As Integer
        If chars Is Nothing Then
            Throw New ArgumentNullException(Resources.jt(378694327), Resources.jt(378694348))
        End If
        If index < 0 Then
            Throw New ArgumentOutOfRangeException()
        End If
        If count < 0 Then
            Throw New ArgumentOutOfRangeException()
        End If
        If chars.Length - index < count Then
            Throw New ArgumentException()
        End If
        EnsureOpen()
        Return InternalReadChars(chars, index, count)
    End Function

    Private Function InternalReadChars(ByVal chars() As Char,
                                      ByVal index As Int32, ByVal count As Int32) _
        As Integer
        Dim i As Integer = 0
        Dim totalBytes As Integer = 0
        Dim totalCount As Integer = count
        If byteBuffer Is Nothing Then
            byteBuffer = New Byte(127) {}
        End If
        Do While totalCount > 0
            ' Asks for one byte per character still needed, or two for UTF-16, capped at 128.
            totalBytes = totalCount
            If isUnicode Then
                totalBytes = totalBytes << 1
            End If
            If totalBytes > 128 Then
                totalBytes = 128
            End If
            ' A ByteArrayStream decodes from its own buffer, starting at the position it gave,
            ' for the byte count that Skip returns.
            If isFastStream Then
                Dim fastStream As ByteArrayStream = DirectCast(currentStream,
                    ByteArrayStream)
                Dim position As Integer = fastStream.GetPosition()
                ' Skip advances the stream and returns how many bytes it moved, which is 0 at the
                ' end of the buffer.
                totalBytes = fastStream.Skip(totalBytes)
                If totalBytes = 0 Then
                    Return count - totalCount
                End If
                i = decoder.GetChars(fastStream.GetBuffer(), position, totalBytes,
                                     chars, index)
            Else
                totalBytes = currentStream.Read(byteBuffer, 0, totalBytes)
                If totalBytes = 0 Then
                    ' Returns the number of characters actually stored when the stream ends early.
                    Return count - totalCount
                End If
                i = decoder.GetChars(byteBuffer, 0, totalBytes, chars,
                                     index)
            End If

            ' With UTF-8, several bytes can decode to one character, or to none when a sequence is
            ' cut off, so the loop runs until count characters arrive.
            totalCount -= i
            index += i
        Loop

        Return count
    End Function

    ''' <summary>
    ''' Feeds the decoder one byte at a time (two for UTF-16) until it yields a character. A
    ''' two-byte UTF-8 character gives 0 characters after the first byte and 1 after the second.
    ''' </summary>
    Private Function InternalReadOneChar() As Integer
        Dim charCount As Integer = 0
        Dim byteCount As Integer = 0
        Dim currentPosition As Long = 0L
        If currentStream.CanSeek Then
            currentPosition = currentStream.Position
        End If
        If byteBuffer Is Nothing Then
            byteBuffer = New Byte(127) {}
        End If
        If singleChar Is Nothing Then
            singleChar = New Char(0) {}
        End If
        Do While charCount = 0
            If isUnicode Then
                byteCount = 2
            Else
                byteCount = 1
            End If
            Dim value As Integer = currentStream.ReadByte()
            byteBuffer(0) = CByte(value And &HFF)
            ' When the first byte is at the end of the stream, the method returns -1 and the byte
            ' stored above is not used.
            If value = -1 Then
                byteCount = 0
            End If
            If byteCount = 2 Then
                value = currentStream.ReadByte()
                byteBuffer(1) = CByte(value And &HFF)
                ' If the second UTF-16 byte is missing, only the first byte is decoded.
                If value = -1 Then
                    byteCount = 1
                End If
            End If
            If byteCount = 0 Then
                Return -1
            End If
            Try
                charCount = decoder.GetChars(byteBuffer, 0, byteCount, singleChar,
                                             0)
            Catch
                ' On a decode error, the distance back to the position saved on entry is passed to
                ' Seek before the exception is rethrown.
                If currentStream.CanSeek Then
                    currentStream.Seek(currentPosition - currentStream.Position,
                                       IO.SeekOrigin.Current)
                End If
                Throw
            End Try
        Loop
        If charCount = 0 Then
            Return -1
        End If
        Return AscW(singleChar(0))
    End Function

    Public Function ReadChars(ByVal count As Int32) As Char()
        EnsureOpen()
        If count < 0 Then
            Throw New ArgumentOutOfRangeException()
        End If
        Dim chars As Char()
        ' A count of 0 gives an empty array.
        chars = New Char(count - 1) {}
        Dim length As Integer = InternalReadChars(chars, 0,
            count)
        If length <> count Then
            Dim charArray As Char() = New Char(length - 1) _
                {}
            ' BlockCopy counts bytes, and each Char is 2 bytes, hence 2 * length.
            Buffer.BlockCopy(chars, 0, charArray, 0, 2 * length)
            chars = charArray
        End If
        Return chars
    End Function

    Public Function ReadBytesInto(ByVal buffer() As Byte, ByVal index As Int32,
        ByVal count As Int32) As Integer
        If buffer Is Nothing Then
            Throw New ArgumentNullException()
        End If
        If index < 0 Then
            Throw New ArgumentOutOfRangeException()
        End If
        If count < 0 Then
            Throw New ArgumentOutOfRangeException()
        End If
        If buffer.Length - index < count Then
            Throw New ArgumentException()
        End If
        EnsureOpen()
        ' A single Read call, so the result can be smaller than count.
        Return currentStream.Read(buffer, index, count)
    End Function

    Private Sub EnsureOpen()
        If currentStream Is Nothing Then
            Throw New Exception()
        End If
    End Sub

    Public Function ReadBytes(ByVal count As Int32) As Byte()
        If count < 0 Then
            Throw New ArgumentOutOfRangeException()
        End If
        EnsureOpen()
        Dim result As Byte() = New Byte(count - 1) {}
        Dim numRead As Integer = 0
        Do
            ' Read may return fewer bytes than asked for, so this loops until count is filled or a
            ' read returns zero.
            Dim n As Integer = currentStream.Read(result,
                numRead,
                count)
            If n = 0 Then
                Exit Do
            End If
            numRead += n
            count -= n
        Loop While count > 0

        ' The result is shortened to the bytes actually read when the stream ends early.
        If numRead <> result.Length Then
            Dim copy As Byte() = New Byte(numRead - 1) {}
            Buffer.BlockCopy(result, 0, copy, 0, numRead)
            result = copy
        End If
        Return result
    End Function

    Private Sub FillBuffer(ByVal numBytes As Integer)
        EnsureOpen()
        Dim offset As Integer = 0
        Dim read As Integer = 0
        ' A single byte is read with ReadByte so no Read call is needed.
        If numBytes = 1 Then
            read = currentStream.ReadByte()
            If read = -1 Then
                Throw New Exception()
            End If
            dataBuffer(0) = CByte(read)
        Else
            Do
                read = currentStream.Read(dataBuffer, offset,
                    numBytes - offset)
                If read = 0 Then
                    Throw New Exception()
                End If
                offset += read
            Loop While offset < numBytes
        End If
    End Sub

    ''' <summary>
    ''' Each byte gives 7 low bits, least significant group first, and a set high bit means more
    ''' follow. For example, &amp;HAC &amp;H02 gives 44 + 2 × 128 = 300. A sixth byte, at shift 35,
    ''' raises FormatException.
    ''' </summary>
    Friend Function Read7BitEncodedInt() As Integer
        Dim result As Integer = 0
        Dim shift As Integer = 0
        Dim nextByte As Byte
        Do
            If shift = 35 Then
                Throw New FormatException()
            End If
            nextByte = ReadByte()
            result = result Or ((CInt(nextByte) And &H7F) << shift)
            shift += 7
        Loop While (nextByte And &H80) <> 0
        Return result
    End Function

    Public Function ReadInt32() As Integer
        ' A ByteArrayStream reads little-endian itself, without the byte order below.
        If Me.isFastStream Then
            Return DirectCast(currentStream,
                ByteArrayStream).ReadInt32()
        End If

        FillBuffer(4)
        ' The value is b3 Or b0<<8 Or b1<<16 Or b2<<24, so bytes 01 02 03 04 give &H03020104.
        Return CInt(dataBuffer(0)) << 8 Or dataBuffer(3) Or CInt(dataBuffer(1)) << 16 Or
               CInt(dataBuffer(2)) << 24
    End Function

    Public Function ReadUInt32() As UInt32
        FillBuffer(4)
        ' Uses the same byte order as ReadInt32, without a sign.
        Return CUInt(dataBuffer(0)) << 8 Or dataBuffer(3) Or
               CUInt(dataBuffer(2)) << 24 Or CUInt(dataBuffer(1)) << 16
    End Function

    Public Function ReadInt64() As Int64
        FillBuffer(8)
        Dim bytes As Byte() = dataBuffer
        ' The low half is b4, b7, b1, b2 from least to most significant, and the high half is b6,
        ' b5, b3, b0. CUInt keeps the low half from being sign-extended.
        Return CLng(CUInt(bytes(1)) << 16 Or CUInt(bytes(7)) << 8 Or CUInt(bytes(2)) << 24 Or bytes(4)) Or
               CLng(CInt(bytes(3)) << 16 Or CInt(bytes(0)) << 24 Or CInt(bytes(5)) << 8 Or bytes(6)) << 32
    End Function

    Public Function ReadUInt64() As ULong
        FillBuffer(8)
        Dim bytes As Byte() = dataBuffer
        ' The low half is b4, b6, b2, b3 from least to most significant, and the high half is b5,
        ' b0, b1, b7.
        Return CULng(CUInt(bytes(3)) << 24 Or bytes(4) Or CUInt(bytes(6)) << 8 Or CUInt(bytes(2)) << 16) Or
               CULng(bytes(5) Or CUInt(bytes(0)) << 8 Or CUInt(bytes(7)) << 24 Or CUInt(bytes(1)) << 16) << 32
    End Function

    Public Function ReadInt16() As Int16
        FillBuffer(2)
        Dim bytes As Byte() = dataBuffer
        ' Big-endian: bytes FF FE give 65534, which becomes -2.
        Dim value As Integer = bytes(1) Or CInt(bytes(0)) << 8
        Return CShort(If(value > Short.MaxValue, value - 65536, value))
    End Function

    Public Function ReadUInt16() As UInt16
        FillBuffer(2)
        Dim bytes As Byte() = dataBuffer
        ' Little-endian, unlike ReadInt16: bytes 01 02 give &H0201.
        Return CUShort(bytes(0) Or CInt(bytes(1)) << 8)
    End Function

    Private Function GetScratchBytes() As Byte()
        If scratchBytes Is Nothing Then
            scratchBytes = New Byte(15) {}
        End If
        Return scratchBytes
    End Function

    Public Function ReadSingle() As Single
        FillBuffer(4)
        Dim bytes As Byte() = GetScratchBytes()
        ' Reorders the stream bytes into scratch positions 0 to 3 as b2, b3, b1, b0, which
        ' BinaryReader then reads as a little-endian Single.
        bytes(1) = dataBuffer(3)
        bytes(0) = dataBuffer(2)
        bytes(2) = dataBuffer(1)
        bytes(3) = dataBuffer(0)
        Return GetScratchReader(bytes).ReadSingle()
    End Function

    Public Function ReadDouble() As Double
        FillBuffer(8)
        Dim bytes As Byte() = GetScratchBytes()
        ' Places the eight stream bytes at the scratch positions that BinaryReader reads as a
        ' little-endian Double.
        bytes(5) = dataBuffer(4)
        bytes(1) = dataBuffer(1)
        bytes(0) = dataBuffer(6)
        bytes(7) = dataBuffer(7)
        bytes(4) = dataBuffer(3)
        bytes(2) = dataBuffer(2)
        bytes(3) = dataBuffer(5)
        bytes(6) = dataBuffer(0)
        Return GetScratchReader(bytes).ReadDouble()
    End Function

    Public Function ReadDecimal() As Decimal
        FillBuffer(16)
        Dim bytes As Byte() = GetScratchBytes()
        ' Scatters the 16 stream bytes into the lo, mid, hi, flags layout that DecimalFromBytes
        ' expects.
        bytes(8) = dataBuffer(12)
        bytes(1) = dataBuffer(11)
        bytes(6) = dataBuffer(1)
        bytes(0) = dataBuffer(7)
        bytes(14) = dataBuffer(8)
        bytes(13) = dataBuffer(0)
        bytes(7) = dataBuffer(3)
        bytes(3) = dataBuffer(13)
        bytes(9) = dataBuffer(14)
        bytes(5) = dataBuffer(4)
        bytes(12) = dataBuffer(10)
        bytes(4) = dataBuffer(15)
        bytes(10) = dataBuffer(5)
        bytes(2) = dataBuffer(2)
        bytes(11) = dataBuffer(9)
        bytes(15) = dataBuffer(6)
        Return DecimalFromBytes(bytes)
    End Function

    Private Function GetScratchReader(ByVal c() As Byte) As System.IO.BinaryReader
        If scratchStream Is Nothing Then
            scratchStream = New IO.MemoryStream(8)
            scratchReader = New IO.BinaryReader(scratchStream)
        Else
            ' Rewinds so each call overwrites the start of the stream instead of appending after
            ' the previous value.
            scratchReader.BaseStream.Position = 0L
        End If

        ' All 16 scratch bytes are written. The reader uses only the first 4 or 8.
        scratchStream.Write(c, 0, c.Length)
        scratchStream.Position = 0L
        Return scratchReader
    End Function
End Class
