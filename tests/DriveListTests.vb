''' <summary>
''' Checks that drive images passed on the command line appear in the main window's list and that a
''' Record reads a slice of an image into a buffer. MakeImage creates the temp images whose sizes
''' set the expected totals. The list test starts the program through WindowDriver and copies what
''' it needs out of the window before the window closes. The read test uses a Record directly and
''' closes it before asserting.
''' </summary>
Public Class DriveListTests
    ''' <summary>
    ''' Creates or truncates the file in the temp folder and only sets its length, so a 64 MiB image
    ''' needs no data written; the same name always gives the same path.
    ''' </summary>
    Private Shared Function MakeImage(name As String, length As Long) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), name)
        Using file As New IO.FileStream(path, IO.FileMode.Create)
            file.SetLength(length)
        End Using
        Return path
    End Function

    <Fact>
    Public Sub CommandLineDrivesAreListedAndAMissingOneIsReported()
        ' The images are 64, 40 and 70 MiB, so the shared length is the smallest, 40 MiB, which
        ' holds one whole 32 MiB block. The missing third path is left out of the list and named
        ' in the status bar instead.
        Dim paths As String() = {MakeImage("a.img", 64L << 20), MakeImage("b.img", 40L << 20), "/nonexistent/c.img", MakeImage("d.img", 70L << 20)}
        Dim listed As List(Of Record) = Nothing
        Dim totals As String = Nothing
        Dim status As String = Nothing
        WindowDriver.Run(paths, Sub(window)
                                    listed = window.SequenceList.GetRecords()
                                    totals = window.SequenceList.GetStatusText()
                                    status = window.StatusBar.Items(0).Text
                                End Sub)
        Assert.Equal({paths(0), paths(1), paths(3)}, listed.Select(Function(disk) disk.GetDrivePath()))
        ' The serial number is expected to be the file name without its extension.
        Assert.Equal("b", listed(1).GetSerialNumber())
        Assert.Equal("3 drives, shared length 40 MiB: 1 blocks of 32 MiB", totals)
        Assert.Contains("/nonexistent/c.img", status)
    End Sub

    <Fact>
    Public Sub ReadBlockFillsItsSliceAtTheOffset()
        Dim path As String = MakeImage("slice.img", 4096)
        ' Byte i holds i Mod 251, so reading from the wrong offset gives different values.
        IO.File.WriteAllBytes(path, Enumerable.Range(0, 4096).Select(Function(i) CByte(i Mod 251)).ToArray())
        Dim disk As New Record(path)
        Dim buffer As Byte() = New Byte(299) {}
        ' The asserts show how the arguments work: 100 bytes from file offset 1000 go to buffer
        ' index 200, and indexes 0 to 199 stay zero.
        disk.ReadBlock(1000, buffer, 100, 200, 0)
        disk.Close()
        Assert.All(buffer.Take(200), Sub(b) Assert.Equal(0, b))
        Assert.Equal(Enumerable.Range(1000, 100).Select(Function(i) CByte(i Mod 251)), buffer.Skip(200))
    End Sub
End Class
