''' <summary>
''' アイコンの色数を表します。
''' </summary>
Public Enum IconColorCount
    ''' <summary>
    ''' PngIconResource.CreateEntry maps None to bit depth 0 and color count 0.
    ''' </summary>
    None = 0
    Palette2Colors = 1
    Palette16Colors = 2
    Palette256Colors = 3
    FullColor = 4
    FullColorWithAlphaChannel = 5
End Enum
