' Builds a multi-size Windows icon file from a bitmap. IconResourceBuilder is the public front:
' SetBitmapResource passes one source bitmap to each slot selected by the flags, and SaveToIcon
' writes the result to a file. IconResourceSet owns nine slots: four sizes in full colour, the
' same four sizes in 256 colours, and a 256-pixel PNG. Each slot setter resizes the source for its
' slot, reduces it to 256 colours where the slot needs that, and disposes the copy it replaces.
' Slots must be filled before SaveToIcon is called, and disposing the builder disposes every
' stored copy.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>
''' Windowsアイコンを作成するクラス
''' </summary>
''' <remarks>
''' 推奨仕様に則したWindowsアイコンを作成する
''' </remarks>
Public Class IconResourceBuilder
    Implements IDisposable

    ''' <summary>
    ''' Set after the first Dispose call, so later calls skip disposing the set again.
    ''' </summary>
    Private disposedValue As Boolean = False

    ''' <summary>作成ターゲットのアイコンソースセット</summary>
    Private targetResourceSet As New IconResourceSet

    ''' <summary>
    ''' 統一されたBitmapイメージをアイコンを操作する各アイコンの対応ビット深度、サイズに分割して切り取る
    ''' </summary>
    ''' <param name="srcBitmap">操作するBitmapイメージ。縦横等しく、正方形の画像である必要あり。</param>
    ''' <remarks>
    ''' このメソッドから呼び出した場合はアルファブレンドの透過色がすべて白に切り替わる。
    ''' 透過色の設定を維持したい場合は各プロパティに直接代入してください。
    ''' </remarks>
    Public Sub SetBitmapResource(ByVal srcBitmap As Bitmap, Optional ByVal opeFlags As OperationResources = OperationResources.All)

        ' Each flag is tested on its own with HasFlag, so slots whose flag is not found in
        ' opeFlags keep what they already hold and nothing is cleared. Passing Nothing as
        ' srcBitmap empties and disposes every selected slot, because the setters turn a Nothing
        ' source into an empty slot.
        With Me.targetResourceSet
            If opeFlags.HasFlag(OperationResources.Bitmap16Pixel) Then
                ' Each assignment runs that slot's setter, so the one source is resized separately
                ' for every selected size.
                .Bitmap16Pixel = srcBitmap
            End If
            If opeFlags.HasFlag(OperationResources.Bitmap24Pixel) Then
                .Bitmap24Pixel = srcBitmap
            End If
            If opeFlags.HasFlag(OperationResources.Bitmap32Pixel) Then
                .Bitmap32Pixel = srcBitmap
            End If
            If opeFlags.HasFlag(OperationResources.Bitmap48Pixel) Then
                .Bitmap48Pixel = srcBitmap
            End If
            If opeFlags.HasFlag(OperationResources.Png256Pixel) Then
                .Png256Pixel = srcBitmap
            End If

            ' The 256Color flags feed separate slots of the same four sizes; their setters also
            ' reduce the resized copy to a 256-colour image.
            If opeFlags.HasFlag(OperationResources.Bitmap16Pixel256Color) Then
                .Bitmap16Pixel256Color = srcBitmap
            End If
            If opeFlags.HasFlag(OperationResources.Bitmap24Pixel256Color) Then
                .Bitmap24Pixel256Color = srcBitmap
            End If
            If opeFlags.HasFlag(OperationResources.Bitmap32Pixel256Color) Then
                .Bitmap32Pixel256Color = srcBitmap
            End If
            If opeFlags.HasFlag(OperationResources.Bitmap48Pixel256Color) Then
                .Bitmap48Pixel256Color = srcBitmap
            End If
        End With

    End Sub

    ''' <summary>
    ''' FileMode.Create creates savePath or truncates an existing file before the set is checked. If
    ''' every slot is empty, the exception from IconResourceSet leaves a zero-length file behind.
    ''' Using closes the stream whether or not the write succeeds.
    ''' </summary>
    Public Sub SaveToIcon(ByVal savePath As String)
        Using fs As New FileStream(savePath, FileMode.Create, FileAccess.Write)
            Me.targetResourceSet.SaveToIcon(fs)
        End Using
    End Sub

