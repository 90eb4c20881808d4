''' <summary>
''' A button drawn over the parent's backdrop. With a sprite sheet it shows one w x h cell of the
''' base sheet, or of the over sheet while the cursor is on it; the cell is column x, row y. A
''' check box shows the check image's top half (off) or bottom half (on) beside its text, and a
''' button with neither shows its caption as text. What it shows is kept in MyBitMap.
''' Every click raises all the click events with the caption, since the screens listen under
''' different names.
''' </summary>
Public Class MenuButton
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Only CheckBox acts differently: a click toggles Checked. The other names are the screens'
    ''' own names for a plain button.
    ''' </summary>
    Public Enum ButtonStyle
        Graphic = 0
        CheckBox = 1
        TextButton = Graphic
        Square = Graphic
        SubMenu = Graphic
        ToggleButton = Graphic
        Confirm = Graphic
        画像 = Graphic
        ボタン = Graphic
        なし = Graphic
        中央 = Graphic
        商品 = Graphic
        数値表示 = Graphic
        一般サブメニュ = Graphic
        高さ25四角 = Graphic
    End Enum

    Public Delegate Sub ButtonEventHandler(ByVal caption As String)
    Public Delegate Sub HoverEndedHandler()

    'クリック（画面ごとの呼び名）
    Public Event ButtonClick As ButtonEventHandler
    Public Event ButtonClicked As ButtonEventHandler
    Public Event Clicked As ButtonEventHandler
    Public Event lClicked As ButtonEventHandler
    Public Event eClick As ButtonEventHandler
    Public Event pub_Click As ButtonEventHandler
    Public Event Choice As ButtonEventHandler
    'カーソルが乗った
    Public Event HoverStarted As ButtonEventHandler
    Public Event ButtonValue As ButtonEventHandler
    Public Event lSelected As ButtonEventHandler
    Public Event ButtonEntered As ButtonEventHandler
    'カーソルが離れた
    Public Event HoverEnded As HoverEndedHandler
    Public Event ButtonHover As HoverEndedHandler
    Public Event lCanceled As HoverEndedHandler
    Public Event ButtonLeft As HoverEndedHandler
    ''' <summary>Raised when Checked changes, whether by a click or by code.</summary>
    Public Event ActiveChanged As EventHandler

    Private style As ButtonStyle
    Private backdrop As Image
    Private baseSheet As Image
    Private overSheet As Image
    Private cell As Rectangle
    Private checkImage As Image
    Private captionText As String = ""
    Private isChecked As Boolean
    Private hovered As Boolean
    Private textColorValue As Color = Color.White
    Private fontSizeValue As Integer = 12
    Private bitmapValue As Bitmap

    Public Sub New(ByVal pos As Point, ByVal sz As Size, ByVal kind As ButtonStyle, ByVal index As Integer)
        MyBase.New()
        Me.Name = "ucGraphicalButton"
        Me.Location = pos
        ' The bitmap keeps this size; a later resize does not resize it.
        Me.Size = sz
        Me.TabIndex = index
        Me.DoubleBuffered = True
        style = kind
        bitmapValue = New Bitmap(sz.Width, sz.Height)
    End Sub

#Region "プロパティ"
    ''' <summary>What the button shows, redrawn on every paint.</summary>
    Public ReadOnly Property MyBitMap() As Bitmap
        Get
            Return bitmapValue
        End Get
    End Property

    Public Property Caption() As String
        Get
            Return captionText
        End Get
        Set(ByVal value As String)
            captionText = value
            Invalidate()
        End Set
    End Property

    Public Property Checked() As Boolean
        Get
            Return isChecked
        End Get
        Set(ByVal value As Boolean)
            If isChecked = value Then Exit Property
            isChecked = value
            Invalidate()
            RaiseEvent ActiveChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>Text colour; under the cursor text is Gold, and Gray while disabled.</summary>
    Public Property TextColor() As Color
        Get
            Return textColorValue
        End Get
        Set(ByVal value As Color)
            textColorValue = value
            Invalidate()
        End Set
    End Property

    Public Property FontSize() As Integer
        Get
            Return fontSizeValue
        End Get
        Set(ByVal value As Integer)
            fontSizeValue = value
            Invalidate()
        End Set
    End Property
#End Region

