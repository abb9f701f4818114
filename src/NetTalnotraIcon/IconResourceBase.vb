' Holds the state every icon resource shares (an image, its square size, a color count and the
' directory entry describing it) and leaves encoding to subclasses through Write, Read(stream,
' size) and Refresh. Setting Image or Size calls Refresh so a subclass can rebuild Entry, which
' IconFile.Save relies on for offsets. Read(stream, entry) positions the stream from the entry,
' delegates decoding, then derives Size from the decoded image, so subclasses must have set
' imageValue by then. Dispose releases the image.
Imports System.IO
Imports System.Drawing

''' <summary>
''' アイコンリソースの基本機能を実装します。
''' </summary>
''' <remarks></remarks>
Public MustInherit Class IconResourceBase
    Implements IIconResource

#Region "基本処理"

    ''' <summary>
    ''' Only the Image bitmap is released, and only on the Dispose path; a second call does nothing
    ''' because of the disposed flag.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing AndAlso Me.Image IsNot Nothing Then
                Me.Image.Dispose()
            End If
        End If
        Me.disposed = True
    End Sub

    ''' <summary>
    ''' オブジェクトが占有しているすべてのリソースを解放します。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IIconResource.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposed As Boolean

#End Region

#Region "プロパティ"

    ''' <summary>
    ''' 最大色数を取得または設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ColorCount As IconColorCount Implements IIconResource.ColorCount
        Get
            Return Me.colorCountValue
        End Get
        Set(ByVal value As IconColorCount)
            Me.colorCountValue = value
        End Set
    End Property
    Protected colorCountValue As IconColorCount = IconColorCount.None

    Public Property Image As Bitmap Implements IIconResource.Image
        Get
            Return Me.imageValue
        End Get
        Set(ByVal value As Bitmap)
            If (value Is Nothing) Then
                Throw New ArgumentNullException("Value")
            End If
            ' Assigning the value already held skips the size recalculation and Refresh.
            If Not (value.Equals(Me.imageValue)) Then
                Me.imageValue = value
                ' A non-square or unlisted size such as 20×20 or 64×32 yields IconSize.None, while
                ' the image itself is kept unchanged.
                Me.sizeValue = IconFile.ConvertSizeToIconSize(Me.imageValue.Size)
                Me.Refresh()
            End If
        End Set
    End Property
    Protected imageValue As Bitmap

    Public Property Size As IconSize Implements IIconResource.Size
        Get
            Return Me.sizeValue
        End Get
        Set(ByVal value As IconSize)
            If value <> Me.sizeValue Then
                Me.sizeValue = value
                If Me.Image IsNot Nothing Then
                    ' Redraws the current image scaled onto a new bitmap, e.g. 48×48 down to
                    ' 16×16; for IconSize.None CreateBitmap returns Nothing, so the old image
                    ' stays while Size reads None.
                    Dim d As Bitmap = CreateBitmap(Me.sizeValue)
                    If d IsNot Nothing Then
                        If Me.imageValue IsNot Nothing Then
                            Using dg As Graphics = Graphics.FromImage(d)
                                dg.DrawImage(Me.imageValue, New Rectangle(0, 0, d.Width, d.Height), New Rectangle(0, 0, Me.imageValue.Width, Me.imageValue.Height), GraphicsUnit.Pixel)
                            End Using
                        End If
                        Me.imageValue = d
                    End If
                    ' Refresh runs whenever an image exists and the size changed, even if no new
                    ' bitmap was made.
                    Me.Refresh()
                End If
            End If
        End Set
    End Property
    Protected sizeValue As IconSize = IconSize.None

    ''' <summary>
    ''' Stays Nothing until Refresh or Read(stream, entry) assigns it.
    ''' </summary>
    Public ReadOnly Property Entry As IconEntry Implements IIconResource.Entry
        Get
            Return Me.entryValue
        End Get
    End Property
    Protected entryValue As IconEntry

#End Region


