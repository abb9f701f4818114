Imports System.Drawing
Imports Xunit

''' <summary>
''' Checks BitmapBits, which exposes a Bitmap's pixels through a Data indexer and through static
''' helpers that run a function over every pixel of a 32-bit ARGB or 24-bit RGB image. Writes
''' through Data show up in the Bitmap once the BitmapBits is disposed, and pixels that were not
''' written keep their colour.
''' </summary>
Public Class BitmapBitsTests

    <Fact>
    Public Sub Data_ReadsPixelsAndWritesChangesBackOnDispose()
        Dim image As New Bitmap(3, 2)
        image.SetPixel(2, 1, Color.FromArgb(200, 10, 20, 30))
        Using bits As New BitmapBits(image)
            Assert.Equal(Color.FromArgb(200, 10, 20, 30), bits.Data(2, 1))
            bits.Data(0, 1) = Color.FromArgb(255, 40, 50, 60)
        End Using
        Assert.Equal(Color.FromArgb(255, 40, 50, 60), image.GetPixel(0, 1))
        Assert.Equal(Color.FromArgb(200, 10, 20, 30), image.GetPixel(2, 1))
    End Sub

    <Fact>
    Public Sub OperateOnLock_AppliesTheFunctionToEveryPixelWithItsPosition()
        ' Widths of 3 leave padding at the end of each 24-bit row.
        Dim argb As New Bitmap(3, 2)
        BitmapBits.OperateOnLock32bitArgb(argb, Function(p, c) Color.FromArgb(100, p.X * 10, p.Y * 10, c.B + 1))
        ' A 24-bit image stores no alpha, so every pixel reads back with alpha 255 whatever the
        ' function returns.
        Dim rgb As New Bitmap(3, 2, Imaging.PixelFormat.Format24bppRgb)
        BitmapBits.OperateOnLock24bitRgb(rgb, Function(p, c) Color.FromArgb(c.A, p.X * 20, p.Y * 20, 7))
        For x = 0 To 2
            For y = 0 To 1
                Assert.Equal(Color.FromArgb(100, x * 10, y * 10, 1), argb.GetPixel(x, y))
                Assert.Equal(Color.FromArgb(255, x * 20, y * 20, 7), rgb.GetPixel(x, y))
            Next
        Next
    End Sub

End Class
