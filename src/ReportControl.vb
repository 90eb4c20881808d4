' Renders multi-line text over a prepared background bitmap inside DisplayBox, either all at once
' with a draggable ScrollBar and wheel scrolling (Clickable) or as a timed animation in which
' lines enter from the bottom (Scrollable). SetText splits the input on CRLF into NewTexts and
' picks LineType, WorkType or InitScroll. Each frame goes through TitleType, which first repaints
' the background via InitialDrawing and then draws the visible rows, parsing colour markup. All
' methods share appArgs. The positional constructor creates the bitmaps, and SetImage must run
' before SetText because it fixes VisibleLines and prepares Buffer.
Imports System.Drawing.Drawing2D

Public Class ReportControl


#Region "変数"

    ''' <summary>表示モード</summary>
    Public Enum ReportMode
        ''' <summary>
        ''' Shows the whole text at once from the top; the ScrollBar and the wheel move through
        ''' longer text, and clicks raise Clicked.
        ''' </summary>
        Clickable = 1
        ''' <summary>
        ''' Animates the text one frame per ScrollDelay, with lines entering at the bottom; later
        ''' SetText calls append instead of replacing.
        ''' </summary>
        Scrollable = 2
    End Enum

    ''' <summary>枠線の色と幅</summary>
    Private Structure AccentStyle
        Public AccentColor As Color
        ''' <summary>
        ''' Width in pixels of the frame drawn by InitialDrawing; also the top inset of the
        ''' ScrollBar and the lower limit of a drag.
        ''' </summary>
        Public AccentWidth As Integer
    End Structure

    ''' <summary>描画設定</summary>
    Private Structure RenderSettings
        ''' <summary>
        ''' Background copied onto DisplayBox.Image at the start of every frame, which erases the
        ''' text of the previous frame.
        ''' </summary>
        Public Buffer As Bitmap
        Public InkColor As Color
        ''' <summary>
        ''' Only passed to Helpers.OverlayImageWithColorMatrix in SetImage.
        ''' </summary>
        Public Margin As Integer
        Public FontSize As Integer
        ''' <summary>
        ''' TitleType draws plain lines and untagged segments in this colour, not in InkColor.
        ''' </summary>
        Public PaperColor As Color
    End Structure

    ''' <summary>スクロールバーの情報</summary>
    Private Structure ScrollState
        ''' <summary>
        ''' Index into NewTexts of the line on the top row while scrolling in Clickable mode.
        ''' </summary>
        Public Position As Integer
        ''' <summary>
        ''' Position last drawn during a drag, so a move that lands on the same line does not
        ''' redraw.
        ''' </summary>
        Public LastPosition As Integer
        Public IsDragging As Boolean
        ''' <summary>
        ''' Pointer Y inside the ScrollBar at press time; subtracting it keeps the bar top at the
        ''' same offset from the pointer instead of jumping to it.
        ''' </summary>
        Public DragStartY As Single
    End Structure

    ''' <summary>描画情報</summary>
    Private Structure ReportState
        Public Accent As AccentStyle
        Public Style As RenderSettings
        Public Scroll As ScrollState
        ''' <summary>
        ''' Number of meaningful entries in NewTexts; zero after ResetContent, which also makes a
        ''' Scrollable SetText start over.
        ''' </summary>
        Public LineCount As Integer
        ''' <summary>
        ''' Pixels of bar travel per line of scroll, computed in LineType.
        ''' </summary>
        Public ScrollStep As Single
        Public IsScrollable As Boolean
        ''' <summary>
        ''' Rows that fit: control height divided by font height plus 2, set in SetImage.
        ''' </summary>
        Public VisibleLines As Integer
        Public Padding As Integer
        Public Cursor As Integer
        Public ScrollbarWidth As Integer
        Public SourceImage As Image
        Public Mode As ReportMode
        Public ScrollDelay As Integer
        ''' <summary>
        ''' Set by mouse movement over DisplayBox in non-Scrollable mode; the wheel handler does
        ''' nothing while it is False.
        ''' </summary>
        Public IsHovered As Boolean
    End Structure

    ''' <summary>
    ''' Shared state for every method; being a structure, its fields are changed in place through
    ''' this one field.
    ''' </summary>
    Private appArgs As ReportState
    ''' <summary>
    ''' One entry per CRLF-separated input line, possibly still holding colour markup.
    ''' </summary>
    Private NewTexts() As String

#Region "プロパティ"

    ''' <summary>描画内容をBitmapで取得</summary>
    Public ReadOnly Property Snapshot() As Bitmap
        Get
            ' A new bitmap sized to the DisplayBox client area; the caller owns it and must
            ' dispose it.
            Dim myBitmap As New Bitmap(DisplayBox.ClientSize.Width, DisplayBox.ClientSize.Height)
            Using myGraphic As Graphics = Graphics.FromImage(myBitmap)
                myGraphic.DrawImage(DisplayBox.Image, 0, 0, New Rectangle(0, 0, myBitmap.Width, myBitmap.Height), GraphicsUnit.Pixel)
                ' The ScrollBar is a child of DisplayBox drawn over it, so its image is painted at
                ' its own location to match the screen.
                If ScrollBar.Visible Then
                    myGraphic.DrawImage(ScrollBar.Image, ScrollBar.Location.X, ScrollBar.Location.Y, New Rectangle(0, 0, ScrollBar.ClientSize.Width, ScrollBar.ClientSize.Height), GraphicsUnit.Pixel)
                End If
            End Using
            Return myBitmap
        End Get
    End Property

    ''' <summary>１文字表示ごとの時間</summary>
    Public Property ScrollDelay() As Integer
        Get
            Return appArgs.ScrollDelay
        End Get
        Set(ByVal argVal As Integer)
            ' Milliseconds the calling thread sleeps between animation frames in Scrollable mode.
            appArgs.ScrollDelay = argVal
        End Set
    End Property

    ''' <summary>余白の大きさ</summary>
    Public Property MarginSize() As Integer
        Get
            Return appArgs.Style.Margin
        End Get
        Set(ByVal argVal As Integer)
            ' Only read in SetImage, so a new value takes effect at the next SetImage call.
            appArgs.Style.Margin = argVal
        End Set
    End Property

    ''' <summary>文字色変数</summary>
    Public Property InkColor() As Color
        Get
            Return appArgs.Style.InkColor
        End Get
        Set(ByVal argVal As Color)
            ' Only read in SetImage, so it takes effect at the next SetImage call.
            appArgs.Style.InkColor = argVal
        End Set
    End Property

    ''' <summary>枠線とスクロールバーの色</summary>
    Public Property AccentColor() As Color
        Get
            Return appArgs.Accent.AccentColor
        End Get
        Set(ByVal argVal As Color)
            ' Read by InitialDrawing, so it shows from the next frame drawn.
            appArgs.Accent.AccentColor = argVal
        End Set
    End Property

    ''' <summary>背景色</summary>
    Public Property PaperColor() As Color
        Get
            Return appArgs.Style.PaperColor
        End Get
        Set(ByVal argVal As Color)
            ' Colour of plain text; applies from the next frame.
            appArgs.Style.PaperColor = argVal
        End Set
    End Property

    ''' <summary>フォントの大きさ</summary>
    Public Property FontSize() As Integer
        Get
            Return appArgs.Style.FontSize
        End Get
        Set(ByVal argVal As Integer)
            ' Read for every line drawn, but VisibleLines is only recomputed in SetImage, so set
            ' it before SetImage to keep row count and row height in step.
            appArgs.Style.FontSize = argVal
        End Set
    End Property
