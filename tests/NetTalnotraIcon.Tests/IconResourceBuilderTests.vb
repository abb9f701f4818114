Imports System.Drawing
Imports System.IO
Imports Net.Talnotra.PlusIcon.Build
Imports Xunit

''' <summary>
''' Checks IconResourceBuilder end to end: BuildAndRead sets a source bitmap with the chosen
''' OperationResources flags, saves an .ico to a temporary file and reads it back with IconFile,
''' describing each image by width, colour count and resource type. The expected lists show that the
''' output order stays fixed whatever the flags or the source.
''' </summary>
Public Class IconResourceBuilderTests

    ''' <summary>
    ''' Sizes 16, 24, 32 and 48 each give a full-colour alpha image and then a 256-colour one, and
    ''' 256 pixels gives a PNG.
    ''' </summary>
    Private Shared ReadOnly NineRecommendedImages As String() = {
            "16 FullColorWithAlphaChannel BitmapIconResource", "16 Palette256Colors BitmapIconResource",
            "24 FullColorWithAlphaChannel BitmapIconResource", "24 Palette256Colors BitmapIconResource",
            "32 FullColorWithAlphaChannel BitmapIconResource", "32 Palette256Colors BitmapIconResource",
            "48 FullColorWithAlphaChannel BitmapIconResource", "48 Palette256Colors BitmapIconResource",
            "256 FullColorWithAlphaChannel PngIconResource"}

    Private Shared Function BuildAndRead(ByVal flags As OperationResources, Optional ByVal source As Bitmap = Nothing) As String()
        If source Is Nothing Then
            ' The default source is 300 by 200, not square, so the builder has to make it square.
            source = New Bitmap(300, 200)
            Using g = Graphics.FromImage(source)
                g.FillEllipse(Brushes.OrangeRed, 60, 10, 180, 180)
            End Using
        End If
        Dim path = System.IO.Path.GetTempFileName()
        Try
            Using builder As New IconResourceBuilder()
                builder.SetBitmapResource(source, flags)
                builder.SaveToIcon(path)
            End Using
            Using stream = File.OpenRead(path)
                Return IconFile.FromStream(stream).Resources.Select(Function(r) String.Format("{0} {1} {2}", r.Image.Width, r.ColorCount, r.GetType().Name)).ToArray()
            End Using
        Finally
            ' The temp file is removed even when building or reading throws.
            File.Delete(path)
        End Try
    End Function

    <Fact>
    Public Sub SaveToIcon_WritesTheNineRecommendedImages()
        Assert.Equal(NineRecommendedImages, BuildAndRead(OperationResources.All))
    End Sub

    <Fact>
    Public Sub SaveToIcon_WritesTheNineImagesFromAnIndexedSourceOfASlotSize()
        Dim gif As New MemoryStream()
        IconFileTests.FilledBitmap(32, Color.Red).Save(gif, Imaging.ImageFormat.Gif)
        Dim source As New Bitmap(gif)
        ' Saving as GIF and loading it back gives an 8-bit indexed source of 32 pixels.
        Assert.Equal(Imaging.PixelFormat.Format8bppIndexed, source.PixelFormat)
        Assert.Equal(NineRecommendedImages, BuildAndRead(OperationResources.All, source))
    End Sub

    <Fact>
    Public Sub SaveToIcon_WritesOnlyTheChosenSlotsInTheirFixedOrder()
        ' The flags are given as 256, 48, 16 but the images come out as 16, 48, 256.
        Assert.Equal({"16 Palette256Colors BitmapIconResource", "48 FullColorWithAlphaChannel BitmapIconResource", "256 FullColorWithAlphaChannel PngIconResource"},
                     BuildAndRead(OperationResources.Png256Pixel Or OperationResources.Bitmap48Pixel Or OperationResources.Bitmap16Pixel256Color))
    End Sub

    <Fact>
    Public Sub SaveToIcon_ThrowsWhenNoSlotIsSet()
        Dim path = System.IO.Path.GetTempFileName()
        Try
            Using builder As New IconResourceBuilder()
                ' No source was set, so no slot is chosen.
                Assert.Throws(Of Exception)(Sub() builder.SaveToIcon(path))
            End Using
        Finally
            File.Delete(path)
        End Try
    End Sub

End Class
