' PlusIconBuildタスクの対象リソース
<Flags()> _
Public Enum OperationResources
    ''' <summary>
    ''' The members are single bits, so they can be combined with Or and tested with And.
    ''' </summary>
    None = 0
    ''' <summary>
    ''' The four full-color sizes take the low bits, and the 256-color variants take the matching
    ''' higher bits.
    ''' </summary>
    Bitmap16Pixel = 1
    Bitmap24Pixel = 2
    Bitmap32Pixel = 4
    Bitmap48Pixel = 8
    ''' <summary>
    ''' The only PNG target, and it has no 256-color counterpart.
    ''' </summary>
    Png256Pixel = 16
    Bitmap16Pixel256Color = 32
    Bitmap24Pixel256Color = 64
    Bitmap32Pixel256Color = 128
    Bitmap48Pixel256Color = 256
    ''' <summary>
    ''' Both unions are plain Or combinations of the bits above.
    ''' </summary>
    UnionFullColors = OperationResources.Bitmap16Pixel Or OperationResources.Bitmap24Pixel Or OperationResources.Bitmap32Pixel Or OperationResources.Bitmap48Pixel Or OperationResources.Png256Pixel
    Union256Colors = OperationResources.Bitmap16Pixel256Color Or OperationResources.Bitmap24Pixel256Color Or OperationResources.Bitmap32Pixel256Color Or OperationResources.Bitmap48Pixel256Color
    ''' <summary>
    ''' Every target bit is set, 511 in total.
    ''' </summary>
    All = OperationResources.UnionFullColors Or OperationResources.Union256Colors
End Enum
