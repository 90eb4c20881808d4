''' <summary>
''' Draws a shipyard screen as a picture box laid over the caller's form, with mode buttons, a grid
''' list, a price strip, 18 ship cells and a hover detail panel, and carries out repairs, builds,
''' purchases, sales, trade-ins and fleet reordering through Screens.TradeGoods and Screens.Game. A
''' mode button stores its label in sMode and calls that mode's reset or list builder, which reloads
''' iCol or the grid and redraws; each of these ends in cnSellResult, which recomputes the price
''' strip and sets bShipSold and cResult. The "確定" button reads those two fields to either perform
''' the transaction for sMode or show the reason it cannot. Mouse and drag events on the ship cells
''' dispatch on sMode to toggle selections in shipPicsCell, reorder rows in iCol, or open the
''' ShipyardScreen2 equipment screen. Dialogs block by polling dYesOrNo, which the overlay's Closed
''' event clears, and BeforeDialog and AfterDialog are raised around each one.
''' </summary>
Public Class ShipyardScreen
    ''' <summary>造船所の画面を表示するベースPictureBox</summary>
    Private WithEvents Disp As PictureBox
    ''' <summary>各種一覧を表示するリスト</summary>
    Private WithEvents cList As GraphicalGridControl
    ''' <summary>金額などを表示するPictureBox</summary>
    Private picPrice As PictureBox
    ''' <summary>船にカーソルを当てた時に船の詳細を表示するPictureBox</summary>
    Private shipSelectPic As PictureBox
    ''' <summary>ボタンを表示するPictureBoxの配列</summary>
    Private butPic(10) As MenuButton
    ''' <summary>各船のPictureBoxの配列</summary>
    Private shipPics(17) As PictureBox
    ''' <summary>各船のセルが選択されているか格納している配列</summary>
    Private shipPicsCell(17) As Boolean
    ''' <summary>全ての船の情報が格納されているコレクション</summary>
    Private iCol As Collection
    ''' <summary>現在の処理中のコマンド名を格納している</summary>
    Private sMode As String
    ''' <summary>ダイアログの表示用変数</summary>
    Private WithEvents cMSG As ControlCapture.DialogOverlay
    ''' <summary>ダイアログが表示中か表すフラグ</summary>
    Private dYesOrNo As Boolean = False
    ''' <summary>確定できる状態か表すフラグ</summary>
    Private bShipSold As Boolean = False
    ''' <summary>確定できない時に表示する理由</summary>
    Private cResult As String = ""
    Private ShipID As Integer = 0
    ''' <summary>ドラッグ中の船の画像名</summary>
    Private MV_Name As String = ""
    ''' <summary>装備画面</summary>
    Private WithEvents cShipEquipment As ShipyardScreen2

    ''' <summary>
    ''' Disp is disabled just before this is raised, so cnButtonClick ignores every later click
    ''' until something enables Disp again, such as OpenRepair or the return from the equipment
    ''' screen.
    ''' </summary>
    Public Event ReturnToPort As ReturnToPortHandler
    ''' <summary>
    ''' Raised at the start of each cnShowResult dialog and when the equipment screen raises
    ''' ConfirmRequested; AfterDialog is its pair for the end of a dialog.
    ''' </summary>
    Public Event BeforeDialog As BeforeDialogHandler
    Public Event AfterDialog As AfterDialogHandler

    ''' <summary>船にカーソルを当てると表示される船詳細表示</summary>
    Private Sub cnShipDetailPic(iID As Integer)
        ' The panel is hidden first, so a negative id (sent when the mouse leaves a cell) just
        ' clears it, and a cell with no matching row or ship leaves no stale panel behind.
        shipSelectPic.Visible = False
        If iID < 0 Then
            Exit Sub
        End If

        Dim Pct As Bitmap
        Dim stat As Integer

        Dim shipEquipped As Integer = 0
        Dim itmEquipped As Integer = 0
        ' The column layout differs by mode. For the repair rows this method matches column 10
        ' against the cell and reads the ship from column 11 and the slot count from column 12.
        ' For the other listed modes it matches column 12 and reads columns 14 and 10. The loop
        ' has no early exit, so the last matching row wins.
        Select Case sMode
            Case "装備", "隊列変更", "船下取り"
                For Each r As CaptainRecord In iCol
                    If CInt(r.Value(12)) = iID Then
                        shipEquipped = CInt(r.Value(14))
                        itmEquipped = CInt(r.Value(10))
                    End If

                Next
            Case "修理"
                For Each r As CaptainRecord In iCol
                    If CInt(r.Value(10)) = iID Then
                        shipEquipped = CInt(r.Value(11))
                        itmEquipped = CInt(r.Value(12))
                    End If
                Next
        End Select

        ' A result of zero means no row matched, or the row's ship value was 0. In that case the
        ' panel stays hidden.
        If shipEquipped > 0 Then
            Pct = ControlCapture.CaptureToBitmap(Disp)

            '選択セルにより表示位置を変える
            If iID < 6 Then
                ' The panel goes beside the hovered cell. For fleet cells 0–5 it is one column to
                ' the right of the cell, so cell 2 gives 2*140+20+140 = 440. For moored cells it
                ' goes at the matching column from the left edge, so cell 9 gives ((9-6) mod
                ' 4)*140+20 = 440.
                stat = (iID Mod 3) * 140 + 20 + 140
            Else
                stat = ((iID - 6) Mod 4) * 140 + 20
            End If
            Dim statY As Integer = 110
            shipSelectPic.Location = New Point(stat, statY)
            '船の基本情報を記入
            Dim slFont As New Font("MS UI Gothic", 12)

            Using g As Graphics = Graphics.FromImage(shipSelectPic.Image)
                ' The part of the screenshot under the panel's new position is copied into the
                ' panel and then darkened, so the panel looks like a translucent layer over the
                ' screen. This also paints over everything the previous hover drew.
                g.DrawImage(Pct, 0, 0, New Rectangle(stat, statY, shipSelectPic.Width, shipSelectPic.Height), GraphicsUnit.Pixel)
                Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(shipSelectPic.Width, shipSelectPic.Height), Color.Black, 30)
                ' Equipment slots are laid out two per row: the x offset comes from i mod 2 (242
                ' px apart) and the y offset from i \ 2 (60 px apart), so slot index 3 sits at
                ' (242, 62). GetEquipmentId takes the 1-based slot number, and a value of 0 or
                ' less leaves only the empty frame.
                For i = 0 To itmEquipped - 1
                    Dim ieq As Integer = Screens.TradeGoods.GetEquipmentId(shipEquipped, i + 1)

                    g.DrawImage(Screens.Images.GetImage("枠船アイテム"), (i Mod 2) * 242, 2 + (i \ 2) * 60, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    If ieq > 0 Then
                        g.DrawImage(Screens.Images.GetImage(Screens.TradeGoods.GetEquipmentImageName(ieq)), (i Mod 2) * 242 + 3, (i \ 2) * 60 + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        Helpers.DrawAlignedText(g, Screens.TradeGoods.GetEquipmentName(ieq), slFont, New Rectangle(60 + (i Mod 2) * 240, 3 + (i \ 2) * 60, 180, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Helpers.DrawAlignedText(g, Screens.TradeGoods.GetEquipmentOption(ieq, True), slFont, New Rectangle(60 + (i Mod 2) * 240, 3 + (i \ 2) * 60 + 20, 180, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End If
                Next
                Dim specID As Integer = 0
                Dim specCnt As Integer = 0
                ' The specialty frame is always drawn at y 302. Its contents are drawn only when
                ' GetSpecialtyCargo returns True and fills specID and specCnt, and the specialty
                ' name doubles as the image key.
                g.DrawImage(Screens.Images.GetImage("枠特産品"), 0, 0 + 302, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                If Screens.TradeGoods.GetSpecialtyCargo(shipEquipped, specID, specCnt) Then
                    Dim spID As String = Screens.Islands.GetSpecialtyName(specID)
                    g.DrawImage(Screens.Images.GetImage(spID), 4, 0 + 304, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                    Helpers.DrawAlignedText(g, spID, slFont, New RectangleF(0 + 60, 303, 180, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Helpers.DrawAlignedText(g, specCnt & "個", slFont, New RectangleF(0 + 60, 323, 180, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                End If
            End Using
            ' The screenshot and font are created on every hover, so they are disposed here. The
            ' panel's own bitmap is kept and redrawn in full on the next hover.
            Pct.Dispose()
            slFont.Dispose()

            With shipSelectPic
                ' Drawing into the Image does not repaint the control, so Refresh is needed before
                ' the panel is raised above the ship cells and shown.
                .Refresh()
                .BringToFront()
                .Visible = True
            End With

        End If

    End Sub

    ''' <summary>処理を行う時の金額と不足を表示する</summary>
    Private Sub cnSellResult()
        ' Every call starts by clearing bShipSold and cResult, so "確定" always acts on the state
        ' found by the latest call. Each mode branch sets bShipSold to True only when all of its
        ' checks pass, and otherwise leaves a reason in cResult.
        Dim Fnt As New Font("MS UI Gothic", 12)
        bShipSold = False
        cResult = ""

        '金額表示エリアの背景を作る
        Using g As Graphics = Graphics.FromImage(picPrice.Image)
            ' The strip's background is cut from the shipyard image at the strip's own location
            ' and size, so it matches the screen behind it before the dark fill and gold border
            ' are added.
            g.DrawImage(Screens.Images.GetImage("造船所"), 0, 0, New Rectangle(picPrice.Left, picPrice.Top, picPrice.Width, picPrice.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(picPrice.Width, picPrice.Height), Color.Black, 30)
            Helpers.DrawBorder(g, picPrice.Width, picPrice.Height, 1, Color.Gold)
            Select Case sMode
                Case "装備売却"
                    Dim sumPrice As Integer = 0
                    Dim shipEquipmnet As Integer = 0
                    Dim itemCount As Integer = 0
                    ' The list builders leave cList hidden when the list has no rows, so a hidden
                    ' list here means there is nothing to sell.
                    If cList.Visible Then
                        For i = 0 To cList.LastRow
                            ' Rows whose sell count is not numeric are skipped. The total is the
                            ' sum of price × count per row, so rows 100×3 and 50×2 give 400. The
                            ' sale can be confirmed only when that total is above zero.
                            If IsNumeric(cList.GetCellValueByHeader(i, "売却数")) Then
                                shipEquipmnet = CInt(cList.GetCellValueByHeader(i, "売値"))
                                itemCount = CInt(cList.GetCellValueByHeader(i, "売却数"))
                                sumPrice += shipEquipmnet * itemCount
                            End If
                        Next
                        If sumPrice > 0 Then
                            bShipSold = True
                        End If
                        Helpers.DrawAlignedText(g, "売却額 = " & sumPrice, Fnt, New RectangleF(2, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Else
                        Helpers.DrawAlignedText(g, "売却できる船装備がありません", Fnt, New RectangleF(2, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        cResult = "売却できる船装備がありません"
                    End If
                ' The supplies used are the sum of 資材売却数 × 売却数 over the rows with a positive
                ' count. The sale needs a positive sum that does not exceed Screens.Game.Supplies,
                ' and the gold shown is five times the sum, so 12 gives 60. When the list is
                ' hidden nothing is drawn, bShipSold stays False and cResult stays empty, so "確定"
                ' does nothing.
                Case "資材売却"
                    Dim itemPrice As Integer = 0
                    If cList.Visible Then
                        For i = 0 To cList.LastRow
                            Dim iItem As String = cList.GetCellValueByHeader(i, "売却数")
                            If IsNumeric(iItem) AndAlso CInt(iItem) > 0 Then
                                itemPrice += CInt(cList.GetCellValueByHeader(i, "資材売却数")) * CInt(iItem)
                            End If
                        Next
                        Helpers.DrawAlignedText(g, "売却資材数 = ", Fnt, New RectangleF(2, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        If itemPrice > 0 AndAlso Screens.Game.Supplies >= itemPrice Then
                            bShipSold = True
                            Helpers.DrawAlignedText(g, itemPrice, Fnt, New RectangleF(102, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Else
                            Helpers.DrawAlignedText(g, itemPrice, Fnt, New RectangleF(102, 2, 240, picPrice.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                            If itemPrice = 0 Then
                                cResult = "資材を売却してください"
                            Else
                                cResult = "売却する資材が足りません"
                            End If
                        End If
                        Helpers.DrawAlignedText(g, "売却額 = " & itemPrice * 5, Fnt, New RectangleF(182, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End If
                Case "新規造船"
                    ' A build first needs a dock whose DockIsland() equals Screens.Game.ShipCount.
                    ' If that holds, it also needs at least one free mooring and no ship already
                    ' under construction. Each failed condition clears bCheck and appends a line
                    ' to cResult, so several reasons can pile up.
                    Dim bCheck As Boolean = True
                    If Screens.TradeGoods.HasDock() = False Then
                        bCheck = False
                        cResult = Helpers.AppendLine(cResult, "")
                    ElseIf Screens.TradeGoods.DockIsland() <> Screens.Game.ShipCount Then
                        bCheck = False
                        cResult = Helpers.AppendLine(cResult, "")
                    Else
                        '今係留できる空きがあるか
                        If Screens.TradeGoods.MaxMooring() - Screens.TradeGoods.MooredCount() < 1 Then
                            cResult = Helpers.AppendLine(cResult, "")
                            bCheck = False
                        End If
                        '造船中の船があるか
                        If Screens.TradeGoods.IsShipUnderConstruction() Then
                            cResult = Helpers.AppendLine(cResult, "")
                            bCheck = False
                        End If
                    End If


                    ' A checked row is needed before any cost is shown. Without one, only the
                    ' mooring count (when a dock exists) is drawn, and bShipSold stays False.
                    If cList.Visible AndAlso cList.IsRowChecked(cList.CheckedRow) Then
                        Dim gSHIP_TYPE As Integer = CInt(cList.GetCellValueByHeader(cList.CheckedRow, "ID"))
                        Dim gSHIP_STOCK As ShipDefinition = Screens.ShipItems.GetShipDefinition(gSHIP_TYPE)
                        ' The gold cost comes from GetShipPrice and the supplies cost from the
                        ' definition's Speed field. The "確定" handler charges these same two
                        ' values, and each one is drawn in red when it is more than the player
                        ' holds.
                        Dim gSHIP_GOLD As Integer = Screens.TradeGoods.GetShipPrice(gSHIP_TYPE)

                        If Screens.Game.Gold < gSHIP_GOLD Then
                            bCheck = False
                            cResult = Helpers.AppendLine(cResult, "")
                        End If
                        If Screens.Game.Supplies < gSHIP_STOCK.Speed Then
                            bCheck = False
                            cResult = Helpers.AppendLine(cResult, "")
                        End If
                        If bCheck = True Then
                            bShipSold = True
                        End If

                        Helpers.DrawAlignedText(g, "係留数 = " & Screens.TradeGoods.MooredCount() & " / " & Screens.TradeGoods.MaxMooring(), Fnt, New RectangleF(2, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Helpers.DrawAlignedText(g, "金貨 = ", Fnt, New RectangleF(130, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        If gSHIP_GOLD <= Screens.Game.Gold Then
                            Helpers.DrawAlignedText(g, gSHIP_GOLD, Fnt, New RectangleF(180, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Else
                            Helpers.DrawAlignedText(g, gSHIP_GOLD, Fnt, New RectangleF(180, 2, 240, picPrice.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                        End If
                        Helpers.DrawAlignedText(g, "資材 = ", Fnt, New RectangleF(250, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        If gSHIP_STOCK.Speed <= Screens.Game.Supplies Then
                            Helpers.DrawAlignedText(g, gSHIP_STOCK.Speed, Fnt, New RectangleF(300, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Else
                            Helpers.DrawAlignedText(g, gSHIP_STOCK.Speed, Fnt, New RectangleF(300, 2, 240, picPrice.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                        End If

                    Else
                        If Screens.TradeGoods.HasDock() = False Then
                            Helpers.DrawAlignedText(g, "", Fnt, New RectangleF(2, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Else
                            Helpers.DrawAlignedText(g, "係留数 = " & Screens.TradeGoods.MooredCount() & " / " & Screens.TradeGoods.MaxMooring(), Fnt, New RectangleF(2, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        End If
                    End If
                Case "中古船"
                    ' A hidden list means there are no used ships, and a visible list with no
                    ' checked row asks for a choice. Both cases leave a message in cResult for
                    ' "確定" to show.
                    If cList.Visible Then
                        If cList.IsRowChecked(cList.CheckedRow) Then
                            Dim gSHIP_GOLD As Integer = CInt(cList.GetCellValueByHeader(cList.CheckedRow, "金貨"))
                            Helpers.DrawAlignedText(g, "購入費 = ", Fnt, New RectangleF(2, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            If gSHIP_GOLD <= Screens.Game.Gold Then
                                Helpers.DrawAlignedText(g, gSHIP_GOLD, Fnt, New RectangleF(70, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                ' With enough gold, the purchase needs room for the ship. At a
                                ' dock on this island, room means either a FleetSize upgrade level
                                ' above the fleet count or a free mooring. Elsewhere only fleet
                                ' room counts. For example, level 4 with 4 ships at a dock holding
                                ' 3 of 5 moorings is allowed through the mooring.
                                If Screens.TradeGoods.HasDock() = True AndAlso Screens.TradeGoods.DockIsland() = Screens.Game.ShipCount Then
                                    If Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.FleetSize) > Screens.TradeGoods.GetFleetCount() Then
                                        bShipSold = True
                                    ElseIf Screens.TradeGoods.MooredCount() < Screens.TradeGoods.MaxMooring() Then
                                        bShipSold = True
                                    Else
                                        cResult = "船団に空きがありません"
                                    End If
                                Else
                                    If Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.FleetSize) > Screens.TradeGoods.GetFleetCount() Then
                                        bShipSold = True
                                    Else
                                        cResult = "船団に空きがありません"
                                    End If
                                End If
                            Else
                                Helpers.DrawAlignedText(g, gSHIP_GOLD, Fnt, New RectangleF(70, 2, 240, picPrice.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                                cResult = "金貨が足りません"
                            End If
                        Else
                            Helpers.DrawAlignedText(g, "購入する中古船を選択してください", Fnt, New RectangleF(2, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            cResult = "購入する中古船を選択してください"
                        End If

                    Else
                        Helpers.DrawAlignedText(g, "中古船はありません", Fnt, New RectangleF(2, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        cResult = "中古船はありません"
                    End If

                Case "修理"
                    Dim itemPrice As Integer = 0
                    ' Sums the missing durability (column 9 minus column 8) over cells that are
                    ' both selected and visible. Selected moored ships whose cells are hidden,
                    ' because the dock is not on this island, are therefore not charged. Each cell
                    ' takes only its first matching row.
                    For i As Integer = 0 To shipPics.Count - 1
                        '表示されていて、かつ、その船が選択されていたら
                        If shipPics(i).Visible AndAlso shipPicsCell(i) Then
                            For Each row As CaptainRecord In iCol
                                If CInt(row.Value(10)) = i Then
                                    '耐久値が最大なら
                                    If row.Value(8) = row.Value(9) Then
                                        Exit For
                                    End If
                                    itemPrice += CInt(row.Value(9)) - CInt(row.Value(8))
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    Dim iItemPrice As Integer = 0
                    Dim iItemRepair As Integer = itemPrice
                    ' The supplies needed equal the missing total. Gold is 10 times that total
                    ' when the dock check fails and 0 otherwise. For example, ships missing 15 and
                    ' 5 need 20 supplies, plus 200 gold away from the player's own dock.
                    If Screens.TradeGoods.HasDock() = False OrElse Screens.TradeGoods.DockIsland() <> Screens.Game.ShipCount Then
                        iItemPrice = itemPrice * 10
                    End If
                    Helpers.DrawAlignedText(g, "修理金貨 = ", Fnt, New RectangleF(2, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    If iItemPrice <= Screens.Game.Gold Then
                        Helpers.DrawAlignedText(g, iItemPrice, Fnt, New RectangleF(80, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Else
                        Helpers.DrawAlignedText(g, iItemPrice, Fnt, New RectangleF(80, 2, 240, picPrice.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                    End If
                    Helpers.DrawAlignedText(g, "必要資材 = ", Fnt, New RectangleF(150, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    If iItemRepair <= Screens.Game.Supplies Then
                        Helpers.DrawAlignedText(g, iItemRepair, Fnt, New RectangleF(230, 2, 240, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Else
                        Helpers.DrawAlignedText(g, iItemRepair, Fnt, New RectangleF(230, 2, 240, picPrice.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                    End If

                    ' Confirming needs affordable gold, a repair amount above zero and enough
                    ' supplies. Otherwise a line is appended to cResult for each condition that
                    ' fails.
                    If iItemPrice <= Screens.Game.Gold AndAlso iItemRepair > 0 AndAlso iItemRepair <= Screens.Game.Supplies Then
                        bShipSold = True
                    Else


                        If iItemPrice > Screens.Game.Gold Then
                            cResult = Helpers.AppendLine(cResult, "")
                        End If
                        If iItemRepair = 0 Then
                            cResult = Helpers.AppendLine(cResult, "")
                        End If
                        If iItemRepair > Screens.Game.Supplies Then
                            cResult = Helpers.AppendLine(cResult, "")
                        End If
                    End If

                Case "船下取り"
                    ' Each row whose column 11 equals a selected cell adds the trade-in price of
                    ' the ship in column 14. The total must be positive for "確定" to act, and
                    ' otherwise a hint is drawn instead of the amount.
                    Dim SumPrice As Integer = 0
                    For i = 0 To 17
                        If shipPicsCell(i) Then
                            For Each row As CaptainRecord In iCol
                                If CInt(row.Value(11)) = i Then
                                    SumPrice += Screens.TradeGoods.GetTradeInPrice(CInt(row.Value(14)))
                                End If
                            Next
                        End If
                    Next
                    If SumPrice > 0 Then
                        bShipSold = True
                        Helpers.DrawAlignedText(g, "下取り合計金額 = " & SumPrice, Fnt, New RectangleF(2, 2, 540, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Else
                        cResult = "下取りする船を選択していません"
                        Helpers.DrawAlignedText(g, "下取りする船の装備は売却しません。積荷は破棄します", Fnt, New RectangleF(2, 2, 540, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End If
                Case "隊列変更"
                    ' Reordering is confirmable by default. The one exception is when a ship is
                    ' under construction, the dock check holds, and the number of rows with column
                    ' 14 above 5 equals MaxMooring().
                    bShipSold = True
                    If Screens.TradeGoods.IsShipUnderConstruction() AndAlso Screens.Game.ShipCount = Screens.TradeGoods.DockIsland() Then
                        Dim ARow As Integer = 0
                        For Each Arr As CaptainRecord In iCol
                            If CInt(Arr.Value(14)) > 5 Then
                                ARow += 1
                            End If
                        Next
                        If Screens.TradeGoods.MaxMooring() = ARow Then
                            bShipSold = False
                            cResult = "このままだと新規造船している船が完成したとき係留できません"
                        End If
                    End If
                    Helpers.DrawAlignedText(g, "隊列を変更しても航海士は移動しません。移動は役職変更です", Fnt, New RectangleF(2, 2, 540, picPrice.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            End Select
        End Using

        ' The drawing goes into the strip's bitmap, so Refresh is what makes the new totals
        ' appear.
        picPrice.Refresh()
        Fnt.Dispose()

    End Sub

    ''' <summary>船下取りの船のセルを描画する</summary>
    Private Sub cnShipStockDismantle(Optional ByVal iSel As Integer = -1)
        Dim Fnt As New Font("MS UI Gothic", 14)
        Dim sFnt As New Font("MS UI Gothic", 12)
        ' For each of the 18 cells, draws the rows whose column 12 equals the cell index. Cells
        ' 0–5 are always eligible, and cells 6–17 only when the dock check holds. A cell with no
        ' matching row is left untouched, so it keeps the hidden state set by the reset routines.
        For i As Integer = 0 To 17
            For Each row As CaptainRecord In iCol
                If CInt(row.Value(12)) = i Then
                    If i < 6 OrElse Screens.TradeGoods.HasDock() AndAlso Screens.TradeGoods.DockIsland() = Screens.Game.ShipCount Then
                        With shipPics(i)
                            Using g As Graphics = Graphics.FromImage(shipPics(i).Image)
                                ' The background slice is cut from the shipyard image at the
                                ' cell's own position, so the cell blends in before the "船情報2"
                                ' template and columns 0–10 of the row are drawn at fixed spots.
                                g.DrawImage(Screens.Images.GetImage("造船所"), 0, 0, New Rectangle(.Left, .Top, 120, 160), GraphicsUnit.Pixel)
                                g.DrawImage(Screens.Images.GetImage("船情報2"), 0, 0, New Rectangle(0, 0, 120, 160), GraphicsUnit.Pixel)
                                Helpers.DrawAlignedText(g, row.Value(0), sFnt, New RectangleF(2, 3, 116, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                                g.DrawImage(Screens.Images.GetImage(row.Value(1)), 7, 27, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                                Helpers.DrawAlignedText(g, row.Value(2), sFnt, New RectangleF(82, 25, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(3), sFnt, New RectangleF(82, 47, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(4), sFnt, New RectangleF(82, 69, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(5), sFnt, New RectangleF(22, 91, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(6), sFnt, New RectangleF(82, 91, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(7), sFnt, New RectangleF(22, 113, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(8), sFnt, New RectangleF(82, 113, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(9), sFnt, New RectangleF(22, 135, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(10), sFnt, New RectangleF(82, 135, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                .Visible = True
                                .Refresh()
                                ' The gold frame marks a cell chosen for trade-in and the aqua
                                ' frame marks the hovered cell (iSel). The refresh after the Using
                                ' block is the one that shows these frames.
                                If shipPicsCell(i) Then
                                    g.DrawRectangle(Pens.Gold, New Rectangle(0, 0, 119, 159))
                                End If
                                If i = iSel Then
                                    g.DrawRectangle(Pens.Aqua, New Rectangle(0, 0, 119, 159))
                                End If
                            End Using
                            .Visible = True
                            .Refresh()
                        End With
                    End If
                End If
            Next
        Next
        Fnt.Dispose()
        sFnt.Dispose()
    End Sub

    ''' <summary>装備の船のセルを描画する</summary>
    Private Sub cnShipEquipment(Optional ByVal iSel As Integer = -1)
        Dim Fnt As New Font("MS UI Gothic", 14)
        Dim sFnt As New Font("MS UI Gothic", 12)
        ' Uses the same cell rules and card layout as the trade-in drawer, but draws only the aqua
        ' hover frame, because cell clicks in this mode open the equipment screen instead of
        ' toggling a selection.
        For i As Integer = 0 To 17
            For Each row As CaptainRecord In iCol
                If CInt(row.Value(12)) = i Then
                    If i < 6 OrElse Screens.TradeGoods.HasDock() AndAlso Screens.TradeGoods.DockIsland() = Screens.Game.ShipCount Then
                        With shipPics(i)
                            Using g As Graphics = Graphics.FromImage(shipPics(i).Image)
                                g.DrawImage(Screens.Images.GetImage("造船所"), 0, 0, New Rectangle(.Left, .Top, 120, 160), GraphicsUnit.Pixel)
                                g.DrawImage(Screens.Images.GetImage("船情報2"), 0, 0, New Rectangle(0, 0, 120, 160), GraphicsUnit.Pixel)
                                Helpers.DrawAlignedText(g, row.Value(0), sFnt, New RectangleF(2, 3, 116, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                                g.DrawImage(Screens.Images.GetImage(row.Value(1)), 7, 27, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                                Helpers.DrawAlignedText(g, row.Value(2), sFnt, New RectangleF(82, 25, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(3), sFnt, New RectangleF(82, 47, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(4), sFnt, New RectangleF(82, 69, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(5), sFnt, New RectangleF(22, 91, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(6), sFnt, New RectangleF(82, 91, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(7), sFnt, New RectangleF(22, 113, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(8), sFnt, New RectangleF(82, 113, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(9), sFnt, New RectangleF(22, 135, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(10), sFnt, New RectangleF(82, 135, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                .Visible = True
                                .Refresh()
                                If i = iSel Then
                                    g.DrawRectangle(Pens.Aqua, New Rectangle(0, 0, 119, 159))
                                End If
                            End Using
                            .Visible = True
                            .Refresh()
                        End With
                    End If
                End If
            Next
        Next
        Fnt.Dispose()
        sFnt.Dispose()
    End Sub

    ''' <summary>隊列変更の船のセルを描画する</summary>
    Private Sub cnShipStockMovement(Optional ByVal iSel As Integer = -1)
        Dim iReserve As Integer
        Dim Fnt As New Font("MS UI Gothic", 14)
        Dim sFnt As New Font("MS UI Gothic", 12)
        iReserve = 0
        ' While a ship is under construction, one mooring cell is held back from the layout. For
        ' example, MaxMooring() 5 shows moored cells 6–9 instead of 6–10.
        If Screens.TradeGoods.IsShipUnderConstruction() Then
            iReserve = 1
        End If
        For i As Integer = 0 To 17
            ' AndAlso binds tighter than OrElse, so a fleet cell i is shown when i is at most
            ' FleetSize level − 1, and a moored cell when the dock check holds and i − 6 is at
            ' most MaxMooring() − 1 − reserve. With fleet level 4, only cells 0–3 are shown.
            If i < 6 AndAlso i <= Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.FleetSize) - 1 OrElse Screens.TradeGoods.HasDock() AndAlso Screens.TradeGoods.DockIsland() = Screens.Game.ShipCount AndAlso i >= 6 AndAlso i - 6 <= Screens.TradeGoods.MaxMooring() - 1 - iReserve Then
                With shipPics(i)
                    Using g As Graphics = Graphics.FromImage(shipPics(i).Image)
                        ' Unlike the other drawers, this one paints the template even when no row
                        ' sits in the cell, so empty slots appear and can take a drop.
                        g.DrawImage(Screens.Images.GetImage("造船所"), 0, 0, New Rectangle(.Left, .Top, 120, 160), GraphicsUnit.Pixel)
                        g.DrawImage(Screens.Images.GetImage("船情報2"), 0, 0, New Rectangle(0, 0, 120, 160), GraphicsUnit.Pixel)
                        For Each row As CaptainRecord In iCol
                            If CInt(row.Value(12)) = i Then
                                Helpers.DrawAlignedText(g, row.Value(0), sFnt, New RectangleF(2, 3, 116, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                                g.DrawImage(Screens.Images.GetImage(row.Value(1)), 7, 27, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                                Helpers.DrawAlignedText(g, row.Value(2), sFnt, New RectangleF(82, 25, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(3), sFnt, New RectangleF(82, 47, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(4), sFnt, New RectangleF(82, 69, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(5), sFnt, New RectangleF(22, 91, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(6), sFnt, New RectangleF(82, 91, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(7), sFnt, New RectangleF(22, 113, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(8), sFnt, New RectangleF(82, 113, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(9), sFnt, New RectangleF(22, 135, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(10), sFnt, New RectangleF(82, 135, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                .Visible = True
                                .Refresh()
                                ' Only the first row found for a cell is drawn.
                                Exit For
                            End If
                        Next
                        ' The hover frame is drawn whether or not the cell holds a ship.
                        If i = iSel Then
                            g.DrawRectangle(Pens.Aqua, New Rectangle(0, 0, 119, 159))
                        End If
                    End Using
                    .Visible = True
                    .Refresh()
                End With
            End If
        Next
        Fnt.Dispose()
        sFnt.Dispose()
    End Sub

    ''' <summary>修理の船のセルを描画する</summary>
    Private Sub cnShipStockRepair(Optional ByVal iSel As Integer = -1)
        Dim Fnt As New Font("MS UI Gothic", 14)
        Dim sFnt As New Font("MS UI Gothic", 12)
        For i As Integer = 0 To 17
            For Each row As CaptainRecord In iCol
                If CInt(row.Value(10)) = i Then
                    ' Repair rows use the "船情報" template. Column 5 is drawn as text, column 6 as
                    ' text and as the bar width, and columns 2–4 fill the specialty block.
                    If i < 6 OrElse Screens.TradeGoods.HasDock() AndAlso Screens.TradeGoods.DockIsland() = Screens.Game.ShipCount Then
                        Dim bSpec As Boolean
                        Dim specName As String
                        Dim specCnt, specMax As Integer
                        With shipPics(i)
                            Using g As Graphics = Graphics.FromImage(shipPics(i).Image)
                                g.DrawImage(Screens.Images.GetImage("造船所"), 0, 0, New Rectangle(.Left, .Top, 120, 160), GraphicsUnit.Pixel)
                                g.DrawImage(Screens.Images.GetImage("船情報"), 0, 0, New Rectangle(0, 0, 120, 160), GraphicsUnit.Pixel)
                                Helpers.DrawAlignedText(g, row.Value(0), sFnt, New RectangleF(2, 3, 116, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                                g.DrawImage(Screens.Images.GetImage(row.Value(1)), 7, 27, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                                Helpers.DrawAlignedText(g, row.Value(5), Fnt, New RectangleF(80, 29, 30, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, row.Value(6), Fnt, New RectangleF(65, 65, 40, 18), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                                ' The bar width is column 6 used directly as a pixel count,
                                ' cropped from "耐久バー" at 9 px high, so a value of 40 shows a 40 px
                                ' bar.
                                g.DrawImage(Screens.Images.GetImage("耐久バー"), 10, 82, New Rectangle(0, 0, CInt(row.Value(6)), 9), GraphicsUnit.Pixel)
                                ' The specialty block is drawn only when column 2 holds a name.
                                ' Column 4 is shown as the current count and column 3 as the
                                ' maximum.
                                If row.Value(2) <> "" Then
                                    specName = row.Value(2)
                                    specCnt = CInt(row.Value(4))
                                    specMax = CInt(row.Value(3))
                                    bSpec = True
                                    If specName <> "" Then
                                        g.DrawImage(Screens.Images.GetImage("枠特産品"), 4, 100, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                                        g.DrawImage(Screens.Images.GetImage(specName), 8, 104, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                                        Helpers.DrawAlignedText(g, specCnt, sFnt, New RectangleF(75, 105, 40, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                        Helpers.DrawAlignedText(g, specMax, sFnt, New RectangleF(75, 131, 40, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                    End If
                                End If
                                ' The gold frame marks ships selected for repair, which
                                ' cnResetShipRepair preselects and clicks toggle. The aqua frame
                                ' marks the hovered cell.
                                If shipPicsCell(i) Then
                                    g.DrawRectangle(Pens.Gold, New Rectangle(0, 0, 119, 159))
                                End If
                                If i = iSel Then
                                    g.DrawRectangle(Pens.Aqua, New Rectangle(0, 0, 119, 159))
                                End If
                            End Using
                            .Visible = True
                            .Refresh()
                        End With
                        ' Only the first matching row is drawn for a cell, and the scan then moves
                        ' on to the next cell index.
                        Exit For
                    End If
                End If
            Next
        Next
        Fnt.Dispose()
        sFnt.Dispose()
    End Sub

    ''' <summary>結果を表示するダイアログ</summary>
    Private Function cnShowResult(cnResult As String, bIsYesNoDialogue As Boolean) As Boolean
        ' Disp is disabled so cnButtonClick drops clicks while the dialog is open. The screen is
        ' captured and a centred 640×480 area is darkened and framed in gold to form the dialog
        ' background; on a 1280×720 form that area starts at (320, 120).
        Disp.Enabled = False

        RaiseEvent BeforeDialog()
        Dim picSize As New Size(640, 480)
        Dim picLocation As New Point((Disp.Width - picSize.Width) \ 2, (Disp.Height - picSize.Height) \ 2)
        Dim pBMP As Bitmap = ControlCapture.CaptureToBitmap(Disp)
        Helpers.OverlayColorRectangle(pBMP, picLocation, picSize, Color.Black, 50)
        Helpers.DrawBitmapBorder(pBMP, picLocation, picSize, Color.Gold, 1)
        ' dYesOrNo is set before the overlay is built and shown, so the flag is already True when
        ' the Closed event can arrive and clear it through cnNoDialogue.
        dYesOrNo = True
        ' Assigning the new overlay to the WithEvents field attaches cnNoDialogue to its Closed
        ' event. Setting the field to Nothing later detaches it.
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, picLocation, picSize, pBMP, "はい", "いいえ")
        cMSG.ShowMessage(cnResult, bIsYesNoDialogue, False, 10, "")
        System.Windows.Forms.Application.DoEvents()
        ' The wait loop pumps the message queue every 100 ms, so the overlay stays interactive
        ' while this method does not return. Other events can run during the wait, and the
        ' disabled Disp is what keeps the buttons inert.
        Do
            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        Loop While dYesOrNo
        System.Windows.Forms.Application.DoEvents()

        ' The answer is read after the loop and before the overlay's bitmap is released and the
        ' field cleared.
        Dim iResult As Boolean = cMSG.IsConfirmed()

        pBMP.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing

        ' AfterDialog is raised before Disp is enabled again, so listeners handle the end of the
        ' dialog before clicks are accepted.
        RaiseEvent AfterDialog()

        Disp.Enabled = True

        Return iResult
    End Function
    ''' <summary>結果を表示するダイアログ、購入した船の名前を入力できる</summary>
    Private Function cnShowResult(cnResult As String, bIsYesNoDialogue As Boolean, ByRef iResult As String, Optional DefaultText As String = "") As Boolean
        ' Follows the same capture, wait and release sequence as the other overload, but asks the
        ' overlay for a text field prefilled with DefaultText.
        Disp.Enabled = False

        RaiseEvent BeforeDialog()
        Dim picSize As New Size(640, 480)
        Dim picLocation As New Point((Disp.Width - picSize.Width) \ 2, (Disp.Height - picSize.Height) \ 2)
        Dim pBMP As Bitmap = ControlCapture.CaptureToBitmap(Disp)
        Helpers.OverlayColorRectangle(pBMP, picLocation, picSize, Color.Black, 50)
        Helpers.DrawBitmapBorder(pBMP, picLocation, picSize, Color.Gold, 1)
        dYesOrNo = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, picLocation, picSize, pBMP, "はい", "いいえ")
        cMSG.ShowMessage(cnResult, bIsYesNoDialogue, True, 8, DefaultText)
        System.Windows.Forms.Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        Loop While dYesOrNo
        System.Windows.Forms.Application.DoEvents()

        Dim bResult As Boolean = cMSG.IsConfirmed()
        ' The name is copied only when the answer is yes. On "いいえ", the caller's variable keeps
        ' whatever value it had before.
        If bResult = True Then
            iResult = cMSG.GetResultText()
        End If

        pBMP.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing


        RaiseEvent AfterDialog()

        Disp.Enabled = True

        Return bResult
    End Function
    ''' <summary>船下取りの初期化</summary>
    Private Sub cnResetShipDismantle()

        ' Resets the screen for trade-in: hides every cell and clears every selection, hides the
        ' list, shows "確定" and reloads iCol. Drawing and cnSellResult both read iCol, so it must
        ' be loaded before they run.
        Screens.DrawHeader(Disp, "造船所")

        shipSelectPic.Visible = False
        Dim j As Integer
        For j = 0 To shipPics.Count - 1
            shipPics(j).Visible = False
            shipPicsCell(j) = False

        Next
        cList.Visible = False
        butPic(1).Visible = True
        iCol = Screens.TradeGoods.GetShipRows()

        cnShipStockDismantle(-1)

        cnSellResult()
    End Sub
    ''' <summary>装備の初期化</summary>
    Private Sub cnResetShipEquipment()
        Screens.DrawHeader(Disp, "造船所")

        shipSelectPic.Visible = False
        Dim j As Integer
        For j = 0 To shipPics.Count - 1
            shipPics(j).Visible = False
        Next
        cList.Visible = False
        ' No "確定" branch handles "装備", so the button is hidden. shipPicsCell is not cleared here
        ' because this mode's drawer does not read it.
        butPic(1).Visible = False
        iCol = Screens.TradeGoods.GetShipRows()

        cnShipEquipment(-1)
        cnSellResult()
    End Sub
    ''' <summary>隊列変更の初期化</summary>
    Private Sub cnResetMovement()

        Screens.DrawHeader(Disp, "造船所")

        shipSelectPic.Visible = False
        Dim j As Integer
        For j = 0 To shipPics.Count - 1
            shipPics(j).Visible = False
        Next
        cList.Visible = False
        butPic(1).Visible = True
        ' Reloading iCol discards any rearrangement from drops that was not yet confirmed, because
        ' drops change only these in-memory rows and "確定" writes them through SetFormation.
        iCol = Screens.TradeGoods.GetShipRows()
        cnShipStockMovement(-1)
        cnSellResult()
    End Sub

    ''' <summary>売却処理の船装備リストを作る</summary>
    Private Sub cnSellStockShip()
        Screens.DrawHeader(Disp, "造船所")

        shipSelectPic.Visible = False
        Dim j As Integer
        For j = 0 To shipPics.Count - 1
            shipPics(j).Visible = False
        Next
        butPic(1).Visible = True
        ' The ship cells and detail panel are hidden and the equipment list fills the grid. An
        ' empty result leaves the grid hidden, which cnSellResult reads as nothing to sell.
        Dim aListArray As ArrayList = Screens.TradeGoods.GetSellableEquipment()

        If aListArray.Count > 0 Then
            ' Sorted on column 7 before loading. The True argument to LoadGrid is passed the same
            ' way in every list builder.
            Helpers.SortListWithDuplicates(aListArray, 7, False)
            cList.LoadGrid(Screens.Tables.GetColumns("船装備売却"), aListArray, True)
            cList.Visible = True
        Else
            cList.Visible = False
        End If

        cnSellResult()
    End Sub

    ''' <summary>資材売却処理のリストを作る</summary>
    Private Sub cnSellStockItemList()
        Screens.DrawHeader(Disp, "造船所")
        cList.Visible = False
        shipSelectPic.Visible = False
        Dim j As Integer
        For j = 0 To shipPics.Count - 1
            shipPics(j).Visible = False
            shipPicsCell(j) = False
        Next
        butPic(1).Visible = True

        ' The grid is hidden before loading, so an empty BuildShopItems result leaves it hidden
        ' and cnSellResult draws nothing for this mode.
        Dim AList As ArrayList = Screens.Game.BuildShopItems()
        If AList.Count > 0 Then
            cList.LoadGrid(Screens.Tables.GetColumns("資材売却"), AList, True)
            cList.Visible = True
        End If
        cnSellResult()

    End Sub

    ''' <summary>新規造船処理</summary>
    Private Sub cnNewShipStockList()
        Screens.DrawHeader(Disp, "造船所")


        cList.Visible = False

        shipSelectPic.Visible = False
        Dim j As Integer
        For j = 0 To shipPics.Count - 1
            shipPics(j).Visible = False
            shipPicsCell(j) = False
        Next
        butPic(1).Visible = True
        ' Loads the buildable ships into the grid. Cost and mooring checks wait until a row is
        ' checked and cnSellResult runs again from cnListSelect.
        Dim AList As ArrayList = Screens.TradeGoods.GetBuildableShips()
        If AList.Count > 0 Then
            cList.LoadGrid(Screens.Tables.GetColumns("新規造船"), AList, True)
            cList.Visible = True
        End If
        cnSellResult()
    End Sub

    ''' <summary>中古船処理</summary>
    Private Sub cnGetStockShipList()
        Screens.DrawHeader(Disp, "造船所")

        cList.Visible = False

        shipSelectPic.Visible = False
        Dim j As Integer
        For j = 0 To shipPics.Count - 1
            shipPics(j).Visible = False
            shipPicsCell(j) = False
        Next
        butPic(1).Visible = True

        ' Loads the used ships into the grid. A hidden grid after this is how cnSellResult knows
        ' that none are for sale.
        Dim AList As ArrayList = Screens.TradeGoods.GetUsedShips()
        If AList.Count > 0 Then
            cList.LoadGrid(Screens.Tables.GetColumns("中古船"), AList, True)
            cList.Visible = True
        End If

        cnSellResult()
    End Sub

    ''' <summary>修理の初期化</summary>
    Private Sub cnResetShipRepair()
        Dim iCell As Integer

        Screens.DrawHeader(Disp, "造船所")
        cList.Visible = False
        shipSelectPic.Visible = False
        Dim j As Integer
        For j = 0 To shipPics.Count - 1
            shipPics(j).Visible = False
            shipPicsCell(j) = False
        Next
        butPic(1).Visible = True
        ' Loads the repair rows into iCol, then preselects every damaged ship, meaning one whose
        ' column 8 differs from column 9, by the cell index in column 10. The price strip then
        ' shows a full repair at once.
        iCol = Screens.TradeGoods.GetRepairRows(True)

        '耐久値が減っている船を選択状態にする
        iCell = 0
        If iCol.Count > 0 Then
            For Each row As CaptainRecord In iCol
                If row.Value(8) <> row.Value(9) Then
                    shipPicsCell(CInt(row.Value(10))) = True
                End If
                iCell += 1
            Next
        End If

        cnShipStockRepair(-1)

        cnSellResult()
    End Sub

    ''' <summary>修理モードで造船所を表示する</summary>
    Public Sub OpenRepair()
        ' sMode is set before the reset because the drawers, cnSellResult and the cell handlers
        ' all branch on it. Disp is enabled here because the constructor leaves it disabled.
        sMode = "修理"
        cnResetShipRepair()
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

#Region "コンストラクタ"
    ''' <summary>
    ''' 造船所の処理を呼びだしたフォームの情報を受け取り、そこへpictureboxを被せる
    ''' 使用するpictureboxや、ボタン等の初期設定等を行う
    ''' </summary>
    Public Sub New(ByRef viewForm As Form)
        'ベースとなるPictureBoxを新しく作る
        Disp = New PictureBox

        'ベースとなるPictureBoxのサイズを呼び出し元のFormと同じサイズにする
        Dim bmp As New Bitmap(viewForm.Width, viewForm.Height)
        bmp.SetResolution(96.012, 96.012)
        Dim ShpBMP() As Bitmap

        Using g As Graphics = Graphics.FromImage(bmp)
            ' The whole shipyard image is drawn into a bitmap the size of the caller's form and
            ' becomes Disp's background. The price strip and ship cells later cut slices from the
            ' same image at their own positions.
            g.DrawImage(Screens.Images.GetImage("造船所"), 0, 0, New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)

        End Using
        'ベースとなるPictureBox表示関連の設定
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(viewForm.Width, viewForm.Height)
            .Image = bmp
            ' Disp starts disabled, so cnButtonClick ignores clicks until OpenRepair or
            ' cnShopClick enables it.
            .Enabled = False
            .Visible = True
        End With

        viewForm.Controls.Add(Disp)

        '使用するボタンを作る
        Dim butNumX() As Integer = {7, 7, 3, 3, 3, 3, 3, 3, 3, 6, 3}
        Dim butNumY() As Integer = {1, 0, 0, 1, 2, 3, 4, 5, 7, 0, 6}
        Dim butMSG() As String = {"港に戻る", "確定", "修理", "新規造船", "装備", "船下取り", "隊列変更", "装備売却", "中古船", "資材売却", "買収"}
        'コントロールの配列にインスタンスを生成する
        butPic(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.SubMenu, 0)
        With butPic(0)
            Dim pic As Image = Disp.Image
            Dim picBtn1 As Bitmap = Screens.Images.GetImage("サブメニュbase")
            Dim picBtn2 As Bitmap = Screens.Images.GetImage("サブメニュover")
            .SetButton(pic, picBtn1, picBtn2, 100, 25, butNumX(0), butNumY(0), butMSG(0))
            Disp.Image = pic
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = butMSG(0)
            AddHandler butPic(0).ButtonClick, AddressOf cnButtonClick
        End With
        Disp.Controls.Add(butPic(0))

        ' "確定" sits at the bottom right. The reset routines show or hide it by mode through
        ' butPic(1).
        butPic(1) = New MenuButton(New Point(1010, 600), New Size(100, 25), MenuButton.ButtonStyle.SubMenu, 0)
        With butPic(1)
            Dim pic As Image = Disp.Image
            Dim picBtn1 As Bitmap = Screens.Images.GetImage("サブメニュbase")
            Dim picBtn2 As Bitmap = Screens.Images.GetImage("サブメニュover")
            .SetButton(pic, picBtn1, picBtn2, 100, 25, butNumX(1), butNumY(1), butMSG(1))
            Disp.Image = pic
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = butMSG(1)
            AddHandler butPic(1).ButtonClick, AddressOf cnButtonClick
        End With
        Disp.Controls.Add(butPic(1))

        For i = 2 To 9
            ' Buttons 2–9 form one row at y 80 with x = 200 + (i − 3) × 120, so "修理" (i = 2) sits
            ' at 80, "新規造船" at 200 and "資材売却" at 920.
            butPic(i) = New MenuButton(New Point(200 + (i - 3) * 120, 80), New Size(100, 25), MenuButton.ButtonStyle.SubMenu, 0)
            With butPic(i)
                Dim pic As Image = Disp.Image
                Dim picBtn1 As Bitmap = Screens.Images.GetImage("サブメニュbase")
                Dim picBtn2 As Bitmap = Screens.Images.GetImage("サブメニュover")
                .SetButton(pic, picBtn1, picBtn2, 100, 25, butNumX(i), butNumY(i), butMSG(i))
                Disp.Image = pic
                .Visible = True
                .Enabled = True
                .Tag = butMSG(i)
                AddHandler butPic(i).ButtonClick, AddressOf cnButtonClick
                .AllowDrop = True
            End With
            Disp.Controls.Add(butPic(i))
        Next

        butPic(10) = New MenuButton(New Point(260, 600), New Size(100, 25), MenuButton.ButtonStyle.SubMenu, 0)
        With butPic(10)
            Dim pic As Image = Disp.Image
            Dim picBtn1 As Bitmap = Screens.Images.GetImage("サブメニュbase")
            Dim picBtn2 As Bitmap = Screens.Images.GetImage("サブメニュover")
            .SetButton(pic, picBtn1, picBtn2, 100, 25, butNumX(10), butNumY(10), butMSG(10))
            Disp.Image = pic
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = butMSG(10)
            AddHandler butPic(10).ButtonClick, AddressOf cnButtonClick
        End With
        Disp.Controls.Add(butPic(10))


        '一覧を表示するリストを作る
        cList = New GraphicalGridControl(New Point(300, 120), Disp.Image, False)
        With cList
            .CheckEnabled = False
            .MultiSelect = False
            .RowHeight = 21
            .VisibleRows = 21
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Disp.Controls.Add(cList)

        '金額表示用のpictureboxを作る
        picPrice = New PictureBox
        With picPrice
            ' The price strip is a 500×25 box at (500, 600) with its own bitmap, which
            ' cnSellResult redraws in full on each call.
            .Location = New Point(500, 600)
            .Size = New Size(500, 25)
            Dim bPic As New Bitmap(.Size.Width, .Size.Height)
            .Image = bPic
            .Visible = True
            .AllowDrop = True
        End With
        Disp.Controls.Add(picPrice)

        ' One bitmap per ship cell, sized from shipPics, so it has 18 entries.
        ReDim ShpBMP(shipPics.Count - 1)
        '船のセルを表示するpictureboxを作る
        For i = 0 To 5
            shipPics(i) = New PictureBox
            ShpBMP(i) = New Bitmap(120, 160)
            ShpBMP(i).SetResolution(96.012, 96.012)

            With shipPics(i)
                ' Fleet cells 0–5 form 3 columns by 2 rows from (20, 110), 140 px apart across and
                ' 165 px down, so cell 4 is at (160, 275). Tag holds the index that every cell
                ' handler reads.
                .Location = New Point(20 + (i Mod 3) * 140, 110 + (i \ 3) * 165)
                .Size = New Size(120, 160)
                .Image = ShpBMP(i)
                .Visible = False
                .Enabled = True
                .AllowDrop = True
                .Tag = i
                AddHandler .MouseUp, AddressOf cnShipShip_Click
                AddHandler .MouseEnter, AddressOf cnShipShipIn
                AddHandler .MouseLeave, AddressOf cnShipShipOut
                AddHandler .DragDrop, AddressOf cnShipShipDrop
                AddHandler .DragOver, AddressOf cnShipShipOnDragItem
                AddHandler .MouseDown, AddressOf cnShipShipMouseDown
                AddHandler .GiveFeedback, AddressOf cnShipShipGiveFeedBack
            End With
            Disp.Controls.Add(shipPics(i))
        Next

        '係留中の船のセルを表示するpictureboxを作る
        For i = 6 To 17
            shipPics(i) = New PictureBox
            ShpBMP(i) = New Bitmap(120, 160)
            ShpBMP(i).SetResolution(96.012, 96.012)

            With shipPics(i)
                ' Moored cells 6–17 form 4 columns by 3 rows from x 500, so cell 11 ((11 − 6) mod
                ' 4 = 1, (11 − 6) \ 4 = 1) is at (640, 275). They share the same handlers as the
                ' fleet cells.
                .Location = New Point(500 + ((i - 6) Mod 4) * 140, 110 + ((i - 6) \ 4) * 165)
                .Size = New Size(120, 160)
                .Image = ShpBMP(i)
                .Visible = False
                .Enabled = True
                .AllowDrop = True
                .Tag = i
                AddHandler .MouseUp, AddressOf cnShipShip_Click
                AddHandler .MouseEnter, AddressOf cnShipShipIn
                AddHandler .MouseLeave, AddressOf cnShipShipOut
                AddHandler .DragDrop, AddressOf cnShipShipDrop
                AddHandler .DragOver, AddressOf cnShipShipOnDragItem
                AddHandler .MouseDown, AddressOf cnShipShipMouseDown
                AddHandler .GiveFeedback, AddressOf cnShipShipGiveFeedBack
            End With
            Disp.Controls.Add(shipPics(i))
        Next

        '船の詳細を表示するpictureboxを作る
        shipSelectPic = New PictureBox
        With shipSelectPic
            .Location = New Point(0, 0)
            ' The 480×360 detail panel is moved and redrawn by cnShipDetailPic on each hover.
            .Size = New Size(480, 360)
            Dim bPic As New Bitmap(.Size.Width, .Size.Height)
            bPic.SetResolution(96.012, 96.012)
            .Image = bPic
            .Visible = False
        End With
        Disp.Controls.Add(shipSelectPic)

        ' The equipment screen is built once on the same form, and its three events are handled by
        ' cnShopClick, cnYes and cnNo.
        cShipEquipment = New ShipyardScreen2(viewForm)
    End Sub
#End Region

    ''' <summary>各ボタンを押した時の動作を処理</summary>
    Private Sub cnButtonClick(ByVal sCommand As String)
        ' Clicks count only while Disp is shown and enabled, and cnShowResult disables it for the
        ' length of every dialog.
        If Disp.Visible Then
            If Disp.Enabled = False Then
                Exit Sub
            End If
            Select Case sCommand
                '港に戻る
                Case "港に戻る"
                    Disp.Enabled = False
                    RaiseEvent ReturnToPort()

                Case "確定"
                    ' The transaction runs only when the latest cnSellResult, or a drop in
                    ' reordering, set bShipSold. Otherwise the stored reason is shown if there is
                    ' one.
                    If bShipSold = True Then
                        Select Case sMode
                            '船名前変更の入力ダイアログ
                            Case "中古船"
                                ' The ship id and the default name come from the checked row. The
                                ' purchase happens only after a yes in the naming dialog, and on
                                ' success the list is rebuilt, which also recomputes the price
                                ' strip.
                                Dim SHIP_TYPE As Integer = CInt(cList.GetCellValueByHeader(cList.CheckedRow, "ID"))
                                Dim SHIP_NAME As String = ""
                                Dim sCap As String = "船の名前は何しますか？(最大8文字)" & vbNewLine & """/"", "":"", "";"", ""."", ""\"", "",""は使用不可です"
                                Dim defText As String = cList.GetCellValueByHeader(cList.CheckedRow, "船")
                                If cnShowResult(sCap, True, SHIP_NAME, defText) = True Then
                                    If Screens.TradeGoods.BuyUsedShip(SHIP_TYPE, SHIP_NAME) = True Then
                                        Screens.Sounds.PlaySound("お金")
                                        cnShowResult("", False)
                                        cnGetStockShipList()
                                    Else
                                        cnShowResult("", False)
                                    End If
                                End If

                            Case "新規造船"
                                Dim NEW_TYPE As Integer = CInt(cList.GetCellValueByHeader(cList.CheckedRow, "ID"))
                                ' Charges the same gold and supplies values that cnSellResult
                                ' checked, then starts the build using the checked row's "船" value
                                ' as the name.
                                Screens.Game.SpendGold(Screens.TradeGoods.GetShipPrice(NEW_TYPE))
                                Screens.Game.UseSupplies(Screens.ShipItems.GetShipDefinition(NEW_TYPE).Speed)
                                Screens.TradeGoods.StartShipBuild(NEW_TYPE, cList.GetCellValueByHeader(cList.CheckedRow, "船"))
                                Screens.Sounds.PlaySound("お金")
                                cnShowResult("", False)
                                cnNewShipStockList()
                            Case "装備売却"
                                Dim ShipBill As Integer = 0
                                ' Rows are read again from the grid. Each positive count is
                                ' checked with HasEquipment before any gold is added or equipment
                                ' removed, and the credit is Rank × count from GetShipItem, so
                                ' Rank 30 and count 2 give 60 gold.
                                For i = 0 To cList.LastRow
                                    Dim sCount As String = cList.GetCellValueByHeader(i, "売却数")
                                    If IsNumeric(sCount) AndAlso CDbl(sCount) > 0 Then
                                        Dim SellShipID As Integer = CInt(cList.GetCellValueByHeader(i, "ID"))
                                        If Screens.TradeGoods.HasEquipment(SellShipID, CInt(sCount)) Then
                                            Dim SellShipEquip As ItemRecord = Screens.ShipItems.GetShipItem(SellShipID)
                                            ShipBill += SellShipEquip.Rank * CDbl(sCount)
                                            Screens.Game.AddGold(CInt(SellShipEquip.Rank * CDbl(sCount)))
                                            Screens.TradeGoods.RemoveEquipment(SellShipID, CInt(sCount))

                                        End If
                                    End If
                                Next
                                Screens.Sounds.PlaySound("お金")
                                cnShowResult("金貨" & ShipBill & "枚で売却しました", False)
                                cnSellStockShip()
                            Case "修理"
                                Dim ShipBill As Integer = 0
                                Dim shipRepairs As Integer = 0
                                ' The repair scan matches cnSellResult: only visible, selected and
                                ' damaged ships are counted. ShipBill collects the raw missing
                                ' durability, and RepairShip is called with each cell index.
                                For i = 0 To shipPics.Count - 1
                                    '表示される状態で、選択されていたら
                                    If shipPics(i).Visible AndAlso shipPicsCell(i) Then
                                        For Each row As CaptainRecord In iCol
                                            '当該船だったら
                                            If CInt(row.Value(10)) = i Then
                                                '今の船が最大耐久値なら
                                                If row.Value(8) = row.Value(9) Then
                                                    Exit For
                                                End If

                                                Dim ShipRepair As Integer = CInt(row.Value(9)) - CInt(row.Value(8))
                                                ShipBill += ShipRepair
                                                Dim shipRairty As Integer = CInt(row.Value(13))

                                                ' Dock experience is weighted by column 13: above 20
                                                ' counts four times, above 10 counts twice, and
                                                ' otherwise once. So 15 missing durability with
                                                ' column 13 at 25 adds 60.
                                                If shipRairty > 20 Then
                                                    ShipRepair *= 4
                                                ElseIf shipRairty > 10 Then
                                                    ShipRepair *= 2

                                                End If
                                                shipRepairs += ShipRepair

                                                Screens.TradeGoods.RepairShip(i)
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Next

                                Dim ShipPrice As Integer = 0
                                Dim iItemRepair As Integer = ShipBill
                                Dim slResult As String = "修理しました"

                                ' Away from the player's own dock the repair costs 10 gold per
                                ' point. At the player's own dock it costs no gold, and the
                                ' weighted total is added as dock experience instead. Supplies
                                ' equal to ShipBill are used in both cases.
                                If Screens.TradeGoods.HasDock() = False OrElse Screens.TradeGoods.DockIsland() <> Screens.Game.ShipCount Then
                                    ShipPrice = ShipBill * 10
                                Else
                                    ' The level is read before the experience is added, so the
                                    ' message can show the gain; a level change from 3 to 5
                                    ' appears as "5(+2)".
                                    Dim iLvl As Integer = Screens.TradeGoods.DockLevel()
                                    If Screens.TradeGoods.AddRepairExperience(shipRepairs) Then
                                        slResult = Helpers.AppendLine(slResult, "造船所の造船レベルがアップ" & Screens.TradeGoods.DockLevel() & "(+" & Screens.TradeGoods.DockLevel() - iLvl & ")")
                                    End If
                                End If

                                Screens.Game.SpendGold(ShipPrice)
                                Screens.Game.UseSupplies(iItemRepair)
                                Screens.Sounds.PlaySound("お金")
                                cnShowResult(slResult, False)
                                cnResetShipRepair()
                            Case "隊列変更"

                                ' This is where drag results are saved. Each row's cell in column
                                ' 12 is written for its ship in column 14.
                                For Each row As CaptainRecord In iCol
                                    Screens.TradeGoods.SetFormation(CInt(row.Value(14)), CInt(row.Value(12)))
                                Next

                                cnShowResult("", False)
                                cnResetMovement()
                            Case "船下取り"
                                Dim SumPrice As Integer = 0
                                ' Cells are visited from 17 down to 0, and only the first row
                                ' found for each selected cell is taken. Gold is added and
                                ' RenumberShips runs once, after all ships are marked as no longer
                                ' owned.
                                For i = 17 To 0 Step -1
                                    If shipPicsCell(i) Then
                                        For Each row As CaptainRecord In iCol
                                            If CInt(row.Value(11)) = i Then
                                                SumPrice += Screens.TradeGoods.GetTradeInPrice(CInt(row.Value(14)))
                                                Screens.TradeGoods.SetShipOwned(CInt(row.Value(14)), False)
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Next

                                Screens.Game.AddGold(SumPrice)
                                Screens.TradeGoods.RenumberShips()
                                Screens.Sounds.PlaySound("お金")
                                cnShowResult("船を下取りしました" & vbNewLine & "下取り金額　金貨" & SumPrice & "枚", False)
                                cnResetShipDismantle()
                            Case "資材売却"
                                Dim itemSum As Integer = 0
                                Dim iM As Integer
                                With cList
                                    For iM = 0 To .LastRow
                                        Dim sItem As String = .GetCellValueByHeader(iM, "売却数")
                                        If IsNumeric(sItem) = True AndAlso CInt(sItem) > 0 Then
                                            itemSum += CInt(.GetCellValueByHeader(iM, "資材売却数")) * CInt(sItem)
                                        End If
                                    Next
                                End With

                                ' The sum is recomputed from the grid. Supplies and gold change
                                ' only when it fits Game.Supplies, at 5 gold per supply.
                                If itemSum <= Screens.Game.Supplies Then
                                    Screens.Game.UseSupplies(itemSum)
                                    Screens.Game.AddGold(itemSum * 5)
                                    Screens.Sounds.PlaySound("お金")
                                End If

                                cnShowResult("資材" & itemSum & "を売却しました" & vbNewLine & "売却金額　金貨" & itemSum * 5 & "枚", False)

                                cnSellStockItemList()

                        End Select
                    Else
                        If cResult <> "" Then
                            cnShowResult(cResult, False)
                        End If
                    End If
                Case "買収"
                    Dim bCheck As Boolean = False
                    ' With no dock, the player is offered to buy one here at
                    ' GetDockPrice(Screens.Game.ShipCount), and a yes spends the gold and calls
                    ' BuyDock. If gold is short, only the price is shown.
                    If Screens.TradeGoods.HasDock() = False Then
                        Dim iPrice As Integer = Screens.TradeGoods.GetDockPrice(Screens.Game.ShipCount)
                        If iPrice <= Screens.Game.Gold Then
                            If cnShowResult("この島の造船所の買収には金貨" & iPrice.ToString("0,#") & "枚が必要です" & vbNewLine & "買収しますか？" & vbNewLine &
                                        "造船所は一ヶ所しか買収できません", True) Then
                                Screens.Game.SpendGold(Screens.TradeGoods.GetDockPrice(Screens.Game.ShipCount))

                                '造船所の場所を決定
                                Screens.TradeGoods.BuyDock(Screens.Game.ShipCount)

                                Screens.Sounds.PlaySound("お金")
                                bCheck = True
                            End If
                        Else
                            cnShowResult("この島の造船所の買収には金貨" & iPrice.ToString("0,#") & "枚が必要です", False)

                        End If
                    Else
                        If Screens.TradeGoods.DockIsland() = Screens.Game.ShipCount Then
                            Dim iMoor As Integer = Screens.TradeGoods.MaxMooring()
                            ' At a dock on this island, expansion is offered only while
                            ' MaxMooring() is below 12, which matches the 12 moored cells 6–17.
                            If iMoor < 12 Then
                                Dim iPrice As Integer = Screens.TradeGoods.GetExpansionPrice()
                                If iPrice <= Screens.Game.Gold Then
                                    If cnShowResult("ドックの拡張には金貨" & iPrice.ToString("0,#") & "枚が必要です" & vbNewLine & "買収しますか？" & vbNewLine &
                            "最大" & Screens.TradeGoods.MaxMooring() + 1 & "隻まで係留できるようになります", True) Then
                                        Screens.Game.SpendGold(iPrice)
                                        '係留上限の拡大
                                        Screens.TradeGoods.ExpandDock()
                                        Screens.Sounds.PlaySound("お金")
                                        bCheck = True
                                    End If
                                Else
                                    cnShowResult("ドックの拡張には金貨" & iPrice.ToString("0,#") & "枚が必要です", False)
                                End If
                            Else
                                cnShowResult("", False)
                            End If

                        Else
                            ' When the dock is on another island, its place name is shown and
                            ' nothing is bought.
                            cnShowResult("ドックは" & Screens.Islands.GetPlaceName(Screens.TradeGoods.DockIsland()) & "にあります", False)
                        End If
                    End If

                    ' After a purchase, the modes whose display depends on the dock are rebuilt.
                    ' Any other mode only has its header redrawn.
                    If bCheck Then
                        Select Case sMode
                            Case "中古船"
                                cnGetStockShipList()
                            Case "隊列変更"
                                cnResetMovement()
                            Case "新規造船"
                                cnNewShipStockList()
                            Case Else
                                Screens.DrawHeader(Disp, "造船所")
                                Disp.Refresh()
                        End Select
                    End If

                Case "装備売却"
                    ' Each mode button sets sMode before calling its builder, because the
                    ' builders, cnSellResult and the cell handlers all branch on sMode.
                    sMode = sCommand
                    cnSellStockShip()

                Case "修理"
                    sMode = sCommand
                    cnResetShipRepair()

                Case "新規造船"
                    sMode = sCommand
                    cnNewShipStockList()

                Case "中古船"
                    sMode = sCommand
                    cnGetStockShipList()

                Case "隊列変更"
                    sMode = sCommand
                    cnResetMovement()

                Case "装備"
                    sMode = sCommand
                    cnResetShipEquipment()

                Case "船下取り"
                    sMode = sCommand
                    cnResetShipDismantle()

                Case "資材売却"
                    sMode = sCommand
                    cnSellStockItemList()
            End Select
        End If
    End Sub

    ''' <summary>船がドラッグ＆ドロップされた時の動作処理</summary>
    Private Sub cnShipShipDrop(sender As Object,
                               e As System.Windows.Forms.DragEventArgs)
        Dim FCOSV As Integer
        ' The drag payload is "移動:" followed by the source cell, as set by cnShipShipMouseDown.
        ' sNum is the target cell.
        Dim sNum As Integer = CInt(CType(sender, PictureBox).Tag)

        If e.Data.GetDataPresent(
                    GetType(System.String)) Then
            Dim ItemName As String = CStr(
                    e.Data.GetData(GetType(System.String)))

            If ItemName.StartsWith("移動:") Then
                Dim st() As String = ItemName.Split(":"c)
                Dim FirstCell As Integer = CInt(st(1))

                ' Finds the ship at the source cell and the ship at the target cell, using −1 when
                ' the target is empty. Every row of the source ship moves to the target cell, and
                ' a target ship's rows move to the source cell. So dropping cell 1 onto cell 8
                ' swaps the two ships.
                For Each row As CaptainRecord In iCol
                    If CInt(row.Value(12)) = FirstCell Then
                        FCOSV = CInt(row.Value(14))
                        Exit For
                    End If
                Next

                Dim SCOSV As Integer = -1
                For Each row As CaptainRecord In iCol
                    If CInt(row.Value(12)) = sNum Then
                        SCOSV = CInt(row.Value(14))
                        Exit For
                    End If
                Next

                For Each row As CaptainRecord In iCol
                    If CInt(row.Value(14)) = FCOSV Then
                        row.Value(12) = sNum
                    End If
                Next
                If SCOSV >= 0 Then
                    For Each row As CaptainRecord In iCol
                        If CInt(row.Value(14)) = SCOSV Then
                            row.Value(12) = FirstCell
                        End If
                    Next
                End If

                ' Closes gaps in the fleet row. For each empty cell from 4 down to 0, every row in
                ' cells i through 5 moves down one place, so rows at 0, 1 and 3 end at 0, 1 and 2.
                For i = 4 To 0 Step -1
                    Dim bF As Boolean = False
                    For Each row As CaptainRecord In iCol
                        If CInt(row.Value(12)) = i Then
                            bF = True
                            Exit For
                        End If
                    Next
                    If bF = False Then
                        For j = i To 5
                            For Each row As CaptainRecord In iCol
                                If CInt(row.Value(12)) = j Then
                                    row.Value(12) = CInt(row.Value(12)) - 1
                                End If
                            Next
                        Next
                    End If
                Next

                ' Closes gaps in the mooring cells in the same way, checking 16 down to 6 and
                ' moving rows in cells i through 17 down by one.
                For i = 16 To 6 Step -1
                    Dim bF As Boolean = False
                    For Each row As CaptainRecord In iCol
                        If CInt(row.Value(12)) = i Then
                            bF = True
                            Exit For
                        End If
                    Next
                    If bF = False Then
                        For j = i To 17
                            For Each row As CaptainRecord In iCol
                                If CInt(row.Value(12)) = j Then
                                    row.Value(12) = CInt(row.Value(12)) - 1
                                End If
                            Next

                        Next
                    End If
                Next
                ' Only iCol has changed at this point. The cells are redrawn and "確定" is enabled
                ' so that SetFormation can save the new order.
                cnShipStockMovement(-1)
                bShipSold = True
            End If
        End If

    End Sub
    ''' <summary>船がドラッグされている時のマウスの動き処理</summary>
    Private Sub cnShipShipOnDragItem(sender As Object,
                                    e As System.Windows.Forms.DragEventArgs)
        ' Runs as a drag passes over a cell to choose the allowed effect. It refuses a drop onto
        ' the source cell, and onto a fleet cell whose ship value is 0 or below but not the −1
        ' empty marker. It also refuses any payload that is not a numeric "移動:" string.
        Dim sNum As Integer = CInt(CType(sender, PictureBox).Tag)

        If e.Data.GetDataPresent(
                    GetType(System.String)) Then
            Dim ItemName As String = CStr(
                    e.Data.GetData(GetType(System.String)))

            If ItemName.StartsWith("移動:") Then
                Dim st() As String = ItemName.Split(":"c)
                If IsNumeric(st(1)) Then
                    Dim FirstCell As Integer = CInt(st(1))
                    Dim FCOSV As Integer
                    For Each row As CaptainRecord In iCol
                        If CInt(row.Value(12)) = FirstCell Then
                            FCOSV = CInt(row.Value(14))
                            Exit For
                        End If
                    Next

                    Dim SCOSV As Integer = -1
                    For Each row As CaptainRecord In iCol
                        If CInt(row.Value(12)) = sNum Then
                            SCOSV = CInt(row.Value(14))
                            Exit For
                        End If
                    Next
                    If (SCOSV > 0 OrElse sNum >= 6) AndAlso FirstCell <> sNum Then
                        e.Effect = DragDropEffects.Move
                    ElseIf SCOSV = -1 AndAlso sNum < 6 AndAlso FirstCell <> sNum Then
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

    ''' <summary>船移動を行う時のマウス処理</summary>
    Private Sub cnShipShipGiveFeedBack(sender As Object,
                                      e As System.Windows.Forms.GiveFeedbackEventArgs)
        Dim Mv_Bitmap As Bitmap
        Dim cr As Cursor
        Dim iTag As Integer = CInt(CType(sender, PictureBox).Tag)
        ' Turning off the default cursors lets the custom icon below show during the drag.
        e.UseDefaultCursors = False

        Mv_Bitmap = New Bitmap(56, 56)
        Dim Mv_movicon As Icon

        Using g As Graphics = Graphics.FromImage(Mv_Bitmap)
            g.DrawImage(Screens.Images.GetImage("枠船アイテム"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            ' The cursor image is a 56×56 frame holding the ship picture named by MV_Name, which
            ' cnShipShipMouseDown sets before the drag starts.
            g.DrawImage(Screens.Images.GetImage(MV_Name), 3, 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
        End Using
        ' The second argument to CreateCursorIcon depends on the effect: 0 for Copy, 1 for Move,
        ' and 2 for None or any other effect.
        If e.Effect = DragDropEffects.Copy Then
            Mv_movicon = ControlCapture.CreateCursorIcon(Mv_Bitmap, 0, 56, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            Mv_movicon = ControlCapture.CreateCursorIcon(Mv_Bitmap, 1, 56, False)
        ElseIf e.Effect = DragDropEffects.None Then
            Mv_movicon = ControlCapture.CreateCursorIcon(Mv_Bitmap, 2, 56, False)
        Else
            Mv_movicon = ControlCapture.CreateCursorIcon(Mv_Bitmap, 2, 56, False)
        End If

        ' The cursor is set from the icon's handle, and the icon handle is then passed to
        ' DestroyIcon.
        cr = New Cursor(Mv_movicon.Handle)
        Cursor.Current = cr
        ControlCapture.DestroyIcon(Mv_movicon.Handle)

    End Sub

    ''' <summary>船のセルをクリックした時の処理</summary>
    Private Sub cnShipShip_Click(sender As Object,
                                 e As MouseEventArgs)
        Dim EquippedShip As Integer
        Dim EQCOS As Integer
        Dim sNum As Integer = CInt(CType(sender, PictureBox).Tag)

        Dim xRow As CaptainRecord
        Select Case sMode
            Case "修理"
                ' Repair rows are looked up by the key "ID" plus the cell index. A missing key
                ' makes Collection.Item throw, and the empty Catch then ignores the click. Only
                ' damaged ships toggle, after which the cell and the price strip are redrawn.
                Try
                    xRow = CType(iCol.Item("ID" & sNum), CaptainRecord)
                    If xRow.Value(8) <> xRow.Value(9) Then
                        shipPicsCell(sNum) = Not shipPicsCell(sNum)
                        cnShipStockRepair(sNum)
                        cnSellResult()
                    End If
                Catch ex As Exception

                End Try
            Case "装備"

                ' Finds the row whose column 11 equals the cell and opens the equipment screen
                ' with its ship (column 14) and column 10. A cell with no ship leaves EquippedShip
                ' at 0, so nothing opens.
                For Each row As CaptainRecord In iCol
                    If CInt(row.Value(11)) = sNum Then
                        EquippedShip = CInt(row.Value(14))
                        EQCOS = CInt(row.Value(10))
                        Exit For
                    End If
                Next
                If EquippedShip > 0 Then
                    cShipEquipment.LoadShip(EquippedShip, EQCOS)
                End If
            Case "船下取り"
                ' In trade-in mode any click toggles the cell. The whole set of cells and the
                ' total are then redrawn.
                shipPicsCell(sNum) = Not shipPicsCell(sNum)
                cnShipStockDismantle(-1)
                cnSellResult()
        End Select

    End Sub

    ''' <summary>船のセルのドラッグを始める時の処理</summary>
    Private Sub cnShipShipMouseDown(sender As Object,
                                    e As MouseEventArgs)
        Dim sNum As Integer = CInt(CType(sender, PictureBox).Tag)

        ' Drags start only in "隊列変更" with the left button, and only from a cell that holds a row.
        Select Case sMode
            Case "隊列変更"
                Select Case e.Button
                    Case Windows.Forms.MouseButtons.Left
                        For Each row As CaptainRecord In iCol
                            If CInt(row.Value(12)) = sNum Then
                                With row
                                    MV_Name = .Value(1)
                                    ' DoDragDrop does not return until the drag ends, so the drop
                                    ' handler has already rearranged iCol by the time the cursor
                                    ' below is set.
                                    Dim dOpt As DragDropEffects = shipPics(sNum).DoDragDrop("移動:" & .Value(12),
                                      DragDropEffects.Move Or
                                      DragDropEffects.Copy Or
                                      DragDropEffects.Link Or
                                      DragDropEffects.Scroll)
                                    Dim Mv_Bitmap As New Bitmap(56, 56)
                                    Dim Mv_movicon As Icon

                                    Using g As Graphics = Graphics.FromImage(Mv_Bitmap)
                                        g.DrawImage(Screens.Images.GetImage("枠船アイテム"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                                        g.DrawImage(Screens.Images.GetImage(MV_Name), 3, 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)

                                    End Using
                                    ' After the drag, the cursor uses the variant 2 icon, and the
                                    ' icon handle is then passed to DestroyIcon.
                                    Mv_movicon = ControlCapture.CreateCursorIcon(Mv_Bitmap, 2, 56, False)

                                    Dim cur As New Cursor(Mv_movicon.Handle)
                                    Cursor.Current = cur
                                    ControlCapture.DestroyIcon(Mv_movicon.Handle)
                                End With
                                Exit For
                            End If
                        Next


                End Select
        End Select


    End Sub

    ''' <summary>船のセルにカーソルが当たった時の動き処理</summary>
    Private Sub cnShipShipIn(sender As Object,
                                 e As EventArgs)
        Dim sNum As Integer = CInt(CType(sender, PictureBox).Tag)
        ' On entering a cell, the modes with ship cells redraw them with that cell framed in aqua
        ' and show its detail panel. The list modes do nothing here.
        Select Case sMode
            Case "修理"
                cnShipStockRepair(sNum)
                cnShipDetailPic(sNum)
            Case "隊列変更"
                cnShipStockMovement(sNum)
                cnShipDetailPic(sNum)
            Case "装備"
                cnShipEquipment(sNum)
                cnShipDetailPic(sNum)
            Case "船下取り"
                cnShipStockDismantle(sNum)
                cnShipDetailPic(sNum)
        End Select


    End Sub
    ''' <summary>船のセルからカーソルが外れた時の動き処理</summary>
    Private Sub cnShipShipOut(sender As Object,
                                 e As EventArgs)
        Dim sNum As Integer = CInt(CType(sender, PictureBox).Tag)
        ' On leaving a cell, the frame is cleared by redrawing with −1, and passing −1 also hides
        ' the detail panel.
        Select Case sMode
            Case "修理"
                cnShipStockRepair(-1)
                cnShipDetailPic(-1)
            Case "隊列変更"
                cnShipStockMovement(-1)
                cnShipDetailPic(-1)
            Case "装備"
                cnShipEquipment(-1)
                cnShipDetailPic(-1)
            Case "船下取り"
                cnShipStockDismantle(-1)
                cnShipDetailPic(-1)
        End Select
    End Sub


    ''' <summary>造船所の上のダイアログが閉じた時の処理</summary>
    Private Sub cnNoDialogue() Handles cMSG.Closed
        ' Clearing this flag ends the wait loop in cnShowResult.
        dYesOrNo = False
    End Sub
    ''' <summary>リストの行が選択された時の処理</summary>
    Private Sub cnListSelect(iLbx As Integer, iLoy As Integer) Handles cList.RowSelected

        ' iLbx is the clicked row and iLoy the clicked column index. Only certain columns act as
        ' buttons, and the totals are recomputed after each change.
        Select Case sMode
            Case "装備売却"
                ' Column 4 moves one unit from the sell count back to stock, and column 5 moves
                ' one unit from stock to the sell count, writing columns 6 and 3. Neither count
                ' goes below zero, so stock 3 and sell 0 become 2 and 1 after one click on column
                ' 5.
                If iLoy = 4 OrElse iLoy = 5 Then
                    Dim sSell As String = cList.GetCellValueByHeader(iLbx, "売却数")
                    Dim sStock As String = cList.GetCellValueByHeader(iLbx, "所持数")
                    If IsNumeric(sSell) AndAlso IsNumeric(sStock) Then
                        If iLoy = 4 AndAlso CInt(sSell) > 0 Then
                            cList.SetCellValue(iLbx, 6, CInt(sSell) - 1)
                            cList.SetCellValue(iLbx, 3, CInt(sStock) + 1)
                        ElseIf iLoy = 5 AndAlso CInt(sStock) > 0 Then
                            cList.SetCellValue(iLbx, 3, CInt(sStock) - 1)
                            cList.SetCellValue(iLbx, 6, CInt(sSell) + 1)
                        End If
                        cnSellResult()
                    End If
                End If
            Case "資材売却"
                ' Column 2 lowers the sell count in column 4 but not below zero, and column 3
                ' raises it. The supplies limit is applied afterwards by cnSellResult and again by
                ' "確定".
                If iLoy = 2 OrElse iLoy = 3 Then
                    Dim SellItem As String = cList.GetCellValueByHeader(iLbx, "売却数")
                    If IsNumeric(SellItem) Then
                        If iLoy = 2 AndAlso CInt(SellItem) > 0 Then
                            cList.SetCellValue(iLbx, 4, CInt(SellItem) - 1)

                        ElseIf iLoy = 3 Then
                            cList.SetCellValue(iLbx, 4, CInt(SellItem) + 1)
                        End If
                    End If
                    cnSellResult()
                End If
            ' Any row selection in these modes can change the checked row, so the costs are
            ' recomputed.
            Case "新規造船", "中古船"
                cnSellResult()
        End Select


    End Sub
    ''' <summary>装備画面から戻った時の処理</summary>
    Private Sub cnShopClick() Handles cShipEquipment.ReturnRequested

        ' Returning from the equipment screen enables Disp again and redraws this mode, which
        ' reloads iCol so that the equipment changes show.
        Disp.Enabled = True
        Disp.BringToFront()

        cnResetShipEquipment()
    End Sub
    ''' <summary>装備画面のダイアログ表示前を上流に通知</summary>
    Private Sub cnYes() Handles cShipEquipment.ConfirmRequested
        ' Forwards the equipment screen's ConfirmRequested event to this class's listeners as
        ' BeforeDialog.
        RaiseEvent BeforeDialog()

    End Sub

    ''' <summary>装備画面のダイアログ終了を上流に通知</summary>
    Private Sub cnNo() Handles cShipEquipment.CancelRequested
        ' Forwards the equipment screen's CancelRequested event to this class's listeners as
        ' AfterDialog.
        RaiseEvent AfterDialog()
    End Sub

    ''' <summary>
    ''' The three events carry no arguments, and listeners read any state they need from elsewhere.
    ''' </summary>
    Public Delegate Sub ReturnToPortHandler()
    Public Delegate Sub BeforeDialogHandler()
    Public Delegate Sub AfterDialogHandler()

End Class
