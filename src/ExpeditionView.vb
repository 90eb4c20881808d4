Imports System.Threading

'各種依頼画面で使用する汎用クラス
Partial Public Class ExpeditionView

#Region "宣言"
  '---------------------------------------------------------------------------------------
  '宣言
  '---------------------------------------------------------------------------------------
  '依頼のためのマップ
  Public WithEvents Map As MapPanel
  ''' <summary>
  ''' Full-form picture box that hosts every other control on this screen. ButtonClick and
  ''' ClickedUnit ignore input while it is disabled, and both dialogs disable it while they are
  ''' open.
  ''' </summary>
  Public WithEvents Display As PictureBox
  '航海士リスト
  Protected WithEvents ItemList As GraphicalGridControl

  '港に戻るときに呼び出されるイベント
  Public Event ExitRequested As ExitHandler
  'ダイアログを開く前に呼び出されるイベント
  Public Event DialogOpening As DialogOpeningHandler
  'ダイアログを閉じた後に呼び出されるイベント
  Public Event DialogClosed As DialogClosedHandler

  ''' <summary>
  ''' The six 56x56 crew slot boxes. Each box's Tag holds its index 0–5, and every drag and mouse
  ''' handler reads the slot back from that Tag. Only the first GetUpgradeLevel(ExpeditionKind)
  ''' boxes are drawn and made visible.
  ''' </summary>
  Private cBoxes(5) As PictureBox               '航海士の枠
  Protected InfoBar As PictureBox               '依頼所要費用
  Protected SidePanel As PictureBox             '依頼値
  Private cBar As PictureBox                    '航海士情報の表示欄
  ''' <summary>
  ''' Crew ID per slot, where 0 means empty. RefreshInfoBar, lDisplay, lSetList, ShowResults and the
  ''' save/load buttons all read this array. Any change to it must be followed by lSetList, lDisplay
  ''' and RefreshInfoBar, as each handler here does.
  ''' </summary>
  Protected AssignedSlots(5) As Integer         '移動航海士設定
  ''' <summary>
  ''' Crew ID being dragged. It is set when a drag starts and read by the feedback handlers to draw
  ''' the drag cursor from that crew member's card.
  ''' </summary>
  Private cItemDragged As Integer               'ドラッグ中のデータ
  ''' <summary>
  ''' Chosen area index, with -1 meaning none. RefreshInfoBar refuses confirmation while it is -1,
  ''' and BeginExpedition resets it to -1.
  ''' </summary>
  Protected SelectedSlot As Integer             '選択中の場所
  'メニューボタン
  Protected MenuButtons(6) As MenuButton
  'ユニットアイコン
  Private pUnitList(5) As MenuButton            'ユニットリスト
  ''' <summary>
  ''' Set once in the constructor. It selects the titles and ability register, the number of usable
  ''' slots via GetUpgradeLevel, and which saved crew sets ClickedUnit reads and writes.
  ''' </summary>
  Protected ExpeditionKind As GameState.UpgradeKind   'コマンドタイプ
  ''' <summary>
  ''' Prefix for the reason messages and info bar labels. It is also the key passed to
  ''' BuildExplorationRows and plDecodeList when the crew grid is built.
  ''' </summary>
  Private cMsgTitle As String = ""
  'コストの表示パラメータ
  Private cCostTitle As String = ""
  ''' <summary>
  ''' Ability summed over the assigned crew by RefreshInfoBar. Its value is chosen per
  ''' ExpeditionKind in the constructor.
  ''' </summary>
  Private cMSGSupportMembers As DeviceRegisters.RegisterIndex
  ''' <summary>
  ''' Gold needed to confirm. It is shown red in the info bar when it exceeds Screens.Game.Gold, and
  ''' BeginExpedition zeroes it.
  ''' </summary>
  Protected Cost As Integer = 0
  ''' <summary>
  ''' Ten 25x25 buttons for action-point items. Box i uses item number 160+i and restores (i+1)*10
  ''' points in PictureMouseUp.
  ''' </summary>
  Private cSmallMsg(9) As PictureBox
  Private cWorkText As String
  'ダイアログインスタンス
  Private WithEvents cMSG As ControlCapture.DialogOverlay
  ''' <summary>
  ''' True while a dialog is open. The polling loops in ShowResults and ConfirmAction run until
  ''' mFinishing clears it on the dialog's Closed event.
  ''' </summary>
  Private cSelectFinish As Boolean = False
  '依頼を処理できるかどうかを表す
  Protected CanConfirm As Boolean = False
  ''' <summary>
  ''' When True, lSetList sorts with a fresh priority set. When False, it reuses the grid's current
  ''' Sorter. BeginExpedition sets it True.
  ''' </summary>
  Private cSortAsc As Boolean = True
  Protected SpareCount As Integer
  ''' <summary>
  ''' Reasons confirmation is blocked, joined into one text by RefreshInfoBar. ConfirmAction shows
  ''' it when confirm is pressed while CanConfirm is False.
  ''' </summary>
  Private mMsg As String = ""

  ''' <summary>
  ''' Nine area entries registered on the map. The index here is the area index used by Map.area and
  ''' Map.AddEntry, and the coordinate arrays in the constructor are parallel to it.
  ''' </summary>
  Private cPlaceName() As String = {"島周辺島中央", "島周辺島北", "島周辺島西", "島周辺島南", "島周辺島東", "島周辺海北", "島周辺海西", "島周辺海南", "島周辺海東"}
  ''' <summary>
  ''' Display names for the same nine areas, in the same index order as cPlaceName.
  ''' </summary>
  Protected AreaNames() As String = {"島中央", "島北部", "島西部", "島南部", "島東部", "島周辺海域北", "島周辺海域西", "島周辺海域南", "島周辺海域東"}
#End Region

