''' <summary>
''' Checks IconFile against icon bytes that IconBuilder builds in memory with a known layout and
''' pixel pattern. Open passes those bytes in through a MemoryStream. Each test then inspects the
''' parsed Entries, their decoded bitmaps, GetIcon's choice or the exception a corrupted file
''' raises.
''' </summary>
Public Class IconFileTests

    Private Shared Function Open(ByVal ParamArray images()() As Byte) As IconFile
        Return New IconFile(New MemoryStream(IconBytes(images)))
    End Function

    <Fact>
    Public Sub ReadsAnIconFromAPathAFileInfoOrAStream()
        Dim path As String = IO.Path.GetTempFileName()
        ' Depths 4, 8, 24 and 32 should come back, in file order, as the matching PixelFormat
        ' values.
        File.WriteAllBytes(path, IconBytes(ImageBytes(16, 4), ImageBytes(16, 8), ImageBytes(32, 24), ImageBytes(32, 32)))
        Try
            For Each opened As IconFile In {New IconFile(path), New IconFile(New FileInfo(path)), New IconFile(New MemoryStream(File.ReadAllBytes(path)))}
                Assert.Equal(4, opened.Entries.Count)
                Assert.Equal(PixelFormat.Format4bppIndexed, opened.Entries(0).PixelFormat)
                Assert.Equal(PixelFormat.Format8bppIndexed, opened.Entries(1).PixelFormat)
                Assert.Equal(PixelFormat.Format24bppRgb, opened.Entries(2).PixelFormat)
                Assert.Equal(PixelFormat.Format32bppArgb, opened.Entries(3).PixelFormat)
                Assert.Equal(New Size(32, 32), opened.Entries(3).SizePhysical)
                ' SizeLogical should equal the whole image block's byte length: header, colour
                ' table, colour bits and mask.
                Assert.Equal(ImageBytes(32, 32).Length, opened.Entries(3).SizeLogical)
            Next
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Theory>
    <InlineData(4, 16), InlineData(8, 16), InlineData(24, 32), InlineData(32, 32)>
    Public Sub DecodesEachDepthTopRowFirstAndMaskedPixelsTransparent(ByVal bitCount As Integer, ByVal size As Integer)
        ' The builder writes rows bottom-up, so matching GetPixel from the top left against
        ' Expected proves the rows are flipped. Pixels where x = y + 3 are set in the AND mask and
        ' must decode fully transparent.
        Dim bitmap As Bitmap = Open(ImageBytes(size, bitCount)).Entries(0).Icon
        For y As Integer = 0 To size - 1
            For x As Integer = 0 To size - 1
                If Masked(x, y) Then
                    Assert.Equal(0, bitmap.GetPixel(x, y).A)
                Else
                    Assert.Equal(Expected(bitCount, x, y).ToArgb(), bitmap.GetPixel(x, y).ToArgb())
                End If
            Next
        Next
    End Sub

    ' Each case spoils one byte of a good icon with one 16x16 4 bit image at offset 22.
    <Theory>
    <InlineData(0, 1), InlineData(2, 2), InlineData(4, 0)>
    <InlineData(9, 1), InlineData(21, 1), InlineData(38, 1)>
    <InlineData(8, 4)>
    Public Sub RejectsWhatIsNotAReadableIcon(ByVal position As Integer, ByVal value As Byte)
        ' The header is at 0, the directory entry at 6 and the image header at 22. For example, 8
        ' turns the entry's colour count 16 into 4, 21 is the top byte of the entry's image
        ' offset, and 38 starts the image's compression field.
        Dim data As Byte() = IconBytes(ImageBytes(16, 4))
        data(position) = value
        Assert.Throws(Of ArgumentException)(Function() New IconFile(New MemoryStream(data)))
    End Sub

    <Fact>
    Public Sub GetIconReturnsTheExactOrTheBestMatch()
        Dim opened As IconFile = Open(ImageBytes(16, 32), ImageBytes(32, 32), ImageBytes(8, 32))
        ' With 32 bit images of 16, 32 and 8 pixels, requests for 12 and 4 both expect the 8 pixel
        ' image. A 4 bit request at 16 expects the 16 pixel 32 bit image, since no 4 bit image
        ' exists.
        Assert.Same(opened.Entries(1), opened.GetIcon(New Size(32, 32), PixelFormat.Format32bppArgb))
        Assert.Same(opened.Entries(2), opened.GetIcon(New Size(12, 12), PixelFormat.Format32bppArgb))
        Assert.Same(opened.Entries(2), opened.GetIcon(New Size(4, 4), PixelFormat.Format32bppArgb))
        Assert.Same(opened.Entries(0), opened.GetIcon(New Size(16, 16), PixelFormat.Format4bppIndexed))
        Assert.Throws(Of ArgumentException)(Function() opened.GetIcon(New Size(16, 16), PixelFormat.Format16bppRgb565))
        opened = Open(ImageBytes(16, 32), ImageBytes(32, 4), ImageBytes(48, 4))
        ' A request for 40 expects the 32 pixel image, not the larger 48 pixel one.
        Assert.Same(opened.Entries(1), opened.GetIcon(New Size(40, 40), PixelFormat.Format4bppIndexed))
    End Sub

    <Fact>
    Public Sub EntriesWorkAsACollection()
        Dim entries As IconImageCollection = Open(ImageBytes(16, 8), ImageBytes(16, 24)).Entries
        Dim copy As New IconImageCollection
        copy.Add(entries(1))
        copy.Insert(0, entries(0))
        Assert.Same(entries(0), copy(0))
        Assert.Same(entries(1), copy(1))
        copy.Remove(entries(0))
        Assert.False(copy.Contains(entries(0)))
        Assert.True(copy.Contains(entries(1)))
    End Sub
End Class
