Imports System.IO
Imports System.Drawing

''' <summary>
''' アイコン リソースを表します。
''' </summary>
''' <remarks>
''' アイコン リソースは IDisposable を実装しています。そのため、利用後は必ず Dispose メソッドによってリソースを解放してください。
''' </remarks>
Public Interface IIconResource
    Inherits IDisposable

#Region "プロパティ"

    ''' <summary>
    ''' このアイコンリソースの画像を取得または設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>設定する値に Pixel Format は問いませんが、戻り値の Pixel Format は未定義です。</remarks>
    Property Image As Bitmap

    ''' <summary>
    ''' アイコンリソースのサイズを取得または設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Size As IconSize

    ''' <summary>
    ''' アイコンリソースの色数を取得または設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ColorCount As IconColorCount

    ''' <summary>
    ''' アイコンリソースのエントリを取得します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Entry As IconEntry

#End Region

#Region "入出力処理"

    ''' <summary>
    ''' アイコン リソースの内容をストリームに書き込みます。
    ''' </summary>
    ''' <param name="stream">書き込み先のストリーム</param>
    ''' <remarks></remarks>
    Sub Write(ByVal stream As Stream)

    ''' <summary>
    ''' 指定されたストリームから指定された Entry に定義された位置・サイズでアイコンリソースを読み込みます。
    ''' </summary>
    ''' <param name="stream">読み込み元のストリーム</param>
    ''' <param name="entry">読み込み位置・サイズを定義した IconEntry</param>
    ''' <remarks></remarks>
    Sub Read(ByVal stream As Stream, ByVal entry As IconEntry)

    ''' <summary>
    ''' 指定されたストリームから指定されたサイズでアイコンリソースを読み込みます。
    ''' </summary>
    ''' <param name="stream">読み込み元のストリーム</param>
    ''' <param name="size">読み込む byte 配列のサイズ</param>
    ''' <remarks></remarks>
    Sub Read(ByVal stream As Stream, ByVal size As Integer)

    ''' <summary>
    ''' 内部処理を更新します。
    ''' </summary>
    ''' <remarks></remarks>
    Sub Refresh()

#End Region

End Interface