#Region "ダイアログ"
  '---------------------------------------------------------------------------------------
  '依頼結果画面を表示する
  '---------------------------------------------------------------------------------------
  Protected Sub ShowResults(ByVal Msg As String, ByVal MemNames() As String, ByVal Value As Integer, ByVal Money As Integer, ByVal ItmMoney As Integer, ByVal Items As Collection)
    ' Builds the result picture over a screenshot of the screen, then shows it modally. Drawing
    ' the item list also applies those items to the player's stock, so each call grants its Items
    ' once.
    Dim ImgSr As Bitmap
    Dim WinSize As Size
    Dim WinPos As Point
    '背景画面の背景を設定する
    WinSize = New Size(800, 480)
    ' Centers the 800x480 window. For example, a 1200x700 Display gives WinPos (200,110).
    WinPos = New Point((Display.Width - WinSize.Width) \ 2, (Display.Height - WinSize.Height) \ 2)
    '使用するフォントの設定
    Dim BigFont As New Font("MS UI Gothic", 14)
    Dim SmallFont As New Font("MS UI Gothic", 12)

    ' The current screen becomes the dialog background, so the darkened box appears over what the
    ' player was looking at.
    ImgSr = ControlCapture.CaptureToBitmap(Display)
    '背景の作成
    Helpers.OverlayColorRectangle(ImgSr, WinPos, WinSize, Color.Black, 50)
    Helpers.DrawBitmapBorder(ImgSr, WinPos, WinSize, Color.Gold, 1)
    'グラフィックスインスタンスの取得
    Using cMG As Graphics = Graphics.FromImage(ImgSr)
      'メッセージの表示
      Dim msgs() As String = Msg.Replace(vbCrLf, vbCr).Split(Chr(13))
      Dim i As Integer
      For i = 0 To msgs.Count - 1
        '指定された座標へ描画する
        Helpers.DrawAlignedText(cMG, msgs(i), BigFont, New RectangleF(WinPos.X + 20, WinPos.Y + 20 + (i * 20), 360, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
      Next
      ' Count of reward tiles drawn so far. Tiles sit in two columns 190 px apart (MemCnt Mod 2)
      ' and rows 70 px apart (MemCnt \ 2). With Money and ItmMoney above zero but Value at zero,
      ' the materials tile lands at MemCnt 1, meaning the second column of the first row.
      Dim MemCnt As Integer = 0
      If Money > 0 Then
        cMG.DrawImage(Screens.Images.GetImage("枠システム"), WinPos.X + 20, WinPos.Y + 300, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
        cMG.DrawImage(Screens.Images.GetImage("AP"), WinPos.X + 23, WinPos.Y + 303, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
        Helpers.DrawAlignedText(cMG, "AP獲得", BigFont, New RectangleF(WinPos.X + 80, WinPos.Y + 300, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        ' "0,#" adds thousands separators, so 12345 is drawn as "+12,345". Zero or negative
        ' amounts skip their tile entirely.
        Helpers.DrawAlignedText(cMG, "+" & Money.ToString("0,#"), BigFont, New RectangleF(WinPos.X + 80, WinPos.Y + 300 + 20, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        MemCnt += 1
      End If
      If Value > 0 Then
        cMG.DrawImage(Screens.Images.GetImage("枠システム"), WinPos.X + 20 + (MemCnt Mod 2 - 0) * 190, WinPos.Y + 300 + (MemCnt \ 2 - 0) * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
        cMG.DrawImage(Screens.Images.GetImage("金貨"), WinPos.X + 23 + (MemCnt Mod 2 - 0) * 190, WinPos.Y + 303 + (MemCnt \ 2 - 0) * 70, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
        Helpers.DrawAlignedText(cMG, "金貨獲得", BigFont, New RectangleF(WinPos.X + 80 + (MemCnt Mod 2 - 0) * 190, WinPos.Y + 300 + (MemCnt \ 2 - 0) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        Helpers.DrawAlignedText(cMG, "+" & Value.ToString("0,#"), BigFont, New RectangleF(WinPos.X + 80 + (MemCnt Mod 2 - 0) * 190, WinPos.Y + 300 + (MemCnt \ 2 - 0) * 70 + 20, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        MemCnt += 1
      End If
      If ItmMoney > 0 Then
        cMG.DrawImage(Screens.Images.GetImage("枠システム"), WinPos.X + 20 + (MemCnt Mod 2 - 0) * 190, WinPos.Y + 300 + (MemCnt \ 2 - 0) * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
        cMG.DrawImage(Screens.Images.GetImage("資材"), WinPos.X + 23 + (MemCnt Mod 2 - 0) * 190, WinPos.Y + 303 + (MemCnt \ 2 - 0) * 70, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
        Helpers.DrawAlignedText(cMG, "資材獲得", BigFont, New RectangleF(WinPos.X + 80 + (MemCnt Mod 2 - 0) * 190, WinPos.Y + 300 + (MemCnt \ 2 - 0) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        Helpers.DrawAlignedText(cMG, "+" & ItmMoney.ToString("0,#"), BigFont, New RectangleF(WinPos.X + 80 + (MemCnt Mod 2 - 0) * 190, WinPos.Y + 300 + (MemCnt \ 2 - 0) * 70 + 20, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        MemCnt += 1
      End If
      ' Item tiles are drawn only for four or fewer entries. With five or more, the Else loop has
      ' an empty body, so no item is drawn and none of the stock changes below happen.
      If Items.Count > 0 Then
        If Items.Count <= 4 Then
          Dim i2 As Integer = 0
          ' Counter0 selects the kind (1 to 4), Counter1 is the item or ship ID, and Counter2 is a
          ' count for kinds 1 and 2 or a bonus kind for kind 4. Each Case both prepares the tile
          ' text and applies the reward.
          For Each obj As TripleSettings In Items
            With obj
              Dim ItemKind As CrewManager.Tier = CType(.Counter0, CrewManager.Tier)
              Dim AMsg As String = ""
              Dim ImgKey As String = ""
              Dim GName As String = ""
              Dim ItmName As String = ""
              Select Case ItemKind
                Case 1
                  Dim WA As UnitStats = Screens.ShipItems.GetCrewItem(.Counter1)
                  GName = WA.Name
                  AMsg = Screens.Ships.GetIconKey(.Counter1)
                  ImgKey = "枠航海士アイテム"
                  ItmName = .Counter2 & "個"

                  '所持数の増加
                  For n As Integer = 1 To .Counter2
                    Screens.Ships.AddItem(.Counter1)
                  Next n
                Case 2
                  Dim WS As ItemRecord = Screens.ShipItems.GetShipItem(.Counter1)
                  GName = WS.Name
                  AMsg = Screens.TradeGoods.GetEquipmentImageName(.Counter1)
                  ImgKey = "枠船アイテム"
                  ItmName = .Counter2 & "個"

                  '所持数の変更
                  For n As Integer = 1 To .Counter2
                    Screens.TradeGoods.AddItemStock(.Counter1)
                  Next n
                Case 3
                  Dim WD As ShipDefinition = Screens.ShipItems.GetShipDefinition(.Counter1)
                  AMsg = WD.Name
                  GName = "船の設計図"
                  ItmName = WD.Name
                  ImgKey = "枠船アイテム"

                  ' A kind 3 entry shows the ship name as both icon key and label, and records the
                  ' ship through MarkAreaCleared.
                  Screens.TradeGoods.MarkAreaCleared(.Counter1)
                Case 4
                  AMsg = "船設計図"
                  Dim WU As ShipDefinition = Screens.ShipItems.GetShipDefinition(.Counter1)
                  GName = WU.Name & "強化"
                  ItmName = Screens.TradeGoods.GetBonusLabel(.Counter1, CType(.Counter2, FleetManager.BonusKind))
                  ImgKey = "枠船アイテム"
                  ' A kind 4 entry's label comes from GetBonusLabel with the same ID and bonus
                  ' kind that SetMapCellOpened then records.
                  Screens.TradeGoods.SetMapCellOpened(.Counter1, CType(.Counter2, FleetManager.BonusKind))
              End Select
              ' Item tiles use the same two-column layout as the rewards, but start 160 px from
              ' the top, with i2 as the tile index.
              cMG.DrawImage(Screens.Images.GetImage(ImgKey), WinPos.X + 20 + ((i2 Mod 2) - 0) * 190, WinPos.Y + 160 + ((i2 \ 2) - 0) * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
              cMG.DrawImage(Screens.Images.GetImage(AMsg), WinPos.X + 23 + ((i2 Mod 2) - 0) * 190, WinPos.Y + 163 + ((i2 \ 2) - 0) * 70, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
              Helpers.DrawAlignedText(cMG, GName, SmallFont, New RectangleF(WinPos.X + 80 + ((i2 Mod 2) - 0) * 190, WinPos.Y + 160 + ((i2 \ 2) - 0) * 70, 140, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Helpers.DrawAlignedText(cMG, ItmName, SmallFont, New RectangleF(WinPos.X + 80 + ((i2 Mod 2) - 0) * 190, WinPos.Y + 180 + ((i2 \ 2) - 0) * 70, 140, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End With
            i2 += 1
          Next
        Else
          For Each obj As TripleSettings In Items
            With obj
            End With
          Next
        End If
      End If
      '依頼した航海士を表示する
      For i = 0 To 5
        '依頼枠に航海士がセットされている場合
        If AssignedSlots(i) > 0 Then
          Dim mImg As Bitmap = Screens.Ships.RenderCrewCard(AssignedSlots(i))
          cMG.DrawImage(mImg, WinPos.X + 400, WinPos.Y + 20 + (i * 70), New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
          ' The rendered card is disposed once it has been drawn into the result image.
          mImg.Dispose()
          Dim ary() As String = MemNames(i).Replace(vbCrLf, vbCr).Split(Chr(13))
          Dim ln As Integer
          For ln = 0 To ary.Count - 1
            Helpers.DrawAlignedText(cMG, ary(ln), BigFont, New RectangleF(WinPos.X + 460, WinPos.Y + 20 + (i * 70) + (ln * 20), 340, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
          Next
        End If
      Next
    End Using
    ' Display stays disabled and DialogOpening is raised before the overlay appears, so clicks on
    ' the screen behind are ignored by the handlers that check Display.Enabled.
    Display.Enabled = False
    RaiseEvent DialogOpening()
    Screens.Sounds.Play("お金")
    ' Must be True before the overlay is created. The Closed handler mFinishing sets it False, and
    ' that is the only way the wait loop below ends.
    cSelectFinish = True
    cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, WinPos, WinSize, ImgSr, "はい", "いいえ")
    cMSG.ShowMessage("", False, False, 10, "")
    Application.DoEvents()
    ' Waits for the dialog by sleeping 100 ms and pumping messages, so the overlay's clicks and
    ' its Closed event are still processed on this thread.
    Do
      Thread.Sleep(100)
      Application.DoEvents()
    Loop Until cSelectFinish = False
    Application.DoEvents()
    ImgSr.Dispose()
    Display.BringToFront()
    ' Cleanup runs only after the dialog has closed. The background is disposed, the overlay's
    ' bitmap released, cMSG cleared, and DialogClosed raised before Display is re-enabled.
    cMSG.ReleaseBitmap()
    cMSG = Nothing
    RaiseEvent DialogClosed()
    Display.Enabled = True
    BigFont.Dispose()
    SmallFont.Dispose()
    '航海士情報の表示欄を隠す
    cBar.Visible = False
  End Sub

  '---------------------------------------------------------------------------------------
  '実行処理確認画面を表示する
  '
  '内容:確認するメッセージ
  '返り値:選択した結果（真：はい　偽：いいえ）
  '---------------------------------------------------------------------------------------
  Protected Function ConfirmAction(ByVal Msg As String, ByVal Select_No As Boolean) As Boolean
    ' Modal yes/no box with the same screenshot-and-poll pattern as ShowResults, at 640x480 and
    ' with Msg passed to the overlay. Select_No is handed on as ShowMessage's second argument. The
    ' overlay's IsConfirmed answer is returned.
    Display.Enabled = False
    Dim ImgSr As Bitmap
    Dim WinPos As Point
    Dim WinSize As Size
    Dim Ret As Boolean
    RaiseEvent DialogOpening()

    WinSize = New Size(640, 480)
    WinPos = New Point((Display.Width - WinSize.Width) \ 2, (Display.Height - WinSize.Height) \ 2)
    '背景の作成
    ImgSr = ControlCapture.CaptureToBitmap(Display)
    Helpers.OverlayColorRectangle(ImgSr, WinPos, WinSize, Color.Black, 50)
    Helpers.DrawBitmapBorder(ImgSr, WinPos, WinSize, Color.Gold, 1)

    cSelectFinish = True
    cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, WinPos, WinSize, ImgSr, "はい", "いいえ")
    cMSG.ShowMessage(Msg, Select_No, False, 10, "")
    Application.DoEvents()
    Do
      Thread.Sleep(100)
      Application.DoEvents()
    Loop Until cSelectFinish = False
    Application.DoEvents()
    ' The answer must be read here, before ReleaseBitmap runs and cMSG is set to Nothing.
    Ret = cMSG.IsConfirmed()
    '背景の復元
    ImgSr.Dispose()
    Display.BringToFront()
    cMSG.ReleaseBitmap()
    cMSG = Nothing
    RaiseEvent DialogClosed()
    ' Redraws the slot boxes after the dialog has closed.
    lDisplay()
    Display.Enabled = True
    Return Ret
  End Function

  'ダイアログが閉じられた
  Private Sub mFinishing() Handles cMSG.Closed
    ' Ends the wait loops in ShowResults and ConfirmAction.
    cSelectFinish = False
  End Sub
#End Region

#Region "表示処理"
  '航海士情報を表示する
  Private Sub lShowCard(ByVal ID As Integer)
    ' BoxMouseLeave passes 0, and BoxMouseEnter passes 0 for an empty slot. What is drawn for 0 is
    ' up to Screens.DrawShipCard.
    Screens.DrawShipCard(Display, cBar, ID)
  End Sub

  '依頼コスト項目の更新
  Protected Sub RefreshInfoBar()
    ' Sums two abilities over the filled usable slots, turns the filled-slot count into an
    ' action-point cost, and draws the bar. It then decides CanConfirm and the reason text. For
    ' example, three filled slots give MemCost 3 and cOption = GetCapacity(3, kind 0).
    Dim fnt As Font
    '選択されている航海士の人数
    Dim MemCost As Integer = 0
    Dim cOption As Integer
    Dim gx As Integer
    Dim cItemVal As Integer
    '項目内の能力値の合計
    Dim cValue As Integer = 0
    cItemVal = 0

    Dim i As Integer

#Region "選択している航海士の能力値を求める処理"
    ' Only the first GetUpgradeLevel slots are counted. A crew ID left in a higher slot adds
    ' nothing.
    For i = 0 To Screens.Game.GetUpgradeLevel(ExpeditionKind) - 1
      If AssignedSlots(i) > 0 Then
        cValue += Screens.Ships.GetAbilityValue(AssignedSlots(i), cMSGSupportMembers, True, False)
        cItemVal += Screens.Ships.GetAbilityValue(AssignedSlots(i), DeviceRegisters.RegisterIndex.I生命, True, False)
        MemCost += 1
      End If
    Next i
#End Region

    '航海士の人数から必要な行動力を求める
    cOption = Screens.Game.GetCapacity(MemCost, CType(0, GameState.CapacityKind))

    'テキストのフォント
    fnt = New Font("MS UI Gothic", 12)

    gx = 2
    Using g As Graphics = Graphics.FromImage(InfoBar.Image)
      ' Copies the background region at the bar's own position, so the bar matches the screen
      ' behind it before the dark overlay and border are added.
      g.DrawImage(Screens.Images.GetImage("探検"), 0, 0, New Rectangle(InfoBar.Left, InfoBar.Top, InfoBar.Width, InfoBar.Height), GraphicsUnit.Pixel)
      Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(InfoBar.Width, InfoBar.Height), Color.Black, 30)
      Helpers.DrawBorder(g, InfoBar.Width, InfoBar.Height, 1, Color.Gold)
      Helpers.DrawAlignedText(g, "行動力 = ", fnt, New RectangleF(2, gx, 72, InfoBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
      ' The action-point cost turns red when the player has fewer points than it needs.
      If Screens.Game.ActionPoints >= cOption Then
        Helpers.DrawAlignedText(g, cOption, fnt, New RectangleF(70, 0, 36, InfoBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
      Else
        Helpers.DrawAlignedText(g, cOption, fnt, New RectangleF(70, 0, 36, InfoBar.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
      End If

      Helpers.DrawAlignedText(g, cCostTitle & "値 = " & cValue, fnt, New RectangleF(100, gx, 110, InfoBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
      Helpers.DrawAlignedText(g, "戦闘値 = " & cItemVal, fnt, New RectangleF(210, gx, 110, InfoBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
      Helpers.DrawAlignedText(g, cMsgTitle & "費用 = ", fnt, New RectangleF(320, gx, 100, InfoBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
      ' The gold cost turns red when Gold is below Cost.
      If Screens.Game.Gold >= Cost Then
        Helpers.DrawAlignedText(g, Cost, fnt, New RectangleF(405, 0, 60, InfoBar.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
      Else
        Helpers.DrawAlignedText(g, Cost, fnt, New RectangleF(405, 0, 60, InfoBar.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
      End If
    End Using

    '背景画像を反映させる
    InfoBar.Refresh()
    fnt.Dispose()

    ' Cleared on every refresh, so only the reasons that still apply are kept.
    mMsg = ""
    '依頼が処理出来る場合のみ確定を許可する
    If MemCost > 0 AndAlso cOption <= Screens.Game.ActionPoints AndAlso SelectedSlot >= 0 AndAlso Cost <= Screens.Game.Gold Then
      CanConfirm = True
    Else
      '依頼が処理出来ない理由を入力する
      CanConfirm = False
      ' Later reasons are appended with Helpers.JoinMessage, so several reasons can show in one
      ' dialog.
      If MemCost = 0 Then
        mMsg = cMsgTitle & "する航海士がいません"
      End If
      If cOption > Screens.Game.ActionPoints Then
        mMsg = Helpers.JoinMessage(mMsg, "")
      End If
      If SelectedSlot = -1 Then
        mMsg = Helpers.JoinMessage(mMsg, cMsgTitle & "する場所が選択されていません")
      End If
      If Cost > Screens.Game.Gold Then
        mMsg = Helpers.JoinMessage(mMsg, cMsgTitle & "費用が足りません")
      End If
    End If
  End Sub

  '依頼枠の表示処理
  Private Sub lDisplay()
    ' Each usable slot gets either its crew card or the empty-frame image, both cropped to the
    ' 56x56 box size. Refresh makes the change visible at once.
    Dim i As Integer
    For i = 0 To Screens.Game.GetUpgradeLevel(ExpeditionKind) - 1
      '航海士が選択されている場合は航海士の画像を設定する
      If AssignedSlots(i) > 0 Then
        '描画対象とする
        Using g As Graphics = Graphics.FromImage(cBoxes(i).Image)
          Dim Img As Bitmap = Screens.Ships.RenderCrewCard(AssignedSlots(i))
          g.DrawImage(Img, 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
          Img.Dispose()
        End Using
        '再描画する
        cBoxes(i).Refresh()
      Else
        '描画対象とする
        Using g As Graphics = Graphics.FromImage(cBoxes(i).Image)
          g.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
        End Using
        '再描画する
        cBoxes(i).Refresh()
      End If
    Next
  End Sub

  '航海士データを表示する
  Private Sub lSetList()
    ' Rebuilds the crew grid from BuildExplorationRows, given the currently assigned crew, then
    ' blanks every usable slot box. Each caller shown here runs lDisplay afterwards to redraw the
    ' cards.
    Dim RetList As ArrayList
    Dim cMData As New Collection
    Dim i As Integer
    For i = 0 To 5
      '選択中の航海士を登録する
      If AssignedSlots(i) > 0 Then
        ' Each assigned crew ID is passed to BuildExplorationRows as a CaptainRecord holding the
        ' ID as a string in value 0.
        Dim cTmp As New CaptainRecord(0)
        cTmp.lSetValue(0, CStr(AssignedSlots(i)))
        cMData.Add(cTmp)
      End If
    Next i

#Region "依頼可能な航海士をリストへ入力する"
    '依頼可能な航海士を取得する
    RetList = Screens.Ships.BuildExplorationRows(cMData, cMsgTitle)
    '見つかった航海士を航海士リストボックスへ登録する
    If RetList.Count > 0 Then
      Dim GMem As Collection
      ' The default ordering sorts rows with a RankComparer over priorities 1, 2, 2. The result is
      ' kept as ItemList.Sorter.
      If cSortAsc = True Then
        Dim Pri As New RosterState
        Pri.AddPriority(1)
        Pri.AddPriority(2)
        Pri.AddPriority(2)
        Dim sc As New RankComparer(Pri)
        RetList.Sort(sc)
        GMem = Screens.Tables.plDecodeList(cMsgTitle)
        ItemList.LoadGrid(GMem, RetList, False)
        ItemList.Sorter = Pri
      Else
        Dim GSort As New RosterState
        ' The new instance is replaced at once by the grid's current sorter, which is used for
        ' sorting and then set back.
        GSort = ItemList.Sorter
        Helpers.SortList(RetList, GSort)
        GMem = Screens.Tables.plDecodeList(cMsgTitle)
        ItemList.LoadGrid(GMem, RetList, False)
        ItemList.Sorter = GSort
      End If
      ItemList.Visible = True
    Else
      ' With no rows, the grid and the crew card bar are both hidden.
      ItemList.Visible = False
      cBar.Visible = False
    End If
#End Region

    '航海士欄を初期化する
    For i = 0 To Screens.Game.GetUpgradeLevel(ExpeditionKind) - 1
      '描画対象とする
      Using g As Graphics = Graphics.FromImage(cBoxes(i).Image)
        ' Boxes are blanked and made visible here, so lDisplay must follow to draw the assigned
        ' crew.
        g.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
      End Using
      cBoxes(i).Visible = True
    Next
  End Sub
#End Region

#Region "初期設定"
  ''' <summary>
  ''' Starts a new session. It clears the slots, cost and area choice, copies the nine area flags
  ''' onto the map, and redraws. lSetList must run before lDisplay because it blanks the boxes.
  ''' Display is enabled only at the end.
  ''' </summary>
  Public Sub BeginExpedition(ByVal QFlg() As Boolean)
    '選択場所の初期化
    SelectedSlot = -1
    'コスト値を０にする
    Cost = 0

    'マックスソートにする
    cSortAsc = True

    '依頼派遣セット
    For i As Integer = 0 To 5
      AssignedSlots(i) = 0
    Next

    ' QFlg needs at least nine entries, one per map area. A shorter array throws here.
    For j As Integer = 0 To 8
      Map.area(j) = QFlg(j)
    Next

    Screens.DrawHeader(Display, "探検")
    Map.ClearSelection()
    lSetList()
    RefreshInfoBar()
    lDisplay()

    cBar.Visible = False

    Screens.DrawActionPoints(cSmallMsg)
    With Display
      .BringToFront()
      .Enabled = True
    End With
  End Sub

  '---------------------------------------------------------------------------------------
  '画面と各部品を作成する
  '---------------------------------------------------------------------------------------
  Public Sub New(ByVal cForm As Form, ByVal CMId As GameState.UpgradeKind)
    ' The kind chooses the title, cost label and ability register. Any other kind leaves the
    ' titles empty and the register at its default.
    ExpeditionKind = CMId

    Select Case CMId
      Case GameState.UpgradeKind.r探検
        cMsgTitle = "探検"
        cCostTitle = "統率"
        cMSGSupportMembers = DeviceRegisters.RegisterIndex.I統率
      Case GameState.UpgradeKind.r調査
        cMsgTitle = "調査"
        cCostTitle = "観察"
        cMSGSupportMembers = DeviceRegisters.RegisterIndex.I知恵
      Case GameState.UpgradeKind.r発掘
        cMsgTitle = "発掘"
        cCostTitle = "器用"
        cMSGSupportMembers = DeviceRegisters.RegisterIndex.I気品
    End Select

    ' Created disabled. BeginExpedition enables it once the screen is set up.
    Display = New PictureBox

    '背景画面の背景を設定する
    Dim ImgSr As New Bitmap(cForm.Width, cForm.Height)
    Using g As Graphics = Graphics.FromImage(ImgSr)
      g.DrawImage(Screens.Images.GetImage("探検"), 0, 0, New Rectangle(0, 0, ImgSr.Width, ImgSr.Height), GraphicsUnit.Pixel)
    End Using
    'ウィンドウの座標取得と座標の設定
    With Display
      .Location = New Point(0, 0)
      .Size = New Size(cForm.Width, cForm.Height)
      .Image = ImgSr
      .Enabled = False
      .Visible = True
    End With
    '画面の追加
    cForm.Controls.Add(Display)
    '島周辺マップの作成
    Map = New MapPanel(Display, New Point(50, 125), New Size(300, 300), "島周辺", "島周辺マスク")
    Dim cColor As String()
    ' Arrays parallel to cPlaceName, one value per area. ax and ay are scaled by 3/4 with integer
    ' division, so area 0 sits at (135,150). rw and rh are passed unscaled. hpos becomes
    ' StringAlignment: 0 Near, 1 Center, 2 Far.
    cColor = New String() {"007F00", "0000FF", "00FF00", "7F0000", "007F7F", "FF0000", "00FFFF", "FFFF00", "FF00FF"}
    Dim ax As Integer() = New Integer() {180, 200, 110, 200, 240, 240, 40, 130, 360}
    Dim ay As Integer() = New Integer() {200, 140, 180, 270, 240, 50, 170, 350, 220}
    Dim rw As Integer() = New Integer() {70, 70, 10, 50, 120, 70, 20, 70, 130}
    Dim rh As Integer() = New Integer() {140, 100, 120, 180, 160, 20, 80, 260, 220}
    Dim hpos As Integer() = New Integer() {1, 1, 1, 1, 1, 1, 0, 1, 2}
    For i As Integer = 0 To cPlaceName.Count - 1
      Map.AddEntry(i, cPlaceName(i), cColor(i), cPlaceName(i), True, ax(i) * 3 \ 4, ay(i) * 3 \ 4, rw(i), rh(i), CType(hpos(i), StringAlignment))
    Next
    'ボタンの設定
    Dim ButtonW As Integer() = New Integer() {7, 7}
    Dim ButtonM As Integer() = New Integer() {1, 0}
    ' These captions are also the Tags. ButtonClick matches the ID it receives against the same
    ' two strings, so changing a caption means changing the Select Case as well.
    Dim ButtonD As String() = New String() {"港に戻る", "確定"}
    MenuButtons(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.ボタン, 0)
    With MenuButtons(0)
      .lLoadRes(Display.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, ButtonW(0), ButtonM(0), ButtonD(0))
      .Visible = True
      .Enabled = True
      .AllowDrop = True
      .Tag = ButtonD(0)
      AddHandler MenuButtons(0).lClicked, AddressOf ButtonClick
    End With
    Display.Controls.Add(MenuButtons(0))

    MenuButtons(1) = New MenuButton(New Point(1010, 600), New Size(100, 25), MenuButton.ButtonStyle.ボタン, 0)
    With MenuButtons(1)
      .lLoadRes(Display.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, ButtonW(1), ButtonM(1), ButtonD(1))
      .Visible = True
      .Enabled = True
      .AllowDrop = True
      .Tag = ButtonD(1)
      AddHandler MenuButtons(1).lClicked, AddressOf ButtonClick
    End With
    Display.Controls.Add(MenuButtons(1))
    ' Buttons 0–2 save the current slots to a set and 3–5 load one. The position x = 1050 −
    ' (i\3)*70, y = 125 + (i Mod 3)*20 puts the saves in the right column. For example, button 4
    ' sits at (980,145).
    Dim ChMemberMnu As String() = New String() {"セーブ1", "セーブ2", "セーブ3", "ロード1", "ロード2", "ロード3"}
    For i As Integer = 0 To 5
      pUnitList(i) = New MenuButton(New Point(1050 - (i \ 3) * 70, 125 + (i Mod 3) * 20), New Size(60, 15), MenuButton.ButtonStyle.ボタン, 0)
      With pUnitList(i)
        ' CStr(i) is the ID the click, select and cancel handlers receive.
        .lLoadRes(Display.Image, Screens.Images.GetImage("メンバーリストbase"), Screens.Images.GetImage("メンバーリストover"), 60, 15, i, 0, CStr(i))
        .Visible = True
        .Enabled = True
        .Tag = i
        AddHandler pUnitList(i).lClicked, AddressOf ClickedUnit
        AddHandler pUnitList(i).lSelected, AddressOf SelectedUnit
        AddHandler pUnitList(i).lCanceled, AddressOf CanceledUnit
        .AllowDrop = True
      End With
      Display.Controls.Add(pUnitList(i))
    Next
    '航海士リストの設定
    ItemList = New GraphicalGridControl(New Point(590, 200), Display.Image, False)
    With ItemList
      .CheckEnabled = False
      .MultiSelect = False
      .RowHeight = 22
      .VisibleRows = 17
      .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
    End With
    Display.Controls.Add(ItemList)

    '航海士の枠を作成する
    Dim CBData(5) As Bitmap
    For i As Integer = 0 To 5
      cBoxes(i) = New PictureBox
      With cBoxes(i)
        ' Boxes are 56 px wide with a 6 px gap, so slot 5 starts at x 910.
        .Location = New Point(600 + (i * 62), 125)
        .Size = New Size(56, 56)
        .Visible = False
        .Enabled = True
        .AllowDrop = True
        CBData(i) = New Bitmap(.Size.Width, .Size.Height)
        .Image = CBData(i)
        .Tag = i
        ' All six boxes share these handlers and tell themselves apart by Tag.
        AddHandler .DragOver, AddressOf BoxDragOver
        AddHandler .DragDrop, AddressOf BoxDragDrop
        AddHandler .MouseDown, AddressOf BoxMouseDown
        AddHandler .GiveFeedback, AddressOf BoxGiveFeedback
        AddHandler .MouseLeave, AddressOf BoxMouseLeave
        AddHandler .MouseEnter, AddressOf BoxMouseEnter
        AddHandler .MouseUp, AddressOf BoxMouseUp
      End With
      Display.Controls.Add(cBoxes(i))
    Next
    'コスト表示欄
    InfoBar = New PictureBox()
    With InfoBar
      ' Cost bar drawn by RefreshInfoBar. Its bitmap matches its size, because RefreshInfoBar
      ' draws the background crop at that size.
      .Location = New Point(500, 600)
      .Size = New Size(500, 25)
      Dim ImgParm As New Bitmap(.Size.Width, .Size.Height)
      .Image = ImgParm
      .Visible = True
      .AllowDrop = True
    End With
    Display.Controls.Add(InfoBar)
    'サイドパネル
    SidePanel = New PictureBox()
    With SidePanel
      .Location = New Point(50, 450)
      .Size = New Size(300, 130)
      Dim ImgItemNo As New Bitmap(.Size.Width, .Size.Height)
      .Image = ImgItemNo
      .Visible = True
      .AllowDrop = True
    End With
    Display.Controls.Add(SidePanel)

    '航海士情報の表示欄
    cBar = New PictureBox
    With cBar
      ' Crew info card area. It is shown by the draw helpers and hidden on cancel, clear, removal
      ' and after results.
      .Location = New Point(350, 210)
      .Size = New Size(230, 210)
      Dim ImgBar As New Bitmap(.Size.Width, .Size.Height)
      .Image = ImgBar
      .Visible = False
    End With
    Display.Controls.Add(cBar)

    Dim ImgMini(9) As Bitmap
    For i As Integer = 0 To 9
      '行動力回復アイテムのボタン
      cSmallMsg(i) = New PictureBox
      With cSmallMsg(i)
        ' Ten item buttons in a row, 30 px apart, starting at x 820.
        .Location = New Point(820 + (i * 30), 80)
        .Size = New Size(25, 25)
        ImgMini(i) = New Bitmap(.Size.Width, .Size.Height)
        .Image = ImgMini(i)
        .Visible = True
        .Tag = i
        AddHandler .MouseUp, AddressOf PictureMouseUp
      End With
      Display.Controls.Add(cSmallMsg(i))
    Next

    ' Dragging from the grid starts in ItemListRowTargeted.
    AddHandler ItemList.RowTargeted, AddressOf ItemListRowTargeted
  End Sub
#End Region

#Region "イベント"
  Private Sub PictureMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    'クリックされたボックスの番号
    Dim cID As Integer = CInt(CType(sender, PictureBox).Tag)

    ' Box 3 uses item 163 and restores 40 points. Nothing happens unless one item is held and
    ' action points are below the maximum.
    Dim AbNo As Integer = 160 + cID
    'アイテムを所持していて行動力が最大でない場合
    If Screens.Ships.GetItemQuantity(AbNo) > 0 AndAlso Screens.Game.ActionPoints < Screens.Game.GetMaxActionPoints() Then
      Screens.Ships.ReduceItem(AbNo, 1)
      Screens.Game.AddActionPoints((cID + 1) * 10)

      '再描画する
      Screens.DrawHeader(Display, "探検")
      Screens.DrawActionPoints(cSmallMsg)
      lSetList()
      lDisplay()
      RefreshInfoBar()
    End If
  End Sub

  Private Sub CanceledUnit()
    cBar.Visible = False
  End Sub

  'パラメータの表示
  Private Sub SelectedUnit(ByVal ID As String)
    Dim cCellPa As Integer

    ' The string ID is compared with numbers. IDs 0–2 are used as they are and 3–5 drop by 3, so a
    ' save button and its matching load button show the same set.
    Select Case ID
      Case 0, 1, 2
        cCellPa = CInt(ID)
      Case Else
        cCellPa = CInt(ID) - 3
    End Select
    Screens.DrawCrewPanel(Display, cBar, ExpeditionKind, cCellPa)
  End Sub

  'パラメータの変更
  Private Sub ClickedUnit(ByVal ID As String)
    ' Clicks are ignored while the screen is hidden or disabled by an open dialog.
    If Display.Visible = False Then
      Exit Sub
    End If

    If Display.Enabled = False Then
      Exit Sub
    End If

    Select Case ID
      Case 0, 1, 2          '保存
        For i As Integer = 0 To 5
          ' All six slots are stored, including those above the unlocked level.
          Screens.Ships.SetFleetLinkValue(ExpeditionKind, CInt(ID), i, AssignedSlots(i))
        Next i
        Screens.DrawCrewPanel(Display, cBar, ExpeditionKind, CInt(ID))
      Case 3, 4, 5          '読み込み
        For i As Integer = 0 To 5
          '選択航海士を読み込む
          AssignedSlots(i) = Screens.Ships.GetFleetLinkValue(ExpeditionKind, CInt(ID) - 3, i)
          ' Loaded crew flagged by IsMoodFlagged are dropped from their slot, so a load can leave
          ' gaps.
          If AssignedSlots(i) > 0 AndAlso Screens.Ships.IsMoodFlagged(AssignedSlots(i)) Then
            AssignedSlots(i) = 0
          End If
        Next
        lSetList()
        lDisplay()
        RefreshInfoBar()
    End Select
  End Sub

  Private Sub ButtonClick(ByVal ID As String)
    ' Same guard as ClickedUnit, so buttons do nothing while a dialog is open.
    If Not Display.Visible = True Then
      Exit Sub
    End If

    If Not Display.Enabled = True Then
      Exit Sub
    End If

    Select Case ID
      Case "港に戻る"
        ' Display is disabled before the exit event, so no further clicks on this screen are
        ' handled.
        Display.Enabled = False
        RaiseEvent ExitRequested()
      Case "確定"
        If CanConfirm = False Then
          '依頼が処理出来ない理由を表示する
          ConfirmAction(mMsg, False)
        End If
    End Select
  End Sub
#End Region

#Region "航海士リスト"
  Private Sub DisplayEndDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles ItemList.FeedbackRequested
    ' Draws the drag cursor from the dragged crew member's card. Icon variant 0 is used for Copy,
    ' 1 for Move, and 2 for anything else.
    e.UseDefaultCursors = False

    Dim ImgPos As Bitmap
    Dim Iconimg As Icon

    If e.Effect = DragDropEffects.Copy Then
      ImgPos = Screens.Ships.RenderCrewCard(cItemDragged)
      Iconimg = ControlCapture.CreateDragIcon(ImgPos, 0, 56, False)
    ElseIf e.Effect = DragDropEffects.Move Then
      ImgPos = Screens.Ships.RenderCrewCard(cItemDragged)
      Iconimg = ControlCapture.CreateDragIcon(ImgPos, 1, 56, False)
    ElseIf e.Effect = DragDropEffects.None Then
      ImgPos = Screens.Ships.RenderCrewCard(cItemDragged)
      Iconimg = ControlCapture.CreateDragIcon(ImgPos, 2, 56, False)
    Else
      ImgPos = Screens.Ships.RenderCrewCard(cItemDragged)
      Iconimg = ControlCapture.CreateDragIcon(ImgPos, 2, 56, False)
    End If
    Dim cr As New Cursor(Iconimg.Handle)
    Cursor.Current = cr

    'アイコンを削除
    ControlCapture.DestroyIcon(Iconimg.Handle)
  End Sub

  '航海士リストからドラッグを開始する
  Private Sub ItemListRowTargeted(ByVal ID As Integer, ByVal Pic As PictureBox)
    ' Reads the crew ID from the row's "ID" column. The "航海士:" prefix marks a drag from the list,
    ' as opposed to "移動:" from a slot.
    cItemDragged = CInt(ItemList.GetCellValueByHeader(ID, "ID"))
    ' DoDragDrop blocks until the drop ends, so the cursor below is set after the drag has
    ' finished.
    Pic.DoDragDrop("航海士:" & cItemDragged, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)

    'カーソルを設定する
    Dim ImgPos As Bitmap = Screens.Ships.RenderCrewCard(cItemDragged)
    Dim Iconimg As Icon = ControlCapture.CreateDragIcon(ImgPos, 2, 56, False)
    Dim cr As New Cursor(Iconimg.Handle)
    Cursor.Current = cr

    'アイコンを削除
    ControlCapture.DestroyIcon(Iconimg.Handle)
  End Sub

  Private Sub listSetted() Handles ItemList.SelectionCleared
    cBar.Visible = False
  End Sub

  Private Sub ListCellHovered(ByVal ID As Integer, ByVal MemID As Integer) Handles ItemList.CellHovered
    ' Hovering a row shows that crew member's card.
    Dim cID As Integer = CInt(ItemList.GetCellValueByHeader(ID, "ID"))
    lShowCard(cID)
  End Sub

  Private Sub ListRowSelected(ByVal ID As Integer, ByVal MemID As Integer) Handles ItemList.RowSelected
    Dim cCnt As Integer
    Dim MemCnt As Integer
    Dim cID As Integer = CInt(ItemList.GetCellValueByHeader(ID, "ID"))
    ' A clicked row fills the first empty usable slot. If every usable slot is taken, nothing
    ' changes.
    cCnt = Screens.Game.GetUpgradeLevel(ExpeditionKind)
    MemCnt = -1

    For i As Integer = 0 To cCnt - 1
      '空欄に選択中の航海士をセットする
      If AssignedSlots(i) = 0 Then
        AssignedSlots(i) = cID
        lSetList()
        lDisplay()
        RefreshInfoBar()
        Exit For
      End If
    Next
  End Sub
#End Region

#Region "ドラッグアンドドロップ"
  Private Sub BoxDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
    ' Accepts "航海士:n" from the list or "移動:n" from another slot. If crew n is already in another
    ' slot, that slot receives this slot's previous occupant or becomes empty. Slots [5,7,0] with
    ' 5 dropped on slot 1 become [7,5,0]. Dropped on slot 2, they become [0,7,5].
    Dim cID As Integer = CInt(CType(sender, PictureBox).Tag)
    '航海士だけを移動させたい
    If e.Data.GetDataPresent(GetType(System.String)) Then
      Dim bGet As String = CStr(e.Data.GetData(GetType(String)))
      If bGet.StartsWith("航海士:") OrElse bGet.StartsWith("移動:") Then
        Dim VBuf() As String = bGet.Split(":"c)
        ' A non-numeric ID skips the assignment, but the list and slots are still rebuilt.
        If IsNumeric(VBuf(1)) Then
          Dim cNo As Integer = CInt(VBuf(1))

          '同じ航海士が別の枠にある場合は入れ替える
          Dim i As Integer
          For i = 0 To AssignedSlots.Length - 1
            If AssignedSlots(i) = cNo AndAlso i <> cID Then
              If AssignedSlots(cID) > 0 Then
                AssignedSlots(i) = AssignedSlots(cID)
              Else
                AssignedSlots(i) = 0
              End If
            End If
          Next i
          AssignedSlots(cID) = cNo
        End If
        '航海士リストの再構築
        lSetList()
        '航海士の枠の再表示
        lDisplay()
        'コストを再表示する
        RefreshInfoBar()
      End If
    End If
  End Sub

  '箱にドラッグが入る
  Private Sub BoxDragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
    ' Numeric payloads with either prefix get Move. Other strings get None. Non-string data leaves
    ' the effect as it was.
    Dim cID As Integer = CInt(CType(sender, PictureBox).Tag)
    '航海士だけを移動させたい
    If e.Data.GetDataPresent(GetType(System.String)) Then
      Dim bGet As String = CStr(e.Data.GetData(GetType(String)))
      If bGet.StartsWith("航海士:") = True Then
        Dim VBuf() As String = bGet.Split(":"c)
        If IsNumeric(VBuf(1)) = True Then
          e.Effect = DragDropEffects.Move
        Else
          e.Effect = DragDropEffects.None
        End If
      ElseIf bGet.StartsWith("移動:") = True Then
        Dim VBuf() As String = bGet.Split(":"c)
        If IsNumeric(VBuf(1)) = True Then
          e.Effect = DragDropEffects.Move
        Else
          e.Effect = DragDropEffects.None
        End If
      Else
        e.Effect = DragDropEffects.None
      End If
    End If
  End Sub

  Private Sub BoxGiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs)
    ' Same cursor mapping as DisplayEndDrag, applied while dragging from a slot.
    Dim cID As Integer = CInt(CType(sender, PictureBox).Tag)
    e.UseDefaultCursors = False

    Dim ImgPos As Bitmap
    Dim Iconimg As Icon

    If e.Effect = DragDropEffects.Copy Then
      ImgPos = Screens.Ships.RenderCrewCard(cItemDragged)
      Iconimg = ControlCapture.CreateDragIcon(ImgPos, 0, 56, False)
    ElseIf e.Effect = DragDropEffects.Move Then
      ImgPos = Screens.Ships.RenderCrewCard(cItemDragged)
      Iconimg = ControlCapture.CreateDragIcon(ImgPos, 1, 56, False)
    ElseIf e.Effect = DragDropEffects.None Then
      ImgPos = Screens.Ships.RenderCrewCard(cItemDragged)
      Iconimg = ControlCapture.CreateDragIcon(ImgPos, 2, 56, False)
    Else
      ImgPos = Screens.Ships.RenderCrewCard(cItemDragged)
      Iconimg = ControlCapture.CreateDragIcon(ImgPos, 2, 56, False)
    End If
    Dim cr As New Cursor(Iconimg.Handle)
    Cursor.Current = cr

    'アイコンを削除
    ControlCapture.DestroyIcon(Iconimg.Handle)
  End Sub

  Private Sub BoxMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Dim cID As Integer = CInt(CType(sender, PictureBox).Tag)
    If AssignedSlots(cID) > 0 Then
      If e.Button = MouseButtons.Left Then
        ' Only a left press on a filled slot starts a drag. The "移動:" prefix lets BoxDragDrop
        ' treat it as a move between slots.
        cItemDragged = AssignedSlots(cID)

        '指定位置からドラッグを開始
        Dim ret As DragDropEffects = cBoxes(cID).DoDragDrop("移動:" & cItemDragged, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)

        Dim WarP As MixedRecord = Screens.ShipItems.GetMixedRecord(cItemDragged)

        'カーソルを設定する
        Dim ImgPos As Bitmap = Screens.Ships.RenderCrewCard(cItemDragged)
        Dim Iconimg As Icon = ControlCapture.CreateDragIcon(ImgPos, 2, 56, False)
        Dim cr As New Cursor(Iconimg.Handle)
        Cursor.Current = cr

        'アイコンを削除
        ControlCapture.DestroyIcon(Iconimg.Handle)
      End If
    End If
  End Sub

  Private Sub BoxMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Dim cID As Integer = CInt(CType(sender, PictureBox).Tag)
    ' A right click on a filled slot empties it and hides the card.
    If AssignedSlots(cID) > 0 Then
      If e.Button = MouseButtons.Right Then
        '右クリックで枠から外す
        AssignedSlots(cID) = 0

        lSetList()
        lDisplay()
        RefreshInfoBar()
        cBar.Visible = False
      End If
    End If
  End Sub

  Private Sub BoxMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
    ' An empty slot passes 0 to lShowCard.
    Dim cID As Integer = CInt(CType(sender, PictureBox).Tag)

    '航海士情報の表示
    lShowCard(AssignedSlots(cID))
  End Sub

  Private Sub BoxMouseLeave(ByVal sender As Object, ByVal e As EventArgs)
    '航海士情報の表示
    lShowCard(0)
  End Sub
#End Region

  ''' <summary>
  ''' Parameterless handlers for the three events declared at the top of the class.
  ''' </summary>
  Public Delegate Sub ExitHandler()
  Public Delegate Sub DialogOpeningHandler()
  Public Delegate Sub DialogClosedHandler()

End Class