#End Region

#End Region

#Region "初期化　Sub"

    ''' <summary>描画コントロールの生成</summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>位置、大きさ、表示モードを指定して描画コントロールを生成</summary>
    ''' <param name="pos">表示位置</param>
    ''' <param name="sz">大きさ</param>
    ''' <param name="mode">表示モード</param>
    Public Sub New(ByVal pos As Point, ByVal sz As Size, ByVal mode As ReportMode)
        InitializeComponent()
        Me.Location = pos
        Me.Size = sz
        ' Surface that all frames are drawn on; Buffer holds the clean background at the same
        ' size.
        DisplayBox.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        appArgs.Style.Buffer = New Bitmap(Me.Size.Width, Me.Size.Height)
        appArgs.Mode = mode
        ' As a child of DisplayBox the ScrollBar uses DisplayBox coordinates, which the drag and
        ' wheel handlers rely on.
        DisplayBox.Controls.Add(ScrollBar)
        ' Defaults are applied here; property setters called after construction override them.
        FirstSetting()
    End Sub

    ''' <summary>背景画像を設定し、表示内容を初期化する</summary>
    ''' <param name="img">背景画像</param>
    Public Sub SetImage(ByRef img As Image)
        ' Stores the reference only; the image is not copied.
        appArgs.SourceImage = img
        Dim myFont As Font = New Font(Me.Font.Name, appArgs.Style.FontSize)
        ' Row height is font height plus 2; a height of 200 with an 18-pixel font gives 200 \ 20 =
        ' 10 rows.
        appArgs.VisibleLines = Me.Size.Height \ (myFont.Height + 2)
        myFont.Dispose()
        ' Buffer is prepared here from the source image, ink colour and margin; InitialDrawing
        ' later copies Buffer as each frame's background.
        Helpers.OverlayImageWithColorMatrix(appArgs.SourceImage, appArgs.Style.Buffer, Me.Location, Me.Size, appArgs.Style.InkColor, appArgs.Style.Margin)
        ' Clears any text and paints the new background at once.
        ResetContent()
    End Sub
