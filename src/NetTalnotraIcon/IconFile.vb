' Reads and writes whole icon files: a six-byte ICONDIR header, one sixteen-byte ICONDIRENTRY per
' resource, then each resource's image data at the offset its entry names. Save lays out offsets
' from each resource's Entry.ByteSize before writing any image, so every Entry must be current for
' the image it describes. FromStream reads all entries first and then seeks to each image in turn.
' ReadStructure and WriteStructure move the packed NativeMethod structures to and from raw bytes
' through unmanaged memory and are shared with IconEntry.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Net.Talnotra.Icon.IconFile.NativeMethod

''' <summary>
'''  アイコンファイルを表します。
''' </summary>
''' <remarks></remarks>
Partial Public Class IconFile

    ''' <summary>
    ''' 初期化処理を行います。
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        ' The list starts empty, so a new file saves as a header with a count of zero.
        Me.resourcesValue = New List(Of IIconResource)()
    End Sub

#Region "プロパティ"

    ''' <summary>
    ''' Returns the live list, so callers add and remove resources directly; Save and FromStream
    ''' both go through it.
    ''' </summary>
    Public ReadOnly Property Resources As IList(Of IIconResource)
        Get
            Return Me.resourcesValue
        End Get
    End Property
    Private resourcesValue As List(Of IIconResource)

    ''' <summary>
    ''' 名前を取得または設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Name As String

    ''' <summary>
    ''' 説明文を取得または設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Explanation As String

#End Region

#Region "入出力処理"

    ''' <summary>
    ''' 内容をストリームに書き込みます。
    ''' </summary>
    ''' <param name="stream">書き込み先のストリーム</param>
    ''' <remarks></remarks>
    Public Sub Save(ByVal stream As Stream)
        Dim directory As New ICONDIR()
        directory.idReserved = 0
        directory.idType = 1
        ' CShort throws an overflow exception past 32767 resources.
        directory.idCount = CShort(Me.Resources.Count)
        WriteStructure(stream, directory)

        ' The first image byte follows the header and the whole directory: with two resources, 6 +
        ' 16 × 2 = 38.
        Dim offset As Integer = Len(directory) + Len(New ICONDIRENTRY()) * Me.Resources.Count

        ' Each resource's start is recorded before Entry.Write advances the ByRef offset by its
        ' ByteSize, e.g. 38, then 38 + 1000 = 1038; adding the same resource object twice makes
        ' Add throw.
        Dim offsets As New Dictionary(Of IIconResource, Integer)
        For Each iconResource As IIconResource In Me.Resources
            offsets.Add(iconResource, offset)
            iconResource.Entry.Write(stream, offset)
        Next
        stream.Flush()

        'アイコンリソースの書き込み
        For Each iconResource As IIconResource In Me.Resources
            ' Seeking needs a seekable stream, and each image lands exactly where its directory
            ' entry points, so the bytes Write emits must equal the ByteSize used above or images
            ' overlap or leave gaps.
            stream.Seek(offsets(iconResource), SeekOrigin.Begin)
            iconResource.Write(stream)
        Next
    End Sub

    ''' <summary>
    ''' ストリームからアイコン ファイルを生成します。
    ''' </summary>
    ''' <param name="stream">読み込み元のストリーム</param>
    ''' <returns>生成されたアイコン ファイル</returns>
    ''' <remarks></remarks>
    Public Shared Function FromStream(ByVal stream As Stream) As IconFile
        Dim result As New IconFile()
        Dim directory As New ICONDIR()
        ' The header is read from the current position, but images are later located by absolute
        ' offsets from the stream's start.
        ReadStructure(stream, directory)
        Dim iconEntries As New List(Of IconEntry)()
        ' All entries are read back to back before any image, because the seeks below move the
        ' position away from the directory; a count of zero or less reads none.
        For i As Integer = 0 To directory.idCount - 1
            Dim newEntry As IconEntry = IconEntry.FromStream(stream)
            iconEntries.Add(newEntry)
        Next

        For Each entry As IconEntry In iconEntries
            Dim iconResource As IIconResource = Nothing
            Try
                ' Any exception from the bitmap reader, not only NotBitmapIconResourceException,
                ' falls through to the PNG attempt.
                iconResource = BitmapIconResource.FromStream(stream, entry)
            Catch ex As NotBitmapIconResourceException
                'BitmapIconResource として正常に読み込めなかった
                iconResource = Nothing
            Catch
                iconResource = Nothing
            End Try
            If iconResource Is Nothing Then
                Try
                    iconResource = PngIconResource.FromStream(stream, entry)
                Catch
                    iconResource = Nothing
                End Try
            End If
            ' A resource neither reader accepts is dropped without error, so Resources can hold
            ' fewer items than idCount.
            If iconResource IsNot Nothing Then
                result.Resources.Add(iconResource)
            End If
        Next
        Return result
    End Function

#End Region

#Region "構造体の読み書き"

    ''' <summary>
    ''' ストリームから構造体を読み込みます。
    ''' </summary>
    ''' <param name="stream">読み込み元のストリーム</param>
    ''' <param name="destinationStructure">読み込み先の構造体</param>
    ''' <remarks></remarks>
    Public Shared Sub ReadStructure(ByVal stream As Stream, ByRef destinationStructure As Object)
        If stream Is Nothing Then
            Throw New ArgumentNullException("stream")
        End If
        If destinationStructure Is Nothing Then
            Throw New ArgumentNullException("destinationStructure")
        End If

        Dim ptr As IntPtr = IntPtr.Zero
        Try
            ' The size comes from the boxed value's runtime type; the packed header and entry
            ' structures give 6 and 16 bytes.
            Dim size As Integer = Marshal.SizeOf(destinationStructure)
            Dim buff() As Byte = New Byte(size) {}
            stream.Read(buff, 0, size)
            ptr = Marshal.AllocHGlobal(size)
            Marshal.Copy(buff, 0, ptr, size)
            ' Replaces the caller's value with a new structure built from the bytes; the ByRef
            ' parameter carries it back to the caller's variable.
            destinationStructure = Marshal.PtrToStructure(ptr, destinationStructure.GetType())
        Finally
            Try
                ' Runs even when an earlier step throws; if allocation never happened ptr still
                ' holds IntPtr.Zero.
                Marshal.FreeHGlobal(ptr)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' 構造体をストリームに書き込みます。
    ''' </summary>
    ''' <param name="stream">書き込み先のストリーム</param>
    ''' <param name="sourceStructure">書き込む構造体</param>
    ''' <remarks></remarks>
    Public Shared Sub WriteStructure(ByVal stream As Stream, ByVal sourceStructure As Object)
        If stream Is Nothing Then
            Throw New ArgumentNullException("stream")
        End If

        Dim ptr As IntPtr = IntPtr.Zero
        Try
            Dim buff() As Byte
            Dim size As Integer = Marshal.SizeOf(sourceStructure)
            buff = New Byte(size) {}
            ptr = Marshal.AllocHGlobal(size)
            ' Copies the fields into unmanaged memory in the packed layout, so the bytes written
            ' follow the declared field order.
            Marshal.StructureToPtr(sourceStructure, ptr, True)
            Marshal.Copy(ptr, buff, 0, size)
            stream.Write(buff, 0, size)
        Finally
            Try
                Marshal.FreeHGlobal(ptr)
            Catch
            End Try
        End Try
    End Sub

#End Region

End Class
