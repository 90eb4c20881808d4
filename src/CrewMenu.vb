''' <summary>
''' CrewMenu is a full-form screen for one crew member, drawn onto a picture box (Disp) that the
''' constructor adds to the parent form together with two menu buttons, an equipment grid, a
''' training-item grid, a status panel, a summary bar and a one-item slot. ShowCrew must run after
''' construction: it records the crew id, loads both grids, copies the stored item into ai航海士 and
''' redraws every panel. Dragging, clicking the slot and clicking training rows change only ai航海士
''' and the grid counts, so nothing reaches Screens.Ships until 確定. 確定 then writes the slot,
''' consumes items, applies training, shows messages through the blocking 三択 dialog and raises
''' ExitRequested.
''' </summary>
Public Class CrewMenu

    Public Delegate Sub ExitHandler()
    Public Delegate Sub DialogOpenHandler()
    Public Delegate Sub DialogCloseHandler()

    ''' <summary>
    ''' Raised by the 港に戻る button, and by 確定 once its message dialog, if any, has closed.
    ''' </summary>
    Public Event ExitRequested As ExitHandler
    ''' <summary>
    ''' DialogOpening and DialogClosing are raised in pairs around the blocking wait inside 三択.
    ''' </summary>
    Public Event DialogOpening As DialogOpenHandler
    Public Event DialogClosing As DialogCloseHandler

    Private WithEvents cList As GraphicalGridControl
    Private WithEvents cEnergyList As GraphicalGridControl
    Private Panel2 As System.Windows.Forms.PictureBox
    Private Panel1 As System.Windows.Forms.PictureBox
    Private WithEvents pbItem As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' Upper bound 3 gives indexes 0 to 3; index 0 becomes the return button and index 1 the
    ''' confirm button.
    ''' </summary>
    Private _三択ボタン(3) As MenuButton
    ''' <summary>
    ''' Declared WithEvents so that its Closed event reaches cMSG_Closed, which ends the wait loop
    ''' in 三択.
    ''' </summary>
    Private WithEvents cMSG As ControlCapture.DialogOverlay
    ''' <summary>
    ''' True while the overlay dialog is open; 三択 polls it and cMSG_Closed clears it.
    ''' </summary>
    Private 三択表示中 As Boolean = False
    ''' <summary>
    ''' Set by ShowCrew and by the training summary redraw; move lets 確定 commit only while it is
    ''' True.
    ''' </summary>
    Private 三択準備OK As Boolean = False
    ''' <summary>
    ''' Reset to "" on each training summary redraw; move shows it only when 三択準備OK is False and the
    ''' text is not empty.
    ''' </summary>
    Private 三択メッセージ As String = ""
    Private 三択メッセージ2 As String = ""
    ''' <summary>
    ''' Root surface of the screen, and every other control is its child. Its Enabled flag is the
    ''' gate move checks before acting on a button.
    ''' </summary>
    Private WithEvents Disp As New System.Windows.Forms.PictureBox
    ''' <summary>
    ''' Crew id given to ShowCrew and passed to every Screens.Ships call for reading, drawing and
    ''' committing.
    ''' </summary>
    Private 選択した航海士 As Integer
    ''' <summary>
    ''' Pending item id for the slot, where 0 means empty. Drag, drop and mouse-up edit only this
    ''' value; 確定 writes it with SetPort.
    ''' </summary>
    Private ai航海士 As Cell
    ''' <summary>
    ''' Icon key of the item being dragged, set before DoDragDrop so the feedback handler can draw
    ''' the cursor during the drag.
    ''' </summary>
    Private インベントリ移動情報 As String

    Public Sub ShowCrew(航海士ID As Integer)
        選択した航海士 = 航海士ID
        三択準備OK = True

        Dim 経験値リスト As ArrayList
        ' Equipment rows come from BuildDockRows and are sorted on column index 4 before loading;
        ' the list is hidden when there are no rows.
        Dim 装備リスト As ArrayList = Screens.Ships.BuildDockRows(選択した航海士)
        Dim 列情報 As Collection

        If 装備リスト.Count > 0 Then
            Helpers.SortListWithDuplicates(装備リスト, 4, False)
            列情報 = Screens.Tables.GetColumns("航海士装備")
            Me.cList.LoadGrid(列情報, 装備リスト, True)
            Me.cList.Visible = True
        Else
            Me.cList.Visible = False
        End If

        経験値リスト = Screens.Ships.BuildTrainingRows(選択した航海士)
        If 経験値リスト.Count > 0 Then
            Helpers.SortListWithDuplicates(経験値リスト, 5, False)
            列情報 = Screens.Tables.GetColumns("航海士経験値アイテム")
            Me.cEnergyList.LoadGrid(列情報, 経験値リスト, True)
            Me.cEnergyList.Visible = True
        Else
            Me.cEnergyList.Visible = False
        End If

        ' Must come before the redraws below, because the slot and status routines both draw from
        ' ai航海士 and not from the stored value.
        Me.ai航海士.SetValue(Screens.Ships.GetPort(選択した航海士))

        Call Me.航海士アイテムリスト作成()
        Screens.DrawHeader(Me.Disp, "")
        Call Me.航海士ステータス表示()
        Call Me.航海士経験値アイテムリスト作成()

        ' The constructor leaves Disp disabled, and move ignores clicks until this point enables
        ' it.
        With Me.Disp
            .BringToFront()
            .Enabled = True
        End With
        ' pbItem overlaps Panel1 at its offset 2,152 and must stay above it to stay visible and
        ' receive drops and clicks.
        Me.pbItem.BringToFront()
    End Sub

#Region "アイテムインベントリ"

    ''' <summary>
    ''' Redraws the 56x56 slot: the frame first, then the 50x50 icon at offset 3,3 only when the
    ''' pending id is above 0.
    ''' </summary>
    Private Sub 航海士アイテムリスト作成()

        Const 枠フォント名 As String = "MS UI Gothic"
        Const 枠フォントサイズ As Single = 14.0!
        Dim 枠フォント As New System.Drawing.Font(枠フォント名, 枠フォントサイズ)

        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Me.pbItem.Image)

            g.DrawImage(Screens.Images.GetImage("枠航海士アイテム"), 0, 0, New System.Drawing.Rectangle(0, 0, 56, 56), System.Drawing.GraphicsUnit.Pixel)

            If (Me.ai航海士.GetValue() > 0) Then
                g.DrawImage(Screens.Images.GetImage(Screens.Ships.GetIconKey(CInt(Me.ai航海士.GetValue()))), 3, 3, New System.Drawing.Rectangle(0, 0, 50, 50), System.Drawing.GraphicsUnit.Pixel)
            End If

            ' Refresh makes the slot repaint at once, since drawing into the Image alone does not
            ' invalidate the control.
            Me.pbItem.Refresh()
        End Using

        枠フォント.Dispose()
    End Sub

#End Region

#Region "航海士経験値アイテムインベントリ"

    ''' <summary>
    ''' Redraws the summary bar under the grids with the stat bonuses that the pending 消費数 counts
    ''' would give.
    ''' </summary>
    Private Sub 航海士経験値アイテムリスト作成()

        Const フォント名 As String = "MS UI Gothic"
        Const フォントサイズ As Single = 12.0!

        Dim フォント As New System.Drawing.Font(フォント名, フォントサイズ)

        Me.三択準備OK = True
        Me.三択メッセージ = ""

        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Me.Panel2.Image)

            ' The source rectangle is Panel2's own bounds, so the panel shows the same part of 埠頭
            ' that Disp draws under it at 0,0 and lines up with the background.
            g.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New System.Drawing.Rectangle(Me.Panel2.Left, Me.Panel2.Top, Me.Panel2.Width, Me.Panel2.Height), System.Drawing.GraphicsUnit.Pixel)

            ' An alpha of 30 dims the bar less than the status panel, which uses 50.
            Helpers.FillTransparentRectangle(g, New System.Drawing.Point(0, 0), New System.Drawing.Size(Me.Panel2.Width, Me.Panel2.Height), System.Drawing.Color.Black, 30)
            Helpers.DrawBorder(g, Me.Panel2.Width, Me.Panel2.Height, 1, System.Drawing.Color.Gold)

            If (Me.cEnergyList.Visible = True) Then

                ' One accumulator for each of the six stats, indexes 0 to 5.
                Dim 経験値ステータス加算量(5) As Integer
                ' LastRow is inclusive, so every row including the last is read.
                For t = 0 To Me.cEnergyList.LastRow
                    Dim 種類 As Integer = CInt(Me.cEnergyList.GetCellValueByHeader(t, "ID"))
                    Dim 個数 As Integer = CInt(Me.cEnergyList.GetCellValueByHeader(t, "消費数"))
                    ' Rows with a zero 消費数 add nothing.
                    If (個数 > 0) Then
                        Dim info As UnitStats = Screens.ShipItems.GetItem(種類)
                        ' Attack 19 items give no stat text here, because 確定 handles them as a
                        ' forced level up. Other items add Defense times count to slot Attack−13:
                        ' Attack 15, Defense 20 and 3 consumed add 60 to slot 2. Attack must lie
                        ' in 13..18 or the index falls outside the array.
                        If (info.Attack <> 19) Then
                            経験値ステータス加算量(info.Attack - 13) += info.Defense * 個数
                        End If
                    End If
                Next t

                Dim SenTeki As String = ""

                ' Builds text such as "<name> +60 " for each stat above zero, in register index
                ' order, with a trailing space after each entry.
                For t = 0 To 5
                    If 経験値ステータス加算量(t) > 0 Then
                        SenTeki = SenTeki & Screens.Ships.GetAbilityName(CType(t, DeviceRegisters.RegisterIndex)) & " +" & 経験値ステータス加算量(t) & " "
                    End If
                Next

                ' Text starts at 2,2 and is centred vertically in the 25-pixel-high bar.
                Helpers.DrawAlignedText(g, SenTeki, フォント, New System.Drawing.RectangleF(2, 2, Panel2.Width, Panel2.Height), System.Drawing.Color.White, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Center, False)

            End If
        End Using

        Me.Panel2.Refresh()

        フォント.Dispose()
    End Sub

#End Region

#Region "航海士のステータス"

    ''' <summary>
    ''' Redraws the status panel: name, card, specialty level, role, pending item and a two-column
    ''' grid of six stats, each with a growth icon and a training bar.
    ''' </summary>
    Private Sub 航海士ステータス表示()

        Const 枠フォント名 As String = "MS UI Gothic"
        Const 枠フォントサイズ As Single = 14.0!
        Const フォント名 As String = "MS UI Gothic"
        Const フォントサイズ As Single = 12.0!

        Dim 枠フォント As New System.Drawing.Font(枠フォント名, 枠フォントサイズ)
        Dim フォント As New System.Drawing.Font(フォント名, フォントサイズ)

        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Me.Panel1.Image)

            ' Crops the matching region of 埠頭, the same way Panel2 does, so the panel background
            ' meets the form background.
            g.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New System.Drawing.Rectangle(Me.Panel1.Left, Me.Panel1.Top, Me.Panel1.Width, Me.Panel1.Height), System.Drawing.GraphicsUnit.Pixel)

            Helpers.FillTransparentRectangle(g, New System.Drawing.Point(0, 0), New System.Drawing.Size(Me.Panel1.Width, Me.Panel1.Height), System.Drawing.Color.Black, 50)
            Helpers.DrawBorder(g, Me.Panel1.Width, Me.Panel1.Height, 1, System.Drawing.Color.Gold)

            ' The name sits at x 65, to the right of the 56x56 card drawn at 2,2.
            Helpers.DrawAlignedText(g, Screens.Ships.GetCrewName(Me.選択した航海士), 枠フォント, New System.Drawing.RectangleF(65, 2, 110, 20), System.Drawing.Color.White, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Center, False)

            Dim img1 As System.Drawing.Bitmap = Screens.Ships.RenderCrewCard(Me.選択した航海士)
            g.DrawImage(img1, 2, 2, New System.Drawing.Rectangle(0, 0, 56, 56), System.Drawing.GraphicsUnit.Pixel)
            ' The card bitmap from RenderCrewCard is disposed once drawn, because only its pixels
            ' are kept in Panel1.Image.
            img1.Dispose()

            ' A specialty of 0 draws no line; a role of 0 below is treated the same way.
            Dim 職番号 As Integer = CInt(Screens.Ships.GetSpecialty(Me.選択した航海士))
            If (職番号 > 0) Then
                Helpers.DrawAlignedText(g, Screens.Ships.GetSkillName(CType(職番号, CrewManager.Specialty)) & " Lv" & Screens.Ships.GetLevel(Me.選択した航海士, False, 1), フォント, New System.Drawing.RectangleF(65, 26, 160, 20), System.Drawing.Color.White, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Near, False)
            End If

            Dim 国番号 As Integer = CInt(Screens.Ships.GetRoleOfCrew(Me.選択した航海士))
            If (国番号 > 0) Then
                Helpers.DrawAlignedText(g, Screens.Ships.GetRoleName(CType(国番号, CrewManager.CrewRole)), フォント, New System.Drawing.RectangleF(65, 45, 160, 20), System.Drawing.Color.White, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Near, False)
            End If

            ' Uses the pending slot value, so the panel previews equipment before it is confirmed.
            Dim アイテム番号 As Integer = CInt(Me.ai航海士.GetValue())
            If (アイテム番号 > 0) Then

                Dim item As UnitStats = Screens.ShipItems.GetItem(アイテム番号)
                ' Name and effect sit at y 152 and 172, beside pbItem, which covers x 2 to 58 of
                ' this row.
                Helpers.DrawAlignedText(g, item.Name, 枠フォント, New System.Drawing.RectangleF(60, 152, 170, 20), System.Drawing.Color.White, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, Screens.Ships.FormatEffect(item.Attack, item.Defense), フォント, New System.Drawing.RectangleF(60, 172, 170, 20), System.Drawing.Color.White, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Center, False)

                ' An item with Attack k raises stat k−1 by Defense. For Attack 3 and Defense 5,
                ' stat 2 is shown as its value plus 5 in Aqua. Attack values outside 1..6 match no
                ' stat.
                Dim added As Integer = 0
                For t = 0 To 5
                    If item.Attack - 1 = t Then
                        added = item.Defense
                    End If

                    If (added = 0) Then
                        ' Cells form two columns and three rows: x = 2 + (t Mod 2)·115 and y = 60
                        ' + (t \ 2)·30, so t = 3 lands at 117,90.
                        Helpers.DrawAlignedText(g, Screens.Ships.GetAbilityName(CType(t, DeviceRegisters.RegisterIndex)) & " " & Screens.Ships.GetAbilityValue(Me.選択した航海士, CType(t, DeviceRegisters.RegisterIndex), False, False), 枠フォント, New System.Drawing.RectangleF(2 + (t Mod 2) * 115, 60 + (t \ 2) * 30, 110, 20), System.Drawing.Color.White, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Center, False)
                    Else
                        Helpers.DrawAlignedText(g, Screens.Ships.GetAbilityName(CType(t, DeviceRegisters.RegisterIndex)) & " " & (Screens.Ships.GetAbilityValue(Me.選択した航海士, CType(t, DeviceRegisters.RegisterIndex), False, False) + added), 枠フォント, New System.Drawing.RectangleF(2 + (t Mod 2) * 115, 60 + (t \ 2) * 30, 110, 20), System.Drawing.Color.Aqua, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Center, False)
                        ' Cleared after use so the stats after the boosted one are drawn plain.
                        added = 0
                    End If

                    ' The growth icon key is "成長" plus the rate, placed at x (t Mod 2)·110 + 82;
                    ' for t = 1 that is x 192, y 60.
                    g.DrawImage(Screens.Images.GetImage("成長" & Screens.Ships.GetAbilityRate(Me.選択した航海士, CType(t, DeviceRegisters.RegisterIndex))), (t Mod 2) * 110 + 82, (t \ 2) * 30 + 60, New System.Drawing.Rectangle(0, 0, 17, 20), System.Drawing.GraphicsUnit.Pixel)
                    ' The percent is used directly as the pixel width of the fill, drawn over a
                    ' 100-pixel base, so 40 fills 40 pixels.
                    Dim 現在の耐久度幅 As Integer = Screens.Ships.GetTrainingPercent(Me.選択した航海士, CType(t, DeviceRegisters.RegisterIndex))

                    g.DrawImage(Screens.Images.GetImage("耐久バーbase"), 10 + (t Mod 2) * 115, 80 + (t \ 2) * 30, New System.Drawing.Rectangle(0, 0, 100, 9), System.Drawing.GraphicsUnit.Pixel)

                    g.DrawImage(Screens.Images.GetImage("耐久バー"), 10 + (t Mod 2) * 115, 80 + (t \ 2) * 30, New System.Drawing.Rectangle(0, 0, 現在の耐久度幅, 9), System.Drawing.GraphicsUnit.Pixel)
                Next

            Else

                ' Same layout as above with no item bonus, so every stat is drawn in white.
                For t = 0 To 5

                    Helpers.DrawAlignedText(g, Screens.Ships.GetAbilityName(CType(t, DeviceRegisters.RegisterIndex)) & " " & Screens.Ships.GetAbilityValue(Me.選択した航海士, CType(t, DeviceRegisters.RegisterIndex), False, False), 枠フォント, New System.Drawing.RectangleF(2 + (t Mod 2) * 115, 60 + (t \ 2) * 30, 110, 20), System.Drawing.Color.White, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Center, False)
                    g.DrawImage(Screens.Images.GetImage("成長" & Screens.Ships.GetAbilityRate(Me.選択した航海士, CType(t, DeviceRegisters.RegisterIndex))), (t Mod 2) * 110 + 82, (t \ 2) * 30 + 60, New System.Drawing.Rectangle(0, 0, 17, 20), System.Drawing.GraphicsUnit.Pixel)

                    Dim 現在の耐久度幅 As Integer = Screens.Ships.GetTrainingPercent(Me.選択した航海士, CType(t, DeviceRegisters.RegisterIndex))

                    g.DrawImage(Screens.Images.GetImage("耐久バーbase"), 10 + (t Mod 2) * 115, 80 + (t \ 2) * 30, New System.Drawing.Rectangle(0, 0, 100, 9), System.Drawing.GraphicsUnit.Pixel)
                    g.DrawImage(Screens.Images.GetImage("耐久バー"), 10 + (t Mod 2) * 115, 80 + (t \ 2) * 30, New System.Drawing.Rectangle(0, 0, 現在の耐久度幅, 9), System.Drawing.GraphicsUnit.Pixel)

                Next

            End If

        End Using

        Me.Panel1.Refresh()

        枠フォント.Dispose()
        フォント.Dispose()

    End Sub

#End Region

#Region "三択モード"

    ''' <summary>
    ''' Builds the whole control tree once on the parent form, leaves Disp disabled and sets the
    ''' slot to 0; ShowCrew fills in the data later.
    ''' </summary>
    Public Sub New(ByRef ParentForm As System.Windows.Forms.Form)

        Dim Disp_img As New System.Drawing.Bitmap(ParentForm.Width, ParentForm.Height)
        Disp_img.SetResolution(96.012!, 96.012!)

        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Disp_img)
            ' The background is drawn at 0,0 at form size, and the panels crop the same image at
            ' their own positions to match it.
            g.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New System.Drawing.Rectangle(0, 0, Disp_img.Width, Disp_img.Height), System.Drawing.GraphicsUnit.Pixel)
        End Using

        With Me.Disp
            .Location = New System.Drawing.Point(0, 0)
            .Size = New System.Drawing.Size(ParentForm.Width, ParentForm.Height)
            .Image = Disp_img
            .Enabled = False
            .Visible = True
        End With
        ' Disp covers the whole form, so it hides whatever lies under it until the screen is
        ' removed.
        ParentForm.Controls.Add(Me.Disp)


        ' Entry i of these arrays configures button i. move compares the string it receives with
        ' these labels, so a label change needs a matching Case in move.
        Dim 三択用画像X() As Integer = New Integer() {1, 7, 4, 4}
        Dim 三択用画像Y() As Integer = New Integer() {4, 0, 0, 1}
        Dim 三択用文字() As String = New String() {"港に戻る", "確定", "役職変更", "装備変更"}

        ' The return button sits at the bottom left (10,600) and the confirm button at the bottom
        ' right (1010,600); both draw onto Disp.Image.
        Me._三択ボタン(0) = New MenuButton(New System.Drawing.Point(10, 600), New System.Drawing.Size(100, 25), MenuButton.ButtonStyle.一般サブメニュ, 0)
        With Me._三択ボタン(0)

            .DrawButton(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, 三択用画像X(0), 三択用画像Y(0), 三択用文字(0))

            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = 三択用文字(0)

            AddHandler _三択ボタン(0).Clicked, AddressOf Me.move
        End With
        Me.Disp.Controls.Add(Me._三択ボタン(0))

        Dim BaseButton As MenuButton
        Me._三択ボタン(1) = New MenuButton(New System.Drawing.Point(1010, 600), New System.Drawing.Size(100, 25), MenuButton.ButtonStyle.一般サブメニュ, 0)
        BaseButton = Me._三択ボタン(1)
        With BaseButton
            Call .DrawButton(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, 三択用画像X(1), 三択用画像Y(1), 三択用文字(1))

            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = 三択用文字(1)
            AddHandler _三択ボタン(1).Clicked, AddressOf Me.move
        End With
        Me.Disp.Controls.Add(Me._三択ボタン(1))

        '航海士の装備一覧
        Me.cList = New GraphicalGridControl(New System.Drawing.Point(500, 100), Me.Disp.Image, False)
        With cList
            .CheckEnabled = False
            .MultiSelect = True
            .RowHeight = 21
            .VisibleRows = 21
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.cList)

        '航海士の経験値アイテム一覧
        Me.cEnergyList = New GraphicalGridControl(New System.Drawing.Point(20, 320), Me.Disp.Image, False)
        With cEnergyList
            .CheckEnabled = False
            .MultiSelect = False
            .RowHeight = 21
            .VisibleRows = 11
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.cEnergyList)

        Me.Panel2 = New System.Windows.Forms.PictureBox
        With Me.Panel2
            ' Spans x 300 to 1000, which lies between the return button (ending at 110) and the
            ' confirm button (starting at 1010).
            .Location = New System.Drawing.Point(300, 600)
            .Size = New System.Drawing.Size(700, 25)
            ' Each panel gets its own bitmap so the redraw routines can open a Graphics on it with
            ' FromImage.
            .Image = New System.Drawing.Bitmap(.Size.Width, .Size.Height)
            .Visible = True
            .AllowDrop = True
        End With
        Me.Disp.Controls.Add(Me.Panel2)

        Me.Panel1 = New System.Windows.Forms.PictureBox
        With Me.Panel1
            .Location = New System.Drawing.Point(20, 100)
            ' The status drawing coordinates, up to x 230 and y 192, all fit inside this 230x210
            ' area.
            .Size = New System.Drawing.Size(230, 210)
            .Image = New System.Drawing.Bitmap(.Size.Width, .Size.Height)
            .Visible = True
            .AllowDrop = True
        End With
        Me.Disp.Controls.Add(Me.Panel1)

        Me.pbItem = New System.Windows.Forms.PictureBox
        With Me.pbItem

            ' Placed over the item row of Panel1, at the same offset 2,152 that the status panel
            ' leaves free for it.
            .Location = New System.Drawing.Point(2 + Panel1.Left, 152 + Panel1.Top)
            .Size = New System.Drawing.Size(56, 56)
            Dim item_img As New System.Drawing.Bitmap(.Width, .Height)
            item_img.SetResolution(96.012!, 96.012!)
            .Image = item_img
            .Visible = True
            ' AllowDrop must be True for the DragOver and DragDrop handlers on pbItem to fire.
            .AllowDrop = True
            .BringToFront()
        End With
        Me.Disp.Controls.Add(Me.pbItem)

        Me.ai航海士 = New Cell("王国見聞録2", 0L, "")

    End Sub

    ''' <summary>
    ''' Handles both menu buttons, which pass their label string.
    ''' </summary>
    Private Sub move(ByVal e As String)
        Dim itmDisp = Me.Disp

        ' Clicks are ignored while Disp is hidden or disabled. 三択 and 港に戻る both disable it, so
        ' repeated clicks during a dialog or exit do nothing.
        If (itmDisp.Visible = False) Then
        ElseIf (itmDisp.Enabled = False) Then
        Else

            Select Case e
                Case "港に戻る"
                    itmDisp.Enabled = False
                    RaiseEvent ExitRequested()

                Case "確定"

                    If 三択準備OK Then

                        ' Writes the pending slot first, so the new equipment is stored even when
                        ' no training item is used.
                        Call Screens.Ships.SetPort(Me.選択した航海士, CInt(Me.ai航海士.GetValue()))


                        If (Me.cEnergyList.Visible = True) Then
                            ' One accumulator per stat collects the experience from all rows, so
                            ' each stat is trained once with the total.
                            Dim 変更後の量経験値エネルギー(5) As Cell

                            For t = 0 To 5
                                変更後の量経験値エネルギー(t) = New Cell("王国見聞録2", 0L, "")
                                変更後の量経験値エネルギー(t).SetValue(0)
                            Next

                            Dim Osirase As String = ""
                            For t = 0 To Me.cEnergyList.LastRow
                                Dim 種類 As Integer = CInt(Me.cEnergyList.GetCellValueByHeader(t, "ID"))
                                Dim 個数 As Integer = CInt(Me.cEnergyList.GetCellValueByHeader(t, "消費数"))
                                If (個数 > 0) Then
                                    ' A row whose stock is below the requested 消費数 is skipped
                                    ' entirely, with no reduction and no effect.
                                    If Screens.Ships.GetItemQuantity(種類) >= 個数 Then
                                        Dim info As UnitStats = Screens.ShipItems.GetItem(種類)
                                        Screens.Ships.ReduceItem(種類, 個数)
                                        ' Attack 19 calls ForceLevelUp once for the row whatever
                                        ' its count. Osirase is assigned here, not joined, so it
                                        ' holds only the latest level message; the stat logs are
                                        ' joined after it below.
                                        If info.Attack = 19 Then
                                            Screens.Ships.ForceLevelUp(Me.選択した航海士)
                                            Osirase = Screens.Ships.GetSkillName(Screens.Ships.GetSpecialty(Me.選択した航海士)) & "がLv" & Screens.Ships.GetLevel(Me.選択した航海士, False, 1) & "になった"
                                        Else
                                            変更後の量経験値エネルギー(info.Attack - 13).AddValue(info.Defense * 個数)
                                        End If
                                    End If

                                End If

                            Next

                            For t = 0 To 5
                                If (変更後の量経験値エネルギー(t).GetValue() > 0) Then

                                    Dim Info As Boolean = False
                                    ' TrainAbility returns the number of levels gained; Info is
                                    ' passed in and checked afterwards to decide on the 覚えた line.
                                    Dim Lv上昇値 As Integer = Screens.Ships.TrainAbility(Me.選択した航海士, CType(t, DeviceRegisters.RegisterIndex), CInt(変更後の量経験値エネルギー(t).GetValue()), Info, False)

                                    Dim Log As String = Screens.Ships.GetAbilityName(CType(t, DeviceRegisters.RegisterIndex)) & "に" & 変更後の量経験値エネルギー(t).GetValue() & "の経験値"

                                    ' The new value is read after training, so it already includes
                                    ' the gain shown in brackets.
                                    If Lv上昇値 > 0 Then Log = Helpers.JoinMessages(Log, Screens.Ships.GetAbilityName(CType(t, DeviceRegisters.RegisterIndex)) & "が" & Screens.Ships.GetAbilityValue(Me.選択した航海士, CType(t, DeviceRegisters.RegisterIndex), True, False) & "(+" & Lv上昇値 & ")になった")

                                    If Info Then Log = Helpers.JoinMessages(Log, Screens.Ships.GetSkillName(Screens.Ships.GetSpecialty(Me.選択した航海士)) & "を覚えた")

                                    Osirase = Helpers.JoinMessages(Osirase, Log)

                                End If
                            Next

                            ' The dialog opens only when there is something to report.
                            If Osirase = "" Then
                            Else
                                Call 三択(Osirase, False)
                            End If
                        End If

                        ' Runs only after 三択 has returned, because 三択 blocks until the dialog
                        ' closes.
                        RaiseEvent ExitRequested()
                    Else
                        If Me.三択メッセージ = "" Then Exit Sub
                        Call 三択(Me.三択メッセージ, False)
                    End If

            End Select
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Shows a centred overlay dialog and blocks the caller while still pumping window messages. It
    ''' returns the overlay's confirmed state, which move does not use.
    ''' </summary>
    Private Function 三択(ByVal メッセージ As String, ByVal IndexB As Boolean) As Boolean
        ' Disabled first so that button clicks handled during the wait loop are ignored by move.
        Disp.Enabled = False

        Dim base画像 As System.Drawing.Bitmap
        Dim rc As System.Drawing.Point
        Dim dlgSize As System.Drawing.Size
        Dim b As Boolean

        RaiseEvent DialogOpening()

        '三択ダイアログ描画
        dlgSize = New System.Drawing.Size(640, 480)
        ' Centres the 640x480 box; on a 1280x720 surface this gives 320,120.
        rc = New System.Drawing.Point((Disp.Width - dlgSize.Width) \ 2, (Disp.Height - dlgSize.Height) \ 2)

        ' The dialog background is a capture of the current screen with a dimmed, gold-bordered
        ' rectangle where the box sits.
        base画像 = ControlCapture.CaptureToBitmap(Disp)

        Call Helpers.OverlayColorRectangle(base画像, rc, dlgSize, System.Drawing.Color.Black, 50)
        Call Helpers.DrawBitmapBorder(base画像, rc, dlgSize, System.Drawing.Color.Gold, 1)

        ' Set before the overlay is created so that a Closed event coming from it clears a flag
        ' that is already True.
        Me.三択表示中 = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, rc, dlgSize, base画像, "はい", "いいえ")
        cMSG.ShowMessage(メッセージ, IndexB, False, 10, "")

        Application.DoEvents()
        ' Sleeps 100 ms and pumps events each pass until cMSG_Closed clears the flag; other UI
        ' handlers can run during this loop.
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While Me.三択表示中

        Application.DoEvents()

        ' The result is read before ReleaseBitmap and before the reference is dropped.
        b = cMSG.IsConfirmed()
        base画像.Dispose()
        Disp.BringToFront()

        cMSG.ReleaseBitmap()
        cMSG = Nothing


        RaiseEvent DialogClosing()

        Disp.Enabled = True
        Return b

    End Function

