Imports System.Drawing

''' <summary>
''' Holds one icon image stored as a device-independent bitmap: a BITMAPINFOHEADER, an optional
''' palette, bottom-up colour rows, then a 1-bit mask, with each row padded to whole 4-byte units.
''' Read decodes that layout into Image and ColorCount. Write encodes Image back using entryValue
''' and the two row widths, which CreateEntry sets, so Refresh must run after the last change to
''' Image, Size or ColorCount and before Write.
''' </summary>
Public NotInheritable Class BitmapIconResource
    Inherits IconResourceBase
    Overrides Sub Read(stream As System.IO.Stream, size As Integer)
        Dim bitmapInfoHeader As New IconFile.NativeMethod.BITMAPINFOHEADER
        IconFile.ReadStructure(stream, bitmapInfoHeader)

        ' The stored height covers the colour bitmap and the mask stacked together, so the pixel
        ' height is half of it; a 32x32 icon stores biHeight 64.
        Dim pixelHeight As Integer = CInt(bitmapInfoHeader.biHeight / 2)
        If bitmapInfoHeader.biWidth <= 0 OrElse pixelHeight <= 0 OrElse bitmapInfoHeader.biBitCount <= 0 Then
            Throw New System.IO.InvalidDataException("アイコンのビットマップヘッダーが不正です。")
        End If
        ' Long arithmetic keeps the product from overflowing before the range check. For width 32
        ' at 32 bits: colour rows are ((1024+31)\32)*4 = 128 bytes, and mask rows are
        ' ((32+31)\32)*4 = 4 bytes. With 32 rows that totals 4096 + 128 = 4224 bytes; palette
        ' bytes are not counted.
        Dim requiredBytes As Long = ((CLng(bitmapInfoHeader.biWidth) * bitmapInfoHeader.biBitCount + 31) \ 32) * 4 * pixelHeight _
                                  + ((CLng(bitmapInfoHeader.biWidth) + 31) \ 32) * 4 * pixelHeight
        ' Only a seekable stream can report how many bytes remain, so for other streams only the
        ' Integer limit is checked here.
        If requiredBytes > Integer.MaxValue OrElse (stream.CanSeek AndAlso stream.Length - stream.Position < requiredBytes) Then
            Throw New System.IO.InvalidDataException("アイコンのビットマップヘッダーが不正です。")
        End If

        Me.imageValue = New Bitmap(bitmapInfoHeader.biWidth, pixelHeight)
        ' Bytes per stored row, rounded up to a multiple of four; the mask uses one bit per pixel.
        dataWidthByte = IconResourceBase.CalculateBitmapFormatByteWidth(bitmapInfoHeader.biWidth, bitmapInfoHeader.biBitCount)
        maskWidthByte = IconResourceBase.CalculateBitmapFormatByteWidth(bitmapInfoHeader.biWidth, 1)
        ' Any bit count not listed gives None, so no palette is read, no decoding branch runs, and
        ' the final pass paints every pixel black while keeping the mask's transparency.
        Select Case bitmapInfoHeader.biBitCount
            Case 32
                Me.ColorCount = IconColorCount.FullColorWithAlphaChannel
            Case 24
                Me.ColorCount = IconColorCount.FullColor
            Case 8
                Me.ColorCount = IconColorCount.Palette256Colors
            Case 4
                Me.ColorCount = IconColorCount.Palette16Colors
            Case 1
                Me.ColorCount = IconColorCount.Palette2Colors
            Case Else
                Me.ColorCount = IconColorCount.None
        End Select
        ' A palette has 2^bitcount entries read in order straight after the header; full-colour
        ' images have none.
        Dim paletArr As IconFile.NativeMethod.ArgbData() = Nothing
        Select Case Me.ColorCount
            Case IconColorCount.FullColor, IconColorCount.FullColorWithAlphaChannel
            Case IconColorCount.Palette2Colors
                paletArr = New IconFile.NativeMethod.ArgbData(1) {}
            Case IconColorCount.Palette16Colors
                paletArr = New IconFile.NativeMethod.ArgbData(15) {}
            Case IconColorCount.Palette256Colors
                paletArr = New IconFile.NativeMethod.ArgbData(255) {}
        End Select
        If Not paletArr Is Nothing AndAlso 0 < paletArr.Length Then
            For i = 0 To paletArr.Length - 1
                Dim paletVal As New IconFile.NativeMethod.ArgbData
                IconFile.ReadStructure(stream, paletVal)
                paletArr(i) = paletVal
            Next
        End If

        Dim pixelData() As Byte
        ' Colour data is dataWidthByte bytes for each pixel row, and the mask block follows
        ' immediately after it.
        ReDim pixelData(CInt(Me.dataWidthByte * bitmapInfoHeader.biHeight / 2) - 1)
        stream.Read(pixelData, 0, pixelData.Length)
        Dim maskData() As Byte
        ReDim maskData(CInt(Me.maskWidthByte * bitmapInfoHeader.biHeight / 2) - 1)
        stream.Read(maskData, 0, maskData.Length)
        'データの解析を行う
        Dim bmpdata(Me.Image.Width - 1, Me.Image.Height - 1) As ColorWithMask
        ' 32-bit images take transparency from their alpha bytes, so the mask is skipped and their
        ' cells are created in the alpha branch. For other depths this pass creates every cell,
        ' which the 2-colour branch relies on because it sets Color without creating cells.
        If Me.ColorCount <> IconColorCount.FullColorWithAlphaChannel Then
            Dim x As Integer
            ' Rows are stored bottom-up, so the first stored row fills y = height - 1.
            Dim y As Integer = CInt(bitmapInfoHeader.biHeight / 2 - 1)
            ' The mask is one bit per pixel, high bit first, in rows of maskWidthByte bytes.
            For n = 0 To maskData.Length - 1 Step Me.maskWidthByte
                For x = 0 To bitmapInfoHeader.biWidth - 1
                    bmpdata(x, y) = New ColorWithMask
                    ' For x = 10 this reads byte n + 1 and tests &H80 >> 2 = &H20.
                    If (maskData(n + x \ 8) And (&H80 >> (x Mod 8))) <> 0 Then
                        bmpdata(x, y).IsTransparent = True
                    End If
                Next
                y -= 1
                If y < 0 Then Exit For
            Next
        End If
        Select Case Me.ColorCount
            ' A set bit selects palette index 1; a clear bit keeps the default index 0.
            Case IconColorCount.Palette2Colors
                Dim bmpx As Integer
                Dim bmpy As Integer = CInt(bitmapInfoHeader.biHeight / 2 - 1)
                For n = 0 To pixelData.Length - 1 Step Me.dataWidthByte
                    For bmpx = 0 To bitmapInfoHeader.biWidth - 1
                        If (pixelData(n + bmpx \ 8) And (&H80 >> (bmpx Mod 8))) <> 0 Then
                            bmpdata(bmpx, bmpy).Color = 1
                        End If
                    Next
                    bmpy -= 1
                    If bmpy < 0 Then Exit For
                Next
            Case IconColorCount.Palette16Colors
                Dim bmpx As Integer
                Dim bmpy As Integer = CInt(bitmapInfoHeader.biHeight / 2 - 1)
                For n = 0 To pixelData.Length
                    If bmpdata(bmpx, bmpy) Is Nothing Then
                        bmpdata(bmpx, bmpy) = New ColorWithMask
                    End If
                    ' The high nibble is the left pixel and the low nibble the right one, so byte
                    ' &H3A gives indexes 3 and 10.
                    bmpdata(bmpx, bmpy).Color = CInt((pixelData(n) - (pixelData(n) Mod 16)) / 16)
                    bmpdata(bmpx + 1, bmpy).Color = pixelData(n) Mod 16
                    bmpx += 2
                    If bitmapInfoHeader.biWidth <= bmpx Then
                        bmpy -= 1
                        bmpx = 0
                    End If
                    If bmpy < 0 Then Exit For
                Next
            Case IconColorCount.Palette256Colors
                Dim bmpx As Integer
                Dim bmpy As Integer = CInt(bitmapInfoHeader.biHeight / 2 - 1)
                For n = 0 To pixelData.Length
                    If bmpdata(bmpx, bmpy) Is Nothing Then
                        bmpdata(bmpx, bmpy) = New ColorWithMask
                    End If
                    ' Each byte is one palette index.
                    bmpdata(bmpx, bmpy).Color = pixelData(n)
                    bmpx += 1
                    If bitmapInfoHeader.biWidth = bmpx Then
                        bmpy -= 1
                        bmpx = 0
                    End If
                    If bmpy < 0 Then Exit For
                Next
            Case IconColorCount.FullColor
                Dim bmpx As Integer
                Dim bmpy As Integer = CInt(bitmapInfoHeader.biHeight / 2 - 1)

                Dim clr As Color
                Dim alpha As Integer
                'データブロックから３の倍数の数目のデータを取り出していく
                'つまり１ループで１ピクセル分のデータを扱う
                For i = 0 To pixelData.Length Step 3
                    ' Bytes come in B, G, R order; alpha is 0 where the mask bit was set and 255
                    ' otherwise.
                    alpha = 255
                    If bmpdata(bmpx, bmpy) Is Nothing Then
                        bmpdata(bmpx, bmpy) = New ColorWithMask
                    ElseIf bmpdata(bmpx, bmpy).IsTransparent Then
                        alpha = 0
                    End If
                    clr = Color.FromArgb(alpha, pixelData(i + 2), pixelData(i + 1), pixelData(i))
                    bmpdata(bmpx, bmpy).Color = clr.ToArgb()

                    bmpx += 1
                    If bitmapInfoHeader.biWidth = bmpx Then
                        bmpx = 0
                        bmpy -= 1
                    End If
                    If bmpy < 0 Then Exit For
                Next
            Case IconColorCount.FullColorWithAlphaChannel
                Dim bmpx As Integer
                Dim bmpy As Integer = CInt(bitmapInfoHeader.biHeight / 2 - 1)
                Dim clr As Color
                For i = 0 To pixelData.Length Step 4
                    ' Bytes come in B, G, R, A order, and the stored alpha is kept as is.
                    clr = Color.FromArgb(pixelData(i + 3), pixelData(i + 2), pixelData(i + 1), pixelData(i))
                    If (bmpdata(bmpx, bmpy) Is Nothing) Then
                        bmpdata(bmpx, bmpy) = New ColorWithMask
                    End If
                    bmpdata(bmpx, bmpy).Color = clr.ToArgb()
                    bmpx += 1
                    If (bitmapInfoHeader.biWidth = bmpx) Then
                        bmpx = 0
                        bmpy -= 1
                    End If
                    If (bmpy < 0) Then Exit For
                Next
        End Select
        ' The variable named y runs over the width and is passed as the first index, matching
        ' bmpdata's (x, y) order.
        Using bits As New BitmapBits(Me.Image)
            For y As Integer = 0 To Me.Image.Width - 1
                For x As Integer = 0 To Me.Image.Height - 1
                    Select Case Me.ColorCount
                        Case IconColorCount.FullColor, IconColorCount.FullColorWithAlphaChannel
                            bits.Data(y, x) = Color.FromArgb(bmpdata(y, x).Color)
                        Case Else
                            Dim alpha As Integer = 255
                            If bmpdata(y, x).IsTransparent Then
                                alpha = 0
                            End If
                            Dim newcolor As Color
                            ' An index outside the palette falls back to black. The palette
                            ' entry's own alpha is ignored and the mask decides opacity.
                            If Not paletArr Is Nothing AndAlso bmpdata(y, x).Color < paletArr.Length Then
                                newcolor = Color.FromArgb(alpha, paletArr(bmpdata(y, x).Color).R, paletArr(bmpdata(y, x).Color).G, paletArr(bmpdata(y, x).Color).B)
                            Else
                                newcolor = Color.FromArgb(alpha, 0, 0, 0)
                            End If
                            bits.Data(y, x) = newcolor
                    End Select
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Builds the palette, converts each pixel to an index or a packed colour, packs rows bottom-up
    ''' with padding, then writes the header, palette, colour rows and mask in the same order that
    ''' Read consumes them.
    ''' </summary>
    Public Overrides Sub Write(stream As System.IO.Stream)
        '色情報テーブルの準備を行う(パレットの場合のみ)
        Dim paletArr As IconFile.NativeMethod.ArgbData() = Nothing
        ' Maps an opaque colour to its palette index. The 2- and 16-colour tables are fixed, while
        ' the 256-colour table fills with image colours in order of first appearance.
        Dim paletDict As Dictionary(Of Color, Integer) = Nothing
        Select Case Me.ColorCount
            Case IconColorCount.Palette2Colors
                ReDim paletArr(1)
                paletArr(0).R = 0
                paletArr(0).G = 0
                paletArr(0).B = 0
                paletArr(1).R = 255
                paletArr(1).G = 255
                paletArr(1).B = 255
                paletDict = New Dictionary(Of Color, Integer)
                ' The keys are fully opaque because each pixel is normalised to alpha 255 before
                ' lookup.
                paletDict.Add(Color.FromArgb(255, 0, 0, 0), 0)
                paletDict.Add(Color.FromArgb(255, 255, 255, 255), 1)
            Case IconColorCount.Palette16Colors
                ReDim paletArr(15)
                paletArr(0).R = 0
                paletArr(0).G = 0
                paletArr(0).B = 0
                paletArr(1).R = 128
                paletArr(1).G = 0
                paletArr(1).B = 0
                paletArr(2).R = 0
                paletArr(2).G = 128
                paletArr(2).B = 0
                paletArr(3).R = 128
                paletArr(3).G = 128
                paletArr(3).B = 0
                paletArr(4).R = 0
                paletArr(4).G = 0
                paletArr(4).B = 128
                paletArr(5).R = 128
                paletArr(5).G = 0
                paletArr(5).B = 128
                paletArr(6).R = 0
                paletArr(6).G = 128
                paletArr(6).B = 128
                paletArr(7).R = 192
                paletArr(7).G = 192
                paletArr(7).B = 192
                paletArr(8).R = 128
                paletArr(8).G = 128
                paletArr(8).B = 128
                paletArr(9).R = 255
                paletArr(9).G = 0
                paletArr(9).B = 0
                paletArr(10).R = 0
                paletArr(10).G = 255
                paletArr(10).B = 0
                paletArr(11).R = 255
                paletArr(11).G = 255
                paletArr(11).B = 0
                paletArr(12).R = 0
                paletArr(12).G = 0
                paletArr(12).B = 255
                paletArr(13).R = 255
                paletArr(13).G = 0
                paletArr(13).B = 255
                paletArr(14).R = 0
                paletArr(14).G = 255
                paletArr(14).B = 255
                paletArr(15).R = 255
                paletArr(15).G = 255
                paletArr(15).B = 255
                paletDict = New Dictionary(Of Color, Integer)
                For Each pal In paletArr
                    ' Using the running Count as the value numbers the 16 distinct colours 0 to 15
                    ' in array order.
                    paletDict.Add(Color.FromArgb(255, pal.R, pal.G, pal.B), paletDict.Count)
                Next
            Case IconColorCount.Palette256Colors
                ReDim paletArr(255)
                ' The 256-colour palette starts empty and is copied into paletArr after the scan.
                paletDict = New Dictionary(Of Color, Integer)
        End Select
        '表示するグラフィックのカラー情報を取得して checkedData に保存する
        Dim checkedData(Me.Image.Width - 1, Me.Image.Height - 1) As ColorWithMask
        Using bits As New BitmapBits(Me.Image)
            For x As Integer = 0 To Me.Image.Width - 1
                For y As Integer = 0 To Me.Image.Height - 1
                    Dim clr As Color = bits.Data(x, y)
                    checkedData(x, y) = New ColorWithMask
                    With checkedData(x, y)
                        Select Case Me.ColorCount
                            Case IconColorCount.FullColorWithAlphaChannel
                                .Color = clr.ToArgb

                            Case IconColorCount.FullColor
                                '24ビットカラーに変換して内容を登録する
                                .Color = clr.B * 256 * 256 + clr.G * 256 + clr.R

                            Case Else
                                Dim newclr As Color
                                ' Pixels with alpha below 128 become opaque black, so they share
                                ' black's palette slot instead of taking a slot of their own.
                                If clr.A < 128 Then
                                    newclr = Color.FromArgb(255, 0, 0, 0)
                                Else
                                    newclr = Color.FromArgb(255, clr.R, clr.G, clr.B)
                                End If
                                ' Only the 256-colour table can grow, taking the next index until
                                ' all 256 are used. The fixed 2- and 16-colour tables are already
                                ' full, so every colour they lack goes to the nearest match.
                                If Not paletDict.ContainsKey(newclr) Then
                                    If paletDict.Count < paletArr.Length Then
                                        paletDict.Add(newclr, paletDict.Count)
                                    Else
                                        ' A colour that the full palette lacks takes the index of its nearest palette colour.
                                        newclr = paletDict.Keys.OrderBy(Function(c) (CInt(c.R) - clr.R) ^ 2 + (CInt(c.G) - clr.G) ^ 2 + (CInt(c.B) - clr.B) ^ 2).First()
                                    End If
                                End If
                                .Color = paletDict(newclr)

                        End Select

                        ' The mask bit is set for alpha below 128 at every depth; 32-bit data also
                        ' keeps the alpha byte itself.
                        If clr.A < 128 Then
                            .IsTransparent = True
                        End If
                    End With

                Next
            Next
        End Using

        ' Sorting by index puts the colour with index i into paletArr(i); any slots beyond the
        ' colours used keep their default values.
        If Me.ColorCount = IconColorCount.Palette256Colors Then
            Dim sortedPalette As New SortedList(Of Integer, Color)
            For Each item In paletDict
                sortedPalette.Add(item.Value, item.Key)
            Next
            Dim i As Integer = 0
            For Each item In sortedPalette
                paletArr(i).R = item.Value.R
                paletArr(i).G = item.Value.G
                paletArr(i).B = item.Value.B
                i += 1
                If paletArr.Length <= i Then Exit For
            Next
        End If
        ' The buffer starts zero-filled, so the padding bytes at the end of each row are written
        ' as zeros.
        Dim pixelData(Me.dataWidthByte * Me.entryValue.PixelSize.Height - 1) As Byte
        Select Case Me.ColorCount

            Case IconColorCount.Palette2Colors
                'ビットマップ全体を走査する
                Dim x As Integer
                Dim y As Integer
                ' Rows are walked from the bottom (i = height - 1) so the output is bottom-up like
                ' Read expects; x and y are the byte column and the output row.
                For i = Me.entryValue.PixelSize.Height - 1 To 0 Step -1
                    For j = 0 To Me.entryValue.PixelSize.Width - 1 Step 8
                        ' Pixels j to j+7 fill one byte with the leftmost pixel in the high bit,
                        ' so the width is taken to be a multiple of eight; &B0010000 equals 16.
                        pixelData(y * dataWidthByte + x) = _
                    CByte((checkedData(j, i).Color * &B10000000) _
                    + (checkedData(j + 1, i).Color * &B1000000) _
                    + (checkedData(j + 2, i).Color * &B100000) _
                    + (checkedData(j + 3, i).Color * &B0010000) _
                    + (checkedData(j + 4, i).Color * &B1000) _
                    + (checkedData(j + 5, i).Color * &B100) _
                    + (checkedData(j + 6, i).Color * &B10) _
                    + (checkedData(j + 7, i).Color))
                        x += 1
                        ' After Width\8 bytes the next row starts at y*dataWidthByte. For width 16
                        ' each row uses 2 of its 4 bytes, and the last two stay zero.
                        If Me.entryValue.PixelSize.Width \ 8 = x Then
                            y += 1
                            x = 0
                        End If
                    Next
                Next
            Case IconColorCount.Palette16Colors
                'ビットマップ全体を走査する
                Dim x As Integer
                Dim y As Integer
                For i = Me.entryValue.PixelSize.Height - 1 To 0 Step -1
                    For j = 0 To Me.entryValue.PixelSize.Width - 1 Step 2
                        ' The left pixel goes in the high nibble, so indexes 3 and 10 give 3*16 +
                        ' 10 = 58.
                        pixelData(y * Me.dataWidthByte + x) = _
                        CByte(checkedData(j, i).Color * &B10000 _
                        + checkedData(j + 1, i).Color)
                        x += 1
                        If Me.entryValue.PixelSize.Width \ 2 = x Then
                            y += 1
                            x = 0
                        End If
                    Next
                Next
            Case IconColorCount.Palette256Colors
                'ビットマップ全体を走査する
                Dim x As Integer
                Dim y As Integer
                For i = Me.entryValue.PixelSize.Height - 1 To 0 Step -1
                    For j = 0 To Me.entryValue.PixelSize.Width - 1
                        ' One byte per pixel, which holds because the indexes run from 0 to 255.
                        pixelData(y * Me.dataWidthByte + x) = CByte(checkedData(j, i).Color)
                        x += 1
                        If Me.entryValue.PixelSize.Width = x Then
                            y += 1
                            x = 0
                        End If
                    Next
                Next
            Case IconColorCount.FullColor
                'ビットマップ全体を走査する
                '色データを投げる
                Dim x As Integer
                Dim y As Integer
                For i = Me.entryValue.PixelSize.Height - 1 To 0 Step -1
                    For j = 0 To Me.entryValue.PixelSize.Width - 1
                        Dim clr As Color = IconFile.Convert24BitColorIntegerToColor(checkedData(j, i).Color)
                        ' Three bytes per pixel in B, G, R order; the row ends when x reaches
                        ' width*3. Width 1 uses 3 of its 4 padded bytes.
                        Dim fieldIndex As Integer = y * dataWidthByte + x
                        pixelData(fieldIndex) = clr.B
                        pixelData(fieldIndex + 1) = clr.G
                        pixelData(fieldIndex + 2) = clr.R
                        x += 3
                        If x = Me.entryValue.PixelSize.Width * 3 Then
                            y += 1
                            x = 0
                        End If
                    Next
                Next
            Case IconColorCount.FullColorWithAlphaChannel
                'ビットマップ全体を走査する
                '色データを投げる
                Dim x As Integer
                Dim y As Integer
                For i = Me.entryValue.PixelSize.Height - 1 To 0 Step -1
                    For j = 0 To Me.entryValue.PixelSize.Width - 1
                        Dim clr As Color = Color.FromArgb(checkedData(j, i).Color)
                        ' Four bytes per pixel in B, G, R, A order, so a row of width w fills
                        ' exactly 4*w bytes with no padding.
                        Dim fieldIndex As Integer = y * dataWidthByte + x
                        pixelData(fieldIndex) = clr.B
                        pixelData(fieldIndex + 1) = clr.G
                        pixelData(fieldIndex + 2) = clr.R
                        pixelData(fieldIndex + 3) = clr.A
                        x += 4
                        If x = Me.entryValue.PixelSize.Width * 4 Then
                            y += 1
                            x = 0
                        End If
                    Next
                Next
        End Select

        'ビットマップ全体を走査する
        Dim maskData(Me.maskWidthByte * Me.entryValue.PixelSize.Height - 1) As Byte
        ' The mask is packed bottom-up with the same high-bit-first order as the 2-colour data,
        ' and a set bit means transparent.
        Dim maskX As Integer
        Dim maskY As Integer
        For i = Me.entryValue.PixelSize.Height - 1 To 0 Step -1
            For j = 0 To Me.entryValue.PixelSize.Width - 1 Step 8
                maskData(maskY * maskWidthByte + maskX) = _
                CByte((checkedData(j, i).Mask * &B10000000) _
                + (checkedData(j + 1, i).Mask * &B1000000) _
                + (checkedData(j + 2, i).Mask * &B100000) _
                + (checkedData(j + 3, i).Mask * &B0010000) _
                + (checkedData(j + 4, i).Mask * &B1000) _
                + (checkedData(j + 5, i).Mask * &B100) _
                + (checkedData(j + 6, i).Mask * &B10) _
                + (checkedData(j + 7, i).Mask))
                maskX += 1
                ' Once Width\8 mask bytes are written, the next mask row starts at
                ' maskY*maskWidthByte, leaving its padding bytes zero.
                If Me.entryValue.PixelSize.Width \ 8 = maskX Then
                    maskY += 1
                    maskX = 0
                End If
            Next
        Next

        Dim bitmapInfoHeader As New IconFile.NativeMethod.BITMAPINFOHEADER
        ' Len gives the structure's size. The height is doubled because it covers both the colour
        ' and mask blocks, mirroring the halving in Read.
        bitmapInfoHeader.biSize = Len(bitmapInfoHeader)
        bitmapInfoHeader.biWidth = Me.entryValue.PixelSize.Width
        bitmapInfoHeader.biHeight = Me.entryValue.PixelSize.Height * 2
        bitmapInfoHeader.biPlanes = 1 '常に１、１以外では正常に動かない
        ' The bit count comes from the entry, which CreateEntry derived from ColorCount.
        bitmapInfoHeader.biBitCount = CShort(Me.entryValue.ColorDepthBitCount)
        'biSizeImage は biCompression が BI_RGB の場合は設定しないことが可能だが
        'カラーマスクのある場合は0設定だとエラーだが手動で入れておくと問題なさそうなのでやっておく
        bitmapInfoHeader.biSizeImage = Me.entryValue.PixelSize.Height * (dataWidthByte + maskWidthByte)
        IconFile.WriteStructure(stream, bitmapInfoHeader)
        'パレットがある場合パレット情報を書く
        If Not paletArr Is Nothing AndAlso 0 < paletArr.Length Then
            ' Palette entries go straight after the header, before the pixel rows.
            For Each s In paletArr
                IconFile.WriteStructure(stream, s)
            Next
        End If
        stream.Write(pixelData, 0, pixelData.Length)
        stream.Write(maskData, 0, maskData.Length)

        stream.Flush()
    End Sub

    Public Overrides Sub Refresh()
        ' Recomputes the entry and, through CreateEntry, the dataWidthByte and maskWidthByte
        ' values that Write uses for its buffer sizes and row offsets.
        Me.entryValue = Me.CreateEntry
    End Sub

    ''' <summary>
    ''' Padded bytes per row for colour data and for the mask; Read sets them from the header, and
    ''' CreateEntry sets them from the entry.
    ''' </summary>
    Private dataWidthByte As Integer
    Private maskWidthByte As Integer

    ''' <summary>
    ''' Leaves Image unset; FromStream fills it through Read.
    ''' </summary>
    Private Sub New()
        Me.ColorCount = IconColorCount.FullColorWithAlphaChannel
    End Sub
    Public Sub New(size As IconSize)
        Me.ColorCount = IconColorCount.FullColorWithAlphaChannel
        Me.Size = size
        Dim newImage As Bitmap = IconResourceBase.CreateBitmap(size)
        ' CreateBitmap returns Nothing for a size with no explicit pixel dimensions, and this
        ' constructor rejects such sizes.
        If newImage Is Nothing Then
            Throw New System.ArgumentOutOfRangeException("size", "このコンストラクタでは、明示的なサイズが定義された IconSize を指定しなければインスタンスを初期化できません。")
        End If
        Me.Image = newImage
    End Sub

    Private Function CreateEntry() As IconEntry
        Dim ie As New IconEntry
        'サイズ情報の設定
        Dim entrySize As Size? = IconFile.ConvertIconSizeToSize(Me.Size)
        If entrySize.HasValue Then
            ie.PixelSize = entrySize.Value
        ElseIf Not Me.Image Is Nothing Then
            ie.PixelSize = Me.Image.Size
        Else
            Throw New InvalidOperationException("Image プロパティが割り当てられる前に CreateEntry メソッドを実行することは出来ません。")
        End If
        'フルカラーかインデックスカラーかの設定
        Select Case Me.ColorCount
            ' The entry's ColorCount is the palette length, and full-colour depths record 0.
            Case IconColorCount.Palette2Colors
                ie.ColorDepthBitCount = 1
                ie.ColorCount = 2
            Case IconColorCount.Palette16Colors
                ie.ColorDepthBitCount = 4
                ie.ColorCount = 16
            Case IconColorCount.Palette256Colors
                ie.ColorDepthBitCount = 8
                ie.ColorCount = 256
            Case IconColorCount.FullColor
                ie.ColorDepthBitCount = 24
                ie.ColorCount = 0
            Case IconColorCount.FullColorWithAlphaChannel
                ie.ColorDepthBitCount = 32
                ie.ColorCount = 0
            Case Else
                'パレットカラーもフルカラーもないならカラー数がないとしか
                ie.ColorDepthBitCount = 0
                ie.ColorCount = 0
        End Select
        'データとマスクの横幅を記録する
        Me.dataWidthByte = IconResourceBase.CalculateBitmapFormatByteWidth(ie.PixelSize.Width, ie.ColorDepthBitCount)
        Me.maskWidthByte = IconResourceBase.CalculateBitmapFormatByteWidth(ie.PixelSize.Width, 1)
        'ByteSize を設定する
        Select Case ie.ColorDepthBitCount
            Case 1, 4, 8
                ' For a 16x16 image at 4 bits, colour rows are 8 bytes and mask rows 4, giving
                ' 16*12 = 192 bytes. The header size is added, plus 16 palette entries.
                ie.ByteSize = (ie.PixelSize.Height * (Me.dataWidthByte + Me.maskWidthByte)) _
                            + (Len(New IconFile.NativeMethod.BITMAPINFOHEADER)) _
                            + (ie.ColorCount * Len(New IconFile.NativeMethod.ArgbData))
            Case Else
                ' Full-colour depths store no palette, so only the rows and the header are
                ' counted.
                ie.ByteSize = (ie.PixelSize.Height * (Me.dataWidthByte + Me.maskWidthByte)) + (Len(New IconFile.NativeMethod.BITMAPINFOHEADER))
        End Select

        Return ie
    End Function

    Public Shared Function FromStream(stream As IO.Stream, entry As IconEntry) As BitmapIconResource
        ' The private constructor leaves Image empty until Read fills it from the stream and
        ' entry.
        Dim res As New BitmapIconResource
        res.Read(stream, entry)
        Return res
    End Function

End Class

''' <summary>
''' One decoded pixel. Color is a palette index at palette depths, a packed B/G/R integer at 24
''' bits, and an ARGB integer at 32 bits. IsTransparent is the mask flag.
''' </summary>
Public Class ColorWithMask
    Private colorValue As Integer
    Private isTransparentValue As Boolean

    Public Property Color As Integer
        Get
            Return colorValue
        End Get
        Set(value As Integer)
            colorValue = value
        End Set
    End Property

    Public Property IsTransparent As Boolean
        Get
            Return isTransparentValue
        End Get
        Set(value As Boolean)
            isTransparentValue = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 1 or 0 so Write can multiply it straight into the packed mask bits.
    ''' </summary>
    Public ReadOnly Property Mask As Integer
        Get
            If isTransparentValue Then
                Return 1
            End If
            Return 0
        End Get
    End Property

End Class
