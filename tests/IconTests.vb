''' <summary>
''' Builds small .ico files in memory with TestIcon, loads them through IconFile's path, FileInfo
''' and Stream constructors, and checks each entry's physical size, pixel format, logical byte size
''' and decoded pixels. Other tests change single header bytes and expect the load to be refused,
''' call GetIcon on a three-entry file, and edit the Entries collection. No state is shared except
''' the read-only Four list, whose directory order every index-based check relies on.
''' </summary>
Public Class IconTests

    ' 16px 32-bit, 32px 24-bit, 16px 8-bit, 16px 4-bit, in that directory order.
    Private Shared ReadOnly Four As TestIcon() = {New TestIcon(16, 32), New TestIcon(32, 24), New TestIcon(16, 8), New TestIcon(16, 4)}

    ''' <summary>
    ''' Entries must keep directory order: entry i is compared with Four(i), and its pixel format's
    ''' bit count must equal the Bits written for it.
    ''' </summary>
    Private Shared Sub AssertFour(ByVal file As IconFile)
        Assert.Equal(Four.Length, file.Entries.Count)
        For i = 0 To Four.Length - 1
            Assert.Equal(New Size(Four(i).Width, Four(i).Width), file.Entries(i).SizePhysical)
            Assert.Equal(Four(i).Bits, Image.GetPixelFormatSize(file.Entries(i).PixelFormat))
        Next
    End Sub

    <Fact>
    Public Sub LoadsFromPathFileInfoAndStream()
        Dim path As String = IO.Path.GetTempFileName()
        Try
            File.WriteAllBytes(path, TestIcon.Write(Four))
            AssertFour(New IconFile(path))
            AssertFour(New IconFile(New FileInfo(path)))
            Using stream As New FileStream(path, FileMode.Open)
                AssertFour(New IconFile(stream))
                ' Loading from a caller's stream leaves that stream open.
                Assert.True(stream.CanRead)
            End Using

            ' The file is closed even when its data is refused.
            Dim cursor As Byte() = TestIcon.Write(Four)
            ' Byte 2 is the low byte of the type field, which Write sets to 1.
            cursor(2) = 2
            File.WriteAllBytes(path, cursor)
            Assert.Throws(Of ArgumentException)(Function() New IconFile(New FileInfo(path)))
            ' Opening with FileShare.None succeeds only when no handle to the file is still open,
            ' so this fails if the refused load left it open.
            File.Open(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Theory>
    <InlineData(16)>
    <InlineData(0)>
    Public Sub DecodesEveryFormatWithItsMask(ByVal colourCount As Byte)
        ' The 4-bit entry's directory colour count; its 16-colour palette is stored either way.
        Dim data As Byte() = TestIcon.Write(Four)
        ' Offset 6 skips the file header, 16 * 3 reaches the fourth entry (the 4-bit image), and +
        ' 2 is its colour-count byte, which Write sets to 16.
        data(6 + 16 * 3 + 2) = colourCount
        Dim file As New IconFile(New MemoryStream(data))
        For i = 0 To Four.Length - 1
            Dim image As IconImage = file.Entries(i)
            ' SizeLogical must equal the byte count the directory records, which is the whole of
            ' the image data Write stored.
            Assert.Equal(Four(i).ImageData().Length, image.SizeLogical)
            Assert.Equal(image.SizePhysical, image.Icon.Size)
            For y = 0 To Four(i).Width - 1
                For x = 0 To Four(i).Width - 1
                    ' Colours are compared as ARGB, so masked pixels must decode to exactly
                    ' Color.Transparent and 32-bit pixels must keep their partial alpha.
                    Assert.Equal(Four(i).Expected(x, y).ToArgb(), image.Icon.GetPixel(x, y).ToArgb())
                Next
            Next
        Next
    End Sub

    <Theory>
    <InlineData(0, 1)>
    <InlineData(2, 2)>
    <InlineData(4, 0)>
    <InlineData(9, 1)>
    <InlineData(38, 1)>
    Public Sub RefusesWhatIsNotAnIcon(ByVal offset As Integer, ByVal value As Byte)
        ' One entry: its directory entry starts at 6, its bitmap header at 22 (compression at 38).
        Dim data As Byte() = TestIcon.Write(New TestIcon(16, 32))
        ' Offsets 0 and 9 are reserved bytes made nonzero, 2 sets the type to 2, 4 sets the image
        ' count to 0, and 38 makes the compression field nonzero.
        data(offset) = value
        Dim ex = Assert.Throws(Of ArgumentException)(Function() New IconFile(New MemoryStream(data)))
        ' Every refusal has the same shape: an ArgumentException naming "stream" that wraps an
        ' IOException.
        Assert.Equal("stream", ex.ParamName)
        Assert.IsType(Of IOException)(ex.InnerException)
    End Sub

    <Fact>
    Public Sub GetIconChoosesAnEntry()
        Dim file As New IconFile(New MemoryStream(TestIcon.Write(New TestIcon(16, 32), New TestIcon(32, 32), New TestIcon(16, 8))))
        Assert.Same(file.Entries(0), file.GetIcon(New Size(16, 16), Imaging.PixelFormat.Format32bppArgb))
        Assert.Same(file.Entries(2), file.GetIcon(New Size(16, 16), Imaging.PixelFormat.Format8bppIndexed))
        ' Not stored: the walk skips wider entries, then formats that sort above the one asked.
        Assert.Same(file.Entries(1), file.GetIcon(New Size(48, 48), Imaging.PixelFormat.Format32bppArgb))
        ' At 24px the 32px entry is too wide, and of the two 16px entries the 32-bit one sorts
        ' above 8bpp, leaving entry 2.
        Assert.Same(file.Entries(2), file.GetIcon(New Size(24, 24), Imaging.PixelFormat.Format8bppIndexed))
        ' Asking for a format below every stored one, 1bpp here, throws rather than falling back
        ' to some entry.
        Dim ex = Assert.Throws(Of ArgumentException)(Sub() file.GetIcon(New Size(16, 16), Imaging.PixelFormat.Format1bppIndexed))
        Assert.Equal("pixelformat", ex.ParamName)
    End Sub

    <Fact>
    Public Sub EditsTheEntries()
        Dim entries As IconImageCollection = New IconFile(New MemoryStream(TestIcon.Write(Four))).Entries
        Dim other As IconImage = New IconFile(New MemoryStream(TestIcon.Write(New TestIcon(16, 8)))).Entries(0)
        ' Entry 2 holds the same 16px 8-bit bytes as other, yet Contains is false, so membership
        ' is not judged by content.
        Assert.False(entries.Contains(other))
        entries.Insert(1, other)
        Assert.Same(other, entries(1))
        Assert.True(entries.Contains(other))
        Assert.Equal(5, entries.Count)
        ' Remove takes out the inserted instance itself, not the identical entry 2, as the
        ' Contains check then shows.
        entries.Remove(other)
        Assert.False(entries.Contains(other))
        Assert.Equal(4, entries.Count)
    End Sub
End Class
