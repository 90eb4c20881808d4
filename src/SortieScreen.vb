' Runs the sortie screen, where the player picks one of up to eight pirate fleets and pays action
' points to attack it. The constructor lays a picture box over the whole form and fills it with
' two menu buttons, an info bar, a map of pirate icons, a detail panel and ten item slots. ShowMap
' must then be called to draw the current game state and enable input. Hovering an icon redraws
' the detail panel, and clicking it stores a 1-based slot that Stamina turns into _canSail and
' _notice. The confirm button reads those two fields and either raises Sortie or shows a modal
' message through ShowConfirm.
Option Strict On
Option Explicit On

Partial Public Class SortieScreen

    #Region "フィールド変数"

    ''' <summary>
    ''' Background of the whole screen and parent of every other control here. It stays disabled
    ''' from construction until ShowMap, while a dialog is open, and after either menu button acts.
    ''' </summary>
    Public WithEvents MainPicture As PictureBox
    Private _infoBar As PictureBox
    Private _mapPanel As PictureBox
    ''' <summary>
    ''' 1-based slot of the chosen pirate, which is the icon's Tag plus 1. Shoki sets it to -1 for
    ''' no choice, and Stamina treats any value not above 0 as nothing selected.
    ''' </summary>
    Protected _selectedSlot As Integer
    ''' <summary>
    ''' Index 0 is the return button and index 1 is the confirm button.
    ''' </summary>
    Private _buttons(1) As MenuButton
    Private _detailPanel As PictureBox
    ''' <summary>
    ''' Eight map icons; each Tag holds the 0-based index that the mouse handlers read.
    ''' </summary>
    Private _pirateIcons(7) As PictureBox
    ''' <summary>
    ''' Ten item slots; slot i consumes item number 160 + i.
    ''' </summary>
    Private _staminaItems(9) As PictureBox
    ''' <summary>
    ''' Declared WithEvents so that srEndMSG is attached to each new overlay and detached when the
    ''' field is set to Nothing.
    ''' </summary>
    Private WithEvents cMSG As ControlCapture.DialogOverlay
    ''' <summary>
    ''' ShowConfirm's wait loop spins while this is True, and only srEndMSG clears it.
    ''' </summary>
    Private _waiting As Boolean = False
    ''' <summary>
    ''' Only Stamina sets this True, and only when action points suffice and a slot is selected.
    ''' </summary>
    Protected _canSail As Boolean = False
    ''' <summary>
    ''' Reason shown by ShowConfirm when the confirm button is refused.
    ''' </summary>
    Private _notice As String = ""
    Private Const IconSize As Integer = 48

    #End Region


    #Region "イベント"

    Public Delegate Sub ConfirmHandler()
    Public Delegate Sub OpeningHandler()
    Public Delegate Sub ClosedHandler()
    Public Delegate Sub SortieHandler(ByVal clShip As Microsoft.VisualBasic.Collection, ByVal cPirate As StatBlock, ByVal clPirate As Microsoft.VisualBasic.Collection)

    ''' <summary>
    ''' The return button raises Confirmed and a successful confirm raises Sortie. DialogOpening and
    ''' DialogClosed surround each ShowConfirm call so the owner can react while the overlay is up.
    ''' </summary>
    Public Event Confirmed As ConfirmHandler
    Public Event DialogOpening As OpeningHandler
    Public Event DialogClosed As ClosedHandler
    Public Event Sortie As SortieHandler

    #End Region


    #Region "メソッド"

    ' メッセージ表示する
    Protected Function ShowConfirm(ByVal strMSG As String, ByVal YesorNo As Boolean) As Boolean

        MainPicture.Enabled = False

        ' 画面再描画開始
        RaiseEvent DialogOpening()

        Dim bg As Bitmap
        Dim ptPos As Point
        Dim szFrame As Size

        ' メッセージ表示
        szFrame = New Size(640, 480)
        ' Centres the 640x480 frame. For example, on a 1280x720 picture the frame starts at
        ' ((1280-640)\2, (720-480)\2) = (320, 120).
        ptPos = New Point((MainPicture.Width - szFrame.Width) \ 2, (MainPicture.Height - szFrame.Height) \ 2)
        ' A snapshot of the current screen, dimmed and framed inside the box, becomes the
        ' overlay's backdrop.
        bg = ControlCapture.CaptureToBitmap(MainPicture)
        Helpers.OverlayColorRectangle(bg, ptPos, szFrame, Color.Black, 50)
        Helpers.DrawBitmapBorder(bg, ptPos, szFrame, Color.Gold, 1)
        ' Set before the overlay exists, so a Closed event raised at any later point ends the
        ' loop.
        _waiting = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, ptPos, szFrame, bg, "はい", "いいえ")
        cMSG.ShowMessage(strMSG, YesorNo, False, 10, "")

        Application.DoEvents()

        ' Polls every 100 ms and pumps messages so the overlay can be clicked. It returns only
        ' after cMSG.Closed runs srEndMSG.
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While _waiting

        Application.DoEvents()

        ' The answer is read before the overlay is released and cleared.
        ShowConfirm = cMSG.IsConfirmed()

        ' 継続後処理
        bg.Dispose()
        MainPicture.BringToFront()
        cMSG.ReleaseBitmap()
        ' Clearing the WithEvents field also unhooks srEndMSG from this overlay.
        cMSG = Nothing

        RaiseEvent DialogClosed()

        MainPicture.Enabled = True

    End Function


    ' 行動力表示を更新する
    Private Sub Stamina()

        ' A new font is made on each call and disposed at the end.
        Dim maru As New Font("MS UI Gothic", 12)


        ' 初期化
        _canSail = False
        _notice = ""


        ' 行動力表示
        Using grp As Graphics = Graphics.FromImage(_infoBar.Image)


            ' The source rectangle equals the bar's own bounds, so the piece of background drawn
            ' here lines up with the screen behind the bar. It is then darkened and bordered.
            grp.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(_infoBar.Left, _infoBar.Top, _infoBar.Width, _infoBar.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(grp, New Point(0, 0), New Size(_infoBar.Width, _infoBar.Height), Color.Black, 30)
            Helpers.DrawBorder(grp, _infoBar.Width, _infoBar.Height, 1, Color.Gold)

            ' 必要行動力の表示
            If Screens.Game.ActionPoints >= Screens.Game.GetCapacityLevel(GameState.CapacityKind.Sortie) Then
                _canSail = True
                Helpers.DrawAlignedText(grp, "必要行動力 = " & Screens.Game.GetCapacityLevel(GameState.CapacityKind.Sortie), maru, New RectangleF(2, 2, _infoBar.Width, _infoBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(grp, "必要行動力 = " & Screens.Game.GetCapacityLevel(GameState.CapacityKind.Sortie), maru, New RectangleF(2, 2, _infoBar.Width, _infoBar.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                _notice = "行動力が足りません"
            End If


            ' メニュー文言
            If _selectedSlot > 0 Then
                Helpers.DrawAlignedText(grp, "確定を押すと海賊船団へ向けて出航します", maru, New RectangleF(142, 2, _infoBar.Width, _infoBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                _canSail = False
                _notice = Helpers.JoinMessage(_notice, "")
                Helpers.DrawAlignedText(grp, "討伐する海賊船を選んでください", maru, New RectangleF(142, 2, _infoBar.Width, _infoBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If

        End Using

        ' Repaints the bar so the changes drawn into its bitmap appear.
        _infoBar.Refresh()


        ' メモリ解放
        maru.Dispose()

    End Sub


    '初期化
    Private Sub Shoki()

        ' 背景
        Screens.DrawHeader(MainPicture, "埠頭")

        ' 初期化
        _canSail = False
        ' -1 means no selection, so the Dsp_ShipDetail call below looks up slot 0.
        _selectedSlot = -1
        _notice = ""

        ' 海賊の描画
        Dim i As Integer
        ' Icon i shows pirate slot i + 1. Icons for empty slots are hidden and so get no mouse
        ' events.
        For i = 0 To 7
            If Screens.TradeGoods.HasPirate(i + 1) = True Then
                Using grp As Graphics = Graphics.FromImage(_pirateIcons(i).Image)

                    ' Draws the map image under the icon, shifted by -1 with a 49x49 source, so
                    ' the icon's background matches the map panel around it.
                    grp.DrawImage(Screens.Images.GetImage("島周辺"), -1, -1, New Rectangle(_pirateIcons(i).Left, _pirateIcons(i).Top, 49, 49), GraphicsUnit.Pixel)
                    grp.DrawImage(Screens.Images.GetImage(Screens.TradeGoods.GetPirateImageName(i + 1)), 0, 0, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                End Using
                _pirateIcons(i).Refresh()
                _pirateIcons(i).Visible = True
            Else
                ' 海賊がいない場合
                _pirateIcons(i).Visible = False
            End If
        Next

        ' 艦隊情報の描画
        Dsp_ShipDetail(_selectedSlot)

        ' ボタン表示
        Stamina()
        _mapPanel.Visible = True
        _detailPanel.Visible = True
        Screens.DrawActionPoints(_staminaItems)


    End Sub


    ' 海賊の艦隊の情報を描画する
    Private Sub Dsp_ShipDetail(ByVal IDX As Integer)

        ' IDX is 0-based. The panel is always cleared, but text is drawn only when slot IDX + 1
        ' holds a pirate.
        Using grp As Graphics = Graphics.FromImage(_detailPanel.Image)

            grp.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(_detailPanel.Left, _detailPanel.Top, _detailPanel.Width, _detailPanel.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(grp, New Point(0, 0), New Size(_detailPanel.Width, _detailPanel.Height), Color.Black, 30)
            Helpers.DrawBorder(grp, _detailPanel.Width, _detailPanel.Height, 1, Color.Gold)

            If Screens.TradeGoods.HasPirate(IDX + 1) = True Then

                Dim maru As New Font("MS UI Gothic", 12)

                ' 海賊名
                Helpers.DrawAlignedText(grp, "海賊船団", maru, New RectangleF(2, 2, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)


                ' 艦隊の基本情報
                Dim data As CaptainRecord = Screens.TradeGoods.GetPirateRecord(IDX + 1, "")
                Dim i As Integer

                ' Value(0) is the star count, and stars 1-4 are bronze, 5-8 silver and the rest
                ' gold. For example, 5 gives bronze stars at x = 80, 100, 120, 140 and a silver
                ' one at x = 160.
                Dim gouken As Integer = CInt(data.Value(0))
                For i = 0 To gouken - 1

                    If i < 4 Then
                        grp.DrawImage(Screens.Images.GetImage("星bronze15"), 80 + i * 20, 2, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                    ElseIf i < 8 Then
                        grp.DrawImage(Screens.Images.GetImage("星silver15"), 80 + i * 20, 2, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                    Else
                        grp.DrawImage(Screens.Images.GetImage("星gold15"), 80 + i * 20, 2, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                    End If

                Next

                ' Value(1) and Value(2) are drawn as the second and third lines, at y = 20 and y =
                ' 40.
                Helpers.DrawAlignedText(grp, data.Value(1), maru, New RectangleF(2, 20, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(grp, data.Value(2), maru, New RectangleF(2, 40, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)


                ' 武装の種類
                For i = 3 To 8

                    If data.Value(i) <> "" Then
                        Helpers.DrawAlignedText(grp, data.Value(i), maru, New RectangleF(2 + ((i - 3) Mod 2) * 150, 60 + ((i - 3) \ 2) * 20, 150, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End If

                Next

                ' メモリ解放
                maru.Dispose()

            End If

        End Using

        ' Repaints after every call, including the cleared-only case.
        _detailPanel.Refresh()

    End Sub


    #End Region


    ''' <summary>
    ''' Builds the whole control tree once, with each child positioned inside MainPicture. Nothing
    ''' takes input until ShowMap enables MainPicture.
    ''' </summary>
    Public Sub New(ByRef Disp As Form)

        Dim i As Integer
        Dim bm As Bitmap

        ' パネルの作成
        MainPicture = New PictureBox
        bm = New Bitmap(Disp.Width, Disp.Height)
        bm.SetResolution(96.012F, 96.012F)
        Using gr As Graphics = Graphics.FromImage(bm)
            ' The background is drawn into the screen bitmap once, here.
            gr.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
        End Using
        With MainPicture
            .Location = New Point(0, 0)
            .Size = New Size(Disp.Width, Disp.Height)
            .Image = bm
            .Enabled = False
            .Visible = True
        End With
        Disp.Controls.Add(MainPicture)


        ' メニュー定義
        Dim menuKinds() As Integer = {7, 7, 2, 2, 2, 2, 2}
        Dim menuIcons() As Integer = {1, 0, 4, 0, 1, 2, 3}
        Dim menuNames() As String = {"港に戻る", "確定", "安売り", "流行", "詭計", "索敵", "虚実"}


        ' 一覧に戻るボタン
        _buttons(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.SubMenu, 0)
        With _buttons(0)
            .Setup(MainPicture.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, menuKinds(0), menuIcons(0), menuNames(0))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = menuNames(0)
            ' Both buttons share one handler, which branches on the menu name.
            AddHandler _buttons(0).ButtonClick, AddressOf srClick_MainMenu
        End With
        MainPicture.Controls.Add(_buttons(0))


        ' 決定ボタン
        _buttons(1) = New MenuButton(New Point(1010, 600), New Size(100, 25), MenuButton.ButtonStyle.SubMenu, 0)
        With _buttons(1)
            .Setup(MainPicture.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, menuKinds(1), menuIcons(1), menuNames(1))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = menuNames(1)
            AddHandler _buttons(1).ButtonClick, AddressOf srClick_MainMenu
        End With
        MainPicture.Controls.Add(_buttons(1))


        ' セーブロード領域を作成
        Dim strDsp() As String = {"セーブ1", "セーブ2", "セーブ3", "ロード1", "ロード2", "ロード3"}

        _infoBar = New PictureBox
        With _infoBar
            .Location = New Point(500, 600)
            .Size = New Size(500, 25)
            ' Stamina draws into this bitmap, which is sized to the bar.
            .Image = New Bitmap(.Size.Width, .Size.Height)
            .Visible = True
            .AllowDrop = True
        End With
        MainPicture.Controls.Add(_infoBar)

        '----------

        ' 埠頭メニュー
        Dim bmMap As Bitmap
        _mapPanel = New PictureBox
        With _mapPanel
            .Location = New Point(50, 125)
            .Size = New Size(300, 300)
            bmMap = New Bitmap(.Size.Width, .Size.Height)
            bmMap.SetResolution(96.012F, 96.012F)
            Using grp As Graphics = Graphics.FromImage(bmMap)
                grp.DrawImage(Screens.Images.GetImage("島周辺"), 0, 0, New Rectangle(0, 0, 300, 300), GraphicsUnit.Pixel)
            End Using
            .Image = bmMap
            ' Hidden until Shoki first draws the icons.
            .Visible = False
        End With
        MainPicture.Controls.Add(_mapPanel)

        ' The coordinates are halved when used, placing eight icons in a ring. For example, (350,
        ' 40) becomes (175, 20), and the largest value, 480, becomes 240, whose 48-pixel icon ends
        ' at 288 inside the 300-pixel panel.
        Dim posX() As Integer = {350, 160, 40, 40, 160, 350, 480, 480}
        Dim posY() As Integer = {40, 40, 200, 370, 480, 480, 370, 200}
        Dim bm4(7) As Bitmap
        For i = 0 To _pirateIcons.Count - 1
            _pirateIcons(i) = New PictureBox
            With _pirateIcons(i)
                .Location = New Point(posX(i) \ 2, posY(i) \ 2)
                .Size = New Size(48, 48)
                bm4(i) = New Bitmap(.Size.Width, .Size.Height)
                bm4(i).SetResolution(96.012F, 96.012F)
                .Image = bm4(i)
                .Visible = False
                .Tag = i
                AddHandler .MouseEnter, AddressOf srMouseEnter_PictureBox
                AddHandler .MouseLeave, AddressOf srMouseLeave_PictureBox
                AddHandler .MouseUp, AddressOf srMouseUp_PictureBox
            End With
            _mapPanel.Controls.Add(_pirateIcons(i))
        Next

        '----------

        ' 艦隊詳細用パネル
        Dim bmDetail As Bitmap
        _detailPanel = New PictureBox
        With _detailPanel
            .Location = New Point(50, 450)
            .Size = New Size(300, 130)
            bmDetail = New Bitmap(.Size.Width, .Size.Height)
            bmDetail.SetResolution(96.012F, 96.012F)
            .Image = bmDetail
            .Visible = False
            .AllowDrop = True
        End With
        MainPicture.Controls.Add(_detailPanel)

        Dim bm8(9) As Bitmap
        For i = 0 To 9
            _staminaItems(i) = New PictureBox
            With _staminaItems(i)
                ' Slots run in a row from x = 820 to x = 1090 in steps of 30.
                .Location = New Point(820 + i * 30, 80)
                .Size = New Size(25, 25)
                bm8(i) = New Bitmap(.Size.Width, .Size.Height)
                .Image = bm8(i)
                .Visible = True
                .Tag = i
                AddHandler .MouseUp, AddressOf srMouseUp_PictureBox2
            End With
            MainPicture.Controls.Add(_staminaItems(i))
        Next

    End Sub


    ''' <summary>
    ''' Uses item 160 + IDX and adds (IDX + 1) * 10 points, but only when the item is held and
    ''' points are below the maximum. For example, slot 2 spends item 162 for 30 points.
    ''' </summary>
    Private Sub srMouseUp_PictureBox2(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim IDX As Integer = CInt(CType(sender, PictureBox).Tag)

        Dim NumA As Integer = 160 + IDX

        If Screens.Ships.GetItemCount(NumA) > 0 AndAlso Screens.Game.ActionPoints < Screens.Game.GetMaxActionPoints() Then
            Screens.Ships.ConsumeItem(NumA, 1)
            Screens.Game.AddActionPoints((IDX + 1) * 10)
            ' The points changed, so the header and item slots are redrawn, and Stamina recomputes
            ' whether sailing is allowed.
            Screens.DrawHeader(MainPicture, "埠頭")
            Screens.DrawActionPoints(_staminaItems)
            Stamina()
        End If

    End Sub


    Private Sub srMouseUp_PictureBox(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim IDX As Integer = CInt(CType(sender, PictureBox).Tag)

        ' Stores the 1-based slot. The detail panel already shows this fleet from the MouseEnter
        ' redraw.
        _selectedSlot = IDX + 1
        Stamina()

    End Sub


    Private Sub srMouseEnter_PictureBox(ByVal sender As Object, ByVal e As EventArgs)

        Dim IDX As Integer = CInt(CType(sender, PictureBox).Tag)
        Dsp_ShipDetail(IDX)

    End Sub

    Private Sub srMouseLeave_PictureBox(ByVal sender As Object, ByVal e As EventArgs)

        Dim IDX As Integer = CInt(CType(sender, PictureBox).Tag)
        ' Converts the selection back to a 0-based index so the chosen fleet's details return.
        ' With no selection this passes -2.
        Dsp_ShipDetail(_selectedSlot - 1)

    End Sub


    ' 港に戻る、確定（行動力を払って選んだ海賊船団へ出撃する）
    Private Sub srClick_MainMenu(ByVal strMenu As String)

        ' The cases match menuNames(0) and menuNames(1), which were given to the two buttons.
        Select Case strMenu
            Case "港に戻る"
                MainPicture.Enabled = False
                RaiseEvent Confirmed()
            Case "確定"
                If _canSail Then
                    ' The screen is disabled before points are spent and the event is raised, so
                    ' the buttons cannot be clicked again.
                    MainPicture.Enabled = False
                    Screens.Game.ConsumeActionPoints(Screens.Game.GetCapacityLevel(GameState.CapacityKind.Sortie), True)
                    ' _selectedSlot is passed as the 1-based slot, the same numbering HasPirate
                    ' uses.
                    RaiseEvent Sortie(Screens.TradeGoods.GetShipInfoList(1), Screens.TradeGoods.GetPirate(_selectedSlot), Screens.TradeGoods.GetPirateShips(_selectedSlot))
                Else
                    ' Shows the stored reason with YesorNo = False, and the result is ignored.
                    ShowConfirm(_notice, False)
                End If
        End Select

    End Sub


    ''' <summary>
    ''' Attached through the WithEvents field, this ends ShowConfirm's wait loop.
    ''' </summary>
    Private Sub srEndMSG() Handles cMSG.Closed
        _waiting = False
    End Sub

    ''' <summary>
    ''' Rebuilds the screen from the game state on each call, which clears any earlier selection,
    ''' then brings it forward and enables it.
    ''' </summary>
    Public Sub ShowMap()
        Shoki()
        With MainPicture
            .BringToFront()
            .Enabled = True
        End With

    End Sub

End Class
