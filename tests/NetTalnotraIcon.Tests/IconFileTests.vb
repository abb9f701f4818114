Imports System.Drawing
Imports System.IO
Imports Xunit

''' <summary>
''' Checks IconFile writing and reading: a 6-byte header, one 16-byte directory entry per resource,
''' then each image at the offset its entry records. SaveToMemory fills an IconFile with the given
''' resources, saves it and rewinds the stream, so tests can either parse raw bytes or read back
''' through IconFile.FromStream. Bitmap resources are checked for colour depth, nearest-palette
''' matching, bit packing and transparency, and PNG resources for the 256-pixel size, which the
''' entry stores as zero.
''' </summary>
Public Class IconFileTests

    Private Shared Function SaveToMemory(ByVal ParamArray resources As IIconResource()) As MemoryStream
        Dim icon As New IconFile()
        For Each resource In resources
            icon.Resources.Add(resource)
        Next
        Dim ms As New MemoryStream()
        icon.Save(ms)
        ms.Position = 0
        Return ms
    End Function

    ''' <summary>
    ''' Friend so the other test classes can reuse it for single-colour square sources.
    ''' </summary>
    Friend Shared Function FilledBitmap(ByVal side As Integer, ByVal fill As Color) As Bitmap
        Dim image As New Bitmap(side, side)
        Using g = Graphics.FromImage(image)
            g.Clear(fill)
        End Using
        Return image
    End Function

    Private Shared Function NewBitmapResource(ByVal size As IconSize, ByVal colorCount As IconColorCount, ByVal image As Bitmap) As BitmapIconResource
        Dim resource As New BitmapIconResource(size)
        resource.ColorCount = colorCount
        resource.Image = image
        Return resource
    End Function

    <Fact>
    Public Sub Save_WritesDirectoryAndEachImageAtItsRecordedOffset()
        ' One 16-pixel bitmap per colour kind, then a 32-pixel PNG, so each bitmap depth and the
        ' PNG form share one file.
        Dim kinds = {IconColorCount.FullColorWithAlphaChannel, IconColorCount.FullColor, IconColorCount.Palette256Colors, IconColorCount.Palette16Colors, IconColorCount.Palette2Colors}
        Dim resources As New List(Of IIconResource)
        For Each kind In kinds
            resources.Add(NewBitmapResource(IconSize.Square16Pixel, kind, New Bitmap(16, 16)))
        Next
        resources.Add(New PngIconResource(IconSize.Square32Pixel))

        Using ms = SaveToMemory(resources.ToArray())
            Dim reader As New BinaryReader(ms)
            ' Header words: reserved 0, type 1 for an icon, and the image count 6.
            Assert.Equal({0S, 1S, 6S}, {reader.ReadInt16(), reader.ReadInt16(), reader.ReadInt16()})
            Dim entries As New List(Of IconEntry)
            For i = 1 To 6
                entries.Add(IconEntry.FromStream(ms))
            Next
            Assert.Equal({32, 24, 8, 4, 1, 32}, entries.Select(Function(e) e.ColorDepthBitCount).ToArray())
            ' Only the 16- and 2-colour palettes record their count; the others record 0, as the
            ' ICO entry does for 256 or more colours.
            Assert.Equal({0, 0, 0, 16, 2, 0}, entries.Select(Function(e) e.ColorCount).ToArray())
            ' The first image starts after the 6-byte header and six 16-byte entries: 6 + 96 =
            ' 102.
            Assert.Equal(6 + 16 * 6, entries(0).Offset)
            ' Images are packed back to back with no gaps, and the last one ends the stream.
            For i = 1 To 5
                Assert.Equal(entries(i - 1).Offset + entries(i - 1).ByteSize, entries(i).Offset)
            Next
            Assert.Equal(CLng(entries(5).Offset + entries(5).ByteSize), ms.Length)
            ' Each bitmap image starts with a 40-byte BITMAPINFOHEADER, the PNG one with its signature.
            For i = 0 To 4
                ms.Position = entries(i).Offset
                Assert.Equal(40, reader.ReadInt32())
            Next
            ms.Position = entries(5).Offset
            Assert.Equal(&H474E5089, reader.ReadInt32())
            ' Reading a bitmap image takes its bytes and no more, leaving the stream at the next image.
            For i = 0 To 4
                ' The loop stops at 4 because the check needs entries(i + 1); the PNG is the last
                ' image.
                BitmapIconResource.FromStream(ms, entries(i))
                Assert.Equal(CLng(entries(i + 1).Offset), ms.Position)
            Next
        End Using
    End Sub

    <Theory>
    <InlineData(IconColorCount.FullColorWithAlphaChannel, 16)>
    <InlineData(IconColorCount.FullColor, 16)>
    <InlineData(IconColorCount.FullColor, 24)>
    <InlineData(IconColorCount.Palette256Colors, 16)>
    <InlineData(IconColorCount.Palette256Colors, 24)>
    <InlineData(IconColorCount.Palette16Colors, 24)>
    <InlineData(IconColorCount.Palette2Colors, 16)>
    <InlineData(IconColorCount.Palette2Colors, 24)>
    Public Sub FromStream_ReadsEachBitmapKindWithItsPixelsAndTransparentPixels(ByVal kind As IconColorCount, ByVal side As Integer)
        ' White, black and transparent pixels belong to every palette, including the 2-colour one.
        Dim image As New Bitmap(side, side)
        For x = 0 To side - 1
            For y = 0 To side - 1
                ' Pixels where x + 2y is a multiple of 5 are black and the rest white; for example
                ' (0,0) and (3,1) are black.
                image.SetPixel(x, y, If((x + 2 * y) Mod 5 = 0, Color.FromArgb(255, 0, 0, 0), Color.FromArgb(255, 255, 255, 255)))
            Next
        Next
        ' Transparent pixels sit at two opposite corners and at (9,2), which lies inside both the
        ' 16- and 24-pixel images.
        image.SetPixel(1, 0, Color.Transparent)
        image.SetPixel(side - 1, side - 1, Color.Transparent)
        image.SetPixel(9, 2, Color.Transparent)
        Dim expected As Bitmap = DirectCast(image.Clone(), Bitmap)

        Using ms = SaveToMemory(NewBitmapResource(CType(side, IconSize), kind, image))
            Dim resource = Assert.Single(IconFile.FromStream(ms).Resources)
            Assert.IsType(Of BitmapIconResource)(resource)
            Assert.Equal(kind, resource.ColorCount)
            Assert.Equal(CType(side, IconSize), resource.Size)
            For x = 0 To side - 1
                For y = 0 To side - 1
                    Dim want = expected.GetPixel(x, y)
                    Dim got = resource.Image.GetPixel(x, y)
                    ' Transparent pixels are checked by alpha alone; their colour channels are not
                    ' compared.
                    If want.A = 0 Then
                        Assert.True(got.A = 0, String.Format("({0},{1}) should be transparent", x, y))
                    Else
                        Assert.Equal(want.ToArgb(), got.ToArgb())
                    End If
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Save_GivesAColourOutsideAFullPaletteItsNearestPaletteColour()
        ' 576 colours overfill the 256-colour palette; the near-black last pixel comes back as the first colour.
        Dim many As New Bitmap(24, 24)
        For x = 0 To 23
            For y = 0 To 23
                many.SetPixel(x, y, Color.FromArgb(255, x * 10, y * 10, 100))
            Next
        Next
        ' The last pixel becomes (1,1,101), one step in each channel from the (0,0,100) at the
        ' first pixel.
        many.SetPixel(23, 23, Color.FromArgb(255, 1, 1, 101))
        ' Each tuple gives the colour kind, the source bitmap and the colour expected back at its
        ' bottom-right pixel; (250,10,5) comes back as pure red and light grey (200,200,200) as
        ' white.
        For Each c In {Tuple.Create(IconColorCount.Palette16Colors, FilledBitmap(16, Color.FromArgb(255, 250, 10, 5)), Color.FromArgb(255, 255, 0, 0)),
                       Tuple.Create(IconColorCount.Palette2Colors, FilledBitmap(16, Color.FromArgb(255, 200, 200, 200)), Color.FromArgb(255, 255, 255, 255)),
                       Tuple.Create(IconColorCount.Palette256Colors, many, Color.FromArgb(255, 0, 0, 100))}
            Using ms = SaveToMemory(NewBitmapResource(CType(c.Item2.Width, IconSize), c.Item1, c.Item2))
                Dim image = Assert.Single(IconFile.FromStream(ms).Resources).Image
                Assert.Equal(c.Item3.ToArgb(), image.GetPixel(image.Width - 1, image.Height - 1).ToArgb())
            End Using
        Next
    End Sub

    <Fact>
    Public Sub Save_TwoColourEntryPacksPixelsAndMaskHighBitFirstFromTheBottomRow()
        ' A black fill with one white pixel and one transparent pixel, both in the bottom row, y =
        ' 15.
        Dim image = FilledBitmap(16, Color.FromArgb(255, 0, 0, 0))
        image.SetPixel(0, 15, Color.FromArgb(255, 255, 255, 255))
        image.SetPixel(9, 15, Color.Transparent)

        Using ms = SaveToMemory(NewBitmapResource(IconSize.Square16Pixel, IconColorCount.Palette2Colors, image))
            Dim bytes = ms.ToArray()
            ' Header, directory entry, BITMAPINFOHEADER and two palette colours come first.
            Dim data = 6 + 16 + 40 + 8
            ' Palette entries are 4 bytes (blue, green, red, reserved); the second one, just
            ' before the pixel data, is white.
            Assert.Equal({CByte(255), CByte(255), CByte(255)}, bytes.Skip(data - 4).Take(3).ToArray())
            ' Rows are 4 bytes; the bottom row comes first, then 16 more rows give the mask.
            Assert.Equal({CByte(&H80), CByte(0), CByte(0), CByte(0)}, bytes.Skip(data).Take(4).ToArray())
            ' The first pixel byte is 0x80 because white (0,15) is palette index 1 in the highest
            ' bit. The mask starts after 16 rows of 4 bytes, at data + 64, and the transparent
            ' pixel at x = 9 is one bit below the top of the mask's second byte: 0x40.
            Assert.Equal({CByte(0), CByte(&H40), CByte(0), CByte(0)}, bytes.Skip(data + 64).Take(4).ToArray())
            ' Pixel rows and mask rows take 64 bytes each, so nothing follows the mask.
            Assert.Equal(data + 128, bytes.Length)
        End Using
    End Sub

    <Fact>
    Public Sub EntryFromStream_ReadsAZeroWidthAndHeightAs256Pixels()
        Using ms = SaveToMemory(New PngIconResource(IconSize.Square256Pixel))
            ' Byte 6 is the first entry's width; 256 does not fit in a byte and is written as 0.
            Assert.Equal(0, ms.ToArray()(6))
            ms.Position = 6
            Dim entry = IconEntry.FromStream(ms)
            Assert.Equal(New Size(256, 256), entry.PixelSize)
            ' With one entry, the image starts at 6 + 16 = 22 and runs to the end of the stream.
            Assert.Equal(22, entry.Offset)
            Assert.Equal(ms.Length - 22, entry.ByteSize)
            ms.Position = 0
            Dim resource = Assert.Single(IconFile.FromStream(ms).Resources)
            Assert.IsType(Of PngIconResource)(resource)
            Assert.Equal(IconSize.Square256Pixel, resource.Size)
        End Using
    End Sub

    <Fact>
    Public Sub NewBitmapResource_ThrowsOutOfRangeForASizeWithoutPixels()
        ' IconSize.None has no pixel size, so the constructor rejects it and names the size
        ' parameter.
        Dim ex = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New BitmapIconResource(IconSize.None))
        Assert.Equal("size", ex.ParamName)
    End Sub

    <Fact>
    Public Sub SettingSize_ScalesTheImageAndRebuildsTheEntry()
        Dim image = FilledBitmap(16, Color.FromArgb(255, 0, 128, 255))
        Dim resource = NewBitmapResource(IconSize.Square16Pixel, IconColorCount.FullColor, image)
        Dim before = resource.Entry.ByteSize

        resource.Size = IconSize.Square32Pixel

        Assert.Equal(New Size(32, 32), resource.Image.Size)
        Assert.Equal(Color.FromArgb(255, 0, 128, 255), resource.Image.GetPixel(16, 16))
        Assert.Equal(New Size(32, 32), resource.Entry.PixelSize)
        ' Each 24-bit row of 32 pixels is 96 bytes, plus a 4-byte mask row for its 32 bits; 32
        ' such rows after the 40-byte header make 3240.
        Assert.Equal(40 + 32 * (96 + 4), resource.Entry.ByteSize)
        Assert.NotEqual(before, resource.Entry.ByteSize)
    End Sub

End Class