#Region "抽象入出力メソッド"

    ''' <summary>
    ''' アイコン リソースデータをデータのサイズと共にストリームに書き込みます。
    ''' </summary>
    ''' <param name="stream">書き込み先のストリーム</param>
    ''' <remarks></remarks>
    Public MustOverride Sub Write(ByVal stream As Stream) Implements IIconResource.Write

    ''' <summary>
    '''  指定されたストリームから指定されたサイズでアイコンリソースを読み込みます。
    ''' </summary>
    ''' <param name="stream">読み込み元のストリーム</param>
    ''' <param name="size">読み込む byte 配列のサイズ</param>
    ''' <remarks></remarks>
    Public MustOverride Sub Read(ByVal stream As Stream, ByVal size As Integer) Implements IIconResource.Read

    Public MustOverride Sub Refresh() Implements IIconResource.Refresh

#End Region

#Region "入出力メソッド"

    ''' <summary>
    ''' 指定されたストリームから指定された Entry に定義された位置・サイズでアイコンリソースを読み込みます。
    ''' </summary>
    ''' <param name="stream">読み込み元のストリーム</param>
    ''' <param name="entry">読み込み位置・サイズを定義した IconEntry</param>
    ''' <remarks></remarks>
    Public Overridable Sub Read(ByVal stream As Stream, ByVal entry As IconEntry) Implements IIconResource.Read
        If (stream Is Nothing) Then
            Throw New ArgumentNullException("stream")
        End If
        If (entry Is Nothing) Then
            Throw New ArgumentNullException("entry")
        End If

        Me.entryValue = entry

        ' Offset counts from the start of the stream, matching how IconFile.Save lays out images.
        stream.Seek(entry.Offset, SeekOrigin.Begin)
        Me.Read(stream, entry.ByteSize)

        ' Refresh is not called here, so Entry keeps the values read from the file while Size is
        ' recomputed from the decoded image.
        Me.sizeValue = IconFile.ConvertSizeToIconSize(Me.imageValue.Size)
    End Sub

#End Region

#Region "初期化処理"

    Protected Friend Sub New()

    End Sub

#End Region

#Region "補助メソッド"

    ''' <summary>
    ''' Returns Nothing for IconSize.None or any value without a defined square size, so callers
    ''' must check.
    ''' </summary>
    Protected Shared Function CreateBitmap(ByVal size As IconSize) As Bitmap
        Dim definedSize As Size? = IconFile.ConvertIconSizeToSize(size)
        If definedSize.HasValue Then
            Return New Bitmap(definedSize.Value.Width, definedSize.Value.Height)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' 指定の横幅の場合に必要なバイト数を求めます。
    ''' </summary>
    ''' <param name="width">横幅</param>
    ''' <param name="bitCount">横 1 ピクセルあたりに使用するビット数</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shared Function CalculateBitmapFormatByteWidth(ByVal width As Integer, ByVal bitCount As Integer) As Integer
        If bitCount > 32 Then
            Throw New ArgumentOutOfRangeException("bitCount")
        End If

        ' Multiplication comes before the integer division: width 10 at 24 bits gives 30 bytes
        ' before padding.
        Dim bytes As Integer = width * bitCount \ 8
        Select Case bitCount
            ' Partial bytes are rounded up for 1- and 4-bit rows: width 5 at 1 bit gives 0 + 1 =
            ' 1, and width 3 at 4 bits gives 1 + 1 = 2.
            Case 1
                If width Mod 8 <> 0 Then
                    bytes += 1
                End If
            Case 4
                If width Mod 2 <> 0 Then
                    bytes += 1
                End If
        End Select
        If bytes Mod 4 <> 0 Then
            ' Pads each row to a multiple of four bytes: 30 becomes Int(8.5) × 4 = 32, and 1
            ' becomes 4.
            bytes = CInt(Int(bytes / 4 + 1) * 4)
        End If

        Return bytes
    End Function

#End Region

End Class
