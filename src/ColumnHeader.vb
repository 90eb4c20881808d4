''' <summary>
''' One column of a grid table as TableBuilder defines it and GraphicalGridControl draws it. Being
''' in this project it hides Windows Forms' ColumnHeader inside it.
''' </summary>
Public Class ColumnHeader
    ''' <summary>
    ''' What the column shows. Memo columns (hidden keys such as ID) are never drawn, nor any column
    ''' after the first of them.
    ''' </summary>
    Public Enum aq
        Text
        Check
        Image
        Graph
        Memo
    End Enum

    Public gaj As String            '項目名
    Public gak As Integer           '列番号（1から）
    Public gal As Integer           '幅
    Public gaf As aq                '種類
    Public gag As StringAlignment   '画像の位置
    Public gah As StringAlignment   '文字の位置
    Public gam As Integer           'ゲージの最小値
    Public gan As Integer           '画像のコマ数、ゲージの最大値
    Private picture As Bitmap

    Public Sub New(ByVal caption As String, ByVal number As Integer, ByVal width As Integer, ByVal kind As aq, ByVal textAlign As StringAlignment, Optional ByVal image As Bitmap = Nothing, Optional ByVal imageAlign As StringAlignment = StringAlignment.Center, Optional ByVal frames As Integer = 0)
        gaj = caption
        gak = number
        gal = width
        gaf = kind
        gah = textAlign
        picture = image
        gag = imageAlign
        gan = frames
    End Sub

    ''' <summary>
    ''' The column's image: the check mark (unchecked top half, checked bottom half) or the strip
    ''' of gan frames of an image column.
    ''' </summary>
    Public Function aic() As Bitmap
        Return picture
    End Function
End Class
