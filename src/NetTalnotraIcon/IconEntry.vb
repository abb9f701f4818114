Imports Net.Talnotra.Icon.IconFile.NativeMethod
Imports System.IO
Imports System.Drawing

''' <summary>
''' アイコンファイルに含まれるアイコン リソースのエントリ情報を表します。
''' </summary>
''' <remarks></remarks>
Public Class IconEntry

    ''' <summary>
    ''' このエントリが表すアイコンリソースの画像のサイズを取得または設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PixelSize As Size

    ''' <summary>
    ''' アイコンリソースのバイトサイズを取得または設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ByteSize As Integer

    ''' <summary>
    ''' アイコンが使用するパレットの色数を取得または設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ColorCount As Integer

    ''' <summary>
    ''' 1 ピクセルが使用するメモリのビット数を取得または設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ColorDepthBitCount As Integer

    ''' <summary>
    ''' アイコンファイルの先頭から、アイコン リソースまでのオフセットを取得または設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Offset As Integer
        Get
            Return Me.offsetValue
        End Get
        Set(ByVal value As Integer)
            Me.offsetValue = value
        End Set
    End Property
    Private offsetValue As Integer

    ''' <summary>
    ''' Writes this entry's ICONDIRENTRY at the current stream position. On entry, offset is where
    ''' this entry's image data starts. On return it has been advanced by ByteSize, so the same
    ''' variable can be passed for the next entry.
    ''' </summary>
    Public Sub Write(ByVal stream As Stream, ByRef offset As Integer)
        If (stream Is Nothing) Then
            Throw New ArgumentNullException("stream")
        End If
        If (0 > offset) Then
            Throw New ArgumentOutOfRangeException("offset", "0 以上の値を指定してください。")
        End If
        ' Offset is updated to the value being written, so it matches the header in the stream.
        Me.offsetValue = offset

        With Me
            Dim dirEntry As New ICONDIRENTRY()
            ' Sizes outside 0 to 255 are stored as 0, so a 256-pixel image is written with 0 in
            ' these byte fields.
            dirEntry.bWidth = IconFile.RoundInRangeOfByte(.PixelSize.Width)
            dirEntry.bHeight = IconFile.RoundInRangeOfByte(.PixelSize.Height)
            dirEntry.bColorCount = IconFile.RoundInRangeOfByte(.ColorCount)
            dirEntry.wBitCount = CShort(.ColorDepthBitCount)
            dirEntry.dwBytesInRes = .ByteSize
            dirEntry.bReserved = 0
            dirEntry.wPlanes = 1
            dirEntry.dwImageOffset = offset
            ' This must follow the dwImageOffset assignment, because the entry records where its
            ' data starts and the caller receives where it ends.
            offset += dirEntry.dwBytesInRes
            IconFile.WriteStructure(stream, dirEntry)
        End With
        stream.Flush()
    End Sub

    ''' <summary>
    ''' Reads one ICONDIRENTRY at the current stream position and returns the entry it describes.
    ''' </summary>
    Public Shared Function FromStream(ByVal stream As Stream) As IconEntry
        If (stream Is Nothing) Then
            Throw New ArgumentNullException("stream")
        End If

        Dim dirEntry As New ICONDIRENTRY()
        IconFile.ReadStructure(stream, dirEntry)
        Dim result As New IconEntry()
        With result
            ' A width or height byte of 0 stands for 256, the way Write stores a 256-pixel image.
            .PixelSize = New Size(If(dirEntry.bWidth = 0, 256, CInt(dirEntry.bWidth)), If(dirEntry.bHeight = 0, 256, CInt(dirEntry.bHeight)))
            .ColorCount = dirEntry.bColorCount
            .ColorDepthBitCount = dirEntry.wBitCount
            .ByteSize = dirEntry.dwBytesInRes
            .Offset = dirEntry.dwImageOffset
        End With
        Return result
    End Function

End Class
