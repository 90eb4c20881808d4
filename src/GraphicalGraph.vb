''' <summary>
''' A drawn graph panel. Its picture is kept in MyBM, which it shows and which screen captures
''' read.
''' </summary>
Public Class GraphicalGraph
    Inherits System.Windows.Forms.UserControl

    Private bitmapValue As Bitmap

    Public Sub New(ByVal pos As Point, ByVal sz As Size)
        MyBase.New()
        Me.Name = "ucGraphicalGraph"
        Me.Location = pos
        Me.Size = sz
        bitmapValue = New Bitmap(sz.Width, sz.Height)
    End Sub

    Public ReadOnly Property MyBM() As Bitmap
        Get
            Return bitmapValue
        End Get
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.DrawImage(bitmapValue, 0, 0)
        MyBase.OnPaint(e)
    End Sub
End Class
