''' <summary>
''' Shows a background image with a border in DisplayBox and can play text that scrolls up over it,
''' frame by frame. All styling lives in the state structure. LoadImage passes the image through
''' Helpers.OverlayImageWithColorMatrix into the Canvas bitmap and copies that to DisplayBox.
''' PlayScrollText renders the text once into a tall transparent bitmap, then on each frame redraws
''' Canvas, a slice of that bitmap and the border. Clicking DisplayBox clears the animating flag,
''' which the loop checks after every frame, and Completed is raised when the loop ends either way.
''' Both drawing methods rely on DisplayBox.Image and Canvas, which only the location-and-size
''' constructor creates.
''' </summary>
Public Class GraphicalMovieControl
	'Windows Formsデザイナで必須です。
	Inherits System.Windows.Forms.UserControl

    Public Delegate Sub CompletedHandler()

    Private Structure StrokeSettings
        Public StrokeColor As System.Drawing.Color
        Public StrokeWidth As Integer

    End Structure

    Private Structure TextSettings
        Public Canvas As System.Drawing.Bitmap
        Public OutlineColor As System.Drawing.Color
        Public OutlineWidth As Integer
        Public FontSize As Integer
        Public TextColor As System.Drawing.Color
        Public IsBold As Boolean

    End Structure

    ''' <summary>
    ''' DisplayState and its members are Structures, so the properties can assign into
    ''' state.TextStyle and state.StrokeStyle in place only because state is a field. Editing a
    ''' local copy of state or of a member would leave the control unchanged.
    ''' </summary>
    Private Structure DisplayState
        Public TextStyle As TextSettings
        Public StrokeStyle As StrokeSettings
        Public CurrentImage As System.Drawing.Image

    End Structure

    Public Event Completed As CompletedHandler
	Private state As DisplayState
    ''' <summary>
    ''' Set just before PlayScrollText's frame loop and cleared after it. DisplayBox_Click clears it
    ''' early to stop the loop.
    ''' </summary>
    Private animating As Boolean
    Public Property TextColor() As System.Drawing.Color
        Get
            Return state.TextStyle.TextColor

        End Get
        Set(ByVal value As System.Drawing.Color)
            state.TextStyle.TextColor = value
        End Set
    End Property
    Public Property OutlineWidth() As Integer
        Get
            Return state.TextStyle.OutlineWidth

        End Get
        Set(ByVal value As Integer)
            state.TextStyle.OutlineWidth = value
        End Set
    End Property
    Public Property OutlineColor() As System.Drawing.Color
        Get
            Return state.TextStyle.OutlineColor

        End Get
        Set(ByVal value As System.Drawing.Color)
            state.TextStyle.OutlineColor = value
        End Set
    End Property
    Public Property FontSize() As Integer 'Font Size
        Get
            Return state.TextStyle.FontSize

        End Get
        Set(ByVal value As Integer)
            state.TextStyle.FontSize = value
        End Set
    End Property
    Public Property IsBold() As Boolean 'Is Font Bold
        Get
            Return state.TextStyle.IsBold

        End Get
        Set(ByVal value As Boolean)
            state.TextStyle.IsBold = value
        End Set
    End Property
    Public Property StrokeColor() As System.Drawing.Color
        Get
            Return state.StrokeStyle.StrokeColor

        End Get
        Set(ByVal value As System.Drawing.Color)
            state.StrokeStyle.StrokeColor = value
        End Set
    End Property
    Public Property StrokeWidth() As Integer
        Get
            Return state.StrokeStyle.StrokeWidth

        End Get
        Set(ByVal value As Integer)
            state.StrokeStyle.StrokeWidth = value
        End Set
    End Property
    Public ReadOnly Property IsAnimating() As Boolean
        Get
            Return animating

        End Get
    End Property
	Private Sub InitializeDefaults()
        state.TextStyle.OutlineColor = System.Drawing.Color.Black
        state.TextStyle.OutlineWidth = 50
        state.TextStyle.TextColor = System.Drawing.Color.White
        state.TextStyle.FontSize = 12
        state.TextStyle.IsBold = False
        state.StrokeStyle.StrokeColor = System.Drawing.Color.Gold
        state.StrokeStyle.StrokeWidth = 1
    End Sub
    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windowsフォーム デザイナで必要なものです。
        InitializeComponent()
    End Sub
	Public Sub New(ByVal initialLocation As System.Drawing.Point, ByVal initialSize As System.Drawing.Size)
		MyBase.New()

		'この呼び出しは、Windowsフォーム デザイナで必要なものです。
		InitializeComponent()
		Me.Location = initialLocation
		Me.Size = initialSize
        ' DisplayBox.Image is the surface every frame is drawn on, and Canvas holds the background
        ' each frame starts from. Both are sized to the control here.
        Me.DisplayBox.Image = New System.Drawing.Bitmap(Me.Size.Width, Me.Size.Height)
        state.TextStyle.Canvas = New System.Drawing.Bitmap(Me.Size.Width, Me.Size.Height)
        InitializeDefaults()
    End Sub
    Public Sub LoadImage(ByVal image As System.Drawing.Image)
        state.CurrentImage = image
        Helpers.OverlayImageWithColorMatrix(state.CurrentImage, state.TextStyle.Canvas, Me.Location, Me.Size, state.TextStyle.OutlineColor, state.TextStyle.OutlineWidth)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Me.DisplayBox.Image)
        ' Copies the top-left Me.Size area of Canvas onto the display image at (0, 0). The border
        ' is then drawn over it.
        g.DrawImage(state.TextStyle.Canvas, 0, 0, New System.Drawing.Rectangle(0, 0, Me.Size.Width, Me.Size.Height), Drawing.GraphicsUnit.Pixel)
        Helpers.DrawBorder(g, Me.Size.Width, Me.Size.Height, state.StrokeStyle.StrokeWidth, state.StrokeStyle.StrokeColor)
        g.Dispose()
        Me.DisplayBox.Refresh()
    End Sub
    ''' <summary>
    ''' Draws text left-aligned and vertically centred in bounds, using the control's Font name at
    ''' FontSize without the IsBold style. The font and brush are created and disposed on each call.
    ''' </summary>
    Private Sub DrawTextLine(ByRef graphics As System.Drawing.Graphics, ByRef bounds As System.Drawing.RectangleF, ByVal text As String, ByVal color As System.Drawing.Color)
        Dim textFont As New System.Drawing.Font(Me.Font.Name, state.TextStyle.FontSize)
        Dim brush As New System.Drawing.SolidBrush(color)
        Dim format As New System.Drawing.StringFormat
        format.Alignment = Drawing.StringAlignment.Near
        format.LineAlignment = Drawing.StringAlignment.Center
        graphics.DrawString(text, textFont, brush, bounds, format)
        textFont.Dispose()
        brush.Dispose()
    End Sub
    ''' <summary>
    ''' Measures the whole text as one character range inside a 500 by 100 layout box and returns
    ''' the width of its bounds. The box limits the area the text is laid out in while it is
    ''' measured.
    ''' </summary>
    Private Function MeasureTextWidth(ByRef g As System.Drawing.Graphics, ByRef textFont As System.Drawing.Font, ByVal text As String) As Single
        Dim ranges(0) As Drawing.CharacterRange
        ranges(0) = New Drawing.CharacterRange(0, text.Length)
        Dim format As New Drawing.StringFormat
        format.SetMeasurableCharacterRanges(ranges)
        Dim layout As New Drawing.RectangleF(0, 0, 500, 100)
        Dim regions() As Drawing.Region = g.MeasureCharacterRanges(text, textFont, layout,
                                                              format)
        Dim bounds As Drawing.RectangleF = regions(0).GetBounds(g)
        Dim width As Single = bounds.Width
        Return width
    End Function

    Public Sub PlayScrollText(ByVal text As String, Optional ByVal frameDelay As Double = 100, Optional ByVal endDelay As Double = 0)
        Dim normalizedText As String
        '改行をヌル文字に置き換える
        normalizedText = text.Replace(Chr(13) + Chr(10), Chr(0))
        ' Only CRLF pairs split lines here, so text joined by a bare LF counts as one line when
        ' the bitmap height is worked out.
        Dim lines() As String = normalizedText.Split(Chr(0))
        'テキストをすべて書き込む為に必要な高さのBitmapを作成
        Dim textBitmap As System.Drawing.Bitmap
        '書き込み先のImageを作成する
        'ImageオブジェクトのGraphicsオブジェクトを作成する
        Dim textGraphics As Drawing.Graphics
        Dim textFont As Font
        If state.TextStyle.IsBold = True Then
            textFont = New Font("MS UI Gothic", state.TextStyle.FontSize, FontStyle.Bold)
        Else
            textFont = New Font("MS UI Gothic", state.TextStyle.FontSize)
        End If
        Dim textRect As New RectangleF
        'The bmp to fit whole text
        textBitmap = New Bitmap(Me.Width, (2 + textFont.Height) * lines.Count)
        'The graphics to write to the bmp
        textGraphics = Graphics.FromImage(textBitmap)
        'テキストを描画する
        '白い背景を黒で塗りつぶす
        Dim backBrush As New SolidBrush(Color.Black)
        textGraphics.FillRectangle(Drawing.Brushes.Black, New Rectangle(0, 0, textBitmap.Width, textBitmap.Height))
        backBrush.Dispose()
        Helpers.DrawColorTaggedText(textGraphics, text, textFont, state.TextStyle.TextColor, 2, 2)
        ' The bitmap was filled black and the text drawn at (2, 2). Every black pixel now becomes
        ' transparent so Canvas shows around the glyphs, which means text drawn in pure black
        ' would vanish too.
        textBitmap.MakeTransparent(Color.Black)
        textGraphics.Dispose()
        Me.DisplayBox.BackColor = System.Drawing.Color.Black
        Dim screen As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Me.DisplayBox.Image)
        Dim visibleHeight As Integer = 0
        Dim destY As Integer = 0
        Dim srcY As Integer = 0
        Dim borderPen As New System.Drawing.Pen(state.StrokeStyle.StrokeColor, state.StrokeStyle.StrokeWidth)
        animating = True
        ' Runs one frame for each i from 0 to the bitmap height inclusive. The run takes roughly
        ' (height + 1) × frameDelay milliseconds, for example 55 × 100 ms ≈ 5.5 s for the 54-row
        ' bitmap.
        For i = 0 To textBitmap.Height
            screen.DrawImage(state.TextStyle.Canvas, 0, 0, New System.Drawing.Rectangle(0, 0, Me.Size.Width, Me.Size.Height), Drawing.GraphicsUnit.Pixel)
            ' While i is within the control height H, the top i rows of text are drawn ending at
            ' the bottom edge. After that, an H-row window slides down the text and is drawn at
            ' the top; for example, H = 100 and i = 150 give srcY = 51.
            If i <= Me.Size.Height Then
                visibleHeight = i
                destY = Me.Size.Height - i
                srcY = 0
            Else
                visibleHeight = Me.Size.Height
                destY = 0
                srcY = i - visibleHeight + 1
            End If
            screen.DrawImage(textBitmap, 0, destY, New System.Drawing.Rectangle(0, srcY, textBitmap.Width, visibleHeight), Drawing.GraphicsUnit.Pixel)
            Helpers.DrawBorder(screen, Me.Size.Width, Me.Size.Height, state.StrokeStyle.StrokeWidth, state.StrokeStyle.StrokeColor)
            Me.DisplayBox.Refresh()
            System.Threading.Thread.Sleep(CInt(frameDelay))
            ' DoEvents lets queued clicks and other handlers run in the middle of the loop. This
            ' is how DisplayBox_Click can clear animating and end the loop after the current
            ' frame.
            Application.DoEvents()
            If animating = False Then
                Exit For
            End If
        Next
        animating = False
        ' endDelay holds the last frame with the UI thread blocked. Completed is raised after it
        ' whether the text ran to the end or was stopped by a click.
        System.Threading.Thread.Sleep(CInt(endDelay))
        borderPen.Dispose()
        screen.Dispose()
        textBitmap.Dispose()
        textFont.Dispose()
        RaiseEvent Completed()
    End Sub
    Private Sub DisplayBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.Click
        animating = False
	End Sub

End Class
