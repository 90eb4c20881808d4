''' <summary>
''' Runs a shop screen with three modes, held in currentMode: moving specialty goods between village
''' offers and ships ("交易"), selling crew equipment from a grid ("装備売却"), and spending gold on the
''' village investment level ("投資"). The constructor places PictureBoxes, grids and MenuButtons on
''' one full-form PictureBox, Disp, and the Show…Screen methods toggle their visibility and repaint
''' them for a mode. Mouse, drag and grid handlers edit the shared state in slotCrewIds, cargoPlans
''' and goodsOffers, then call the Draw methods and UpdateTradeStatus or UpdateInvestStatus, which
''' recompute totals and set canConfirm and errorMessage. The "確定" button reads those two fields to
''' choose ExecuteTrade, SellEquipment, ExecuteInvestment or a plain message through ShowConfirm.
''' Every dialog captures Disp as a bitmap, shows a DialogOverlay and pumps messages until
''' cMSG_Closed clears waitingDialog, with SaleCompleted raised before it and ActionDone after.
''' </summary>
Public Class PortShopForm

    ''' <summary>
    ''' Full-size host for every other control on this screen. It is disabled while a dialog is
    ''' open, and MenuButton_Click and SaveLoadButton_Click return at once when it is disabled or
    ''' hidden, so clicks during a dialog do nothing.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    ''' <summary>
    ''' Crew roster grid. Dragging a row starts a "航海士:" drag toward the crew slots, and selecting a
    ''' row drops that crew into the first free slot.
    ''' </summary>
    Private WithEvents cList As GraphicalGridControl
    ''' <summary>
    ''' Equipment sale grid used in "装備売却" mode. Cells are read by header ("売却数", "売値", "所持数", "ID")
    ''' but written back by column index in cItemList_RowSelected.
    ''' </summary>
    Private WithEvents cItemList As GraphicalGridControl
    ''' <summary>
    ''' Six 56x56 slot images; the Tag holds the slot index. Handlers look at indexes below
    ''' GetUpgradeLevel(手番分割数), so that level must not exceed 6.
    ''' </summary>
    Private crewSlots(5) As PictureBox
    ''' <summary>
    ''' Five offer panels. The panel index comes from TimedState.Max of an offer, not from
    ''' collection order, and the same index is the "ID" key used to look the offer up again.
    ''' </summary>
    Private goodsPanels(4) As PictureBox
    ''' <summary>
    ''' Small buttons under each goods panel; the Tag is the panel index that BulkButton_Click
    ''' receives as its argument.
    ''' </summary>
    Private bulkButtons(4) As MenuButton
    ''' <summary>
    ''' Six ship cards. The index n of a card matches the "ID" &amp; n keys in shipList and
    ''' cargoPlans, and the code relies on that link to pair a ship with its plan.
    ''' </summary>
    Private shipPanels(5) As PictureBox
    Private statusBar As PictureBox
    Private infoPanel As PictureBox
    Private investPanel As PictureBox
    ''' <summary>
    ''' Crew id per slot, with 0 meaning empty. Besides selecting who acts, the ids are summed into
    ''' the seeds that ExecuteTrade and ExecuteInvestment pass to CreateRandomArray.
    ''' </summary>
    Private slotCrewIds(5) As Integer
    ''' <summary>
    ''' Set when a crew drag starts and read by the GiveFeedback handlers to draw the drag cursor,
    ''' because DoDragDrop blocks until the drop ends.
    ''' </summary>
    Private draggedCrewId As Integer
    ''' <summary>
    ''' Good id of the offer being dragged. ShipPanel_DragOver and ShipPanel_DragDrop compare it
    ''' with the ship's cargo plan, so it must be set before DoDragDrop is called.
    ''' </summary>
    Private draggedGoodId As Integer
    ''' <summary>
    ''' Index of the ship card under the mouse, or -1 for none; DrawShips outlines the matching card
    ''' in aqua. hoveredGoodIndex does the same for DrawGoods.
    ''' </summary>
    Private hoveredShipIndex As Integer = -1
    Private hoveredGoodIndex As Integer = -1
    ''' <summary>
    ''' Ten icons. Clicking icon n uses one item with id 160 + n and grants (n + 1) * 10 action
    ''' points.
    ''' </summary>
    Private apItemIcons(9) As PictureBox
    ''' <summary>
    ''' Offers as TimedState keyed "ID" &amp; panel index. Primary is the good id, Tag its name,
    ''' Secondary the stock still free (reduced when planned onto a ship), Min the per-unit figure
    ''' multiplied into the purchase total, and Max the panel index.
    ''' </summary>
    Private goodsOffers As Collection
    ''' <summary>
    ''' Ships as ItemRecord2 keyed "ID" &amp; n. Weight is the capacity used in cargo limits; a
    ''' non-empty Tag names the good already aboard, Slots is that good's id, Rarity the amount held
    ''' and Tier the per-unit figure for its sale.
    ''' </summary>
    Private shipList As Collection
    ''' <summary>
    ''' Six plans keyed "ID0" to "ID5", one per ship card. FirstValue is the planned good id (0 for
    ''' none), SecondValue the planned amount, and ThirdValue is 1 when the ship's current load is
    ''' marked for sale.
    ''' </summary>
    Private cargoPlans As New Collection
    ''' <summary>
    ''' Index 0 returns to port, 1 confirms, 2 to 4 switch mode, 5 marks every loaded ship for sale
    ''' and 6 cancels plans; 5 and 6 are shown in trade mode alone.
    ''' </summary>
    Private menuButtons(6) As MenuButton
    ''' <summary>
    ''' Indexes 0 to 2 save the current crew lineup to one of three sets, and indexes 3 to 5 load
    ''' set index minus 3.
    ''' </summary>
    Private saveLoadButtons(5) As MenuButton
    ''' <summary>
    ''' Holds the label of the active mode tab. It decides which status method runs after a crew
    ''' change and which action "確定" performs.
    ''' </summary>
    Private currentMode As String
    ''' <summary>
    ''' Declared WithEvents so that the overlay's Closed event reaches cMSG_Closed, which is what
    ''' ends the wait loops.
    ''' </summary>
    Private WithEvents cMSG As ControlCapture.DialogOverlay
    ''' <summary>
    ''' True while a dialog is open; the modal loops spin on it and cMSG_Closed clears it.
    ''' </summary>
    Private waitingDialog As Boolean = False
    ''' <summary>
    ''' Set by the status methods when the current plan may be executed; MenuButton_Click and the
    ''' Execute methods branch on it.
    ''' </summary>
    Private canConfirm As Boolean = False
    ''' <summary>
    ''' Reasons the confirm is blocked, one per line through Helpers.AppendLine; shown by
    ''' ShowConfirm or in the Execute dialogs.
    ''' </summary>
    Private errorMessage As String = ""
    ''' <summary>
    ''' When True, LoadCrewList applies the default roster order; when False it reapplies the sorter
    ''' the grid already holds, keeping the user's chosen column order.
    ''' </summary>
    Private resetSort As Boolean = True

    Public Delegate Sub ScreenClosedHandler()
    Public Delegate Sub SaleCompletedHandler()
    Public Delegate Sub ActionDoneHandler()

    ''' <summary>
    ''' ScreenClosed fires when the player returns to port. SaleCompleted fires just before a dialog
    ''' is shown and ActionDone just after it closes, so listeners can react around each modal step.
    ''' </summary>
    Public Event ScreenClosed As ScreenClosedHandler
    Public Event SaleCompleted As SaleCompletedHandler
    Public Event ActionDone As ActionDoneHandler

    ''' <summary>
    ''' Shows a message over a dimmed capture of the screen and blocks until the overlay closes,
    ''' returning the overlay's IsConfirmed result. Disp is disabled for the whole wait so no menu
    ''' click can start a second action.
    ''' </summary>
    Private Function ShowConfirm(e As String, showCancel As Boolean) As Boolean
        Me.Disp.Enabled = False
        RaiseEvent SaleCompleted()

        Dim dialogSize = New Size(640, 480)
        ' Centres the 640x480 box on Disp; for a 1280x720 display the corner is ((1280 - 640) \ 2,
        ' (720 - 480) \ 2) = (320, 120).
        Dim dialogPos = New Point((Me.Disp.Width - dialogSize.Width) \ 2, (Me.Disp.Height - dialogSize.Height) \ 2)
        ' The overlay's background is a snapshot of Disp with a semi-transparent black box and a
        ' gold frame drawn inside the dialog area.
        Dim bmp As Bitmap = ControlCapture.CaptureToBitmap(Me.Disp)
        Helpers.OverlayColorRectangle(bmp, dialogPos, dialogSize, Color.Black, 50)
        Helpers.DrawBitmapBorder(bmp, dialogPos, dialogSize, Color.Gold, 1)

        ' Set before the overlay exists so that a Closed event arriving during ShowMessage still
        ' ends the loop below.
        Me.waitingDialog = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, dialogPos, dialogSize, bmp, "はい", "いいえ")
        cMSG.ShowMessage(e, showCancel, False, 10, "")

        ' Busy wait that keeps the UI thread pumping every 100 ms. The Closed handler runs inside
        ' a DoEvents call and clears waitingDialog, and this method returns only after that.
        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While Me.waitingDialog = True
        ' One more pump to finish messages queued while the overlay was closing.
        Application.DoEvents()
        ' The answer is read before the overlay is released and dropped below.
        ShowConfirm = cMSG.IsConfirmed()
        bmp.Dispose()

        ' Disp is brought back on top of the overlay's surface before the overlay's bitmap is
        ' released and the reference cleared.
        Me.Disp.BringToFront()
        Me.cMSG.ReleaseBitmap()
        cMSG = Nothing

        RaiseEvent ActionDone()
        ' Slots are redrawn after the dialog so their images are current once Disp is enabled
        ' again.
        Me.DrawCrewSlots()
        Me.Disp.Enabled = True
    End Function

    ''' <summary>
    ''' Public entry point. It forces trade mode with the default roster order and enables Disp,
    ''' which the constructor leaves disabled.
    ''' </summary>
    Public Sub ShowTradeHome()
        Me.currentMode = "交易"
        Me.resetSort = True
        Me.ShowTradeScreen()
        With Me.Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub
    ''' <summary>
    ''' Switches to investment mode: clears the lineup, hides trade widgets, paints the investment
    ''' panel with level, cost and progress, and then runs the status check that sets canConfirm.
    ''' </summary>
    Private Sub ShowInvestScreen()
        Screens.DrawHeader(Me.Disp, "商店街")
        Me.canConfirm = False
        Me.errorMessage = ""

        For cnt = 0 To 5
            Me.saveLoadButtons(cnt).Visible = True
        Next
        ' Clearing the slots here means a mode change drops the chosen lineup, and LoadCrewList
        ' then runs with no slotted ids.
        For cnt = 0 To 5
            Me.slotCrewIds(cnt) = 0
            Me.crewSlots(cnt).Visible = False
        Next
        Me.LoadCrewList()
        For cnt = 0 To 4
            Me.goodsPanels(cnt).Visible = False
            Me.bulkButtons(cnt).Visible = False
        Next
        For cnt = 0 To 5
            Me.shipPanels(cnt).Visible = False
        Next
        Me.menuButtons(5).Visible = False
        Me.menuButtons(6).Visible = False
        Me.cItemList.Visible = False


        Dim font14 As New Font("MS UI Gothic", 14)
        ' su is the current investment level and cost the gold that ExecuteInvestment charges at
        ' this level; tu and ta are current progress and the progress needed, shown as "tu / ta".
        Dim su = Screens.Islands.GetVillageLevel(Screens.Game.ShipCount)
        Dim cost = Screens.Islands.CalcCumulativeCost(su)
        Dim tu = Screens.Islands.GetVillageProgress(Screens.Game.ShipCount)
        Dim ta = Screens.Islands.CalcVillageUpgradeCost(su)


        ' The panel bitmap is repainted from the "商店街" backdrop region under the panel, so it
        ' blends with Disp before the dark fill and text go on top.
        Using g As Graphics = Graphics.FromImage(Me.investPanel.Image)
            g.DrawImage(Screens.Images.GetImage("商店街"), 0, 0, New Rectangle(Me.investPanel.Left, Me.investPanel.Top, Me.investPanel.Width, Me.investPanel.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(Me.investPanel.Width, Me.investPanel.Height), Color.Black, 30)
            Helpers.DrawBorder(g, Me.investPanel.Width, Me.investPanel.Height, 1, Color.Gold)
            Helpers.DrawAlignedText(g, "投資Lv." & su, font14, New RectangleF(2, 2, Me.investPanel.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, "投資金額 = " & cost, font14, New RectangleF(2, 22, Me.investPanel.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, "投資交渉 " & tu & " / " & ta, font14, New RectangleF(2, 42, Me.investPanel.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        End Using
        Me.investPanel.Refresh()
        font14.Dispose()
        Me.investPanel.Visible = True

        ' Must run after the lineup is reset so canConfirm and errorMessage reflect an empty
        ' lineup.
        Me.UpdateInvestStatus()
        Screens.DrawActionPoints(Me.apItemIcons)
    End Sub
    ''' <summary>
    ''' Switches to trade mode: clears the lineup and every cargo plan, reloads offers and ships
    ''' from game state, and redraws goods, ships and the status bar.
    ''' </summary>
    Private Sub ShowTradeScreen()
        Screens.DrawHeader(Me.Disp, "商店街")
        Me.canConfirm = False
        Me.errorMessage = ""

        For cnt = 0 To 5
            Me.saveLoadButtons(cnt).Visible = True
        Next
        For cnt = 0 To 5
            Me.slotCrewIds(cnt) = 0
            Me.crewSlots(cnt).Visible = False
        Next
        Me.LoadCrewList()
        For cnt = 0 To 4
            Me.goodsPanels(cnt).Visible = False
            Me.bulkButtons(cnt).Visible = False
        Next
        ' Plans are zeroed before offers are fetched again, because stock reserved by a plan lives
        ' in the old goodsOffers objects and the new fetch starts from full stock.
        For Each bsb1 As StatBlock3 In Me.cargoPlans
            With bsb1
                .FirstValue = 0
                .SecondValue = 0
                .ThirdValue = 0
                .FourthValue = 0
            End With
        Next
        ' goodsOffers is replaced with a new collection rather than edited, undoing any Secondary
        ' reductions made by earlier drags.
        Me.goodsOffers = Screens.Islands.GetVillageOffers(Screens.Game.ShipCount)
        Me.DrawGoods()

        ' DrawShips and UpdateTradeStatus index cargoPlans by the same "ID" & n as shipList, so
        ' the ship list must hold at most six entries.
        Me.shipList = Screens.TradeGoods.GetShipSummaryList()
        ' Every card is hidden first; DrawShips then shows the first shipList.Count cards, so
        ' cards for ships no longer listed stay hidden.
        For cnt = 0 To 5
            Me.shipPanels(cnt).Visible = False
        Next
        Me.DrawShips()

        Me.UpdateTradeStatus()
        Me.cItemList.Visible = False
        Me.menuButtons(5).Visible = True
        Me.menuButtons(6).Visible = True

        Me.investPanel.Visible = False
        Screens.DrawActionPoints(Me.apItemIcons)

    End Sub
    ''' <summary>
    ''' Switches to equipment sale: hides the roster, crew slots, save/load buttons, goods and ship
    ''' widgets, loads the equipment grid and shows the sale total. The crew ids are left as they
    ''' are.
    ''' </summary>
    Private Sub ShowEquipmentSaleScreen()
        Me.cList.Visible = False
        Me.errorMessage = ""

        Screens.DrawHeader(Me.Disp, "商店街")

        For cnt = 0 To 5
            Me.saveLoadButtons(cnt).Visible = False
        Next
        For cnt = 0 To 5
            Me.crewSlots(cnt).Visible = False
        Next
        For cnt = 0 To 4
            Me.goodsPanels(cnt).Visible = False
            Me.bulkButtons(cnt).Visible = False
        Next
        For cnt = 0 To 5
            Me.shipPanels(cnt).Visible = False
        Next
        Me.menuButtons(5).Visible = False
        Me.menuButtons(6).Visible = False
        ' canConfirm is cleared before UpdateSaleTotal, which sets it when the sale total is
        ' positive.
        Me.canConfirm = False
        Me.LoadEquipmentList()

        Me.UpdateSaleTotal()

        Me.investPanel.Visible = False
        Screens.DrawActionPoints(Me.apItemIcons)
    End Sub
    ''' <summary>
    ''' Fills the sale grid from BuildRewardRows, sorting on column 7 first; with no rows the grid
    ''' is hidden, and UpdateSaleTotal then skips it and shows 0.
    ''' </summary>
    Private Sub LoadEquipmentList()
        Dim asc6 = Screens.Ships.BuildRewardRows()

        If asc6.Count > 0 Then
            Helpers.SortListWithDuplicates(asc6, 7, False)
            Me.cItemList.LoadGrid(Screens.Tables.GetTable("航海士装備売却"), asc6, True)

            Me.cItemList.Visible = True
        Else
            Me.cItemList.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the roster grid and the empty slot frames. Slotted ids are wrapped as CaptainRecord
    ''' objects (text 0 holds the id) and passed to BuildDiplomacyRows together with the roster
    ''' request.
    ''' </summary>
    Private Sub LoadCrewList()
        Dim bs1 As New Collection
        Dim bs2 As CaptainRecord
        For cnt = 0 To 5
            If Me.slotCrewIds(cnt) > 0 Then
                bs2 = New CaptainRecord(0)
                bs2.SetText(0, Me.slotCrewIds(cnt))
                bs1.Add(bs2)
            End If
        Next

        Dim asc8 = Screens.Ships.BuildDiplomacyRows(bs1)

        If asc8.Count > 0 Then

            ' Default order sorts on column 1 and then column 2 through a RosterState and
            ' RankComparer. The state is stored as the grid's Sorter so a later reload can reuse
            ' whatever the user clicked.
            If Me.resetSort = True Then
                Dim l1 = New RosterState
                l1.AddSortColumn(1)
                l1.AddSortColumn(2)
                l1.AddSortColumn(2)
                Dim c1 = New RankComparer(l1)
                asc8.Sort(c1)
                Me.cList.LoadGrid(Screens.Tables.GetTable("交易"), asc8, False)
                Me.cList.Sorter = l1
            Else
                ' Reuses the grid's current Sorter, so a column chosen by clicking the header
                ' survives reloads triggered by crew changes.
                Dim l1 = Me.cList.Sorter
                Helpers.SortList(asc8, l1)
                Me.cList.LoadGrid(Screens.Tables.GetTable("交易"), asc8, False)
                Me.cList.Sorter = l1
            End If


            Me.cList.Visible = True
        Else
            ' With no roster rows the grid and the hover info panel are hidden together.
            Me.cList.Visible = False
            Me.infoPanel.Visible = False
        End If

        ' Shows as many slots as GetUpgradeLevel(手番分割数) allows, each painted as an empty frame;
        ' DrawCrewSlots paints occupied slots later.
        For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
            Using g As Graphics = Graphics.FromImage(Me.crewSlots(cnt).Image)
                g.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            End Using
            Me.crewSlots(cnt).Visible = True
        Next
    End Sub
    ''' <summary>
    ''' Repaints every listed ship card: name, picture, capacity, durability text and bar, then a
    ''' goods box chosen from the ship's cargo plan and current load, and an aqua outline on the
    ''' hovered card.
    ''' </summary>
    Private Sub DrawShips()
        Dim font14 As New Font("MS UI Gothic", 14)
        Dim font12 As New Font("MS UI Gothic", 12)

        For cnt = 0 To Me.shipList.Count - 1
            Dim si As ItemRecord2 = Me.shipList("ID" & cnt)
            With Me.shipPanels(cnt)
                Using g As Graphics = Graphics.FromImage(Me.shipPanels(cnt).Image)
                    ' The card background copies the backdrop region under the card (its Left and
                    ' Top as source origin) before the card frame is drawn over it.
                    g.DrawImage(Screens.Images.GetImage("商店街"), 0, 0, New Rectangle(.Left, .Top, 120, 160), GraphicsUnit.Pixel)
                    g.DrawImage(Screens.Images.GetImage("船情報"), 0, 0, New Rectangle(0, 0, 120, 160), GraphicsUnit.Pixel)
                    Helpers.DrawAlignedText(g, si.Label, font12, New RectangleF(2, 3, 116, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                    g.DrawImage(Screens.Images.GetImage(si.Description), 7, 27, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                    Helpers.DrawAlignedText(g, si.Weight, font14, New RectangleF(80, 29, 30, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Helpers.DrawAlignedText(g, si.Durability, font14, New RectangleF(65, 65, 40, 18), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                    ' The durability bar is cut to si.Durability pixels wide, so a durability of
                    ' 60 gives a 60-pixel bar.
                    g.DrawImage(Screens.Images.GetImage("耐久バー"), 10, 82, New Rectangle(0, 0, si.Durability, 9), GraphicsUnit.Pixel)

                    ' Plan for the same index as the ship; missing keys would throw, which is why
                    ' cargoPlans is built with six entries.
                    Dim l1 As StatBlock3 = Me.cargoPlans("ID" & cnt)
                    Dim str As String = ""
                    Dim n1 As Integer = 0
                    Dim n2 As Integer = 0
                    Dim b1 As Boolean = True
                    Dim n3 As Integer = 0
                    Dim b21 As Boolean = False
                    Dim b22 As Boolean = False
                    Dim n4 As Integer = 0
                    Dim str2 As String = ""


                    ' A plan exists. If the planned good is the one already aboard and the load is
                    ' not marked for sale, the box shows the combined amount: plan 20 with 15
                    ' aboard shows 35, at the ship's Tier figure.
                    If l1.FirstValue <> 0 Then
                        If si.Tag = Screens.Islands.GetGoodName(l1.FirstValue) AndAlso l1.ThirdValue = 0 Then
                            str = Screens.Islands.GetGoodName(l1.FirstValue)
                            n2 = l1.SecondValue + si.Rarity
                            n1 = si.Tier
                            n3 = l1.FirstValue
                            b21 = Screens.Islands.HasPromotion(WorldManager.PromotionKind.流行特産品, n3)
                            b22 = Screens.Islands.HasPromotion(WorldManager.PromotionKind.安売り特産品, n3)
                        Else
                            str = Screens.Islands.GetGoodName(l1.FirstValue)
                            n2 = l1.SecondValue
                            For Each sh2 As TimedState In Me.goodsOffers
                                If sh2.Tag = str Then
                                    n1 = sh2.Min
                                    Exit For
                                End If
                            Next
                            n3 = l1.FirstValue
                            b21 = Screens.Islands.HasPromotion(WorldManager.PromotionKind.流行特産品, n3)
                            b22 = Screens.Islands.HasPromotion(WorldManager.PromotionKind.安売り特産品, n3)
                        End If
                    Else
                        ' No plan and the load is marked for sale: the box is not drawn, since the
                        ' ship will be emptied.
                        If si.Tag <> "" AndAlso l1.ThirdValue = 1 Then
                            b1 = False
                        ElseIf si.Tag <> "" Then
                            str = si.Tag
                            n1 = si.Tier
                            n2 = si.Rarity
                            n3 = si.Slots
                            b21 = Screens.Islands.HasPromotion(WorldManager.PromotionKind.流行特産品, n3)
                            b22 = Screens.Islands.HasPromotion(WorldManager.PromotionKind.安売り特産品, n3)
                            n4 = Screens.Islands.CalcVoyageEfficiency(Screens.Game.ShipCount, si.Slots)
                            If n4 < 100 Then
                                str2 = "暴落中"
                                ' Picks the overlay image by 16-point bands: 30 gives "暴落中1", 45
                                ' gives "暴落中2", 70 gives "暴落中4" and 90 gives "暴落中5"; 100 or more
                                ' adds no overlay.
                                Select Case n4
                                    Case Is <= 36
                                        str2 &= "1"
                                    Case Is <= 52
                                        str2 &= "2"
                                    Case Is <= 68
                                        str2 &= "3"
                                    Case Is <= 84
                                        str2 &= "4"
                                    Case Else
                                        str2 &= "5"
                                End Select
                            End If
                        Else
                            ' Empty ship with no plan: no goods box.
                            b1 = False
                        End If
                    End If


                    ' The goods image is looked up by the good's name, so str must hold a name
                    ' that the image table knows.
                    If b1 = True Then
                        g.DrawImage(Screens.Images.GetImage("枠特産品"), 4, 100, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        g.DrawImage(Screens.Images.GetImage(str), 8, 104, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                        Helpers.DrawAlignedText(g, n1, font12, New RectangleF(75, 105, 40, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Helpers.DrawAlignedText(g, n2, font12, New RectangleF(75, 131, 40, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        ' Promotion badges are drawn for a good id above 0; the two flags were
                        ' filled in by whichever branch ran above.
                        If n3 > 0 Then
                            If b21 = True Then
                                g.DrawImage(Screens.Images.GetImage("流行"), 4, 103, New Rectangle(0, 0, 17, 11), GraphicsUnit.Pixel)
                            End If
                            If b22 = True Then
                                g.DrawImage(Screens.Images.GetImage("安売り"), 36, 103, New Rectangle(0, 0, 17, 11), GraphicsUnit.Pixel)
                            End If
                        End If
                        If str2 <> "" Then
                            g.DrawImage(Screens.Images.GetImage(str2), 7, 103, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        End If
                    End If


                    ' Outline inset by one pixel so it fits inside the 120x160 card.
                    If cnt = Me.hoveredShipIndex Then
                        g.DrawRectangle(Pens.Aqua, New Rectangle(0, 0, 119, 159))
                    End If

                End Using
                ' Made visible after drawing and refreshed so the new bitmap appears at once.
                .Visible = True
                .Refresh()
            End With

        Next

        font14.Dispose()
        font12.Dispose()
    End Sub
    ''' <summary>
    ''' Repaints one panel per offer, placed by the offer's Max index, with the good's image, name,
    ''' its Min figure and its free stock (Secondary), the promotion badges, and an outline on the
    ''' hovered panel.
    ''' </summary>
    Private Sub DrawGoods()
        Dim cnt As Integer = 0
        Dim font12 As New Font("MS UI Gothic", 12)
        Dim font9 As New Font("MS UI Gothic", 9)

        For Each bsg As TimedState In Me.goodsOffers
            With bsg
                ' Panel position comes from the offer's Max field, not from iteration order, so
                ' the panel index matches the "ID" key used by GoodsPanel_MouseDown.
                cnt = .Max
                Using g As Graphics = Graphics.FromImage(Me.goodsPanels(cnt).Image)
                    g.DrawImage(Screens.Images.GetImage("商店街"), 0, 0, New Rectangle(Me.goodsPanels(cnt).Left, Me.goodsPanels(cnt).Top, 100, 100), GraphicsUnit.Pixel)
                    g.DrawImage(Screens.Images.GetImage("特産品情報"), 0, 0, New Rectangle(0, 0, 100, 100), GraphicsUnit.Pixel)
                    g.DrawImage(Screens.Images.GetImage(bsg.Tag), 26, 27, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                    Helpers.DrawAlignedText(g, bsg.Tag, font9, New RectangleF(0, 3, 100, 18), Color.White, StringAlignment.Center, StringAlignment.Center, True)
                    Helpers.DrawAlignedText(g, bsg.Min, font12, New RectangleF(20, 80, 30, 16), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    ' Secondary is the stock left after plans, so it falls as goods are dragged
                    ' onto ships.
                    Helpers.DrawAlignedText(g, bsg.Secondary, font12, New RectangleF(65, 80, 40, 16), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    If Screens.Islands.HasPromotion(WorldManager.PromotionKind.流行特産品, bsg.Primary) = True Then
                        g.DrawImage(Screens.Images.GetImage("流行"), 26, 27, New Rectangle(0, 0, 17, 11), GraphicsUnit.Pixel)
                    End If
                    If Screens.Islands.HasPromotion(WorldManager.PromotionKind.安売り特産品, bsg.Primary) = True Then
                        g.DrawImage(Screens.Images.GetImage("安売り"), 54, 27, New Rectangle(0, 0, 17, 11), GraphicsUnit.Pixel)
                    End If
                    If cnt = Me.hoveredGoodIndex Then
                        g.DrawRectangle(Pens.Aqua, New Rectangle(0, 0, 99, 99))
                    End If
                End Using
                ' The bulk button under a panel is shown together with it, so panels with no offer
                ' keep hidden buttons.
                Me.goodsPanels(cnt).Visible = True
                Me.bulkButtons(cnt).Visible = True
                Me.goodsPanels(cnt).Refresh()
            End With
        Next

        font12.Dispose()
        font9.Dispose()
    End Sub
    ''' <summary>
    ''' Paints the unlocked slots: an occupied slot gets the crew card from RenderCrewCard (disposed
    ''' right after drawing), an empty one the blank frame.
    ''' </summary>
    Private Sub DrawCrewSlots()
        For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
            If Me.slotCrewIds(cnt) > 0 Then
                Using g = Graphics.FromImage(Me.crewSlots(cnt).Image)
                    Using b = Screens.Ships.RenderCrewCard(Me.slotCrewIds(cnt))
                        g.DrawImage(b, 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    End Using
                End Using
                Me.crewSlots(cnt).Refresh()
            Else
                Using g = Graphics.FromImage(Me.crewSlots(cnt).Image)
                    g.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                End Using
                Me.crewSlots(cnt).Refresh()
            End If
        Next

    End Sub
    ''' <summary>
    ''' Totals 売値 x 売却数 over rows whose sale count is numeric, e.g. rows 100 x 3 and 50 x 2 give
    ''' 400, and writes it to the status bar. canConfirm is set when the total is above 0.
    ''' </summary>
    Private Sub UpdateSaleTotal()
        Dim su = 0
        Dim su2 = 0
        Dim su3 = 0
        With Me.cItemList
            ' A hidden grid means there was nothing to load, so the total stays 0.
            If .Visible = True Then

                For cnt = 0 To .LastRow
                    If IsNumeric(.GetCellValueByHeader(cnt, "売却数")) = True Then
                        su2 = .GetCellValueByHeader(cnt, "売値")
                        su3 = .GetCellValueByHeader(cnt, "売却数")
                        su += su2 * su3
                    End If
                Next

            End If
        End With

        Dim font12 As New Font("MS UI Gothic", 12)

        Using g As Graphics = Graphics.FromImage(Me.statusBar.Image)
            g.DrawImage(Screens.Images.GetImage("商店街"), 0, 0, New Rectangle(Me.statusBar.Left, Me.statusBar.Top, Me.statusBar.Width, Me.statusBar.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(Me.statusBar.Width, Me.statusBar.Height), Color.Black, 30)
            Helpers.DrawBorder(g, Me.statusBar.Width - 1, Me.statusBar.Height - 1, 1, Color.Gold)
            Helpers.DrawAlignedText(g, "売却額 = " & su, font12, New RectangleF(2, 2, 240, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        End Using

        Me.statusBar.Refresh()
        font12.Dispose()

        If su > 0 Then
            Me.canConfirm = True
        End If
    End Sub
    ''' <summary>
    ''' Sells the chosen equipment: for rows with a positive numeric sale count that does not exceed
    ''' the stock from GetItemCount, it adds the item's Health times the count to the payout and
    ''' reduces the stock. It then credits gold, shows a summary dialog and rebuilds the sale
    ''' screen.
    ''' </summary>
    Private Sub SellEquipment()
        Dim dialogSize As New Size(640, 480)
        Dim dialogPos As New Point((Me.Disp.Width - dialogSize.Width) \ 2, (Me.Disp.Height - dialogSize.Height) \ 2)
        Dim font14 As New Font("MS UI Gothic", 14)
        Dim num1 As Integer = 0
        Dim num2 As Integer = 0
        Dim b1 As UnitStats
        ' The snapshot is taken before the grid is touched, so the dialog shows the screen as it
        ' was at confirm time.
        Dim bta1 As Bitmap = ControlCapture.CaptureToBitmap(Me.Disp)
        Helpers.OverlayColorRectangle(bta1, dialogPos, dialogSize, Color.Black, 50)
        Helpers.DrawBitmapBorder(bta1, dialogPos, dialogSize, Color.Gold, 1)
        With Me.cItemList
            For cnt = 0 To .LastRow
                If IsNumeric(.GetCellValueByHeader(cnt, "売却数")) = True Then
                    Dim n1 As Integer = .GetCellValueByHeader(cnt, "売却数")
                    Dim n2 As Integer = .GetCellValueByHeader(cnt, "ID")
                    If n1 > 0 Then
                        ' Rows whose count is above the current stock are skipped and add nothing;
                        ' e.g. selling 2 of an item with Health 300 adds 600 to num1 and 2 to
                        ' num2.
                        If n1 <= Screens.Ships.GetItemCount(n2) Then
                            b1 = Screens.ShipItems.GetItem(n2)
                            num1 += b1.Health * n1
                            Screens.Ships.ReduceItem(n2, n1)
                            num2 += n1
                        End If
                    End If
                End If
            Next
        End With

        ' Gold is credited before the dialog, so the header redrawn by listeners on SaleCompleted
        ' can already show the new amount.
        Screens.Game.AddGold(num1)
        Me.Disp.Enabled = False
        RaiseEvent SaleCompleted()
        Using g As Graphics = Graphics.FromImage(bta1)
            ' The result text is painted onto the snapshot itself, which is why the overlay is
            ' given an empty message below.
            Helpers.DrawAlignedText(g, num2 & "個の航海士アイテムを売却しました" & vbCrLf & "売却金額 = " & num1, font14, New RectangleF(dialogPos.X + 40, dialogPos.Y + 40, 560, 120), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        End Using

        Screens.Sounds.Play("お金")
        Me.waitingDialog = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, dialogPos, dialogSize, bta1, "はい", "いいえ")
        ' Same modal wait as ShowConfirm; the method returns only after cMSG_Closed clears
        ' waitingDialog.
        cMSG.ShowMessage("", False, False, 10, "")

        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While Me.waitingDialog = True
        Application.DoEvents()

        bta1.Dispose()

        Me.Disp.BringToFront()
        Me.cMSG.ReleaseBitmap()
        cMSG = Nothing

        RaiseEvent ActionDone()
        Me.Disp.Enabled = True
        font14.Dispose()

        ' Rebuilding the screen reloads the grid from the reduced item counts and resets
        ' canConfirm.
        Me.ShowEquipmentSaleScreen()

    End Sub
    ''' <summary>
    ''' Works out the cost of an investment with the current lineup and paints it. It counts slotted
    ''' crew, sums their 操作 ability as the negotiation value, takes the action point cost from
    ''' GetCapacity and the gold cost from CalcCumulativeCost, and marks a cost red when it cannot
    ''' be paid.
    ''' </summary>
    Private Sub UpdateInvestStatus()
        Dim num1 As Integer = 0
        Dim num3 As Integer = 0
        Dim su3 As Integer = Screens.Islands.GetVillageLevel(Screens.Game.ShipCount)
        Dim su4 As Integer = Screens.Islands.CalcCumulativeCost(su3)
        For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
            If Me.slotCrewIds(cnt) > 0 Then
                num3 += Screens.Ships.GetAbilityValue(Me.slotCrewIds(cnt), DeviceRegisters.RegisterIndex.操作, True, False)
                num1 += 1
            End If
        Next

        ' Action point cost depends on how many crew are slotted, through the 航海士特産品投資提案 capacity
        ' table.
        Dim su5 As Integer = Screens.Game.GetCapacity(num1, GameState.CapacityKind.航海士特産品投資提案)

        Dim font12 As New Font("MS UI Gothic", 12)
        Dim num4 As Integer = 2
        Using g As Graphics = Graphics.FromImage(Me.statusBar.Image)
            g.DrawImage(Screens.Images.GetImage("商店街"), 0, 0, New Rectangle(Me.statusBar.Left, Me.statusBar.Top, Me.statusBar.Width, Me.statusBar.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(Me.statusBar.Width, Me.statusBar.Height), Color.Black, 30)
            Helpers.DrawBorder(g, Me.statusBar.Width, Me.statusBar.Height, 1, Color.Gold)

            Helpers.DrawAlignedText(g, "行動力 = ", font12, New RectangleF(2, num4, 72, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            If Screens.Game.ActionPoints >= su5 Then
                Helpers.DrawAlignedText(g, su5, font12, New RectangleF(70, 0, 36, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(g, su5, font12, New RectangleF(70, 0, 36, Me.statusBar.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            End If

            Helpers.DrawAlignedText(g, "投資額 = ", font12, New RectangleF(100, num4, 100, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            If Screens.Game.Gold >= su4 Then
                Helpers.DrawAlignedText(g, su4, font12, New RectangleF(168, 0, 60, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(g, su4, font12, New RectangleF(168, 0, 60, Me.statusBar.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            End If

            Helpers.DrawAlignedText(g, "交渉値 = " & num3, font12, New RectangleF(240, num4, 110, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        End Using

        Me.statusBar.Refresh()
        font12.Dispose()
        Me.errorMessage = ""
        ' Confirm requires at least one crew, enough action points and gold, and a level below 99.
        ' Otherwise errorMessage collects one line per failed check, e.g. no crew and too little
        ' gold give "売買をする航海士がいません" then "所持金不足".
        If num1 > 0 AndAlso su5 <= Screens.Game.ActionPoints AndAlso Screens.Game.Gold >= su4 AndAlso su3 < 99 Then
            Me.canConfirm = True
        Else
            Me.canConfirm = False
            If num1 = 0 Then
                Me.errorMessage = "売買をする航海士がいません"
            End If
            If su5 > Screens.Game.ActionPoints Then
                Me.errorMessage = Helpers.AppendLine(Me.errorMessage, "政務力不足")
            End If
            If su4 > Screens.Game.Gold Then
                Me.errorMessage = Helpers.AppendLine(Me.errorMessage, "所持金不足")
            End If
            If su3 = 99 Then
                Me.errorMessage = Helpers.AppendLine(Me.errorMessage, "投資Lv上限")
            End If
        End If

    End Sub
    ''' <summary>
    ''' Works out the trade totals and paints them. num2 is the purchase total (offer Min x planned
    ''' amount per planned ship), num3 the sale value (Rarity x Tier per ship marked for sale), num4
    ''' the summed 操作 ability and su the action point cost for num1 slotted crew.
    ''' </summary>
    Private Sub UpdateTradeStatus()
        Dim num1 As Integer = 0
        Dim num2 As Integer = 0
        Dim num3 As Integer = 0
        Dim num4 As Integer = 0

        For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
            If Me.slotCrewIds(cnt) > 0 Then
                num4 += Screens.Ships.GetAbilityValue(Me.slotCrewIds(cnt), DeviceRegisters.RegisterIndex.操作, True, False)
                num1 += 1
            End If
        Next
        Dim su As Integer = Screens.Game.GetCapacity(num1, GameState.CapacityKind.航海士期間売買)

        For cnt = 0 To Me.shipList.Count - 1
            Dim l1 As StatBlock3 = Me.cargoPlans("ID" & cnt)
            Dim ju1 As ItemRecord2 = Me.shipList("ID" & cnt)
            If l1.FirstValue <> 0 Then
                Dim goodName = Screens.Islands.GetGoodName(l1.FirstValue)
                ' The plan stores a good id but offers are matched by name, so GetGoodName must
                ' return the same string the offer carries in Tag.
                For Each sh2 As TimedState In Me.goodsOffers
                    If sh2.Tag = goodName Then
                        num2 += sh2.Min * l1.SecondValue
                        Exit For
                    End If
                Next
            End If
            ' A ship marked for sale adds its whole load: 10 aboard at Tier 25 adds 250.
            If l1.ThirdValue = 1 Then
                num3 += ju1.Rarity * ju1.Tier
            End If

        Next

        Dim font12 As New Font("MS UI Gothic", 12)
        Dim num5 As Integer = 2
        Using g As Graphics = Graphics.FromImage(Me.statusBar.Image)
            g.DrawImage(Screens.Images.GetImage("商店街"), 0, 0, New Rectangle(Me.statusBar.Left, Me.statusBar.Top, Me.statusBar.Width, Me.statusBar.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(Me.statusBar.Width, Me.statusBar.Height), Color.Black, 30)
            Helpers.DrawBorder(g, Me.statusBar.Width, Me.statusBar.Height, 1, Color.Gold)

            Helpers.DrawAlignedText(g, "行動力 = ", font12, New RectangleF(2, num5, 72, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            If Screens.Game.ActionPoints >= su Then
                Helpers.DrawAlignedText(g, su, font12, New RectangleF(70, 0, 36, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(g, su, font12, New RectangleF(70, 0, 36, Me.statusBar.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            End If

            Helpers.DrawAlignedText(g, "購入額 = ", font12, New RectangleF(100, num5, 100, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            ' Sale value counts toward payment: buying 600 while selling 250 with 400 gold passes,
            ' since 250 + 400 >= 600.
            If num3 + Screens.Game.Gold >= num2 Then
                Helpers.DrawAlignedText(g, num2, font12, New RectangleF(168, 0, 60, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(g, num2, font12, New RectangleF(168, 0, 60, Me.statusBar.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            End If

            Helpers.DrawAlignedText(g, "売却額 = " & num3, font12, New RectangleF(240, num5, 140, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, "交渉値 = " & num4, font12, New RectangleF(370, num5, 118, Me.statusBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        End Using

        Me.statusBar.Refresh()
        font12.Dispose()
        Me.errorMessage = ""
        ' Besides crew, action points and funds, there must be something to buy or to sell.
        If num1 > 0 AndAlso su <= Screens.Game.ActionPoints AndAlso num3 + Screens.Game.Gold >= num2 AndAlso (num2 > 0 OrElse num3 > 0) Then
            Me.canConfirm = True
        Else
            Me.canConfirm = False

            If num1 = 0 Then
                Me.errorMessage = "売買をする航海士がいません"
            End If
            If su > Screens.Game.ActionPoints Then
                Me.errorMessage = Helpers.AppendLine(Me.errorMessage, "政務力不足")
            End If
            If num2 = 0 And num3 = 0 Then
                Me.errorMessage = Helpers.AppendLine(Me.errorMessage, "売買する特産品がない")
            End If
            If num3 + Screens.Game.Gold < num2 Then
                Me.errorMessage = Helpers.AppendLine(Me.errorMessage, "所持金不足")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Performs one investment when canConfirm is True: applies crew skills and bonuses to the
    ''' negotiation value, pays action points and gold, advances village progress, grants renown,
    ''' experience, ability training and the amount from GetCapacityCost, and paints the results
    ''' onto the dialog snapshot. The dialog is shown in both cases, and on success the investment
    ''' screen is rebuilt.
    ''' </summary>
    Private Sub ExecuteInvestment()
        Dim bmp As Bitmap

        Dim [str] As String = ""
        Dim n1 As Integer = 0
        Dim n2 As Integer = 2
        Dim n3 As Integer
        Dim n4 As Integer

        Dim dialogSize As New Size(800, 480)
        Dim dialogPos As New Point((Me.Disp.Width - dialogSize.Width) \ 2, (Me.Disp.Height - dialogSize.Height) \ 2)
        Dim font14 As New Font("MS UI Gothic", 14)
        Dim font12 As New Font("MS UI Gothic", 12)
        Dim x6 As Integer = 2
        Dim num2 As Integer = 0
        Dim num3 As Integer = 0
        ' Seed base is VoyageCount + ActionPoints + 1; num5 then adds every slotted id before the
        ' loop, and each crew's rolls use num5 + id * 3. With base 31 and ids 4 and 9, num5 is 44
        ' and the seeds are 56 and 71.
        Dim num4 As Integer = Screens.Game.VoyageCount + Screens.Game.ActionPoints + 1
        Dim num5 As Integer

        Dim astr6(5) As String
        Dim sug As String = ""
        Dim su1 = Screens.Islands.GetVillageLevel(Screens.Game.ShipCount)
        Dim su2 = Screens.Islands.CalcCumulativeCost(su1)

        Dim b1 As Boolean
        Dim b2 As Boolean
        Dim b3 As Boolean
        Dim n6 As Integer
        Dim n8 As Integer
        Dim n10 As Integer()
        Dim n11 As Integer
        Dim n12 As Integer
        Dim n13 As Integer
        Dim crewBmp As Bitmap


        bmp = ControlCapture.CaptureToBitmap(Me.Disp)
        Helpers.OverlayColorRectangle(bmp, dialogPos, dialogSize, Color.Black, 50)
        Helpers.DrawBitmapBorder(bmp, dialogPos, dialogSize, Color.Gold, 1)

        num5 = num4
        If Me.canConfirm = True Then
            For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
                If Me.slotCrewIds(cnt) > 0 Then
                    num5 += Me.slotCrewIds(cnt)
                End If
            Next

            For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
                If Me.slotCrewIds(cnt) > 0 Then
                    n3 = Screens.Ships.GetAbilityValue(Me.slotCrewIds(cnt), DeviceRegisters.RegisterIndex.操作, True, True)
                    n10 = Helpers.CreateRandomArray(2, 1, 100, num5 + Me.slotCrewIds(cnt) * 3)
                    astr6(cnt) = Screens.Ships.GetCrewName(Me.slotCrewIds(cnt))
                    If Screens.Ships.GetSpecialty(Me.slotCrewIds(cnt)) = CrewManager.Specialty.暗算 Then
                        ' The "暗算" skill fires when the first roll is at or below GetTrainingCost
                        ' for that crew and roll. It scales the ability by 1 + level / 10, so
                        ' level 3 turns 40 into 52, and may also raise the skill level.
                        If n10(0) <= Screens.Ships.GetTrainingCost(Me.slotCrewIds(cnt), n10(0)) Then
                            astr6(cnt) = Helpers.AppendLine(astr6(cnt), Screens.Ships.GetSkillName(CrewManager.Specialty.暗算) & "が発動")
                            n3 = CInt(n3 * (1.0# + Screens.Ships.GetLevel(Me.slotCrewIds(cnt), False, 1) / 10))
                            If Screens.Ships.TryRandomLevelUp(Me.slotCrewIds(cnt), n10(0)) = True Then
                                astr6(cnt) &= " (Lv" & Screens.Ships.GetLevel(Me.slotCrewIds(cnt), False, 1) & "になった)"
                            End If
                        End If
                    End If

                    num3 += n3
                    num2 += 1
                    ' The mood flag marks the crew as used; loading a saved lineup later drops
                    ' flagged crew from the slots.
                    Screens.Ships.SetMoodFlag(Me.slotCrewIds(cnt))
                    num4 += Me.slotCrewIds(cnt)
                End If
            Next


            ' Costs are paid with the same formulas that UpdateInvestStatus checked, so a passing
            ' check means the player can afford them.
            n6 = Screens.Game.GetCapacity(num2, GameState.CapacityKind.航海士特産品投資提案)
            Screens.Game.ConsumeActionPoints(n6, True)

            Screens.Game.SpendGold(su2)

            b3 = False
            n11 = 0
            ' The team bonus needs two or more crew. EvaluateCrewPattern returns a percentage, and
            ' Fix truncates: 52 with 15% gives 59.8, stored as 59.
            If num2 > 1 Then
                n11 = Screens.Ships.EvaluateCrewPattern(Me.slotCrewIds)
                If n11 > 0 Then
                    b3 = True

                    num3 = Fix(num3 * (1.0# + n11 / 100))
                End If
            End If

            n12 = 0
            n13 = 0
            ' The summed value is offered to village progress. True means a level was gained; n13
            ' is zeroed first and read afterwards as the id of a good to announce, with 0 meaning
            ' none.
            b1 = Screens.Islands.TryAdvanceVillageProgress(num3, n13)
            If b1 = False Then
                ' Renown equals the level before the attempt, or 20 times it on a level-up: level
                ' 4 gives 4 or 80. Progress and level are read after the call, so the message
                ' shows the new values.
                n12 = su1
                sug = "投資交渉が" & Screens.Islands.GetVillageProgress(Screens.Game.ShipCount) & " / " & Screens.Islands.CalcVillageUpgradeCost(su1) & "になりました"
            Else
                n12 = su1 * 20
                sug = "投資Lvアップ、Lv" & Screens.Islands.GetVillageLevel(Screens.Game.ShipCount) & "になりました"

                If n13 > 0 Then
                    sug = Helpers.AppendLine(sug, Screens.Islands.GetGoodName(n13) & "が次のターンから購入できます")
                End If
            End If

            sug = Helpers.AppendLine(sug, "名声" & n12 & "を獲得")

            n8 = Screens.Game.Level
            ' Experience equals the renown just computed; True means the player's level rose, and
            ' the level-up message is appended either way.
            b2 = Screens.Game.GainExperience(n12)
            If b2 = True Then
                sug = Helpers.AppendLine(sug, "レベルアップしました　Lv" & Screens.Game.Level)
            End If
            sug = Helpers.AppendLine(sug, Screens.Game.GetLevelUpMessage())

            If b3 = True Then
                sug = Helpers.AppendLine(sug, "チームボーナス発動 交渉値+" & n11 & "%")
            End If

            ' Training amount is 2 x level, plus 25 x level on a level-up: level 4 gives 8, or
            ' 108.
            n2 = su1 * 2
            If b1 = True Then
                n2 += su1 * 25
            End If

            For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
                If Me.slotCrewIds(cnt) > 0 Then
                    b1 = False
                    ' b1 is reset before each call and read afterwards to add the "を覚えた" line; a
                    ' gain of 0 adds no line for that crew.
                    n1 = Screens.Ships.TrainAbility(Me.slotCrewIds(cnt), DeviceRegisters.RegisterIndex.操作, n2, b1, True)
                    If n1 > 0 Then
                        [str] = "交渉が" & Screens.Ships.GetAbilityValue(Me.slotCrewIds(cnt), DeviceRegisters.RegisterIndex.操作, True, False) & "(+" & n1 & ")になった"
                        If b1 = True Then
                            [str] = Helpers.AppendLine([str], Screens.Ships.GetSkillName(Screens.Ships.GetSpecialty(Me.slotCrewIds(cnt))) & "を覚えた")
                        End If
                        astr6(cnt) = Helpers.AppendLine(astr6(cnt), [str])
                    End If
                End If
            Next

            n4 = Screens.Game.GetCapacityCost(num2, GameState.CapacityKind.航海士特産品投資提案)
            Screens.Game.AddRenown(n4)

            Using g As Graphics = Graphics.FromImage(bmp)
                ' Lines are split on line breaks and drawn 20 pixels apart in a 360-pixel column
                ' on the left of the dialog.
                Dim s6() As String = sug.Replace(vbCrLf, vbCr).Split(vbCr)
                For cnt = 0 To s6.Count - 1
                    Helpers.DrawAlignedText(g, s6(cnt), font14, New RectangleF(dialogPos.X + 20, dialogPos.Y + 40 + cnt * 20, 360, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Next

                g.DrawImage(Screens.Images.GetImage("枠システム"), dialogPos.X + 20, dialogPos.Y + 300, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.GetImage("AP"), dialogPos.X + 23, dialogPos.Y + 303, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, "AP獲得", font14, New RectangleF(dialogPos.X + 80, dialogPos.Y + 300, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "+" & n4.ToString("0,#"), font14, New RectangleF(dialogPos.X + 80, dialogPos.Y + 320, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                If n13 > 0 Then
                    g.DrawImage(Screens.Images.GetImage("枠特産品"), dialogPos.X + 210, dialogPos.Y + 300, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    g.DrawImage(Screens.Images.GetImage(Screens.Islands.GetGoodName(n13)), dialogPos.X + 214, dialogPos.Y + 304, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                    Helpers.DrawAlignedText(g, Screens.Islands.GetGoodName(n13), font12, New RectangleF(dialogPos.X + 270, dialogPos.Y + 300, 160, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                End If

                ' Crew cards go in the right column at 70 pixels per slot index, so a gap in the
                ' slots leaves a gap in the dialog.
                For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
                    If Me.slotCrewIds(cnt) > 0 Then
                        crewBmp = Screens.Ships.RenderCrewCard(Me.slotCrewIds(cnt))
                        g.DrawImage(crewBmp, dialogPos.X + 400, dialogPos.Y + 20 + cnt * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        crewBmp.Dispose()
                        Dim s7() As String = astr6(cnt).Replace(vbCrLf, vbCr).Split(vbCr)
                        For cnt2 = 0 To s7.Count - 1
                            Helpers.DrawAlignedText(g, s7(cnt2), font14, New RectangleF(dialogPos.X + 460, dialogPos.Y + 20 + cnt * 70 + cnt2 * 20, 340, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Next
                    End If
                Next
            End Using

        End If

        Me.Disp.Enabled = False
        RaiseEvent SaleCompleted()
        Screens.Sounds.Play("お金")
        Me.waitingDialog = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, dialogPos, dialogSize, bmp, "はい", "いいえ")
        ' errorMessage is passed as the overlay text; after a successful run the results drawn on
        ' the snapshot carry the information.
        cMSG.ShowMessage(Me.errorMessage, False, False, 10, "")

        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While Me.waitingDialog = True
        Application.DoEvents()

        bmp.Dispose()

        Me.Disp.BringToFront()
        Me.cMSG.ReleaseBitmap()
        cMSG = Nothing

        RaiseEvent ActionDone()
        Me.Disp.Enabled = True
        font14.Dispose()
        font12.Dispose()

        ' Rebuilding the screen clears the lineup and repaints the investment panel with the new
        ' level and progress.
        If Me.canConfirm = True Then
            Me.infoPanel.Visible = False
            Me.ShowInvestScreen()
        End If


    End Sub
    ''' <summary>
    ''' Performs one trade period when canConfirm is True: sells marked loads, starts purchases from
    ''' the plans, applies crew skills, pays action points, works out renown, GP and a guild fee
    ''' from the sale proceeds, trains crew, settles gold and request progress, then paints the
    ''' results and shows the dialog.
    ''' </summary>
    Private Sub ExecuteTrade()
        Dim [str] As String = ""
        Dim n2 As Integer = 2
        Dim n3 As Integer
        Dim n4 As Integer = 0
        Dim n5 As Integer
        Dim n6 As Integer

        Dim num1 As Integer = 0

        Dim dialogSize As New Size(800, 480)
        Dim dialogPos As New Point((Me.Disp.Width - dialogSize.Width) \ 2, (Me.Disp.Height - dialogSize.Height) \ 2)
        Dim font14 As New Font("MS UI Gothic", 14)
        Dim num2 As Integer = 0
        Dim num3 As Integer = 0
        Dim num4 As Integer = 0
        ' Seed base as in ExecuteInvestment: VoyageCount + ActionPoints + 1, with num6 taking the
        ' sum of slotted ids before the per-crew rolls.
        Dim num5 As Integer = Screens.Game.VoyageCount + Screens.Game.ActionPoints + 1
        Dim num6 As Integer

        Dim astr6(5) As String
        Dim sug As String = ""

        Dim b1 As Boolean
        Dim b2 As Boolean
        Dim b3 As Boolean
        Dim n7 As Integer
        Dim n8 As Integer
        Dim n9 As Integer
        Dim n10 As Integer()
        Dim n10_2 As Double
        Dim n12 As Integer
        Dim n13 As Integer
        Dim n14 As Integer
        Dim n15 As Integer

        Dim b4 As Boolean
        Dim n16 As Integer

        Dim ju7 As Boolean
        Dim l3 As StatBlock3
        Dim n17 As Integer
        Dim crewBmp As Bitmap


        Dim bmp As Bitmap = ControlCapture.CaptureToBitmap(Me.Disp)
        Helpers.OverlayColorRectangle(bmp, dialogPos, dialogSize, Color.Black, 50)
        Helpers.DrawBitmapBorder(bmp, dialogPos, dialogSize, Color.Gold, 1)

        num6 = num5

        If Me.canConfirm = True Then
            num3 = 0
            n9 = 0
            For cnt = 0 To Me.shipList.Count - 1
                l3 = Me.cargoPlans("ID" & cnt)
                ' Ships marked for sale are emptied through HarvestShipSupply, and the returned
                ' proceeds are summed into n9.
                If l3.ThirdValue = 1 Then
                    n9 += Screens.TradeGoods.HarvestShipSupply(cnt)
                End If

                If l3.FirstValue <> 0 Then
                    n8 = Screens.Islands.GetListingPrice(l3.FirstValue)
                    ' A plan is carried out when GetListingPrice for the good is at least the
                    ' planned amount; otherwise the ship gets nothing and no cost is added.
                    If n8 >= l3.SecondValue Then
                        Dim ju1 As ItemRecord2 = Me.shipList("ID" & cnt)
                        ' When the plan adds to the same good already aboard and kept, the
                        ' expedition amount is plan plus current load, e.g. 20 + 15 = 35.
                        If l3.FirstValue = ju1.Slots AndAlso l3.ThirdValue = 0 Then
                            Screens.TradeGoods.SetShipExpedition(cnt, l3.FirstValue, l3.SecondValue + ju1.Rarity)
                        Else
                            Screens.TradeGoods.SetShipExpedition(cnt, l3.FirstValue, l3.SecondValue)
                        End If
                        Screens.Islands.SetListingStock(l3.FirstValue, l3.SecondValue)
                        ' Purchase cost uses GetAdjustedGoodPrice at execution time, not the Min
                        ' figure that UpdateTradeStatus showed.
                        num3 += Screens.Islands.GetAdjustedGoodPrice(l3.FirstValue) * l3.SecondValue
                        Screens.Islands.MarkListingSupplied(l3.FirstValue)
                        Screens.Islands.SetListingValue(l3.FirstValue, l3.SecondValue)
                    End If
                End If
            Next

            For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
                If Me.slotCrewIds(cnt) > 0 Then
                    num6 += Me.slotCrewIds(cnt)
                End If
            Next

            For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
                If Me.slotCrewIds(cnt) > 0 Then
                    n3 = Screens.Ships.GetAbilityValue(Me.slotCrewIds(cnt), DeviceRegisters.RegisterIndex.操作, True, True)
                    n10 = Helpers.CreateRandomArray(2, 1, 100, num6 + Me.slotCrewIds(cnt) * 3)
                    astr6(cnt) = Screens.Ships.GetCrewName(Me.slotCrewIds(cnt))
                    ' Both selling skills need something sold this period (n9 > 0). "暗算" uses the
                    ' first roll and boosts the crew's own ability as in ExecuteInvestment.
                    If Screens.Ships.GetSpecialty(Me.slotCrewIds(cnt)) = CrewManager.Specialty.暗算 AndAlso n9 > 0 Then
                        If n10(0) <= Screens.Ships.GetTrainingCost(Me.slotCrewIds(cnt), n10(0)) Then
                            astr6(cnt) = Helpers.AppendLine(astr6(cnt), Screens.Ships.GetSkillName(CrewManager.Specialty.暗算) & "が発動")
                            n3 = CInt(n3 * (1.0# + Screens.Ships.GetLevel(Me.slotCrewIds(cnt), False, 1) / 10))
                            If Screens.Ships.TryRandomLevelUp(Me.slotCrewIds(cnt), n10(0)) = True Then
                                astr6(cnt) &= " (Lv" & Screens.Ships.GetLevel(Me.slotCrewIds(cnt), False, 1) & "になった)"
                            End If

                        End If

                    ElseIf Screens.Ships.GetSpecialty(Me.slotCrewIds(cnt)) = CrewManager.Specialty.吹っかけ名人 AndAlso n9 > 0 AndAlso n10(1) <= Screens.Ships.GetTrainingCost(Me.slotCrewIds(cnt), n10(1)) Then
                        num4 += Screens.Ships.GetLevel(Me.slotCrewIds(cnt), False, 1)
                        n4 += 1
                        astr6(cnt) = Helpers.AppendLine(astr6(cnt), Screens.Ships.GetSkillName(CrewManager.Specialty.吹っかけ名人) & "が発動")

                        If Screens.Ships.TryRandomLevelUp(Me.slotCrewIds(cnt), n10(1)) = True Then
                            astr6(cnt) &= " (Lv" & Screens.Ships.GetLevel(Me.slotCrewIds(cnt), False, 1) & "になった)"
                        End If

                    End If

                    num2 += n3
                    num1 += 1
                    Screens.Ships.SetMoodFlag(Me.slotCrewIds(cnt))
                    num5 += Me.slotCrewIds(cnt)
                End If
            Next

            n5 = Screens.Game.GetCapacity(num1, GameState.CapacityKind.航海士期間売買)
            Screens.Game.ConsumeActionPoints(n5, True)

            b3 = False
            ' Proceeds rise by 2% per summed skill level: levels 3 and 2 give +10%, so 1000
            ' becomes 1100.
            If n9 > 0 AndAlso n4 > 0 Then
                n9 = Fix(n9 * (1.0# + num4 * 2 / 100))
                b3 = True
            End If


            b4 = False
            n12 = 0
            ' Team bonus as in ExecuteInvestment, applied to the summed ability num2.
            If num1 > 1 Then
                n12 = Screens.Ships.EvaluateCrewPattern(Me.slotCrewIds)
                If n12 > 0 Then
                    b4 = True

                    num2 = Fix(num2 * (1.0# + n12 / 100))
                End If
            End If

            n13 = 0
            n15 = 0
            n10_2 = 1.0#
            n16 = 0
            n14 = 0
            n17 = Screens.Game.Level
            ' Renown: base n9 \ 150, scaled by ability / max(n9 \ 200, 1) clamped to 0.25–1.5 and
            ' by the speed factor, minimum 1. For n9 = 3000 and ability 30: base 20, divisor 15,
            ' ratio 2 clamped to 1.5, giving 30 at speed 1.
            If n9 > 0 Then
                n13 = n9 \ 150
                n15 = n9 \ 200
                If n15 < 1 Then
                    n15 = 1
                End If
                n10_2 = num2 / n15
                If n10_2 > 1.5 Then
                    n10_2 = 1.5
                ElseIf n10_2 < 0.25 Then
                    n10_2 = 0.25
                End If
                n13 = Fix(n13 * n10_2 * Screens.Game.GetSpeedFactor())
                If n13 < 1 Then
                    n13 = 1
                End If

                ' In Visual Basic, * binds tighter than \, so this is n9 \ (10 x rate) with the
                ' divisor made integral: n9 = 3000 and rate 2 give 3000 \ 20 = 150. The result,
                ' minimum 1, goes to UpdateCurrentTerritory and is shown as GP.
                n16 = Fix(n9 \ 10 * Screens.Calendar.GetDiscountRate())
                If n16 <= 0 Then
                    n16 = 1
                End If
                Screens.Calendar.UpdateCurrentTerritory(n16)
                ' The guild fee is a tenth of the proceeds, e.g. 300 of 3000, and is paid further
                ' down.
                n14 = n9 \ 10

                sug = "名声" & n13 & "を獲得"
            End If

            ' Runs even with nothing sold; n13 is then 0 and the level-up message is still
            ' appended.
            b2 = Screens.Game.GainExperience(n13)
            If b2 = True Then
                sug = Helpers.AppendLine(sug, "レベルアップしました　Lv" & Screens.Game.Level)
            End If
            sug = Helpers.AppendLine(sug, Screens.Game.GetLevelUpMessage())

            If b4 = True Then
                sug = Helpers.AppendLine(sug, "チームボーナス発動 交渉値+" & n12 & "%")
            End If

            If n14 > 0 Then
                sug = Helpers.AppendLine(sug, "ギルドに" & n14 & "の手数料を支払いました")
            End If

            ' Training amount is proceeds divided among crew in tenths plus half the purchase
            ' cost: 3000 with 2 crew gives 150, and a 600 purchase adds 300, for 450. num1 is at
            ' least 1 here because canConfirm needs a crew.
            n6 = n9 \ (num1 * 10)

            If num3 > 0 Then
                n6 += num3 \ 2
            End If

            For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
                If Me.slotCrewIds(cnt) > 0 Then
                    b1 = False
                    n2 = Screens.Ships.TrainAbility(Me.slotCrewIds(cnt), DeviceRegisters.RegisterIndex.操作, n6, b1, True)
                    If n2 > 0 Then
                        [str] = "交渉が" & Screens.Ships.GetAbilityValue(Me.slotCrewIds(cnt), DeviceRegisters.RegisterIndex.操作, True, False) & "(+" & n2 & ")になった"
                        If b1 = True Then
                            [str] = Helpers.AppendLine([str], Screens.Ships.GetSkillName(Screens.Ships.GetSpecialty(Me.slotCrewIds(cnt))) & "を覚えた")
                        End If
                        astr6(cnt) = Helpers.AppendLine(astr6(cnt), [str])
                    End If
                End If
            Next

            n7 = Screens.Game.GetCapacityCost(num1, GameState.CapacityKind.航海士期間売買)
            Screens.Game.AddRenown(n7)
            ' Proceeds are passed to the islands and calendar before gold moves; gold is then
            ' credited with the proceeds and charged the purchase cost and the fee, in that order.
            Screens.Islands.SetDayCounter(n9)
            Screens.Islands.SetAllocationTarget(Screens.Game.ShipCount, Screens.Calendar.GetCurrentRegionIndex(), n9)
            Screens.Game.AddGold(n9)
            Screens.Game.SpendGold(num3)
            Screens.Game.SpendGold(n14)
            ' True means this sale completed a sales request; its reward Counter04 joins the GP
            ' shown, a completion line is added, and the request is retired and removed.
            ju7 = Screens.Calendar.ApplyProgress(n9)
            If ju7 = True Then
                Dim du1 As EightCounterStore = Screens.Calendar.GetRequest(Screens.Calendar.FindRequestIdByValue(GuildManager.RequestKind.売上達成系, Screens.Game.ShipCount))
                n16 += du1.Counter04
                Screens.Calendar.UpdateCurrentTerritory(du1.Counter04)

                sug = Helpers.AppendLine(sug, "依頼　" & Screens.Islands.GetPlaceName(du1.Counter03) & "で金貨" & du1.Counter08 & "以上を" & vbCrLf & "売り上げろ達成(報酬" & du1.Counter04 & "GP)")

                Screens.Calendar.RetreatCurrentRequest()
                Screens.Calendar.RemoveActiveRequest(du1.Counter01)
            End If


            Using g As Graphics = Graphics.FromImage(bmp)
                Helpers.DrawAlignedText(g, "購入金額 = " & num3, font14, New RectangleF(dialogPos.X + 20, dialogPos.Y + 20, 360, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                [str] = ""
                ' Sale total, and the markup line when "吹っかけ名人" fired, go in front of the other
                ' result lines; the purchase total sits on the top row by itself.
                If b3 = True Then
                    sug = "売却金額 = " & n9 & vbCrLf & "吹っかけ名人の効果で+" & num4 * 2 & "%アップ" & vbCrLf & sug
                Else
                    sug = "売却金額 = " & n9 & vbCrLf & sug
                End If
                Dim s6() As String = sug.Replace(vbCrLf, vbCr).Split(vbCr)
                For cnt = 0 To s6.Count - 1
                    Helpers.DrawAlignedText(g, s6(cnt), font14, New RectangleF(dialogPos.X + 20, dialogPos.Y + 40 + cnt * 20, 360, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Next

                g.DrawImage(Screens.Images.GetImage("枠システム"), dialogPos.X + 20, dialogPos.Y + 300, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.GetImage("AP"), dialogPos.X + 23, dialogPos.Y + 303, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, "AP獲得", font14, New RectangleF(dialogPos.X + 80, dialogPos.Y + 300, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "+" & n7.ToString("0,#"), font14, New RectangleF(dialogPos.X + 80, dialogPos.Y + 320, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)


                g.DrawImage(Screens.Images.GetImage("枠システム"), dialogPos.X + 210, dialogPos.Y + 300, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.GetImage("GP"), dialogPos.X + 213, dialogPos.Y + 303, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, "GP獲得", font14, New RectangleF(dialogPos.X + 270, dialogPos.Y + 300, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                ' GP shown includes the request reward when one completed.
                Helpers.DrawAlignedText(g, "+" & n16.ToString("0,#"), font14, New RectangleF(dialogPos.X + 270, dialogPos.Y + 320, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
                    If Me.slotCrewIds(cnt) > 0 Then
                        crewBmp = Screens.Ships.RenderCrewCard(Me.slotCrewIds(cnt))
                        g.DrawImage(crewBmp, dialogPos.X + 400, dialogPos.Y + 20 + cnt * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        crewBmp.Dispose()
                        Dim s7() As String = astr6(cnt).Replace(vbCrLf, vbCr).Split(vbCr)
                        For cnt2 = 0 To s7.Count - 1
                            Helpers.DrawAlignedText(g, s7(cnt2), font14, New RectangleF(dialogPos.X + 460, dialogPos.Y + 20 + cnt * 70 + cnt2 * 20, 340, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Next
                    End If
                Next
            End Using

        End If

        Me.Disp.Enabled = False
        RaiseEvent SaleCompleted()
        Screens.Sounds.Play("お金")
        Me.waitingDialog = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, dialogPos, dialogSize, bmp, "はい", "いいえ")
        cMSG.ShowMessage(Me.errorMessage, False, False, 10, "")

        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While Me.waitingDialog = True
        Application.DoEvents()

        bmp.Dispose()

        Me.Disp.BringToFront()
        Me.cMSG.ReleaseBitmap()
        cMSG = Nothing

        RaiseEvent ActionDone()
        Me.Disp.Enabled = True
        font14.Dispose()

        ' Rebuilding the trade screen reloads offers and ships after the changes made above and
        ' clears the plans.
        If Me.canConfirm = True Then
            Me.infoPanel.Visible = False
            Me.ShowTradeScreen()
        End If
    End Sub

    ''' <summary>
    ''' Builds every control once on a new PictureBox sized to form2, painted with the "商店街"
    ''' backdrop and left disabled until ShowTradeHome. Positions are fixed pixel values, so the
    ''' layout assumes a form large enough for controls up to about x 1110 and y 625.
    ''' </summary>
    Public Sub New(ByRef form2 As Form)

        Me.Disp = New PictureBox
        Dim back As New Bitmap(form2.Width, form2.Height)

        Using g As Graphics = Graphics.FromImage(back)
            g.DrawImage(Screens.Images.GetImage("商店街"), 0, 0, New Rectangle(0, 0, back.Width, back.Height), GraphicsUnit.Pixel)
        End Using

        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(form2.Width, form2.Height)
            .Image = back
            .Enabled = False
            .Visible = True
        End With
        form2.Controls.Add(Me.Disp)

        ' sa6 and sb6 are passed to SetImages as the two numbers per menu button; sa7 holds the
        ' labels, which also become each button's Tag.
        Dim sa6(6) As Integer
        sa6(0) = 7
        sa6(1) = 7
        sa6(2) = 1
        sa6(3) = 1
        sa6(4) = 1
        sa6(5) = 1
        sa6(6) = 1
        Dim sb6(6) As Integer
        sb6(0) = 1
        sb6(1) = 0
        sb6(2) = 0
        sb6(3) = 2
        sb6(4) = 1
        sb6(5) = 3
        sb6(6) = 4
        Dim sa7(6) As String
        ' MenuButton_Click selects on these label strings, so a change here must be matched there.
        sa7(0) = "港に戻る"
        sa7(1) = "確定"
        sa7(2) = "交易"
        sa7(3) = "装備売却"
        sa7(4) = "投資"
        sa7(5) = "すべて売却"
        sa7(6) = "取消"
        Me.menuButtons(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.数値表示, 0)
        With Me.menuButtons(0)
            .SetImages(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, sa6(0), sb6(0), sa7(0))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = sa7(0)
            AddHandler .eClick, AddressOf Me.MenuButton_Click
        End With
        Me.Disp.Controls.Add(Me.menuButtons(0))
        Me.menuButtons(1) = New MenuButton(New Point(1010, 600), New Size(100, 25), MenuButton.ButtonStyle.数値表示, 0)
        With Me.menuButtons(1)
            .SetImages(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, sa6(1), sb6(1), sa7(1))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = sa7(1)
            AddHandler .eClick, AddressOf Me.MenuButton_Click
        End With
        Me.Disp.Controls.Add(Me.menuButtons(1))
        Me.menuButtons(5) = New MenuButton(New Point(230, 600), New Size(100, 25), MenuButton.ButtonStyle.数値表示, 0)
        With Me.menuButtons(5)
            .SetImages(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, sa6(5), sb6(5), sa7(5))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = sa7(5)
            AddHandler .eClick, AddressOf Me.MenuButton_Click
        End With
        Me.Disp.Controls.Add(Me.menuButtons(5))
        Me.menuButtons(6) = New MenuButton(New Point(350, 600), New Size(100, 25), MenuButton.ButtonStyle.数値表示, 0)
        With Me.menuButtons(6)
            .SetImages(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, sa6(6), sb6(6), sa7(6))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = sa7(6)
            AddHandler .eClick, AddressOf Me.MenuButton_Click
        End With
        Me.Disp.Controls.Add(Me.menuButtons(6))
        ' Mode tabs sit on one row at x = 100 + index x 120, so "交易", "装備売却" and "投資" land at 340,
        ' 460 and 580.
        For cnt = 2 To 4
            Me.menuButtons(cnt) = New MenuButton(New Point(100 + cnt * 120, 80), New Size(100, 25), MenuButton.ButtonStyle.数値表示, 0)
            With Me.menuButtons(cnt)
                .SetImages(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, sa6(cnt), sb6(cnt), sa7(cnt))
                .Visible = True
                .Enabled = True
                .Tag = sa7(cnt)
                AddHandler .eClick, AddressOf Me.MenuButton_Click
                .AllowDrop = True
            End With
            Me.Disp.Controls.Add(Me.menuButtons(cnt))
        Next

        Dim sa12(5) As String
        sa12(0) = "セーブ1"
        sa12(1) = "セーブ2"
        sa12(2) = "セーブ3"
        sa12(3) = "ロード1"
        sa12(4) = "ロード2"
        sa12(5) = "ロード3"
        For cnt As Integer = 0 To 5
            ' Two columns of three: index \ 3 picks x (1050 for saves, 980 for loads) and index
            ' Mod 3 picks y (125, 145, 165). The Tag is the index, which SaveLoadButton_Click
            ' receives as a string.
            Me.saveLoadButtons(cnt) = New MenuButton(New Point(1050 - cnt \ 3 * 70, 125 + cnt Mod 3 * 20), New Size(60, 15), MenuButton.ButtonStyle.数値表示, 0)
            With Me.saveLoadButtons(cnt)
                .SetImages(Me.Disp.Image, Screens.Images.GetImage("メンバーリストbase"), Screens.Images.GetImage("メンバーリストover"), 60, 15, cnt, 0, cnt)
                .Visible = False
                .Enabled = True
                .Tag = cnt
                AddHandler .eClick, AddressOf Me.SaveLoadButton_Click
                AddHandler .ButtonEntered, AddressOf Me.SaveLoadButton_Hover
                AddHandler .ButtonLeft, AddressOf Me.SaveLoadButton_Leave
                .AllowDrop = True
            End With
            Me.Disp.Controls.Add(Me.saveLoadButtons(cnt))
        Next

        ' Roster grid: 17 visible rows of 22 pixels, one selection, header click sorting.
        Me.cList = New GraphicalGridControl(New Point(600, 200), Me.Disp.Image, False)
        With Me.cList
            .CheckEnabled = False
            .MultiSelect = False
            .SortOnClick = True
            .RowHeight = 22
            .VisibleRows = 17

            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
        End With
        Me.Disp.Controls.Add(Me.cList)

        Me.cItemList = New GraphicalGridControl(New Point(430, 125), Me.Disp.Image, False)
        With Me.cItemList
            .MultiSelect = False
            .RowHeight = 22
            .VisibleRows = 21
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
        End With
        Me.Disp.Controls.Add(Me.cItemList)


        ' Crew slots run in a row from x 600 at 62-pixel steps, start hidden, and accept drops;
        ' each slot gets its own bitmap to draw into.
        Dim asz9(5) As Bitmap
        For cnt = 0 To 5
            Me.crewSlots(cnt) = New PictureBox
            With Me.crewSlots(cnt)
                .Location = New Point(600 + cnt * 62, 125)
                .Size = New Size(56, 56)
                .Visible = False
                .Enabled = True
                .AllowDrop = True
                asz9(cnt) = New Bitmap(.Size.Width, .Size.Height)
                .Image = asz9(cnt)
                .Tag = cnt
                AddHandler .DragOver, AddressOf Me.CrewSlot_DragOver
                AddHandler .DragDrop, AddressOf Me.CrewSlot_DragDrop
                AddHandler .MouseDown, AddressOf Me.CrewSlot_MouseDown
                AddHandler .GiveFeedback, AddressOf Me.CrewSlot_GiveFeedback
                AddHandler .MouseLeave, AddressOf Me.CrewSlot_MouseLeave
                AddHandler .MouseEnter, AddressOf Me.CrewSlot_MouseEnter
                AddHandler .MouseUp, AddressOf Me.CrewSlot_MouseUp
            End With
            Me.Disp.Controls.Add(Me.crewSlots(cnt))
        Next

        ' Goods panels run from x 20 at 120-pixel steps, each with its bulk button 30 pixels in
        ' from the panel's left edge, below it.
        Dim asz10(4) As Bitmap
        For cnt = 0 To 4
            Me.goodsPanels(cnt) = New PictureBox()
            With Me.goodsPanels(cnt)
                .Location = New Point(20 + cnt * 120, 125)
                .Size = New Size(100, 100)
                .Visible = False
                .Enabled = True
                .AllowDrop = True
                asz10(cnt) = New Bitmap(.Size.Width, .Size.Height)
                .Image = asz10(cnt)
                .Tag = cnt
                AddHandler .GiveFeedback, AddressOf Me.GoodsPanel_GiveFeedback
                AddHandler .MouseLeave, AddressOf Me.GoodsPanel_MouseLeave
                AddHandler .MouseEnter, AddressOf Me.GoodsPanel_MouseEnter
                AddHandler .MouseDown, AddressOf Me.GoodsPanel_MouseDown
            End With
            Me.Disp.Controls.Add(Me.goodsPanels(cnt))

            Me.bulkButtons(cnt) = New MenuButton(New Point(Me.goodsPanels(cnt).Left + 30, 230), New Size(40, 20), MenuButton.ButtonStyle.数値表示, 0)
            With Me.bulkButtons(cnt)
                .SetImages(Me.Disp.Image, Screens.Images.GetImage("一括base"), Screens.Images.GetImage("一括over"), 40, 20, 0, 0, cnt)
                .Visible = False
                .Enabled = True
                .Tag = cnt
                .AllowDrop = True
                AddHandler .eClick, AddressOf Me.BulkButton_Click
            End With
            Me.Disp.Controls.Add(Me.bulkButtons(cnt))

        Next


        Dim asz11(5) As Bitmap
        For cnt = 0 To 5
            Me.shipPanels(cnt) = New PictureBox()
            asz11(cnt) = New Bitmap(120, 160)
            With Me.shipPanels(cnt)
                ' Three cards per row: x = 90 + 150 x (n Mod 3), y = 260 + 170 x (n \ 3), so card
                ' 4 sits at (240, 430).
                .Location = New Point(90 + cnt Mod 3 * 150, 260 + cnt \ 3 * 170)
                .Size = New Size(120, 160)
                .Image = asz11(cnt)
                .Visible = False
                .Enabled = True
                .AllowDrop = True
                .Tag = cnt
                AddHandler .MouseUp, AddressOf Me.ShipPanel_MouseUp
                AddHandler .MouseEnter, AddressOf Me.ShipPanel_MouseEnter
                AddHandler .MouseLeave, AddressOf Me.ShipPanel_MouseLeave
                AddHandler .DragDrop, AddressOf Me.ShipPanel_DragDrop
                AddHandler .DragOver, AddressOf Me.ShipPanel_DragOver
            End With
            Me.Disp.Controls.Add(Me.shipPanels(cnt))
        Next

        ' One plan per possible ship card, keyed "ID0" to "ID5" to match shipPanels and shipList.
        For cnt = 0 To 5
            Dim l2 As New StatBlock3("王国見聞録2")
            Me.cargoPlans.Add(l2, "ID" & cnt)
        Next

        ' Status bar shared by the three modes; UpdateTradeStatus, UpdateInvestStatus and
        ' UpdateSaleTotal repaint it in full.
        Me.statusBar = New PictureBox
        With Me.statusBar
            .Location = New Point(500, 600)
            .Size = New Size(500, 25)
            Dim asz12 As New Bitmap(.Size.Width, .Size.Height)
            .Image = asz12
            .Visible = True
            .AllowDrop = True
        End With
        Me.Disp.Controls.Add(Me.statusBar)


        ' Hover info panel filled by Screens.DrawShipCard or DrawCrewPanel and hidden when the
        ' mouse leaves.
        Me.infoPanel = New PictureBox
        With Me.infoPanel
            .Location = New Point(350, 210)
            .Size = New Size(230, 210)
            Dim asz13 As New Bitmap(.Size.Width, .Size.Height)
            .Image = asz13
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.infoPanel)

        Me.investPanel = New PictureBox
        With Me.investPanel
            .Location = New Point(50, 150)
            .Size = New Size(300, 150)
            Dim asz14 As New Bitmap(.Size.Width, .Size.Height)
            .Image = asz14
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.investPanel)


        ' Ten action point item icons in a row from x 820; Screens.DrawActionPoints paints them.
        Dim asz15(9) As Bitmap
        For cnt = 0 To 9
            Me.apItemIcons(cnt) = New PictureBox()
            With Me.apItemIcons(cnt)
                .Location = New Point(820 + cnt * 30, 80)
                .Size = New Size(25, 25)
                asz15(cnt) = New Bitmap(.Size.Width, .Size.Height)
                .Image = asz15(cnt)
                .Visible = True
                .Tag = cnt
                AddHandler .MouseUp, AddressOf Me.ApItem_MouseUp
            End With
            Me.Disp.Controls.Add(Me.apItemIcons(cnt))
        Next

    End Sub
    ''' <summary>
    ''' Uses one item from the clicked icon to restore action points: icon 2 uses item 162 and adds
    ''' 30. Requires the item in stock and action points below the maximum, then redraws the header,
    ''' icons, roster, slots and current status.
    ''' </summary>
    Private Sub ApItem_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        Dim su5 As Integer = 160 + n6
        If Screens.Ships.GetItemQuantity(su5) > 0 AndAlso Screens.Game.ActionPoints < Screens.Game.GetMaxActionPoints() Then
            Screens.Ships.ReduceItem(su5, 1)
            Screens.Game.AddActionPoints((n6 + 1) * 10)

            Screens.DrawHeader(Me.Disp, "商店街")
            Screens.DrawActionPoints(Me.apItemIcons)
            Me.LoadCrewList()
            Me.DrawCrewSlots()
            If Me.currentMode = "交易" Then
                Me.UpdateTradeStatus()

            ElseIf Me.currentMode = "投資" Then
                Me.UpdateInvestStatus()

            End If
        End If
    End Sub
    ''' <summary>
    ''' Saves the six slot ids to set 0–2 (and previews it), or loads set e - 3 into the slots.
    ''' Loaded crew with the mood flag are dropped, so crew used this turn cannot be reloaded.
    ''' Ignored while Disp is disabled or hidden.
    ''' </summary>
    Private Sub SaveLoadButton_Click(e As String)
        If Me.Disp.Visible = False Or Me.Disp.Enabled = False Then
            Exit Sub
        End If
        Select Case e
            Case 0, 1, 2
                For cnt = 0 To 5
                    Screens.Ships.SetFleetLinkValue(GameState.UpgradeKind.手番分割数, e, cnt, Me.slotCrewIds(cnt))
                Next
                Screens.DrawCrewPanel(Me.Disp, Me.infoPanel, GameState.UpgradeKind.手番分割数, e)
            Case 3, 4, 5
                For cnt = 0 To 5
                    Me.slotCrewIds(cnt) = Screens.Ships.GetFleetLinkValue(GameState.UpgradeKind.手番分割数, e - 3, cnt)
                    If Me.slotCrewIds(cnt) > 0 Then
                        If Screens.Ships.IsMoodFlagged(Me.slotCrewIds(cnt)) = True Then
                            Me.slotCrewIds(cnt) = 0
                        End If
                    End If
                Next
                Me.LoadCrewList()
                Me.DrawCrewSlots()
                If Me.currentMode = "交易" Then
                    Me.UpdateTradeStatus()

                ElseIf Me.currentMode = "投資" Then
                    Me.UpdateInvestStatus()

                End If
        End Select
    End Sub
    ''' <summary>
    ''' Previews the set under the mouse: save buttons 0–2 map to sets 0–2 and load buttons 3–5 to
    ''' sets 0–2 as well.
    ''' </summary>
    Private Sub SaveLoadButton_Hover(e As String)
        Dim n6 As Integer
        Select Case e
            Case 0, 1, 2
                n6 = e
            Case Else
                n6 = e - 3
        End Select
        Screens.DrawCrewPanel(Me.Disp, Me.infoPanel, GameState.UpgradeKind.手番分割数, n6)
    End Sub
    Private Sub SaveLoadButton_Leave()
        Me.infoPanel.Visible = False
    End Sub
    ''' <summary>
    ''' Handles a good dropped on a ship card. Adding to the same good tops up to the ship's free
    ''' room; dropping the good already aboard and kept starts a plan sized Weight minus Rarity;
    ''' otherwise the plan becomes the new good, sized to Weight, and a current load is marked for
    ''' sale. Each case is capped by the offer's free stock, which falls by the amount taken.
    ''' </summary>
    Private Sub ShipPanel_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)

        If e.Data.GetDataPresent(GetType(String)) Then
            Dim data As String = CType(e.Data.GetData(GetType(String)), String)

            If data.StartsWith("特産品:") = True Then
                Dim spl6() As String = data.Split(":")
                Dim sh7 As ItemRecord2 = Me.shipList("ID" & n6)
                Dim sh8 As TimedState = Me.goodsOffers("ID" & spl6(1))
                Dim l3 As StatBlock3 = Me.cargoPlans("ID" & n6)
                Dim n7 As Integer = 0
                ' Top-up example: Weight 50, plan 20 and 10 of the same good kept aboard leave 20
                ' free; with 12 in stock the plan becomes 32 and stock 0.
                If l3.FirstValue = Me.draggedGoodId Then
                    n7 = sh7.Weight - l3.SecondValue
                    If l3.FirstValue = sh7.Slots AndAlso l3.ThirdValue = 0 Then n7 -= sh7.Rarity
                    If n7 > sh8.Secondary Then
                        n7 = sh8.Secondary
                    End If
                    l3.SecondValue += n7
                    sh8.Secondary -= n7

                ElseIf Me.draggedGoodId = sh7.Slots AndAlso l3.ThirdValue = 0 Then
                    n7 = sh7.Weight - sh7.Rarity
                    If n7 > 0 Then
                        If n7 > sh8.Secondary Then
                            n7 = sh8.Secondary
                        End If
                        l3.SecondValue = n7
                        l3.FirstValue = Me.draggedGoodId
                        sh8.Secondary -= n7
                    End If

                Else
                    n7 = sh7.Weight
                    If sh8.Secondary < n7 Then
                        n7 = sh8.Secondary
                    End If
                    l3.FirstValue = Me.draggedGoodId
                    l3.SecondValue = n7
                    sh8.Secondary -= n7
                    If sh7.Tag <> "" Then
                        l3.ThirdValue = 1
                    End If
                End If

                ' Ships, goods and status are redrawn together because the drop changes the plan,
                ' the offer stock and the totals.
                Me.DrawShips()
                Me.DrawGoods()
                Me.UpdateTradeStatus()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Accepts the drop when the ship has no plan, or already plans this good and planned amount is
    ''' below Weight; anything else shows the no-drop effect.
    ''' </summary>
    Private Sub ShipPanel_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)

        If e.Data.GetDataPresent(GetType(String)) Then
            Dim data As String = CType(e.Data.GetData(GetType(String)), String)

            If data.StartsWith("特産品:") = True Then
                Dim spl6() As String = data.Split(":")
                If IsNumeric(spl6(1)) = True Then
                    Dim l3 As StatBlock3 = Me.cargoPlans("ID" & n6)
                    Dim sh7 As ItemRecord2 = Me.shipList("ID" & n6)

                    If l3.FirstValue = 0 OrElse (l3.FirstValue = Me.draggedGoodId AndAlso sh7.Weight - l3.SecondValue > 0) Then
                        e.Effect = DragDropEffects.Move
                    Else
                        e.Effect = DragDropEffects.None
                    End If
                Else
                    e.Effect = DragDropEffects.None
                End If
            Else
                e.Effect = DragDropEffects.None
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clicking a ship card undoes or toggles its plan. A plan returns its amount to the matching
    ''' offer's stock and clears, keeping the sale mark; a ship with no plan and no sale mark gets
    ''' marked for sale. A marked ship with no plan is left as is.
    ''' </summary>
    Private Sub ShipPanel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        Dim l3 As StatBlock3
        l3 = Me.cargoPlans("ID" & n6)

        With l3
            If .ThirdValue = 1 Then
                If .FirstValue <> 0 Then
                    Dim sh8 As TimedState
                    ' The plan is cleared inside the loop, so it stays set when no offer carries
                    ' the planned good id.
                    For Each sh8 In Me.goodsOffers
                        If sh8.Primary = .FirstValue Then
                            sh8.Secondary += .SecondValue
                            .FirstValue = 0
                            .SecondValue = 0
                            Exit For
                        End If
                    Next
                End If
            Else
                If .FirstValue <> 0 Then
                    Dim sh8 As TimedState
                    For Each sh8 In Me.goodsOffers
                        If sh8.Primary = .FirstValue Then
                            sh8.Secondary += .SecondValue
                            .FirstValue = 0
                            .SecondValue = 0
                            Exit For
                        End If
                    Next
                Else
                    .ThirdValue = 1
                End If
            End If
        End With

        Me.DrawShips()
        Me.DrawGoods()
        Me.UpdateTradeStatus()
    End Sub
    ''' <summary>
    ''' Hover only changes the outline, so DrawShips is enough here.
    ''' </summary>
    Private Sub ShipPanel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        Me.hoveredShipIndex = n6
        Me.DrawShips()
    End Sub
    Private Sub ShipPanel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        Me.hoveredShipIndex = -1
        Me.DrawShips()
    End Sub
    ''' <summary>
    ''' Builds a drag cursor from the dragged good's image; the number passed to ControlCapture.agb
    ''' is 0 for Copy, 1 for Move and 2 otherwise. The icon handle is destroyed once the Cursor has
    ''' been created from it.
    ''' </summary>
    Private Sub GoodsPanel_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs)
        Dim c1 As Cursor
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        Dim bmp As Bitmap
        e.UseDefaultCursors = False

        bmp = New Bitmap(56, 56)
        Dim ico1 As Icon
        Using g As Graphics = Graphics.FromImage(bmp)
            g.DrawImage(Screens.Images.GetImage("枠特産品"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            g.DrawImage(Screens.Images.GetImage(Screens.Islands.GetGoodName(Me.draggedGoodId)), 4, 4, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
        End Using

        If e.Effect = DragDropEffects.Copy Then
            ico1 = ControlCapture.agb(bmp, 0, 56, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            ico1 = ControlCapture.agb(bmp, 1, 56, False)
        ElseIf e.Effect = DragDropEffects.None Then
            ico1 = ControlCapture.agb(bmp, 2, 56, False)
        Else
            ico1 = ControlCapture.agb(bmp, 2, 56, False)
        End If
        c1 = New Cursor(ico1.Handle)
        Cursor.Current = c1

        ControlCapture.DestroyIcon(ico1.Handle)
        bmp.Dispose()
    End Sub
    ''' <summary>
    ''' Starts dragging an offer. The panel index finds the offer, and the drag starts when its Max
    ''' matches that index and stock is above 0. draggedGoodId is set first because DoDragDrop
    ''' blocks and the ship handlers read it during the drag.
    ''' </summary>
    Private Sub GoodsPanel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sh6 As TimedState
        Dim n6 As Integer
        n6 = CType(CType(sender, PictureBox).Tag, Integer)
        sh6 = Me.goodsOffers("ID" & n6)

        With sh6
            If .Max = n6 Then
                If .Secondary > 0 Then
                    Me.draggedGoodId = .Primary

                    ' The payload carries the panel index ("特産品:" & n), which ShipPanel_DragDrop
                    ' uses as the offer key.
                    Dim dde As DragDropEffects = Me.goodsPanels(n6).DoDragDrop("特産品:" & n6, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)

                    ' After the drag ends, the cursor is rebuilt from the good's image with agb
                    ' mode 2.
                    Dim bmp As New Bitmap(56, 56)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.DrawImage(Screens.Images.GetImage("枠特産品"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        g.DrawImage(Screens.Images.GetImage(.Tag), 4, 4, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                    End Using

                    Dim ico1 As Icon
                    ico1 = ControlCapture.agb(bmp, 2, 56, False)
                    Dim c1 As New Cursor(ico1.Handle)
                    Cursor.Current = c1

                    bmp.Dispose()
                    ControlCapture.DestroyIcon(ico1.Handle)
                End If
            End If
        End With
    End Sub
    Private Sub GoodsPanel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        Me.hoveredGoodIndex = n6
        Me.DrawGoods()
    End Sub
    Private Sub GoodsPanel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        Me.hoveredGoodIndex = -1
        Me.DrawGoods()
    End Sub
    ''' <summary>
    ''' Places a crew in the target slot from a roster drag ("航海士:") or a slot drag ("移動:"). A slot
    ''' already holding that id takes the target's previous occupant or becomes empty, so the id
    ''' ends up in one slot: slots [5, 8, 0] with 8 dropped on slot 0 become [8, 5, 0].
    ''' </summary>
    Private Sub CrewSlot_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)

        If e.Data.GetDataPresent(GetType(String)) Then
            Dim data As String = CType(e.Data.GetData(GetType(String)), String)

            If data.StartsWith("航海士:") = True Or data.StartsWith("移動:") = True Then
                Dim spl1() As String = data.Split(":")
                Dim n7 As Integer
                If IsNumeric(spl1(1)) = True Then
                    n7 = CInt(spl1(1))
                    Dim cnt As Integer
                    ' Scans all six entries, including locked ones, so a duplicate anywhere is
                    ' removed.
                    For cnt = 0 To Me.slotCrewIds.Length - 1
                        If Me.slotCrewIds(cnt) = n7 Then
                            If cnt <> n6 Then
                                If Me.slotCrewIds(n6) > 0 Then
                                    Me.slotCrewIds(cnt) = Me.slotCrewIds(n6)
                                Else
                                    Me.slotCrewIds(cnt) = 0
                                End If
                            End If
                        End If
                    Next
                    Me.slotCrewIds(n6) = n7
                End If

                ' Roster, slots and the status of the current mode are refreshed because the
                ' lineup changed.
                Me.LoadCrewList()
                Me.DrawCrewSlots()
                If Me.currentMode = "交易" Then
                    Me.UpdateTradeStatus()

                ElseIf Me.currentMode = "投資" Then
                    Me.UpdateInvestStatus()

                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Accepts Move for either crew payload when the part after the colon is numeric.
    ''' </summary>
    Private Sub CrewSlot_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)

        If e.Data.GetDataPresent(GetType(String)) Then
            Dim data As String = CType(e.Data.GetData(GetType(String)), String)
            Dim spl6() As String
            If data.StartsWith("航海士:") = True Then
                spl6 = data.Split(":")
                If IsNumeric(spl6(1)) = True Then
                    e.Effect = DragDropEffects.Move

                Else
                    e.Effect = DragDropEffects.None

                End If
            ElseIf data.StartsWith("移動:") = True Then
                spl6 = data.Split(":")
                If IsNumeric(spl6(1)) = True Then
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
    ''' Builds the drag cursor from the dragged crew's card, using agb modes 0, 1 and 2 as in
    ''' GoodsPanel_GiveFeedback, then destroys the icon handle.
    ''' </summary>
    Private Sub CrewSlot_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs)
        Dim c1 As Cursor
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        e.UseDefaultCursors = False

        Dim ico1 As Icon
        Dim bmp As Bitmap
        If e.Effect = DragDropEffects.Copy Then
            bmp = Screens.Ships.RenderCrewCard(Me.draggedCrewId)
            ico1 = ControlCapture.agb(bmp, 0, 56, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            bmp = Screens.Ships.RenderCrewCard(Me.draggedCrewId)
            ico1 = ControlCapture.agb(bmp, 1, 56, False)
        ElseIf e.Effect = DragDropEffects.None Then
            bmp = Screens.Ships.RenderCrewCard(Me.draggedCrewId)
            ico1 = ControlCapture.agb(bmp, 2, 56, False)
        Else
            bmp = Screens.Ships.RenderCrewCard(Me.draggedCrewId)
            ico1 = ControlCapture.agb(bmp, 2, 56, False)
        End If
        c1 = New Cursor(ico1.Handle)
        Cursor.Current = c1

        ControlCapture.DestroyIcon(ico1.Handle)
    End Sub
    ''' <summary>
    ''' Left-dragging an occupied slot starts a "移動:" drag with the slot's crew id, which
    ''' CrewSlot_DragDrop treats as a move or swap.
    ''' </summary>
    Private Sub CrewSlot_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        If Me.slotCrewIds(n6) > 0 Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Me.draggedCrewId = Me.slotCrewIds(n6)

                Dim c1 As Cursor
                Dim dde As DragDropEffects = Me.crewSlots(n6).DoDragDrop("移動:" & Me.draggedCrewId, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
                Dim ico1 As Icon
                Dim bmp As Bitmap = Screens.Ships.RenderCrewCard(Me.draggedCrewId)
                ico1 = ControlCapture.agb(bmp, 2, 56, False)
                c1 = New Cursor(ico1.Handle)
                Cursor.Current = c1

                ControlCapture.DestroyIcon(ico1.Handle)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Right-click empties an occupied slot and refreshes the roster, slots and status.
    ''' </summary>
    Private Sub CrewSlot_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        If Me.slotCrewIds(n6) > 0 Then
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Me.slotCrewIds(n6) = 0
                Me.LoadCrewList()
                Me.DrawCrewSlots()
                If Me.currentMode = "交易" Then
                    Me.UpdateTradeStatus()

                ElseIf Me.currentMode = "投資" Then
                    Me.UpdateInvestStatus()

                End If
                Me.infoPanel.Visible = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows the info card for the slot's crew id, which is 0 for an empty slot.
    ''' </summary>
    Private Sub CrewSlot_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim n6 As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        Screens.DrawShipCard(Me.Disp, Me.infoPanel, Me.slotCrewIds(n6))
    End Sub
    Private Sub CrewSlot_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.infoPanel.Visible = False
    End Sub
    ''' <summary>
    ''' Spreads an offer's free stock across ships in list order and stops when stock reaches 0.
    ''' Empty ships and marked ships without a plan take up to Weight; a ship already planning this
    ''' good takes up to Weight - Rarity - plan; a ship holding this good, kept and unplanned, takes
    ''' up to Weight - Rarity.
    ''' </summary>
    Private Sub BulkButton_Click(e As String)
        Dim n6 As Integer = CType(e, Integer)
        Dim sh9 As TimedState
        sh9 = CType(Me.goodsOffers("ID" & n6), TimedState)

        Dim num1 As Integer = sh9.Secondary
        If num1 > 0 Then
            Dim num2 As Integer = 0
            ' num2 follows the For Each order, so shipList must enumerate in "ID0", "ID1"… order
            ' for the plan keys to line up.
            For Each su As ItemRecord2 In Me.shipList
                Dim l3 As StatBlock3 = Me.cargoPlans("ID" & num2)
                With l3
                    ' Conditions are tried in order and the first match wins; a ship matching none
                    ' is skipped.
                    If su.Tag = "" AndAlso .FirstValue = 0 Then
                        Dim n8 As Integer = sh9.Secondary
                        If n8 > su.Weight Then
                            n8 = su.Weight
                        End If
                        .FirstValue = sh9.Primary
                        .SecondValue = n8
                        ' ForceSecondary receives the amount taken, and the stock check after the
                        ' ship reads Secondary to decide when to stop.
                        sh9.ForceSecondary(n8)

                    ElseIf .ThirdValue = 1 AndAlso .FirstValue = 0 Then
                        Dim n8 As Integer = sh9.Secondary
                        If n8 > su.Weight Then
                            n8 = su.Weight
                        End If
                        .FirstValue = sh9.Primary
                        .SecondValue = n8
                        sh9.ForceSecondary(n8)

                    ElseIf .FirstValue = sh9.Primary AndAlso su.Weight - su.Rarity - .SecondValue > 0 Then
                        Dim n8 As Integer = sh9.Secondary
                        If n8 > su.Weight - su.Rarity - .SecondValue Then
                            n8 = su.Weight - su.Rarity - .SecondValue
                        End If
                        .SecondValue += n8
                        sh9.ForceSecondary(n8)

                    ElseIf sh9.Primary = su.Slots AndAlso .FirstValue = 0 AndAlso su.Weight - su.Rarity > 0 AndAlso .ThirdValue = 0 Then
                        Dim n8 As Integer = sh9.Secondary
                        If n8 > su.Weight - su.Rarity Then
                            n8 = su.Weight - su.Rarity
                        End If
                        .SecondValue = n8
                        .FirstValue = sh9.Primary
                        sh9.ForceSecondary(n8)

                    End If

                End With

                num2 += 1
                If sh9.Secondary = 0 Then
                    Exit For
                End If
            Next

            Me.DrawShips()
            Me.DrawGoods()
            Me.UpdateTradeStatus()
        End If
    End Sub

    ''' <summary>
    ''' Routes menu labels. Mode tabs store the label in currentMode and rebuild that screen; "確定"
    ''' runs the mode's action when canConfirm is True and otherwise shows errorMessage; "すべて売却"
    ''' marks every loaded ship for sale; "取消" clears the plans and reloads offers and ships.
    ''' </summary>
    Private Sub MenuButton_Click(e As String)
        If Me.Disp.Visible = False Or Me.Disp.Enabled = False Then
            Exit Sub
        End If
        ' Set before every action so the next roster reload uses the default order.
        Me.resetSort = True
        Select Case e
            Case "港に戻る"
                Me.Disp.Enabled = False
                RaiseEvent ScreenClosed()
            Case "確定"
                If Me.currentMode = "交易" Then
                    If Me.canConfirm = True Then
                        Me.ExecuteTrade()
                    Else
                        Me.ShowConfirm(Me.errorMessage, False)
                    End If

                ElseIf Me.currentMode = "装備売却" Then
                    If Me.canConfirm = True Then
                        Me.SellEquipment()
                    Else
                        Me.ShowConfirm(Me.errorMessage, False)
                    End If

                ElseIf Me.currentMode = "投資" Then
                    ' Investing also requires the village level to be below the Y of
                    ' GetGridPosition(2); otherwise an empty message is shown and nothing is
                    ' spent.
                    If Me.canConfirm = True Then
                        Dim syou3 As GridPosition = Screens.ShipItems.GetGridPosition(2)
                        If Screens.Islands.GetVillageLevel(Screens.Game.ShipCount) < syou3.Y Then
                            Me.ExecuteInvestment()
                        Else
                            Me.ShowConfirm("", False)
                        End If

                    Else
                        Me.ShowConfirm(Me.errorMessage, False)

                    End If
                End If
            Case "交易"
                Me.currentMode = e
                Me.ShowTradeScreen()
            Case "投資"
                Me.currentMode = e
                Me.ShowInvestScreen()
            Case "装備売却"
                Me.currentMode = e
                Me.ShowEquipmentSaleScreen()
            ' n6 counts in the For Each order to find each ship's plan key, so shipList order must
            ' match its keys.
            Case "すべて売却"
                Dim n6 As Integer = 0
                For Each ju1 As ItemRecord2 In Me.shipList
                    With ju1
                        If .Tag <> "" Then
                            Dim l3 As StatBlock3 = Me.cargoPlans("ID" & CStr(n6))
                            l3.ThirdValue = 1
                        End If
                    End With
                    n6 += 1
                Next
                Me.DrawShips()
                Me.UpdateTradeStatus()
            ' Clearing plans alone would leave stock reduced, so offers are fetched again to
            ' restore it.
            Case "取消"
                For Each l3 As StatBlock3 In Me.cargoPlans
                    With l3
                        .FirstValue = 0
                        .SecondValue = 0
                        .ThirdValue = 0
                    End With
                Next
                Me.goodsOffers = Screens.Islands.GetVillageOffers(Screens.Game.ShipCount)
                Me.DrawGoods()
                Me.shipList = Screens.TradeGoods.GetShipSummaryList()
                Me.DrawShips()
                Me.UpdateTradeStatus()
        End Select
    End Sub
    ''' <summary>
    ''' Starts a "航海士:" drag for the targeted roster row; the id is stored first so GiveFeedback and
    ''' the slot handlers can use it during the blocking DoDragDrop.
    ''' </summary>
    Private Sub cList_RowTargeted(e As Integer, pb1 As PictureBox) Handles cList.RowTargeted
        Me.draggedCrewId = CType(Me.cList.GetCellValueByHeader(e, "ID"), Integer)
        Dim c1 As Cursor
        Dim dde As DragDropEffects = pb1.DoDragDrop("航海士:" & Me.draggedCrewId, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)

        Dim ico1 As Icon
        Dim so1 As MixedRecord = Screens.ShipItems.GetCrewInfo(Me.draggedCrewId)
        Dim bmp As Bitmap = Screens.Ships.RenderCrewCard(Me.draggedCrewId)

        ico1 = ControlCapture.agb(bmp, 2, 56, False)
        c1 = New Cursor(ico1.Handle)
        Cursor.Current = c1

        ControlCapture.DestroyIcon(ico1.Handle)

    End Sub
    ''' <summary>
    ''' Same cursor building as CrewSlot_GiveFeedback, for drags that start in the roster grid.
    ''' </summary>
    Private Sub cList_FeedbackRequested(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles cList.FeedbackRequested
        e.UseDefaultCursors = False

        Dim c1 As Cursor
        Dim ico1 As Icon
        Dim bmp As Bitmap
        If e.Effect = DragDropEffects.Copy Then
            bmp = Screens.Ships.RenderCrewCard(Me.draggedCrewId)
            ico1 = ControlCapture.agb(bmp, 0, 56, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            bmp = Screens.Ships.RenderCrewCard(Me.draggedCrewId)
            ico1 = ControlCapture.agb(bmp, 1, 56, False)
        ElseIf e.Effect = DragDropEffects.None Then
            bmp = Screens.Ships.RenderCrewCard(Me.draggedCrewId)
            ico1 = ControlCapture.agb(bmp, 2, 56, False)
        Else
            bmp = Screens.Ships.RenderCrewCard(Me.draggedCrewId)
            ico1 = ControlCapture.agb(bmp, 2, 56, False)
        End If
        c1 = New Cursor(ico1.Handle)
        Cursor.Current = c1

        ControlCapture.DestroyIcon(ico1.Handle)
    End Sub
    ''' <summary>
    ''' Puts the selected crew into the first empty unlocked slot and refreshes; with no free slot
    ''' nothing changes.
    ''' </summary>
    Private Sub cList_RowSelected(e As Integer, se As Integer) Handles cList.RowSelected
        Dim n6 As Integer = CType(Me.cList.GetCellValueByHeader(e, "ID"), Integer)

        For cnt = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.手番分割数) - 1
            If Me.slotCrewIds(cnt) = 0 Then
                Me.slotCrewIds(cnt) = n6
                Me.LoadCrewList()
                Me.DrawCrewSlots()
                If Me.currentMode = "交易" Then
                    Me.UpdateTradeStatus()

                ElseIf Me.currentMode = "投資" Then
                    Me.UpdateInvestStatus()

                End If
                Exit For
            End If
        Next

    End Sub
    Private Sub cList_SelectionCleared() Handles cList.SelectionCleared
        Me.infoPanel.Visible = False
    End Sub
    Private Sub cList_CellHovered(e As Integer, se As Integer) Handles cList.CellHovered
        Dim n6 As Integer = CType(Me.cList.GetCellValueByHeader(e, "ID"), Integer)
        Screens.DrawShipCard(Me.Disp, Me.infoPanel, n6)
    End Sub
    ''' <summary>
    ''' Ends whichever modal wait loop is running.
    ''' </summary>
    Private Sub cMSG_Closed() Handles cMSG.Closed
        Me.waitingDialog = False
    End Sub
    ''' <summary>
    ''' Clicks on column 4 move one unit from sale back to stock and clicks on column 5 move one
    ''' unit from stock to sale. Writes use indexes 6 for "売却数" and 3 for "所持数": stock 3 and sale 0
    ''' with a column 5 click become 2 and 1, and the total is repainted.
    ''' </summary>
    Private Sub cItemList_RowSelected(e As Integer, se As Integer) Handles cItemList.RowSelected
        If se = 4 OrElse se = 5 Then
            Dim [str1] As String = Me.cItemList.GetCellValueByHeader(e, "売却数")
            Dim [str6] As String = Me.cItemList.GetCellValueByHeader(e, "所持数")
            If IsNumeric([str1]) = True AndAlso IsNumeric([str6]) = True Then
                If se = 4 Then
                    If CInt([str1]) > 0 Then
                        Me.cItemList.SetCellValue(e, 6, CStr(CInt([str1]) - 1))
                        Me.cItemList.SetCellValue(e, 3, CStr(CInt([str6]) + 1))
                    End If
                Else
                    If CInt([str6]) > 0 Then
                        Me.cItemList.SetCellValue(e, 3, CStr(CInt([str6]) - 1))
                        Me.cItemList.SetCellValue(e, 6, CStr(CInt([str1]) + 1))
                    End If
                End If
                Me.UpdateSaleTotal()
            End If
        End If
    End Sub
End Class
