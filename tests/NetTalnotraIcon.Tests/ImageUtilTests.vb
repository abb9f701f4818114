Imports System.Drawing
Imports Net.Talnotra.PlusIcon.Build
Imports Xunit

''' <summary>
''' Checks ImageUtil helpers: centre cropping and scaling to a square, reducing an image to fewer
''' than 240 opaque colours, the failure when reduction cannot get that low, and drawing through a
''' colour matrix that scales each channel.
''' </summary>
Public Class ImageUtilTests

    <Fact>
    Public Sub CreateSquareBitmapByTrimming_CropsTheCentreSquareAndScalesIt()
        Dim source As New Bitmap(300, 200)
        Using g = Graphics.FromImage(source)
            g.Clear(Color.Blue)
            g.FillRectangle(Brushes.Lime, 50, 0, 200, 200)
        End Using
        ' The 300 by 200 source's centre square is x 50 to 249, exactly the lime rectangle, scaled
        ' down to 20 by 20.
        Dim square = ImageUtil.CreateSquareBitmapByTrimming(20, source)
        Assert.Equal(New Size(20, 20), square.Size)
        ' Edge pixels may blend by a step or two, but no blue from the cropped sides comes in.
        For Each p In {New Point(0, 0), New Point(19, 0), New Point(10, 10), New Point(19, 19)}
            Dim c = square.GetPixel(p.X, p.Y)
            Assert.True(c.G > 250 AndAlso c.B < 5, c.ToString())
        Next
    End Sub

    <Fact>
    Public Sub ToColor256_ReducesBelow240OpaqueColoursAndClearsTranslucentPixels()
        Dim source As New Bitmap(64, 64)
        For x = 0 To 63
            For y = 0 To 63
                source.SetPixel(x, y, Color.FromArgb(255, x * 4, y * 4, (x + y) * 2))
            Next
        Next
        ' Alpha 100 is translucent, and the reduced image clears this pixel to alpha 0.
        source.SetPixel(5, 5, Color.FromArgb(100, 255, 255, 255))

        Dim reduced = ImageUtil.ToColor256(source)

        Dim colours As New HashSet(Of Integer)
        For x = 0 To 63
            For y = 0 To 63
                ' The translucent pixel is left out of the count.
                If x <> 5 OrElse y <> 5 Then colours.Add(reduced.GetPixel(x, y).ToArgb())
            Next
        Next
        Assert.InRange(colours.Count, 2, 239)
        Assert.Equal(0, reduced.GetPixel(5, 5).A)
    End Sub

    <Fact>
    Public Sub ToColor256_ThrowsWhenTooManyColoursRemainAtTheLastStep()
        ' Seven levels per channel survive the coarsest step: 343 colours.
        Dim source As New Bitmap(49, 7)
        For x = 0 To 48
            For y = 0 To 6
                ' Each channel takes levels 0 to 240 in steps of 40, and each of the 343 pixels
                ' has its own colour.
                source.SetPixel(x, y, Color.FromArgb(255, (x Mod 7) * 40, (x \ 7) * 40, y * 40))
            Next
        Next
        Assert.Throws(Of Exception)(Function() ImageUtil.ToColor256(source))
    End Sub

    <Fact>
    Public Sub DrawForPixel_ScalesEachChannelByTheMatrixColour()
        Dim source = IconFileTests.FilledBitmap(4, Color.White)
        Dim dest As New Bitmap(8, 8)
        ImageUtil.DrawForPixel(dest, source, ImageUtil.GetColorMatrix(Color.FromArgb(255, 255, 128, 0)))
        Dim c = dest.GetPixel(4, 4)
        Assert.Equal({255, 255, 0}, {CInt(c.A), CInt(c.R), CInt(c.B)})
        ' A green of 128 out of 255 scales white's 255 to about half, so rounding may give 127 to
        ' 129.
        Assert.InRange(CInt(c.G), 127, 129)
    End Sub

End Class