#Region "画像の設定"
    ''' <summary>
    ''' baseImage and overImage are sheets of w x h cells; x is the column and y the row of this
    ''' button's cell. The caption is what the click and hover events pass on.
    ''' </summary>
    Public Sub SetImages(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        backdrop = backImage
        baseSheet = baseImage
        overSheet = overImage
        cell = New Rectangle(x * w, y * h, w, h)
        captionText = caption
        Invalidate()
    End Sub
    Public Sub SetupImage(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        SetImages(backImage, baseImage, overImage, w, h, x, y, caption)
    End Sub
    Public Sub SetupImages(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        SetImages(backImage, baseImage, overImage, w, h, x, y, caption)
    End Sub
    Public Sub Setup(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        SetImages(backImage, baseImage, overImage, w, h, x, y, caption)
    End Sub
    Public Sub SetButton(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        SetImages(backImage, baseImage, overImage, w, h, x, y, caption)
    End Sub
    Public Sub set_button(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        SetImages(backImage, baseImage, overImage, w, h, x, y, caption)
    End Sub
    Public Sub CreateTexture(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        SetImages(backImage, baseImage, overImage, w, h, x, y, caption)
    End Sub
    Public Sub Draw(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        SetImages(backImage, baseImage, overImage, w, h, x, y, caption)
    End Sub
    Public Sub DrawButton(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        SetImages(backImage, baseImage, overImage, w, h, x, y, caption)
    End Sub
    Public Sub DrawTextButton(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        SetImages(backImage, baseImage, overImage, w, h, x, y, caption)
    End Sub
    Public Sub lLoadRes(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        SetImages(backImage, baseImage, overImage, w, h, x, y, caption)
    End Sub
    Public Sub bAryLocate(ByVal backImage As Image, ByVal baseImage As Image, ByVal overImage As Image, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer, ByVal caption As String)
        SetImages(backImage, baseImage, overImage, w, h, x, y, caption)
    End Sub

    ''' <summary>
    ''' The check image holds the unchecked mark in its top half and the checked mark in its
    ''' bottom half, as in the grid. Setting the state here raises no ActiveChanged.
    ''' </summary>
    Public Sub DrawCheckBox(ByVal backImage As Image, ByVal check As Image, ByVal text As String, ByVal value As Boolean, ByVal usable As Boolean)
        backdrop = backImage
        checkImage = check
        captionText = text
        isChecked = value
        Me.Enabled = usable
        Invalidate()
    End Sub

    ''' <summary>Sets only the backdrop, for a button that shows its caption.</summary>
    Protected Sub SetBackdrop(ByVal backImage As Image)
        backdrop = backImage
        Invalidate()
    End Sub
#End Region

#Region "描画"
    ''' <summary>
    ''' The backdrop is read again on every paint, so a Refresh after the parent's picture has
    ''' changed shows the new background.
    ''' </summary>
    Private Sub Compose()
        If backdrop Is Nothing Then Exit Sub
        Using g As Graphics = Graphics.FromImage(bitmapValue)
            g.DrawImage(backdrop, 0, 0, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height), GraphicsUnit.Pixel)
            Dim fnt As New Font("MS UI Gothic", fontSizeValue)
            Dim ink As Color = textColorValue
            If Not Me.Enabled Then
                ink = Color.Gray
            ElseIf hovered Then
                ink = Color.Gold
            End If
            If checkImage IsNot Nothing Then
                ' The mark is fitted into a square as high as the button, the text follows it.
                Dim half As Integer = checkImage.Height \ 2
                Dim src As New Rectangle(0, If(isChecked, half, 0), checkImage.Width, half)
                g.DrawImage(checkImage, New Rectangle(0, 0, Me.Height, Me.Height), src, GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, captionText, fnt, New RectangleF(Me.Height + 2, 0, Me.Width - Me.Height - 2, Me.Height), ink, StringAlignment.Near, StringAlignment.Center, True)
            ElseIf baseSheet IsNot Nothing Then
                If hovered Then
                    g.DrawImage(overSheet, 0, 0, cell, GraphicsUnit.Pixel)
                Else
                    g.DrawImage(baseSheet, 0, 0, cell, GraphicsUnit.Pixel)
                End If
            Else
                Helpers.DrawAlignedText(g, captionText, fnt, New RectangleF(0, 0, Me.Width, Me.Height), ink, StringAlignment.Center, StringAlignment.Center, True)
            End If
            fnt.Dispose()
        End Using
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Compose()
        e.Graphics.DrawImage(bitmapValue, 0, 0)
        MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        Invalidate()
        MyBase.OnEnabledChanged(e)
    End Sub
#End Region

#Region "マウス"
    Private Sub MenuButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click
        ' Listeners may wait in a dialog here; the mouse must not stay captured by the button.
        Capture = False
        If style = ButtonStyle.CheckBox Then Checked = Not isChecked
        RaiseEvent ButtonClick(captionText)
        RaiseEvent ButtonClicked(captionText)
        RaiseEvent Clicked(captionText)
        RaiseEvent lClicked(captionText)
        RaiseEvent eClick(captionText)
        RaiseEvent pub_Click(captionText)
        RaiseEvent Choice(captionText)
    End Sub

    Private Sub MenuButton_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseEnter
        hovered = True
        Invalidate()
        RaiseEvent HoverStarted(captionText)
        RaiseEvent ButtonValue(captionText)
        RaiseEvent lSelected(captionText)
        RaiseEvent ButtonEntered(captionText)
    End Sub

    Private Sub MenuButton_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseLeave
        hovered = False
        Invalidate()
        RaiseEvent HoverEnded()
        RaiseEvent ButtonHover()
        RaiseEvent lCanceled()
        RaiseEvent ButtonLeft()
    End Sub
#End Region

End Class
