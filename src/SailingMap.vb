' A port screen for choosing where to sail. The constructor builds a full-form PictureBox Disp
' with a dock background, two submenu buttons, a hidden grid, a 500x300 chart box pbMap, and an
' off-screen hit-test bitmap pbMapbuf drawn at the same size. ShowMap redraws the header, island,
' fleet, chart and request list, then enables Disp. Moving the mouse over the chart reads the
' hit-test pixel under the cursor and matches it to an island key; for a new match it draws the
' route in red, shows distance, days and danger, and keeps the island id in cIsl. Releasing the
' mouse with cIsl above 0 may ask for confirmation and then raises IslandChosen, and the buttons
' raise SailStarted or Ready; each of these leaves Disp disabled until ShowMap runs again.
Partial Public Class SailingMap
    Private WithEvents Disp As PictureBox
    Private WithEvents cList As GraphicalGridControl
    Private cListDisp As PictureBox
    Private WithEvents pbMap As PictureBox
    ''' <summary>
    ''' Never shown on screen: each island is painted in its own colour, and MouseMove reads pixels
    ''' here at the same coordinates as pbMap.
    ''' </summary>
    Private pbMapbuf As Bitmap
    Private cBtn(2) As MenuButton
    Private WithEvents cMSG As ControlCapture.DialogOverlay
    ''' <summary>
    ''' True while the yes/no overlay is open; DrwMsg spins until the overlay's Closed handler sets
    ''' it back to False.
    ''' </summary>
    Private SMWait As Boolean = False
    Private BMwait As Boolean = False
    Private cDR As String = ""
    ''' <summary>
    ''' Id of the reachable island under the cursor, or 0 for none; cExe only acts when it is above
    ''' 0, so every path that rejects a target resets it to 0.
    ''' </summary>
    Private cIsl As Integer
    Public Event SailStarted As StartedHandler
    Public Event DialogOpening As DialogOpeningHandler
    Public Event DialogClosed As DialogClosedHandler
    Public Event IslandChosen As IslandChosenHandler
    Public Event Ready As ReadyHandler


    ''' <summary>
    ''' Restores the empty chart: it copies the dock image from pbMap's own screen position so the
    ''' background lines up with Disp, then lays the chart image over it.
    ''' </summary>
    Private Sub draw()
        Using gp As Graphics = Graphics.FromImage(pbMap.Image)
            With gp
                '港
                .DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(pbMap.Left, pbMap.Top, 500, 300), GraphicsUnit.Pixel)
                'マップ
                .DrawImage(Screens.Images.GetImage("海図"), 0, 0, New Rectangle(0, 0, 500, 300), GraphicsUnit.Pixel)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Lists the request board in a 250-wide column to the right of the chart. With pbMap at
    ''' (340,80) and 500 wide, that column starts at x 860 and y 190.
    ''' </summary>
    Private Sub plList()
        Dim iData As Collection = Screens.Calendar.BuildFallbackRequestBoard() '受注情報
        '港名をかく
        With Disp
            Using gp As Graphics = Graphics.FromImage(.Image)
                With gp
                    ' Repaints dock background over 250x200 from y 190, which erases the previous
                    ' list before new entries are drawn.
                    .DrawImage(Screens.Images.GetImage("埠頭"), pbMap.Left + pbMap.Width + 20, pbMap.Top + 110, New Rectangle(pbMap.Left + pbMap.Width + 20, pbMap.Top + 110, 250, 200), GraphicsUnit.Pixel)

                    '到着港のクエストについて
                    Dim ptl As Integer = pbMap.Left + pbMap.Width + 20
                    Dim ptw As Integer = 250
                    Dim pth As Integer = 60
                    Dim xi As Integer = 0
                    Const ydis As Integer = 10
                    ' An empty board leaves only the repainted background, and no font is created.
                    If iData.Count > 0 Then
                        Dim dft As New Font("MS UI Gothic", 12)
                        Dim iDc As EightCounterStore
                        Dim tpt As Integer
                        For Each iDc In iData
                            ' Entries are 60 high with a 10 gap, so entry xi starts at 190 +
                            ' 70*xi; for example the third entry (xi 2) starts at y 330.
                            tpt = pbMap.Top + 110 + xi * pth + ydis * xi
                            With iDc
                                Helpers.FillTransparentRectangle(gp, New Point(ptl, tpt), New Size(ptw, pth), Color.Black, 30)

                                ' Reward and term share one baseline at +42, with the term at the
                                ' left and the reward shifted 112 to the right.
                                Helpers.DrawAlignedText(gp, "報酬　" & .Counter04.ToString("#,0") & "GP", dft, New RectangleF(ptl + 112, tpt + 42, ptw, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                Helpers.DrawAlignedText(gp, "期間　" & CStr(.Counter06) & "Turn", dft, New RectangleF(ptl + 2, tpt + 42, ptw, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                ' Counter02 picks the request kind. Kinds with two-line captions
                                ' get a 40-high box so that their vbCrLf line fits above the +42
                                ' row.
                                Select Case CType(.Counter02, GuildManager.RequestKind)
                                    Case GuildManager.RequestKind.売る
                                        Helpers.DrawAlignedText(gp, Screens.Islands.GetGoodsName(.Counter05) & "に安売りをしかけろ", dft, New RectangleF(ptl + 2, tpt + 2, ptw, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                    Case GuildManager.RequestKind.投資
                                        Helpers.DrawAlignedText(gp, Screens.Islands.GetPlaceName(.Counter03) & "へ金貨" & CStr(.Counter08) & "を納入", dft, New RectangleF(ptl + 2, tpt + 2, ptw, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                    Case GuildManager.RequestKind.納品
                                        Helpers.DrawAlignedText(gp, Screens.Islands.GetPlaceName(.Counter03) & "へ" & Screens.Islands.GetGoodsName(.Counter05) & CStr(.Counter08) & "個納入" & vbCrLf & "現在" & CStr(.Counter07) & "個を納入", dft, New RectangleF(ptl + 2, tpt + 2, ptw, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                    Case GuildManager.RequestKind.治安
                                        Helpers.DrawAlignedText(gp, "この島の危険度を" & CStr(.Counter08) & "以下にしろ" & vbCrLf & "現在の危険度" & Screens.Islands.GetDanger(.Counter03), dft, New RectangleF(ptl + 2, tpt + 2, ptw, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                    Case GuildManager.RequestKind.流行
                                        Helpers.DrawAlignedText(gp, Screens.Islands.GetGoodsName(.Counter05) & "を流行させろ", dft, New RectangleF(ptl + 2, tpt + 2, ptw, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                    Case GuildManager.RequestKind.伝達
                                        Helpers.DrawAlignedText(gp, Screens.Islands.GetPlaceName(.Counter03) & "へ手紙を届ける", dft, New RectangleF(ptl + 2, tpt + 2, ptw, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                    Case GuildManager.RequestKind.資材
                                        Helpers.DrawAlignedText(gp, Screens.Islands.GetPlaceName(.Counter03) & "へ資材" & CStr(.Counter08) & "を納入", dft, New RectangleF(ptl + 2, tpt + 2, ptw, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                    Case GuildManager.RequestKind.開拓
                                        Helpers.DrawAlignedText(gp, Screens.Islands.GetPlaceName(.Counter03) & "で金貨" & CStr(.Counter08) & "以上を" & vbCrLf & "売り上げろ(現在の売上 " & CStr(.Counter07) & ")", dft, New RectangleF(ptl + 2, tpt + 2, ptw, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                    Case GuildManager.RequestKind.討伐
                                        Helpers.DrawAlignedText(gp, "この島にいる海賊を討伐するか、" & vbCrLf & "移動させろ", dft, New RectangleF(ptl + 2, tpt + 2, ptw, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                End Select
                            End With
                            xi += 1
                        Next
                        ' Disposed inside the If because the font only exists when there was at
                        ' least one entry.
                        dft.Dispose()
                    End If
                End With
            End Using
        End With
    End Sub

    ''' <summary>
    ''' Order matters: the header and the island and fleet panels are drawn for id 0, the same value
    ''' MouseMove uses when nothing is hovered, before the chart and list. Disp is enabled last,
    ''' undoing the disable done when the screen was left.
    ''' </summary>
    Public Sub ShowMap()
        Screens.DrawHeader(Disp, "")
        Screens.DrawIsland(Disp, 0)
        Screens.DrawFleet(Disp, 0)
        BMwait = True
        Call draw()
        Call plList()
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Builds all controls once. pForm's size fixes Disp's size and the background bitmap, which
    ''' the buttons and grid receive as their backdrop.
    ''' </summary>
    Public Sub New(ByRef pForm As Form)
        Disp = New PictureBox
        With pForm
            '背景
            Dim Img As New Bitmap(.Width, .Height)
            Img.SetResolution(96.012F, 96.012F)
            Using gp As Graphics = Graphics.FromImage(Img)
                With gp
                    ' The dock image is copied 1:1 from its top-left corner, so draw and plList
                    ' can repaint any region by reusing the same source rectangle.
                    .DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(0, 0, Img.Width, Img.Height), GraphicsUnit.Pixel)
                End With
            End Using
            With Disp
                .Location = New Point(0, 0)
                .Size = New Size(pForm.Width, pForm.Height)
                .Image = Img
                .Enabled = False
                .Visible = True
            End With
            pForm.Controls.Add(Disp)

            'Submenu
            Dim tmp() As Integer = {7, 7}
            Dim tmp2() As Integer = {1, 2}
            ' These captions double as the strings SubmenuClick matches, so renaming one means
            ' changing the Select Case there as well.
            Dim buf() As String = {"港に戻る", "確定"}
            ' Buttons sit at y 600, one at the left (x 10) and one at the right (x 1010).
            cBtn(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.中央, 0)
            With cBtn(0)
                .bAryLocate(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, tmp(0), tmp2(0), buf(0))
                .Visible = True
                .Enabled = True
                .AllowDrop = True
                .Tag = buf(0)
                AddHandler cBtn(0).eClick, AddressOf SubmenuClick
            End With
            Disp.Controls.Add(cBtn(0))
            cBtn(1) = New MenuButton(New Point(1010, 600), New Size(100, 25), MenuButton.ButtonStyle.中央, 0)
            With cBtn(1)
                .bAryLocate(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, tmp(1), tmp2(1), buf(1))
                .Visible = True
                .Enabled = True
                .AllowDrop = True
                .Tag = buf(1)
                AddHandler cBtn(1).eClick, AddressOf SubmenuClick
            End With
            Disp.Controls.Add(cBtn(1))

            'クエスト表示パネル
            cList = New GraphicalGridControl(New Point(500, 120), Disp.Image, False)
            With cList
                .CheckEnabled = False
                .MultiSelect = True
                .RowHeight = 21
                .VisibleRows = 11
                .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
                .Visible = False
            End With
            Disp.Controls.Add(cList)

            '海図部
            pbMap = New PictureBox
            ' pbMap starts with a blank bitmap; draw and MouseMove paint into this Image, so the
            ' box must keep its 500x300 size to match pbMapbuf.
            With pbMap
                .Location = New Point(340, 80)
                .Size = New Size(500, 300)
                Dim gv As New Bitmap(.Width, .Height)
                gv.SetResolution(96.012F, 96.012F)
                .Image = gv
                .Visible = True
                .Enabled = True
            End With
            'マップ上の赤線表示に使用(突破済み)
            Disp.Controls.Add(pbMap)

            ' Built at the same 500x300 size and position scale as pbMap, so a MouseMove
            ' coordinate indexes this bitmap directly.
            pbMapbuf = New Bitmap(500, 300)
            Using gp As Graphics = Graphics.FromImage(pbMapbuf)
                gp.DrawImage(Screens.Images.GetImage("海図判定用"), 0, 0, New Rectangle(0, 0, 500, 300), GraphicsUnit.Pixel)
            End Using
        End With
    End Sub

    ''' <summary>
    ''' 港に戻る returns to the port; 確定 stays on this island. Disp stays disabled until ShowMap.
    ''' </summary>
    Private Sub SubmenuClick(ByVal s As String)
        Disp.Enabled = False
        ' Any other string is ignored, yet Disp has already been disabled above.
        Select Case s
            Case "港に戻る"
                RaiseEvent SailStarted()
            Case "確定"
                RaiseEvent Ready()
        End Select
    End Sub

    ''' <summary>
    ''' Ends DrwMsg's wait loop; without this handler the loop would never exit.
    ''' </summary>
    Private Sub drwMsgEnd() Handles cMSG.Closed
        SMWait = False
    End Sub

    ''' <summary>
    ''' A blocking yes/no prompt. It darkens a snapshot of Disp and centers a 640x480 panel on it,
    ''' so a 1280x720 Disp puts the panel at (320,120). It then pumps messages until the overlay
    ''' closes and returns IsConfirmed.
    ''' </summary>
    Private Function DrwMsg(ByVal msg As String, ByVal drawN As Boolean) As Boolean
        Disp.Enabled = False
        RaiseEvent DialogOpening()
        '選択肢の表示位置
        Dim SView As Size
        SView = New Size(640, 480)
        Dim Vb As Point = New Point((Disp.Width - SView.Width) \ 2, (Disp.Height - SView.Height) \ 2)
        Dim gImg As Bitmap = ControlCapture.CaptureToBitmap(Disp)
        Helpers.OverlayColorRectangle(gImg, Vb, SView, Color.Black, 50)
        Helpers.DrawBitmapBorder(gImg, Vb, SView, Color.Gold, 1)
        ' Set before the overlay is created so that a Closed raised during ShowMessage is not
        ' overwritten, which would leave the loop running for ever.
        SMWait = True
        '基底画面にガラス版かけ

        '真ん中のメッセージを表示
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, Vb, SView, gImg, "はい", "いいえ")
        cMSG.ShowMessage(msg, drawN, False, 10, "")
        Application.DoEvents()
        ' Sleeps in 100 ms steps and calls DoEvents so the overlay's buttons still get input while
        ' this method holds the call stack.
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While SMWait = True
        Application.DoEvents()
        ' The answer is read before ReleaseBitmap and before the reference is cleared.
        Dim rtn As Boolean = cMSG.IsConfirmed()
        gImg.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        ' Clearing the WithEvents field also unhooks drwMsgEnd from this overlay.
        cMSG = Nothing
        RaiseEvent DialogClosed()
        Disp.Enabled = True
        Return rtn
    End Function

    Private Sub pbMap_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles pbMap.MouseLeave
        ' Leaving the chart drops the target, so a mouse release outside it cannot start a voyage.
        cIsl = 0
    End Sub
    Private Sub pbMap_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles pbMap.MouseEnter
        pbMap.Focus()
    End Sub
    ''' <summary>
    ''' Hit-tests the hit-test pixel under the cursor and redraws only when the target island
    ''' changes. A black pixel clears the selection; any other unmatched colour leaves everything as
    ''' it was.
    ''' </summary>
    Private Sub pbMap_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbMap.MouseMove
        ' GetPixel throws for coordinates outside the bitmap, and captured mouse moves can report
        ' them.
        If e.X < 0 OrElse e.Y < 0 OrElse e.X >= pbMapbuf.Width OrElse e.Y >= pbMapbuf.Height Then Exit Sub
        Dim gbx As Color = pbMapbuf.GetPixel(e.X, e.Y)
        Dim btd As Collection = Screens.ShipItems.GetIslandKeys()
        ' Turns the colour into six uppercase hex digits, for example R 255, G 0, B 16 gives
        ' "FF0010", which is compared with each island key's Path.
        Dim gbs As String = String.Format("{0:X2}{1:X2}{2:X2}", gbx.R, gbx.G, gbx.B)
        Dim nyx As Boolean = False
        Dim lDot As New Rectangle
        With lDot
            '次の視点の島のworldDotの位置
            .Location = New Point(pbMap.Left + pbMap.Width + 20, pbMap.Top)
            .Size = New Size(250, 100)
        End With

        Dim kd As PairRecord
        '次の島の検索(移動可能な島がひっかかるとTRUE)
        For Each kd In btd
            With kd
                If .Path = gbs Then
                    ' Hovering the island already selected, or the current island, stops the
                    ' search with nyx False, so nothing is redrawn and cIsl keeps its value.
                    If cIsl = .Id OrElse .Id = Screens.Game.CurrentIsland Then
                        Exit For
                    Else
                        cIsl = .Id
                        nyx = True 'TRUEの場合は線を書く
                    End If
                    Exit For
                End If
            End With
        Next kd
        If nyx Then
            ' Route points are stored with the lower id in Power and the higher id in Speed, so
            ' the pair is ordered first; cIsl 5 from island 2 gives i 2, j 5.
            Dim i As Integer = cIsl
            Dim j As Integer = Screens.Game.CurrentIsland
            If i > j Then
                i = Screens.Game.CurrentIsland
                j = cIsl
            End If
            Dim ary As Collection = Screens.ShipItems.GetRoutePoints()
            ' X of -1 marks that the route's first point has not been met yet.
            Dim p1 As New Point(-1, -1) '前方座標
            Dim p2 As New Point(0, 0) '後方座標
            Dim d As Integer = 0 '航行距離の算出用
            Dim p3 As New Point '直前の座標
            Using gp = Graphics.FromImage(pbMap.Image)
                With gp
                    .DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(pbMap.Left, pbMap.Top, 500, 300), GraphicsUnit.Pixel)
                    .DrawImage(Screens.Images.GetImage("海図"), 0, 0, New Rectangle(0, 0, 500, 300), GraphicsUnit.Pixel)
                End With
                Dim gg As Ratings
                With gp
                    ' Matching points are taken in collection order. The first only sets the
                    ' start, and each later one adds the world distance from the previous point
                    ' and draws a segment.
                    For Each gg In ary
                        With gg
                            If .Power = i AndAlso .Speed = j Then
                                If p1.X >= 0 Then
                                    ' d is an Integer, so each new total is rounded back to a
                                    ' whole number. Moving from (2700,1600) to (3000,2000) adds
                                    ' 500.
                                    d += System.Math.Sqrt(System.Math.Pow(System.Math.Abs(p3.X - .Magic), 2) + System.Math.Pow(System.Math.Abs(p3.Y - .Luck), 2))
                                    p3.X = .Magic
                                    p3.Y = .Luck
                                    ' World to chart pixels: subtract (200,100) and divide by 10,
                                    ' so (2700,1600) becomes (250,150) and (3000,2000) becomes
                                    ' (280,190).
                                    p2.X = (.Magic - 200) \ 10
                                    p2.Y = (.Luck - 100) \ 10

                                    gp.DrawLine(Pens.Red, p1, p2)
                                    p1 = p2
                                Else
                                    p1.X = (.Magic - 200) \ 10
                                    p1.Y = (.Luck - 100) \ 10
                                    p3.X = .Magic
                                    p3.Y = .Luck
                                End If
                            End If
                        End With
                    Next
                End With
            End Using

            pbMap.Refresh()

            Screens.DrawIsland(Disp, cIsl)
            Screens.DrawFleet(Disp, cIsl)

            Dim pSpd As Integer = Screens.TradeGoods.GetFleetSpeed()
            Dim gFont As New Font("MS UI Gothic", 12)
            ' kk is d divided by fleet speed rounded up, and h is kk/12 rounded up. With d 500 and
            ' speed 6, kk is 84 and h is 7.
            Dim kk As Integer = d \ pSpd
            If d Mod pSpd > 0 Then kk += 1
            Dim h As Integer = kk \ 12
            If kk Mod 12 > 0 Then h += 1

            Using gp As Graphics = Graphics.FromImage(Disp.Image)
                '港
                gp.DrawImage(Screens.Images.GetImage("埠頭"), lDot.Left, lDot.Top, lDot, GraphicsUnit.Pixel)

                Helpers.FillTransparentRectangle(gp, lDot.Location, lDot.Size, Color.Black, 30)
                Helpers.DrawRectangleBorder(gp, lDot, 1, Color.Gold)

                Helpers.DrawAlignedText(gp, "航行距離 " & CStr(d), gFont, New Rectangle(lDot.Left + 2, lDot.Top + 2, lDot.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(gp, "船団速度 " & CStr(pSpd) & "ノット", gFont, New Rectangle(lDot.Left + 2, lDot.Top + 22, lDot.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(gp, "航行日数 " & CStr(h) & "日", gFont, New Rectangle(lDot.Left + 2, lDot.Top + 42, lDot.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                ' Danger depends on kk: up to 80 is tiny, 81 to 90 small, up to 110 medium, up to
                ' 130 large. Above 130 the target is dropped, so kk 84 shows small.
                If kk <= 80 Then
                    Helpers.DrawAlignedText(gp, "危険度 極小", gFont, New Rectangle(lDot.Left + 2, lDot.Top + 62, lDot.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                ElseIf kk <= 90 Then
                    Helpers.DrawAlignedText(gp, "危険度 小", gFont, New Rectangle(lDot.Left + 2, lDot.Top + 62, lDot.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                ElseIf kk <= 110 Then
                    Helpers.DrawAlignedText(gp, "危険度 中", gFont, New Rectangle(lDot.Left + 2, lDot.Top + 62, lDot.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                ElseIf kk <= 130 Then
                    Helpers.DrawAlignedText(gp, "危険度 大", gFont, New Rectangle(lDot.Left + 2, lDot.Top + 62, lDot.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Else
                    cIsl = 0
                    Helpers.DrawAlignedText(gp, "航行不可", gFont, New Rectangle(lDot.Left + 2, lDot.Top + 62, lDot.Width, 20), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                End If

                ' With no ships the info is still shown, but cIsl is cleared so a mouse release
                ' does nothing.
                If Screens.TradeGoods.GetShipCount() = 0 Then
                    Helpers.DrawAlignedText(gp, "船がありません", gFont, New Rectangle(lDot.Left + 2, lDot.Top + 82, lDot.Width, 20), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                    cIsl = 0
                End If
            End Using

            gFont.Dispose()
            Disp.Refresh()
        Else
            ' Black on the hit-test map clears the chart, the info panel, cIsl and the island and
            ' fleet panels.
            If Not nyx AndAlso gbs = "000000" Then
                Using gp = Graphics.FromImage(pbMap.Image)
                    With gp
                        '港
                        .DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(pbMap.Left, pbMap.Top, 500, 300), GraphicsUnit.Pixel)
                        '海図
                        .DrawImage(Screens.Images.GetImage("海図"), 0, 0, New Rectangle(0, 0, 500, 300), GraphicsUnit.Pixel)
                    End With
                End Using

                Using gp = Graphics.FromImage(Disp.Image)
                    gp.DrawImage(Screens.Images.GetImage("埠頭"), lDot.Left, lDot.Top, lDot, GraphicsUnit.Pixel)
                End Using
                Disp.Refresh()

                cIsl = 0
                pbMap.Refresh()
                Screens.DrawIsland(Disp, 0)
                Screens.DrawFleet(Disp, 0)
                Disp.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fires on mouse release over the chart and only acts when MouseMove left a valid target in
    ''' cIsl.
    ''' </summary>
    Private Sub cExe(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbMap.MouseUp
        If cIsl > 0 Then
            Dim rPos As Boolean = False
            ' Copied first because DrwMsg pumps messages, and MouseMove or MouseLeave can change
            ' or clear cIsl while the prompt is open.
            Dim rIsl As Integer = cIsl
            ' If any ship lacks a captain, the player must confirm before sailing; otherwise the
            ' voyage goes ahead at once.
            If Not Screens.TradeGoods.HasAllCaptains() Then
                '乗員がいない
                Dim MsName As String = "艦長がいない船がありますが、出航しますか？"
                If DrwMsg(MsName, True) Then
                    rPos = True
                End If
            Else
                rPos = True
            End If
            If rPos Then
                Disp.Enabled = False
                ' With the autocoin setting on, 25 per crew member is charged before leaving, so
                ' 12 crew costs 300.
                If CBool(Screens.Settings("autocoin")) Then
                    Screens.Game.ChargeCost(Screens.Game.CrewCount * 25)
                End If
                RaiseEvent IslandChosen(rIsl)
            End If
        End If
    End Sub

    ''' <summary>
    ''' All handlers take no arguments except IslandChosenHandler, which receives the destination id
    ''' taken from cIsl.
    ''' </summary>
    Public Delegate Sub StartedHandler()
    Public Delegate Sub DialogOpeningHandler()
    Public Delegate Sub DialogClosedHandler()
    Public Delegate Sub ReadyHandler()
    Public Delegate Sub IslandChosenHandler(ByVal NextIsland As Integer)

End Class
