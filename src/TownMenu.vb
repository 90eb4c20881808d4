' Shows a full-window screen over the form with a grid of action-point recovery items, a strip
' showing the total recovery, and two buttons. ShowMenu reloads the item list, and each click on
' grid column 5 or 4 moves one unit between the held and consumed counts, then redraws the total.
' Confirming spends the consumed items, recovers action points, shows a message and raises
' ReturnRequested. The back button raises ReturnRequested directly. Dialogs block by pumping
' messages until the MessageDialog Closed event clears isShowingMessage, and the constructor must
' run before ShowMenu, which is what enables the screen.
Partial Public Class TownMenu

    Private WithEvents DisplayBox As PictureBox
    Private WithEvents ItemGrid As GraphicalGridControl '行動力回復アイテム一覧
    Private WithEvents MessageDialog As ControlCapture.DialogOverlay 'メッセージ

    Private actionPointBox As PictureBox '行動力

    'ボタンのリスト
    Private menuButtons(1) As MenuButton
    '選択したアイテムかどうかの制御
    Private isShowingMessage As Boolean = False
    '行動力回復アイテムがあるかどうか
    Private hasSelection As Boolean = False

    '行動力回復アイテムの選択か、行動力
    Private statusMessage As String = ""

    Public Delegate Sub ReturnHandler()
    Public Delegate Sub OpeningHandler()
    Public Delegate Sub ClosingHandler()

    Public Event ReturnRequested As ReturnHandler '港に戻る
    Public Event DialogOpening As OpeningHandler 'メッセージ表示開始
    Public Event DialogClosed As ClosingHandler 'メッセージ表示終了

    ''' <summary>
    ''' メッセージを出し、はい、いいえで返答する
    ''' </summary>
    ''' <param name="defaultYes">デフォルトがはいならTrue、いいえならFalse</param>
    Private Function ShowConfirmDialog(ByVal message As String, ByVal defaultYes As Boolean) As Boolean
        ' Disabling the screen makes OnMenuButtonClicked ignore clicks for as long as the dialog
        ' is open.
        Me.DisplayBox.Enabled = False

        '呼び出しもとに知らせる
        RaiseEvent DialogOpening()

        Dim boxSize As Drawing.Size
        Dim boxLocation As Drawing.Point

        'ＢＯＸのサイズを入力
        boxSize = New Drawing.Size(640, 480)
        'ＢＯＸの配置位置を指定
        boxLocation = New Point((Me.DisplayBox.Width - boxSize.Width) \ 2, (Me.DisplayBox.Height - boxSize.Height) \ 2)

        Dim img As Bitmap
        ' The dialog background is a snapshot of the current screen, and the darkened rectangle
        ' and gold border are drawn onto that copy.
        img = ControlCapture.CaptureToBitmap(Me.DisplayBox)

        Helpers.OverlayColorRectangle(img, boxLocation, boxSize, Drawing.Color.Black, 50)
        Helpers.DrawBitmapBorder(img, boxLocation, boxSize, Drawing.Color.Gold, 1)

        'メッセージ表示中
        Me.isShowingMessage = True

        'メッセージを出すセットアップ
        Me.MessageDialog = New ControlCapture.DialogOverlay(Screens.MainForm, boxLocation, boxSize, img, "はい", "いいえ")
        'メッセージセット
        Me.MessageDialog.ShowMessage(message, defaultYes, False, 10, "")

        'メニューとを反応するようにする
        Application.DoEvents()

        '選択するまでループ
        Do

            '少しスリープ
            System.Threading.Thread.Sleep(100)
            'メニューとのコントロールを可能にする
            Application.DoEvents()

        Loop While Me.isShowingMessage

        'メニューとのコントロールを可能にする
        Application.DoEvents()

        Dim ret As Boolean

        'メニュー内容を取得
        ret = Me.MessageDialog.IsConfirmed()

        'ビットマップ破棄
        img.Dispose()

        'メニューを表に戻す
        Me.DisplayBox.BringToFront()

        '選択肢を破棄する
        Me.MessageDialog.ReleaseBitmap()
        Me.MessageDialog = Nothing

        '呼び出しもとに知らせる
        RaiseEvent DialogClosed()

        Me.DisplayBox.Enabled = True

        Return ret

    End Function


    '行動力回復アイテム表示
    Private Sub DrawActionPointTotal()

        '行動力回復合計値
        Dim sum As Integer

        Dim textFont As Font
        textFont = New Font("MS UI Gothic", 12)

        ' Cleared on every redraw so that it reflects only the current grid contents.
        Me.hasSelection = False

        Using gr As Graphics = Graphics.FromImage(Me.actionPointBox.Image)

            ' The source rectangle is the strip's own bounds on the background image, (500, 600,
            ' 500, 25), so the strip matches the picture behind it.
            gr.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(Me.actionPointBox.Left, Me.actionPointBox.Top, Me.actionPointBox.Width, Me.actionPointBox.Height), GraphicsUnit.Pixel)

            Helpers.FillTransparentRectangle(gr, New Point(0, 0), New Size(Me.actionPointBox.Width, Me.actionPointBox.Height), Drawing.Color.Black, 30)
            Helpers.DrawBorder(gr, Me.actionPointBox.Width, Me.actionPointBox.Height, 1, Drawing.Color.Gold)

            If Me.ItemGrid.Visible Then

                sum = 0

                ' Totals 回復値 times 消費数 over rows with a positive count. For example, a row worth
                ' 10 with 3 consumed plus a row worth 5 with 2 consumed gives 40.
                For i As Integer = 0 To Me.ItemGrid.LastRow
                    Dim tes As Integer = CType(Me.ItemGrid.GetCellValueByHeader(i, "消費数"), Integer)

                    If tes > 0 Then

                        '行動力回復合計値計算
                        sum += CType(Me.ItemGrid.GetCellValueByHeader(i, "回復値"), Integer) * tes

                    End If

                Next

                Helpers.DrawAlignedText(gr, "行動力回復 = " & sum, textFont, New RectangleF(1, 1, Me.actionPointBox.Width, Me.actionPointBox.Height), System.Drawing.Color.White, StringAlignment.Near, StringAlignment.Center, False)

                If sum > 0 Then

                    '行動力回復アイテムを一個でも選択していたらＯＫ
                    Me.hasSelection = True

                Else

                    ' statusMessage changes only when no recovery is selected; the confirm button
                    ' shows it as the reason for refusing.
                    Me.statusMessage = "アイテムを選択してください"

                End If

            Else
                Helpers.DrawAlignedText(gr, "行動力回復アイテムがありません", textFont, New RectangleF(1, 1, Me.actionPointBox.Width, Me.actionPointBox.Height), System.Drawing.Color.White, StringAlignment.Near, StringAlignment.Center, False)

                Me.statusMessage = "行動力回復アイテムがありません"

            End If

        End Using

        Me.actionPointBox.Refresh()

        textFont.Dispose()

    End Sub

    '行動力回復アイテム一覧表示
    Private Sub ShowItemList()

        Dim al As ArrayList

        'アイテムリストを取得する
        al = Screens.Ships.GetItemList()

        ' An empty list hides the grid, and DrawActionPointTotal then takes its "no items" branch.
        If al.Count > 0 Then

            'アイテム名を先頭に定義順に並び替える
            Helpers.SortListWithDuplicates(al, 7, False)

            Me.ItemGrid.LoadGrid(Screens.Tables.GetColumns("行動力回復"), al, True)

            '一覧を表に見えるようにする
            Me.ItemGrid.Visible = True

        Else

            '一覧なしで非表示
            Me.ItemGrid.Visible = False

        End If

        ' Drawing the total after loading the grid sets hasSelection and statusMessage for the new
        ' list.
        Me.DrawActionPointTotal()

    End Sub

    Public Sub ShowMenu()

        Screens.DrawHeader(Me.DisplayBox, "")

        ' State is reset before the list is reloaded so that no earlier selection carries over.
        Me.hasSelection = False

        Me.statusMessage = ""

        Me.ShowItemList()

        Me.DisplayBox.BringToFront()

        ' Enabled last, so the buttons only respond once the list and total have been drawn.
        Me.DisplayBox.Enabled = True

    End Sub

    Public Sub New(ByRef form As System.Windows.Forms.Form)

        Dim img As Bitmap

        '初期設定
        Me.DisplayBox = New PictureBox
        img = New Bitmap(form.Width, form.Height)
        ' The base bitmap matches the form's size and is filled with the 埠頭 image; the buttons and
        ' grid receive it as their backdrop.
        img.SetResolution(96.012, 96.012)

        'メニューベース作成
        Using gr As Graphics = Graphics.FromImage(img)

            gr.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(0, 0, img.Width, img.Height), GraphicsUnit.Pixel)

        End Using

        'メニュー画面を設定
        With Me.DisplayBox

            .Location = New Point(0, 0)
            .Size = New Size(form.Width, form.Height)
            .Image = img
            ' Stays disabled until ShowMenu, so clicks before then are ignored.
            .Enabled = False
            .Visible = True

        End With

        '閲覧領域コントロールをフォームに追加
        form.Controls.Add(Me.DisplayBox)

        ' The two buttons get parallel arrays for style, flag and name, all passed to SetupImages;
        ' OnMenuButtonClicked compares against the same name strings.
        Const cc As Integer = 2

        Dim styles(cc - 1) As Integer
        Dim flags(cc - 1) As Integer
        Dim name(cc - 1) As String

        styles(0) = 7
        styles(1) = 7
        flags(0) = 1
        flags(1) = 0

        name(0) = "港に戻る"
        name(1) = "確定"

        ' The back button sits at the bottom left, at (10, 600); the confirm button sits at (1010,
        ' 600), with the total strip between them at x = 500.
        Me.menuButtons(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.SubMenu, 0)

        With Me.menuButtons(0)

            .SetupImages(Me.DisplayBox.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, styles(0), flags(0), name(0))
            .Visible = True
            .Enabled = True
            .AllowDrop = True

            .Tag = name(0)

            AddHandler Me.menuButtons(0).ButtonClicked, AddressOf Me.OnMenuButtonClicked

        End With

        Me.DisplayBox.Controls.Add(Me.menuButtons(0))

        Me.menuButtons(1) = New MenuButton(New Point(1010, 600), New Size(100, 25), MenuButton.ButtonStyle.SubMenu, 0)

        With Me.menuButtons(1)

            .SetupImages(Me.DisplayBox.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, styles(1), flags(1), name(1))
            .Visible = True
            .Enabled = True
            .AllowDrop = True

            .Tag = name(1)

            AddHandler Me.menuButtons(1).ButtonClicked, AddressOf Me.OnMenuButtonClicked

        End With

        Me.DisplayBox.Controls.Add(Me.menuButtons(1))

        'アイテム一覧表示エリア
        Me.ItemGrid = New GraphicalGridControl(New Point(350, 120), Me.DisplayBox.Image, False)
        With Me.ItemGrid
            .CheckEnabled = False
            .MultiSelect = True '選択可
            .RowHeight = 21
            .VisibleRows = 21
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
        End With

        Me.DisplayBox.Controls.Add(Me.ItemGrid)

        '行動力回復合計値
        Me.actionPointBox = New PictureBox

        With actionPointBox

            '行動力回復アイテム表示場所
            .Location = New Point(500, 600)

            'この範囲内の背景を変更
            .Size = New Size(500, 25)
            ' The strip owns a bitmap of its own size so that DrawActionPointTotal can draw into
            ' it through Graphics.FromImage.
            .Image = New Bitmap(.Size.Width, .Size.Height)

            .Visible = True
            .AllowDrop = True

        End With

        Me.DisplayBox.Controls.Add(Me.actionPointBox)

        ' Every grid click goes to OnItemGridRowSelected, which adjusts the counts and redraws the
        ' total.
        AddHandler Me.ItemGrid.RowSelected, AddressOf Me.OnItemGridRowSelected

    End Sub

    Private Sub OnMenuButtonClicked(ByVal buttonName As String)

        ' Clicks are ignored while the screen is hidden or disabled, for example during a dialog
        ' or after a return has been requested.
        If Me.DisplayBox.Visible = False Then

            Exit Sub

        End If

        If Not Me.DisplayBox.Enabled Then

            '画面に触れないときは抜ける
            Exit Sub

        End If

        Select Case buttonName

            Case "港に戻る"

                ' Disabled before the event is raised so that further clicks do nothing while the
                ' caller switches screens.
                Me.DisplayBox.Enabled = False

                RaiseEvent ReturnRequested()

            Case "確定"

                '行動力回復アイテム選択済みか
                If Me.hasSelection Then

                    Dim sum As Integer
                    sum = 0
                    ' A row is spent only if the ship holds at least its consumed count. Recovery
                    ' uses the item's Defense value from ShipItems rather than the grid's 回復値: for
                    ' example, 2 consumed at Defense 15 adds 30. Rows with 0 consumed pass the
                    ' check and add nothing.
                    For i As Integer = 0 To Me.ItemGrid.LastRow

                        'アイテム個数を指定するリストの値
                        Dim cou As Integer
                        cou = CType(Me.ItemGrid.GetCellValueByHeader(i, "消費数"), Integer)

                        'アイテムidを指定するリストの値
                        Dim itid As Integer
                        itid = CType(Me.ItemGrid.GetCellValueByHeader(i, "ID"), Integer)

                        '所持アイテム数
                        Dim hv As Integer
                        hv = Screens.Ships.GetItemCount(itid)
                        If hv >= cou Then

                            'アイテム情報取得
                            Dim ite As UnitStats
                            ite = Screens.ShipItems.GetItem(itid)

                            sum += ite.Defense * cou

                            '指定個数アイテムを減らす
                            Screens.Ships.RemoveItem(itid, cou)

                        End If

                    Next

                    '行動力回復
                    Screens.Game.RecoverActionPoints(sum)

                    ' The dialog only reports the result, so its yes/no answer is discarded.
                    Call Me.ShowConfirmDialog("行動力" & CType(sum, String) & "回復しました", False)

                    Me.DisplayBox.Enabled = False

                    RaiseEvent ReturnRequested()
                Else

                    ' Shows whichever reason the last DrawActionPointTotal stored: either no
                    ' items, or nothing selected.
                    Call Me.ShowConfirmDialog(Me.statusMessage, False)

                End If

        End Select

    End Sub

    '戻す・消費で消費数を一つずつ動かす
    Private Sub OnItemGridRowSelected(ByVal row As Integer, ByVal col As Integer)
        Dim held As Integer = CInt(Me.ItemGrid.GetCellValueByHeader(row, "所持数"))
        Dim used As Integer = CInt(Me.ItemGrid.GetCellValueByHeader(row, "消費数"))
        ' Column 5 moves one unit from held (column 3) to consumed (column 6), and column 4 moves
        ' it back; each move requires a positive source count. For example, held 2 and used 0
        ' becomes 1 and 1. Values are read by header but written by column index.
        If col = 5 AndAlso held > 0 Then
            Me.ItemGrid.SetCellValue(row, 3, CStr(held - 1))
            Me.ItemGrid.SetCellValue(row, 6, CStr(used + 1))
        ElseIf col = 4 AndAlso used > 0 Then
            Me.ItemGrid.SetCellValue(row, 6, CStr(used - 1))
            Me.ItemGrid.SetCellValue(row, 3, CStr(held + 1))
        End If
        ' Redrawing recalculates hasSelection, so the confirm button sees the new counts.
        Me.DrawActionPointTotal()
    End Sub

    ''' <summary>
    ''' Because MessageDialog is declared WithEvents, this handler attaches to each new dialog
    ''' assigned in ShowConfirmDialog.
    ''' </summary>
    Private Sub OnMessageClosed() Handles MessageDialog.Closed

        '表示中の設定を終了
        Me.isShowingMessage = False

    End Sub

End Class
