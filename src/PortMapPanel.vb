''' <summary>
''' Builds a full-window panel over the owner form that browses game records: a row of fourteen
''' buttons picks a category, and its name is stored in cState. Set_Info fills the grid with rows
''' for that category, or Set_Profile draws a two-column statistics sheet. Hovering a grid row
''' passes its ID column to Disp_Refresh, which repaints the backdrop and draws that record's detail
''' to the right of the list, in a layout chosen by cState. The panel stays disabled until
''' ShowProfilePage enables it, and the return button disables it again before raising ReturnToPort
''' to the owner.
''' </summary>
Public Class PortMapPanel

    ''' <summary>
    ''' Raised only from CloseCheck, after Disp has been disabled, so a second click on the return
    ''' button cannot raise it twice.
    ''' </summary>
    Public Event ReturnToPort As ReturnToPortHandler '港に戻る&全てが閉じた際

    ''' <summary>
    ''' Full-size picture whose Image bitmap is the shared canvas; every drawing routine paints
    ''' straight into Disp.Image and then calls Refresh, and all buttons, the grid and the parts box
    ''' are its child controls.
    ''' </summary>
    Private WithEvents Disp As PictureBox '情報を描画するためのDisp
    ''' <summary>
    ''' Its CellHovered and SelectionCleared events drive the detail drawing in MakeScenario and
    ''' CrewItemFin.
    ''' </summary>
    Private WithEvents cList As GraphicalGridControl '情報一覧を入れるリスト
    ''' <summary>
    ''' Positioned at the same x offset that Disp_Refresh computes for the crew category, and handed
    ''' to Screens.DrawShipCard when that category is shown.
    ''' </summary>
    Private cShipPartsList As PictureBox '船の状態にあるアイテムを表示する
    Private cMenu() As MenuButton
    ''' <summary>
    ''' Holds the label of the last clicked category button ("プロフィール" after ShowProfilePage), and
    ''' both Set_Info and Disp_Refresh branch on it, so it must be set before either runs.
    ''' </summary>
    Private cState As String '現在描画している画面の名前
    ''' <summary>
    ''' Fourteen category buttons, one per entry of the label array in the constructor.
    ''' </summary>
    Private cState_Sub() As MenuButton

    ''' <summary>
    ''' Picks an arrow image key from the quadrant of a 250x150 minimap that the point falls in,
    ''' splitting at x 125 and y 75, and moves the ByRef coordinates back by 25 on the right or
    ''' lower side so the 25-pixel arrow is drawn on the side of the point that faces the map's
    ''' middle. Example: (140, 20) is right and upper, so the key is "矢印右上" and x becomes 115.
    ''' InvRot swaps in the "矢印2" family of keys.
    ''' </summary>
    Private Function m_Sub(ByRef s_x As Integer, ByRef s_y As Integer, Optional ByVal InvRot As Boolean = False) As String
        Dim ret As String = ""

        If s_x <= 125 Then '左側
            If s_y <= 75 Then '上
                ret = "矢印左上"
            Else '下
                ret = "矢印左下"
                s_y = s_y - 25
            End If
        Else '右側
            If s_y <= 75 Then '上
                ret = "矢印右上"
                s_x = s_x - 25
            Else
                ret = "矢印右下"
                s_x = s_x - 25
                s_y = s_y - 25
            End If
        End If

        If InvRot = True Then
            ret = ret.Replace("矢印", "矢印2")
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Redraws the detail pane for record num of the current category, always starting from the
    ''' dock backdrop, so a value of 0 or below (as sent from CrewItemFin) simply clears the pane. x
    ''' starts after the grid's width, taken from the layout value "&lt;category&gt;情報" plus 50.
    ''' </summary>
    Private Sub Disp_Refresh(ByVal num As Integer)
        Dim fontn As New Font("MS UI Gothic", 14)
        Dim fontb As New Font("MS UI Gothic", 20)
        Dim fontm As New Font("MS UI Gothic", 12)

        Dim x, y As Integer
        x = 20 : y = 20

        ' The using block disposes the Graphics before Disp.Refresh, so the bitmap is finished
        ' when it is shown.
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            g.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)

            Select Case cState
                Case "島"

                    Dim siz As New Rectangle(0, 0, 307, 318)
                    Dim n As Integer = num
                    x = 640

                    ' x is already set to 640 before this check, but nothing is drawn for an empty
                    ' selection.
                    If num <= 0 Then
                        Exit Select
                    End If

                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    g.DrawImage(Screens.Images.GetImage("島情報"), x, y, siz, GraphicsUnit.Pixel)

                    Helpers.DrawAlignedText(g, Screens.Islands.GetPlaceName(n), fontb, New RectangleF(x + 65, y + 3, 150, 32), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                    Helpers.DrawAlignedText(g, Screens.Islands.GetVillageLevel(n), fontb, New RectangleF(x + 265, y + 3, 40, 32), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                    Dim n2 As Integer = 0
                    ' Each offer takes a 60-pixel column: its icon, its count text underneath, and
                    ' up to two 17x11 badges across the icon's top edge when the good is promoted
                    ' as a trend or as a bargain.
                    For Each d As TimedState In Screens.Islands.GetVillageOffers(n)
                        g.DrawImage(Screens.Images.GetImage(d.Tag), x + 11 + n2 * 60, y + 37, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                        Helpers.DrawAlignedText(g, d.Secondary, fontn, New RectangleF(x + 11 + n2 * 60, y + 85, 60, 18), Color.White, StringAlignment.Center, StringAlignment.Far, False)
                        If Screens.Islands.HasPromotion(WorldManager.PromotionKind.流行, d.Primary) = True Then g.DrawImage(Screens.Images.GetImage("流行"), x + 11 + n2 * 60, y + 38, New Rectangle(0, 0, 17, 11), GraphicsUnit.Pixel)
                        If Screens.Islands.HasPromotion(WorldManager.PromotionKind.廃れ, d.Primary) = True Then g.DrawImage(Screens.Images.GetImage("安売り"), x + 11 + n2 * 60 + 28, y + 38, New Rectangle(0, 0, 17, 11), GraphicsUnit.Pixel)
                        n2 = n2 + 1
                    Next

                    ' Five allocation rows 37 pixels apart; the bar width is the target points
                    ' scaled from 0–100 to 0–200 pixels, e.g. 50 points gives a 100-pixel bar,
                    ' with the target number at the right and the current amount above the bar.
                    For i As Integer = 0 To 4
                        Dim pt As Integer = Screens.Islands.GetAllocationTarget(n, i)
                        Dim lv As Integer = CInt(Fix(pt / 100 * 200))
                        g.DrawImage(Screens.Images.GetImage("ギルド影響力バー"), x + 70, y + 118 + i * 37, New Rectangle(0, 0, lv, 18), GraphicsUnit.Pixel)
                        Helpers.DrawAlignedText(g, pt, fontn, New RectangleF(x + 268, y + 118 + i * 37, 28, 18), Color.White, StringAlignment.Far, StringAlignment.Far, False)
                        Helpers.DrawAlignedText(g, Screens.Islands.GetAllocationCurrent(n, i).ToString("#,0"), fontn, New RectangleF(x + 90, y + 100 + i * 37, 200, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Next
                    Helpers.DrawAlignedText(g, Screens.Islands.GetVillageValue(n), fontn, New RectangleF(x + 245, y + 290, 28, 26), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                    Dim pt2 As Integer = Screens.Islands.GetVillageStage(n)
                    ' One 15-pixel star per stage, laid left to right: stages 1–4 are bronze, 5–8
                    ' silver and 9 and up gold, so stage 6 draws four bronze then two silver stars
                    ' ending at x+115.
                    For i As Integer = 1 To pt2
                        If i <= 4 Then
                            g.DrawImage(Screens.Images.GetImage("星Bronze15"), x + 40 + (i - 1) * 15, y + 290, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                        Else
                            If i <= 8 Then
                                g.DrawImage(Screens.Images.GetImage("星Silver15"), x + 40 + (i - 1) * 15, y + 290, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                            Else
                                g.DrawImage(Screens.Images.GetImage("星Gold15"), x + 40 + (i - 1) * 15, y + 290, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                            End If
                        End If
                    Next


                    Dim dp As PairRecord = Screens.ShipItems.GetIslandPosition(n)
                    y = 360
                    g.DrawImage(Screens.Images.GetImage("ミニマップ"), x, y, New Rectangle(0, 0, 250, 150), GraphicsUnit.Pixel)
                    ' Maps the island's world position to minimap pixels by removing an offset and
                    ' dividing by 20; for example, a position of (3000, 500) becomes (140, 20)
                    ' before m_Sub adjusts it.
                    Dim m_x As Integer = (dp.Width - 200) \ 20 '座標の調整
                    Dim m_y As Integer = (dp.Height - 100) \ 20 '座標の調整

                    Dim temp As String = m_Sub(m_x, m_y)
                    g.DrawImage(Screens.Images.GetImage(temp), m_x + x, m_y + y, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)

                Case "船"

                    ' Ship, part, goods and crew item categories share one pattern: a 56x56 frame
                    ' at the pane origin with the item's image inset by 3 pixels.
                    x = CInt(Screens.Tables.GetLayoutValue(cState & "情報") + 50) 'ItemListUIの幅を足す
                    If num <= 0 Then Exit Select
                    g.DrawImage(Screens.Images.GetImage("枠船アイテム"), x, y, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    g.DrawImage(Screens.Images.GetImage(Screens.TradeGoods.GetShipShape(num)), x + 3, y + 3, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)

                Case "強化設計図"
                Case "船装備"

                    x = CInt(Screens.Tables.GetLayoutValue(cState & "情報") + 50) 'ItemListUIの幅を足す
                    If num <= 0 Then Exit Select
                    g.DrawImage(Screens.Images.GetImage("枠船アイテム"), x, y, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    g.DrawImage(Screens.Images.GetImage(Screens.TradeGoods.GetShipPart(num)), x + 3, y + 3, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                Case "特産品", "積荷", "暴落"

                    x = CInt(Screens.Tables.GetLayoutValue(cState & "情報") + 50) 'ItemListUIの幅を足す
                    If num <= 0 Then Exit Select
                    g.DrawImage(Screens.Images.GetImage("枠特産品"), x, y, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    g.DrawImage(Screens.Images.GetImage(Screens.Islands.GetGoodName(num)), x + 3, y + 3, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)

                Case "遺跡"
                Case "ギルド"
                Case "ライバル"
                    ' Rival fleets are drawn as cards in a grid of three per row, 150 pixels apart
                    ' across and 180 pixels down, so the fifth ship (n = 4) lands in column 1 of
                    ' row 1, at y = 190. An empty fleet leaves only the backdrop.
                    Dim lc As Collection = Screens.Crew.GetRivalFleet(num)
                    Dim n As Integer = 0
                    If lc.Count <= 0 Then Exit Select
                    For Each d As RecordEntry In lc
                        x = CInt(Screens.Tables.GetLayoutValue(cState & "情報") + 50 + (n Mod 3) * 150) 'ItemListUIの幅を足す
                        y = 10 + (n \ 3) * 180

                        g.DrawImage(Screens.Images.GetImage("船情報"), x, y, New Rectangle(0, 0, 120, 160), GraphicsUnit.Pixel)

                        With d
                            Helpers.DrawAlignedText(g, .Title, fontm, New RectangleF(x + 2, y + 3, 116, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                            g.DrawImage(Screens.Images.GetImage(.Summary), x + 7, y + 27, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                            Helpers.DrawAlignedText(g, .Rank, fontn, New RectangleF(x + 80, y + 29, 30, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Helpers.DrawAlignedText(g, 100, fontn, New RectangleF(x + 65, y + 65, 40, 18), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                            g.DrawImage(Screens.Images.GetImage("耐久バー"), x + 10, y + 10 + 72, New Rectangle(0, 0, 100, 9), GraphicsUnit.Pixel)

                            ' The cargo frame, image, cost and weight are drawn only when the
                            ' ship's Category holds an image key.
                            If .Category <> "" Then
                                g.DrawImage(Screens.Images.GetImage("枠特産品"), x + 4, y + 76 + 24, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                                g.DrawImage(Screens.Images.GetImage(.Category), x + 8, y + 80 + 24, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                                Helpers.DrawAlignedText(g, .Cost, fontm, New RectangleF(x + 75, y + 105, 40, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(g, .Weight, fontm, New RectangleF(x + 75, y + 131, 40, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            End If

                            ' The ordinal badge key is built from the 1-based position in the
                            ' fleet, so it follows collection order, not any ID.
                            g.DrawImage(Screens.Images.GetImage(n + 1 & "番艦"), x + 4, y + 24, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        End With
                        n += 1
                    Next

                Case "航海士"

                    x = CInt(Screens.Tables.GetLayoutValue(cState & "情報") + 50) 'ItemListUIの幅を足す
                    If num <= 0 Then Exit Select
                    ' This case draws through Screens.DrawShipCard into Disp and the parts box,
                    ' not through the local Graphics.
                    Screens.DrawShipCard(Disp, cShipPartsList, num)

                Case "航海士アイテム"

                    x = CInt(Screens.Tables.GetLayoutValue(cState & "情報") + 50) 'ItemListUIの幅を足す
                    If num <= 0 Then Exit Select
                    g.DrawImage(Screens.Images.GetImage("枠航海士アイテム"), x, y, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    g.DrawImage(Screens.Images.GetImage(Screens.Ships.GetCrewItemImage(num)), x + 3, y + 3, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)

                Case "イベント"
                Case Else
                    Exit Select

            End Select
        End Using
        ' Fonts are created on every call and disposed here after drawing finishes.
        Disp.Refresh()
        fontn.Dispose()
        fontb.Dispose()
        fontm.Dispose()
    End Sub
    ''' <summary>
    ''' Loads the grid for the current category; the key "&lt;category&gt;情報" supplies the column
    ''' headers here and the pane offset in Disp_Refresh, so both need a matching layout entry. An
    ''' unrecognised category yields an empty list.
    ''' </summary>
    Private Sub Set_Info()
        Dim obj As ArrayList
        Dim head As String = cState & "情報"

        Select Case cState
            Case "島"
                obj = Screens.Islands.GetVillageRows()
            Case "船"
                obj = Screens.TradeGoods.GetShapeRows()
            Case "強化設計図"
                obj = Screens.TradeGoods.GetBlueprintRows()
            Case "船装備"
                obj = Screens.TradeGoods.GetPartRows()
                ' Parts and crew items are re-sorted on column 4 before display; the other
                ' categories keep the order their source returns.
                Helpers.SortListWithDuplicates(obj, 4, False)
            Case "特産品"
                obj = Screens.Islands.GetActiveListingRows()
            Case "遺跡"
                obj = Screens.Islands.GetRuinReport()
            Case "ギルド"
                obj = Screens.Calendar.BuildTerritoryRows()
            Case "ライバル"
                obj = Screens.Crew.GetRivalRows()
            Case "航海士"
                obj = Screens.Ships.GetCrewRows()
            Case "航海士アイテム"
                obj = Screens.Ships.GetCrewItemRows()
                Helpers.SortListWithDuplicates(obj, 4, False)
            Case "積荷"
                obj = Screens.Crew.GetCargoRows()
            Case "暴落"
                obj = Screens.Islands.GetVoyageReport()
            Case "イベント"
                obj = Screens.Game.GetRecordRows()
            Case Else
                obj = New ArrayList

        End Select

        ' Clears any detail left from the previous category before the new rows appear.
        Disp_Clear()

        ' With no rows the grid is hidden rather than shown empty, leaving only the backdrop.
        If obj.Count > 0 Then
            cList.LoadGrid(Screens.Tables.GetHeaders(head), obj, True)
            cList.Visible = True
        Else
            cList.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Hides the grid and draws the player statistics into a bordered translucent box: data1 fills
    ''' the left column and data2 the right, one 20-pixel row per array slot, with two progress bars
    ''' laid over the left column.
    ''' </summary>
    Private Sub Set_Profile()
        Dim fontn As New Font("MS UI Gothic", 14)
        Disp_Clear()
        cList.Visible = False
        Dim data1(21) As String
        Dim data2(20) As String
        Dim buf As Integer

        '値作成
        data1(0) = Screens.Game.PlayerName & " Lv" & Screens.Game.Level
        data1(1) = "経験値 " & Screens.Game.Fame
        ' Slots 2 to 6 hold the five regions, indexed 0 to 4 by casting i - 2 to the region
        ' enumeration.
        For i As Integer = 2 To 6
            data1(i) = Screens.Calendar.GetRegionName(CType(i - 2, GuildManager.RegionId)) & " " & Screens.Calendar.GetRegionLevel(CType(i - 2, GuildManager.RegionId)) & "GP"
        Next
        ' Without a base, slot 8 is never set and slot 7 reads as having no base.
        If Screens.TradeGoods.HasBase() Then
            data1(7) = "造船Lv" & Screens.TradeGoods.GetShipyardLevel()
            data1(8) = " 経験値 " & Screens.TradeGoods.GetShipyardExp()
        Else
            data1(7) = "拠点なし"
        End If
        data1(9) = "訪れた島の数　" & Screens.Islands.CountRecruitedVillages()
        data1(10) = "取り扱った特産品数 " & Screens.Islands.CountSuppliedListings()
        data1(11) = "総売り上げ " & Screens.Islands.GetDayCounter()
        data1(12) = "発掘完了遺跡数 " & Screens.Islands.CountCompletedRuins()
        data1(13) = "海戦ポイント " & Screens.TradeGoods.GetBattlePoints()
        data1(14) = "海戦勝利数 " & Screens.TradeGoods.GetBattleWins()
        data1(15) = "海戦引き分け数 " & Screens.TradeGoods.GetBattleDraws()
        data1(16) = "海戦負け数 " & Screens.TradeGoods.GetBattleLosses()
        data1(17) = "依頼成功回数 " & Screens.Calendar.SumSecondBonus()
        data1(18) = "依頼失敗回数 " & Screens.Calendar.SumThirdBonus()
        data1(19) = "依頼キャンセル回数 " & Screens.Calendar.SumFirstBonus()
        data1(20) = "総航行距離　" & Screens.Game.GetSailors()
        data1(21) = "総消費行動力　" & Screens.Game.GetGoods()

        Dim text() As String = {"船団の最大所持船数", "交易人数", "冒険人数", "調査人数", "発掘人数", "計略人数", "訓練人数", "最大依頼請負数"}
        ' Eight upgrade lines fill slots 0 to 7, indexed by casting i to the upgrade enumeration;
        ' only the first, the fleet size, takes the ship counter "隻" and the rest take "枠".
        For i As Integer = 0 To text.Count - 1
            data2(i) = text(i) & " " & Screens.Game.GetUpgradeLevel(CType(i, GameState.UpgradeKind))
            If i = 0 Then
                data2(i) = data2(i) & "隻"
            Else
                data2(i) = data2(i) & "枠"
            End If
        Next
        ' Season figures start at slot 9, and the last entry goes to slot 13 (buf + 4).
        buf = 9
        data2(buf) = "シーズン海戦ポイント　" & Screens.Game.GetSeaPoints()
        data2(buf + 1) = "シーズン航行距離　" & Screens.Game.GetCoins()
        data2(buf + 2) = "シーズン消費行動力　" & Screens.Game.GetMaterials()
        data2(buf + 4) = "シード値　" & Screens.Game.Day

        '描画
        Dim area As New Rectangle(60, 30, 1000, 510)
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Helpers.FillTransparentRectangle(g, area.Location, area.Size, Color.Black, 30)
            Helpers.DrawRectangleBorder(g, area, 1, Color.Gold)
            For i As Integer = 0 To (data1.Count - 1)
                Helpers.DrawAlignedText(g, data1(i), fontn, New Rectangle(area.Left + 10, area.Top + 10 + i * 20, 500, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Next
            For i As Integer = 0 To (data2.Count - 1)
                Helpers.DrawAlignedText(g, data2(i), fontn, New Rectangle(area.Left + 510, area.Top + 10 + i * 20, 500, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Next

            '耐久を描画
            g.DrawImage(Screens.Images.GetImage("耐久バーbase"), 250, area.Top + 10 + 31, New Rectangle(0, 0, 100, 9), GraphicsUnit.Pixel)
            ' Bars sit at x 250, 41 and 161 pixels below the box top, which is the lower half of
            ' left rows 1 (experience) and 7 (shipyard level). The percent value is used directly
            ' as a pixel width on the 100-pixel base bar.
            g.DrawImage(Screens.Images.GetImage("耐久バー"), 250, area.Top + 10 + 31, New Rectangle(0, 0, Screens.Game.GetLevelProgressPercent(), 9), GraphicsUnit.Pixel)

            ' The shipyard bar is drawn under the same base check that filled slots 7 and 8.
            If Screens.TradeGoods.HasBase() Then
                g.DrawImage(Screens.Images.GetImage("耐久バーbase"), 250, area.Top + 10 + 151, New Rectangle(0, 0, 100, 9), GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.GetImage("耐久バー"), 250, area.Top + 10 + 151, New Rectangle(0, 0, Screens.TradeGoods.GetBaseDurabilityPercent(), 9), GraphicsUnit.Pixel)
            End If
        End Using

        Disp.Refresh()

        fontn.Dispose()
    End Sub
    ''' <summary>
    ''' Paints only the backdrop over the whole canvas; callers decide what is drawn after it.
    ''' </summary>
    Private Sub Disp_Clear()
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            g.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)
        End Using
        Disp.Refresh()
    End Sub

    'メニュ関連
    Public Sub ShowProfilePage()
        cState = "プロフィール"
        Set_Profile()
        With Disp
            .BringToFront()
            .Enabled = True
        End With

    End Sub

    ''' <summary>
    ''' Builds the canvas at the owner's size, adds it to the owner, then adds the return button,
    ''' the category buttons, the grid and the parts box as children of Disp, in that order.
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        'BackGround作成
        ReDim cMenu(0)
        cState = ""
        ReDim cState_Sub(13)

        '背景を作る
        Disp = New PictureBox
        ' The backdrop bitmap becomes Disp.Image and is the surface that every later drawing
        ' routine reuses.
        Dim temp As New Bitmap(owner.Width, owner.Height)
        temp.SetResolution(96.012, 96.012)
        Using g As Graphics = Graphics.FromImage(temp)
            g.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(0, 0, temp.Width, temp.Height), GraphicsUnit.Pixel)
        End Using

        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = temp
            .Enabled = False
            .Visible = True

        End With
        owner.Controls.Add(Disp)

        'サブメニュ
        Dim l_x As Integer() = {0, 0, 0, 0, 1, 2, 1, 0, 1, 2, 2, 1, 1, 2}
        Dim l_y As Integer() = {0, 1, 3, 4, 3, 0, 0, 2, 4, 1, 2, 1, 2, 3}
        Dim text() As String = {"プロフィール", "島", "船", "強化設計図", "船装備", "特産品", "遺跡", "ギルド", "ライバル", "積荷", "暴落", "航海士", "航海士アイテム", "イベント"}
        ' The return button reports its label to CloseCheck, which only reacts to "港に戻る".
        cMenu(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.なし, 0)
        With cMenu(0)
            .set_button(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, 7, 1, "港に戻る")
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = "港に戻る"
            AddHandler cMenu(0).pub_Click, AddressOf CloseCheck
        End With
        Disp.Controls.Add(cMenu(0))


        'サブメニュ（状態表示用）
        For i As Integer = 0 To cState_Sub.Count - 1
            cState_Sub(i) = New MenuButton(New Point(130 + i * (50 + 10), 575), New Size(50, 50), MenuButton.ButtonStyle.なし, 0)
            With cState_Sub(i)
                .set_button(Disp.Image, Screens.Images.GetImage("情報リストbase"), Screens.Images.GetImage("情報リストover"), 50, 50, l_x(i), l_y(i), text(i))
                .Visible = True
                .Enabled = True
                .Tag = text(i)
                AddHandler cState_Sub(i).pub_Click, AddressOf p_Click
            End With
            Disp.Controls.Add(cState_Sub(i))
        Next

        '一覧
        With Me
            ' The grid is placed at (10, 10) over the canvas; 26 visible rows of 21 pixels give a
            ' list about 546 pixels tall, above the button row.
            .cList = New GraphicalGridControl(New Point(10, 10), Disp.Image, False)

            With cList
                .CheckEnabled = False
                .MultiSelect = False
                .RowHeight = 21
                .VisibleRows = 26
                .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
                .Visible = False
            End With
            Disp.Controls.Add(Me.cList)
        End With

        With Me
            cShipPartsList = New PictureBox
            With cShipPartsList
                ' This x offset equals the one Disp_Refresh computes for the crew category, so the
                ' box lines up with that pane.
                .Location = New Point(CInt(Screens.Tables.GetLayoutValue("航海士情報") + 50), 20)
                .Size = New Size(230, 210)
                .Image = New Bitmap(.Size.Width, .Size.Height)
                .Visible = False
                .AllowDrop = True
            End With
            Disp.Controls.Add(cShipPartsList)
        End With

    End Sub

    ''' <summary>
    ''' Ignores clicks while Disp is disabled, and disables it before raising ReturnToPort, so the
    ''' panel stays inert until ShowProfilePage enables it again.
    ''' </summary>
    Private Sub CloseCheck(ByVal txt As String)
        If Disp.Visible = True Then
            If Disp.Enabled = False Then Exit Sub
            Select Case txt
                Case "港に戻る"
                    Disp.Enabled = False
                    RaiseEvent ReturnToPort()
                Case Else
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Stores the clicked label first because Set_Profile, Set_Info and later hover redraws all
    ''' read cState; labels outside both lists change cState without redrawing.
    ''' </summary>
    Private Sub p_Click(ByVal ItemName As String)
        cState = ItemName
        Select Case ItemName
            Case "プロフィール"
                Set_Profile()
            Case "島", "船", "強化設計図", "船装備", "特産品", "遺跡", "ギルド", "ライバル", "航海士", "航海士アイテム", "積荷", "暴落", "イベント"
                Set_Info()
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' When the grid selection is cleared, the pane returns to the bare backdrop and the parts box
    ''' that the crew category uses is hidden.
    ''' </summary>
    Private Sub CrewItemFin() Handles cList.SelectionCleared
        Disp_Refresh(0)
        cShipPartsList.Visible = False
    End Sub

    ''' <summary>
    ''' Reads the hovered row's "ID" column as an integer record number and redraws the detail pane
    ''' for it.
    ''' </summary>
    Private Sub MakeScenario(ByVal row As Integer, ByVal col As Integer) Handles cList.CellHovered
        Dim index As Integer = CInt(cList.GetCellValueByHeader(row, "ID"))
        Disp_Refresh(index)
    End Sub

    ''' <summary>
    ''' Signature of ReturnToPort: it carries no arguments, so the owner learns only that the panel
    ''' asked to return.
    ''' </summary>
    Public Delegate Sub ReturnToPortHandler()
End Class
