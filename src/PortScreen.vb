''' <summary>
''' Builds a port screen on one PictureBox laid over the parent form, with two modes picked by
''' sub-menu buttons: assigning crew to ship roles, and opening equipment editing for a chosen
''' officer. In the role mode, SlotCrewIds is the working state. Slots 0–47 hold eight role entries
''' per fleet position (position × 8 + role − 1), and slots 48 and 49 hold the entries stored under
''' index 6 with roles 9 and 10. Drags from the crew list, between crew slots and between ship slots
''' rewrite that array, and RefreshCrewList, RedrawCrewSlots and DrawStatusBar then rebuild the view
''' from it. Screens.Ships is written only when 確定 commits through SetRoleCrew or a save button
''' copies the slots into one of three stored sets, which the load buttons read back. Disp starts
''' disabled and ignores clicks until BeginRoleChange enables it; it disables itself while a confirm
''' dialog or the equipment menu is open, and reports these through its three events.
''' </summary>
Public Class PortScreen
    '舞台となるピクチャーボックス。
    Private WithEvents Disp As PictureBox
    '航海士一覧のリスト。
    Private WithEvents cList As GraphicalGridControl
    '航海士一覧のリスト。
    Private WithEvents cOfficerList As GraphicalGridControl
    ''' <summary>
    ''' Strip at (500,600) that DrawStatusBar repaints over a copy of the matching part of the 埠頭
    ''' background, so it blends with the backdrop behind it.
    ''' </summary>
    Private StatusBar As PictureBox
    ''' <summary>
    ''' Card area filled by Screens.DrawShipCard when a crew slot or a list row is hovered; hidden
    ''' again on leaving a slot or when a list selection clears.
    ''' </summary>
    Private DetailPanel As PictureBox
    ''' <summary>
    ''' Role legend built once in the constructor; ShowRoleChange shows it and ShowEquipmentChange
    ''' hides it.
    ''' </summary>
    Private RolePanel As PictureBox
    'ボタン。
    Private SubMenuButtons(3) As MenuButton
    ''' <summary>
    ''' Confirm dialog created anew on each ShowConfirm call and set to Nothing after it closes; its
    ''' Closed event ends the wait loop in ShowConfirm.
    ''' </summary>
    Private WithEvents cMSG As ControlCapture.DialogOverlay
    ''' <summary>
    ''' Set just before the dialog is shown and cleared by MessageBox_Closed; ShowConfirm polls it
    ''' to know when to return.
    ''' </summary>
    Private IsMessageOpen As Boolean = False
    ''' <summary>
    ''' Decides whether 確定 commits the slots or shows PendingMessage instead; DrawStatusBar sets it
    ''' back to True on every redraw.
    ''' </summary>
    Private CanConfirm As Boolean = False
    ''' <summary>
    ''' Text that 確定 shows when CanConfirm is False; an empty value means nothing is shown.
    ''' </summary>
    Private PendingMessage As String = ""
    '現在の処理名。
    Private CurrentMode As String = ""
    '船の並び順データ
    Private ShipSlots(0 To 5) As PictureBox
    ''' <summary>
    ''' Fifty 56×56 crew slot boxes; the Tag of each holds its index, which the mouse and drag
    ''' handlers use to address SlotCrewIds.
    ''' </summary>
    Private CrewSlots(0 To 49) As PictureBox
    ''' <summary>
    ''' Crew id per slot, 0 meaning empty. For 0–47 the index is ship position × 8 + (role − 1), so
    ''' ship 2 role 3 is slot 18; 48 and 49 hold roles 9 and 10.
    ''' </summary>
    Private SlotCrewIds(0 To 49) As Integer
    '役職表示
    Private RoleLabels(0 To 17) As PictureBox
    '航海士を移動する時に、その顔データを覚える時。
    Private DragCrewId As Integer
    ''' <summary>
    ''' Records from GetShipList(0). Field 10 of each is matched against a ship slot index, and
    ''' field 1 is used as the key of its picture.
    ''' </summary>
    Private ShipList As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Image key of the ship being dragged, set in ShipSlot_MouseDown before DoDragDrop so that
    ''' ShipSlot_GiveFeedback can draw it during the drag.
    ''' </summary>
    Private DragShipImage As String
    'セーブ、ロード。
    Private SaveLoadButtons(0 To 5) As MenuButton
    ''' <summary>
    ''' Raised by 港に戻る right after Disp is disabled, so further clicks on this screen are ignored
    ''' until something enables it again.
    ''' </summary>
    Public Event ExitRequested As ExitHandler
    ''' <summary>
    ''' Raised when a confirm dialog opens, either from ShowConfirm or forwarded from the equipment
    ''' menu's DialogOpening.
    ''' </summary>
    Public Event ConfirmStarted As ConfirmStartHandler
    ''' <summary>
    ''' Paired with ConfirmStarted: raised by ShowConfirm after the dialog is released, or forwarded
    ''' from the equipment menu's DialogClosing.
    ''' </summary>
    Public Event ConfirmFinished As ConfirmFinishHandler
    ''' <summary>
    ''' Equipment editor opened by selecting an officer row; its ExitRequested event hands control
    ''' back to this screen.
    ''' </summary>
    Private WithEvents cOfficerEquipment As CrewMenu
    ''' <summary>
    ''' Repaints the status strip and resets CanConfirm to True and PendingMessage to empty, so each
    ''' call re-arms 確定 to commit. The source rectangle is the strip's own Left/Top/Width/Height, so
    ''' the piece of 埠頭 drawn here is the same piece visible behind the strip on Disp.
    ''' </summary>
    Private Sub DrawStatusBar()
        Dim blackF As New Font("MS UI Gothic", 12)
        Me.CanConfirm = True
        Me.PendingMessage = ""
        Using Content As Graphics = Graphics.FromImage(Me.StatusBar.Image)
            Content.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(Me.StatusBar.Left, Me.StatusBar.Top, Me.StatusBar.Width, Me.StatusBar.Height), GraphicsUnit.Pixel)
            ' Translucent black at level 30, then a 1-pixel gold border around the whole strip.
            Helpers.FillTransparentRectangle(Content, New Point(0, 0), New Size(Me.StatusBar.Width, Me.StatusBar.Height), Color.Black, 30)
            Helpers.DrawBorder(Content, Me.StatusBar.Width, Me.StatusBar.Height, 1, Color.Gold)
            Select Case Me.CurrentMode
                Case "役職変更"
                Case "装備変更"
            End Select
        End Using
        ' The bitmap was changed in place, and a PictureBox does not repaint for that on its own,
        ' so Refresh is needed.
        Me.StatusBar.Refresh()
        blackF.Dispose()
    End Sub
    ''' <summary>
    ''' Rebuilds the crew list from the slot assignments. Each occupied slot becomes a one-field
    ''' CaptainRecord holding its crew id, the collection goes to BuildRecruitRows, and the rows it
    ''' returns fill cList. Every handler that changes SlotCrewIds calls this so the list keeps up
    ''' with the slots.
    ''' </summary>
    Private Sub RefreshCrewList()
        Dim FundList As New Collection
        Dim d As CaptainRecord
        For cnt1 As Integer = 0 To 49
            If Me.SlotCrewIds(cnt1) > 0 Then
                d = New CaptainRecord(1)
                d.SetValue(0, Me.SlotCrewIds(cnt1))
                FundList.Add(d)
            End If
        Next
        Dim NotImplementedList As ArrayList = Screens.Ships.BuildRecruitRows(FundList)
        If NotImplementedList.Count > 0 Then
            ' The grid's sort state is read before LoadGrid and written back after it, so the
            ' user's ordering survives the reload; the same state also orders the new rows before
            ' loading.
            Dim PageInfo As RosterState = Me.cList.Sorter
            Helpers.SortList(NotImplementedList, PageInfo)
            Me.cList.LoadGrid(Screens.Tables.GetHeaders("航海士"), NotImplementedList, False)
            Me.cList.Sorter = PageInfo
            Me.cList.Visible = True
        Else
            ' With zero rows the list is hidden rather than shown empty.
            Me.cList.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Fills the officer list for the equipment mode. BuildRecruitRows gets an empty collection
    ''' here, so unlike RefreshCrewList the result does not depend on any slot. The third LoadGrid
    ''' argument is True here and False for cList.
    ''' </summary>
    Private Sub RefreshOfficerList()
        Dim DateList As New Collection
        Dim NotImplementedList As ArrayList = Screens.Ships.BuildRecruitRows(DateList)
        If NotImplementedList.Count > 0 Then
            ' Same order as in RefreshCrewList: save the sort state, sort, load, then restore the
            ' sort state.
            Dim PageInfo As RosterState = Me.cOfficerList.Sorter
            Helpers.SortList(NotImplementedList, PageInfo)
            Me.cOfficerList.LoadGrid(Screens.Tables.GetHeaders("航海士"), NotImplementedList, True)
            Me.cOfficerList.Sorter = PageInfo
            Me.cOfficerList.Visible = True
        Else
            Me.cOfficerList.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Redraws only visible crew slots from SlotCrewIds, so hidden slots of positions without a
    ''' ship are skipped. An occupied slot gets a freshly rendered crew card, which is disposed
    ''' after drawing; an empty slot gets the 枠空欄 frame.
    ''' </summary>
    Private Sub RedrawCrewSlots()
        For cnt1 As Integer = 0 To Me.CrewSlots.Count - 1
            If Me.CrewSlots(cnt1).Visible Then
                Using Content As Graphics = Graphics.FromImage(Me.CrewSlots(cnt1).Image)
                    If Me.SlotCrewIds(cnt1) > 0 Then
                        Dim wID As Bitmap = Screens.Ships.RenderCrewCard(Me.SlotCrewIds(cnt1))
                        Content.DrawImage(wID, 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        wID.Dispose()
                    Else
                        Content.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    End If
                End Using
                Me.CrewSlots(cnt1).Refresh()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the role screen from the assignments stored in Screens.Ships, which discards any
    ''' uncommitted slot changes. It clears all 50 ids and hides every ship slot and the other
    ''' mode's list. It then shows ship slots and crew slots only for positions that some ship
    ''' record claims.
    ''' </summary>
    Private Sub ShowRoleChange()
        Screens.DrawHeader(Me.Disp, "")
        For cnt1 As Integer = 0 To 49
            Me.SlotCrewIds(cnt1) = 0
        Next
        ' Only 0–47 are hidden here; slots 48 and 49 are refilled and shown at the end of this
        ' method.
        For cnt1 As Integer = 0 To 47
            Me.CrewSlots(cnt1).Visible = False
        Next
        Me.cOfficerList.Visible = False
        For cnt As Integer = 0 To Me.RoleLabels.Count - 1
            Me.RoleLabels(cnt).Visible = True
        Next
        For cnt As Integer = 0 To Me.ShipSlots.Count - 1
            Me.ShipSlots(cnt).Visible = False
        Next
        ' For each position 0 to Count−1, the inner loop looks for the ship whose field 10 equals
        ' that position and stops at the first match. A position with no matching ship keeps its
        ' ship slot and its eight crew slots hidden.
        Me.ShipList = Screens.TradeGoods.GetShipList(0)
        Dim wID As Integer
        For cnt1 As Integer = 0 To Me.ShipList.Count - 1
            For Each wOfficer As CaptainRecord In Me.ShipList
                If CInt(wOfficer.GetValue(10)) = cnt1 Then
                    ' Three layers: the item frame, the ship picture inset 3 px at 50×50, then the
                    ' 番艦 badge for position + 1, so position 0 uses 1番艦.
                    Using BaseImage As Graphics = Graphics.FromImage(Me.ShipSlots(cnt1).Image)
                        BaseImage.DrawImage(Screens.Images.GetImage("枠船アイテム"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        BaseImage.DrawImage(Screens.Images.GetImage(wOfficer.GetValue(1)), 3, 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        BaseImage.DrawImage(Screens.Images.GetImage((cnt1 + 1) & "番艦"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    End Using
                    Me.ShipSlots(cnt1).Visible = True
                    Me.ShipSlots(cnt1).Refresh()
                    ' wID walks role numbers 1–8 while cnt walks the ship's eight slots; for
                    ' position 2, slot 16 gets role 1 and slot 23 gets role 8.
                    wID = 1
                    For cnt As Integer = (cnt1 * 8) To (cnt1 * 8) + 7
                        Me.SlotCrewIds(cnt) = Screens.Ships.FindRoleCrew(cnt1, wID)
                        Using BaseImage As Graphics = Graphics.FromImage(Me.CrewSlots(cnt).Image)
                            If Me.SlotCrewIds(cnt) > 0 Then
                                Dim wID2 As Bitmap = Screens.Ships.RenderCrewCard(Me.SlotCrewIds(cnt))
                                BaseImage.DrawImage(wID2, 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                                wID2.Dispose()
                            Else
                                BaseImage.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                            End If
                        End Using
                        Me.CrewSlots(cnt).Refresh()
                        Me.CrewSlots(cnt).Visible = True
                        wID += 1
                    Next
                    Exit For
                End If
            Next
        Next
        ' The two extra slots are read from index 6 with roles 9 and 10, the same keys that 確定 and
        ' the save buttons write them back to.
        wID = 48
        Me.SlotCrewIds(wID) = Screens.Ships.FindRoleCrew(6, 9)
        Using wD As Graphics = Graphics.FromImage(Me.CrewSlots(wID).Image)
            If Me.SlotCrewIds(wID) > 0 Then
                Dim wID2 As Bitmap = Screens.Ships.RenderCrewCard(Me.SlotCrewIds(wID))
                wD.DrawImage(wID2, 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                wID2.Dispose()
            Else
                wD.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            End If
        End Using
        Dim shit As PictureBox = Me.CrewSlots(wID)
        shit.Visible = True
        shit.Refresh()
        shit = Nothing
        wID = 49
        Me.SlotCrewIds(wID) = Screens.Ships.FindRoleCrew(6, 10)
        Using BaseImage As Graphics = Graphics.FromImage(Me.CrewSlots(wID).Image)
            If Me.SlotCrewIds(wID) > 0 Then
                Dim wID2 As Bitmap = Screens.Ships.RenderCrewCard(Me.SlotCrewIds(wID))
                BaseImage.DrawImage(wID2, 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                wID2.Dispose()
            Else
                BaseImage.DrawImage(Screens.Images.GetImage("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            End If
        End Using
        Dim shit2 As PictureBox = Me.CrewSlots(wID)
        shit2.Visible = True
        shit2.Refresh()
        shit2 = Nothing
        '航海士一覧
        Me.RefreshCrewList()
        Me.DrawStatusBar()
        Me.RolePanel.Visible = True
        ' The save/load buttons are shown only in the role mode; ShowEquipmentChange hides them.
        For cnt As Integer = 0 To Me.SaveLoadButtons.Count - 1
            Me.SaveLoadButtons(cnt).Visible = True
        Next
    End Sub
    ''' <summary>
    ''' Switches to the equipment mode. It clears and hides all crew slots and hides the role
    ''' labels, crew list, ship slots, save/load buttons and legend, then shows the officer list.
    ''' Because SlotCrewIds is cleared here, returning to the role mode reloads from Screens.Ships.
    ''' </summary>
    Private Sub ShowEquipmentChange()
        Screens.DrawHeader(Me.Disp, "")
        For cnt As Integer = 0 To 49
            Me.SlotCrewIds(cnt) = 0
            Me.CrewSlots(cnt).Visible = False
        Next
        For cnt As Integer = 0 To Me.RoleLabels.Count - 1
            Me.RoleLabels(cnt).Visible = False
        Next
        Me.cList.Visible = False
        For cnt As Integer = 0 To Me.ShipSlots.Count - 1
            Me.ShipSlots(cnt).Visible = False
        Next
        For cnt As Integer = 0 To Me.SaveLoadButtons.Count - 1
            Me.SaveLoadButtons(cnt).Visible = False
        Next
        Me.RefreshOfficerList()
        Me.DrawStatusBar()
        Me.RolePanel.Visible = False
    End Sub
    ''' <summary>
    ''' Public entry point. It opens the role mode, then brings Disp to the front and enables it;
    ''' Disp is created disabled, and both button handlers return early while it is disabled.
    ''' </summary>
    Public Sub BeginRoleChange()
        Me.CanConfirm = True
        Me.CurrentMode = "役職変更"
        Me.ShowRoleChange()
        Dim shit As PictureBox = Me.Disp
        shit.BringToFront()
        shit.Enabled = True
        shit = Nothing
    End Sub
    ''' <summary>
    ''' Builds every control once and adds it to Disp; later mode switches only toggle visibility
    ''' and redraw. parentForm sets the size and background of Disp and is also passed to CrewMenu.
    ''' </summary>
    Public Sub New(ByRef parentForm As Form)
        Me.Disp = New PictureBox
        Dim ImgNet As New Bitmap(parentForm.Width, parentForm.Height)
        ImgNet.SetResolution(96.012, 96.012)
        Using Content As Graphics = Graphics.FromImage(ImgNet)
            '舞台の背景。
            Content.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(0, 0, ImgNet.Width, ImgNet.Height), GraphicsUnit.Pixel)
        End Using
        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(parentForm.Width, parentForm.Height)
            .Image = ImgNet
            ' Starts disabled; BeginRoleChange enables it.
            .Enabled = False
            .Visible = True
        End With
        parentForm.Controls.Add(Me.Disp)
        ' Index i of these three arrays configures sub-menu button i. The label in wSubMenu is
        ' also stored as the Tag, and SubMenuButton_Click switches on these same strings.
        Dim wSubMenuL() As Integer = {7, 7, 4, 4}
        Dim wSubMenuR() As Integer = {1, 0, 0, 1}
        Dim wSubMenu() As String = {"港に戻る", "確定", "役職変更", "装備変更"}
        ' Button 0 sits bottom left at (10,600) and button 1 bottom right at (1010,600), on either
        ' side of the status strip.
        Me.SubMenuButtons(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.SubMenu, 0)
        With Me.SubMenuButtons(0)
            .SetImages(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, wSubMenuL(0), wSubMenuR(0), wSubMenu(0))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = wSubMenu(0)
            AddHandler Me.SubMenuButtons(0).ButtonClicked, AddressOf Me.SubMenuButton_Click
        End With
        Me.Disp.Controls.Add(Me.SubMenuButtons(0))
        Me.SubMenuButtons(1) = New MenuButton(New Point(1010, 600), New Size(100, 25), MenuButton.ButtonStyle.SubMenu, 0)
        With Me.SubMenuButtons(1)
            .SetImages(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, wSubMenuL(1), wSubMenuR(1), wSubMenu(1))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = wSubMenu(1)
            AddHandler Me.SubMenuButtons(1).ButtonClicked, AddressOf Me.SubMenuButton_Click
        End With
        Me.Disp.Controls.Add(Me.SubMenuButtons(1))
        ' Buttons 2 and 3 sit side by side near the top: x = 400 + (cnt − 2) × 120, giving 400 and
        ' 520.
        For cnt As Integer = 2 To 3
            Me.SubMenuButtons(cnt) = New MenuButton(New Point(400 + (cnt - 2) * 120, 80), New Size(100, 25), MenuButton.ButtonStyle.SubMenu, 0)
            With Me.SubMenuButtons(cnt)
                .SetImages(Me.Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, wSubMenuL(cnt), wSubMenuR(cnt), wSubMenu(cnt))
                .Visible = True
                .Enabled = True
                .Tag = wSubMenu(cnt)
                AddHandler Me.SubMenuButtons(cnt).ButtonClicked, AddressOf Me.SubMenuButton_Click
                .AllowDrop = True
            End With
            Me.Disp.Controls.Add(Me.SubMenuButtons(cnt))
        Next
        ' Multi-select list of 11 visible rows; its RowTargeted event starts the 航海士: drags that
        ' crew slots accept.
        Me.cList = New GraphicalGridControl(New Point(350, 320), Me.Disp.Image, False)
        With Me.cList
            .CheckEnabled = False
            .MultiSelect = True
            .RowHeight = 21
            .VisibleRows = 11
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.cList)
        ' Single-select list of 21 rows for the equipment mode; selecting a row opens the
        ' equipment menu.
        Me.cOfficerList = New GraphicalGridControl(New Point(300, 120), Me.Disp.Image, False)
        With Me.cOfficerList
            .CheckEnabled = False
            .MultiSelect = False
            .RowHeight = 21
            .VisibleRows = 21
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.cOfficerList)
        Me.StatusBar = New PictureBox
        With Me.StatusBar
            .Location = New Point(500, 600)
            .Size = New Size(500, 25)
            .Image = New Bitmap(.Size.Width, .Size.Height)
            .Visible = True
            .AllowDrop = True
        End With
        Me.Disp.Controls.Add(Me.StatusBar)
        ' Ship slots form two columns of three: x = 10 + (cnt Mod 2) × 560 and y = 130 + (cnt \ 2)
        ' × 60, so slot 3 sits at (570,190).
        Dim wIMG(0 To Me.ShipSlots.Count - 1) As Bitmap
        For cnt As Integer = 0 To Me.ShipSlots.Count - 1
            Me.ShipSlots(cnt) = New PictureBox
            wIMG(cnt) = New Bitmap(56, 56)
            wIMG(cnt).SetResolution(96.012, 96.012)
            With Me.ShipSlots(cnt)
                .Location = New Point(10 + (cnt Mod 2) * 560, 130 + (cnt \ 2) * 60)
                .Size = New Size(56, 56)
                .AllowDrop = True
                .Enabled = True
                .Visible = False
                .Image = wIMG(cnt)
                ' The index stored in Tag is what every ship-slot handler reads to find its
                ' position.
                .Tag = cnt
                AddHandler .DragDrop, AddressOf Me.ShipSlot_DragDrop
                AddHandler .DragOver, AddressOf Me.ShipSlot_DragOver
                AddHandler .GiveFeedback, AddressOf Me.ShipSlot_GiveFeedback
                AddHandler .MouseDown, AddressOf Me.ShipSlot_MouseDown
                AddHandler .MouseEnter, AddressOf Me.ShipSlot_MouseEnter
                AddHandler .MouseLeave, AddressOf Me.ShipSlot_MouseLeave
                AddHandler .MouseUp, AddressOf Me.ShipSlot_MouseUp
            End With
            Me.Disp.Controls.Add(Me.ShipSlots(cnt))
        Next
        Dim wIMG2(0 To Me.CrewSlots.Count - 1) As Bitmap
        For cnt As Integer = 0 To Me.CrewSlots.Count - 1
            Me.CrewSlots(cnt) = New PictureBox
            wIMG2(cnt) = New Bitmap(56, 56)
            wIMG2(cnt).SetResolution(96.012, 96.012)
            With Me.CrewSlots(cnt)
                If cnt <= 47 Then
                    ' Each ship's eight crew slots share its row and column: x = 70 + (cnt Mod 8)
                    ' × 60 + ((cnt \ 8) Mod 2) × 560 and y = 130 + (cnt \ 16) × 60. Slot 13 (ship
                    ' 1, role 6) lands at (930,130), on the row of ship slot 1 at (570,130).
                    .Location = New Point(70 + (cnt Mod 8) * 60 + ((cnt \ 8) Mod 2) * 560, 130 + (cnt \ 16) * 60)
                Else
                    ' Slot 48 goes to (70,330) and slot 49 to (130,330), below the three ship
                    ' rows.
                    .Location = New Point(70 + (cnt - 48) * 60, 330)
                End If
                .Size = New Size(56, 56)
                .AllowDrop = True
                .Enabled = True
                .Visible = False
                .Image = wIMG2(cnt)
                .Tag = cnt
                AddHandler .DragDrop, AddressOf Me.CrewSlot_DragDrop
                AddHandler .DragOver, AddressOf Me.CrewSlot_DragOver
                AddHandler .GiveFeedback, AddressOf Me.CrewSlot_GiveFeedback
                AddHandler .MouseDown, AddressOf Me.CrewSlot_MouseDown
                AddHandler .MouseEnter, AddressOf Me.CrewSlot_MouseEnter
                AddHandler .MouseLeave, AddressOf Me.CrewSlot_MouseLeave
                AddHandler .MouseUp, AddressOf Me.CrewSlot_MouseUp
            End With
            Me.Disp.Controls.Add(Me.CrewSlots(cnt))
        Next
        Dim wIMG3(0 To Me.RoleLabels.Count - 1) As Bitmap
        ' Labels 0–15 repeat the first eight names across both columns at y 107, above the first
        ' row of crew slots. Labels 16 and 17 use index 7 + cnt − 15, which is 8 and 9 (参謀, 測量士),
        ' and sit at y 307 above slots 48 and 49.
        Dim wCommand() As String = {"艦長", "副官", "切込隊長", "砲撃手", "見張り", "操舵手", "料理長", "船大工", "参謀", "測量士"}
        For cnt As Integer = 0 To Me.RoleLabels.Count - 1
            wIMG3(cnt) = New Bitmap(56, 20)
            wIMG3(cnt).SetResolution(96.012, 96.012)
            Using BaseImage As Graphics = Graphics.FromImage(wIMG3(cnt))
                If cnt <= 15 Then
                    BaseImage.DrawImage(Screens.Images.GetImage("船役職" & wCommand(cnt Mod 8)), 0, 0, New Rectangle(0, 0, 56, 20), GraphicsUnit.Pixel)
                Else
                    BaseImage.DrawImage(Screens.Images.GetImage("船役職" & wCommand(7 + cnt - 15)), 0, 0, New Rectangle(0, 0, 56, 20), GraphicsUnit.Pixel)
                End If
            End Using
            Me.RoleLabels(cnt) = New PictureBox
            With Me.RoleLabels(cnt)
                If cnt <= 15 Then
                    .Location = New Point(70 + (cnt Mod 8) * 60 + ((cnt \ 8) Mod 2) * 560, 107)
                Else
                    .Location = New Point(70 + (cnt - 16) * 60, 307)
                End If
                .Size = New Size(56, 20)
                .Image = wIMG3(cnt)
                .AllowDrop = True
                .Enabled = True
                .Visible = False
            End With
            Me.Disp.Controls.Add(Me.RoleLabels(cnt))
        Next
        ' Stays hidden until a hover handler calls DrawShipCard for it.
        Me.DetailPanel = New PictureBox
        With Me.DetailPanel
            .Location = New Point(20, 390)
            .Size = New Size(230, 210)
            .Image = New Bitmap(.Size.Width, .Size.Height)
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.DetailPanel)
        Me.RolePanel = New PictureBox
        With Me.RolePanel
            .Location = New Point(20, 420)
            .Size = New Size(300, 84)
            .Image = New Bitmap(.Size.Width, .Size.Height)
            Using BaseImage As Graphics = Graphics.FromImage(.Image)
                ' Background cut from 埠頭 at the panel's own position, the same way DrawStatusBar
                ' does it, before the legend image is drawn on top.
                BaseImage.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                BaseImage.DrawImage(Screens.Images.GetImage("船役職一覧"), 0, 0, New Rectangle(0, 0, .Width, .Height), GraphicsUnit.Pixel)
            End Using
            .Visible = False
            .AllowDrop = True
        End With
        Me.Disp.Controls.Add(Me.RolePanel)
        ' Save buttons 0–2 form the right column at x 90 and load buttons 3–5 the left column at x
        ' 20: x = 90 − (cnt \ 3) × 70 and y = 520 + (cnt Mod 3) × 20.
        Dim wSubMenuSL() As String = {"セーブ1", "セーブ2", "セーブ3", "ロード1", "ロード2", "ロード3"}
        For cnt As Integer = 0 To Me.SaveLoadButtons.Count - 1
            Me.SaveLoadButtons(cnt) = New MenuButton(New Point(90 - (cnt \ 3) * 70, 520 + (cnt Mod 3) * 20), New Size(60, 15), MenuButton.ButtonStyle.SubMenu, 0)
            With Me.SaveLoadButtons(cnt)
                .SetImages(Me.Disp.Image, Screens.Images.GetImage("メンバーリストbase"), Screens.Images.GetImage("メンバーリストover"), 60, 15, cnt, 0, cnt)
                .Visible = True
                .Enabled = True
                .Tag = cnt
                ' The index set as Tag is what SaveLoadButton_Click matches against 0–5.
                AddHandler Me.SaveLoadButtons(cnt).ButtonClicked, AddressOf Me.SaveLoadButton_Click
                .AllowDrop = True
            End With
            Me.Disp.Controls.Add(Me.SaveLoadButtons(cnt))
        Next
        ' The equipment menu is created on the parent form now and only shown later from
        ' OfficerList_RowSelected.
        Me.cOfficerEquipment = New CrewMenu(parentForm)
    End Sub
    ''' <summary>
    ''' Buttons 0–2 copy the current slots into stored set 0–2 through SetBondValue, and buttons 3–5
    ''' read set inf − 3 back into the slots. The String argument is compared and assigned to
    ''' Integer by implicit conversion. A save leaves the display as it is; a load refreshes the
    ''' list, slots and status strip.
    ''' </summary>
    Private Sub SaveLoadButton_Click(ByVal inf As String)
        If Not Me.Disp.Visible Then Return
        If Not Me.Disp.Enabled Then Return
        Select Case inf
            Case 0, 1, 2
                Dim wID As Integer = inf
                For cnt1 As Integer = 0 To 5
                    ' A hidden ship slot means no ship at that position, so its eight roles are
                    ' stored as 0 rather than whatever the array holds.
                    If Me.ShipSlots(cnt1).Visible Then
                        For cnt2 As Integer = 1 To 8
                            Dim wID2 As Integer = (cnt1 * 8) + (cnt2 - 1)
                            Screens.Ships.SetBondValue(wID, cnt1, cnt2, Me.SlotCrewIds(wID2))
                        Next
                    Else
                        For cnt2 As Integer = 1 To 8
                            Screens.Ships.SetBondValue(wID, cnt1, cnt2, 0)
                        Next
                    End If
                Next
                Screens.Ships.SetBondValue(wID, 6, 9, Me.SlotCrewIds(48))
                Screens.Ships.SetBondValue(wID, 6, 10, Me.SlotCrewIds(49))
            ' Button 4, for example, reads set 1. Positions without a visible ship are zeroed even
            ' if the stored set has ids for them.
            Case 3, 4, 5
                Dim wID As Integer = inf - 3
                For cnt1 As Integer = 0 To 5
                    If Me.ShipSlots(cnt1).Visible Then
                        For cnt2 As Integer = 1 To 8
                            Dim wID2 As Integer = (cnt1 * 8) + (cnt2 - 1)
                            Me.SlotCrewIds(wID2) = Screens.Ships.GetBondValue(wID, cnt1, cnt2)
                        Next
                    Else
                        For cnt2 As Integer = 1 To 8
                            Dim wID2 As Integer = (cnt1 * 8) + (cnt2 - 1)
                            Me.SlotCrewIds(wID2) = 0
                        Next
                    End If
                Next
                Me.SlotCrewIds(48) = Screens.Ships.GetBondValue(wID, 6, 9)
                Me.SlotCrewIds(49) = Screens.Ships.GetBondValue(wID, 6, 10)
                Me.RefreshCrewList()
                Me.RedrawCrewSlots()
                Me.DrawStatusBar()
        End Select
    End Sub
    ''' <summary>
    ''' Dispatches on the button label. Clicks are ignored while Disp is hidden or disabled, which
    ''' covers the time a dialog or the equipment menu is open and the time after 港に戻る.
    ''' </summary>
    Private Sub SubMenuButton_Click(ByVal inf As String)
        If Not Me.Disp.Visible Then Return
        If Not Me.Disp.Enabled Then Return
        Select Case inf
            Case "港に戻る"
                Me.Disp.Enabled = False
                RaiseEvent ExitRequested()
            ' 確定 commits only in the role mode and does nothing in the equipment mode. When
            ' CanConfirm is False, it shows PendingMessage instead if one is set.
            Case "確定"
                If Me.CanConfirm Then
                    Select Case Me.CurrentMode
                        Case "役職変更"
                            ' Role numbers are 1-based (cnt2 + 1) while slots are 0-based, so ship
                            ' 4 role 1 comes from slot 32. Positions without a visible ship are
                            ' written as 0.
                            For cnt1 As Integer = 0 To 5
                                For cnt2 As Integer = 0 To 7
                                    If Me.ShipSlots(cnt1).Visible Then
                                        Screens.Ships.SetRoleCrew(cnt1, cnt2 + 1, Me.SlotCrewIds((cnt1 * 8) + cnt2))
                                    Else
                                        Screens.Ships.SetRoleCrew(cnt1, cnt2 + 1, 0)
                                    End If
                                Next
                            Next
                            Screens.Ships.SetRoleCrew(6, 9, Me.SlotCrewIds(48))
                            Screens.Ships.SetRoleCrew(6, 10, Me.SlotCrewIds(49))
                            ' The dialog is shown only after every SetRoleCrew call has run.
                            Me.ShowConfirm("", False)
                    End Select
                ElseIf Not (Me.PendingMessage = "") Then
                    Me.ShowConfirm(Me.PendingMessage, False)
                End If
            ' Switching modes rebuilds the screen from the store, so slot changes not yet
            ' committed or saved are lost.
            Case "役職変更"
                Me.CurrentMode = inf
                Me.ShowRoleChange()
            Case "装備変更"
                Me.CurrentMode = inf
                Me.ShowEquipmentChange()
        End Select
    End Sub
    ''' <summary>
    ''' Clearing the flag is what lets the polling loop in ShowConfirm finish.
    ''' </summary>
    Private Sub MessageBox_Closed() Handles cMSG.Closed
        Me.IsMessageOpen = False
    End Sub
    ''' <summary>
    ''' Shows a yes/no dialog over a dimmed snapshot of Disp, blocks until it closes, and returns
    ''' IsConfirmed. It waits on the UI thread by sleeping 100 ms and pumping messages with
    ''' DoEvents, so other event handlers can still run during the wait. Disp is disabled first so
    ''' clicks on this screen are ignored meanwhile.
    ''' </summary>
    Private Function ShowConfirm(ByVal message As String, ByVal showOption As Boolean) As Boolean
        Me.Disp.Enabled = False
        RaiseEvent ConfirmStarted()
        Dim bMeS As Size = New Size(640, 480)
        ' Centres the box: for a 1280×720 Disp, the 640×480 box starts at (320,120).
        Dim bMEP As New Point((Me.Disp.Width - bMeS.Width) \ 2, (Me.Disp.Height - bMeS.Height) \ 2)
        ' The snapshot shows the current screen behind the dialog, dimmed at level 50 with a gold
        ' border inside the box area.
        Dim wIMG As Bitmap = ControlCapture.CaptureToBitmap(Me.Disp)
        Helpers.OverlayColorRectangle(wIMG, bMEP, bMeS, Color.Black, 50)
        Helpers.DrawBitmapBorder(wIMG, bMEP, bMeS, Color.Gold, 1)
        Me.IsMessageOpen = True
        Me.cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, bMEP, bMeS, wIMG, "はい", "いいえ")
        Me.cMSG.ShowMessage(message, showOption, False, 10, "")
        Application.DoEvents()
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop Until Not (Me.IsMessageOpen)
        Application.DoEvents()
        ' The result is read before ReleaseBitmap is called and before the field is cleared.
        Dim wB As Boolean = Me.cMSG.IsConfirmed
        wIMG.Dispose()
        ' Disp is brought back above the overlay, then state is restored in reverse order of
        ' setup, ending with Disp enabled again.
        Me.Disp.BringToFront()
        Me.cMSG.ReleaseBitmap()
        Me.cMSG = Nothing
        RaiseEvent ConfirmFinished()
        Me.Disp.Enabled = True
        Return wB
    End Function
    ''' <summary>
    ''' Dropping one ship slot on another swaps their whole crew blocks. The payload 艦移動:n names the
    ''' source position, and the eight ids of both positions are exchanged. Dragging ship 0 onto
    ''' ship 2 swaps slots 0–7 with 16–23, while the ship pictures stay where they are. Only drops
    ''' that ShipSlot_DragOver accepted with Move arrive here, because a drop whose effect is None
    ''' does not raise DragDrop.
    ''' </summary>
    Private Sub ShipSlot_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim d As String = CType(e.Data.GetData(GetType(String)), String)
            Dim Command() As String = d.Split(CChar(":"))
            ' A non-numeric index leaves the slots untouched and skips the redraw.
            If IsNumeric(Command(1)) Then
                Dim wOfficerID As Integer = CInt(Command(1))
                Dim cnt2 As Integer = 0
                Do Until cnt2 > 7
                    Dim wID As Integer = Me.SlotCrewIds((cID * 8) + cnt2)
                    Me.SlotCrewIds((cID * 8) + cnt2) = Me.SlotCrewIds((wOfficerID * 8) + cnt2)
                    Me.SlotCrewIds((wOfficerID * 8) + cnt2) = wID
                    cnt2 += 1
                Loop
                Me.RefreshCrewList()
                Me.RedrawCrewSlots()
                Me.DrawStatusBar()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Accepts only 艦移動: payloads with a numeric index, so crew drags cannot land on a ship slot.
    ''' </summary>
    Private Sub ShipSlot_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim d As String = CType(e.Data.GetData(GetType(String)), String)
            If d.StartsWith("艦移動:") Then
                Dim Command() As String = d.Split(CChar(":"))
                If IsNumeric(Command(1)) Then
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
    ''' Replaces the default drag cursor with the dragged ship's picture in the item frame, drawn
    ''' from DragShipImage. Icon variant 0 is used for Copy, 1 for Move and 2 for any other effect.
    ''' </summary>
    Private Sub ShipSlot_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        e.UseDefaultCursors = False
        Dim wCursor As Bitmap = New Bitmap(56, 56)
        Using BaseImage As Graphics = Graphics.FromImage(wCursor)
            BaseImage.DrawImage(Screens.Images.GetImage("枠船アイテム"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            BaseImage.DrawImage(Screens.Images.GetImage(Me.DragShipImage), 3, 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
        End Using
        'アイコン
        Dim wIcon As Icon
        If e.Effect = DragDropEffects.Copy Then
            wIcon = ControlCapture.CreateDragIcon(wCursor, 0, 56, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            wIcon = ControlCapture.CreateDragIcon(wCursor, 1, 56, False)
        ElseIf e.Effect = DragDropEffects.None Then
            wIcon = ControlCapture.CreateDragIcon(wCursor, 2, 56, False)
        Else 'その他要らないはず。
            wIcon = ControlCapture.CreateDragIcon(wCursor, 2, 56, False)
        End If
        ' The cursor is built from the icon handle, and then the icon is destroyed through
        ' DestroyIcon.
        Dim wCursor2 As Cursor = New Cursor(wIcon.Handle)
        Cursor.Current = wCursor2
        ControlCapture.DestroyIcon(wIcon.Handle)
    End Sub
    ''' <summary>
    ''' A left press looks up the ship at this position, remembers its picture key, and starts a 艦移動
    ''' drag with the slot index as payload. DoDragDrop returns only when the drag ends; the cursor
    ''' is then reset to a variant-2 icon of the same ship.
    ''' </summary>
    Private Sub ShipSlot_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        If e.Button = MouseButtons.Left Then
            Dim wFR As CaptainRecord
            For Each wFR In Me.ShipList
                Dim FR As CaptainRecord = wFR
                If CInt(FR.GetValue(10)) = cID Then
                    Me.DragShipImage = FR.GetValue(1)
                    Dim wEf As DragDropEffects = Me.ShipSlots(cID).DoDragDrop("艦移動:" & cID.ToString, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
                    Dim wCursorIMG As Bitmap = New Bitmap(56, 56)
                    Using BaseImage As Graphics = Graphics.FromImage(wCursorIMG)
                        BaseImage.DrawImage(Screens.Images.GetImage("枠船アイテム"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        BaseImage.DrawImage(Screens.Images.GetImage(Me.DragShipImage), 3, 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                    End Using
                    Dim wCursor As Icon = ControlCapture.CreateDragIcon(wCursorIMG, 2, 56, False)
                    Dim wCursor2 As Cursor = New Cursor(wCursor.Handle)
                    Cursor.Current = wCursor2
                    ControlCapture.DestroyIcon(wCursor.Handle)
                    Exit Sub
                End If
                FR = Nothing
            Next
        End If
    End Sub
    ''' <summary>
    ''' A right click empties all eight roles of that ship and rebuilds the list and slots; the
    ''' status strip is not redrawn here.
    ''' </summary>
    Private Sub ShipSlot_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        If e.Button = MouseButtons.Right Then
            For cnt As Integer = 0 To 7
                Me.SlotCrewIds((cID * 8) + cnt) = 0
            Next
            Me.RefreshCrewList()
            Me.RedrawCrewSlots()
        End If
    End Sub
    Private Sub ShipSlot_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
    End Sub
    Private Sub ShipSlot_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
    End Sub
    ''' <summary>
    ''' Puts the dragged crew id in the target slot. If the id already sits in another slot, that
    ''' slot takes the target's previous occupant, or 0 when the target was empty. For example, with
    ''' slot 3 holding 12 and slot 10 holding 7, dragging 12 onto slot 10 leaves 7 in slot 3 and 12
    ''' in slot 10. A drop from the list onto an occupied slot simply replaces the occupant.
    ''' </summary>
    Private Sub CrewSlot_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim d As String = CType(e.Data.GetData(GetType(String)), String)
            If d.StartsWith("航海士:") OrElse d.StartsWith("移動:") Then
                Dim Command() As String = d.Split(CChar(":"))
                If IsNumeric(Command(1)) Then
                    Dim wOfficerID As Integer = CInt(Command(1))
                    For cntID As Integer = 0 To Me.SlotCrewIds.Length - 1
                        If Me.SlotCrewIds(cntID) = wOfficerID Then
                            If cntID <> cID Then
                                If Me.SlotCrewIds(cID) > 0 Then
                                    Me.SlotCrewIds(cntID) = Me.SlotCrewIds(cID)
                                Else
                                    Me.SlotCrewIds(cntID) = 0
                                End If
                            End If
                        End If
                    Next
                    Me.SlotCrewIds(cID) = wOfficerID
                End If
                ' List, slots and status strip are rebuilt even when the id part was not numeric.
                Me.RefreshCrewList()
                Me.RedrawCrewSlots()
                Me.DrawStatusBar()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Accepts 航海士: drags from the crew list and 移動: drags between slots, each only with a numeric
    ''' id; anything else gets None.
    ''' </summary>
    Private Sub CrewSlot_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim d As String = CType(e.Data.GetData(GetType(String)), String)
            If d.StartsWith("航海士:") Then
                Dim Command() As String = d.Split(CChar(":"))
                If IsNumeric(Command(1)) Then
                    e.Effect = DragDropEffects.Move
                Else
                    e.Effect = DragDropEffects.None
                End If
            ElseIf d.StartsWith("移動:") Then
                Dim Command() As String = d.Split(CChar(":"))
                If IsNumeric(Command(1)) Then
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
    ''' Draws the cursor from DragCrewId, which CrewSlot_MouseDown or CrewList_RowTargeted sets
    ''' before the drag starts; the variant mapping is the same as for ship drags.
    ''' </summary>
    Private Sub CrewSlot_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        e.UseDefaultCursors = False
        Dim wCursor2 As Cursor
        'アイコン
        Dim wIcon As Icon
        If e.Effect = DragDropEffects.Copy Then
            Dim wCursor As Bitmap = Screens.Ships.RenderCrewCard(Me.DragCrewId)
            wIcon = ControlCapture.CreateDragIcon(wCursor, 0, 56, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            Dim wCursor As Bitmap = Screens.Ships.RenderCrewCard(Me.DragCrewId)
            wIcon = ControlCapture.CreateDragIcon(wCursor, 1, 56, False)
        ElseIf e.Effect = DragDropEffects.None Then
            Dim wCursor As Bitmap = Screens.Ships.RenderCrewCard(Me.DragCrewId)
            wIcon = ControlCapture.CreateDragIcon(wCursor, 2, 56, False)
        Else 'その他要らないはず。
            Dim wCursor As Bitmap = Screens.Ships.RenderCrewCard(Me.DragCrewId)
            wIcon = ControlCapture.CreateDragIcon(wCursor, 2, 56, False)
        End If
        wCursor2 = New Cursor(wIcon.Handle)
        Cursor.Current = wCursor2
        ControlCapture.DestroyIcon(wIcon.Handle)
    End Sub
    ''' <summary>
    ''' Only an occupied slot starts a drag. The 移動: payload carries the crew id, not the slot
    ''' index, so CrewSlot_DragDrop finds the source slot by searching for that id.
    ''' </summary>
    Private Sub CrewSlot_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        If e.Button = MouseButtons.Left Then
            If Me.SlotCrewIds(cID) > 0 Then
                Me.DragCrewId = Me.SlotCrewIds(cID)
                Dim wEf As DragDropEffects = Me.CrewSlots(cID).DoDragDrop("移動:" & Me.DragCrewId.ToString, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
                Dim wIcon As Icon
                Dim wCursor As Bitmap = Screens.Ships.RenderCrewCard(Me.DragCrewId)
                wIcon = ControlCapture.CreateDragIcon(wCursor, 2, 56, False)
                Dim wCursor2 As Cursor = New Cursor(wIcon.Handle)
                Cursor.Current = wCursor2
                ControlCapture.DestroyIcon(wIcon.Handle)
            End If
        End If
    End Sub
    ''' <summary>
    ''' A right click empties this one slot and rebuilds the list and slots without redrawing the
    ''' status strip.
    ''' </summary>
    Private Sub CrewSlot_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        If e.Button = MouseButtons.Right Then
            Me.SlotCrewIds(cID) = 0
            Me.RefreshCrewList()
            Me.RedrawCrewSlots()
        End If
    End Sub
    ''' <summary>
    ''' Shows the detail card for whatever id the hovered slot holds.
    ''' </summary>
    Private Sub CrewSlot_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        Screens.DrawShipCard(Me.Disp, Me.DetailPanel, Me.SlotCrewIds(cID))
    End Sub
    Private Sub CrewSlot_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cID As Integer = CType((CType(sender, PictureBox).Tag), Integer)
        Me.DetailPanel.Visible = False
    End Sub
    ''' <summary>
    ''' Starts a 航海士: drag from the row's picture box, with the row's ID column as payload.
    ''' DragCrewId is set first so the feedback handlers can render the card.
    ''' </summary>
    Private Sub CrewList_RowTargeted(ByVal inf2 As Integer, ByVal inf3 As PictureBox) Handles cList.RowTargeted
        Me.DragCrewId = CType(Me.cList.GetCellValueByHeader(inf2, "ID"), Integer)
        Dim wEf As DragDropEffects = inf3.DoDragDrop("航海士:" & Me.DragCrewId.ToString, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
        Dim wDATA As MixedRecord = Screens.ShipItems.GetCrewInfo(Me.DragCrewId)
        Dim wIcon As Icon
        Dim wCursor As Bitmap = Screens.Ships.RenderCrewCard(Me.DragCrewId)
        wIcon = ControlCapture.CreateDragIcon(wCursor, 2, 56, False)
        Dim wCursor2 As Cursor = New Cursor(wIcon.Handle)
        Cursor.Current = wCursor2
        ControlCapture.DestroyIcon(wIcon.Handle)
    End Sub
    ''' <summary>
    ''' Cursor feedback for drags that start in the crew list, using the same icon variants as the
    ''' slot drags.
    ''' </summary>
    Private Sub CrewList_FeedbackRequested(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles cList.FeedbackRequested
        e.UseDefaultCursors = False
        Dim wCursor2 As Cursor
        'アイコン
        Dim wIcon As Icon
        If e.Effect = DragDropEffects.Copy Then
            Dim wCursor As Bitmap = Screens.Ships.RenderCrewCard(Me.DragCrewId)
            wIcon = ControlCapture.CreateDragIcon(wCursor, 0, 56, False)
        ElseIf e.Effect = DragDropEffects.Move Then
            Dim wCursor As Bitmap = Screens.Ships.RenderCrewCard(Me.DragCrewId)
            wIcon = ControlCapture.CreateDragIcon(wCursor, 1, 56, False)
        ElseIf e.Effect = DragDropEffects.None Then
            Dim wCursor As Bitmap = Screens.Ships.RenderCrewCard(Me.DragCrewId)
            wIcon = ControlCapture.CreateDragIcon(wCursor, 2, 56, False)
        Else 'その他要らないはず。
            Dim wCursor As Bitmap = Screens.Ships.RenderCrewCard(Me.DragCrewId)
            wIcon = ControlCapture.CreateDragIcon(wCursor, 2, 56, False)
        End If
        wCursor2 = New Cursor(wIcon.Handle)
        Cursor.Current = wCursor2
        ControlCapture.DestroyIcon(wIcon.Handle) 'メモリーリーク対策。
    End Sub
    ''' <summary>
    ''' Runs when the equipment menu closes: it reloads the officer list, then re-enables Disp,
    ''' which OfficerList_RowSelected disabled.
    ''' </summary>
    Private Sub OfficerEquipment_ExitRequested() Handles cOfficerEquipment.ExitRequested
        Me.RefreshOfficerList()
        Dim shit As PictureBox = Me.Disp
        shit.BringToFront()
        shit.Enabled = True
        shit = Nothing
    End Sub
    ''' <summary>
    ''' Forwards the menu's dialog notifications so the host sees the same
    ''' ConfirmStarted/ConfirmFinished pair as for ShowConfirm.
    ''' </summary>
    Private Sub OfficerEquipment_DialogOpening() Handles cOfficerEquipment.DialogOpening
        RaiseEvent ConfirmStarted()
    End Sub
    Private Sub OfficerEquipment_DialogClosing() Handles cOfficerEquipment.DialogClosing
        RaiseEvent ConfirmFinished()
    End Sub
    Private Sub OfficerList_SelectionCleared() Handles cOfficerList.SelectionCleared
        Me.DetailPanel.Visible = False
    End Sub
    ''' <summary>
    ''' Hovering an officer row shows the card for the id in that row's ID column.
    ''' </summary>
    Private Sub OfficerList_CellHovered(ByVal inf2 As Integer, ByVal inf3 As Integer) Handles cOfficerList.CellHovered
        Dim WID As Integer = CType(Me.cOfficerList.GetCellValueByHeader(inf2, "ID"), Integer)
        Screens.DrawShipCard(Me.Disp, Me.DetailPanel, WID)
    End Sub
    ''' <summary>
    ''' Disp is disabled before the menu opens, so clicks on this screen are ignored until
    ''' OfficerEquipment_ExitRequested enables it.
    ''' </summary>
    Private Sub OfficerList_RowSelected(ByVal inf2 As Integer, ByVal inf3 As Integer) Handles cOfficerList.RowSelected
        Dim WID As Integer = CType(Me.cOfficerList.GetCellValueByHeader(inf2, "ID"), Integer)
        Me.Disp.Enabled = False
        Me.cOfficerEquipment.ShowCrew(WID)
    End Sub
    Private Sub CrewList_SelectionCleared() Handles cList.SelectionCleared
        Me.DetailPanel.Visible = False
    End Sub
    Private Sub CrewList_CellHovered(ByVal inf2 As Integer, ByVal inf3 As Integer) Handles cList.CellHovered
        Dim WID As Integer = CType(Me.cList.GetCellValueByHeader(inf2, "ID"), Integer)
        Screens.DrawShipCard(Me.Disp, Me.DetailPanel, WID)
    End Sub
    ''' <summary>
    ''' Parameterless signatures used by the three public events.
    ''' </summary>
    Public Delegate Sub ExitHandler()
    Public Delegate Sub ConfirmStartHandler()
    Public Delegate Sub ConfirmFinishHandler()
End Class
