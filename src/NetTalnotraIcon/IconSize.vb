''' <summary>
''' アイコンの大きさを表します。
''' </summary>
''' <remarks>値は画像の一辺のピクセル数を表します。</remarks>
Public Enum IconSize
    ''' <summary>
    ''' ConvertSizeToIconSize returns None for non-square or unlisted sizes.
    ''' </summary>
    None = 0
    Square16Pixel = 16
    Square24Pixel = 24
    Square32Pixel = 32
    Square48Pixel = 48
    Square256Pixel = 256
End Enum
