' Stores an icon image as embedded PNG data. Reading copies the entry's byte range into memory and
' decodes it to a Bitmap; writing re-encodes the current Image as PNG. CreateEntry, run through
' Refresh whenever the base Image or Size changes, encodes the image once just to measure
' ByteSize, and IconFile.Save depends on that count equalling what Write later emits. New
' resources start at full color with alpha, so their entries claim 32 bits per pixel unless
' ColorCount is changed.
Imports System.IO
Imports System.Drawing

Public NotInheritable Class PngIconResource
    Inherits IconResourceBase

#Region "基本処理"

    'アイコン リソース データをストリームから読み込む
    Public Overrides Sub Read(ByVal stream As System.IO.Stream, ByVal size As Integer)
        If (stream Is Nothing) Then
            Throw New ArgumentNullException("stream")
        End If
        ' A zero or negative size is rejected, so an entry with ByteSize 0 cannot be read as PNG.
        If (0 >= size) Then
            Throw New ArgumentOutOfRangeException("size", "0より大きい値を指定してください。")
        End If

        '使用する MemoryStream
        Using ms = New MemoryStream()
            '一度書き出してから Bitmap に読み込む
            Dim buff() As Byte = New Byte(Math.Min(size, 81920) - 1) {}
            ' The buffer holds at most 81920 bytes, so a 200000-byte resource is copied in three
            ' reads; a stream that ends early stops the loop with fewer bytes.
            Dim remaining As Integer = size
            Do While remaining > 0
                Dim count As Integer = stream.Read(buff, 0, Math.Min(remaining, buff.Length))
                If count <= 0 Then
                    Exit Do
                End If
                ms.Write(buff, 0, count)
                remaining -= count
            Loop
            ' A decode failure throws, and IconFile.FromStream treats that as an unreadable
            ' resource. The bitmap reads from its stream for as long as it lives, so it gets a
            ' copy of its own that is not disposed here.
            imageValue = CType(Bitmap.FromStream(New MemoryStream(ms.ToArray())), Bitmap)
        End Using
    End Sub

    'アイコン リソース データをストリームに書き込む
    Public Overrides Sub Write(ByVal stream As Stream)
        If (stream Is Nothing) Then
            Throw New ArgumentNullException("stream")
        End If

        '使用する MemoryStream
        Using ms = New MemoryStream()
            'MemoryStream に png 形式で書き込む
            Me.Image.Save(ms, Imaging.ImageFormat.Png)
            '読み込む byte 配列を取得
            Dim buff() As Byte = ms.GetBuffer()
            '書き込む
            stream.Write(buff, 0, CInt(ms.Length))
            ' Only ms.Length bytes were written above because GetBuffer can return an array longer
            ' than the data.
            stream.Flush()
        End Using
    End Sub

    Public Overrides Sub Refresh()
        ' Rebuilds the entry from the current image; CreateEntry throws if Image is still Nothing.
        Me.entryValue = CreateEntry()
    End Sub

#End Region

#Region "初期化処理"

    ''' <summary>
    ''' Used by FromStream, which fills the image through Read before anything needs Entry.
    ''' </summary>
    Private Sub New()
        MyBase.ColorCount = IconColorCount.FullColorWithAlphaChannel
    End Sub

    Public Sub New(ByVal size As IconSize)
        MyBase.ColorCount = IconColorCount.FullColorWithAlphaChannel
        Dim newImage As Bitmap = CreateBitmap(size)
        If newImage Is Nothing Then
            Throw New ArgumentOutOfRangeException("size", "このコンストラクタでは、明示的なサイズが定義された IconSize を指定しなければインスタンスを初期化できません。")
        End If
        ' Setting the base Image derives Size and calls Refresh, so the new resource already has
        ' an Entry.
        MyBase.Image = newImage
    End Sub

#End Region

#Region "IconEntry 設定"

    Private Function CreateEntry() As IconEntry
        If Me.Image Is Nothing Then
            Throw New InvalidOperationException("Image プロパティが割り当てられる前に CreateEntry メソッドを実行することは出来ません。")
        End If

        Dim ie As New IconEntry()

        With ie
            'サイズ
            Dim definedSize As Size? = IconFile.ConvertIconSizeToSize(Me.Size)
            ' A defined Size wins; otherwise the actual image dimensions are used, as for a 64×64
            ' image whose Size is None.
            If definedSize.HasValue Then
                .PixelSize = definedSize.Value
            Else
                .PixelSize = Me.Image.Size
            End If

            'カラー数
            Select Case MyBase.ColorCount
                Case IconColorCount.Palette2Colors
                    .ColorDepthBitCount = 1
                    .ColorCount = 2
                Case IconColorCount.Palette16Colors
                    .ColorDepthBitCount = 4
                    .ColorCount = 16
                Case IconColorCount.Palette256Colors
                    .ColorDepthBitCount = 8
                    ' 256 does not fit in a byte and is stored as 0 by IconEntry.Write.
                    .ColorCount = 256
                Case IconColorCount.FullColor
                    .ColorDepthBitCount = 24
                    .ColorCount = 0
                Case IconColorCount.FullColorWithAlphaChannel
                    .ColorDepthBitCount = 32
                    .ColorCount = 0
                Case Else
                    .ColorDepthBitCount = 0
                    .ColorCount = 0
            End Select

            ' Encodes the image only to count its bytes, so each Refresh costs a full PNG save.
            Using ms As New MemoryStream()
                'MemoryStream に png 形式で書き込む
                Me.Image.Save(ms, Imaging.ImageFormat.Png)
                .ByteSize = CInt(ms.Length)
            End Using
        End With

        Return ie
    End Function

#End Region

#Region "静的インスタンス生成メソッド"

    ''' <summary>
    ''' 指定されたストリームから PngIconResource を生成します。
    ''' </summary>
    ''' <param name="stream">読み込み元のストリーム</param>
    ''' <param name="entry">読み込み位置・サイズを定義した IconEntry</param>
    ''' <returns>読み込まれた PngIconResource</returns>
    ''' <remarks></remarks>
    Public Shared Function FromStream(ByVal stream As Stream, ByVal entry As IconEntry) As PngIconResource
        Dim iconResource As New PngIconResource()
        ' The base Read seeks to entry.Offset and decodes entry.ByteSize bytes; a failure
        ' propagates to IconFile.FromStream.
        iconResource.Read(stream, entry)
        Return iconResource
    End Function

#End Region

End Class
