''' <summary>
''' Stand-in for real member drives: writes sample member images. The logical data changes
''' smoothly in entropy from sector to sector and is laid over the members in units of the given
''' number of sectors: "stripe" (plain striping), "parity" (striping with rotating parity) or
''' "mirror" (striping over all but the last member, which mirrors the first).
''' Usage: SampleImages folder members unitSectors stripe|parity|mirror
''' </summary>
Friend Module SampleImages
    Friend Sub Main(ByVal args As String())
        Write(args(0), CInt(args(1)), CInt(args(2)), args(3), 64)
    End Sub

    ''' <summary>
    ''' Writes member1.img to memberN.img of sizeMiB each into folder and gives their paths.
    ''' </summary>
    Friend Function Write(ByVal folder As String, ByVal members As Integer, ByVal unitSectors As Integer, ByVal layout As String, ByVal sizeMiB As Integer) As String()
        IO.Directory.CreateDirectory(folder)
        Dim paths As String() = Enumerable.Range(1, members).Select(Function(m) IO.Path.Combine(folder, "member" & m & ".img")).ToArray()
        Dim files As IO.FileStream() = paths.Select(Function(path) New IO.FileStream(path, IO.FileMode.Create)).ToArray()
        Dim unitBytes As Integer = unitSectors * 512
        Dim units As Byte()() = Enumerable.Range(0, members).Select(Function(m) New Byte(unitBytes - 1) {}).ToArray()
        Dim dataMembers As Integer = If(layout = "stripe", members, members - 1)
        For row As Long = 0 To sizeMiB * 2048L \ unitSectors - 1
            Dim parity As Integer = If(layout = "parity", CInt(members - 1 - row Mod members), -1)
            Dim unit As Integer = 0
            For m As Integer = 0 To members - 1
                If m = parity OrElse (layout = "mirror" AndAlso m >= dataMembers) Then Continue For
                FillUnit((row * dataMembers + unit) * unitSectors, unitSectors, units(m))
                unit += 1
            Next
            If parity >= 0 Then
                Array.Clear(units(parity), 0, unitBytes)
                For m As Integer = 0 To members - 1
                    If m = parity Then Continue For
                    For i As Integer = 0 To unitBytes - 1
                        units(parity)(i) = units(parity)(i) Xor units(m)(i)
                    Next
                Next
            ElseIf layout = "mirror" Then
                Array.Copy(units(0), units(members - 1), unitBytes)
            End If
            For m As Integer = 0 To members - 1
                files(m).Write(units(m), 0, unitBytes)
            Next
        Next
        For Each file As IO.FileStream In files
            file.Dispose()
        Next
        Return paths
    End Function

    ''' <summary>
    ''' Fills count sectors from logical sector first. A sector's bytes take about spread values,
    ''' and spread runs from 128 down to 4 and back every 4096 sectors.
    ''' </summary>
    Private Sub FillUnit(ByVal first As Long, ByVal count As Integer, ByVal buffer As Byte())
        For s As Integer = 0 To count - 1
            Dim sector As Long = first + s
            Dim spread As Double = 4 + 124 * Math.Abs((sector Mod 4096) / 2048.0 - 1)
            Dim offset As Long = sector * 37 Mod 256
            For p As Integer = 0 To 511
                Dim x As Long = (sector * 2654435761L + p * 40503L + 12345L) And &HFFFFFFFFL
                x = x Xor (x >> 13)
                x = (x * &H5BD1E995L) And &HFFFFFFFFL
                x = x Xor (x >> 15)
                buffer(s * 512 + p) = CByte((offset + CLng(Math.Floor(x / 4294967296.0 * spread))) Mod 256)
            Next
        Next
    End Sub
End Module
