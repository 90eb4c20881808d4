''' <summary>
''' One column of a grid table as TableBuilder defines it and GraphicalGridControl draws it. Being
''' in this project it hides Windows Forms' ColumnHeader inside it.
''' </summary>
Public Class ColumnHeader
    ''' <summary>
    ''' What the column shows. Memo columns (hidden keys such as ID) are never drawn, nor any column
    ''' after the first of them.
    ''' </summary>
    Public Enum ColumnKind
        Text
        Check
        Image
        Graph
        Memo
    End Enum

    Public Caption As String            '項目名
    Public Number As Integer            '列番号（1から）
    Public Width As Integer             '幅
    Public Kind As ColumnKind           '種類
    Public ImageAlign As StringAlignment   '画像の位置
    Public TextAlign As StringAlignment    '文字の位置
    Public GaugeMin As Integer          'ゲージの最小値
    Public Frames As Integer            '画像のコマ数、ゲージの最大値
    Private picture As Bitmap

    Public Sub New(ByVal caption As String, ByVal number As Integer, ByVal width As Integer, ByVal kind As ColumnKind, ByVal textAlign As StringAlignment, Optional ByVal image As Bitmap = Nothing, Optional ByVal imageAlign As StringAlignment = StringAlignment.Center, Optional ByVal frames As Integer = 0)
        Me.Caption = caption
        Me.Number = number
        Me.Width = width
        Me.Kind = kind
        Me.TextAlign = textAlign
        picture = image
        Me.ImageAlign = imageAlign
        Me.Frames = frames
    End Sub

    ''' <summary>
    ''' The column's image: the check mark (unchecked top half, checked bottom half) or the strip
    ''' of Frames frames of an image column.
    ''' </summary>
    Public Function GetPicture() As Bitmap
        Return picture
    End Function
End Class
