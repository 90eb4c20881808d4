' Flattens a PictureBox and its visible child controls into one bitmap, builds drag and cursor
' icons from pictures, and provides a dialog drawn over a base picture. CaptureToBitmap starts
' from the picture box image and paints each visible child at its own offset, choosing where the
' child's pixels come from by control name or type. DialogOverlay is constructed first, which adds
' a full-size picture box to the form and keeps a clean copy of the base picture. A Show method
' then draws text and adds its input control, and the OK or Cancel label raises Closed after
' recording the result, which callers read through IsConfirmed and GetResultText. SystemHelpers
' formats the assembly version and lists files in a folder.
Imports System.IO  'Directory（ディレクトリ/フォルダ） , File

Module ControlCapture

    'グラフィカル表示＋保存
    Function CaptureToBitmap(ByRef p As PictureBox) As Bitmap
        ' The result has the picture box's own size, so any part of a child control that extends
        ' past its edges is cut off.
        Dim cBMP As New Bitmap(p.Width, p.Height)
        Dim g As Graphics = Graphics.FromImage(cBMP)

        ' The base image goes down first so children land on top of it; the source rectangle takes
        ' only the top-left area of the image matching the box size, at pixel scale.
        g.DrawImage(p.Image, 0, 0, _
            New Rectangle(0, 0, p.Width, p.Height), GraphicsUnit.Pixel)

        ' Children are painted in Controls collection order, so a child later in the collection
        ' covers an earlier one wherever they overlap in the capture.
        For Each c As Control In p.Controls
            If c.Visible Then
                ' Custom controls are recognised by Name, not by type, so one of these controls
                ' given another name falls to Case Else and is drawn only if it is exactly a
                ' PictureBox or Label.
                Select Case c.Name
                    Case "ucGraphicalButton"
                        With CType(c, MenuButton)
                            g.DrawImage(.MyBitMap, .Left, .Top, _
                            New Rectangle(0, 0, .Width, .Height), GraphicsUnit.Pixel)
                        End With
                    Case "ucGraphicalGraph"
                        With CType(c, GraphicalGraph)
                            g.DrawImage(.MyBM, .Left, .Top, _
                            New Rectangle(0, 0, .Width, .Height), GraphicsUnit.Pixel)
                        End With
                    Case "ucGraphicalGrid"
                        With CType(c, GraphicalGridControl)
                            ' RenderedImage and Snapshot hand back a bitmap that this code
                            ' disposes once drawn, while the cached bitmaps read in the other
                            ' cases are drawn and left alone.
                            Dim cBitmap As Bitmap = .RenderedImage
                            g.DrawImage(cBitmap, .Left, .Top, _
                            New Rectangle(0, 0, .Width, .Height), GraphicsUnit.Pixel)
                            cBitmap.Dispose()
                        End With
                    Case "ucGraphicalLabel"
                        With CType(c, GraphicalLabel)
                            g.DrawImage(.gBg, .Left, .Top, _
                            New Rectangle(0, 0, .Width, .Height), GraphicsUnit.Pixel)
                        End With
                    Case "ucGraphicalReport"
                        With CType(c, ReportControl)
                            Dim cBitmap As Bitmap = .Snapshot
                            g.DrawImage(cBitmap, .Left, .Top, _
                            New Rectangle(0, 0, .Width, .Height), GraphicsUnit.Pixel)
                            cBitmap.Dispose()
                        End With
                    Case "ucGraphicalSlider"
                        With CType(c, SliderControl)
                            g.DrawImage(.MyBitMap, .Left, .Top, _
                            New Rectangle(0, 0, .Width, .Height), GraphicsUnit.Pixel)
                        End With
                    Case Else
                        ' The type must match exactly, so a class derived from PictureBox or Label
                        ' is not captured.
                        If c.GetType Is GetType(PictureBox) Then
                            With CType(c, PictureBox)
                                g.DrawImage(.Image, .Left, .Top, _
                                New Rectangle(0, 0, .Width, .Height), GraphicsUnit.Pixel)
                            End With
                        ElseIf c.GetType Is GetType(Label) Then
                            With CType(c, Label)
                                ' A plain Label has no cached picture, so it renders itself into a
                                ' temporary bitmap of its own size, which is disposed once drawn.
                                Dim childBitMap As New Bitmap(.Width, .Height)
                                .DrawToBitmap(childBitMap, New Rectangle(0, 0, .Width, .Height))
                                g.DrawImage(childBitMap, .Left, .Top, _
                                    New Rectangle(0, 0, .Width, .Height), GraphicsUnit.Pixel)
                                childBitMap.Dispose()
                            End With
                        End If
                End Select
            End If
        Next

        g.Dispose()
        ' The caller owns the returned bitmap and must dispose it.
        Return cBMP
    End Function

    ''' <summary>
    ''' Drag cursor icon from a picture drawn at size x size. effect is 0 for copy, 1 for move and
    ''' 2 where nothing can be dropped, which darkens the picture by half. cornerClear makes the
    ''' top-left pixel's colour transparent. The caller frees the handle with DestroyIcon.
    ''' </summary>
    Function CreateDragIcon(ByVal bmp As Bitmap, ByVal effect As Integer, ByVal size As Integer, ByVal cornerClear As Boolean) As Icon
        ' The picture is scaled onto a square size by size canvas, so a non-square source is
        ' stretched to fit.
        Dim iconBM As New Bitmap(size, size)
        Using g As Graphics = Graphics.FromImage(iconBM)
            g.DrawImage(bmp, 0, 0, size, size)
        End Using
        If cornerClear Then Helpers.MakeCornerColorTransparent(iconBM)
        If effect = 2 Then
            ' The blend returns a new bitmap, so the undarkened one is disposed and replaced;
            ' effects 0 and 1 both leave the picture as drawn.
            Dim dark As Bitmap = Helpers.BlendRegionToNewBitmap(iconBM, 0, 0, size, size, Color.Black, 50)
            iconBM.Dispose()
            iconBM = dark
        End If
        ' GetHicon builds a separate unmanaged icon from the pixels, which is why the bitmap can
        ' be disposed straight after.
        Dim ico As Icon = Icon.FromHandle(iconBM.GetHicon())
        iconBM.Dispose()
        Return ico
    End Function
    ''' <summary>
    ''' Gives the same result as CreateDragIcon, passing all four arguments through unchanged.
    ''' </summary>
    Function CreateCursorIcon(ByVal bmp As Bitmap, ByVal effect As Integer, ByVal size As Integer, ByVal cornerClear As Boolean) As Icon
        Return CreateDragIcon(bmp, effect, size, cornerClear)
    End Function
    ''' <summary>
    ''' Also passes all four arguments through to CreateDragIcon unchanged.
    ''' </summary>
    Function agb(ByVal bmp As Bitmap, ByVal effect As Integer, ByVal size As Integer, ByVal cornerClear As Boolean) As Icon
        Return CreateDragIcon(bmp, effect, size, cornerClear)
    End Function

    ''' <summary>
    ''' Draws a dialog into the base picture inside the rectangle given by pos and sz, with OK and
    ''' Cancel labels at its bottom-right; whichever Show method is called adds a text box, slider
    ''' or grids, whose event handlers keep selectOrg and the enabled state of OK in step.
    ''' </summary>
    Public Class DialogOverlay
        ''' <summary>
        ''' Raised by both labels; resultValue is set before raising, so a handler can call
        ''' IsConfirmed straight away.
        ''' </summary>
        Public Event Closed As ClosedHandler
        Private WithEvents Disp As PictureBox
        ''' <summary>
        ''' The result returned by GetResultText: the slider value, the chosen column value or
        ''' values from the grid, or the typed text; handlers empty it whenever the current input is
        ''' not acceptable.
        ''' </summary>
        Private selectOrg As String
        Private WithEvents cList As GraphicalGridControl
        Private WithEvents cSubList As GraphicalGridControl
        Private WithEvents cSlider As SliderControl
        Private WithEvents cText As TextBox
        Private WithEvents lblOK As Label
        Private WithEvents lblCancel As Label
        ''' <summary>
        ''' Untouched copy of the base picture, used by putPrice to paint over the previous price
        ''' text before drawing the new one.
        ''' </summary>
        Private msBM1 As Bitmap
        ''' <summary>
        ''' Template for the slider's price text; every occurrence of the words count and price in
        ''' it is replaced.
        ''' </summary>
        Private seletchMsg As String = ""
        ''' <summary>
        ''' Unit price multiplied by the slider value in putPrice.
        ''' </summary>
        Private cPrice As Integer = 0
        ''' <summary>
        ''' Header of the grid column whose cells become the result; ShowList sets it, and
        ''' ShowTwoLists empties it so its grids never set a result.
        ''' </summary>
        Private Unit As String
        ''' <summary>
        ''' Longest text accepted in the text box, counted in characters.
        ''' </summary>
        Private maxLength As Integer
        Private resultValue As DialogResult
        ''' <summary>
        ''' orgX, orgY and orgSize give the dialog rectangle inside the base picture; every drawn
        ''' position is offset by them.
        ''' </summary>
        Private orgX As Integer
        Private orgY As Integer
        Private orgSize As Size

        Public Function IsConfirmed() As Boolean
            ' True only after OK was clicked; before any click resultValue holds its default
            ' value, which is not OK.
            If resultValue = DialogResult.OK Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Function GetResultText() As String
            ' Returns Nothing until one of the input handlers has assigned selectOrg.
            Dim ret As String = selectOrg
            Return ret
        End Function
        Public Sub ReleaseBitmap()
            msBM1.Dispose()
            ' Callers dispose the shown picture; hidden, the spent overlay is never painted again.
            Disp.Visible = False
        End Sub
        ''' <summary>
        ''' Disp covers the form from its top-left corner at the base picture's size and shows
        ''' baseBM itself, so the Show methods draw straight into the caller's bitmap.
        ''' </summary>
        Public Sub New(f As Form, pos As Point, sz As Size, baseBM As Bitmap, Optional OKstr As String = "はい", Optional Cancelstr As String = "いいえ")
            Unit = 0
            ' Default text limit of 10 characters; ShowMessage replaces it when it adds a text
            ' box.
            maxLength = 10
            orgSize = sz
            orgX = pos.X
            orgY = pos.Y

            Disp = New PictureBox
            With Disp
                .Location = New Point(0, 0)
                .Size = New Size(baseBM.Width, baseBM.Height)
                .Image = baseBM
                .Enabled = True
            End With

            f.Controls.Add(Disp)
            ' The control whose mouse handler opens this dialog keeps the mouse captured under Mono
            ' until that handler returns; taking the capture and letting it go frees the mouse.
            Disp.Capture = True
            Disp.Capture = False

            ' The clean copy is taken here, before any Show method draws text into the shared
            ' picture.
            msBM1 = New Bitmap(baseBM.Width, baseBM.Height)
            Dim g1 As Graphics = Graphics.FromImage(msBM1)

            g1.DrawImage(Me.Disp.Image, 0, 0, _
                New Rectangle(0, 0, baseBM.Width, baseBM.Height), GraphicsUnit.Pixel)

            g1.Dispose()


            lblOK = New Label
            With lblOK
                ' Placed relative to the dialog rectangle: with pos (100, 50) and sz (400, 200),
                ' OK sits at (320, 215) and Cancel at (415, 215), each 75 by 25.
                .Location = New Point(pos.X + sz.Width - 180, pos.Y + sz.Height - 35)
                .Size = New Size(75, 25)
                .Font = New Font("MS UI Gothic", 14)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .Text = OKstr
                ' The transparent background lets the drawn dialog behind the label show through
                ' around the text.
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleCenter

                .Visible = True
                .Enabled = True
            End With
            ' Added to Disp rather than to the form, so their positions are in Disp's coordinates
            ' and they sit over its picture.
            Disp.Controls.Add(lblOK)

            lblCancel = New Label
            With lblCancel
                .Location = New Point(pos.X + sz.Width - 85, pos.Y + sz.Height - 35)
                .Size = New Size(75, 25)
                .Font = New Font("MS UI Gothic", 14)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .Text = Cancelstr
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleCenter
            End With
            Disp.Controls.Add(lblCancel)

        End Sub

        ''' <summary>
        ''' ocS shows Cancel, and ixF adds a text box limited to len characters and prefilled with
        ''' initStr; without ixF, OK keeps its enabled state and the dialog is a plain message.
        ''' </summary>
        Public Sub ShowMessage(ByVal msg As String, Optional ByVal ocS As Boolean = False, Optional ByVal ixF As Boolean = False, Optional ByVal len As Integer = 10, Optional ByVal initStr As String = "")
            Dim oFont As New Font("MS UI Gothic", 14)

            Dim tdr As Drawing.Graphics = Graphics.FromImage(Disp.Image)
            ' The message is drawn permanently into the shared picture, 20 pixels in from the
            ' dialog's top-left corner.
            Helpers.DrawColorTaggedText(tdr, msg, oFont, Color.White, 20 + orgX, 20 + orgY)
            oFont.Dispose()
            tdr.Dispose()
            Disp.Refresh()

            lblCancel.Visible = ocS

            If ixF Then
                cText = New TextBox()

                maxLength = len
                With cText
                    .Font = New Font("MS UI Gothic", 14)
                    .Text = initStr
                    ' The box sits 100 pixels above the dialog's bottom edge and 50 pixels in from
                    ' each side.
                    .Location = New Point(50 + orgX, orgY + orgSize.Height - 100)
                    .Size = New Size(orgSize.Width - 100, 25)
                    .ImeMode = System.Windows.Forms.ImeMode.[On]
                    .Visible = True
                End With
                Disp.Controls.Add(cText)

                ' Setting a non-empty Text above already ran OKEnable through the WithEvents
                ' handler, which filled selectOrg; this line then sets OK from emptiness alone.
                If initStr = "" Then
                    lblOK.Enabled = False
                Else
                    lblOK.Enabled = True
                End If
            End If

            With Disp
                .Visible = True

                ' BringToFront lifts the overlay above the form's other controls.
                .BringToFront()
            End With
        End Sub

        ''' <summary>
        ''' Draws four texts and adds no input control, and Cancel is hidden; defValue here is a
        ''' vertical offset within the dialog, for example orgY 50 and defValue 120 put unitStr and
        ''' priceStr at y 170.
        ''' </summary>
        Public Sub ShowFourTexts(ByVal msg As String, ByVal defValue As Integer, ByVal unitStr As String, ByVal priceStr As String, ByVal titleStr As String)
            Dim oFont As New Font("MS UI Gothic", 14)

            Dim tdr As Drawing.Graphics = Graphics.FromImage(Disp.Image)
            Helpers.DrawColorTaggedText(tdr, msg, oFont, Color.White, 20 + orgX, 20 + orgY)
            Helpers.DrawColorTaggedText(tdr, unitStr, oFont, Color.White, 10 + orgX, defValue + orgY)
            ' priceStr starts at the horizontal middle of the dialog, so a 400-wide dialog at orgX
            ' 100 puts it at x 300.
            Helpers.DrawColorTaggedText(tdr, priceStr, oFont, Color.White, orgX + orgSize.Width \ 2, defValue + orgY)

            Helpers.DrawColorTaggedText(tdr, titleStr, oFont, Color.White, 20 + orgX, orgY + orgSize.Height - 80)
            oFont.Dispose()
            tdr.Dispose()
            Disp.Refresh()

            lblCancel.Visible = False

            With Disp
                .Visible = True

                .BringToFront()
            End With
        End Sub

        ''' <summary>
        ''' defValue is the starting value, initValue the unit price and unitStr the price template
        ''' that putPrice fills in.
        ''' </summary>
        Public Sub ShowSlider(ByVal msg As String, ByVal defValue As Integer, ByVal MaxValue As Integer, ByVal MinValue As Integer, ByVal unitStr As String, ByVal initValue As Integer)
            Dim oFont As New Font("MS UI Gothic", 14)

            Dim tdr As Drawing.Graphics = Graphics.FromImage(Disp.Image)
            Helpers.DrawColorTaggedText(tdr, msg, oFont, Color.White, 20 + orgX, 20 + orgY)

            cSlider = New SliderControl(New Point(50 + orgX, orgY + orgSize.Height - 100), New Size(orgSize.Width - 100, 20))
            With cSlider
                .selectF = True
                .MaxValue = MaxValue
                .MinValue = MinValue
                .Enabled = True
                .Visible = True
                .setValue(Disp.Image, defValue)
            End With
            Disp.Controls.Add(cSlider)
            seletchMsg = unitStr
            cPrice = initValue

            oFont.Dispose()
            tdr.Dispose()

            ' Draws the price for the starting value before the overlay is shown.
            putPrice(defValue)
            Disp.Refresh()

            ' OK starts disabled at or below the minimum; changeValue keeps applying the same rule
            ' as the slider moves.
            If defValue <= MinValue Then
                lblOK.Enabled = False
            End If

            With Disp
                .Visible = True

                .BringToFront()
            End With
        End Sub

        ''' <summary>
        ''' sortIndex names the column whose values form the result, sortRevS turns on checking of
        ''' several rows, cls shows Cancel and fontSize sets how many rows are visible.
        ''' </summary>
        Public Sub ShowList(ByVal msg As String, ByVal ListData As ArrayList, ByVal SortData As String, ByVal sortIndex As String, Optional ByVal sortRevS As Boolean = False, Optional ByVal cls As Boolean = True, Optional ByVal fontSize As Integer = 10)
            Unit = sortIndex

            Dim oFont As New Font("MS UI Gothic", 14)
            Dim tdr As Drawing.Graphics = Graphics.FromImage(Disp.Image)
            Helpers.DrawColorTaggedText(tdr, msg, oFont, Color.White, 20 + orgX, 20 + orgY)

            ' The grid sits 50 pixels in and 70 pixels down from the dialog's corner and is drawn
            ' over Disp.Image.
            cList = New GraphicalGridControl(New Point(50 + orgX, 70 + orgY), Disp.Image, False)

            With cList
                .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
                .CheckEnabled = sortRevS
                .VisibleRows = fontSize

                .LoadGrid(Screens.Tables.Parse(SortData), ListData, True)

                .Visible = True
                .Enabled = True
            End With
            Disp.Controls.Add(cList)

            ' OK waits until a row selection in cList_setValue produces a result.
            lblOK.Enabled = False

            lblCancel.Visible = cls

            oFont.Dispose()
            tdr.Dispose()
            Disp.Refresh()

            With Disp
                .Visible = True

                .BringToFront()
            End With
        End Sub

        ''' <summary>
        ''' Shows up to two grids side by side, the right one at x halfline within the dialog, and a
        ''' list with no entries gets no grid; OK is enabled at once and Cancel hidden.
        ''' </summary>
        Public Sub ShowTwoLists(ByVal msg As String, _
                             ByVal ListData As ArrayList, ByVal LData As String, ByVal RListData As ArrayList, ByVal RData As String, _
                             ByVal halfline As Integer, Optional ByVal fontSize As Integer = 10)
            Dim oFont As New Font("MS UI Gothic", 14)
            Dim tdr As Drawing.Graphics = Graphics.FromImage(Disp.Image)
            ' An empty Unit makes cList_setValue leave selectOrg empty, so these grids never set a
            ' result.
            Unit = ""
            Helpers.DrawColorTaggedText(tdr, msg, oFont, Color.White, 20 + orgX, 20 + orgY)

            If ListData.Count > 0 Then
                cList = New GraphicalGridControl(New Point(50 + orgX, 70 + orgY), Disp.Image, False)

                With cList
                    .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
                    .CheckEnabled = False
                    .VisibleRows = fontSize

                    .LoadGrid(Screens.Tables.Parse(LData), ListData, True)

                    .Visible = True
                    .Enabled = True
                End With
                Disp.Controls.Add(cList)
            End If

            If RListData.Count > 0 Then
                cSubList = New GraphicalGridControl(New Point(halfline + orgX, 70 + orgY), Disp.Image, False)

                With cSubList
                    .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
                    .CheckEnabled = False
                    .VisibleRows = fontSize

                    .LoadGrid(Screens.Tables.Parse(RData), RListData, True)

                    .Visible = True
                    .Enabled = True
                End With
                Disp.Controls.Add(cSubList)
            End If

            lblOK.Enabled = True

            lblCancel.Visible = False

            oFont.Dispose()
            tdr.Dispose()
            Disp.Refresh()

            With Disp
                .Visible = True

                .BringToFront()
                .Focus()

                ' DoEvents lets the form process waiting messages, so the overlay is painted
                ' before this method returns.
                Application.DoEvents()
            End With
        End Sub

        ''' <summary>
        ''' Example: template "count x price", cPrice 120 and n 3 give "3 x 360".
        ''' </summary>
        Private Sub putPrice(ByVal n As Integer)
            Dim msg As String = seletchMsg
            msg = msg.Replace("count", n)
            msg = msg.Replace("price", n * cPrice)

            Dim tdr As Drawing.Graphics = Graphics.FromImage(Disp.Image)
            ' The box is 70 by 25 at x = width - orgX - 100 and y = height - 70 - orgY; for an 800
            ' by 600 picture with orgX 100 and orgY 50 it spans x 600 to 670 and y 480 to 505, and
            ' that area of the clean copy is painted back first to erase the previous number.
            Dim sr As New Rectangle(msBM1.Width - orgX - 100, msBM1.Height - 70 - orgY, 70, 25)
            tdr.DrawImage(msBM1, sr.Left, sr.Top, sr, GraphicsUnit.Pixel)

            Dim rFm As RectangleF = sr
            Dim oFont As New Font("MS UI Gothic", 14)
            ' The text is right-aligned and vertically centred in that box.
            Helpers.DrawAlignedText(tdr, msg, oFont, rFm, Color.White, StringAlignment.Far, StringAlignment.Center, False)

            oFont.Dispose()
            tdr.Dispose()
            Disp.Refresh()
        End Sub

        ''' <summary>
        ''' Each slider change stores the value as the result and redraws the price; OK needs a
        ''' value above MinValue, so with MinValue 0 a value of 0 disables it.
        ''' </summary>
        Private Sub changeValue(ByRef v As Integer, ByRef b As Boolean) Handles cSlider.ValueChanged
            selectOrg = v.ToString
            putPrice(v)

            If v > cSlider.MinValue Then
                lblOK.Enabled = True
            Else
                lblOK.Enabled = False
            End If
        End Sub

        ''' <summary>
        ''' With CheckEnabled False, the result is the chosen column of row r only if that row is
        ''' checked; otherwise OK is disabled.
        ''' </summary>
        Private Sub cList_setValue(ByVal r As Integer, ByVal c As Integer) Handles cList.RowSelected
            selectOrg = ""
            If Unit <> "" Then
                If Not cList.CheckEnabled Then
                    If cList.IsRowChecked(r) Then
                        selectOrg = cList.GetCellValueByHeader(r, Unit)
                        lblOK.Enabled = True
                    Else
                        lblOK.Enabled = False
                    End If
                Else
                    ' With several rows allowed, the column value of every checked row is joined
                    ' with colons, for example rows giving A and C yield "A:C"; the trailing colon
                    ' is cut off, and when no row is checked OK is disabled.
                    selectOrg = ""
                    For rc As Integer = 0 To cList.LastRow
                        If cList.IsRowChecked(rc) Then
                            selectOrg &= cList.GetCellValueByHeader(rc, Unit) & ":"
                        End If
                    Next

                    If selectOrg <> "" Then
                        selectOrg = selectOrg.Substring(0, selectOrg.Length - 1)
                        lblOK.Enabled = True
                    Else
                        lblOK.Enabled = False
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Swallows typed slash, colon, semicolon, full stop, backslash and comma so they never
        ''' reach the text box.
        ''' </summary>
        Private Sub KeyChecked(sender As Object, e As KeyPressEventArgs) Handles cText.KeyPress
            Select Case e.KeyChar
                Case "/"c
                    e.Handled = True
                Case ":"c
                    e.Handled = True
                Case ";"c
                    e.Handled = True
                Case "."c
                    e.Handled = True
                Case "\"c
                    e.Handled = True
                Case ","c
                    e.Handled = True
            End Select
        End Sub

        ''' <summary>
        ''' Keeps selectOrg and the enabled state of OK in step with each edit, and an empty box
        ''' clears both.
        ''' </summary>
        Private Sub OKEnable(sender As Object, e As EventArgs) Handles cText.TextChanged
            If cText.Text <> "" Then
                ' Counts characters; with maxLength 10, an 11-character entry clears the result
                ' and disables OK, as does a pasted entry holding one of the six rejected characters.
                If cText.Text.Count <= maxLength AndAlso cText.Text.IndexOfAny("/:;.\,".ToCharArray()) < 0 Then
                    lblOK.Enabled = True
                    selectOrg = cText.Text
                Else
                    lblOK.Enabled = False
                    selectOrg = ""
                End If
            Else
                lblOK.Enabled = False
                selectOrg = ""
            End If
        End Sub

        ''' <summary>
        ''' Only records the result and raises Closed; the overlay stays on screen until a handler
        ''' calls ReleaseBitmap or otherwise hides it.
        ''' </summary>
        Private Sub lblOK_Click(sender As Object, e As EventArgs) Handles lblOK.Click
            resultValue = Windows.Forms.DialogResult.OK
            RaiseEvent Closed()
        End Sub

        Private Sub lblCancel_Click(sender As Object, e As EventArgs) Handles lblCancel.Click
            resultValue = Windows.Forms.DialogResult.Cancel
            RaiseEvent Closed()
        End Sub

        ''' <summary>
        ''' Both labels turn gold while the mouse is over them and go back to white when it leaves.
        ''' </summary>
        Private Sub lblOK_MouseEnter(sender As Object, e As EventArgs) Handles lblOK.MouseEnter
            lblOK.ForeColor = Color.Gold
        End Sub

        Private Sub lblOK_MouseLeave(sender As Object, e As EventArgs) Handles lblOK.MouseLeave
            lblOK.ForeColor = Color.White
        End Sub

        Private Sub lblCancel_MouseEnter(sender As Object, e As EventArgs) Handles lblCancel.MouseEnter
            lblCancel.ForeColor = Color.Gold
        End Sub

        Private Sub lblCancel_MouseLeave(sender As Object, e As EventArgs) Handles lblCancel.MouseLeave
            lblCancel.ForeColor = Color.White
        End Sub

        ''' <summary>
        ''' Closed handlers take no arguments and read the outcome through IsConfirmed and
        ''' GetResultText.
        ''' </summary>
        Public Delegate Sub ClosedHandler()
    End Class

    ''' <summary>
    ''' Frees the unmanaged icon handle made by GetHicon in CreateDragIcon.
    ''' </summary>
    Public Declare Function DestroyIcon Lib "User32" (ByVal hIcon As IntPtr) As Boolean
End Module

Module SystemHelpers

    ''' <summary>
    ''' Example: version 2.5 with revision 37 gives " ver2.05" by default, "2.05" when ver is False,
    ''' and en appends ".0037".
    ''' </summary>
    Function GetVersionText(Optional ByVal en As Boolean = False, Optional ByVal ver As Boolean = True) As String
        Dim assy As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim rns As String
        Dim ver1 As System.Version = assy.GetName().Version

        If ver Then
            rns = " ver" + CStr(ver1.Major) + "." + ver1.Minor.ToString("00")
        Else
            rns = CStr(ver1.Major) + "." + ver1.Minor.ToString("00")
        End If

        If en Then
            rns += "." + ver1.Revision.ToString("0000")
        End If

        Return rns
    End Function

    ''' <summary>
    ''' Lists the paths of files directly inside dirName whose names match filter, without looking
    ''' into subfolders; the default pattern matches every file.
    ''' </summary>
    Function GetFilePaths(ByVal dirName As String, Optional ByVal filter As String = "*") As String()
        Dim fList() As String = Directory.GetFiles(dirName, filter)

        Return fList
    End Function
End Module
