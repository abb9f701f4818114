' Resizes and converts System.Drawing bitmaps for icon building: center-cropping to a square,
' scaling one square bitmap onto another with an optional per-channel color matrix, cutting colors
' down to fewer than 240 opaque ones, and handing bitmaps to WPF as BitmapSource. The methods are
' static and share no state. ToColor256ByWPF is the one internal chain: it passes a bitmap through
' ToBitmapSourceFromBitmap, palettizes it, and round-trips it through a GIF stream.
' ToBitmapSourceFromBitmap relies on DeleteObject to free the GDI handle it creates. A null bitmap
' input makes a method return Nothing, or do nothing, rather than throw.
Imports System.Runtime.InteropServices

Public Class ImageUtil
    Public Shared Function GetColorMatrix(toColor As System.Drawing.Color) As System.Drawing.Imaging.ColorMatrix
        ' Starts from the identity matrix, so only the diagonal changes and channels never mix.
        Dim colormatrixelements = New Single()() {
            New Single() {1, 0, 0, 0, 0},
            New Single() {0, 1, 0, 0, 0},
            New Single() {0, 0, 1, 0, 0},
            New Single() {0, 0, 0, 1, 0},
            New Single() {0, 0, 0, 0, 1}
            }
        ' Each channel is multiplied by the matching component of toColor over 255; for example,
        ' R=128 scales red by about 0.502, and 255 leaves it unchanged.
        colormatrixelements(0)(0) = toColor.R / 255
        colormatrixelements(1)(1) = toColor.G / 255
        colormatrixelements(2)(2) = toColor.B / 255
        colormatrixelements(3)(3) = toColor.A / 255
        Return New System.Drawing.Imaging.ColorMatrix(colormatrixelements)
    End Function

    ''' <summary>
    ''' Scales srcBitmap onto the whole of dstBitmap, applying colormatrix when one is given; a null
    ''' bitmap of either kind makes it return without drawing.
    ''' </summary>
    Public Shared Sub DrawForPixel(dstBitmap As System.Drawing.Bitmap, srcBitmap As System.Drawing.Bitmap, Optional colormatrix As System.Drawing.Imaging.ColorMatrix = Nothing)
        If dstBitmap Is Nothing Then
            Return
        End If
        If srcBitmap Is Nothing Then
            Return
        End If

        ' Only Width is read for both bitmaps, so each is treated as a square; any height beyond
        ' the width is ignored.
        Dim dstBmpSize As Integer = dstBitmap.Width
        Dim srcBmpSize As Integer = srcBitmap.Width
        '色変換属性オブジェクトの作成
        Using dg As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(dstBitmap), ia As New System.Drawing.Imaging.ImageAttributes()
            ' Without a matrix the empty ImageAttributes still goes to DrawImage and leaves colors
            ' as they are.
            If colormatrix IsNot Nothing Then
                'ColorMatrixを設定する
                ia.SetColorMatrix(colormatrix)
            End If

            dg.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBilinear
            dg.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality

            dg.DrawImage(srcBitmap,
                         New System.Drawing.Rectangle(0, 0, dstBmpSize, dstBmpSize),
                         0, 0, srcBmpSize, srcBmpSize,
                         System.Drawing.GraphicsUnit.Pixel, ia)
        End Using
    End Sub

    ''' <summary>
    ''' トリミングしてグラフィックと比率を揃える
    ''' </summary>
    ''' <param name="newWidth"></param>
    ''' <param name="srcBitmap"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateSquareBitmapByTrimming(newWidth As Integer, srcBitmap As System.Drawing.Bitmap) As System.Drawing.Bitmap
        If srcBitmap Is Nothing Then
            Return Nothing
        End If

        ' The caller owns the returned bitmap and must dispose it.
        Dim dstBitmap As New System.Drawing.Bitmap(newWidth, newWidth)
        Dim destRect As New System.Drawing.Rectangle(0, 0, newWidth, newWidth)
        ' The center square is cut along the longer side; for a 100x60 source, the side is 60 and
        ' the crop starts at x=(100-60)\2=20.
        Dim minImageSize As Integer = Math.Min(srcBitmap.Width, srcBitmap.Height)
        Dim srcRect As System.Drawing.Rectangle = If(
            srcBitmap.Width < srcBitmap.Height,
            New System.Drawing.Rectangle(0, (srcBitmap.Height - srcBitmap.Width) \ 2, minImageSize, minImageSize),
            New System.Drawing.Rectangle((srcBitmap.Width - srcBitmap.Height) \ 2, 0, minImageSize, minImageSize)
        )

        ' 重複描画領域作成.
        Using dg As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(dstBitmap)
            dg.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBilinear
            dg.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
            dg.DrawImage(srcBitmap, destRect, srcRect, System.Drawing.GraphicsUnit.Pixel)
        End Using

        Return dstBitmap
    End Function

    Public Shared Function ToBitmapSourceFromBitmap(bmp As System.Drawing.Bitmap) As System.Windows.Media.Imaging.BitmapSource
        If bmp Is Nothing Then
            Return Nothing
        End If

        ' GetHbitmap creates a GDI bitmap that the garbage collector does not free; DeleteObject
        ' below releases it once WPF has built its own BitmapSource from it.
        Dim hbmp As IntPtr = bmp.GetHbitmap()
        ' hbmpから直接作成
        Dim sourceImg As System.Windows.Media.Imaging.BitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hbmp, IntPtr.Zero, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
        DeleteObject(hbmp)

        Return sourceImg
    End Function

    ''' <summary>
    ''' 256色（Indexed8）に減色する
    ''' </summary>
    ''' <param name="orgBmp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ToColor256(orgBmp As System.Drawing.Bitmap) As System.Drawing.Bitmap
        If orgBmp Is Nothing Then
            Return Nothing
        End If

        ' Every pixel of rtn is rewritten on each pass, so nothing from an earlier pass survives
        ' into the returned bitmap.
        Dim rtn As New System.Drawing.Bitmap(orgBmp.Width, orgBmp.Height)
        Using rtnBits As New Talnotra.Icon.BitmapBits(rtn), orgBmpBits As New Talnotra.Icon.BitmapBits(orgBmp)
            '指定した色数に相当するRGBの各ビットをカットする
            Dim colorSet As New HashSet(Of System.Drawing.Color)
            ' GifBitmapEncoderのIndexed8に変換するアルゴリズム
            For i As Integer = 1 To 40
                ' GifBitmapEncoderのIndexed8はΣ/3/10が240種類でMaxみたいだし40回まで
                colorSet.Clear()
                ' Each pass i rounds every channel down to a multiple of i, so the palette
                ' coarsens as i grows. For example, R=200 at i=3 gives 3*(200\3)=198.
                For x As Integer = 0 To orgBmp.Width - 1
                    For y As Integer = 0 To orgBmp.Height - 1
                        ' 指定した色数に相当するRGBの各ビットをカットする
                        Dim originCol As System.Drawing.Color = orgBmpBits.Data(x, y)
                        ' Pixels under half alpha become fully transparent and are not counted in
                        ' colorSet; all other pixels are made fully opaque.
                        If originCol.A < 128 Then
                            'アルファチャンネル値が128未満の場合（半透明の）色をカットする
                            rtnBits.Data(x, y) = System.Drawing.Color.Transparent
                            Continue For
                        End If

                        Dim transColor As System.Drawing.Color = System.Drawing.Color.FromArgb(255, i * (originCol.R \ i), i * (originCol.G \ i), i * (originCol.B \ i))
                        rtnBits.Data(x, y) = transColor
                        colorSet.Add(transColor)
                    Next
                Next
                ' Returns on the first step that yields fewer than 240 distinct opaque colors;
                ' after 40 failed passes the bitmap is disposed and an exception is thrown.
                If colorSet.Count < 240 Then
                    Return rtn
                End If
            Next

        End Using
        rtn.Dispose()
        Throw New Exception("256色の減色に失敗しました。指定したBitmapの色数が処理能力の限界値を超えています。")
    End Function

    ''' <summary>
    ''' 256色に変換する(WPF使用)
    ''' </summary>
    ''' <param name="orgBmp"></param>
    ''' <returns></returns>
    ''' <remarks>WPFで減色処理をすると256色（Index8bit）のGraphicsを作成できる</remarks>
    Private Shared Function ToColor256ByWPF(orgBmp As System.Drawing.Bitmap) As System.Drawing.Bitmap
        If orgBmp Is Nothing Then
            Return Nothing
        End If

        Dim indexImg As System.Windows.Media.Imaging.FormatConvertedBitmap
        Dim sourceImg As System.Windows.Media.Imaging.BitmapSource
        ' まずBitmapをWPFで扱えるBitmapSourceに変換する
        sourceImg = ToBitmapSourceFromBitmap(orgBmp)

        ' 256色化する
        indexImg = New System.Windows.Media.Imaging.FormatConvertedBitmap()
        With indexImg
            .BeginInit()
            .Source = sourceImg
            ' The palette is built from the source itself, with at most 256 entries, and Indexed8
            ' maps each pixel to one of them.
            .DestinationPalette = New System.Windows.Media.Imaging.BitmapPalette(sourceImg, 256)
            .DestinationFormat = System.Windows.Media.PixelFormats.Indexed8
            .EndInit()
        End With

        ' 作成された256色のイメージをGifEncoderで無理やり外部に吐き出しBitmapで吸い出す
        Dim gifEncoder As New System.Windows.Media.Imaging.GifBitmapEncoder()
        ' Encoding to GIF and decoding back gives a System.Drawing bitmap with the palettized
        ' pixels.
        gifEncoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(indexImg))
        Using ms As New System.IO.MemoryStream()
            gifEncoder.Save(ms)
            ms.Position = 0
            ' The bitmap read from the stream is disposed along with the stream, and its clone is
            ' what the method returns.
            Using bmp As New System.Drawing.Bitmap(ms)
                Return DirectCast(bmp.Clone(), System.Drawing.Bitmap)
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Win32 GDI call that frees the handle from GetHbitmap.
    ''' </summary>
    <DllImport("gdi32.dll", EntryPoint:="DeleteObject")>
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function
End Class