#Region "IDisposable Support"

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposedValue Then
            If disposing Then
                If Me.targetResourceSet IsNot Nothing Then
                    Me.targetResourceSet.Dispose()
                End If
            End If

        End If
        ' Setting the flag outside the If makes repeated calls harmless; only the first call made
        ' with disposing True disposes the set.
        Me.disposedValue = True

    End Sub

    Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose

        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

#End Region

End Class

''' <summary>
''' Holds the nine sized copies that make up one icon and owns them: a copy is disposed when its
''' slot is replaced or when the set is disposed.
''' </summary>
Friend NotInheritable Class IconResourceSet
    Implements IDisposable

    ''' <summary>破棄されていればTrue</summary>
    Private disposed As Boolean = False

    ''' <summary>すべてのBitmapメンバリスト</summary>
    Private AllBitmapList As New List(Of Drawing.Bitmap)

    ''' <summary>
    ''' 保持している各リソースを破棄する
    ''' </summary>
    ''' <param name="disposing">明示的な構文の呼び出しならTrue</param>
    ''' <remarks></remarks>
    Private Overloads Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposed Then
            If disposing Then
                ' ##################ここから################
                Me.AllBitmapList.Clear()
                ' The list is rebuilt from the fields here, so it holds whatever the slots contain
                ' at disposal time, including bitmaps assigned after construction. Empty slots
                ' appear as Nothing and are skipped in the loop below.
                Me.AllBitmapList.AddRange({Me.bitmap16PixelValue, Me.bitmap16Pixel256ColorValue, Me.bitmap24PixelValue, Me.bitmap24Pixel256ColorValue, Me.bitmap32PixelValue, Me.bitmap32Pixel256ColorValue, Me.bitmap48PixelValue, Me.bitmap48Pixel256ColorValue, Me.pngPixel256Value})
                For Each item In Me.AllBitmapList
                    If item IsNot Nothing Then
                        item.Dispose()
                    End If
                Next

                ' ##################ここまで################
            End If
        End If
        ' 解放済み
        Me.disposed = True

    End Sub

    ''' <summary>
    ''' 破棄する
    ''' </summary>
    ''' <remarks>ファイナライザ コード</remarks>
    ''' <see cref="IDisposable.Dispose">IDisposable.Dispose</see>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose

        ' 終了しようとしている為、破棄を抑制
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

    Private bitmap16PixelValue As Bitmap = Nothing
    Private bitmap16Pixel256ColorValue As Bitmap = Nothing
    Private bitmap24PixelValue As Bitmap = Nothing
    Private bitmap24Pixel256ColorValue As Bitmap = Nothing
    Private bitmap32PixelValue As Bitmap = Nothing
    Private bitmap32Pixel256ColorValue As Bitmap = Nothing
    Private bitmap48PixelValue As Bitmap = Nothing
    Private bitmap48Pixel256ColorValue As Bitmap = Nothing

    ''' <summary>256x256 PNG画像</summary>
    Private pngPixel256Value As Bitmap = Nothing

    ''' <summary>24ビットカラー16x16画像</summary>
    Public Property Bitmap16Pixel() As Bitmap
        Get
            ' Returns the stored copy itself, not a new one. It stays owned by the set and is
            ' disposed when the slot is replaced or the set is disposed, so callers must not use
            ' it after either event.
            Return Me.bitmap16PixelValue
        End Get
        Set(value As Bitmap)
            ' CloneBitmapWithinSize is evaluated before ReplaceBitmap runs. Assigning the slot its
            ' own current value therefore produces the new copy first and disposes the old
            ' instance only afterwards.
            ReplaceBitmap(Me.bitmap16PixelValue, Me.CloneBitmapWithinSize(value, Net.Talnotra.Icon.IconSize.Square16Pixel))
        End Set
    End Property

    ''' <summary>256色16x16画像</summary>
    Public Property Bitmap16Pixel256Color() As Bitmap
        Get
            Return Me.bitmap16Pixel256ColorValue
        End Get
        Set(value As Bitmap)
            ' Passing True makes CloneBitmapWithinSize reduce the 16x16 copy to 256 colours. This
            ' is the only difference from the full-colour 16-pixel slot.
            ReplaceBitmap(Me.bitmap16Pixel256ColorValue, Me.CloneBitmapWithinSize(value, Net.Talnotra.Icon.IconSize.Square16Pixel, True))
        End Set
    End Property

    ''' <summary>24ビットカラー24x24画像</summary>
    Public Property Bitmap24Pixel() As Bitmap
        Get
            Return Me.bitmap24PixelValue
        End Get
        Set(value As Bitmap)
            ReplaceBitmap(Me.bitmap24PixelValue, Me.CloneBitmapWithinSize(value, Net.Talnotra.Icon.IconSize.Square24Pixel))
        End Set
    End Property

    ''' <summary>256色24x24画像</summary>
    Public Property Bitmap24Pixel256Color() As Bitmap
        Get
            Return Me.bitmap24Pixel256ColorValue
        End Get
        Set(value As Bitmap)
            ReplaceBitmap(Me.bitmap24Pixel256ColorValue, Me.CloneBitmapWithinSize(value, Net.Talnotra.Icon.IconSize.Square24Pixel, True))
        End Set
    End Property

    ''' <summary>24ビットカラー32x32画像</summary>
    Public Property Bitmap32Pixel() As Bitmap
        Get
            Return Me.bitmap32PixelValue
        End Get
        Set(value As Bitmap)
            ReplaceBitmap(Me.bitmap32PixelValue, Me.CloneBitmapWithinSize(value, Net.Talnotra.Icon.IconSize.Square32Pixel))

        End Set
    End Property

    ''' <summary>256色32x32画像</summary>
    Public Property Bitmap32Pixel256Color() As Bitmap
        Get
            Return Me.bitmap32Pixel256ColorValue
        End Get
        Set(value As Bitmap)
            ReplaceBitmap(Me.bitmap32Pixel256ColorValue, Me.CloneBitmapWithinSize(value, Net.Talnotra.Icon.IconSize.Square32Pixel, True))
        End Set
    End Property

    ''' <summary>24ビットカラー48x48画像</summary>
    Public Property Bitmap48Pixel() As Bitmap
        Get
            Return Me.bitmap48PixelValue
        End Get
        Set(value As Bitmap)
            ReplaceBitmap(Me.bitmap48PixelValue, Me.CloneBitmapWithinSize(value, Net.Talnotra.Icon.IconSize.Square48Pixel))
        End Set
    End Property

    ''' <summary>256色48x48画像</summary>
    Public Property Bitmap48Pixel256Color() As Bitmap
        Get
            Return Me.bitmap48Pixel256ColorValue
        End Get
        Set(value As Bitmap)
            ReplaceBitmap(Me.bitmap48Pixel256ColorValue, Me.CloneBitmapWithinSize(value, Net.Talnotra.Icon.IconSize.Square48Pixel, True))
        End Set
    End Property

    ''' <summary>256x256 PNG画像</summary>
    Public Property Png256Pixel() As Bitmap
        Get
            Return Me.pngPixel256Value
        End Get
        Set(value As Bitmap)
            ' Same trimming path as the bitmap slots, but with 256 as the target size. A
            ' 256x256 source is copied at its size.
            ReplaceBitmap(Me.pngPixel256Value, Me.CloneBitmapWithinSize(value, Net.Talnotra.Icon.IconSize.Square256Pixel))
        End Set
    End Property

    ''' <summary>
    ''' Puts newBitmap in the slot, then disposes the copy that the slot held before.
    ''' </summary>
    Private Shared Sub ReplaceBitmap(ByRef slot As Bitmap, ByVal newBitmap As Bitmap)
        Dim oldBitmap As Bitmap = slot
        slot = newBitmap
        ' Disposing after the swap means the slot never refers to a disposed bitmap, even briefly.
        If oldBitmap IsNot Nothing Then oldBitmap.Dispose()
    End Sub

    ''' <summary>
    ''' A Nothing source returns Nothing, which empties that slot so SaveToIcon leaves that
    ''' size out of the file.
    ''' </summary>
    Private Function CloneBitmapWithinSize(ByVal orgBitmap As Bitmap, ByVal size As Integer, Optional ByVal is256Color As Boolean = False) As Bitmap

        If orgBitmap Is Nothing Then
            Return Nothing
        End If

        Dim clonedBitmap As Bitmap
        ' Only an exact size-by-size source is copied at its size. Anything else, including a
        ' square of another size, goes through trimming. For example, a 32x32 source is copied
        ' for both 32-pixel slots and trimmed for the other seven.
        If orgBitmap.Width = size AndAlso orgBitmap.Height = size Then
            ' BitmapBits locks the copy as 32-bit ARGB, which libgdiplus refuses on an indexed
            ' bitmap, so any other format is redrawn as 32-bit ARGB. A 32-bit ARGB source is
            ' cloned, since redrawing it would round the colours of its semi-transparent pixels.
            If orgBitmap.PixelFormat = PixelFormat.Format32bppArgb Then
                clonedBitmap = DirectCast(orgBitmap.Clone, Bitmap)
            Else
                clonedBitmap = New Bitmap(orgBitmap)
            End If
        Else
            clonedBitmap = ImageUtil.CreateSquareBitmapByTrimming(size, orgBitmap)
        End If

        ' For the 256Color slots, the Using disposes the intermediate full-colour copy once
        ' ToColor256 has returned. Only the palette result is kept in the slot.
        If is256Color Then
            Using clonedBitmap
                Return ImageUtil.ToColor256(clonedBitmap)
            End Using
        Else
            Return clonedBitmap
        End If

    End Function

    ''' <summary>
    ''' At construction every slot is still Nothing, so the list starts with nine Nothing entries.
    ''' Dispose clears the list and refills it from the fields.
    ''' </summary>
    Public Sub New()

        AllBitmapList.Add(Bitmap16Pixel)
        AllBitmapList.Add(Bitmap16Pixel256Color)
        AllBitmapList.Add(Bitmap24Pixel)
        AllBitmapList.Add(Bitmap24Pixel256Color)
        AllBitmapList.Add(Bitmap32Pixel)
        AllBitmapList.Add(Bitmap32Pixel256Color)
        AllBitmapList.Add(Bitmap48Pixel)
        AllBitmapList.Add(Bitmap48Pixel256Color)
        AllBitmapList.Add(Me.Png256Pixel)

    End Sub

    ''' <summary>
    ''' Adds one resource for each filled slot in a fixed order: 16, 24, 32 and 48 pixels, each
    ''' full-colour entry followed by its 256-colour entry, then the 256-pixel PNG. The file
    ''' therefore holds between one and nine entries. For example, with only Bitmap16Pixel and
    ''' Png256Pixel filled, the file holds two entries: the 16-pixel bitmap followed by the PNG.
    ''' </summary>
    Public Sub SaveToIcon(ByVal stream As Stream)
        Dim iconFile As New Net.Talnotra.Icon.IconFile
        With Me

            If .Bitmap16Pixel IsNot Nothing Then
                Dim bitmapResource16px = New Net.Talnotra.Icon.BitmapIconResource(Net.Talnotra.Icon.IconSize.Square16Pixel)
                bitmapResource16px.Image = .Bitmap16Pixel
                iconFile.Resources.Add(bitmapResource16px)
            End If
            If .Bitmap16Pixel256Color IsNot Nothing Then
                Dim bitmap16x16x256cResource16px = New Net.Talnotra.Icon.BitmapIconResource(Net.Talnotra.Icon.IconSize.Square16Pixel)
                ' Only the 256-colour entries set ColorCount; the full-colour entries keep
                ' whatever value BitmapIconResource starts with.
                bitmap16x16x256cResource16px.ColorCount = Net.Talnotra.Icon.IconColorCount.Palette256Colors
                bitmap16x16x256cResource16px.Image = .Bitmap16Pixel256Color
                iconFile.Resources.Add(bitmap16x16x256cResource16px)
            End If
            If .Bitmap24Pixel IsNot Nothing Then
                Dim bitmapResource24px = New Net.Talnotra.Icon.BitmapIconResource(Net.Talnotra.Icon.IconSize.Square24Pixel)
                bitmapResource24px.Image = .Bitmap24Pixel
                iconFile.Resources.Add(bitmapResource24px)
            End If
            If .Bitmap24Pixel256Color IsNot Nothing Then
                Dim bitmap24x24x256cResource24px = New Net.Talnotra.Icon.BitmapIconResource(Net.Talnotra.Icon.IconSize.Square24Pixel)
                bitmap24x24x256cResource24px.ColorCount = Net.Talnotra.Icon.IconColorCount.Palette256Colors
                bitmap24x24x256cResource24px.Image = .Bitmap24Pixel256Color
                iconFile.Resources.Add(bitmap24x24x256cResource24px)
            End If
            If .Bitmap32Pixel IsNot Nothing Then
                Dim bitmapResource32px = New Net.Talnotra.Icon.BitmapIconResource(Net.Talnotra.Icon.IconSize.Square32Pixel)
                bitmapResource32px.Image = .Bitmap32Pixel
                iconFile.Resources.Add(bitmapResource32px)
            End If
            If .Bitmap32Pixel256Color IsNot Nothing Then
                Dim bitmap32x32x256cResource32px = New Net.Talnotra.Icon.BitmapIconResource(Net.Talnotra.Icon.IconSize.Square32Pixel)
                bitmap32x32x256cResource32px.ColorCount = Net.Talnotra.Icon.IconColorCount.Palette256Colors
                bitmap32x32x256cResource32px.Image = .Bitmap32Pixel256Color
                iconFile.Resources.Add(bitmap32x32x256cResource32px)
            End If
            If .Bitmap48Pixel IsNot Nothing Then
                Dim bitmapResource48px = New Net.Talnotra.Icon.BitmapIconResource(Net.Talnotra.Icon.IconSize.Square48Pixel)
                bitmapResource48px.Image = .Bitmap48Pixel
                iconFile.Resources.Add(bitmapResource48px)
            End If
            If .Bitmap48Pixel256Color IsNot Nothing Then
                Dim bitmap48x48x256cResource48px = New Net.Talnotra.Icon.BitmapIconResource(Net.Talnotra.Icon.IconSize.Square48Pixel)
                bitmap48x48x256cResource48px.ColorCount = Net.Talnotra.Icon.IconColorCount.Palette256Colors
                bitmap48x48x256cResource48px.Image = .Bitmap48Pixel256Color
                iconFile.Resources.Add(bitmap48x48x256cResource48px)
            End If
            If .Png256Pixel IsNot Nothing Then
                ' The 256-pixel entry is the only one built as a PngIconResource; the other eight
                ' are BitmapIconResource.
                Dim png256x256res As New Net.Talnotra.Icon.PngIconResource(Net.Talnotra.Icon.IconSize.Square256Pixel)
                png256x256res.Image = .Png256Pixel
                iconFile.Resources.Add(png256x256res)
            End If

        End With
        ' This check runs after every slot has been examined, so an empty set throws before
        ' anything is written to the stream.
        If iconFile.Resources.Count = 0 Then
            Throw New Exception("GdiBitmapSetの各プロパティがすべてNothingです。")
        End If
        iconFile.Save(stream)

    End Sub

End Class