#Region "アイテム運用"

    ''' <summary>
    ''' Starts a drag from an equipment row whose 所持数 is above 0, carrying the text
    ''' "航海士:&lt;id&gt;".
    ''' </summary>
    Private Sub cList_RowTargeted(ByVal index As Integer, ByVal sender As System.Windows.Forms.PictureBox) Handles cList.RowTargeted
        Dim 個数 As Integer
        Dim アイテムID As Integer = CInt(cList.GetCellValueByHeader(index, "ID"))
        個数 = CInt(cList.GetCellValueByHeader(index, "所持数"))
        If 個数 > 0 Then
            Me.インベントリ移動情報 = Screens.Ships.GetIconKey(アイテムID)

            Dim tmp_img As System.Drawing.Bitmap
            Dim cur As System.Windows.Forms.Cursor
            ' DoDragDrop does not return until the drag ends, so the cursor set below applies
            ' after the drop.
            Dim result As DragDropEffects = sender.DoDragDrop("航海士:" & アイテムID, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)

            tmp_img = New System.Drawing.Bitmap(56, 56)
            Dim curIcon As System.Drawing.Icon
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tmp_img)
                g.DrawImage(Screens.Images.GetImage("枠航海士アイテム"), 0, 0, New System.Drawing.Rectangle(0, 0, 56, 56), System.Drawing.GraphicsUnit.Pixel)
                g.DrawImage(Screens.Images.GetImage(Me.インベントリ移動情報), 3, 3, New System.Drawing.Rectangle(0, 0, 50, 50), System.Drawing.GraphicsUnit.Pixel)
            End Using

            curIcon = ControlCapture.CreateCursorIcon(tmp_img, 2, 56, False)
            cur = New System.Windows.Forms.Cursor(curIcon.Handle)
            System.Windows.Forms.Cursor.Current = cur
            ' The icon handle is destroyed right after the Cursor is built from it.
            ControlCapture.DestroyIcon(curIcon.Handle)
        End If
    End Sub

    ''' <summary>
    ''' Draws the dragged item as the cursor on every feedback event: variant 0 for Copy, 1 for Move
    ''' and 2 for None or any other effect.
    ''' </summary>
    Private Sub 航海士アイテムインベントリ_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles cList.FeedbackRequested

        Const item枠X_実体は傾いている As Integer = 0
        Const item枠Y_実体は傾いている As Integer = 0

        Const item枠幅_実体は傾いている As Integer = 56
        Const item枠高さ_実体は傾いている As Integer = 56

        Const item部分X_実体は傾いている As Integer = 3
        Const item部分Y_実体は傾いている As Integer = 3

        Const item部分幅_実体は傾いている As Integer = 50
        Const item部分高さ_実体は傾いている As Integer = 50


        ' Turned off so the custom cursor set below replaces the system drag cursors.
        e.UseDefaultCursors = False

        Dim tmp_img As New System.Drawing.Bitmap(item枠幅_実体は傾いている, item枠高さ_実体は傾いている)
        Dim cur As System.Windows.Forms.Cursor
        Dim curIcon As System.Drawing.Icon

        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tmp_img)
            g.DrawImage(Screens.Images.GetImage("枠航海士アイテム"), item枠X_実体は傾いている, item枠Y_実体は傾いている, New System.Drawing.Rectangle(0, 0, item枠幅_実体は傾いている, item枠高さ_実体は傾いている), System.Drawing.GraphicsUnit.Pixel)
            g.DrawImage(Screens.Images.GetImage(Me.インベントリ移動情報), item部分X_実体は傾いている, item部分Y_実体は傾いている, New System.Drawing.Rectangle(0, 0, item部分幅_実体は傾いている, item部分高さ_実体は傾いている), System.Drawing.GraphicsUnit.Pixel)
        End Using

        If e.Effect = DragDropEffects.Copy Then
            curIcon = ControlCapture.CreateCursorIcon(tmp_img, 0, item枠幅_実体は傾いている, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            curIcon = ControlCapture.CreateCursorIcon(tmp_img, 1, item枠幅_実体は傾いている, False)
        ElseIf e.Effect = DragDropEffects.None Then
            curIcon = ControlCapture.CreateCursorIcon(tmp_img, 2, item枠幅_実体は傾いている, False)
        Else
            curIcon = ControlCapture.CreateCursorIcon(tmp_img, 2, item枠幅_実体は傾いている, False)
        End If
        cur = New System.Windows.Forms.Cursor(curIcon.Handle)
        System.Windows.Forms.Cursor.Current = cur
        ControlCapture.DestroyIcon(curIcon.Handle)
    End Sub

    ''' <summary>
    ''' Equips the dropped item, gives the previous pending item back to its row and takes one from
    ''' the new item's row.
    ''' </summary>
    Private Sub 航海士アイテムインベントリ_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pbItem.DragDrop

        If e.Data.GetDataPresent(GetType(String)) Then
            Dim itemStr As String = CStr(e.Data.GetData(GetType(String)))

            If itemStr.StartsWith("航海士:") Then
                Dim param As String() = itemStr.Split(":"c)
                If IsNumeric(param(1)) Then
                    Dim Val As Integer = CInt(param(1))
                    'とってくる前を解除する
                    Dim tmpVal As Integer = CInt(Me.ai航海士.GetValue())
                    Me.ai航海士.SetValue(Val)


                    ' For a slot holding 5 and a drop of 8, row 5 gets +1 and row 8 gets −1.
                    ' Dropping the item already in the slot adds and subtracts on the same row,
                    ' leaving it unchanged.
                    For i = 0 To Me.cList.LastRow
                        Dim アイテムID As Integer = CInt(cList.GetCellValueByHeader(i, "ID"))
                        If tmpVal = アイテムID Then

                            Dim 後個数 As Integer = CInt(cList.GetCellValueByHeader(i, "所持数"))
                            ' Counts are read by the 所持数 header but written back to column index
                            ' 3.
                            cList.SetCellValue(i, 3, CStr(後個数 + 1))
                        End If
                        If Val = アイテムID Then
                            Dim 先個数 As Integer = CInt(cList.GetCellValueByHeader(i, "所持数"))
                            cList.SetCellValue(i, 3, CStr(先個数 - 1))
                        End If
                    Next


                End If

                ' Both redraws run for any payload with the 航海士: prefix, even one whose id was not
                ' numeric.
                Call 航海士アイテムリスト作成()
                Call 航海士ステータス表示()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Only a payload of "航海士:" followed by a number allows a Move drop. Data that is not text
    ''' leaves Effect unchanged.
    ''' </summary>
    Private Sub 航海士アイテムインベントリ_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pbItem.DragOver

        If e.Data.GetDataPresent(GetType(String)) Then
            Dim itemStr As String = CStr(e.Data.GetData(GetType(String)))

            If itemStr.StartsWith("航海士:") Then
                Dim param As String() = itemStr.Split(":"c)
                If IsNumeric(param(1)) Then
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
    ''' Any mouse-up on the slot unequips it: the pending id becomes 0 and one unit goes back to the
    ''' matching row.
    ''' </summary>
    Private Sub 航海士アイテムインベントリ_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbItem.MouseUp

        Dim tmpVal As Integer = CInt(Me.ai航海士.GetValue())

        Me.ai航海士.SetValue(0)

        For i = 0 To Me.cList.LastRow
            Dim アイテムID As Integer = CInt(cList.GetCellValueByHeader(i, "ID"))
            ' Redraws happen only when a row matches, so releasing the mouse on an empty slot
            ' changes the stored value but redraws nothing.
            If アイテムID = tmpVal Then
                Dim 先個数 As Integer = CInt(cList.GetCellValueByHeader(i, "所持数"))
                cList.SetCellValue(i, 3, CStr(先個数 + 1))

                Call Me.航海士アイテムリスト作成()
                Call Me.航海士ステータス表示()

                Exit For
            End If
        Next
    End Sub

#End Region

#Region "アイテム運用2"

    ''' <summary>
    ''' Moves single units between 所持数 (column 1) and 消費数 (column 4). e = 2 returns one unit to 所持数
    ''' and e = 3 reserves one unit.
    ''' </summary>
    Private Sub 航海士経験値アイテムインベントリ_Click(ByVal index As Integer, ByVal e As Integer) Handles cEnergyList.RowSelected

        If e = 2 OrElse e = 3 Then
            Dim 種類 As Integer
            Dim 個数 As String = cEnergyList.GetCellValueByHeader(index, "消費数")
            Dim AfterValue As String = cEnergyList.GetCellValueByHeader(index, "所持数")
            種類 = CInt(cEnergyList.GetCellValueByHeader(index, "ID"))

            If IsNumeric(個数) AndAlso IsNumeric(AfterValue) Then
                ' IDs 151 to 159 allow at most one reserved unit per row. With 所持数 3 and 消費数 0,
                ' one e = 3 click gives 2 and 1, and a second click is refused. Other IDs go on to
                ' 1 and 2.
                If 種類 >= 151 AndAlso 種類 <= 159 Then
                    If e = 2 AndAlso CInt(個数) > 0 Then
                        cEnergyList.SetCellValue(index, 4, CStr(CInt(個数) - 1))
                        cEnergyList.SetCellValue(index, 1, CStr(CInt(AfterValue) + 1))
                    ElseIf e = 3 AndAlso CInt(AfterValue) > 0 AndAlso CInt(個数) < 1 Then
                        cEnergyList.SetCellValue(index, 1, CStr(CInt(AfterValue) - 1))
                        cEnergyList.SetCellValue(index, 4, CStr(CInt(個数) + 1))
                    End If
                Else
                    If e = 2 AndAlso CInt(個数) > 0 Then
                        cEnergyList.SetCellValue(index, 4, CStr(CInt(個数) - 1))
                        cEnergyList.SetCellValue(index, 1, CStr(CInt(AfterValue) + 1))
                    ElseIf e = 3 AndAlso CInt(AfterValue) > 0 Then
                        cEnergyList.SetCellValue(index, 1, CStr(CInt(AfterValue) - 1))
                        cEnergyList.SetCellValue(index, 4, CStr(CInt(個数) + 1))
                    End If

                End If

                ' Only the summary bar is redrawn, because the status panel does not show reserved
                ' training items.
                Call Me.航海士経験値アイテムリスト作成()
            End If

        End If
    End Sub


#End Region

#Region "イベント"

    ''' <summary>
    ''' Ends the wait loop in 三択, which then reads the result and closes the dialog.
    ''' </summary>
    Private Sub cMSG_Closed() Handles cMSG.Closed
        Me.三択表示中 = False
    End Sub

#End Region

End Class
