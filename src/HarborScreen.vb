'海賊戦闘の結果・航海結果・シーズン終了・特産品暴落を埠頭画面に表示する
Public Class HarborScreen

    ''' <summary>
    ''' Every panel is drawn straight into this box's Image bitmap, and the confirm button is its
    ''' child. While the box is disabled, OnConfirmClick ignores clicks.
    ''' </summary>
    Private WithEvents Disp As PictureBox '背景画像
    ''' <summary>
    ''' Created fresh for each overlay dialog and set back to Nothing afterwards. It is declared
    ''' WithEvents so that its Closed event reaches OnDialogClosed.
    ''' </summary>
    Private WithEvents cMSG As ControlCapture.DialogOverlay
    ''' <summary>
    ''' Polled by every wait loop. It is set True before a loop starts and cleared by CloseDialog,
    ''' OnDialogClosed or OnConfirmClick.
    ''' </summary>
    Private waiting As Boolean = False
    Private btnYes As MenuButton
    ''' <summary>
    ''' True only while a voyage result from ShowRewardResult is on screen, so that the next click
    ''' advances the turn.
    ''' </summary>
    Private turnResult As Boolean
    ''' <summary>
    ''' Set when ShowRewardResult gets a negative cost; it stops that voyage from requesting an
    ''' autosave.
    ''' </summary>
    Private noAutoSave As Boolean
    ''' <summary>
    ''' Decided when a voyage turn is advanced, and read at the end of OnConfirmClick to decide
    ''' whether AutoSaved is raised.
    ''' </summary>
    Private autoSaveRequested As Boolean = False
    ''' <summary>
    ''' Marks that the season-end panel is showing, so that the next click rebalances and proceeds.
    ''' </summary>
    Private seasonEndShown As Boolean = False
    ''' <summary>
    ''' Marks that the price-crash panel is showing, so that the next click can go on to the season
    ''' end.
    ''' </summary>
    Private priceCrashShown As Boolean = False

    ''' <summary>
    ''' Raised once the harbor sequence is finished. Opening and Closing bracket each modal wait.
    ''' </summary>
    Public Event Proceeded As ProceedHandler
    Public Event Opening As OpeningHandler
    Public Event Closing As ClosingHandler
    Public Event AutoSaved As AutoSaveHandler
    Public Event Returned As ReturnHandler
    Public Event Reset As ResetHandler

    ''' <summary>
    ''' Builds a darkened snapshot of Disp holding the message, AP and materials tiles and up to
    ''' four item tiles, shows it in an overlay with yes/no buttons, and blocks until the overlay
    ''' closes. Navigator items are added to Ships while their tiles are drawn, but AP and materials
    ''' are only displayed here, not credited.
    ''' </summary>
    Private Sub ShowItemDialog(ByVal message As String, ByVal apGain As Integer, ByVal materials As Integer, ByVal items As Collection)
        Dim bmp As Bitmap
        Dim pt As Point
        Dim sz As New Size(800, 480)
        ' Centres the panel. For example, if Disp is 1024x768, pt = ((1024-800)\2, (768-480)\2) =
        ' (112, 144).
        pt = New Point((Disp.Width - sz.Width) \ 2, (Disp.Height - sz.Height) \ 2)
        Dim fn14 As New Font("MS UI Gothic", 14)
        Dim slot As Integer
        Dim lines() As String
        Dim i As Integer
        Dim itemSlot As Integer
        Dim entry As TripleSettings
        Dim frameKey, iconKey, itemName, countText As String
        Dim tier As CrewManager.Tier
        Dim unit As UnitStats
        Dim n As Integer

        ' The panel is drawn over a captured copy of the current screen, not over Disp.Image
        ' itself; that copy is disposed after the wait.
        bmp = ControlCapture.CaptureToBitmap(Disp)
        Helpers.OverlayColorRectangle(bmp, pt, sz, Color.Black, 50)
        Helpers.DrawBitmapBorder(bmp, pt, sz, Color.Gold, 1)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' CRLF is turned into CR and the text is split on CR, so both line-ending styles work.
            ' Each line gets a 20-pixel row; the third line (i = 2) sits at pt.Y + 60.
            lines = message.Replace(vbCrLf, vbCr).Split(CChar(vbCr))
            For i = 0 To lines.Count - 1
                Helpers.DrawAlignedText(g, lines(i), fn14, New RectangleF(pt.X + 20, pt.Y + 20 + i * 20, 360, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Next
            ' slot places reward tiles in a two-column grid: the column is slot Mod 2 (190 px
            ' apart) and the row is slot \ 2 (70 px apart). Slot 1 lands at X + 190 on row 0, and
            ' slot 2 at X + 20 on the next row.
            slot = 0
            If apGain > 0 Then
                g.DrawImage(Screens.Images.LoadImage("枠システム"), pt.X + 20, pt.Y + 300, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.LoadImage("AP"), pt.X + 23, pt.Y + 303, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, "AP獲得", fn14, New RectangleF(pt.X + 80, pt.Y + 300, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "+" & apGain.ToString("0,#"), fn14, New RectangleF(pt.X + 80, pt.Y + 320, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                slot += 1
            End If
            If materials > 0 Then
                g.DrawImage(Screens.Images.LoadImage("枠システム"), pt.X + 20 + (slot Mod 2) * 190, pt.Y + 300 + (slot \ 2) * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.LoadImage("資材"), pt.X + 23 + (slot Mod 2) * 190, pt.Y + 303 + (slot \ 2) * 70, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, "資材獲得", fn14, New RectangleF(pt.X + 80 + (slot Mod 2) * 190, pt.Y + 300 + (slot \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "+" & materials.ToString("0,#"), fn14, New RectangleF(pt.X + 80 + (slot Mod 2) * 190, pt.Y + 320 + (slot \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                slot += 1
            End If
            ' Item tiles are drawn only for one to four entries. They use their own grid starting
            ' at Y + 160, above the reward tiles at Y + 300.
            If items.Count > 0 AndAlso items.Count <= 4 Then
                itemSlot = 0
                For Each entry In items
                    With entry
                        ' Counter0 of each entry is read as a crew tier, Counter1 as the item id
                        ' and Counter2 as the count. Only Navigator entries fill in the name,
                        ' icon, frame and count; other tiers keep empty keys.
                        tier = CType(.Counter0, CrewManager.Tier)
                        iconKey = ""
                        frameKey = ""
                        itemName = ""
                        countText = ""
                        If tier = CrewManager.Tier.Navigator Then
                            unit = Screens.ShipItems.GetUnit(.Counter1)
                            itemName = unit.Name
                            iconKey = Screens.Ships.GetIconKey(.Counter1)
                            frameKey = "枠航海士アイテム"
                            countText = .Counter2 & "個"
                            ' Adds the item once per unit counted, so granting happens as a side
                            ' effect of drawing. Passing the same collection again would grant the
                            ' items again.
                            For n = 1 To .Counter2
                                Screens.Ships.AddItem(.Counter1)
                            Next
                        End If
                        g.DrawImage(Screens.Images.LoadImage(frameKey), pt.X + 20 + (itemSlot Mod 2) * 190, pt.Y + 160 + (itemSlot \ 2) * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        g.DrawImage(Screens.Images.LoadImage(iconKey), pt.X + 23 + (itemSlot Mod 2) * 190, pt.Y + 163 + (itemSlot \ 2) * 70, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        Helpers.DrawAlignedText(g, itemName, fn14, New RectangleF(pt.X + 80 + (itemSlot Mod 2) * 190, pt.Y + 160 + (itemSlot \ 2) * 70, 110, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Helpers.DrawAlignedText(g, countText, fn14, New RectangleF(pt.X + 80 + (itemSlot Mod 2) * 190, pt.Y + 180 + (itemSlot \ 2) * 70, 110, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End With
                    itemSlot += 1
                Next
            ElseIf items.Count > 4 Then
                For Each entry In items
                Next
            End If
        End Using
        ' Disabling Disp makes OnConfirmClick ignore the button while the overlay is up.
        Disp.Enabled = False
        RaiseEvent Opening()
        waiting = True
        ' The overlay gets the darkened snapshot and is placed on the main form at the same point.
        ' Its Closed event, or a call to CloseDialog, ends the loop below.
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, pt, sz, bmp, "はい", "いいえ")
        cMSG.ShowMessage("", False, False, 10, "")
        Application.DoEvents()
        ' Pumps messages every 100 ms so the UI keeps working, and does not return until waiting
        ' is False. Other handlers, including nested panels, can run inside these DoEvents calls.
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waiting
        Application.DoEvents()
        ' Cleanup runs before Closing is raised and Disp is enabled again, so listeners see the
        ' overlay already gone.
        bmp.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing
        RaiseEvent Closing()
        Disp.Enabled = True
        fn14.Dispose()
    End Sub

    ''' <summary>
    ''' Uses the same modal pattern as ShowItemDialog with a 640x480 panel, but the overlay draws
    ''' the message itself and withCancel is passed straight to ShowMessage. Returns the overlay's
    ''' confirmed state.
    ''' </summary>
    Private Function AskConfirmation(ByVal message As String, ByVal withCancel As Boolean) As Boolean
        Disp.Enabled = False
        Dim bmp As Bitmap
        Dim pt As Point
        Dim sz As Size
        Dim result As Boolean
        RaiseEvent Opening()
        sz = New Size(640, 480)
        pt = New Point((Disp.Width - sz.Width) \ 2, (Disp.Height - sz.Height) \ 2)
        bmp = ControlCapture.CaptureToBitmap(Disp)
        Helpers.OverlayColorRectangle(bmp, pt, sz, Color.Black, 50)
        Helpers.DrawBitmapBorder(bmp, pt, sz, Color.Gold, 1)
        waiting = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, pt, sz, bmp, "はい", "いいえ")
        cMSG.ShowMessage(message, withCancel, False, 10, "")
        Application.DoEvents()
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waiting
        Application.DoEvents()
        ' The answer must be read before ReleaseBitmap and before cMSG is set to Nothing, because
        ' the overlay object is dropped right after.
        result = cMSG.IsConfirmed()
        bmp.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing
        RaiseEvent Closing()
        Disp.Enabled = True
        Return result
    End Function

    ''' <summary>
    ''' Repaints the harbor scene and draws an 800x480 report panel into Disp.Image, crediting each
    ''' positive amount and item to the game state as its tile is drawn. It does not block: it ends
    ''' by showing the confirm button and enabling Disp, so the next click reaches OnConfirmClick.
    ''' </summary>
    Private Sub ShowReport(ByVal message As String, ByVal apGain As Integer, ByVal materials As Integer, ByVal items As Collection, Optional ByVal gp As Integer = 0, Optional ByVal gold As Integer = 0, Optional ByVal goodId As Integer = 0, Optional ByVal promotion As WorldManager.PromotionKind = WorldManager.PromotionKind.None, Optional ByVal sideMessage As String = "")
        Dim pt As Point
        Dim sz As New Size(800, 480)
        pt = New Point((Disp.Width - sz.Width) \ 2, (Disp.Height - sz.Height) \ 2)
        Dim fnText As New Font("MS UI Gothic", 12)
        Dim fnName As New Font("MS UI Gothic", 12)
        Dim slot As Integer
        Dim lines() As String
        Dim i, itemSlot As Integer
        Dim entry As TripleSettings
        Dim frameKey, iconKey, itemName, countText As String
        Dim tier As CrewManager.Tier
        Dim unit As UnitStats
        Dim n As Integer
        Dim record As ItemRecord
        Dim m As Integer
        Dim promotionText As String
        Dim sideLines() As String
        Dim sideY, j As Integer

        ' Drawing into Disp.Image changes the bitmap that stays on screen, so the harbor image is
        ' painted again first to wipe any earlier panel.
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            g.DrawImage(Screens.Images.LoadImage("埠頭"), 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)
        End Using
        Screens.DrawHeader(Disp, "")
        Screens.DrawIsland(Disp, 0)
        Screens.DrawFleet(Disp, 0)
        With Disp
            .Refresh()
            .BringToFront()
        End With
        ' The short sleep and DoEvents let the fresh background paint before the panel is drawn
        ' over it.
        Threading.Thread.Sleep(100)
        Application.DoEvents()
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Helpers.FillTransparentRectangle(g, pt, sz, Color.Black, 50)
            Helpers.DrawRectangleBorder(g, New Rectangle(pt, sz), 1, Color.Gold)
            lines = message.Replace(vbCrLf, vbCr).Split(CChar(vbCr))
            For i = 0 To lines.Count - 1
                Helpers.DrawAlignedText(g, lines(i), fnText, New RectangleF(pt.X + 20, pt.Y + 20 + i * 20, 380, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Next
            ' Tiles fill the grid in the order AP, gold, materials, GP, then items. For example,
            ' with only AP and GP, AP takes slot 0, GP slot 1 at X + 190, and the first item slot
            ' 2 on the second row at Y + 300.
            slot = 0
            If apGain > 0 Then
                g.DrawImage(Screens.Images.LoadImage("枠システム"), pt.X + 20, pt.Y + 230, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.LoadImage("AP"), pt.X + 23, pt.Y + 233, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, "AP獲得", fnText, New RectangleF(pt.X + 80, pt.Y + 230, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "+" & apGain.ToString("0,#"), fnText, New RectangleF(pt.X + 80, pt.Y + 250, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                slot += 1
                ' Crediting happens only here and only for a positive amount, so a zero or
                ' negative value skips both the tile and the credit.
                Screens.Game.AddRenown(apGain)
            End If
            If gold > 0 Then
                g.DrawImage(Screens.Images.LoadImage("枠システム"), pt.X + 20 + (slot Mod 2) * 190, pt.Y + 230 + (slot \ 2) * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.LoadImage("金貨"), pt.X + 23 + (slot Mod 2) * 190, pt.Y + 233 + (slot \ 2) * 70, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, "金貨獲得", fnText, New RectangleF(pt.X + 80 + (slot Mod 2) * 190, pt.Y + 230 + (slot \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "+" & gold.ToString("0,#"), fnText, New RectangleF(pt.X + 80 + (slot Mod 2) * 190, pt.Y + 250 + (slot \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Screens.Game.AddGold(gold)
                slot += 1
            End If
            If materials > 0 Then
                g.DrawImage(Screens.Images.LoadImage("枠システム"), pt.X + 20 + (slot Mod 2) * 190, pt.Y + 230 + (slot \ 2) * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.LoadImage("資材"), pt.X + 23 + (slot Mod 2) * 190, pt.Y + 233 + (slot \ 2) * 70, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, "資材獲得", fnText, New RectangleF(pt.X + 80 + (slot Mod 2) * 190, pt.Y + 230 + (slot \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "+" & materials.ToString("0,#"), fnText, New RectangleF(pt.X + 80 + (slot Mod 2) * 190, pt.Y + 250 + (slot \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                slot += 1
                Screens.Game.AddSupplies(materials)
            End If
            If gp > 0 Then
                g.DrawImage(Screens.Images.LoadImage("枠システム"), pt.X + 20 + (slot Mod 2) * 190, pt.Y + 230 + (slot \ 2) * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.LoadImage("GP"), pt.X + 23 + (slot Mod 2) * 190, pt.Y + 233 + (slot \ 2) * 70, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, "GP獲得", fnText, New RectangleF(pt.X + 80 + (slot Mod 2) * 190, pt.Y + 230 + (slot \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "+" & gp.ToString("0,#"), fnText, New RectangleF(pt.X + 80 + (slot Mod 2) * 190, pt.Y + 250 + (slot \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                slot += 1
                ' GP is not added to a balance here; it is handed to the calendar's
                ' current-territory update.
                Screens.Calendar.UpdateCurrentTerritory(gp)
            End If
            ' Items continue from the current slot instead of restarting at 0, so they follow the
            ' reward tiles in the same grid. One to four items are drawn; otherwise none are.
            If items.Count > 0 AndAlso items.Count <= 4 Then
                itemSlot = slot
                For Each entry In items
                    With entry
                        tier = CType(.Counter0, CrewManager.Tier)
                        iconKey = ""
                        frameKey = ""
                        itemName = ""
                        countText = ""
                        ' Navigator entries are granted through Ships using a UnitStats name. Ship
                        ' entries are granted through TradeGoods using an ItemRecord name. Any
                        ' other tier grants nothing and draws with empty keys.
                        Select Case tier
                            Case CrewManager.Tier.Navigator
                                unit = Screens.ShipItems.GetUnit(.Counter1)
                                itemName = unit.Name
                                iconKey = Screens.Ships.GetIconKey(.Counter1)
                                frameKey = "枠航海士アイテム"
                                countText = .Counter2 & "個"
                                For n = 1 To .Counter2
                                    Screens.Ships.AddItem(.Counter1)
                                Next
                            Case CrewManager.Tier.Ship
                                record = Screens.ShipItems.GetShipItem(.Counter1)
                                itemName = record.Name
                                iconKey = Screens.TradeGoods.GetIconKey(.Counter1)
                                frameKey = "枠船アイテム"
                                countText = .Counter2 & "個"
                                For m = 1 To .Counter2
                                    Screens.TradeGoods.AddItem(.Counter1)
                                Next
                        End Select
                        g.DrawImage(Screens.Images.LoadImage(frameKey), pt.X + 20 + (itemSlot Mod 2) * 190, pt.Y + 230 + (itemSlot \ 2) * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        g.DrawImage(Screens.Images.LoadImage(iconKey), pt.X + 23 + (itemSlot Mod 2) * 190, pt.Y + 233 + (itemSlot \ 2) * 70, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        Helpers.DrawAlignedText(g, itemName, fnName, New RectangleF(pt.X + 80 + (itemSlot Mod 2) * 190, pt.Y + 230 + (itemSlot \ 2) * 70, 140, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Helpers.DrawAlignedText(g, countText, fnText, New RectangleF(pt.X + 80 + (itemSlot Mod 2) * 190, pt.Y + 250 + (itemSlot \ 2) * 70, 140, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End With
                    itemSlot += 1
                Next
            ElseIf items.Count > 4 Then
                For Each entry In items
                Next
            End If
            ' The promotion notice sits in the right column at X + 400. Any kind other than Trend,
            ' including None, produces the 安売り wording.
            If goodId > 0 Then
                g.DrawImage(Screens.Images.LoadImage("枠特産品"), pt.X + 400, pt.Y + 20, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.LoadImage(Screens.Islands.GetGoodName(goodId)), pt.X + 403, pt.Y + 23, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                promotionText = ""
                If promotion = WorldManager.PromotionKind.Trend Then
                    promotionText = "流行"
                Else
                    promotionText = "安売り"
                End If
                Helpers.DrawAlignedText(g, Screens.Islands.GetGoodName(goodId) & "が" & promotionText & "しています", fnText, New RectangleF(pt.X + 460, pt.Y + 21, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If
            ' Side text starts at the top of the right column and moves down 70 px when the
            ' promotion tile is there.
            If sideMessage <> "" Then
                sideY = pt.Y + 20
                If goodId > 0 Then
                    sideY += 70
                End If
                sideLines = sideMessage.Replace(vbCrLf, vbCr).Split(CChar(vbCr))
                For j = 0 To sideLines.Count - 1
                    Helpers.DrawAlignedText(g, sideLines(j), fnText, New RectangleF(pt.X + 460, sideY + j * 20, 360, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Next
            End If
        End Using
        fnText.Dispose()
        fnName.Dispose()
        ' From this point the report can be dismissed, because OnConfirmClick acts only while Disp
        ' is enabled.
        btnYes.Visible = True
        With Disp
            .Enabled = True
            .Refresh()
            Application.DoEvents()
            .BringToFront()
        End With
    End Sub

    '戦闘終了
    Public Sub FinishBattle(ByVal clear As Boolean, ByVal escape As Boolean, ByVal senpan As StatBlock, ByVal members As Collection, ByVal equipments As Collection)
        ' Settles a pirate battle: records the outcome, marks lost crew, computes fame, rewards
        ' and fulfilled requests on a non-escape result, or repacks the fleet after an escape,
        ' then shows the report. The report credits the gold, materials, GP and AP.
        Screens.Sounds.Play("島")
        ' With turnResult False, the click on this report does not advance a voyage turn.
        turnResult = False
        Dim apGain As Integer = Screens.Game.GetCapacityLevel(GameState.CapacityKind.Battle)
        Dim rewards As Collection
        Dim gp, materials As Integer
        Dim gold As Integer = 0
        materials = 0
        rewards = New Collection
        gp = 0
        Dim fame As Integer
        Dim msg As String = ""
        fame = 0
        ' The two flags give four outcomes. clear without escape is a victory: pirates are removed
        ' and respawned from senpan.Stamina. escape without clear is a defeat. Neither flag
        ' records a truce and respawns. Both flags record a truce only.
        If clear AndAlso escape = False Then
            msg = "海賊船団を倒した"
            Screens.TradeGoods.RemovePirates()
            Screens.TradeGoods.SpawnPirates(senpan.Stamina)
        ElseIf clear = False AndAlso escape = True Then
            msg = "海賊船団に敗れた"
            Screens.TradeGoods.RecordPirateLoss()
        ElseIf clear = False AndAlso escape = False Then
            msg = "海賊船団とともに戦闘不能になった"
            Screens.TradeGoods.RecordPirateTruce()
            Screens.TradeGoods.SpawnPirates(senpan.Stamina)
        Else
            msg = "海賊船団と休戦した"
            Screens.TradeGoods.RecordPirateTruce()
        End If

        Dim lostLevel As Integer
        Dim found As Boolean
        Dim position As Integer
        Dim reward As TripleSettings
        Dim levelUp As Boolean
        Dim ship As ShipDefinition
        Dim request As EightCounterStore
        Dim requestId As Integer
        Dim sunk As Boolean
        Dim slotNo As Integer

        ' Copies Deaths into Strength on each member object, which is then used as the position
        ' key in the scan below.
        For Each member As PlayerProfile In members
            With member
                .Strength = .Deaths
            End With
        Next

        ' For each position from 5 down to 0, only the first member with that Strength is
        ' examined. It is marked lost on a defeat or when its Mana is 0 or below. Otherwise its
        ' crew health is updated if Mana < Health. Its Level is the key passed to SetCrewLost.
        For position = 5 To 0 Step -1
            found = False
            lostLevel = 0
            For Each member As PlayerProfile In members
                With member
                    If .Strength = position Then
                        If clear = False AndAlso escape = True Then
                            found = True
                        ElseIf .Mana <= 0 Then
                            found = True
                        ElseIf .Mana < .Health Then
                            Screens.TradeGoods.UpdateCrewHealth(.Level, .Mana)
                        End If
                        If found = False Then
                            Exit For
                        End If
                        lostLevel = .Level
                        Exit For
                    End If
                End With
            Next
            If found Then
                Screens.TradeGoods.SetCrewLost(lostLevel, True)
            End If
        Next

        ' Fame is Stamina squared times 20, plus a bonus per equipment by ship Cost. Cost 1 adds
        ' 40 + Quantity, cost 2 adds 100 + 5×Quantity, cost 3 adds 250 + 15×Quantity, and other
        ' costs add nothing. For example, Stamina 3 and one cost-2 ship with Quantity 12 give 180
        ' + 100 + 60 = 340.
        If escape = False Then
            fame = CInt(senpan.Stamina ^ 2 * 20)
            For Each equipment As EquipmentState In equipments
                With equipment
                    ship = Screens.ShipItems.GetShip(.Quantity)
                    Select Case ship.Cost
                        Case 1
                            fame += 40
                            fame += .Quantity
                        Case 2
                            fame += 100
                            fame += .Quantity * 5
                        Case 3
                            fame += 250
                            fame += .Quantity * 15
                    End Select
                End With
            Next
            msg = Helpers.AppendLine(msg, "名声" & fame & "を獲得")
            ' GainExperience returns True when the level rose, which adds the level-up line. The
            ' level-up message line is appended in both cases.
            levelUp = Screens.Game.GainExperience(fame)
            If levelUp Then
                msg = Helpers.AppendLine(msg, "レベルアップしました　Lv" & Screens.Game.Level)
            End If
            msg = Helpers.AppendLine(msg, Screens.Game.GetLevelUpMessage())
            ' Stores Stamina as the village value at the current ShipCount. The danger-level
            ' request check below reads that same value back.
            Screens.Islands.SetVillageValue(Screens.Game.ShipCount, senpan.Stamina)
            ' The reward entry copies senpan's Gold, Level and Experience into the counters that
            ' ShowReport reads as tier, id and count.
            reward = New TripleSettings("王国見聞録2")
            With reward
                .Counter0 = senpan.Gold
                .Counter1 = senpan.Level
                .Counter2 = senpan.Experience
            End With
            rewards.Add(reward)
            ' Icon is parsed as a number. At 0 or below, the ship gives Speed\10 materials and
            ' Class\60 gold; otherwise, if Durability is 0 or below, it gives Speed\40 and
            ' Class\40. For example, Speed 250 and Class 600 give 25 and 10 in the first case and
            ' 6 and 15 in the second. Integer division drops remainders.
            For Each equipment As EquipmentState In equipments
                With equipment
                    ship = Screens.ShipItems.GetShip(.Quantity)
                    If CDbl(.Icon) <= 0 Then
                        materials += ship.Speed \ 10
                        gold += ship.[Class] \ 60
                    ElseIf .Durability <= 0 Then
                        materials += ship.Speed \ 40
                        gold += ship.[Class] \ 40
                    End If
                End With
            Next
            '危険度依頼のチェック
            If Screens.Calendar.HasRequest(GuildManager.RequestKind.DangerLevel, Screens.Islands.GetVillageValue(Screens.Game.ShipCount), Screens.Game.ShipCount) Then
                ' Counter04 is the GP reward added to gp, and Counter08 is shown in the text as
                ' the danger limit. The request is removed and the current request is retreated,
                ' so each match pays only once.
                requestId = Screens.Calendar.FindRequestIdByValue(GuildManager.RequestKind.DangerLevel, Screens.Islands.GetVillageValue(Screens.Game.ShipCount))
                request = Screens.Calendar.GetRequest(requestId)
                msg = Helpers.AppendLine(msg, "依頼　危険度を" & request.Counter08 & "以下にしろ達成(報酬" & request.Counter04 & "GP)")
                gp += request.Counter04
                Screens.Calendar.RemoveActiveRequest(requestId)
                Screens.Calendar.RetreatCurrentRequest()
            End If
        End If

        '海賊退治依頼しているかチェック
        If escape = False AndAlso Screens.Calendar.HasRequest(GuildManager.RequestKind.PirateHunt, senpan.Health, 0) Then
            ' The pirate-hunt request is matched on senpan.Health, and its GP adds to any
            ' danger-level reward already in gp.
            requestId = Screens.Calendar.FindRequestIdByValue(GuildManager.RequestKind.PirateHunt, senpan.Health)
            request = Screens.Calendar.GetRequest(requestId)
            msg = Helpers.AppendLine(msg, "依頼　海賊を討伐しろ達成(報酬" & request.Counter04 & "GP)")
            gp += request.Counter04
            Screens.Calendar.RemoveActiveRequest(requestId)
            Screens.Calendar.RetreatCurrentRequest()
        End If

        If escape = False Then
            ' Only a non-escape result updates pirate strength; an escape repacks the fleet slots
            ' instead.
            Screens.TradeGoods.UpdatePirateStrength(senpan.Health)
        Else
            For Each equipment As EquipmentState In equipments
                With equipment
                    ' Bonus gets a working copy of each fleet slot so the scan below can mark sunk
                    ' ships without losing their order.
                    .Bonus = .FleetSlot
                End With
            Next
            ' For each slot from 6 down to 1, the first ship found is checked. A survivor (Icon
            ' above 0) has Icon reset to its Rarity text and Durability to the ship's Torpedo
            ' value. Otherwise Bonus is raised by 10 to mark it sunk and keep it out of the shift.
            For slotNo = 6 To 1 Step -1
                sunk = False
                For Each equipment As EquipmentState In equipments
                    With equipment
                        If .Bonus = slotNo Then
                            If CDbl(.Icon) > 0 Then
                                .Icon = CStr(.Rarity)
                                ship = Screens.ShipItems.GetShip(.Quantity)
                                .Durability = ship.Torpedo
                                Exit For
                            End If
                            sunk = True
                            .Bonus += 10
                            Exit For
                        End If
                    End With
                Next
                ' When a ship below slot 6 sinks, every remaining ship in a higher slot moves up
                ' one. For example, if slots 1 to 4 are filled and slot 2 sinks, the ships in 3
                ' and 4 become 2 and 3.
                If sunk AndAlso slotNo < 6 Then
                    For Each other As EquipmentState In equipments
                        With other
                            If .Bonus > slotNo AndAlso .Bonus < 10 Then
                                .Bonus -= 1
                                .FleetSlot -= 1
                            End If
                        End With
                    Next
                End If
            Next
        End If
        ' Clears leftover season-end and autosave state before the battle report is shown.
        seasonEndShown = False
        autoSaveRequested = False
        ShowReport(msg, apGain, materials, rewards, gp, gold, 0, WorldManager.PromotionKind.None, "")
    End Sub

    '航海結果表示
    Public Sub ShowRewardResult(ByVal cost As Integer, ByVal items As Collection, ByVal fame As Integer, ByVal materials As Integer, ByVal apGain As Integer, ByVal message As String, ByVal mood As Boolean)
        ' A negative cost disables the autosave request for this voyage. The value is still passed
        ' on to ReduceActionPoints below.
        If cost < 0 Then
            noAutoSave = True
        Else
            noAutoSave = False
        End If
        ' Marks the report as a voyage result, so the next click advances the turn, and resets
        ' both follow-up panel flags.
        turnResult = True
        seasonEndShown = False
        priceCrashShown = False
        ' Experience is applied even when fame is 0. The fame line and level-message line depend
        ' on fame, but the level-up line depends only on the return value.
        Dim levelUp As Boolean = Screens.Game.GainExperience(fame)
        If fame > 0 Then
            message = Helpers.AppendLine(message, "名声" & fame & "を獲得")
        End If
        If levelUp Then
            message = Helpers.AppendLine(message, "レベルアップしました　Lv" & Screens.Game.Level)
        End If
        If fame > 0 Then
            message = Helpers.AppendLine(message, Screens.Game.GetLevelUpMessage())
        End If
        ' Each call changes state and returns a line of text that is added to the report. Ended
        ' promotions are processed before a new one may start.
        message = Helpers.AppendLine(message, Screens.Game.ReduceActionPoints(cost))
        message = Helpers.AppendLine(message, Screens.Ships.ApplyMoodChange(mood))
        message = Helpers.AppendLine(message, Screens.TradeGoods.UpdateCrewStatus())
        message = Helpers.AppendLine(message, Screens.Calendar.ExpireOverdueRequests())
        message = Helpers.AppendLine(message, Screens.Islands.ProcessPromotionEnds())
        Dim goodId As Integer = 0
        Dim promotion As WorldManager.PromotionKind = WorldManager.PromotionKind.None
        ' goodId and promotion start as 0 and None and are passed to StartRandomPromotion, then on
        ' to ShowReport. A goodId of 0 draws no promotion tile.
        message = Helpers.AppendLine(message, Screens.Islands.StartRandomPromotion(Screens.Game.ActionPoints + Screens.Game.VoyageCount, goodId, promotion))
        ShowReport(message, apGain, materials, items, 0, 0, goodId, promotion, "")
    End Sub

    Public Sub CloseDialog()
        ' Lets outside code end whichever wait loop is running.
        waiting = False
    End Sub

    ''' <summary>
    ''' Covers the whole form with a PictureBox backed by its own bitmap painted with the harbor
    ''' image. It starts disabled, so clicks do nothing until a report enables it.
    ''' </summary>
    Public Sub New(ByRef FHandle As Form)
        '背景を埠頭に(固定)
        Disp = New PictureBox
        Dim Bmp As New Bitmap(FHandle.Width, FHandle.Height)
        Bmp.SetResolution(96.012!, 96.012!)
        Using g As Graphics = Graphics.FromImage(Bmp)
            g.DrawImage(Screens.Images.LoadImage("埠頭"), 0, 0, New Rectangle(0, 0, Bmp.Width, Bmp.Height), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(FHandle.Width, FHandle.Height)
            .Image = Bmp
            .Enabled = False
            .Visible = True
        End With
        FHandle.Controls.Add(Disp)

        '確認ボタン
        btnYes = New MenuButton(New Point(780, 520), New Size(100, 25), MenuButton.ButtonStyle.Confirm, 0)
        ' The button's texture is built on Disp.Image from base and hover images, and its click
        ' goes to OnConfirmClick. ShowReport, ShowPriceCrashes and OnConfirmClick then toggle its
        ' visibility.
        With btnYes
            .CreateTexture(Disp.Image, Screens.Images.LoadImage("確認base"), Screens.Images.LoadImage("確認over"), 100, 25, 0, 0, "確認")
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            AddHandler btnYes.ButtonClick, AddressOf OnConfirmClick
        End With
        ' As a child of Disp, the button is disabled whenever Disp is.
        Disp.Controls.Add(btnYes)
    End Sub

    'シーズン終了
    Private Sub ShowSeasonEnd()
        ' Settles the season: updates village growth, records and pays the guild rank, settles
        ' profit, closes the running record event and rolls a new one. It then shows everything
        ' through ShowReport and blocks until a click.
        Screens.Islands.UpdateVillageGrowth()
        Dim reward As TripleSettings
        Dim rankText As String
        Dim gold As Integer
        Dim rewards As Collection
        Dim kind As GameState.RecordKind
        Dim materials As Integer
        Dim report As String
        Dim guildRank As Integer = Screens.Crew.GetGuildRank()
        Dim profitText, eventText As String
        Dim season As Integer
        Dim totalRank As Integer = Screens.Crew.GetTotalRank()
        ' The rank is recorded and profit is settled before CloseSeason, and the summary text is
        ' read after it.
        Screens.Calendar.RecordRank(guildRank)
        profitText = Screens.Calendar.SettleProfit()
        Screens.Crew.CloseSeason()
        rankText = Screens.Crew.GetSeasonSummary()
        rewards = New Collection
        gold = 0
        Dim rewardValue, rewardCount, threshold, points As Integer
        Dim kindNow As GameState.RecordKind
        Dim rank As Integer
        Dim bonus As TripleSettings
        Dim rewardId As Integer
        Dim unit As UnitStats

        ' Ranks 1 to 10 each have a fixed item id, count and gold. Ranks 11 to 15 give item 160
        ' with a count of 16 − rank and (21 − rank)×500 gold; rank 12 gives 4 items and 4500 gold.
        ' Ranks 16 to 20 give one item, so rank 18 gets 1500 gold. Ranks above 20 get nothing.
        Select Case guildRank
            Case 1
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 169
                    .Counter2 = 10
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = 100000
            Case 2
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 169
                    .Counter2 = 7
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = 50000
            Case 3
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 168
                    .Counter2 = 6
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = 30000
            Case 4
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 167
                    .Counter2 = 5
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = 25000
            Case 5
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 166
                    .Counter2 = 5
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = 20000
            Case 6
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 165
                    .Counter2 = 5
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = 15000
            Case 7
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 164
                    .Counter2 = 5
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = 10000
            Case 8
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 163
                    .Counter2 = 5
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = 9000
            Case 9
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 162
                    .Counter2 = 5
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = 8000
            Case 10
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 161
                    .Counter2 = 5
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = 7000
            Case Is <= 15
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 160
                    .Counter2 = 16 - guildRank
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = (21 - guildRank) * 500
            Case Is <= 20
                reward = New TripleSettings("王国見聞録2")
                With reward
                    .Counter1 = 160
                    .Counter2 = 1
                    .Counter0 = 1
                End With
                rewards.Add(reward)
                gold = (21 - guildRank) * 500
        End Select

        ' Every 20 voyages make a season. OnConfirmClick calls this when VoyageCount Mod 20 = 1,
        ' so at voyage 41 the season number is (41 − 1)\20 = 2.
        season = (Screens.Game.VoyageCount - 1) \ 20
        report = "第" & season & "Seasonが終了しました" & vbCrLf & profitText & vbCrLf & "結果、ギルド内で" & guildRank & "位、総合" & totalRank & "位でした"
        If guildRank <= 20 Then
            report &= vbCrLf & "ギルド内で２０位以内にはいったので、報酬をもらいました"
        End If
        report = report & vbCrLf & rankText
        eventText = ""
        materials = 0
        ' The event score is read from the counter matching the current kind and stored under the
        ' season number. The scan goes down from rank 20 and stops at the first rank whose
        ' threshold is at most the score, keeping that rank's reward. If it reaches rank 1 without
        ' a match, the reward is zeroed.
        If Screens.Game.IsRolled Then
            kindNow = Screens.Game.CurrentKind
            threshold = 0
            rewardValue = 0
            rewardCount = 0
            points = 0
            Select Case kindNow
                Case GameState.RecordKind.SeaPoints
                    points = Screens.Game.GetSeaPoints()
                Case GameState.RecordKind.Materials
                    points = Screens.Game.GetMaterials()
                Case GameState.RecordKind.Coins
                    points = Screens.Game.GetCoins()
            End Select
            Screens.Game.AddRecord(season, kindNow, points)
            For rank = 20 To 1 Step -1
                If Screens.Game.TryGetRecord(rank, kindNow, threshold, rewardValue, rewardCount) Then
                    If threshold <= points Then
                        Exit For
                    End If
                    If rank = 1 Then
                        rewardValue = 0
                        rewardCount = 0
                    End If
                End If
            Next
            eventText = Screens.Game.GetRecordKindName(kindNow) & "イベントが終了しました" & vbCrLf & "結果" & points & "ptでした"
            ' The reward depends on the event kind: sea points give an item through
            ' ComputeRewardId, materials add to the materials tile, and coins are added to the
            ' rank gold so both appear in one gold tile.
            If rewardValue > 0 Then
                eventText &= vbCrLf & vbCrLf & "報酬は以下のとおりです" & vbCrLf
                Select Case kindNow
                    Case GameState.RecordKind.SeaPoints
                        rewardId = Screens.Game.ComputeRewardId(rewardValue)
                        unit = Screens.ShipItems.GetUnit(rewardId)
                        eventText = eventText & unit.Name & "を" & rewardCount & "個"
                        bonus = New TripleSettings("王国見聞録2")
                        With bonus
                            .Counter1 = rewardId
                            .Counter2 = rewardCount
                            .Counter0 = 1
                        End With
                        rewards.Add(bonus)
                    Case GameState.RecordKind.Materials
                        materials += rewardValue
                        eventText = eventText & "資材 " & rewardValue
                    Case GameState.RecordKind.Coins
                        gold += rewardValue
                        eventText = eventText & "金貨 " & rewardValue
                End Select
                eventText &= vbCrLf & vbCrLf
            End If
        End If
        ' The new event is rolled only after the old one is settled and announced in the side
        ' text. ClearResourceCounters runs after the score was read from those counters.
        Screens.Game.RollEvent()
        eventText = Helpers.AppendLine(eventText, "")
        kind = Screens.Game.CurrentKind
        eventText = eventText & Screens.Game.GetRecordKindName(kind) & "イベントです" & vbCrLf & "詳細はギルドのイベントをご覧ください"
        Screens.Game.ClearResourceCounters()
        ' ShowReport credits the season rewards. The click that ends this wait runs OnConfirmClick
        ' again from inside the DoEvents loop, with seasonEndShown set, so that nested call
        ' rebalances and raises its events before this method returns.
        ShowReport(report, 0, materials, rewards, 0, gold, 0, WorldManager.PromotionKind.None, eventText)
        RaiseEvent Opening()
        waiting = True
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While waiting
        RaiseEvent Closing()
    End Sub

    '特産品暴落表示
    Private Sub ShowPriceCrashes(ByVal crashes As Collection)
        ' Repaints the harbor and lists crashed trade goods in a grid of up to 24 entries, then
        ' blocks until a click. As with the season end, that click is handled by a nested
        ' OnConfirmClick with priceCrashShown set.
        Dim pt As Point
        Dim sz As New Size(800, 480)
        pt = New Point((Disp.Width - sz.Width) \ 2, (Disp.Height - sz.Height) \ 2)
        Dim fn14 As New Font("MS UI Gothic", 14)
        Dim fn12 As New Font("MS UI Gothic", 12)
        Dim x0, y0 As Integer
        Dim goodName As String
        Dim count As Integer
        Dim total As Totals

        Using g As Graphics = Graphics.FromImage(Disp.Image)
            g.DrawImage(Screens.Images.LoadImage("埠頭"), 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)
        End Using
        Screens.DrawHeader(Disp, "")
        Screens.DrawIsland(Disp, 0)
        Screens.DrawFleet(Disp, 0)
        With Disp
            .Refresh()
            .BringToFront()
        End With
        Threading.Thread.Sleep(100)
        Application.DoEvents()
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Helpers.FillTransparentRectangle(g, pt, sz, Color.Black, 50)
            Helpers.DrawRectangleBorder(g, New Rectangle(pt, sz), 1, Color.Gold)
            Helpers.DrawAlignedText(g, "以下の島で特産品が暴落しています", fn14, New RectangleF(pt.X + 20, pt.Y + 10, 360, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            count = 0
            x0 = 0
            y0 = 0
            goodName = ""
            For Each total In crashes
                With total
                    ' There are four columns 190 px apart and rows 60 px apart. For example, count
                    ' 5 lands in column 1, row 1, at X + 210 and Y + 100; 24 entries fill six
                    ' rows.
                    x0 = pt.X + 20 + (count Mod 4) * 190
                    y0 = pt.Y + 40 + (count \ 4) * 60
                    ' SecondTotal is the good id and FirstTotal the place. The place matching the
                    ' current ShipCount is drawn in orange.
                    goodName = Screens.Islands.GetGoodName(.SecondTotal)
                    g.DrawImage(Screens.Images.LoadImage("枠特産品"), x0, y0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    g.DrawImage(Screens.Images.LoadImage(goodName), x0 + 3, y0 + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                    Helpers.DrawAlignedText(g, goodName, fn12, New RectangleF(x0 + 60, y0, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    If Screens.Game.ShipCount = .FirstTotal Then
                        Helpers.DrawAlignedText(g, Screens.Islands.GetPlaceName(.FirstTotal), fn12, New RectangleF(x0 + 60, y0 + 20, 130, 20), Color.Orange, StringAlignment.Near, StringAlignment.Center, False)
                    Else
                        Helpers.DrawAlignedText(g, Screens.Islands.GetPlaceName(.FirstTotal), fn12, New RectangleF(x0 + 60, y0 + 20, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End If
                End With
                count += 1
                ' Drawing stops after 24 entries, and the footer gives the remainder; 30 crashes
                ' show 6.
                If count >= 24 Then
                    Exit For
                End If
            Next
            If crashes.Count > 24 Then
                Helpers.DrawAlignedText(g, "他に" & (crashes.Count - 24) & "箇所で暴落しています", fn12, New RectangleF(pt.X + 20, pt.Y + 40 + 380, 230, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If
        End Using
        fn14.Dispose()
        fn12.Dispose()
        btnYes.Visible = True
        With Disp
            .Enabled = True
            .Refresh()
            Application.DoEvents()
            .BringToFront()
        End With
        RaiseEvent Opening()
        waiting = True
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While waiting
        RaiseEvent Closing()
    End Sub

    ''' <summary>
    ''' Clicks are ignored while Disp is hidden or disabled. waiting is cleared first, so any wait
    ''' loop this click interrupts ends when control returns to it.
    ''' </summary>
    Private Sub OnConfirmClick(ByVal btnText As String)
        If Disp.Visible Then
            If Disp.Enabled = False Then Exit Sub
            waiting = False
            btnYes.Visible = False
            Disp.Enabled = False
            Dim proceed As Boolean
            Dim pos As GridPosition
            Dim returns As Collection
            Dim turns As TurnManager
            Dim turn As Integer

            ' Painting the harbor image again wipes the dismissed panel.
            Using g As Graphics = Graphics.FromImage(Disp.Image)
                g.DrawImage(Screens.Images.LoadImage("埠頭"), 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)
            End Using
            Disp.Refresh()
            proceed = False
            ' After a voyage result, the world is advanced: 200 AdvanceTurn calls, the voyage
            ' count, the completion flag, the day, guild offers and listing prices.
            If turnResult Then
                turns = New TurnManager
                For turn = 1 To 200
                    turns.AdvanceTurn(turn)
                Next
                turns = Nothing
                Screens.Game.AddVoyage()
                Screens.Islands.IsCompleted = False
                Screens.TradeGoods.AdvanceDay()
                Screens.Calendar.GenerateOffers()
                Screens.Islands.UpdateListingPrices()
                ' An autosave is requested only if the voyage cost was not negative and the
                ' autosave1 setting is on.
                If noAutoSave = False AndAlso CBool(Screens.Settings("autosave1")) Then
                    autoSaveRequested = True
                Else
                    autoSaveRequested = False
                End If
                ' The next step is chosen here. The crash panel appears if any voyage returns
                ' exist and showdropproduct is on. Otherwise the season end appears when
                ' VoyageCount Mod 20 = 1, such as 21 or 41. Otherwise the sequence proceeds. When
                ' crashes are shown, the season end waits for the click on the crash panel.
                returns = Screens.Islands.CollectVoyageReturns()
                If returns.Count > 0 AndAlso CBool(Screens.Settings("showdropproduct")) Then
                    turnResult = False
                    priceCrashShown = True
                    seasonEndShown = False
                    ShowPriceCrashes(returns)
                    waiting = False
                ElseIf (returns.Count = 0 OrElse CBool(Screens.Settings("showdropproduct")) = False) AndAlso Screens.Game.VoyageCount Mod 20 = 1 Then
                    turnResult = False
                    priceCrashShown = False
                    seasonEndShown = True
                    ShowSeasonEnd()
                    waiting = False
                Else
                    proceed = True
                End If
            ElseIf priceCrashShown Then
                ' After the crash panel, the season end still runs if this is a season's first
                ' voyage; otherwise the sequence proceeds.
                If Screens.Game.VoyageCount Mod 20 = 1 Then
                    turnResult = False
                    priceCrashShown = False
                    seasonEndShown = True
                    ShowSeasonEnd()
                    waiting = False
                Else
                    proceed = True
                End If
            ElseIf seasonEndShown Then
                ' After the season end, allocations are rebalanced and prices refreshed before
                ' proceeding.
                Screens.Islands.RebalanceAllocations()
                Screens.Islands.UpdateListingPrices()
                proceed = True
            End If

            ' When the Y of grid position 1 is at least the voyage count, Proceeded is raised even
            ' if proceed is False, preceded by AutoSaved only when proceeding with a request.
            ' Otherwise Proceeded is raised only when proceeding.
            pos = Screens.ShipItems.GetGridPosition(1)
            If pos.Y >= Screens.Game.VoyageCount Then
                If proceed AndAlso autoSaveRequested Then
                    RaiseEvent AutoSaved()
                End If
                RaiseEvent Proceeded()
            ElseIf proceed Then
                RaiseEvent Proceeded()
            End If
        End If
    End Sub

    Private Sub OnDialogClosed() Handles cMSG.Closed
        ' Closing the overlay ends the ShowItemDialog or AskConfirmation wait.
        waiting = False
    End Sub

    ''' <summary>
    ''' None of the events carry data, so listeners read any state they need from Screens.
    ''' </summary>
    Public Delegate Sub ProceedHandler()
    Public Delegate Sub OpeningHandler()
    Public Delegate Sub ClosingHandler()
    Public Delegate Sub ReturnHandler()
    Public Delegate Sub ResetHandler()
    Public Delegate Sub AutoSaveHandler()

End Class