#End Region

#Region "デリゲート・イベント"
    ''' <summary>選択イベント要のデリゲート</summary>
    Public Delegate Sub ClickHandler()

    ''' <summary>選択イベント</summary>
    Public Event Clicked As ClickHandler
#End Region

#Region "Sub"

    ''' <summary>初期設定の書式を行う</summary>
    Private Sub FirstSetting()
        '文字色、背景色、縁取りの色の初期化
        appArgs.Style.PaperColor = Color.White
        appArgs.Style.FontSize = 12
        appArgs.Style.InkColor = Color.Black
        ' Passed to the background preparation in SetImage.
        appArgs.Style.Margin = 50
        appArgs.Accent.AccentColor = Color.Gold
        appArgs.Accent.AccentWidth = 1
        'スクロールバーの設定
        appArgs.ScrollbarWidth = 10
        ' 500 ms between frames of the Scrollable animation.
        appArgs.ScrollDelay = 500
        ' Stays hidden until LineType finds more lines than rows.
        ScrollBar.Visible = False
    End Sub


#End Region

#Region "フォント"

#Region "Title文字入力"
    ''' <summary>テキストを１行分描画する</summary>
    Private Sub DrawLine(ByRef myGraphic As Graphics, ByRef rect As RectangleF, ByVal str As String, ByVal fontColor As Color)
        Dim myFont As Font = New Font(Me.Font.Name, appArgs.Style.FontSize)
        Dim mySolidBrush As SolidBrush = New SolidBrush(fontColor)
        ' Near aligns the text to the left edge of the rectangle; Center places it vertically in
        ' the row.
        Dim stringFormat As StringFormat = New StringFormat With {.Alignment = StringAlignment.Near, .LineAlignment = StringAlignment.Center}
        myGraphic.DrawString(str, myFont, mySolidBrush, rect, stringFormat)
        ' Font, brush and format are created and released for every segment drawn.
        myFont.Dispose()
        mySolidBrush.Dispose()
        stringFormat.Dispose()
    End Sub

    ''' <summary>文字を１行ずつ表示します。引数で指定された行だけ出力を行います。</summary>
    ''' <param name="myGraphic">描画対象のgraphicsオブジェクト</param>
    ''' <param name="scrollPosition">メモリ通算で何行目までスクロールしているか</param>
    ''' <param name="bottomBlankLine">下部に詰められる空行数</param>
    Private Sub TitleType(ByRef myGraphic As Graphics, ByVal scrollPosition As Integer, Optional ByVal bottomBlankLine As Integer = 0)
        ' Same font as DrawLine, so row height and measured widths match the drawn text.
        Dim myFont As Font = New Font(Me.Font.Name, appArgs.Style.FontSize)
        Dim textRect As RectangleF
        Dim drawStrLength As Integer
        Dim lastLength As Integer
        Dim drawString As String
        Dim startStrings As String = "<color=#"
        Dim endStrings As String = "</color>"
        Dim MyColor As Color
        Dim words As Double = 0.5 '出力された文字に対するスペーシング
        ' Gap added after each segment when advancing the x position.
        Dim lines As Double = 0.5 '次の文字列までの間隔

        drawStrLength = 0
        lastLength = 0

        ' Loop row i lands on screen row i + bottomBlankLine, leaving blank rows above the text
        ' and stopping at row VisibleLines - 1; lines past LineCount leave their row empty. With
        ' VisibleLines 10 and bottomBlankLine 7, NewTexts(scrollPosition) to (scrollPosition + 2)
        ' go on rows 7 to 9, after InitialDrawing has wiped the previous frame.
        Dim strFormat As New StringFormat With {.Alignment = StringAlignment.Near, .LineAlignment = StringAlignment.Center}
        '数値チェック
        If bottomBlankLine < 0 Then
            ' A negative value would extend the loop past the last row, so it is clamped to zero.
            bottomBlankLine = 0
        End If

        'fontのクリーニング
        InitialDrawing()
        '文字列を一行ずつ出力する。
        For i As Integer = 0 To appArgs.VisibleLines - (bottomBlankLine + 1)
            'appArgs.LineCountは、元になった文字列の行数
            If i + scrollPosition < appArgs.LineCount Then
                'TitleModeのとき
                If NewTexts(i + scrollPosition).IndexOf("\") >= 0 Then
                    'ラインモードの時
                    Dim subStr() As String = NewTexts(i + scrollPosition).Split("\")
                    ' A line with a backslash is split on it: the text before the first backslash
                    ' is drawn whole in the hex colour after it, so Done\00FF00 draws Done in
                    ' #00FF00; anything after a second backslash is dropped.
                    MyColor = System.Drawing.ColorTranslator.FromHtml("#" & subStr(1))
                    ' y = (fontHeight + 2) × (i + bottomBlankLine) + 1; with an 18-pixel font, row
                    ' 3 starts at 61.
                    textRect.Location = New PointF(2, (myFont.Height + 2) * i + (bottomBlankLine * (myFont.Height + 2)) + 1)
                    textRect.Size = New Size(Me.Size.Width - 2, myFont.Height + 2)
                    DrawLine(myGraphic, textRect, subStr(0), MyColor)
                Else
                    '文字列のx座標
                    textRect.Location = New PointF(2, (myFont.Height + 2) * i + (bottomBlankLine * (myFont.Height + 2)) + 1)
                    'すでに描画された文字列の文字数
                    lastLength = 0
                    drawStrLength = 0
                    '文字色タグが含まれていたら色を変更する

                    drawStrLength = NewTexts(i + scrollPosition).IndexOf(startStrings)
                    ' For ab<color=#FF0000>cd</color>ef the loop draws ab in PaperColor, finds the
                    ' opening tag at 2, its > at 16, colour FF0000 and the closing tag at 19,
                    ' draws cd in that colour, finds no further tag, and draws ef from index 27 in
                    ' PaperColor.
                    If drawStrLength >= 0 Then
                        '<color>タグが見つかる間ループする
                        Do While (drawStrLength >= 0)
                            Dim endStrPos As Integer
                            Dim ColorStr As String = ""
                            Dim glayPosition As Integer
                            ' Searches from the tag start, so a > in earlier text is not taken.
                            endStrPos = NewTexts(i + scrollPosition).IndexOf(">", drawStrLength) '開始タグの終端位置を取得
                            If endStrPos >= 0 Then '開始タグが存在した場合、色タグを取得
                                ' Colour digits lie between <color=# and >; if no > is found
                                ' ColorStr stays empty.
                                ColorStr = NewTexts(i + scrollPosition).Substring(drawStrLength + startStrings.Length, endStrPos - (drawStrLength + startStrings.Length))
                            End If

                            ' Searched from the opening tag, so each opening tag pairs with the
                            ' next </color>; when none exists the result is -1 and the check below
                            ' leaves the loop after drawing the text before the tag.
                            glayPosition = NewTexts(i + scrollPosition).IndexOf(endStrings, drawStrLength) '終端タグの位置を取得
                            '１．入力されている文字列～開始タグ　を描画
                            If lastLength < drawStrLength Then
                                drawString = NewTexts(i + scrollPosition).Substring(lastLength, drawStrLength - lastLength)
                                ' MeasureString with a 1000-pixel wrap width sizes the rectangle;
                                ' the x advance uses Helpers.MeasureTextWidth instead.
                                textRect.Size = New SizeF(myGraphic.MeasureString(drawString, myFont, 1000, strFormat))

                                textRect.Size = New SizeF(textRect.Width + words, textRect.Height)
                                DrawLine(myGraphic, textRect, drawString, appArgs.Style.PaperColor)
                                ' The next segment starts after this one's measured width plus the
                                ' gap, at the same Top.
                                textRect.Location = New PointF(textRect.Left + Helpers.MeasureTextWidth(myGraphic, myFont, drawString) + lines, textRect.Top)
                            End If

                            '終端タグが存在し、始点が次終端より大きい
                            If (endStrPos >= glayPosition) OrElse (glayPosition >= NewTexts(i + scrollPosition).Length) Then
                                '終端位置が開始前の場合、処理を抜ける
                                Exit Do
                            End If

                            '２．開始タグ~終端タグまでを描画
                            drawString = NewTexts(i + scrollPosition).Substring(endStrPos + 1, glayPosition - endStrPos - 1)
                            ' Tagged text takes the tag's colour; every other segment uses
                            ' PaperColor.
                            MyColor = System.Drawing.ColorTranslator.FromHtml("#" & ColorStr)
                            textRect.Size = New SizeF(myGraphic.MeasureString(drawString, myFont, 1000, strFormat))
                            textRect.Size = New SizeF(textRect.Width + words, textRect.Height)
                            DrawLine(myGraphic, textRect, drawString, MyColor)
                            textRect.Location = New PointF(textRect.Left + Helpers.MeasureTextWidth(myGraphic, myFont, drawString) + lines, textRect.Top)

                            '１からのループで 終端タグ~開始タグを描画
                            drawStrLength = NewTexts(i + scrollPosition).IndexOf(startStrings, glayPosition)
                            lastLength = glayPosition + endStrings.Length
                            '文字列の終端まで表示する。
                            If (drawStrLength = -1) AndAlso (lastLength < NewTexts(i + scrollPosition).Length) Then
                                drawString = NewTexts(i + scrollPosition).Substring(lastLength, NewTexts(i + scrollPosition).Length - lastLength)
                                textRect.Size = New SizeF(myGraphic.MeasureString(drawString, myFont, 1000, strFormat))
                                textRect.Size = New SizeF(textRect.Width + words, textRect.Height)
                                DrawLine(myGraphic, textRect, drawString, appArgs.Style.PaperColor)
                                textRect.Location = New PointF(textRect.Left + Helpers.MeasureTextWidth(myGraphic, myFont, drawString) + lines, textRect.Top)
                            End If
                        Loop
                    Else
                        'ColorPickerタグが見つからなかった場合、出力可能領域の末端まで描画して次行へ
                        textRect.Size = New Size(Me.Size.Width - 1, myFont.Height + 2)
                        ' A line without tags is drawn whole in a rectangle spanning the control
                        ' width.
                        DrawLine(myGraphic, textRect, NewTexts(i + scrollPosition), appArgs.Style.PaperColor)
                    End If
                End If
            End If
        Next

        myFont.Dispose()
        strFormat.Dispose()

        ' Refresh repaints at once, so each animation frame appears even though the caller then
        ' sleeps on the same thread.
        DisplayBox.Refresh()
    End Sub
#End Region

#End Region

#Region "画面表示"
    ''' <summary>文字を表示する関数</summary>
    ''' <param name="str">文字列</param>
    Private Sub WorkType(ByRef str As String)
        ' CRLF is turned into a null char so Split can cut on one character; a lone CR or LF stays
        ' inside its line.
        Dim strTex() As String = str.Replace(vbCrLf, vbNullChar).Split(vbNullChar)
        Dim myGraphic As Graphics
        ' NewTexts is replaced, sized exactly to the new lines.
        ReDim NewTexts(strTex.Length - 1)
        appArgs.LineCount = strTex.Length
        For i As Integer = 0 To strTex.Length - 1
            NewTexts(i) = strTex(i)
        Next
        myGraphic = Graphics.FromImage(DisplayBox.Image)
        myGraphic.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Text of at most VisibleLines \ 2 lines is drawn once, pushed down so its last line is on
        ' the bottom row: 3 lines in 10 rows leave 7 blank rows and use rows 7 to 9.
        If appArgs.VisibleLines \ 2 > strTex.Length - 1 Then
            TitleType(myGraphic, 0, appArgs.VisibleLines - strTex.Length)
        Else
            ' Longer text starts with its head in the lower half of the control.
            TitleType(myGraphic, 0, appArgs.VisibleLines \ 2)

            System.Threading.Thread.Sleep(appArgs.ScrollDelay)

            Dim rangeEndPosition As Integer = 0
            Dim bottomBlankLine As Integer = 0
            For i As Integer = 1 To strTex.Length - (appArgs.VisibleLines \ 2)
                '表示領域の末端位置を計算する。
                If (appArgs.VisibleLines \ 2) + i < appArgs.VisibleLines Then
                    rangeEndPosition = 0
                Else
                    ' Number of lines already scrolled off the top; zero until the text reaches
                    ' the top row.
                    rangeEndPosition = (appArgs.VisibleLines \ 2) + i - appArgs.VisibleLines
                End If

                bottomBlankLine = (appArgs.VisibleLines \ 2) - i
                '空行が負数なら０で考える。
                If bottomBlankLine < 0 Then
                    bottomBlankLine = 0
                End If

                '初行がスクロールアウトしたことを考慮して、フォントを更に出力する。
                TitleType(myGraphic, rangeEndPosition, bottomBlankLine)
                System.Threading.Thread.Sleep(appArgs.ScrollDelay)
            Next
        End If
        myGraphic.Dispose()
    End Sub

    ''' <summary>表示中の文字に追加してスクロールする</summary>
    ''' <param name="str">文字列</param>
    Private Sub InitScroll(ByRef str As String)
        ' The new lines follow the kept ones and come in one per ScrollDelay, with the newest line
        ' on the bottom row and the oldest scrolling out at the top.
        Dim strTex() As String = str.Replace(vbCrLf, vbNullChar).Split(vbNullChar)
        ' Lines already shown stay in NewTexts; the new ones go after them.
        Dim oldCount As Integer = appArgs.LineCount
        ReDim Preserve NewTexts(oldCount + strTex.Length - 1)
        For i As Integer = 0 To strTex.Length - 1
            NewTexts(oldCount + i) = strTex(i)
        Next
        appArgs.LineCount = oldCount + strTex.Length

        Dim myGraphic As Graphics = Graphics.FromImage(DisplayBox.Image)
        myGraphic.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        For shown As Integer = oldCount + 1 To appArgs.LineCount
            If shown < appArgs.VisibleLines Then
                TitleType(myGraphic, 0, appArgs.VisibleLines - shown)
            Else
                TitleType(myGraphic, shown - appArgs.VisibleLines)
            End If
            System.Threading.Thread.Sleep(appArgs.ScrollDelay)
        Next
        myGraphic.Dispose()
    End Sub

    ''' <summary>文字を表示する関数</summary>
    ''' <param name="str">文字列</param>
    Private Sub LineType(ByRef str As String)
        Dim strTex() As String = str.Replace(vbCrLf, vbNullChar).Split(vbNullChar)
        Dim i As Integer
        Dim myGraphic As Graphics
        ' Replaces any previous text.
        ReDim NewTexts(strTex.Length - 1)

        For i = 0 To strTex.Length - 1
            NewTexts(i) = strTex(i)
        Next

        myGraphic = Graphics.FromImage(DisplayBox.Image)
        myGraphic.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        appArgs.LineCount = strTex.Length

        ' Clickable text is drawn from the first line on the top row, with no blank rows and no
        ' animation.
        TitleType(myGraphic, 0)


        If appArgs.VisibleLines < appArgs.LineCount Then
            appArgs.IsScrollable = True
            ' New text always starts scrolled to the top.
            appArgs.Scroll.Position = 0
            appArgs.Scroll.LastPosition = 0
            Dim Sizes As Single
            Sizes = CSng(appArgs.VisibleLines / appArgs.LineCount)
            ScrollBar.Location = New Point(Me.Size.Width - appArgs.ScrollbarWidth - 1, appArgs.Accent.AccentWidth)
            ' Bar height is the inner height scaled by the visible fraction: height 202, border 1,
            ' 10 rows and 40 lines give 200 × 0.25 = 50 pixels.
            ScrollBar.Size = New Size(appArgs.ScrollbarWidth, (Me.Size.Height - appArgs.Accent.AccentWidth * 2) * Sizes)
            If ScrollBar.Size.Height < 10 Then
                ScrollBar.Size = New Size(ScrollBar.Size.Width, 10)
                ' With the 10-pixel minimum, the remaining travel is spread over LineCount - 1
                ' lines.
                appArgs.ScrollStep = CSng(CDbl(Me.Size.Height - ScrollBar.Size.Height) / CDbl(appArgs.LineCount - 1))
            Else
                ' Remaining travel over LineCount + 1 - VisibleLines lines; the example above
                ' gives (202 - 50) / 31 ≈ 4.9 pixels per line.
                appArgs.ScrollStep = CSng(CDbl(Me.Size.Height - ScrollBar.Size.Height) / CDbl(appArgs.LineCount + 1 - appArgs.VisibleLines))
            End If
            ScrollBar.Visible = True
        Else
            appArgs.IsScrollable = False
            ScrollBar.Visible = False
        End If

        myGraphic.Dispose()
    End Sub

    ''' <summary>文字を表示する関数</summary>
    ''' <param name="str">文字列</param>
    Public Sub SetText(ByVal str As String)
        ' Empty input leaves both the text and the display unchanged.
        If str = "" Then Exit Sub
        If appArgs.Mode = ReportMode.Clickable Then
            LineType(str)
        Else
            ' On the first call or after ResetContent the text animates from scratch; otherwise it
            ' is appended to the text already scrolling.
            If appArgs.LineCount = 0 Then
                WorkType(str)
            Else
                InitScroll(str)
            End If
        End If
    End Sub

    ''' <summary>初期化</summary>
    Private Sub InitialDrawing()
        Dim myGraphic As Graphics = Graphics.FromImage(DisplayBox.Image)
        Dim myBitmap As Bitmap = appArgs.Style.Buffer
        ' Copies the clean background over the whole surface, wiping the previous frame's text.
        myGraphic.DrawImage(myBitmap, 0, 0, New Rectangle(0, 0, Me.Size.Width, Me.Size.Height), GraphicsUnit.Pixel)
        ' The border is drawn over the background, so text drawn afterwards lies on top of it.
        Helpers.DrawBorder(myGraphic, Me.Size.Width, Me.Size.Height, appArgs.Accent.AccentWidth, appArgs.Accent.AccentColor)
        myGraphic.Dispose()
    End Sub

    ''' <summary>ためてた文字を抹消します</summary>
    Public Sub ResetContent()
        appArgs.Cursor = 0
        ' LineCount 0 makes TitleType draw no lines and makes the next Scrollable SetText start
        ' fresh; NewTexts keeps its entries until they are overwritten.
        appArgs.LineCount = 0
        appArgs.IsScrollable = False
        ' Wheel scrolling stays off until the mouse moves over the control again.
        appArgs.IsHovered = False
        InitialDrawing()
        ScrollBar.Visible = False
        DisplayBox.Refresh()
    End Sub

#End Region

#Region "EventMethod"
    ''' <summary>マウスクリック</summary>
    Private Sub Disp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.Click
        ' Clicks raise Clicked only in Clickable mode; in Scrollable mode they are ignored.
        If appArgs.Mode = ReportMode.Clickable Then
            RaiseEvent Clicked()
        End If
    End Sub

    ''' <summary>マウスが離れた時</summary>
    Private Sub Disp_MouseLeaveEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.MouseLeave
        appArgs.IsHovered = False
    End Sub

    ''' <summary>マウスＭＯＶＥ時にマウスイベントが発生するかどうかを決める</summary>
    Private Sub Disp_MouseMoveEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseMove
        If appArgs.Mode <> ReportMode.Scrollable Then
            ' Without scrollable text the wheel is never armed.
            If appArgs.IsScrollable = False Then Exit Sub
            ' Focus is taken so that DisplayBox receives MouseWheel events.
            DisplayBox.Focus()
            appArgs.IsHovered = True
        End If
    End Sub
    ''' <summary>マウスドラッグイベント</summary>
    Private Sub ScrollBar_MouseDownEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBar.MouseDown
        'スクロールバードラッグ中のフラグON
        appArgs.Scroll.IsDragging = True
        'ドラッグ開始時のマウスY座標を取得
        appArgs.Scroll.DragStartY = e.Y
    End Sub

    ''' <summary>マウスMOVEイベント</summary>
    Private Sub ScrollBar_MouseMoveEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBar.MouseMove

        'フラグチェック
        If appArgs.Scroll.IsDragging = False Then Exit Sub
        ' Cursor position in DisplayBox coordinates, the same space as ScrollBar.Location since
        ' the bar is its child.
        Dim pos As Point = DisplayBox.PointToClient(Cursor.Position)
        ' New bar top is pointer Y minus the grab offset; tops at or above AccentWidth, or beyond
        ' Height minus bar height, are ignored and the bar stays where it was.
        If (pos.Y - appArgs.Scroll.DragStartY) > appArgs.Accent.AccentWidth Then
            '表示位置をマウスの高さに合わせる
            If (pos.Y - appArgs.Scroll.DragStartY) <= (Me.Size.Height - ScrollBar.Size.Height) Then
                ScrollBar.Location = New Point(ScrollBar.Location.X, CSng(pos.Y - appArgs.Scroll.DragStartY))
                'スクロール位置を算出
                appArgs.Scroll.Position = CInt(Fix((ScrollBar.Location.Y - appArgs.Accent.AccentWidth) / appArgs.ScrollStep))
                ' Keeps the last page full: the top line never goes past LineCount - VisibleLines.
                If appArgs.LineCount < appArgs.Scroll.Position + appArgs.VisibleLines Then
                    appArgs.Scroll.Position = appArgs.LineCount - appArgs.VisibleLines
                End If

                '再表示処理
                If appArgs.Scroll.Position <> appArgs.Scroll.LastPosition Then
                    Dim myGraphic As Graphics = Graphics.FromImage(DisplayBox.Image)
                    TitleType(myGraphic, appArgs.Scroll.Position)
                    DisplayBox.Refresh()
                    appArgs.Scroll.LastPosition = appArgs.Scroll.Position
                    myGraphic.Dispose()
                End If

            End If
        End If
    End Sub

    ''' <summary>マウスドラッグ後にボタンを離した時のイベント</summary>
    Private Sub ScrollBar_MouseUpEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBar.MouseUp
        appArgs.Scroll.IsDragging = False
        ' When the drag ended on the first or last page, the bar is placed flush against the top
        ' or bottom border.
        If appArgs.Scroll.Position = 0 Then
            ScrollBar.Location = New Point(ScrollBar.Location.X, appArgs.Accent.AccentWidth)
        ElseIf appArgs.Scroll.Position = appArgs.LineCount - appArgs.VisibleLines Then
            ScrollBar.Location = New Point(ScrollBar.Left, Me.Size.Height - ScrollBar.Height - appArgs.Accent.AccentWidth)
        End If

    End Sub

    ''' <summary>マウスホイールの操作</summary>
    Private Sub Disp_MouseWheelEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseWheel

        ' Only active after MouseMove has set IsHovered; leaving the control clears it.
        If appArgs.IsHovered Then

            Dim MyGraphic As Graphics

            ' Negative Delta is a downward turn; each event moves one line whatever the size of
            ' Delta.
            If e.Delta < 0 Then '下
                ' Compared with one past the last start line, so on the last page the next branch
                ' clamps again and redraws.
                If appArgs.Scroll.Position <> appArgs.LineCount - appArgs.VisibleLines + 1 Then
                    '下までスクロールできる場合
                    If appArgs.LineCount <= appArgs.VisibleLines + appArgs.Scroll.Position + 1 Then
                        'バーの修正
                        appArgs.Scroll.Position = appArgs.LineCount - appArgs.VisibleLines
                        ScrollBar.Location = New Point(ScrollBar.Location.X, Me.Size.Height - ScrollBar.Size.Height)
                    Else
                        appArgs.Scroll.Position = appArgs.Scroll.Position + 1
                        ' Bar top = AccentWidth + step × position, truncated; position 3 with step
                        ' 4.9 gives 1 + 14 = 15.
                        ScrollBar.Location = New Point(ScrollBar.Location.X, CSng(appArgs.Accent.AccentWidth + _
                                                                                 Fix(appArgs.ScrollStep * appArgs.Scroll.Position)))
                    End If
                Else
                    Exit Sub
                End If
            Else
                If appArgs.Scroll.Position <> 0 Then
                    '上までスクロールできる場合
                    If appArgs.Scroll.Position - 1 <= 0 Then
                        appArgs.Scroll.Position = 0
                        ScrollBar.Location = New Point(ScrollBar.Location.X, appArgs.Accent.AccentWidth)
                    Else
                        appArgs.Scroll.Position = appArgs.Scroll.Position - 1
                        ScrollBar.Location = New Point(ScrollBar.Location.X, CSng(appArgs.Accent.AccentWidth + _
                                                                                 Fix(appArgs.ScrollStep * appArgs.Scroll.Position)))
                    End If
                Else
                    '上につき不可
                    Exit Sub
                End If
            End If
            'スクロール位置更新
            MyGraphic = Graphics.FromImage(DisplayBox.Image)
            ' Redraws the frame from the new start line.
            TitleType(MyGraphic, appArgs.Scroll.Position)
            MyGraphic.Dispose()
            DisplayBox.Refresh()

        End If

    End Sub

#End Region

End Class
