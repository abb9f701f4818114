Imports System.Drawing

Partial Public Class IconFile

#Region "変換関数"

    ''' <summary>
    ''' 0 ～ 255 の範囲外の Integer を 0 に丸めます。
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks>アイコンのサイズの値をバイト数に収まるように丸めるのに使用できます。</remarks>
    Public Shared Function RoundInRangeOfByte(ByVal value As Integer) As Byte
        ' Every value outside the byte range, including 256, becomes 0 instead of wrapping or
        ' throwing.
        If value < 0 OrElse value > 255 Then
            Return 0
        End If
        Return CByte(value)
    End Function

    ''' <summary>
    ''' IconSize を Size に変換します。
    ''' </summary>
    ''' <param name="value">変換する IconSize</param>
    ''' <returns>具体的な IconSize 値なら対応する値の Size、具体的な値ではない場合は null</returns>
    ''' <remarks>古いバージョンの Icon クラスとの互換性維持の目的で存在します。</remarks>
    Public Shared Function ConvertIconSizeToSize(ByVal value As IconSize) As Size?
        Select Case value
            Case IconSize.Square16Pixel, IconSize.Square24Pixel, IconSize.Square32Pixel, IconSize.Square48Pixel, IconSize.Square256Pixel
                ' IconSize values equal the side length in pixels, so the enum value is used
                ' directly. For example, Square48Pixel gives 48 x 48.
                Return New Size(CInt(value), CInt(value))
        End Select
        ' None and any undefined IconSize value give no value.
        Return Nothing
    End Function

    ''' <summary>
    ''' Size を IconSize に変換します。
    ''' </summary>
    ''' <param name="value">変換する Size</param>
    ''' <returns>対応する IconSize 値、指定されたサイズの IconSize 値が存在しない場合は IconSize.None</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertSizeToIconSize(ByVal value As Size) As IconSize
        ' Only square sizes with a matching IconSize convert. For example, 32 x 16 or 20 x 20
        ' gives None.
        If value.Width = value.Height Then
            Select Case value.Width
                Case IconSize.Square16Pixel, IconSize.Square24Pixel, IconSize.Square32Pixel, IconSize.Square48Pixel, IconSize.Square256Pixel
                    Return CType(value.Height, IconSize)
            End Select
        End If
        Return IconSize.None
    End Function

    Public Shared Function Convert24BitColorIntegerToColor(ByVal color As Integer) As Color
        ' The low byte is red, the next is green and the third is blue. Alpha is always 255. For
        ' example, &H0000FF gives opaque red.
        Return Drawing.Color.FromArgb(255, color And &HFF, (color >> 8) And &HFF, (color >> 16) And &HFF)
    End Function

#End Region

End Class
