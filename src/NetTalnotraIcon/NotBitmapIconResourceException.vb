''' <summary>
''' Bitmap 形式ではないアイコンリソースが読み込まれた場合に発生するエラー
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class NotBitmapIconResourceException
    Inherits Exception

    ''' <summary>
    ''' IconFile.FromStream catches this type when a bitmap read fails and then tries the same
    ''' resource as PNG.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
    ''' <summary>
    ''' This is the serialization constructor that the Serializable pattern uses to rebuild the
    ''' exception from stored data.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
