''' <summary>
''' Runs a crew-training screen drawn on one full-form PictureBox. The player picks an ability,
''' places crew into up to six slots from a grid or by dragging, and confirms to pay action points
''' and gold, train each placed crew member and see a result panel. Slot contents live in 選択航海士,
''' where 0 means empty, and most loops use only the first GetUpgradeLevel(戦艦) entries. After a
''' change to the slots the handlers rebuild the list, redraw the slots and recompute costs; 金額計算
''' decides whether confirming is allowed, and 探検実行 spends, trains and then clears every slot.
''' Dialogs run modally by pumping messages until the overlay's Closed event clears a flag, with
''' ResultShowing and ResultClosed raised around them, and Begin must run after construction to
''' enable the screen.
''' </summary>
Public Class ExpeditionScreen
    Public Delegate Sub ReturnToPortHandler()
    Public Event ReturnToPortRequested As ReturnToPortHandler
    Public Delegate Sub ResultShowingHandler()
    Public Event ResultShowing As ResultShowingHandler
    Public Delegate Sub ResultClosedHandler()
    Public Event ResultClosed As ResultClosedHandler

    ''' <summary>
    ''' Root surface of the screen, whose Image holds the background that buttons and the grid draw
    ''' onto; its Enabled flag is the gate the click handlers check, and it is turned off while a
    ''' dialog is open or after returning to port.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    ''' <summary>
    ''' Grid of crew candidates: a row drag carries 航海士:ID, a row click fills the first empty slot,
    ''' and hovering shows the detail card.
    ''' </summary>
    Private WithEvents cList As GraphicalGridControl
    '航海士の枠
    Private 航海士枠(5) As PictureBox
    '金額
    Private 金額 As PictureBox
    '詳細表示
    Private 詳細 As PictureBox
    '枠に配置した航海士
    Private 選択航海士(5) As Integer
    'ドラッグ中の航海士
    Private ドラッグID As Integer
    ''' <summary>
    ''' Index 0 returns to port, 1 confirms and 2 to 7 choose the ability; each button's caption is
    ''' also its Tag, and メニューボタン_Click matches on that caption.
    ''' </summary>
    Private メニューボタン(7) As MenuButton
    ''' <summary>
    ''' Six save/load buttons: 0 to 2 store the current slots into sets 0 to 2, and 3 to 5 load sets
    ''' 0 to 2 back, with sets kept per ability.
    ''' </summary>
    Private セーブボタン(5) As MenuButton
    '表示研究値
    Private 研究値表示 As String
    ''' <summary>
    ''' WithEvents lets cMSG_Closed fire for whichever overlay is currently assigned, and assigning
    ''' Nothing after a dialog drops that link.
    ''' </summary>
    Private WithEvents cMSG As DialogOverlay
    ''' <summary>
    ''' Set before a dialog opens and cleared only by cMSG_Closed; both modal wait loops spin on it.
    ''' </summary>
    Private メッセージ表示中 As Boolean = False
    ''' <summary>
    ''' Result of the last 金額計算; 確定 trains only when this is true and otherwise shows 実行不能メッセージ.
    ''' </summary>
    Private 訓練可能 As Boolean = False
    Private 実行不能メッセージ As String = ""
    '研究値種類
    Private 研究値種類 As DeviceRegisters.RegisterIndex
    ''' <summary>
    ''' Ten AP item boxes; box n consumes item 160+n and restores (n+1)*10 action points.
    ''' </summary>
    Private APアイテム(9) As PictureBox

    ''' <summary>
    ''' Builds and shows the modal result panel: a darkened snapshot of the screen inside a centred
    ''' 800x480 box, message lines on the left, the AP figure, up to four item tiles, and each
    ''' filled slot's card with its training text on the right. Crew-item entries also add Counter2
    ''' copies of the item to inventory here, so the grant happens while the panel is being drawn.
    ''' Returns only after the overlay closes, then re-enables the screen and hides the detail
    ''' panel.
    ''' </summary>
    Private Sub 探検結果表示(ByVal 表示メッセージ_ByVal As String, ByVal 表示獲得AP_ByVal As Integer, ByVal 表示レアアイテム_ByVal() As String, ByVal 表示ねがい玉_ByVal As Collection)
        '表示サイズ
        Dim 表示サイズ As New Size(800, 480)
        ' Centres the box on Disp, and integer division keeps the corner on whole pixels.
        Dim 表示座標 As New Point((Me.Disp.Width - 表示サイズ.Width) \ 2, (Me.Disp.Height - 表示サイズ.Height) \ 2)
        'フォント
        Dim 標準フォント As New Font("MS UI Gothic", 14)
        Dim ゴールドフォント As New Font("MS UI Gothic", 12)
        'ビットマップ
        Dim 表示ビットマップ As Bitmap = ControlCapture.CaptureToBitmap(Me.Disp) '現在表示のバックアップ
        Call Helpers.OverlayColorRectangle(表示ビットマップ, 表示座標, 表示サイズ, Color.Black, 50) '背景設定
        Call Helpers.DrawBitmapBorder(表示ビットマップ, 表示座標, 表示サイズ, Color.Gold, 1) '枠くくり線
        '描画関連
        Using 描画 As Graphics = Graphics.FromImage(表示ビットマップ)
            ' Normalises CRLF to CR before splitting, so either line ending gives one entry per
            ' line; each line sits 20 px below the one before.
            Dim メッセージ配列() As String = 表示メッセージ_ByVal.Replace(vbCrLf, vbCr).Split(vbCr)
            For 行 As Integer = 0 To メッセージ配列.Count - 1
                Helpers.DrawAlignedText(描画, メッセージ配列(行), 標準フォント, New RectangleF(表示座標.X + 20, 表示座標.Y + 20 + 行 * 20, 360, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Next
            '獲得AP
            Dim 表示AP行数 As Integer = 0
            ' The frame, icon and two text rows are drawn only for a positive amount; zero or less
            ' leaves that area empty.
            If 表示獲得AP_ByVal > 0 Then
                '枠画像
                描画.DrawImage(Screens.Images.GetImage("枠システム"), 表示座標.X + 20, 表示座標.Y + 300, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                描画.DrawImage(Screens.Images.GetImage("AP"), 表示座標.X + 23, 表示座標.Y + 303, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                '獲得AP
                Helpers.DrawAlignedText(描画, "AP獲得", 標準フォント, New RectangleF(表示座標.X + 80, 表示座標.Y + 300, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(描画, "+" & 表示獲得AP_ByVal.ToString("0,#"), 標準フォント, New RectangleF(表示座標.X + 80, 表示座標.Y + 320, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                '次の書式
                表示AP行数 += 1
            End If
            '獲得アイテム
            If 表示ねがい玉_ByVal.Count > 0 AndAlso 表示ねがい玉_ByVal.Count <= 4 Then
                ' Tile index for a two-column grid: column = index Mod 2 (190 px apart) and row =
                ' index \ 2 (70 px apart). Index 3 lands in column 1, row 1, so its frame sits 210
                ' px right of and 230 px below the box corner.
                Dim 表示書式 As Integer = 0
                '表示
                For Each アイテム As TripleSettings In 表示ねがい玉_ByVal
                    With アイテム
                        ' Only the 航海士アイテム tier fills in the name, icon key and count; in that
                        ' case Counter1 is the item ID and Counter2 the quantity.
                        Dim 表示区分 As CrewManager.Tier = CType(.Counter0, CrewManager.Tier)
                        Dim イメージアドレス２ As String = ""
                        Dim イメージアドレス１ As String = ""
                        Dim 表示名称 As String = ""
                        '総数
                        Dim 数 As String = ""
                        '名称セット
                        Select Case 表示区分
                            Case CrewManager.Tier.航海士アイテム
                                Dim 一時ユニット As UnitStats = Screens.ShipItems.GetUnitStats(.Counter1)
                                表示名称 = 一時ユニット.Name
                                イメージアドレス２ = Screens.Ships.GetIconKey(.Counter1)
                                '枠画像
                                イメージアドレス１ = "枠航海士アイテム"
                                数 = .Counter2 & "個"
                                ' Adds one inventory copy per unit of Counter2, so a count of 3
                                ' calls AddItem three times.
                                For 連結 As Integer = 1 To .Counter2
                                    Screens.Ships.AddItem(.Counter1)
                                Next
                        End Select
                        '描画（名称、数）
                        描画.DrawImage(Screens.Images.GetImage(イメージアドレス１), 表示座標.X + 20 + (表示書式 Mod 2) * 190, 表示座標.Y + 160 + (表示書式 \ 2) * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        描画.DrawImage(Screens.Images.GetImage(イメージアドレス２), 表示座標.X + 23 + (表示書式 Mod 2) * 190, 表示座標.Y + 163 + (表示書式 \ 2) * 70, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        Helpers.DrawAlignedText(描画, 表示名称, ゴールドフォント, New RectangleF(表示座標.X + 80 + (表示書式 Mod 2) * 190, 表示座標.Y + 160 + (表示書式 \ 2) * 70, 140, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Helpers.DrawAlignedText(描画, 数, 標準フォント, New RectangleF(表示座標.X + 80 + (表示書式 Mod 2) * 190, 表示座標.Y + 180 + (表示書式 \ 2) * 70, 110, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End With
                    表示書式 += 1
                Next
            ElseIf 表示ねがい玉_ByVal.Count > 4 Then
                For Each アイテム As TripleSettings In 表示ねがい玉_ByVal
                    With アイテム
                    End With
                Next
            End If
            ' Walks all six slots, not just the unlocked ones; each occupied slot's card is drawn
            ' 70 px below the previous one, with its text lines from the matching array entry
            ' beside it.
            For 表示強化 As Integer = 0 To 5
                If Me.選択航海士(表示強化) > 0 Then
                    Dim img As Bitmap = Screens.Ships.RenderCrewCard(Me.選択航海士(表示強化))
                    描画.DrawImage(img, 表示座標.X + 400, 表示座標.Y + 20 + 表示強化 * 70, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    ' The card bitmap is used only for this one draw, so it is disposed straight
                    ' away.
                    img.Dispose()
                    Dim 行配列() As String = 表示レアアイテム_ByVal(表示強化).Replace(vbCrLf, vbCr).Split(vbCr)
                    For 行番号 As Integer = 0 To 行配列.Count - 1
                        Helpers.DrawAlignedText(描画, 行配列(行番号), 標準フォント, New RectangleF(表示座標.X + 460, 表示座標.Y + 20 + 表示強化 * 70 + 行番号 * 20, 340, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Next
                End If
            Next
        End Using
        '処理が終わるまで放置
        Me.Disp.Enabled = False
        ' Raised before the overlay appears, so listeners can react while the screen is blocked;
        ' ResultClosed follows once the overlay has closed.
        RaiseEvent ResultShowing()
        '表示
        Me.メッセージ表示中 = True
        ' Assigning the WithEvents field hooks this overlay's Closed event to cMSG_Closed, which
        ' is what ends the wait loop below.
        Me.cMSG = New DialogOverlay(Screens.MainForm, 表示座標, 表示サイズ, 表示ビットマップ, "はい", "いいえ")
        Call Me.cMSG.ShowMessage("", False, False, 10, "")
        Application.DoEvents()
        ' Modal wait: sleeps 100 ms and pumps messages so the overlay stays responsive, until
        ' メッセージ表示中 is cleared.
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While Me.メッセージ表示中
        Application.DoEvents()
        表示ビットマップ.Dispose()
        ' Puts the screen back above the overlay, which was placed on the main form, before the
        ' overlay's bitmap is released.
        Me.Disp.BringToFront()
        Me.cMSG.ReleaseBitmap()
        Me.cMSG = Nothing
        RaiseEvent ResultClosed()
        Me.Disp.Enabled = True
        標準フォント.Dispose()
        ゴールドフォント.Dispose()
        Me.詳細.Visible = False
    End Sub
    ''' <summary>
    ''' Runs one training round for the placed crew. It sums the crew count and ability values,
    ''' charges renown, AP and gold, applies the crew-pattern bonus, may pick a reward item, trains
    ''' each slot's crew and shows the result, then clears every slot. It is called only from 確定,
    ''' after 金額計算 has allowed it.
    ''' </summary>
    Private Sub 探検実行()
        '計算要素
        Dim 計算共通_費用 As Integer = Screens.Game.VoyageCount + Screens.Game.ActionPoints + Screens.Game.Level
        Dim 探検人数 As Integer = 0
        Dim 計算共通_合計値 As Integer = 0
        '表示
        Dim 表示メッセージ(5) As String
        '表示名作成
        Const 表示メッセージ書式 As String = "の訓練を行いました"
        ' First result line: the chosen ability name followed by the fixed suffix.
        Dim 表示成功文字列 As String = Me.研究値表示 & 表示メッセージ書式
        Dim 表示獲得アイテム As New Collection
        '集計･計算処理
        For 計算探検 As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.戦艦) - 1
            If Me.選択航海士(計算探検) > 0 Then
                探検人数 += 1
                計算共通_費用 = 計算共通_費用 + Me.選択航海士(計算探検)
            End If
        Next
        'メンバーの事前処理
        For 計算探検 As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.戦艦) - 1
            If Me.選択航海士(計算探検) > 0 Then
                ' The same ability value feeds both the candidate seed and the base total for
                ' training gains.
                Dim 能力値 As Integer = Screens.Ships.GetAbilityValue(Me.選択航海士(計算探検), Me.研究値種類, True, True)
                表示メッセージ(計算探検) = Screens.Ships.GetCrewName(Me.選択航海士(計算探検))
                計算共通_費用 = 計算共通_費用 + 能力値
                '追加値計算
                計算共通_合計値 = 計算共通_合計値 + 能力値
            End If
        Next
        'チームボーナス
        Dim 個別_チームボーナス種類 As Integer = Screens.Game.GetCapacityCost(探検人数, GameState.CapacityKind.人数)
        ' The crew-count figure from GetCapacityCost is added as renown and later shown in the
        ' result panel as the AP amount.
        Screens.Game.AddRenown(個別_チームボーナス種類)
        ' This AP charge is the same figure 金額計算 shows: capacity level times crew count, so level
        ' 4 with 2 crew costs 8.
        Dim 計算共通_人数ボーナス As Integer = Screens.Game.GetCapacityLevel(GameState.CapacityKind.人数) * 探検人数
        Screens.Game.ConsumeActionPoints(計算共通_人数ボーナス, True)
        ' This gold charge also matches 金額計算: village level × 20 × crew count, so level 3 with 2
        ' crew costs 120.
        Dim 計算共通_効果値追加 As Integer = Screens.Islands.GetVillageLevel(Screens.Game.ShipCount) * 20 * 探検人数
        Screens.Game.SpendGold(計算共通_効果値追加)
        Screens.Sounds.Play("お金")
        '獲得AP
        Dim 計算個別_お魚歓喜フラグ As Boolean = False
        Dim 計算個別_お魚ボーナス As Integer = 0
        ' The pattern bonus is evaluated only for two or more crew, and a positive percent scales
        ' the total; 100 with 50% gives Fix(150.0) = 150.
        If 探検人数 > 1 Then
            計算個別_お魚ボーナス = Screens.Ships.EvaluateCrewPattern(Me.選択航海士)
            If 計算個別_お魚ボーナス > 0 Then
                計算個別_お魚歓喜フラグ = True
                計算共通_合計値 = Fix(計算共通_合計値 * (1 + (計算個別_お魚ボーナス / 100)))
            End If
        End If
        ' Both limits come from the village level V: 1 + V \ 10 and Fix(V / 1.5), so V = 6 gives 1
        ' and 4. A positive result becomes a one-count crew item in the result panel.
        Dim 個別_獲得AP As Integer = Screens.Islands.PickRecruitCandidate(1 + Screens.Islands.GetVillageLevel(Screens.Game.ShipCount) \ 10, Fix(Screens.Islands.GetVillageLevel(Screens.Game.ShipCount) / 1.5), 計算共通_費用, WorldManager.CandidateGroup.航海士, Me.研究値種類)
        '結果－アイテム獲得
        If 個別_獲得AP > 0 Then
            ' Counter1 holds the picked ID, Counter0 the tier and Counter2 the quantity; these are
            ' the fields 探検結果表示 reads and grants from.
            Dim 獲得アイテム As New TripleSettings("王国見聞録2")
            With 獲得アイテム
                .Counter1 = 個別_獲得AP
                .Counter0 = CrewManager.Tier.航海士アイテム
                .Counter2 = 1
            End With
            表示獲得アイテム.Add(獲得アイテム)
        End If
        'メッセージ
        If 計算個別_お魚歓喜フラグ Then
            表示成功文字列 = Helpers.JoinText(表示成功文字列, "チームボーナス発動 " & Me.研究値表示 & "値+" & 計算個別_お魚ボーナス & "%")
        End If
        '獲得値と増加値
        Dim 計算共通_合計値追加 As Integer = 20 + Screens.Islands.GetVillageLevel(Screens.Game.ShipCount) ^ 2 \ 4 + 計算共通_合計値
        ' The bonus percent is applied again to this sum, so 179 at 50% becomes Fix(268.5) = 268.
        If 計算個別_お魚ボーナス > 0 Then
            計算共通_合計値追加 = Fix(計算共通_合計値追加 * (1 + (計算個別_お魚ボーナス / 100)))
        End If
        For 計算探検 As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.戦艦) - 1
            If Me.選択航海士(計算探検) > 0 Then
                Dim 追加確率 As Boolean = False
                ' Returns the gain; the Boolean argument is read afterwards as the flag for a
                ' newly learned specialty skill.
                Dim 現在訓練値 As Integer = Screens.Ships.TrainAbility(Me.選択航海士(計算探検), Me.研究値種類, 計算共通_合計値追加, 追加確率, True)
                Dim メッセージ As String = ""
                If 現在訓練値 > 0 Then
                    メッセージ = Me.研究値表示 & "が" & Screens.Ships.GetAbilityValue(Me.選択航海士(計算探検), Me.研究値種類, True, False) & "(+" & 現在訓練値 & ")になった"
                End If
                If 追加確率 Then
                    メッセージ = Helpers.JoinText(メッセージ, Screens.Ships.GetSkillName(Screens.Ships.GetSpecialty(Me.選択航海士(計算探検))) & "を覚えた")
                End If
                ' The slot's text receives the combined gain and skill message only when the gain
                ' is positive.
                If 現在訓練値 > 0 Then
                    表示メッセージ(計算探検) = Helpers.JoinText(表示メッセージ(計算探検), メッセージ)
                End If
            End If
        Next
        ' Passes the renown figure as the AP amount and the per-slot texts as the captions beside
        ' the cards.
        Call 探検結果表示(表示成功文字列, 個別_チームボーナス種類, 表示メッセージ, 表示獲得アイテム)
        ' Clearing the slots afterwards forces a fresh selection and recomputes costs against the
        ' reduced AP and gold.
        Call Me.枠初期化()
    End Sub
    ''' <summary>
    ''' Recomputes the cost panel for the placed crew and sets 訓練可能. Training needs at least one
    ''' crew member, an AP cost within current action points and a gold cost within current gold;
    ''' when any of these fails, 実行不能メッセージ collects the reasons.
    ''' </summary>
    Private Sub 金額計算()
        Dim 計算個別_人数 As Integer = 0
        Dim 計算個別_数値合計 As Integer = 0

        For 探検 As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.戦艦) - 1
            If Me.選択航海士(探検) > 0 Then
                計算個別_数値合計 += Screens.Ships.GetAbilityValue(Me.選択航海士(探検), Me.研究値種類, True, False)
                計算個別_人数 += 1
            End If
        Next
        Dim 計算個別_人数ボーナス As Integer = 0
        If 計算個別_人数 > 0 Then
            計算個別_人数ボーナス = Screens.Game.GetCapacityLevel(GameState.CapacityKind.人数) * 計算個別_人数
        End If
        Dim 計算個別_Font As New Font("MS UI Gothic", 12)
        Dim 表示Y座標 As Integer = 2
        Dim 計算個別_費用 As Integer = Screens.Islands.GetVillageLevel(Screens.Game.ShipCount) * 20 * 計算個別_人数
        '表示
        Using 描画 As Graphics = Graphics.FromImage(Me.金額.Image)
            描画.DrawImage(Screens.Images.GetImage("探検"), 0, 0, New Rectangle(Me.金額.Left, Me.金額.Top, Me.金額.Width, Me.金額.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(描画, New Point(0, 0), New Size(Me.金額.Width, Me.金額.Height), Color.Black, 30)
            Helpers.DrawBorder(描画, Me.金額.Width, Me.金額.Height, 1, Color.Gold)
            Helpers.DrawAlignedText(描画, "行動力 = ", 計算個別_Font, New RectangleF(2, 表示Y座標, 72, Me.金額.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            ' Costs the player cannot cover are drawn in red: AP when it exceeds current action
            ' points, gold when it exceeds current gold.
            If Screens.Game.ActionPoints >= 計算個別_人数ボーナス Then
                Helpers.DrawAlignedText(描画, 計算個別_人数ボーナス, 計算個別_Font, New RectangleF(70, 0, 36, Me.金額.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(描画, 計算個別_人数ボーナス, 計算個別_Font, New RectangleF(70, 0, 36, Me.金額.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            End If
            Helpers.DrawAlignedText(描画, Me.研究値表示 & "訓練費用 = ", 計算個別_Font, New RectangleF(100, 表示Y座標, 118, Me.金額.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            If 計算個別_費用 > Screens.Game.Gold Then
                Helpers.DrawAlignedText(描画, 計算個別_費用.ToString("#,0"), 計算個別_Font, New RectangleF(218, 0, 80, Me.金額.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Helpers.DrawAlignedText(描画, 計算個別_費用.ToString("#,0"), 計算個別_Font, New RectangleF(218, 0, 80, Me.金額.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If
            Helpers.DrawAlignedText(描画, Me.研究値表示 & "値合計 = " & 計算個別_数値合計, 計算個別_Font, New RectangleF(300, 0, 200, Me.金額.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        End Using
        Me.金額.Refresh()
        計算個別_Font.Dispose()
        Me.実行不能メッセージ = ""
        ' Uses the same comparisons as the red highlighting, so a red figure means 確定 will refuse.
        If 計算個別_人数 > 0 AndAlso 計算個別_人数ボーナス <= Screens.Game.ActionPoints AndAlso 計算個別_費用 <= Screens.Game.Gold Then
            Me.訓練可能 = True
        Else
            Me.訓練可能 = False
            ' Reasons are appended in order: no crew, then AP, then gold.
            If 計算個別_人数 = 0 Then Me.実行不能メッセージ = "訓練を実行する航海士がいません"
            If 計算個別_人数ボーナス > Screens.Game.ActionPoints Then Me.実行不能メッセージ = Helpers.JoinText(Me.実行不能メッセージ, "")
            If 計算個別_費用 > Screens.Game.Gold Then Me.実行不能メッセージ = Helpers.JoinText(Me.実行不能メッセージ, Me.研究値表示 & "訓練費用が足りません")
        End If
    End Sub
    ''' <summary>
    ''' Redraws each unlocked slot with its placed crew card or the empty-frame image; slots past
    ''' the upgrade level are left as they are.
    ''' </summary>
    Private Sub 枠書換()
        For 色々 As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.戦艦) - 1
            If Me.選択航海士(色々) > 0 Then
                Using 描画 As Graphics = Graphics.FromImage(Me.航海士枠(色々).Image)
                    Dim imgCaps As Bitmap = Screens.Ships.RenderCrewCard(Me.選択航海士(色々))
                    描画.DrawImage(imgCaps, 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    imgCaps.Dispose()
                End Using
                ' Refresh repaints at once, because the Image was changed in place.
                Me.航海士枠(色々).Refresh()
            Else
                Using 描画 As Graphics = Graphics.FromImage(Me.航海士枠(色々).Image)
                    描画.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                End Using
                Me.航海士枠(色々).Refresh()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the crew grid from the placed IDs, sorted by the current ability's column, and
    ''' hides the grid and the detail panel when no rows come back. It then paints every unlocked
    ''' slot as empty and shows it, which wipes the cards, so callers run 枠書換 after it.
    ''' </summary>
    Private Sub メニュー書き換え()
        'グループ処理部
        Dim group As New Collection
        For 規程数 As Integer = 0 To 5
            If Me.選択航海士(規程数) > 0 Then
                ' Each placed ID is wrapped as a CaptainRecord, with the ID as a string in field
                ' 0.
                Dim 引数 As New CaptainRecord(0)
                引数.SetValue(0, CStr(Me.選択航海士(規程数)))
                group.Add(引数)
            End If
        Next
        Dim bData As ArrayList = Screens.Ships.BuildRecruitRows(group)
        If bData.Count > 0 Then
            ' The sort column is 2 plus the ability index, so each ability sorts by its own
            ' column.
            Helpers.SortListWithDuplicates(bData, 2 + Me.研究値種類, True)
            Me.cList.LoadGrid(Screens.Tables.GetHeaders("航海士"), bData, False)
            Me.cList.Visible = True
        Else
            Me.cList.Visible = False
            Me.詳細.Visible = False
        End If
        For 個別 As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.戦艦) - 1
            Using 描画 As Graphics = Graphics.FromImage(Me.航海士枠(個別).Image)
                描画.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            End Using
            Me.航海士枠(個別).Visible = True
        Next
    End Sub

    ''' <summary>
    ''' Empties all six slots, then redraws the header, slots, list, cost panel and AP boxes; used
    ''' on start, after each training round and on an ability change.
    ''' </summary>
    Private Sub 枠初期化()
        For 個別 As Integer = 0 To 5
            Me.選択航海士(個別) = 0
        Next
        Call Screens.DrawHeader(Me.Disp, "探検")
        Call Me.枠書換()
        Call Me.メニュー書き換え()
        Call Me.金額計算()
        Call Screens.DrawActionPoints(Me.APアイテム)
    End Sub
    ''' <summary>
    ''' Starts on the 統率 ability, resets the slots and makes the screen the enabled top layer; the
    ''' constructor leaves Disp disabled until this runs.
    ''' </summary>
    Public Sub Begin()
        Me.研究値表示 = "統率"
        Me.研究値種類 = DeviceRegisters.RegisterIndex.統率
        Call Me.枠初期化()
        With Me.Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Builds every control once on the parent form: the background, eight menu buttons, six save
    ''' buttons, the grid, six slots, the cost and detail panels and ten AP boxes.
    ''' </summary>
    Public Sub New(ByRef 親フォーム As Form)
        Me.Disp = New PictureBox
        Dim 背景 As New Bitmap(親フォーム.Width, 親フォーム.Height)
        Using 描画 As Graphics = Graphics.FromImage(背景)
            描画.DrawImage(Screens.Images.GetImage("探検"), 0, 0, New Rectangle(0, 0, 背景.Width, 背景.Height), GraphicsUnit.Pixel)
        End Using
        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(親フォーム.Width, 親フォーム.Height)
            .Image = 背景
            .Enabled = False
            .Visible = True
        End With
        親フォーム.Controls.Add(Me.Disp)
        'メニュー
        Dim ボタン色() As Integer = {7, 7, 5, 5, 5, 5, 5, 5}
        Dim ボタン番号() As Integer = {1, 0, 0, 1, 2, 4, 3, 5}
        Dim ボタン名() As String = {"港に戻る", "確定", "統率", "戦闘", "観察", "知略", "器用", "交渉"}
        ' Buttons 0 and 1 sit at the bottom left and bottom right; the ability buttons are placed
        ' by the loop below.
        Me.メニューボタン(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.画像, 0)
        With Me.メニューボタン(0)
            .Draw(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, ボタン色(0), ボタン番号(0), ボタン名(0))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = ボタン名(0)
            AddHandler Me.メニューボタン(0).ButtonClick, AddressOf Me.メニューボタン_Click
        End With
        Me.Disp.Controls.Add(Me.メニューボタン(0))
        Me.メニューボタン(1) = New MenuButton(New Point(1010, 600), New Size(100, 25), MenuButton.ButtonStyle.画像, 0)
        With Me.メニューボタン(1)
            .Draw(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, ボタン色(1), ボタン番号(1), ボタン名(1))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = ボタン名(1)
            AddHandler Me.メニューボタン(1).ButtonClick, AddressOf Me.メニューボタン_Click
        End With
        Me.Disp.Controls.Add(Me.メニューボタン(1))
        For 番号 As Integer = 2 To 7
            ' Ability buttons form one row at 120 px steps from x = 100, so button 4 sits at x =
            ' 340.
            Me.メニューボタン(番号) = New MenuButton(New Point(100 + (番号 - 2) * 120, 80), New Size(100, 25), MenuButton.ButtonStyle.画像, 0)
            With Me.メニューボタン(番号)
                .Draw(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, ボタン色(番号), ボタン番号(番号), ボタン名(番号))
                .Visible = True
                .Enabled = True
                .Tag = ボタン名(番号)
                AddHandler Me.メニューボタン(番号).ButtonClick, AddressOf Me.メニューボタン_Click
                .AllowDrop = True
            End With
            Me.Disp.Controls.Add(Me.メニューボタン(番号))
        Next
        'セーブ・ロード
        For 番号 As Integer = 0 To 5
            ' Two columns of three: n \ 3 picks x (1050 or 980) and n Mod 3 picks y, so button 4
            ' sits at (980, 145).
            Me.セーブボタン(番号) = New MenuButton(New Point(1050 - (番号 \ 3) * 70, 125 + (番号 Mod 3) * 20), New Size(60, 15), MenuButton.ButtonStyle.画像, 0)
            With Me.セーブボタン(番号)
                .Draw(Me.Disp.Image, Screens.Images.GetImage("メンバーリストbase"), Screens.Images.GetImage("メンバーリストover"), 60, 15, 番号, 0, CStr(番号))
                .Visible = True
                .Enabled = True
                .Tag = 番号
                AddHandler Me.セーブボタン(番号).ButtonClick, AddressOf Me.セーブボタン_Click
                AddHandler Me.セーブボタン(番号).ButtonValue, AddressOf Me.セーブボタン_表示
                AddHandler Me.セーブボタン(番号).ButtonHover, AddressOf Me.セーブボタン_非表示
                .AllowDrop = True
            End With
            Me.Disp.Controls.Add(Me.セーブボタン(番号))
        Next
        '航海士一覧
        Me.cList = New GraphicalGridControl(New Point(350, 200), Me.Disp.Image, False)
        With Me.cList
            .CheckEnabled = False
            .MultiSelect = False
            .RowHeight = 22
            .VisibleRows = 16
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
        End With
        Me.Disp.Controls.Add(Me.cList)
        '枠
        Dim 枠画像(5) As Bitmap
        For 枠 As Integer = 0 To 5
            Me.航海士枠(枠) = New PictureBox
            With Me.航海士枠(枠)
                ' Slots are 56 px squares at 62 px steps from x = 600, and stay hidden until
                ' メニュー書き換え shows the unlocked ones.
                .Location = New Point(600 + 枠 * 62, 125)
                .Size = New Size(56, 56)
                .Visible = False
                .Enabled = True
                .AllowDrop = True
                枠画像(枠) = New Bitmap(.Size.Width, .Size.Height)
                .Image = 枠画像(枠)
                ' Holds the slot index that every slot handler reads back.
                .Tag = 枠
                AddHandler .DragOver, AddressOf Me.航海士枠_DragOver
                AddHandler .DragDrop, AddressOf Me.航海士枠_DragDrop
                AddHandler .MouseDown, AddressOf Me.航海士枠_MouseDown
                AddHandler .GiveFeedback, AddressOf Me.航海士枠_GiveFeedback
                AddHandler .MouseLeave, AddressOf Me.航海士枠_MouseLeave
                AddHandler .MouseEnter, AddressOf Me.航海士枠_MouseEnter
                AddHandler .MouseUp, AddressOf Me.航海士枠_MouseUp
            End With
            Me.Disp.Controls.Add(Me.航海士枠(枠))
        Next
        '金額
        Me.金額 = New PictureBox
        With Me.金額
            .Location = New Point(500, 600)
            .Size = New Size(500, 25)
            .Image = New Bitmap(.Size.Width, .Size.Height)
            .Visible = True
            .AllowDrop = True
        End With
        Me.Disp.Controls.Add(Me.金額)
        '詳細
        Me.詳細 = New PictureBox
        With Me.詳細
            .Location = New Point(110, 210)
            .Size = New Size(230, 210)
            .Image = New Bitmap(.Size.Width, .Size.Height)
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.詳細)
        'APアイテム
        Dim AP画像(9) As Bitmap
        For 番号 As Integer = 0 To 9
            Me.APアイテム(番号) = New PictureBox
            With Me.APアイテム(番号)
                ' Boxes sit at 30 px steps from x = 820, and the Tag holds the box number the
                ' click handler uses.
                .Location = New Point(820 + 番号 * 30, 80)
                .Size = New Size(25, 25)
                AP画像(番号) = New Bitmap(.Size.Width, .Size.Height)
                .Image = AP画像(番号)
                .Visible = True
                .Tag = 番号
                AddHandler .MouseUp, AddressOf Me.APアイテム_MouseUp
            End With
            Me.Disp.Controls.Add(Me.APアイテム(番号))
        Next
    End Sub

    ''' <summary>
    ''' Uses one AP item from the clicked box when the player holds it and action points are below
    ''' the maximum; box 2, for example, uses item 162 for 30 points. Then it redraws the header, AP
    ''' boxes, list, slots and cost, because the new total can change whether training is allowed.
    ''' </summary>
    Private Sub APアイテム_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim 番号 As Integer = CInt(CType(sender, PictureBox).Tag)
        Dim アイテムID As Integer = 160 + 番号
        If Screens.Ships.GetItemQuantity(アイテムID) > 0 AndAlso Screens.Game.ActionPoints < Screens.Game.GetMaxActionPoints() Then
            Screens.Ships.ReduceItem(アイテムID, 1)
            Screens.Game.AddActionPoints((番号 + 1) * 10)
            Screens.DrawHeader(Me.Disp, "探検")
            Screens.DrawActionPoints(Me.APアイテム)
            Me.メニュー書き換え()
            Me.枠書換()
            Me.金額計算()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing while the screen is hidden or disabled. Buttons 0 to 2 write all six slots into
    ''' sets 0 to 2 and preview that set; buttons 3 to 5 read sets 0 to 2 back into the slots and
    ''' refresh. Sets are keyed by UpgradeKind.戦艦 plus the current ability, so each ability keeps
    ''' its own three sets.
    ''' </summary>
    Private Sub セーブボタン_Click(ByVal 番号 As String)
        If Me.Disp.Visible Then
            If Not Me.Disp.Enabled Then Exit Sub
            Select Case 番号
                Case 0, 1, 2
                    For 枠 As Integer = 0 To 5
                        ' Stores all six slots, including the locked ones.
                        Screens.Ships.SetFleetLinkValue(CType(GameState.UpgradeKind.戦艦 + Me.研究値種類, GameState.UpgradeKind), CInt(番号), 枠, Me.選択航海士(枠))
                    Next
                    Screens.DrawCrewPanel(Me.Disp, Me.詳細, CType(GameState.UpgradeKind.戦艦 + Me.研究値種類, GameState.UpgradeKind), CInt(番号))
                Case 3, 4, 5
                    For 枠 As Integer = 0 To 5
                        Me.選択航海士(枠) = Screens.Ships.GetFleetLinkValue(CType(GameState.UpgradeKind.戦艦 + Me.研究値種類, GameState.UpgradeKind), CInt(番号) - 3, 枠)
                    Next
                    Me.メニュー書き換え()
                    Me.枠書換()
                    Me.金額計算()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Hover preview that maps buttons 3 to 5 onto sets 0 to 2, so the save and load buttons of a
    ''' pair show the same set.
    ''' </summary>
    Private Sub セーブボタン_表示(ByVal 番号 As String)
        Dim 表示番号 As Integer
        Select Case 番号
            Case 0, 1, 2
                表示番号 = CInt(番号)
            Case Else
                表示番号 = CInt(番号) - 3
        End Select
        Screens.DrawCrewPanel(Me.Disp, Me.詳細, CType(GameState.UpgradeKind.戦艦 + Me.研究値種類, GameState.UpgradeKind), 表示番号)
    End Sub

    Private Sub セーブボタン_非表示()
        Me.詳細.Visible = False
    End Sub

    ''' <summary>
    ''' Accepts string data 航海士:ID from the grid or 移動:ID from a slot, and places the ID in the
    ''' target slot. If the ID already sits in another slot, that slot takes the target's previous
    ''' crew or becomes empty, so an ID is not left in two slots; with slots [5, 9], dropping 5 onto
    ''' slot 1 gives [9, 5].
    ''' </summary>
    Private Sub 航海士枠_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim 枠 As Integer = CInt(CType(sender, PictureBox).Tag)
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim データ As String = CStr(e.Data.GetData(GetType(String)))
            If データ.StartsWith("航海士:") OrElse データ.StartsWith("移動:") Then
                Dim 分割() As String = データ.Split(":"c)
                ' A non-numeric ID changes no slot, though the refresh below still runs.
                If IsNumeric(分割(1)) Then
                    Dim ID As Integer = CInt(分割(1))
                    ' Checks all six slots, not just the unlocked ones.
                    For 番号 As Integer = 0 To Me.選択航海士.Length - 1
                        If Me.選択航海士(番号) = ID AndAlso 番号 <> 枠 Then
                            If Me.選択航海士(枠) > 0 Then
                                Me.選択航海士(番号) = Me.選択航海士(枠)
                            Else
                                Me.選択航海士(番号) = 0
                            End If
                        End If
                    Next
                    Me.選択航海士(枠) = ID
                End If
                Me.メニュー書き換え()
                Me.枠書換()
                Me.金額計算()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Allows Move only for the two known prefixes followed by a numeric ID, and any other string
    ''' shows no-drop; non-string data leaves the effect untouched.
    ''' </summary>
    Private Sub 航海士枠_DragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim データ As String = CStr(e.Data.GetData(GetType(String)))
            If データ.StartsWith("航海士:") Then
                Dim 分割() As String = データ.Split(":"c)
                If IsNumeric(分割(1)) Then
                    e.Effect = DragDropEffects.Move
                Else
                    e.Effect = DragDropEffects.None
                End If
            ElseIf データ.StartsWith("移動:") Then
                Dim 移動分割() As String = データ.Split(":"c)
                If IsNumeric(移動分割(1)) Then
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
    ''' Replaces the default cursor with the dragged crew's card, using icon style 0 for Copy, 1 for
    ''' Move and 2 otherwise; the cursor is built from the icon handle, which is destroyed
    ''' afterwards.
    ''' </summary>
    Private Sub 航海士枠_GiveFeedback(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs)
        e.UseDefaultCursors = False
        Dim アイコン As Icon
        Dim カード画像 As Bitmap
        If e.Effect = DragDropEffects.Copy Then
            カード画像 = Screens.Ships.RenderCrewCard(Me.ドラッグID)
            アイコン = ControlCapture.CreateDragIcon(カード画像, 0, 56, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            カード画像 = Screens.Ships.RenderCrewCard(Me.ドラッグID)
            アイコン = ControlCapture.CreateDragIcon(カード画像, 1, 56, False)
        ElseIf e.Effect = DragDropEffects.None Then
            カード画像 = Screens.Ships.RenderCrewCard(Me.ドラッグID)
            アイコン = ControlCapture.CreateDragIcon(カード画像, 2, 56, False)
        Else
            カード画像 = Screens.Ships.RenderCrewCard(Me.ドラッグID)
            アイコン = ControlCapture.CreateDragIcon(カード画像, 2, 56, False)
        End If
        Dim カーソル As New Cursor(アイコン.Handle)
        Cursor.Current = カーソル
        ControlCapture.DestroyIcon(アイコン.Handle)
    End Sub

    ''' <summary>
    ''' A left press on a filled slot starts a drag of 移動:ID. DoDragDrop blocks until the drop ends,
    ''' so the lines after it run once the drag is over.
    ''' </summary>
    Private Sub 航海士枠_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim 枠 As Integer = CInt(CType(sender, PictureBox).Tag)
        If Me.選択航海士(枠) > 0 AndAlso e.Button = MouseButtons.Left Then
            Me.ドラッグID = Me.選択航海士(枠)
            Me.航海士枠(枠).DoDragDrop("移動:" & Me.ドラッグID, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
            Screens.ShipItems.GetMixedRecord(Me.ドラッグID)
            Dim カード画像 As Bitmap = Screens.Ships.RenderCrewCard(Me.ドラッグID)
            Dim アイコン As Icon = ControlCapture.CreateDragIcon(カード画像, 2, 56, False)
            Dim カーソル As New Cursor(アイコン.Handle)
            Cursor.Current = カーソル
            ControlCapture.DestroyIcon(アイコン.Handle)
        End If
    End Sub

    ''' <summary>
    ''' A right click empties a filled slot, then refreshes the list, slots and cost and hides the
    ''' detail panel.
    ''' </summary>
    Private Sub 航海士枠_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim 枠 As Integer = CInt(CType(sender, PictureBox).Tag)
        If Me.選択航海士(枠) > 0 AndAlso e.Button = MouseButtons.Right Then
            Me.選択航海士(枠) = 0
            Me.メニュー書き換え()
            Me.枠書換()
            Me.金額計算()
            Me.詳細.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the card for the slot's value as it is, which is 0 for an empty slot.
    ''' </summary>
    Private Sub 航海士枠_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Dim 枠 As Integer = CInt(CType(sender, PictureBox).Tag)
        Screens.DrawShipCard(Me.Disp, Me.詳細, Me.選択航海士(枠))
    End Sub

    Private Sub 航海士枠_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        Me.詳細.Visible = False
    End Sub

    ''' <summary>
    ''' Dispatches on the caption. 港に戻る disables the screen before raising the event, and 確定 trains
    ''' only if the last 金額計算 allowed it. Each ability caption becomes the display name and selects
    ''' its register index, then all slots are reset, so switching ability discards the current
    ''' placement.
    ''' </summary>
    Private Sub メニューボタン_Click(ByVal 名前 As String)
        If Me.Disp.Visible Then
            If Not Me.Disp.Enabled Then Exit Sub
            Select Case 名前
                Case "港に戻る"
                    Me.Disp.Enabled = False
                    RaiseEvent ReturnToPortRequested()
                Case "確定"
                    If Me.訓練可能 Then
                        Me.探検実行()
                    Else
                        Me.メッセージ表示(Me.実行不能メッセージ, False)
                    End If
                Case "統率"
                    Me.研究値表示 = 名前
                    Me.研究値種類 = DeviceRegisters.RegisterIndex.統率
                    Me.枠初期化()
                Case "戦闘"
                    Me.研究値表示 = 名前
                    Me.研究値種類 = DeviceRegisters.RegisterIndex.戦闘
                    Me.枠初期化()
                Case "観察"
                    Me.研究値表示 = 名前
                    Me.研究値種類 = DeviceRegisters.RegisterIndex.観察
                    Me.枠初期化()
                Case "知略"
                    Me.研究値表示 = 名前
                    Me.研究値種類 = DeviceRegisters.RegisterIndex.知略
                    Me.枠初期化()
                Case "器用"
                    Me.研究値表示 = 名前
                    Me.研究値種類 = DeviceRegisters.RegisterIndex.器用
                    Me.枠初期化()
                Case "交渉"
                    Me.研究値表示 = 名前
                    Me.研究値種類 = DeviceRegisters.RegisterIndex.交渉
                    Me.枠初期化()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Starts a grid drag of 航海士:ID using the row's ID column; ドラッグID is set first so the feedback
    ''' handler can draw that crew's card.
    ''' </summary>
    Private Sub cList_RowTargeted(ByVal 行 As Integer, ByVal 画像 As PictureBox) Handles cList.RowTargeted
        Me.ドラッグID = CInt(Me.cList.GetCellValueByHeader(行, "ID"))
        画像.DoDragDrop("航海士:" & Me.ドラッグID, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
        Screens.ShipItems.GetMixedRecord(Me.ドラッグID)
        Dim カード画像 As Bitmap = Screens.Ships.RenderCrewCard(Me.ドラッグID)
        Dim アイコン As Icon = ControlCapture.CreateDragIcon(カード画像, 2, 56, False)
        Dim カーソル As New Cursor(アイコン.Handle)
        Cursor.Current = カーソル
        ControlCapture.DestroyIcon(アイコン.Handle)
    End Sub

    ''' <summary>
    ''' Uses the same cursor mapping as the slot feedback handler, for drags started from the grid.
    ''' </summary>
    Private Sub cList_FeedbackRequested(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs) Handles cList.FeedbackRequested
        e.UseDefaultCursors = False
        Dim アイコン As Icon
        Dim カード画像 As Bitmap
        If e.Effect = DragDropEffects.Copy Then
            カード画像 = Screens.Ships.RenderCrewCard(Me.ドラッグID)
            アイコン = ControlCapture.CreateDragIcon(カード画像, 0, 56, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            カード画像 = Screens.Ships.RenderCrewCard(Me.ドラッグID)
            アイコン = ControlCapture.CreateDragIcon(カード画像, 1, 56, False)
        ElseIf e.Effect = DragDropEffects.None Then
            カード画像 = Screens.Ships.RenderCrewCard(Me.ドラッグID)
            アイコン = ControlCapture.CreateDragIcon(カード画像, 2, 56, False)
        Else
            カード画像 = Screens.Ships.RenderCrewCard(Me.ドラッグID)
            アイコン = ControlCapture.CreateDragIcon(カード画像, 2, 56, False)
        End If
        Dim カーソル As New Cursor(アイコン.Handle)
        Cursor.Current = カーソル
        ControlCapture.DestroyIcon(アイコン.Handle)
    End Sub

    Private Sub cList_SelectionCleared() Handles cList.SelectionCleared
        Me.詳細.Visible = False
    End Sub

    ''' <summary>
    ''' Shows the hovered row's crew card in the detail panel.
    ''' </summary>
    Private Sub cList_CellHovered(ByVal 行 As Integer, ByVal 列 As Integer) Handles cList.CellHovered
        Dim ID As Integer = CInt(Me.cList.GetCellValueByHeader(行, "ID"))
        Screens.DrawShipCard(Me.Disp, Me.詳細, ID)
    End Sub

    ''' <summary>
    ''' Ends whichever modal wait loop is running.
    ''' </summary>
    Private Sub cMSG_Closed() Handles cMSG.Closed
        Me.メッセージ表示中 = False
    End Sub

    ''' <summary>
    ''' A click puts the row's crew into the first empty unlocked slot and stops there; if every
    ''' unlocked slot is full nothing changes, and the ID is not checked against the other slots
    ''' here.
    ''' </summary>
    Private Sub cList_RowSelected(ByVal 行 As Integer, ByVal 列 As Integer) Handles cList.RowSelected
        Dim ID As Integer = CInt(Me.cList.GetCellValueByHeader(行, "ID"))
        For 枠 As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.戦艦) - 1
            If Me.選択航海士(枠) = 0 Then
                Me.選択航海士(枠) = ID
                Me.メニュー書き換え()
                Me.枠書換()
                Me.金額計算()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shows a 640x480 modal message over a dimmed snapshot, with yes/no when 選択 is set, waits the
    ''' same way as the result panel and returns the overlay's IsConfirmed. The slots are redrawn
    ''' after it closes and before the screen is re-enabled.
    ''' </summary>
    Private Function メッセージ表示(ByVal メッセージ As String, ByVal 選択 As Boolean) As Boolean
        Me.Disp.Enabled = False
        Dim 結果 As Boolean
        RaiseEvent ResultShowing()
        Dim 表示サイズ As New Size(640, 480)
        Dim 表示座標 As New Point((Me.Disp.Width - 表示サイズ.Width) \ 2, (Me.Disp.Height - 表示サイズ.Height) \ 2)
        Dim 表示ビットマップ As Bitmap = ControlCapture.CaptureToBitmap(Me.Disp)
        Helpers.OverlayColorRectangle(表示ビットマップ, 表示座標, 表示サイズ, Color.Black, 50)
        Helpers.DrawBitmapBorder(表示ビットマップ, 表示座標, 表示サイズ, Color.Gold, 1)
        Me.メッセージ表示中 = True
        Me.cMSG = New DialogOverlay(Screens.MainForm, 表示座標, 表示サイズ, 表示ビットマップ, "はい", "いいえ")
        Me.cMSG.ShowMessage(メッセージ, 選択, False, 10, "")
        Application.DoEvents()
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While Me.メッセージ表示中
        Application.DoEvents()
        結果 = Me.cMSG.IsConfirmed()
        表示ビットマップ.Dispose()
        Me.Disp.BringToFront()
        Me.cMSG.ReleaseBitmap()
        Me.cMSG = Nothing
        RaiseEvent ResultClosed()
        Me.枠書換()
        Me.Disp.Enabled = True
        Return 結果
    End Function

End Class
