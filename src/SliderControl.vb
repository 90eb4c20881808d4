''' <summary>
''' A horizontal slider drawn over the parent's backdrop: a Gold frame with a thumb cut from the
''' top-left part of the track image, as the grid cuts its scroll thumb. What it shows is kept in
''' MyBitMap. Dragging the thumb changes Value; with selectF a click on the track moves the thumb
''' there as well.
''' </summary>
Public Class SliderControl
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' v is the new value, already kept within MinValue to MaxValue; b is True while the thumb is
    ''' being dragged.
    ''' </summary>
    Public Delegate Sub ValueChangedHandler(ByRef v As Integer, ByRef b As Boolean)
    Public Event ValueChanged As ValueChangedHandler

    Private Const ThumbWidth As Integer = 10
    Private Const BorderWidth As Integer = 1

    Private backdrop As Image
    Private trackImage As Image
    Private currentValue As Integer
    Private minimum As Integer = 0
    Private maximum As Integer = 100
    Private dragging As Boolean
    Private bitmapValue As Bitmap

    ''' <summary>With selectF, a click beside the thumb moves it to the click.</summary>
    Public selectF As Boolean
    ''' <summary>Shows the value in the middle of the track.</summary>
    Public ShowText As Boolean

    Public Sub New(ByVal pos As Point, ByVal sz As Size)
        MyBase.New()
        Me.Name = "ucGraphicalSlider"
        Me.Location = pos
        Me.Size = sz
        Me.DoubleBuffered = True
        bitmapValue = New Bitmap(sz.Width, sz.Height)
    End Sub

#Region "プロパティ"
    Public ReadOnly Property MyBitMap() As Bitmap
        Get
            Return bitmapValue
        End Get
    End Property

    Public Property MinValue() As Integer
        Get
            Return minimum
        End Get
        Set(ByVal value As Integer)
            minimum = value
            Invalidate()
        End Set
    End Property

    Public Property MaxValue() As Integer
        Get
            Return maximum
        End Get
        Set(ByVal value As Integer)
            maximum = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Every set raises ValueChanged, also when the value stays the same, so listeners take the
    ''' loaded value. A value outside MinValue to MaxValue is moved to the nearer end.
    ''' </summary>
    Public Property Value() As Integer
        Get
            Return currentValue
        End Get
        Set(ByVal v As Integer)
            If v > maximum Then v = maximum
            If v < minimum Then v = minimum
            currentValue = v
            Invalidate()
            Dim moving As Boolean = dragging
            RaiseEvent ValueChanged(v, moving)
        End Set
    End Property
#End Region

#Region "設定"
    Public Sub SetTrackImage(ByVal img As Image)
        trackImage = img
        Invalidate()
    End Sub

    ''' <summary>Takes the parent's picture as the background.</summary>
    Public Sub DrawOnto(ByVal backImage As Image)
        backdrop = backImage
        Invalidate()
    End Sub

    Public Sub setValue(ByVal backImage As Image, ByVal v As Integer)
        DrawOnto(backImage)
        Value = v
    End Sub
#End Region

#Region "描画"
    Private Function ThumbLeft() As Integer
        If maximum <= minimum Then Return BorderWidth
        Dim v As Integer = Math.Min(Math.Max(currentValue, minimum), maximum)
        Return BorderWidth + CInt((v - minimum) * (Me.Width - BorderWidth * 2 - ThumbWidth) / (maximum - minimum))
    End Function

    ''' <summary>The value, within MinValue to MaxValue, whose thumb centre is nearest to x.</summary>
    Private Function ValueAt(ByVal x As Integer) As Integer
        Dim travel As Integer = Me.Width - BorderWidth * 2 - ThumbWidth
        If travel <= 0 Then Return minimum
        Dim v As Integer = minimum + CInt((x - BorderWidth - ThumbWidth \ 2) * (maximum - minimum) / travel)
        Return Math.Min(Math.Max(v, minimum), maximum)
    End Function

    Private Sub Compose()
        If backdrop Is Nothing Then Exit Sub
        Using g As Graphics = Graphics.FromImage(bitmapValue)
            g.DrawImage(backdrop, 0, 0, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height), GraphicsUnit.Pixel)
            Helpers.DrawBorder(g, Me.Width, Me.Height, BorderWidth, Color.Gold)
            Dim thumb As New Rectangle(ThumbLeft(), BorderWidth, ThumbWidth, Me.Height - BorderWidth * 2)
            If trackImage Is Nothing Then
                g.FillRectangle(Brushes.Gold, thumb)
            Else
                g.DrawImage(trackImage, thumb.Left, thumb.Top, New Rectangle(0, 0, thumb.Width, thumb.Height), GraphicsUnit.Pixel)
            End If
            If ShowText Then
                Dim fnt As New Font("MS UI Gothic", 10)
                Helpers.DrawAlignedText(g, CStr(currentValue), fnt, New RectangleF(0, 0, Me.Width, Me.Height), Color.White, StringAlignment.Center, StringAlignment.Center, True)
                fnt.Dispose()
            End If
        End Using
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Compose()
        e.Graphics.DrawImage(bitmapValue, 0, 0)
        MyBase.OnPaint(e)
    End Sub
#End Region

#Region "マウス"
    Private Sub SliderControl_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        If e.Button <> MouseButtons.Left Then Exit Sub
        Dim left As Integer = ThumbLeft()
        If e.X >= left AndAlso e.X < left + ThumbWidth Then
            dragging = True
        ElseIf selectF Then
            dragging = True
            Value = ValueAt(e.X)
        End If
    End Sub

    Private Sub SliderControl_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        If Not dragging Then Exit Sub
        Dim v As Integer = ValueAt(e.X)
        If v <> currentValue Then Value = v
    End Sub

    Private Sub SliderControl_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        If Not dragging Then Exit Sub
        dragging = False
        ' The last value is sent once more with b False, as the drag has ended.
        Value = currentValue
    End Sub
#End Region

End Class
