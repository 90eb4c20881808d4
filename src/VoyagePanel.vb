' Hosts a full-form picture-box screen where the player puts navigators into up to six slots and
' runs one of five schemes chosen by MSelect. 安売り and 流行 target a product row, 詭計 and 索敵 target
' one of eight map squares, and 虚実 needs no target. Each roster change (list click, drag between
' slots, right-click removal, loading a saved set, using an action-point item) recomputes the
' status strip through DispSaleStatus or DispMapStatus, which also set msgselect and msgtxt. The
' 確定 button then runs ShinryakuDenpyo or DenpyoTeian when msgselect is True, or shows msgtxt in a
' modal overlay. Both action routines roll success from seeded dice, charge action points and
' gold, train each member, report through cEventOpen and redraw the mode's view. Modal overlays
' pump messages until cMSG closes, and Disp stays disabled meanwhile so the button handlers ignore
' clicks.
Partial Public Class VoyagePanel

    ''' <summary>
    ''' Raised only by the 港に戻る button, after Disp has been disabled.
    ''' </summary>
    Public Event BackRequested As BackRequestedHandler
    ''' <summary>
    ''' Raised before each modal overlay opens; ActionFinished follows once it closes.
    ''' </summary>
    Public Event ActionStarting As ActionStartingHandler
    Public Event ActionFinished As ActionFinishedHandler

    ''' <summary>
    ''' Full-form surface that parents most controls; its Enabled flag gates ButtonClick and
    ''' MemberTurnSave.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    Private WithEvents cList As GraphicalGridControl
    ''' <summary>
    ''' Shows the rows from GetPromotionRows for the current mode; selecting one sets PbMoveRank.
    ''' </summary>
    Private WithEvents cProductList As GraphicalGridControl
    ''' <summary>
    ''' Slot pictures for the six crew positions; the Tag of each holds its index 0–5, which the
    ''' mouse and drag handlers use to index PbMember.
    ''' </summary>
    Private cPlayer(5) As PictureBox
    ''' <summary>
    ''' Status strip along the bottom; DispSaleStatus and DispMapStatus repaint its whole bitmap
    ''' each time.
    ''' </summary>
    Private cExPlayer As PictureBox
    Private cMap As PictureBox
    Private cMapOver As PictureBox
    Private cMapSquare(7) As PictureBox
    ''' <summary>
    ''' Shared hover panel for crew cards and saved-set previews; several mouse-leave handlers and
    ''' cEventOpen hide it.
    ''' </summary>
    Private cExMapSquare As PictureBox
    ''' <summary>
    ''' Crew id per slot, 0 meaning empty; the action routines and status methods read only slots
    ''' below the Navigators upgrade level.
    ''' </summary>
    Private PbMember(5) As Integer
    ''' <summary>
    ''' Id of the crew member being dragged, set by surfaceDown or cListRowTargeted and read by the
    ''' GiveFeedback handlers to draw the cursor.
    ''' </summary>
    Private PbMove As Integer
    ''' <summary>
    ''' ID of the product row picked in cProductList; 0 means none, and DispProductList resets it so
    ''' 確定 stays blocked until a row is chosen.
    ''' </summary>
    Private PbMoveRank As Integer
    ''' <summary>
    ''' Index 0–7 of the chosen map square, -1 for none. DispMap sets -1; DispFeint sets 0 so the
    ''' PbMoveTurn &gt;= 0 check passes for 虚実, which has no square. Lookups in Screens take
    ''' PbMoveTurn + 1.
    ''' </summary>
    Private PbMoveTurn As Integer
    ''' <summary>
    ''' Index 0 is 港に戻る, 1 is 確定, 2–6 are the five mode buttons.
    ''' </summary>
    Private cMoveButton(6) As MenuButton
    Private cMemberTurnButton(5) As MenuButton
    ''' <summary>
    ''' Current scheme mode, one of the five mode captions; almost every branch in the class
    ''' switches on it.
    ''' </summary>
    Private MSelect As String

    ''' <summary>
    ''' Declared WithEvents so its Closed event reaches cmsgDecision; it is Nothing between dialogs.
    ''' </summary>
    Private WithEvents cMSG As ControlCapture.DialogOverlay
    ''' <summary>
    ''' True while an overlay from cMSG is open; cmsgDecision clears it, which ends the wait loops.
    ''' </summary>
    Private msgon As Boolean = False
    ''' <summary>
    ''' Set by the status methods when every requirement for the current mode holds; ButtonClick
    ''' runs the action only when it is True.
    ''' </summary>
    Private msgselect As Boolean = False
    ''' <summary>
    ''' Reasons collected by the status methods when msgselect is False, shown by ButtonClick
    ''' through AskConfirmation.
    ''' </summary>
    Private msgtxt As String = ""
    ''' <summary>
    ''' Chooses in DispMenPlayer between building a fresh sorter for cList and reusing the one
    ''' already on it.
    ''' </summary>
    Private AllowDenpyo As Boolean = True
    ''' <summary>
    ''' Ten item buttons at the top right; the Tag index picks both the item and the amount of
    ''' action points in btngdMouseUp.
    ''' </summary>
    Private cBtnGd(9) As PictureBox

    ''' <summary>
    ''' Side length in pixels of each map square picture.
    ''' </summary>
    Private Const GridIX As Integer = 48

    ''' <summary>
    ''' Shows message in a modal overlay drawn over a snapshot of Disp and blocks until it closes,
    ''' returning cMSG.IsConfirmed. The wait sleeps 100 ms and pumps messages until cmsgDecision
    ''' clears msgon; Disp stays disabled so ButtonClick and MemberTurnSave return early if a click
    ''' reaches them during the wait.
    ''' </summary>
    Protected Function AskConfirmation(ByVal message As String, ByVal defaultYes As Boolean) As Boolean
        Disp.Enabled = False
        Dim bmp As Bitmap
        Dim pos As Point
        Dim dlgSize As Size
        Dim result As Boolean
        RaiseEvent ActionStarting()
        dlgSize = New Size(640, 480)
        ' Centres the 640×480 dialog on Disp, e.g. a 1280×720 Disp gives (320, 120).
        pos = New Point((Disp.Width - dlgSize.Width) \ 2, (Disp.Height - dlgSize.Height) \ 2)
        ' The snapshot is darkened and framed inside the dialog rectangle before being handed to
        ' the overlay, so the dialog appears over the current screen.
        bmp = ControlCapture.CaptureToBitmap(Disp)
        Helpers.OverlayColorRectangle(bmp, pos, dlgSize, Color.Black, 50)
        Helpers.DrawBitmapBorder(bmp, pos, dlgSize, Color.Gold, 1)
        ' msgon must be True before the wait loop starts; only cmsgDecision sets it back to False.
        msgon = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, pos, dlgSize, bmp, "はい", "いいえ")
        cMSG.ShowMessage(message, defaultYes, False, 10, "")
        Application.DoEvents()
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While msgon
        ' One more pump after the loop lets pending messages from the closing overlay run before
        ' the result is read.
        Application.DoEvents()
        result = cMSG.IsConfirmed()
        ' Bitmap and overlay resources are released here; setting the WithEvents field to Nothing
        ' also detaches its Closed handler.
        bmp.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing
        RaiseEvent ActionFinished()
        ' Repaints the slot cards after the dialog has covered them.
        DispPlayer()
        Disp.Enabled = True
        Return result
    End Function

    ''' <summary>
    ''' Builds the result dialog for an action: message lines at the left, AP and GP reward tiles
    ''' below them, and for each filled slot a crew card with its note lines on the right; notes is
    ''' indexed by slot like PbMember. It then shows the picture modally with the same wait loop as
    ''' AskConfirmation, and afterwards hides the hover panel and, for 流行 and 安売り, redraws the
    ''' product list.
    ''' </summary>
    Private Sub cEventOpen(ByVal message As String, ByVal gold As Integer, ByVal ap As Integer, ByVal notes() As String)
        Dim bmp As Bitmap
        Dim pos As Point
        Dim dlgSize As Size = New Size(800, 480)
        pos = New Point((Disp.Width - dlgSize.Width) \ 2, (Disp.Height - dlgSize.Height) \ 2)
        Dim fnt As Font = New Font("MS UI Gothic", 14.0F)
        Dim count As Integer
        Dim lines() As String
        Dim memberLines() As String
        Dim card As Bitmap
        bmp = ControlCapture.CaptureToBitmap(Disp)
        Helpers.OverlayColorRectangle(bmp, pos, dlgSize, Color.Black, 50)
        Helpers.DrawBitmapBorder(bmp, pos, dlgSize, Color.Gold, 1)
        Using gr As Graphics = Graphics.FromImage(bmp)
            ' CRLF is first turned into CR so either line ending splits the same way; each line
            ' gets a 20-pixel row starting 20 pixels inside the dialog.
            lines = message.Replace(vbCrLf, vbCr).Split(New Char() {ControlChars.Cr})
            For i As Integer = 0 To lines.Count - 1
                Helpers.DrawAlignedText(gr, lines(i), fnt, New RectangleF(pos.X + 20, pos.Y + 20 + i * 20, 360.0F, 20.0F), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Next
            ' count places the reward tiles on a two-column grid: column count Mod 2 at 190-pixel
            ' spacing, row count \ 2 at 70-pixel spacing. AP takes tile 0, so with both rewards GP
            ' lands at tile 1, 190 pixels right on the same row; with no AP, GP takes tile 0.
            count = 0
            If ap > 0 Then
                gr.DrawImage(Screens.Images.GetImage("枠システム"), pos.X + 20, pos.Y + 300, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                gr.DrawImage(Screens.Images.GetImage("AP"), pos.X + 23, pos.Y + 303, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(gr, "AP獲得", fnt, New RectangleF(pos.X + 80, pos.Y + 300, 130.0F, 20.0F), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                ' The "0,#" format inserts group separators, e.g. 12345 becomes "12,345".
                Helpers.DrawAlignedText(gr, "+" & ap.ToString("0,#"), fnt, New RectangleF(pos.X + 80, pos.Y + 320, 130.0F, 20.0F), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                count += 1
            End If
            If gold > 0 Then
                gr.DrawImage(Screens.Images.GetImage("枠システム"), pos.X + 20 + count Mod 2 * 190, pos.Y + 300 + count \ 2 * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                gr.DrawImage(Screens.Images.GetImage("GP"), pos.X + 23 + count Mod 2 * 190, pos.Y + 303 + count \ 2 * 70, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(gr, "GP獲得", fnt, New RectangleF(pos.X + 80 + count Mod 2 * 190, pos.Y + 300 + count \ 2 * 70, 130.0F, 20.0F), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(gr, "+" & gold.ToString("0,#"), fnt, New RectangleF(pos.X + 80 + count Mod 2 * 190, pos.Y + 320 + count \ 2 * 70, 130.0F, 20.0F), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                count += 1
            End If
            ' Each filled slot gets a 70-pixel row: card at pos.X + 400, note lines beside it in
            ' 20-pixel steps, so slot 2's card sits at pos.Y + 160.
            For m As Integer = 0 To 5
                If PbMember(m) > 0 Then
                    card = Screens.Ships.RenderCrewCard(PbMember(m))
                    gr.DrawImage(card, pos.X + 400, pos.Y + 20 + m * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    ' Each rendered card is drawn once and disposed right away.
                    card.Dispose()
                    memberLines = notes(m).Replace(vbCrLf, vbCr).Split(New Char() {ControlChars.Cr})
                    For j As Integer = 0 To memberLines.Count - 1
                        Helpers.DrawAlignedText(gr, memberLines(j), fnt, New RectangleF(pos.X + 460, pos.Y + 20 + m * 70 + j * 20, 340.0F, 20.0F), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Next
                End If
            Next
        End Using
        ' The dialog reuses the はい/いいえ overlay with an empty message, since the whole content is
        ' already painted into bmp; the choice is never read.
        Disp.Enabled = False
        RaiseEvent ActionStarting()
        msgon = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, pos, dlgSize, bmp, "はい", "いいえ")
        cMSG.ShowMessage("", False, False, 10, "")
        Application.DoEvents()
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While msgon
        Application.DoEvents()
        bmp.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing
        RaiseEvent ActionFinished()
        Disp.Enabled = True
        fnt.Dispose()
        cExMapSquare.Visible = False
        ' Only the product modes are redrawn here; DenpyoTeian redraws the map modes itself after
        ' this returns.
        Select Case MSelect
            Case "流行", "安売り"
                DispProductList()
        End Select
    End Sub

    ''' <summary>
    ''' Repaints the status strip for 安売り and 流行 and decides whether 確定 may run. It counts the
    ''' filled navigator slots and sums their Intellect, asks GetCapacity for the action-point cost
    ''' of that many navigators, and takes the scheme's intellect requirement and gold fee from the
    ''' chosen product. Values the player cannot afford are drawn in red.
    ''' </summary>
    Private Sub DispSaleStatus()
        Dim cost As Integer
        Dim fnt As Font
        Dim UpperSquare As Integer = 0
        Dim cSen As Integer
        Dim top As Integer
        Dim total As Integer = 0
        Dim gr_moji As String
        ' Only slots below the Navigators upgrade level count, so members left in higher slots add
        ' nothing.
        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Navigators) - 1
            If PbMember(i) > 0 Then
                total += Screens.Ships.GetAbilityValue(PbMember(i), DeviceRegisters.RegisterIndex.Intellect, True, False)
                UpperSquare += 1
            End If
        Next
        ' cSen is the action-point cost for UpperSquare navigators, the same call the action
        ' routines use when they charge action points.
        cSen = Screens.Game.GetCapacity(UpperSquare, GameState.CapacityKind.Scheme)
        cost = 0
        fnt = New Font("MS UI Gothic", 12.0F)
        top = 2
        Using gr = Graphics.FromImage(cExPlayer.Image)
            ' Copies the 商店街 background region under the strip's location so it blends with the
            ' screen, then darkens and frames it.
            gr.DrawImage(Screens.Images.GetImage("商店街"), 0, 0, New Rectangle(cExPlayer.Left, cExPlayer.Top, cExPlayer.Width, cExPlayer.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(gr, New Point(0, 0), New Size(cExPlayer.Width, cExPlayer.Height), Color.Black, 30)
            Helpers.DrawBorder(gr, cExPlayer.Width, cExPlayer.Height, 1, Color.Gold)

            Helpers.DrawAlignedText(gr, "行動力 = ", fnt, New RectangleF(2, top, 72, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            If Screens.Game.ActionPoints >= cSen Then
                Helpers.DrawAlignedText(gr, cSen, fnt, New RectangleF(70, 0, 36, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(gr, cSen, fnt, New RectangleF(70, 0, 36, cExPlayer.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            End If
            Helpers.DrawAlignedText(gr, "知略値 = " & CStr(total), fnt, New RectangleF(100, top, 110, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            gr_moji = ""
            ' cost stays 0 and the target text empty until a product row is chosen.
            If PbMoveRank > 0 Then
                gr_moji = Screens.Islands.GetGoodName(PbMoveRank)
                Select Case MSelect
                    Case "安売り"
                        gr_moji = gr_moji & "(必要知略 = " & CStr(Screens.Islands.CalcSaleIncome(PbMoveRank)) & ")"
                        cost = Screens.Islands.CalcSaleFee(PbMoveRank)
                    Case "流行"
                        gr_moji = gr_moji & "(必要知略 = " & CStr(Screens.Islands.CalcTrendIncome(PbMoveRank)) & ")"
                        cost = Screens.Islands.CalcTrendFee(PbMoveRank)
                End Select
            End If
            Helpers.DrawAlignedText(gr, MSelect & "対象 = " & gr_moji, fnt, New RectangleF(205, top, 350, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            ' The same gold comparison decides msgselect below.
            If cost <= Screens.Game.Gold Then
                Helpers.DrawAlignedText(gr, "計略費用 = " & CStr(cost), fnt, New RectangleF(560, top, 250, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(gr, "計略費用 = " & CStr(cost), fnt, New RectangleF(560, top, 250, cExPlayer.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            End If
        End Using

        cExPlayer.Refresh()
        fnt.Dispose()

        msgtxt = ""

        ' All four must hold: at least one navigator, enough action points, a chosen product and
        ' enough gold. Otherwise each failing condition appends its own line to msgtxt, so several
        ' reasons can show at once.
        If UpperSquare > 0 AndAlso cSen <= Screens.Game.ActionPoints AndAlso PbMoveRank > 0 AndAlso Screens.Game.Gold >= cost Then
            msgselect = True
        Else
            msgselect = False
            If UpperSquare = 0 Then
                msgtxt = "計略を実行する航海士がいません"
            End If
            If cSen > Screens.Game.ActionPoints Then
                msgtxt = Helpers.AppendLine(msgtxt, "行動力が足りません。")
            End If
            If PbMoveRank = 0 Then
                msgtxt = Helpers.AppendLine(msgtxt, "対象の天気が設定されていません。")
            End If
            If cost > Screens.Game.Gold Then
                msgtxt = Helpers.AppendLine(msgtxt, "お金が足りません。")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Status strip and readiness check for 詭計, 索敵 and 虚実, built like DispSaleStatus but with the
    ''' target taken from PbMoveTurn. 索敵 also needs CanScout for the square, and 虚実 is blocked once
    ''' GetVillageStage for the current ship count reaches 10.
    ''' </summary>
    Private Sub DispMapStatus()
        Dim cost As Integer
        Dim limitReached As Boolean
        Dim canScout As Boolean
        Dim fnt As Font
        Dim UpperSquare As Integer = 0
        Dim cSen As Integer
        Dim top As Integer
        Dim total As Integer = 0
        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Navigators) - 1
            If PbMember(i) > 0 Then
                total += Screens.Ships.GetAbilityValue(PbMember(i), DeviceRegisters.RegisterIndex.Intellect, True, False)
                UpperSquare += 1
            End If
        Next
        cSen = Screens.Game.GetCapacity(UpperSquare, GameState.CapacityKind.Scheme)
        fnt = New Font("MS UI Gothic", 12.0F)
        top = 2
        limitReached = False
        cost = 0
        canScout = True
        ' The 虚実 cost (the Case Else) comes from CalcHomeVillageBonus; 詭計 and 索敵 costs are set
        ' below only once a square is chosen, so with no square the strip shows a cost of 0.
        Select Case MSelect
            Case "索敵"
                canScout = Screens.TradeGoods.CanScout(PbMoveTurn + 1)
            Case "詭計"
            Case Else
                cost = Screens.Islands.CalcHomeVillageBonus()
        End Select
        Using gr = Graphics.FromImage(cExPlayer.Image)
            gr.DrawImage(Screens.Images.GetImage("商店街"), 0, 0, New Rectangle(cExPlayer.Left, cExPlayer.Top, cExPlayer.Width, cExPlayer.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(gr, New Point(0, 0), New Size(cExPlayer.Width, cExPlayer.Height), Color.Black, 30)
            Helpers.DrawBorder(gr, cExPlayer.Width, cExPlayer.Height, 1, Color.Gold)

            Helpers.DrawAlignedText(gr, "行動力 = ", fnt, New RectangleF(2, top, 72, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            If Screens.Game.ActionPoints >= cSen Then
                Helpers.DrawAlignedText(gr, cSen, fnt, New RectangleF(70, 0, 36, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(gr, cSen, fnt, New RectangleF(70, 0, 36, cExPlayer.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            End If
            Helpers.DrawAlignedText(gr, "知略値 = " & CStr(total), fnt, New RectangleF(100, top, 110, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            ' 虚実 has no square, so its requirement is drawn even when PbMoveTurn is -1; the other
            ' modes show only the mode name until a square is picked.
            If PbMoveTurn >= 0 OrElse MSelect = "虚実" Then
                Select Case MSelect
                    Case "索敵"
                        Helpers.DrawAlignedText(gr, "索敵必要知略 = " & CStr(Screens.TradeGoods.GetScoutRequirement(PbMoveTurn + 1)), fnt, New RectangleF(205, top, 298, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        cost = Screens.TradeGoods.GetScoutCost(PbMoveTurn + 1)
                    Case "虚実"
                        ' At stage 10 or above the requirement is replaced by the limit text and
                        ' limitReached blocks 確定.
                        If Screens.Islands.GetVillageStage(Screens.Game.ShipCount) >= 10 Then
                            Helpers.DrawAlignedText(gr, "上限に達しています", fnt, New RectangleF(205, top, 298, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            limitReached = True
                        Else
                            Helpers.DrawAlignedText(gr, "虚実必要知略 = " & CStr(Screens.TradeGoods.GetFeintRequirement()), fnt, New RectangleF(205, top, 298, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        End If
                    Case "詭計"
                        Helpers.DrawAlignedText(gr, "詭計必要知略 = " & CStr(Screens.TradeGoods.GetSchemeRequirement(PbMoveTurn + 1)), fnt, New RectangleF(205, top, 298, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        cost = Screens.TradeGoods.GetSchemeCost(PbMoveTurn + 1)
                End Select
            Else
                Helpers.DrawAlignedText(gr, MSelect, fnt, New RectangleF(205, top, 298, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If
            If cost <= Screens.Game.Gold Then
                Helpers.DrawAlignedText(gr, "計略費用 = " & CStr(cost), fnt, New RectangleF(398, top, 200, cExPlayer.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(gr, "計略費用 = " & CStr(cost), fnt, New RectangleF(398, top, 200, cExPlayer.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            End If
        End Using

        cExPlayer.Refresh()
        fnt.Dispose()

        msgtxt = ""

        ' Besides the checks of DispSaleStatus, this needs a square (PbMoveTurn >= 0, which
        ' DispFeint meets by setting 0), no stage limit and a passing scout check.
        If UpperSquare > 0 AndAlso cSen <= Screens.Game.ActionPoints AndAlso PbMoveTurn >= 0 AndAlso Not limitReached AndAlso cost <= Screens.Game.Gold AndAlso canScout Then
            msgselect = True
        Else
            msgselect = False
            If UpperSquare = 0 Then
                ' The missing-navigator message names the current mode.
                msgtxt = MSelect & "を実行する航海士がいません"
            End If
            If cSen > Screens.Game.ActionPoints Then
                msgtxt = Helpers.AppendLine(msgtxt, "")
            End If
            If PbMoveTurn = -1 AndAlso MSelect <> "虚実" Then
                msgtxt = Helpers.AppendLine(msgtxt, "")
            End If
            If limitReached Then
                msgtxt = Helpers.AppendLine(msgtxt, "")
            End If
            If cost > Screens.Game.Gold Then
                msgtxt = Helpers.AppendLine(msgtxt, "")
            End If
            If Not canScout Then
                msgtxt = Helpers.AppendLine(msgtxt, "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints every slot picture up to the Crew upgrade level: the member's rendered card when
    ''' filled, the 枠空欄 blank frame otherwise. Callers run it after DispMenPlayer, which blanks and
    ''' shows the navigator slots.
    ''' </summary>
    Private Sub DispPlayer()
        Dim card As Bitmap
        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Crew) - 1
            If PbMember(i) > 0 Then
                Using g = Graphics.FromImage(cPlayer(i).Image)
                    card = Screens.Ships.RenderCrewCard(PbMember(i))
                    g.DrawImage(card, 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    card.Dispose()
                End Using
                ' Refresh forces a repaint, since the Image bitmap was changed in place.
                cPlayer(i).Refresh()
            Else
                Using g = Graphics.FromImage(cPlayer(i).Image)
                    g.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                End Using
                cPlayer(i).Refresh()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Empties all six slots and hides their pictures; DispMenPlayer shows again only those below
    ''' the Navigators level.
    ''' </summary>
    Private Sub ClearMembers()
        For i As Integer = 0 To 5
            PbMember(i) = 0
            cPlayer(i).Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Refills cList with the rows BuildFreeCrewRows returns for the ids now in the slots, then
    ''' blanks and shows the navigator slot pictures. Every caller follows it with DispPlayer to
    ''' draw the cards back.
    ''' </summary>
    Private Sub DispMenPlayer()

        Dim PList1 As ArrayList
        Dim tempc As New Collection

        For i As Integer = 0 To 5
            If PbMember(i) > 0 Then
                ' Each chosen id goes into field 0 of a CaptainRecord, the form BuildFreeCrewRows
                ' takes.
                Dim ts As New CaptainRecord(0)
                ts.Field(0) = CStr(PbMember(i))
                tempc.Add(ts)
            End If
        Next
        PList1 = Screens.Ships.BuildFreeCrewRows(tempc)

        If PList1.Count > 0 Then
            ' When AllowDenpyo is True a new RosterState with its sort keys sorts the rows and is
            ' stored as cList.Sorter; otherwise the sorter already on cList is reused so the list
            ' keeps its order.
            If AllowDenpyo = True Then
                Dim TViewer As New RosterState
                TViewer.AddSortKey(1)
                TViewer.AddSortKey(2)
                TViewer.AddSortKey(2)
                Dim alsort As New RankComparer(TViewer)
                PList1.Sort(alsort)
                cList.LoadGrid(Screens.Tables.GetTable("計略"), PList1, False)
                cList.Sorter = TViewer
            Else
                Dim KOrderT = cList.Sorter
                Helpers.SortList(PList1, KOrderT)
                cList.LoadGrid(Screens.Tables.GetTable("計略"), PList1, False)
                cList.Sorter = KOrderT
            End If

            cList.Visible = True
        Else
            cList.Visible = False
            cExMapSquare.Visible = False
        End If

        ' Blanks each navigator slot; DispPlayer then draws cards over the filled ones.
        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Navigators) - 1
            Using g = Graphics.FromImage(cPlayer(i).Image)
                g.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            End Using

            cPlayer(i).Visible = True
        Next
    End Sub

    ''' <summary>
    ''' Paints the info panel under the map for square index. When HasPirates(index + 1) is true it
    ''' shows the 海賊船団 heading, a star row, two text lines and up to six more fields from
    ''' GetPirateRecord; otherwise only the background. It ends by refreshing the status strip, so
    ''' hover and leave events keep that current too.
    ''' </summary>
    Private Sub DispMSqList(ByVal index As Integer)
        Using gr = Graphics.FromImage(cMapOver.Image)
            Dim record As CaptainRecord
            Dim stars As Integer
            Dim fnt As Font
            gr.DrawImage(Screens.Images.GetImage("商店街"), 0, 0, New Rectangle(cMapOver.Left, cMapOver.Top, cMapOver.Width, cMapOver.Height), GraphicsUnit.Pixel)

            Helpers.FillTransparentRectangle(gr, New Point(0, 0), New Size(cMapOver.Width, cMapOver.Height), Color.Black, 30)
            Helpers.DrawBorder(gr, cMapOver.Width, cMapOver.Height, 1, Color.Gold)

            If Screens.TradeGoods.HasPirates(index + 1) Then
                fnt = New Font("MS UI Gothic", 12.0F)
                Helpers.DrawAlignedText(gr, "海賊船団", fnt, New RectangleF(2, 2, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                record = Screens.TradeGoods.GetPirateRecord(index + 1, MSelect)
                stars = CInt(record.Field(0))
                ' Field 0 is the star count: stars 0–3 bronze, 4–7 silver, 8 onward gold, 20
                ' pixels apart from x = 80; six stars give four bronze and two silver.
                For i As Integer = 0 To stars - 1
                    If i < 4 Then
                        gr.DrawImage(Screens.Images.GetImage("星bronze15"), 80 + i * 20, 2, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                    ElseIf i < 8 Then
                        gr.DrawImage(Screens.Images.GetImage("星silver15"), 80 + i * 20, 2, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                    Else
                        gr.DrawImage(Screens.Images.GetImage("星gold15"), 80 + i * 20, 2, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                    End If
                Next

                Helpers.DrawAlignedText(gr, record.Field(1), fnt, New RectangleF(2, 20, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(gr, record.Field(2), fnt, New RectangleF(2, 40, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                ' Fields 3–8 fill a two-column grid, 150 wide and 20 high from y = 60: field 3 at
                ' (2, 60), field 4 at (152, 60), field 5 at (2, 80). Empty fields leave gaps.
                For sy As Integer = 3 To 8
                    If record.Field(sy) <> "" Then
                        Helpers.DrawAlignedText(gr, record.Field(sy), fnt, New RectangleF(2 + ((sy - 3) Mod 2) * 150, 60 + ((sy - 3) \ 2) * 20, 150, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End If
                Next
                fnt.Dispose()
            End If
        End Using

        cMapOver.Refresh()
        DispMapStatus()
    End Sub

    ''' <summary>
    ''' Switches the screen to 虚実: hides the product list and map, resets slots and message, and
    ''' sets PbMoveTurn to 0 so the no-target mode passes the square check in DispMapStatus.
    ''' </summary>
    Private Sub DispFeint()
        cProductList.Visible = False
        Screens.DrawHeader(Disp, "商店街")
        msgselect = False
        PbMoveTurn = 0
        msgtxt = ""
        ClearMembers()
        DispMenPlayer()
        cMap.Visible = False
        cMapOver.Visible = False
        DispMapStatus()
    End Sub

    ''' <summary>
    ''' Switches to the map view for 詭計 and 索敵: clears the slots, sets PbMoveTurn to -1 (no square),
    ''' and for each of the eight squares with pirates draws the background under it plus the pirate
    ''' image, hiding squares without pirates.
    ''' </summary>
    Private Sub DispMap()
        cProductList.Visible = False
        Screens.DrawHeader(Disp, "商店街")
        msgselect = False
        PbMoveTurn = -1
        msgtxt = ""
        ClearMembers()
        DispMenPlayer()
        For i As Integer = 0 To 7
            If Screens.TradeGoods.HasPirates(i + 1) Then
                Using gr = Graphics.FromImage(cMapSquare(i).Image)
                    ' The background is taken from the square's own Left/Top so the square matches
                    ' the map under it, offset one pixel and one pixel larger to cover the edge.
                    gr.DrawImage(Screens.Images.GetImage("島周辺"), -1, -1, New Rectangle(cMapSquare(i).Left, cMapSquare(i).Top, 49, 49), GraphicsUnit.Pixel)
                    gr.DrawImage(Screens.Images.GetImage(Screens.TradeGoods.GetPirateImageName(i + 1)), 0, 0, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                End Using
                cMapSquare(i).Refresh()
                cMapSquare(i).Visible = True
            Else
                cMapSquare(i).Visible = False
            End If
        Next
        ' Called with -1 so the panel shows no square; DispMSqList also refreshes the status
        ' strip.
        DispMSqList(PbMoveTurn)
        cMap.Visible = True
        cMapOver.Visible = True
        Screens.DrawActionPoints(cBtnGd)
    End Sub

    ''' <summary>
    ''' Switches to the product view for 安売り and 流行: hides the map parts, clears the slots and
    ''' PbMoveRank, redraws the status strip, then loads GetPromotionRows for the current mode into
    ''' cProductList, hiding it when no rows come back.
    ''' </summary>
    Private Sub DispProductList()
        cMap.Visible = False
        cMapOver.Visible = False
        Dim Plist As ArrayList
        For i As Integer = 0 To 7
            cMapSquare(i).Visible = False
        Next

        Screens.DrawHeader(Disp, "商店街")
        msgselect = False
        msgtxt = ""
        PbMoveRank = 0

        ClearMembers()
        DispMenPlayer()
        DispSaleStatus()

        Plist = Screens.Islands.GetPromotionRows(MSelect)
        If Plist.Count > 0 Then
            cProductList.LoadGrid(Screens.Tables.GetTable("計略特産品"), Plist, True)
            cProductList.Visible = True
        Else
            cProductList.Visible = False
        End If
        Screens.DrawActionPoints(cBtnGd)
    End Sub

    ''' <summary>
    ''' Public entry point: opens the screen in 安売り mode and enables Disp, which ButtonClick and
    ''' MemberTurnSave need before they act.
    ''' </summary>
    Public Sub StartSale()
        MSelect = "安売り"
        AllowDenpyo = True
        DispProductList()
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Maps the mode to 1–5 (0 for any other value) so each mode adds a different offset to the
    ''' dice seed in the action routines.
    ''' </summary>
    Private Function ShohizokuseiTeian() As Integer
        ShohizokuseiTeian = 0
        Select Case MSelect
            Case "安売り"
                ShohizokuseiTeian = 1
            Case "流行"
                ShohizokuseiTeian = 2
            Case "索敵"
                ShohizokuseiTeian = 3
            Case "虚実"
                ShohizokuseiTeian = 4
            Case "詭計"
                ShohizokuseiTeian = 5
        End Select
    End Function

    ''' <summary>
    ''' Runs 詭計, 索敵 or 虚実 with the navigators in the slots. Steps: take the requirement keisan and
    ''' gold cost for the mode, sum each member's Intellect with possible Strategist boosts, charge
    ''' renown, action points and gold, apply the team bonus, roll success, apply the mode's
    ''' outcome, award fame and training, then show cEventOpen and redraw. Snum must be at least 1,
    ''' which msgselect guarantees, since it divides below.
    ''' </summary>
    Private Sub DenpyoTeian()
        Dim apGain As Integer
        Dim PKTypeT() As String
        Dim dice() As Integer
        Dim cost As Integer
        Dim AP As Integer
        Dim raiseF As Boolean
        Dim soFlag As Boolean
        Dim succFlag As Boolean
        Dim reward As Integer
        Dim Snum As Integer = 0
        Dim gain As Integer
        Dim apCost As Integer
        Dim keisan As Integer
        Dim seed As Integer
        Dim eventName As String
        Dim bonus As Integer
        Dim PKanshoku As Integer = 0
        Dim cProd As CaptainRecord
        Dim request As EightCounterStore

        ' The seed mixes voyage count, current action points and the mode offset, then each member
        ' id below, so dice differ between modes and crews.
        seed = Screens.Game.VoyageCount + Screens.Game.ActionPoints + ShohizokuseiTeian()
        PKTypeT = New String(5) {}
        eventName = ""
        reward = 0
        cost = 0

        Select Case MSelect
            Case "索敵"
                keisan = Screens.TradeGoods.GetScoutRequirement(PbMoveTurn + 1)
                cost = Screens.TradeGoods.GetScoutCost(PbMoveTurn + 1)
            Case "詭計"
                keisan = Screens.TradeGoods.GetSchemeRequirement(PbMoveTurn + 1)
                cost = Screens.TradeGoods.GetSchemeCost(PbMoveTurn + 1)
            Case "虚実"
                keisan = Screens.TradeGoods.GetFeintRequirement()
                cost = Screens.Islands.CalcHomeVillageBonus()
        End Select

        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Navigators) - 1
            If PbMember(i) > 0 Then
                Snum += 1
                seed += PbMember(i)
            End If
        Next

        ' Each member adds Intellect; a Strategist whose first die is at most
        ' GetTrainingCost(member, second die) has it scaled by 1 + level/10, e.g. 80 at level 3
        ' becomes 104, and may level up on the third die. Each member's dice use seed + id × 3.
        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Navigators) - 1
            If PbMember(i) > 0 Then
                '計略への知略値の貢献
                Dim PKanshokuMin As Integer = Screens.Ships.GetAbilityValue(PbMember(i), DeviceRegisters.RegisterIndex.Intellect, True, True)
                dice = Helpers.CreateRandomArray(3, 1, 100, seed + PbMember(i) * 3)
                PKTypeT(i) = Screens.Ships.GetCrewName(PbMember(i))

                If Screens.Ships.GetSpecialty(PbMember(i)) = CrewManager.Specialty.Strategist AndAlso dice(0) <= Screens.Ships.GetTrainingCost(PbMember(i), dice(1)) Then
                    PKanshokuMin = CInt(PKanshokuMin * (1 + Screens.Ships.GetLevel(PbMember(i), False, 1) / 10))
                    PKTypeT(i) = Helpers.AppendLine(PKTypeT(i), Screens.Ships.GetSkillName(CrewManager.Specialty.Strategist) & "が発動")
                    If Screens.Ships.TryRandomLevelUp(PbMember(i), dice(2)) Then
                        PKTypeT(i) = PKTypeT(i) & " (Lv" & CStr(Screens.Ships.GetLevel(PbMember(i), False, 1)) & "になった)"
                    End If
                End If
                PKanshoku += PKanshokuMin
                ' Every participant is flagged; MemberTurnSave leaves flagged members out when
                ' loading a saved set.
                Screens.Ships.SetMoodFlag(PbMember(i))
            End If
        Next

        ' apGain is added through AddRenown and later shown as the AP tile. These charges come
        ' before the roll, so action points and gold are spent even on failure.
        apGain = Screens.Game.GetCapacityCost(Snum, GameState.CapacityKind.Scheme)
        Screens.Game.AddRenown(apGain)
        apCost = Screens.Game.GetCapacity(Snum, GameState.CapacityKind.Scheme)
        Screens.Game.ConsumeActionPoints(apCost, True)
        Screens.Game.SpendGold(cost)
        Screens.Sounds.Play("お金")

        'チームボーナス
        succFlag = False
        bonus = 0
        ' With two or more members EvaluateCrewPattern may grant a percentage: a total of 200 with
        ' bonus 15 becomes Fix(200 × 1.15) = 230.
        If Snum > 1 Then
            bonus = Screens.Ships.EvaluateCrewPattern(PbMember)
            If bonus > 0 Then
                succFlag = True
                PKanshoku = CInt(Fix(PKanshoku * (1 + bonus / 100)))
            End If
        End If

        soFlag = False
        ' A total at or above keisan always succeeds; otherwise the band it reaches in fifths of
        ' keisan sets the chance on the first die: 80, 60, 40 or 20. With keisan 100 and total 85
        ' the 80 band applies (85 >= 100 \ 5 × 4 = 80), so a die of 80 or less succeeds. Below one
        ' fifth it always fails.
        dice = Helpers.CreateShuffledSequence(1, 1, 100, seed + 10)
        If PKanshoku >= keisan Then
            soFlag = True
        ElseIf PKanshoku >= keisan \ 5 * 4 Then
            If dice(0) <= 20 * 4 Then
                soFlag = True
            End If
        ElseIf PKanshoku >= keisan \ 5 * 3 Then
            If dice(0) <= 20 * 3 Then
                soFlag = True
            End If
        ElseIf PKanshoku >= keisan \ 5 * 2 Then
            If dice(0) <= 20 * 2 Then
                soFlag = True
            End If
        ElseIf PKanshoku >= keisan \ 5 AndAlso dice(0) <= 20 Then
            soFlag = True
        End If

        ' Fame starts at a quarter of keisan; success adds the average Intellect, e.g. keisan 100,
        ' total 150, Snum 3 gives 25 + 50 = 75, then it is scaled by GetSpeedFactor and raised to
        ' at least 1.
        AP = keisan \ 4

        If soFlag = True Then
            AP += PKanshoku \ Snum

            eventName = Helpers.AppendLine(eventName, MSelect & "に成功しました")

            ' On 詭計 success the village value is set from the pirate record's field 0 and any
            ' matching Danger or Pirates request is completed; reward keeps the last request's
            ' Counter04 and becomes the GP tile.
            Select Case MSelect
                Case "詭計"
                    cProd = Screens.TradeGoods.GetPirateRecord(PbMoveTurn + 1, MSelect)
                    Screens.Islands.SetVillageValue(Screens.Game.ShipCount, CInt(cProd.Field(0)))
                    If Screens.Calendar.HasRequest(GuildManager.RequestKind.Danger, Screens.Islands.GetVillageValue(Screens.Game.ShipCount), 0) Then
                        request = Screens.Calendar.GetRequest(Screens.Calendar.FindRequestIdByValue(GuildManager.RequestKind.Danger, Screens.Islands.GetVillageValue(Screens.Game.ShipCount)))
                        Screens.Calendar.UpdateCurrentTerritory(request.Counter04)
                        reward = request.Counter04
                        Screens.Calendar.RemoveActiveRequest(request.Counter01)
                        eventName = Helpers.AppendLine(eventName, "依頼　危険度を" & CStr(request.Counter08) & "以下にしろ達成(報酬" & CStr(reward) & "GP")
                        Screens.Calendar.RetreatCurrentRequest()
                    End If
                    If Screens.Calendar.HasRequest(GuildManager.RequestKind.Pirates, PbMoveTurn + 1, 0) Then
                        request = Screens.Calendar.GetRequest(Screens.Calendar.FindRequestIdByValue(GuildManager.RequestKind.Pirates, PbMoveTurn + 1))
                        Screens.Calendar.UpdateCurrentTerritory(request.Counter04)
                        reward = request.Counter04
                        Screens.Calendar.RemoveActiveRequest(request.Counter01)
                        eventName = Helpers.AppendLine(eventName, "依頼　海賊を討伐しろ達成(報酬" & CStr(reward) & "GP")
                        Screens.Calendar.RetreatCurrentRequest()
                    End If
            End Select

            ' Mode outcome: 詭計 defeats the square's pirates, 索敵 marks it scouted with 0, 虚実
            ' advances the village level.
            Select Case MSelect
                Case "詭計"
                    Screens.TradeGoods.DefeatPirates(PbMoveTurn + 1)
                Case "索敵"
                    Screens.TradeGoods.SetScouted(PbMoveTurn + 1, 0)
                Case "虚実"
                    Screens.Islands.AdvanceVillageLevel(Screens.Game.ShipCount)
            End Select
        Else
            eventName = Helpers.AppendLine(eventName, MSelect & "に失敗しました")
            ' A failed 索敵 still records half the total Intellect for the square.
            If MSelect = "索敵" Then
                Screens.TradeGoods.SetScouted(PbMoveTurn + 1, PKanshoku \ 2)
            End If
        End If

        AP = CInt(Fix(AP * Screens.Game.GetSpeedFactor()))
        If AP < 1 Then
            AP = 1
        End If
        eventName = Helpers.AppendLine(eventName, "名声" & CStr(AP) & "を獲得")

        ' GainExperience reports whether the level rose; the level-up line and GetLevelUpMessage
        ' go into the report.
        raiseF = Screens.Game.GainExperience(AP)

        If raiseF = True Then
            eventName = Helpers.AppendLine(eventName, "レベルアップしました　Lv" & CStr(Screens.Game.Level))
        End If
        eventName = Helpers.AppendLine(eventName, Screens.Game.GetLevelUpMessage())

        If succFlag = True Then
            eventName = Helpers.AppendLine(eventName, "チームボーナス発動 知略値+" & CStr(bonus) & "%")
        End If

        ' Training per member is (keisan + total) \ Snum, plus keisan \ Snum on success: keisan
        ' 100, total 150, Snum 3 gives 83, or 116 after success. TrainAbility returns the rise and
        ' sets kopipass when a skill is learned.
        gain = (keisan + PKanshoku) \ Snum
        If soFlag = True Then
            gain = gain + keisan \ Snum
        End If
        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Navigators) - 1
            If PbMember(i) > 0 Then
                Dim kopipass As Boolean = False
                Dim kopi As Integer
                kopi = Screens.Ships.TrainAbility(PbMember(i), DeviceRegisters.RegisterIndex.Intellect, gain, kopipass, True)

                Dim ktext = ""
                If kopi > 0 Then
                    ktext = "知略が" & CStr(Screens.Ships.GetAbilityValue(PbMember(i), DeviceRegisters.RegisterIndex.Intellect, True, False)) & "(+" & CStr(kopi) & ")になった"
                End If
                If kopipass = True Then
                    ktext = Helpers.AppendLine(ktext, Screens.Ships.GetSkillName(Screens.Ships.GetSpecialty(PbMember(i))) & "を覚えた")
                End If
                ' The training text is added only when the ability rose, so a learned skill
                ' without a rise is not reported.
                If kopi > 0 Then
                    PKTypeT(i) = Helpers.AppendLine(PKTypeT(i), ktext)
                End If
            End If
        Next

        cEventOpen(eventName, reward, apGain, PKTypeT)

        ' 虚実 returns to its own view; the map modes redraw the map, which also clears the slots
        ' and the chosen square.
        If MSelect = "虚実" Then
            DispFeint()
        Else
            DispMap()
        End If

    End Sub

    ''' <summary>
    ''' Runs 安売り or 流行 on the product in PbMoveRank with the same steps as DenpyoTeian, Merchant
    ''' taking the place of Strategist. The order differs: action points are charged before the team
    ''' bonus and gold after the roll; fame starts at the average Intellect plus keisan on success;
    ''' and guild requests for the product are settled after training whatever the roll.
    ''' </summary>
    Private Sub ShinryakuDenpyo()
        Dim apGain As Integer
        Dim PKTypeT() As String
        Dim dice() As Integer
        Dim cost As Integer
        Dim request As EightCounterStore
        Dim AP As Integer
        Dim raiseF As Boolean
        Dim soFlag As Boolean
        Dim succFlag As Boolean
        Dim reward As Integer
        Dim Snum As Integer = 0
        Dim gain As Integer
        Dim apCost As Integer
        Dim keisan As Integer
        Dim seed As Integer
        Dim eventName As String
        Dim bonus As Integer
        Dim PKanshoku As Integer = 0

        seed = Screens.Game.VoyageCount + Screens.Game.ActionPoints + ShohizokuseiTeian()
        PKTypeT = New String(5) {}
        eventName = ""
        reward = 0

        ' keisan comes from CalcSaleIncome or CalcTrendIncome, the figure DispSaleStatus shows as
        ' 必要知略.
        If MSelect = "安売り" Then
            keisan = Screens.Islands.CalcSaleIncome(PbMoveRank)
        ElseIf MSelect = "流行" Then
            keisan = Screens.Islands.CalcTrendIncome(PbMoveRank)
        End If

        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Navigators) - 1
            If PbMember(i) > 0 Then
                Snum += 1
                seed += PbMember(i)
            End If
        Next

        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Navigators) - 1
            If PbMember(i) > 0 Then
                '計略への知略値の貢献
                Dim PKanshokuMin As Integer = Screens.Ships.GetAbilityValue(PbMember(i), DeviceRegisters.RegisterIndex.Intellect, True, True)
                dice = Helpers.CreateRandomArray(3, 1, 100, seed + PbMember(i) * 3)
                PKTypeT(i) = Screens.Ships.GetCrewName(PbMember(i))

                If Screens.Ships.GetSpecialty(PbMember(i)) = CrewManager.Specialty.Merchant AndAlso dice(0) <= Screens.Ships.GetTrainingCost(PbMember(i), dice(1)) Then
                    PKanshokuMin = CInt(PKanshokuMin * (1 + Screens.Ships.GetLevel(PbMember(i), False, 1) / 10))
                    PKTypeT(i) = Helpers.AppendLine(PKTypeT(i), Screens.Ships.GetSkillName(CrewManager.Specialty.Merchant) & "が発動")
                    If Screens.Ships.TryRandomLevelUp(PbMember(i), dice(2)) Then
                        PKTypeT(i) = PKTypeT(i) & " (Lv" & CStr(Screens.Ships.GetLevel(PbMember(i), False, 1)) & "になった)"
                    End If
                End If
                PKanshoku = PKanshoku + PKanshokuMin
                Screens.Ships.SetMoodFlag(PbMember(i))
            End If
        Next

        apGain = Screens.Game.GetCapacityCost(Snum, GameState.CapacityKind.Scheme)
        Screens.Game.AddRenown(apGain)
        apCost = Screens.Game.GetCapacity(Snum, GameState.CapacityKind.Scheme)
        Screens.Game.ConsumeActionPoints(apCost, True)

        'チームボーナス
        succFlag = False
        bonus = 0
        If Snum > 1 Then
            bonus = Screens.Ships.EvaluateCrewPattern(PbMember)
            If bonus > 0 Then
                succFlag = True
                PKanshoku = CInt(Fix(PKanshoku * (1 + bonus / 100)))
            End If
        End If

        soFlag = False
        dice = Helpers.CreateShuffledSequence(1, 1, 100, seed + 10)
        If PKanshoku >= keisan Then
            soFlag = True
        ElseIf PKanshoku >= keisan \ 5 * 4 Then
            If dice(0) <= 20 * 4 Then
                soFlag = True
            End If
        ElseIf PKanshoku >= keisan \ 5 * 3 Then
            If dice(0) <= 20 * 3 Then
                soFlag = True
            End If
        ElseIf PKanshoku >= keisan \ 5 * 2 Then
            If dice(0) <= 20 * 2 Then
                soFlag = True
            End If
        ElseIf PKanshoku >= keisan \ 5 AndAlso dice(0) <= 20 Then
            soFlag = True
        End If

        ' Fame starts at the average Intellect; success adds keisan, e.g. total 150, Snum 3,
        ' keisan 100 gives 50 + 100 = 150 before GetSpeedFactor.
        AP = PKanshoku \ Snum
        cost = 0
        Select Case MSelect
            Case "安売り"
                cost = Screens.Islands.CalcSaleFee(PbMoveRank)
            Case "流行"
                cost = Screens.Islands.CalcTrendFee(PbMoveRank)
        End Select
        ' Gold is charged after the roll but before the outcome, so it is spent on failure too.
        Screens.Game.SpendGold(cost)
        Screens.Sounds.Play("お金")

        If soFlag = True Then
            AP = AP + keisan
            eventName = Helpers.AppendLine(eventName, "")
            Select Case MSelect
                Case "安売り"
                    ' StartPromotion applies the mode's effect to the chosen product.
                    Screens.Islands.StartPromotion(WorldManager.PromotionKind.Sale, PbMoveRank)
                    cost = Screens.Islands.CalcSaleFee(PbMoveRank)
                Case "流行"
                    Screens.Islands.StartPromotion(WorldManager.PromotionKind.Trend, PbMoveRank)
                    cost = Screens.Islands.CalcTrendFee(PbMoveRank)
            End Select
        Else
            eventName = Helpers.AppendLine(eventName, "")
        End If

        AP = CInt(Fix(AP * Screens.Game.GetSpeedFactor()))
        If AP < 1 Then
            AP = 1
        End If
        eventName = Helpers.AppendLine(eventName, "名声" & CStr(AP) & "を獲得")

        raiseF = Screens.Game.GainExperience(AP)

        If raiseF = True Then
            eventName = Helpers.AppendLine(eventName, "レベルアップしました　Lv" & CStr(Screens.Game.Level))
        End If
        eventName = Helpers.AppendLine(eventName, Screens.Game.GetLevelUpMessage())

        If succFlag = True Then
            eventName = Helpers.AppendLine(eventName, "チームボーナス発動 知略値+" & CStr(bonus) & "%")
        End If

        gain = (keisan + PKanshoku) \ Snum
        If soFlag = True Then
            gain = gain + keisan \ Snum
        End If
        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Navigators) - 1
            If PbMember(i) > 0 Then
                Dim kopipass As Boolean = False
                Dim kopi As Integer
                kopi = Screens.Ships.TrainAbility(PbMember(i), DeviceRegisters.RegisterIndex.Intellect, gain, kopipass, True)

                Dim ktext = ""
                If kopi > 0 Then
                    ktext = "知略が" & CStr(Screens.Ships.GetAbilityValue(PbMember(i), DeviceRegisters.RegisterIndex.Intellect, True, False)) & "(+" & CStr(kopi) & ")になった"
                End If
                If kopipass = True Then
                    ktext = Helpers.AppendLine(ktext, Screens.Ships.GetSkillName(Screens.Ships.GetSpecialty(PbMember(i))) & "を覚えた")
                End If
                If kopi > 0 Then
                    PKTypeT(i) = Helpers.AppendLine(PKTypeT(i), ktext)
                End If
            End If
        Next

        ' An active request for this product is completed and its reward shown; otherwise a
        ' matching offer, if found, is removed.
        Select Case MSelect
            Case "安売り"
                If Screens.Calendar.HasRequest(GuildManager.RequestKind.Sale, PbMoveRank, 0) Then
                    request = Screens.Calendar.GetRequest(Screens.Calendar.FindRequestIdByValue(GuildManager.RequestKind.Sale, PbMoveRank))
                    Screens.Calendar.UpdateCurrentTerritory(request.Counter04)
                    reward = request.Counter04
                    eventName = Helpers.AppendLine(eventName, "依頼　" & Screens.Islands.GetGoodName(request.Counter05) & "に安売りをしかけろ達成(報酬" & CStr(reward) & "GP")
                    Screens.Calendar.RemoveActiveRequest(request.Counter01)
                    Screens.Calendar.RetreatCurrentRequest()
                ElseIf Screens.Calendar.FindRequestIdInOffers(GuildManager.RequestKind.Sale, PbMoveRank) > 0 Then
                    Screens.Calendar.RemoveOffer(Screens.Calendar.FindRequestIdInOffers(GuildManager.RequestKind.Sale, PbMoveRank))
                End If
            Case "流行"
                If Screens.Calendar.HasRequest(GuildManager.RequestKind.Trend, PbMoveRank, 0) Then
                    request = Screens.Calendar.GetRequest(Screens.Calendar.FindRequestIdByValue(GuildManager.RequestKind.Trend, PbMoveRank))
                    Screens.Calendar.UpdateCurrentTerritory(request.Counter04)
                    reward = request.Counter04
                    eventName = Helpers.AppendLine(eventName, "依頼　" & Screens.Islands.GetGoodName(request.Counter05) & "を流行させろ達成(報酬" & CStr(reward) & "GP")
                    Screens.Calendar.RemoveActiveRequest(request.Counter01)
                    Screens.Calendar.RetreatCurrentRequest()
                ElseIf Screens.Calendar.FindRequestIdInOffers(GuildManager.RequestKind.Trend, PbMoveRank) > 0 Then
                    Screens.Calendar.RemoveOffer(Screens.Calendar.FindRequestIdInOffers(GuildManager.RequestKind.Trend, PbMoveRank))
                End If
        End Select

        cEventOpen(eventName, reward, apGain, PKTypeT)

        ' Rebuilds the product view, which also clears the slots and PbMoveRank.
        DispProductList()
    End Sub

    ''' <summary>
    ''' Builds the whole screen on tForm: a full-size Disp with the 商店街 background, seven menu
    ''' buttons, six save/load buttons, two grids, six slot pictures, the status strip, the map with
    ''' eight squares, the map info panel, the hover panel and ten item buttons. Disp starts
    ''' disabled until StartSale enables it.
    ''' </summary>
    Public Sub New(ByRef tForm As Form)
        Disp = New PictureBox
        Dim backBitmap = New Bitmap(tForm.Width, tForm.Height)
        backBitmap.SetResolution(96.012F, 96.012F)

        Using gr = Graphics.FromImage(backBitmap)
            gr.DrawImage(Screens.Images.GetImage("商店街"), 0, 0, New Rectangle(0, 0, backBitmap.Width, backBitmap.Height), GraphicsUnit.Pixel)
        End Using

        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(tForm.Width, tForm.Height)
            .Image = backBitmap
            .Enabled = False
            .Visible = True
        End With

        tForm.Controls.Add(Disp)


        'メニューボタン
        Dim bPos1 As New Point(10, 600)
        Dim bsize As New Size(100, 25)

        ' Parallel arrays per menu button: sno and ino go to Draw as two image indices, sentence
        ' is the caption and Tag, and ButtonClick switches on these same strings.
        Dim sno() As Integer = {7, 7, 2, 2, 2, 2, 2}
        Dim ino() As Integer = {1, 0, 4, 0, 1, 2, 3}
        Dim sentence() As String = {"港に戻る", "確定", "安売り", "流行", "詭計", "索敵", "虚実"}

        cMoveButton(0) = New MenuButton(bPos1, bsize, MenuButton.ButtonStyle.ToggleButton, 0)
        With cMoveButton(0)
            .Draw(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, sno(0), ino(0), sentence(0))

            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = sentence(0)
            AddHandler .ButtonClicked, AddressOf ButtonClick
        End With
        Disp.Controls.Add(cMoveButton(0))
        cMoveButton(1) = New MenuButton(New Point(1010, 600), bsize, MenuButton.ButtonStyle.ToggleButton, 0)

        With cMoveButton(1)
            .Draw(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, sno(1), ino(1), sentence(1))

            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = sentence(1)
            AddHandler .ButtonClicked, AddressOf ButtonClick
        End With
        Disp.Controls.Add(cMoveButton(1))

        ' Mode buttons 2–6 sit in a row at y = 80, x = 100 + (i − 1) × 120, i.e. 220, 340, 460,
        ' 580 and 700.
        For i As Integer = 2 To 6
            cMoveButton(i) = New MenuButton(New Point(100 + (i - 1) * 120, 80), bsize, MenuButton.ButtonStyle.ToggleButton, 0)


            With cMoveButton(i)
                .Draw(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, sno(i), ino(i), sentence(i))

                .Visible = True
                .Enabled = True
                .Tag = sentence(i)
                AddHandler .ButtonClicked, AddressOf ButtonClick
                .AllowDrop = True
            End With
            Disp.Controls.Add(cMoveButton(i))

        Next

        'メンバーリストボタン
        bsize = New Size(60, 15)
        Dim sentence2() As String = {"セーブ1", "セーブ2", "セーブ3", "ロード1", "ロード2", "ロード3"}
        For i As Integer = 0 To 5
            ' Save buttons 0–2 stack at x = 1050 and load buttons 3–5 at x = 980, 20 pixels apart
            ' from y = 125; MemberTurnSave treats 0–2 as saving and 3–5 as loading the same three
            ' sets.
            cMemberTurnButton(i) = New MenuButton(New Point(1050 - (i \ 3) * 70, 125 + (i Mod 3) * 20), bsize, MenuButton.ButtonStyle.ToggleButton, 0)

            With cMemberTurnButton(i)
                .Draw(Disp.Image, Screens.Images.GetImage("メンバーリストbase"), Screens.Images.GetImage("メンバーリストover"), 60, 15, i, 0, CStr(i))
                .Visible = True
                .Enabled = True
                .Tag = i
                AddHandler .ButtonClicked, AddressOf MemberTurnSave
                AddHandler .ButtonEntered, AddressOf MemberTurnMouseEnter
                AddHandler .ButtonLeft, AddressOf MemberTurnMouseLeave
                .AllowDrop = True
            End With
            Disp.Controls.Add(cMemberTurnButton(i))

        Next

        ' Lists crew available to add; clicking a row fills the first empty slot, dragging a row
        ' drops it onto a slot.
        cList = New GraphicalGridControl(New Point(600, 200), Disp.Image, False)
        With cList
            .CheckEnabled = False
            .MultiSelect = False
            .RowHeight = 22
            .VisibleRows = 17
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
        End With
        Disp.Controls.Add(cList)

        cProductList = New GraphicalGridControl(New Point(50, 120), Disp.Image, False)
        With cProductList
            .MultiSelect = False
            .RowHeight = 22
            .VisibleRows = 21
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
        End With
        Disp.Controls.Add(cProductList)


        Dim bitplayer(5) As Bitmap


        'プレイヤー画像
        For i As Integer = 0 To 5
            cPlayer(i) = New PictureBox
            With cPlayer(i)
                ' Slots sit 62 pixels apart from x = 600, each with its own 56×56 bitmap that
                ' DispPlayer draws into.
                .Location = New Point(600 + i * 62, 125)
                .Size = New Size(56, 56)
                .Visible = False
                .Enabled = True
                .AllowDrop = True
                bitplayer(i) = New Bitmap(.Size.Width, .Size.Height)
                .Image = bitplayer(i)
                .Tag = i
                AddHandler .DragOver, AddressOf surfaceDragOver
                AddHandler .DragDrop, AddressOf surfaceDragDrop
                AddHandler .MouseDown, AddressOf surfaceDown
                AddHandler .GiveFeedback, AddressOf surfaceGiveFeedback
                AddHandler .MouseLeave, AddressOf PicMouseLeave
                AddHandler .MouseEnter, AddressOf PicMouseEnter
                AddHandler .MouseUp, AddressOf surfaceUp
            End With
            Disp.Controls.Add(cPlayer(i))
        Next

        cExPlayer = New PictureBox
        With cExPlayer
            .Location = New Point(150, 600)
            .Size = New Size(850, 25)

            Dim exbit = New Bitmap(.Size.Width, .Size.Height)
            .Image = exbit
            .Visible = True
            .AllowDrop = True

        End With
        Disp.Controls.Add(cExPlayer)

        'マップ
        cMap = New PictureBox
        With cMap
            .Location = New Point(50, 125)
            .Size = New Size(300, 300)

            Dim mbit = New Bitmap(.Size.Width, .Size.Height)
            mbit.SetResolution(96.012F, 96.012F)

            Using gr2 = Graphics.FromImage(mbit)
                gr2.DrawImage(Screens.Images.GetImage("島周辺"), 0, 0, New Rectangle(0, 0, 300, 300), GraphicsUnit.Pixel)
            End Using

            .Image = mbit

            .Visible = False
        End With
        Disp.Controls.Add(cMap)

        ' Halved, these give locations inside the 300×300 map, e.g. square 0 at (175, 20) and
        ' square 3 at (20, 185).
        Dim sqx As Integer() = {350, 160, 40, 40, 160, 350, 480, 480}
        Dim sqy As Integer() = {40, 40, 200, 370, 480, 480, 370, 200}
        Dim bitsquare(7) As Bitmap

        'マップマス目
        For i As Integer = 0 To cMapSquare.Count - 1
            cMapSquare(i) = New PictureBox
            With cMapSquare(i)
                .Location = New Point(sqx(i) \ 2, sqy(i) \ 2)
                .Size = New Size(GridIX, GridIX)
                bitsquare(i) = New Bitmap(.Size.Width, .Size.Height)
                bitsquare(i).SetResolution(96.012F, 96.012F)
                .Image = bitsquare(i)
                .Visible = False
                .Tag = i
                AddHandler .MouseEnter, AddressOf _MouseEnter
                AddHandler .MouseLeave, AddressOf _MouseLeave
                AddHandler .MouseUp, AddressOf _MouseUp
            End With
            cMap.Controls.Add(cMapSquare(i))
        Next

        cMapOver = New PictureBox
        With cMapOver
            .Location = New Point(50, 450)
            .Size = New Size(300, 130)

            Dim bitec = New Bitmap(.Size.Width, .Size.Height)
            bitec.SetResolution(96.012F, 96.012F)

            .Image = bitec
            .Visible = False
            .AllowDrop = True
        End With
        Disp.Controls.Add(cMapOver)

        cExMapSquare = New PictureBox
        With cExMapSquare
            .Location = New Point(350, 220)
            .Size = New Size(230, 210)

            Dim bitmapover = New Bitmap(.Size.Width, .Size.Height)
            .Image = bitmapover
            .Visible = False
        End With
        Disp.Controls.Add(cExMapSquare)

        Dim bitsubplayer(9) As Bitmap

        For i As Integer = 0 To 9
            cBtnGd(i) = New PictureBox
            With cBtnGd(i)
                ' Item buttons at 30-pixel steps from x = 820; Screens.DrawActionPoints paints
                ' them.
                .Location = New Point(820 + i * 30, 80)
                .Size = New Size(25, 25)
                bitsubplayer(i) = New Bitmap(.Size.Width, .Size.Height)
                .Image = bitsubplayer(i)
                .Visible = True
                .Tag = i
                AddHandler .MouseUp, AddressOf btngdMouseUp
            End With
            Disp.Controls.Add(cBtnGd(i))
        Next

        ' Drags started from cList rows reach cListRowTargeted through this handler.
        AddHandler cList.RowTargeted, AddressOf cListRowTargeted
    End Sub

    ''' <summary>
    ''' Uses one item with id 160 + button index to add (index + 1) × 10 action points, e.g. button
    ''' 2 uses item 162 for 30 points. Nothing happens without the item or when action points are
    ''' already at the maximum; otherwise header, item buttons, slots and status strip are redrawn.
    ''' </summary>
    Private Sub btngdMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim teiban As Integer
        teiban = CType(sender, PictureBox).Tag
        Dim mrank As Integer
        mrank = 160 + teiban

        If Screens.Ships.GetItemQuantity(mrank) > 0 AndAlso Screens.Game.ActionPoints < Screens.Game.GetMaxActionPoints() Then
            Screens.Ships.ReduceItem(mrank, 1)
            Screens.Game.AddActionPoints((teiban + 1) * 10)

            Screens.DrawHeader(Disp, "商店街")
            Screens.DrawActionPoints(cBtnGd)
            DispMenPlayer()
            DispPlayer()

            Select Case MSelect
                Case "安売り", "流行"
                    DispSaleStatus()
                Case "詭計", "索敵", "虚実"
                    DispMapStatus()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Saves or loads the slot set for three saved sets. Values 0–2 store each of the six slot ids
    ''' into that set and preview it; values 3–5 load set value − 3, emptying any slot whose member
    ''' is mood-flagged (both action routines flag every participant), then redraw slots and status.
    ''' </summary>
    Private Sub MemberTurnSave(ByVal value As String)
        ' Ignored while the screen is hidden or disabled, as during a modal overlay.
        If Disp.Visible = False Then Exit Sub
        If Disp.Enabled = False Then Exit Sub

        Select Case value
            Case "0", "1", "2"
                For i As Integer = 0 To 5
                    Screens.Ships.SetFleetLinkValue(GameState.UpgradeKind.Navigators, CInt(value), i, PbMember(i))
                Next
                Screens.DrawCrewPanel(Disp, cExMapSquare, GameState.UpgradeKind.Navigators, CInt(value))
            Case "3", "4", "5"
                For i As Integer = 0 To 5
                    PbMember(i) = Screens.Ships.GetFleetLinkValue(GameState.UpgradeKind.Navigators, CInt(value) - 3, i)
                    If PbMember(i) > 0 AndAlso Screens.Ships.IsMoodFlagged(PbMember(i)) Then
                        PbMember(i) = 0
                    End If
                Next
                DispMenPlayer()
                DispPlayer()
                Select Case MSelect
                    Case "安売り", "流行"
                        DispSaleStatus()
                    Case Else
                        ' Map modes refresh through DispMSqList, which redraws the panel for the
                        ' chosen square and then the status strip.
                        DispMSqList(PbMoveTurn)
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Previews saved set 0–2 in the hover panel for both the save and the load button of that set.
    ''' </summary>
    Private Sub MemberTurnMouseEnter(ByVal value As String)
        Dim slot As Integer
        Select Case value
            Case "0", "1", "2"
                slot = CInt(value)
            Case Else
                slot = CInt(value) - 3
        End Select
        Screens.DrawCrewPanel(Disp, cExMapSquare, GameState.UpgradeKind.Navigators, slot)
    End Sub
    Private Sub MemberTurnMouseLeave()
        cExMapSquare.Visible = False
    End Sub

    ''' <summary>
    ''' Clicking a square selects it and refreshes the status; the panel keeps showing the hovered
    ''' square until the mouse leaves.
    ''' </summary>
    Private Sub _MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim i As Integer
        i = CType(sender, PictureBox).Tag
        PbMoveTurn = i
        DispMapStatus()
    End Sub
    ''' <summary>
    ''' Hovering shows that square's info without changing the selection.
    ''' </summary>
    Private Sub _MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer
        i = CType(sender, PictureBox).Tag
        DispMSqList(i)
    End Sub
    ''' <summary>
    ''' Restores the panel for the selected square, or for none when PbMoveTurn is -1.
    ''' </summary>
    Private Sub _MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer
        i = CType(sender, PictureBox).Tag
        DispMSqList(PbMoveTurn)
    End Sub

    ''' <summary>
    ''' Drop handler for the slot pictures, taking "航海士:id" from cList or "移動:id" from another slot.
    ''' If the id already sits in another slot, that slot takes this slot's previous member or
    ''' becomes empty, so slots swap: [5, 9] with 5 dropped on slot 1 become [9, 5]. The target slot
    ''' then gets the id and the views are redrawn.
    ''' </summary>
    Private Sub surfaceDragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim i As Integer
        i = CType(sender, PictureBox).Tag

        If e.Data.GetDataPresent(GetType(String)) = True Then
            Dim value As String = e.Data.GetData(GetType(String))

            If value.StartsWith("航海士:") OrElse value.StartsWith("移動:") Then
                Dim st() As String
                Dim ike As String = value
                st = ike.Split(New Char() {":"c})

                ' A non-numeric id places nothing, but the views are still redrawn.
                If IsNumeric(st(1)) = True Then
                    Dim cnt As Integer = st(1)
                    For j As Integer = 0 To PbMember.Length - 1
                        If PbMember(j) = cnt Then
                            If j <> i Then
                                If PbMember(i) > 0 Then
                                    PbMember(j) = PbMember(i)
                                Else
                                    PbMember(j) = 0
                                End If
                            End If

                        End If
                    Next
                    PbMember(i) = cnt
                End If
                DispMenPlayer()
                DispPlayer()
                Select Case MSelect
                    Case "安売り", "流行"
                        DispSaleStatus()
                    Case "詭計", "索敵", "虚実"
                        DispMapStatus()
                End Select

            End If

        End If
    End Sub
    ''' <summary>
    ''' Allows Move only for the two accepted prefixes followed by a numeric id; any other string
    ''' shows None.
    ''' </summary>
    Private Sub surfaceDragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim imember As Integer
        imember = CType(sender, PictureBox).Tag

        If e.Data.GetDataPresent(GetType(String)) = True Then
            Dim st() As String
            Dim st2() As String
            Dim ike As String = CStr(e.Data.GetData(GetType(String)))

            If ike.StartsWith("航海士:") Then
                st = ike.Split(New Char() {":"c})
                If IsNumeric(st(1)) = True Then
                    e.Effect = DragDropEffects.Move
                Else
                    e.Effect = DragDropEffects.None
                End If
            ElseIf ike.StartsWith("移動:") Then
                st2 = ike.Split(New Char() {":"c})
                If IsNumeric(st2(1)) = True Then
                    e.Effect = DragDropEffects.Move
                Else
                    e.Effect = DragDropEffects.None
                End If
            Else
                e.Effect = DragDropEffects.None
            End If

        End If
    End Sub

    ''' <summary>
    ''' Replaces the drag cursor with an icon of the dragged member's card, using index 0, 1 or 2
    ''' for Copy, Move or anything else.
    ''' </summary>
    Private Sub surfaceGiveFeedback(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs)
        Dim imember As Integer
        imember = CType(sender, PictureBox).Tag
        ' デフォルトのカーソルを使用しない
        e.UseDefaultCursors = False

        ' 状況によって、カーソルを設定する
        Dim myIcon As Icon

        If e.Effect = DragDropEffects.Copy Then
            myIcon = ControlCapture.CreateDragIcon(Screens.Ships.RenderCrewCard(PbMove), 0, 56, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            myIcon = ControlCapture.CreateDragIcon(Screens.Ships.RenderCrewCard(PbMove), 1, 56, False)
        ElseIf e.Effect = DragDropEffects.None Then
            myIcon = ControlCapture.CreateDragIcon(Screens.Ships.RenderCrewCard(PbMove), 2, 56, False)
        Else
            myIcon = ControlCapture.CreateDragIcon(Screens.Ships.RenderCrewCard(PbMove), 2, 56, False)
        End If

        Dim myCursor As New Cursor(myIcon.Handle)
        Cursor.Current = myCursor
        ' Cursor のリソースを破棄する
        ControlCapture.DestroyIcon(myIcon.Handle)

    End Sub

    ''' <summary>
    ''' A left press on a filled slot starts a drag carrying "移動:id"; DoDragDrop returns only after
    ''' the drag ends, and the cursor is then set from the card icon with index 2.
    ''' </summary>
    Private Sub surfaceDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim imember As Integer
        imember = CType(sender, PictureBox).Tag

        If PbMember(imember) > 0 Then
            If e.Button = MouseButtons.Left Then
                PbMove = PbMember(imember)
                Dim effect As DragDropEffects = cPlayer(imember).DoDragDrop("移動:" & CStr(PbMove), DragDropEffects.All)

                Dim chara As MixedRecord
                Dim iSBit As Bitmap
                chara = Screens.ShipItems.GetRecord(PbMove)
                iSBit = Screens.Ships.RenderCrewCard(PbMove)
                Dim myIcon = ControlCapture.CreateDragIcon(iSBit, 2, 56, False)
                Dim myCursor As New Cursor(myIcon.Handle)
                Cursor.Current = myCursor

                '後始末を行う
                ControlCapture.DestroyIcon(myIcon.Handle)


            End If
        End If

    End Sub

    ''' <summary>
    ''' A right click on a filled slot empties it and redraws slots and status.
    ''' </summary>
    Private Sub surfaceUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim i As Integer
        i = CType(sender, PictureBox).Tag
        If PbMember(i) > 0 Then
            If e.Button = MouseButtons.Right Then
                PbMember(i) = 0
                DispMenPlayer()
                DispPlayer()
                Select Case MSelect
                    Case "安売り", "流行"
                        DispSaleStatus()
                    Case "詭計", "索敵", "虚実"
                        DispMapStatus()
                End Select
                cExMapSquare.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the slot member's card in the hover panel; the slot value is passed as is, 0 for an
    ''' empty slot.
    ''' </summary>
    Private Sub PicMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Dim imember As Integer
        imember = CType(sender, PictureBox).Tag
        Screens.DrawShipCard(Disp, cExMapSquare, PbMember(imember))
    End Sub
    Private Sub PicMouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        cExMapSquare.Visible = False
    End Sub

    ''' <summary>
    ''' Dispatches menu buttons by caption. 港に戻る disables the screen and raises BackRequested; 確定
    ''' runs the mode's action when msgselect is set, else shows msgtxt; the mode buttons set
    ''' MSelect and switch views: products for 安売り and 流行, the map for 詭計 and 索敵, DispFeint for 虚実.
    ''' </summary>
    Private Sub ButtonClick(ByVal value As String)
        If Disp.Visible = False Then Exit Sub
        If Disp.Enabled = False Then Exit Sub

        AllowDenpyo = True
        Select Case value
            Case "港に戻る"
                Disp.Enabled = False
                RaiseEvent BackRequested()
            Case "確定"
                If msgselect Then
                    Select Case MSelect
                        Case "安売り", "流行"
                            ShinryakuDenpyo()
                        Case "詭計", "索敵", "虚実"
                            DenpyoTeian()
                    End Select
                Else
                    ' The returned choice is ignored; the dialog only lists the reasons from the
                    ' last status update.
                    AskConfirmation(msgtxt, False)
                End If
            Case "安売り", "流行"
                MSelect = value
                DispProductList()
            Case "詭計", "索敵"
                MSelect = value
                DispMap()
            Case "虚実"
                MSelect = value
                DispFeint()
        End Select
    End Sub

    ''' <summary>
    ''' Same cursor logic as surfaceGiveFeedback, for drags that start in cList.
    ''' </summary>
    Private Sub cListGiveFeedback(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs) Handles cList.FeedbackRequested
        ' デフォルトのカーソルを使用しない
        e.UseDefaultCursors = False

        ' 状況によって、カーソルを設定する
        Dim myIcon As Icon

        If e.Effect = DragDropEffects.Copy Then
            myIcon = ControlCapture.CreateDragIcon(Screens.Ships.RenderCrewCard(PbMove), 0, 56, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            myIcon = ControlCapture.CreateDragIcon(Screens.Ships.RenderCrewCard(PbMove), 1, 56, False)
        ElseIf e.Effect = DragDropEffects.None Then
            myIcon = ControlCapture.CreateDragIcon(Screens.Ships.RenderCrewCard(PbMove), 2, 56, False)
        Else
            myIcon = ControlCapture.CreateDragIcon(Screens.Ships.RenderCrewCard(PbMove), 2, 56, False)
        End If

        Dim myCursor As New Cursor(myIcon.Handle)
        Cursor.Current = myCursor
        ' Cursor のリソースを破棄する
        ControlCapture.DestroyIcon(myIcon.Handle)

    End Sub
    ''' <summary>
    ''' Records the row's ID as the dragged member and starts a drag carrying "航海士:id" from the
    ''' given picture.
    ''' </summary>
    Private Sub cListRowTargeted(ByVal x As Integer, ByVal target As PictureBox)
        PbMove = CInt(cList.GetCellValueByHeader(x, "ID"))
        target.DoDragDrop("航海士:" & CStr(PbMove), DragDropEffects.All)
    End Sub
    ''' <summary>
    ''' Picking a product sets the target and refreshes the status, which may enable 確定.
    ''' </summary>
    Private Sub cProductListSelect(ByVal x As Integer, ByVal y As Integer) Handles cProductList.RowSelected
        PbMoveRank = CInt(cProductList.GetCellValueByHeader(x, "ID"))
        DispSaleStatus()
    End Sub
    Private Sub cListMouseLeave() Handles cList.SelectionCleared
        cExMapSquare.Visible = False
    End Sub
    Private Sub cListMouseEnter(ByVal x As Integer, ByVal y As Integer) Handles cList.CellHovered
        Dim j As Integer = CInt(cList.GetCellValueByHeader(x, "ID"))
        Screens.DrawShipCard(Disp, cExMapSquare, j)
    End Sub

    ''' <summary>
    ''' Ends the wait loop in AskConfirmation and cEventOpen.
    ''' </summary>
    Private Sub cmsgDecision() Handles cMSG.Closed
        msgon = False
    End Sub
    ''' <summary>
    ''' Clicking a row puts its ID into the first empty slot below the Navigators level; when all
    ''' are filled nothing changes.
    ''' </summary>
    Private Sub cListSelect(ByVal x As Integer, ByVal y As Integer) Handles cList.RowSelected
        Dim j As Integer = CInt(cList.GetCellValueByHeader(x, "ID"))
        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Navigators) - 1
            If PbMember(i) = 0 Then
                PbMember(i) = j
                DispMenPlayer()
                DispPlayer()
                Select Case MSelect
                    Case "安売り", "流行"
                        DispSaleStatus()
                    Case "詭計", "索敵", "虚実"
                        DispMapStatus()
                End Select
                Exit Sub
            End If
        Next

    End Sub

#Region "delegate"
    ''' <summary>
    ''' Parameterless delegates for the three public events; ActionStarting and ActionFinished
    ''' bracket each modal overlay.
    ''' </summary>
    Public Delegate Sub BackRequestedHandler()
    Public Delegate Sub ActionStartingHandler()
    Public Delegate Sub ActionFinishedHandler()
#End Region
End Class
