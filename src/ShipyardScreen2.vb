''' <summary>
''' Shows a shipyard screen where the player fits equipment into up to ten slots of one ship, drawn
''' over a full-size background image. LoadShip must be called first. It stores the ship number and
''' slot count, fills the slots from stored equipment, loads the owned-equipment grid, redraws
''' everything and enables the panel, which the button handler requires. Equipment moves by drag and
''' drop as strings: grid rows send "船装備:" plus an item ID, slots send "移動:" plus a slot index, and
''' DOV and DD decide and apply the result while adjusting the grid's owned counts. Right-clicking a
''' slot removes its item, and fship recomputes the displayed stats after every change. The confirm
''' button writes the slot values back before raising ReturnRequested.
''' </summary>
Public Class ShipyardScreen2


	''' <summary>
	''' Root panel holding every other control. Its Image is the background that child controls crop
	''' to look transparent, and its Enabled flag gates the button handler.
	''' </summary>
	Private Dim WithEvents pDisp As PictureBox

	''' <summary>
	''' Grid of owned equipment. Rows are matched by their "ID" header value, and column 2 is
	''' written as the owned count.
	''' </summary>
	Private Dim WithEvents cList As GraphicalGridControl

	''ガジェット
	''決定、港に戻るボタン
	Private Dim btn(1) As MenuButton

	''案内表示
	Private Dim iItemD As PictureBox

	''カーソル付近に表示するアイテムの説明枠
	Private Dim iIconFrame As PictureBox

	''' <summary>
	''' Ten slot images laid out in two rows of five. Each Tag holds its index, which every mouse
	''' and drag handler uses to pick the matching entry in iLatestItemSlot.
	''' </summary>
	Private Dim lItemMini(9) As PictureBox
	''' <summary>
	''' Stats panel, redrawn in full by fship.
	''' </summary>
	Private Dim iLatestItem As PictureBox

	''説明
	Private WithEvents cMSG As ControlCapture.DialogOverlay

	Private Dim act As Boolean = False

	''' <summary>
	''' Set by DrawGuide only when the equipment grid is visible. The confirm button saves nothing
	''' while it is False.
	''' </summary>
	Private Dim close As Boolean = False
	''最後に表示した説明
	Private Dim strMSG As String = ""
	''表示船の差分
	Private Dim ship_width As Integer

	''ドラッグ中のアイテムの画像名
	Private iLatestName As String = ""
	''最初に表示中の船アイテムスロットのデータ番号
	Private sendNo As Integer

	''最初に表示中の船アイテム
	Private sendItem As CaptainRecord
	''最初に表示中の船アイテムスロット
	Private iLatestItemSlot(9) As Cell


	''' <summary>
	''' Raised when leaving the screen, either from the return button or after a confirmed save.
	''' pDisp is disabled first, so further clicks are ignored.
	''' </summary>
	Public Event ReturnRequested As ReturnHandler

	Public Event ConfirmRequested As ConfirmHandler

	Public Event CancelRequested As CancelHandler

	''' <summary>
	''' Builds all controls once. They stay hidden or empty until LoadShip supplies a ship.
	''' </summary>
	Public Sub New(ByRef fExplain As Form)

		Dim tImg As Bitmap
		pDisp = New PictureBox


		' The background is the shipyard image cropped to the form size. The same source image is
		' cropped again wherever a child control repaints its own background, so coordinates on
		' pDisp and on the source image coincide.
		tImg = New Bitmap(fExplain.Width, fExplain.Height)
		tImg.SetResolution(96.012, 96.012)

		Using gr As Graphics = Graphics.FromImage(tImg)

			gr.DrawImage(
			Screens.Images.GetImage("造船所"),
			0,
			0,
			New Rectangle(0, 0, tImg.Width, tImg.Height),
			GraphicsUnit.Pixel
			)
		End Using

		With pDisp
			.Location = New Point(0, 0)
			.Size = New Size(fExplain.Width, fExplain.Height)
			.Image = tImg
			' Starts disabled so btnsend ignores clicks until LoadShip enables the panel.
			.Enabled = False
			.Visible = True
		End With
		fExplain.Controls.Add(pDisp)


		Dim i As Integer

		''両端ボタン
		Dim iSelectmode() As Integer = {1, 7}
		Dim iSavemode() As Integer = {4, 0}
		' These captions are also the action keys compared in btnsend and each button's Tag, so
		' changing one requires changing the Select Case there.
		Dim iBtnStr() As String = {"港に戻る", "確定"}

		' Return button at the bottom left; the confirm button mirrors it at the bottom right.
		btn(0) = New MenuButton(New Point(10, 600), New Size(100, 25), 3, 0)
		With btn(0)
			.SetImages(pDisp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, iSelectmode(0), iSavemode(0), iBtnStr(0))
			.Visible = True
			.Enabled = True
			.AllowDrop = True
			.Tag = iBtnStr(0)
			AddHandler btn(0).eClick, AddressOf btnsend
		End With
		pDisp.Controls.Add(btn(0))

		btn(1) = New MenuButton(New Point(1010, 600), New Size(100, 25), 3, 0)
		With btn(1)
			.SetImages(pDisp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, iSelectmode(1), iSavemode(1), iBtnStr(1))
			.Visible = True
			.Enabled = True
			.AllowDrop = True
			.Tag = iBtnStr(1)
			AddHandler btn(1).eClick, AddressOf btnsend
		End With
		pDisp.Controls.Add(btn(1))

		''情報欄（大）
		cList = New GraphicalGridControl(New Point(520, 110), pDisp.Image, False)
		' Starts hidden. DrawGuide treats a hidden grid as having no equipment, which also leaves
		' saving blocked.
		With cList
			.CheckEnabled = False
			.MultiSelect = True
			.RowHeight = 21
			.VisibleRows = 21
			.SetScrollBarImage(Screens.Images.GetImage("スクロール"))
			.Visible = False
		End With
		pDisp.Controls.Add(cList)


		''案内表示
		iItemD = New PictureBox
		With iItemD
			.Location = New Point(500, 600)
			.Size = New Size(500, 25)
			.Image = New Bitmap(.Size.Width, .Size.Height)
			.Visible = True
			.AllowDrop = True
		End With
		pDisp.Controls.Add(iItemD)

		iIconFrame = New PictureBox
		With iIconFrame
			.Location = New Point(160, 280)
			.Size = New Size(160, 40)
			.Image = New Bitmap(.Size.Width, .Size.Height)
			.Visible = False
		End With
		pDisp.Controls.Add(iIconFrame)

		Dim iIckn(lItemMini.Count - 1) As Bitmap
		For i = 0 To lItemMini.Count - 1
			lItemMini(i) = New PictureBox
			iIckn(i) = New Bitmap(56, 56)
			iIckn(i).SetResolution(96.012, 96.012)

			With lItemMini(i)
				' Slot position comes from its index: column i Mod 5 and row i \ 5, each 70 pixels
				' apart. For example, slot 7 sits at (160 + 2*70, 140 + 70) = (300, 210).
				.Location = New Point(160 + ((i Mod 5) * 70), 140 + ((i \ 5) * 70))
				.Size = New Size(56, 56)
				.Image = iIckn(i)
				.Visible = False
				.Enabled = True
				.AllowDrop = True
				' The index is kept in Tag so the shared handlers below know which slot fired.
				.Tag = i
				AddHandler .MouseUp, AddressOf MU
				AddHandler .MouseEnter, AddressOf [ME]
				AddHandler .MouseLeave, AddressOf ML
				AddHandler .DragDrop, AddressOf DD
				AddHandler .DragOver, AddressOf DOV
				AddHandler .MouseDown, AddressOf MD
				AddHandler .GiveFeedback, AddressOf GiveFeedb

			End With
			pDisp.Controls.Add(lItemMini(i))
		Next

		' Stats panel bitmap of 120 by 160, matching the crop sizes fship uses.
		Dim wkImg As Bitmap = New Bitmap(120, 160)
		iLatestItem = New PictureBox
		With iLatestItem
			.Location = New Point(20, 110)
			.Size = New Size(120, 160)
			.Image = wkImg
			.Visible = False
			.Enabled = True
			.AllowDrop = True
		End With
		pDisp.Controls.Add(iLatestItem)


		Dim j As Integer
		' Every slot starts at value 0. All handlers read this as empty, since they act only on
		' values above 0.
		For j = 0 To 9
			iLatestItemSlot(j) = New Cell("王国見聞録2", 0, "")
		Next


	End Sub

	''ボタンクリック
	Private Sub btnsend(ByVal iState As String)
		' Both guards drop clicks before LoadShip has enabled the panel and after a return has
		' disabled it.
		If pDisp.Visible = False Then Exit Sub
		If pDisp.Enabled = False Then Exit Sub

		Dim i As Integer

		''港へ
		Select Case iState
			Case "港に戻る"
				pDisp.Enabled = False
				RaiseEvent ReturnRequested()
			Case "確定"
				''保存

				If close Then

					''船を再保存
					For i = 0 To ship_width - 1
						' Slot index i is saved as equipment position i + 1, matching the 1-based
						' positions LoadShip reads back.
						Call Screens.TradeGoods.SetEquipmentId(sendNo, i + 1, CInt(iLatestItemSlot(i).GetValue()))
					Next

					pDisp.Enabled = False
					RaiseEvent ReturnRequested()

				End If
		End Select
	End Sub

	''説明を閉じた
	Private Sub cMSG_Closed() Handles cMSG.Closed
		act = False
	End Sub

	Private Sub DD(ByVal sender As Object, ByVal e As DragEventArgs)

		' Target slot index, taken from the sender's Tag.
		Dim s As Integer = CType(CType(sender, PictureBox).Tag, Integer)

		If e.Data.GetDataPresent(GetType(String)) Then
			Dim str As String = CType(e.Data.GetData(GetType(String)), String)
			If str.StartsWith("移動:") Then

				''アイテムをスライドさせる
				Dim va() As String = str.Split(":")

				' Slot-to-slot drop swaps the two slot values, with no change to grid counts. For
				' example, dragging slot 3 onto slot 1 puts slot 3's item in slot 1 and slot 1's
				' old item in slot 3.
				If IsNumeric(va(1)) Then
					Dim work As Integer
					work = CInt(iLatestItemSlot(s).GetValue())
					iLatestItemSlot(s).SetValue(iLatestItemSlot(CType(va(1), Integer)).GetValue())
					iLatestItemSlot(CType(va(1), Integer)).SetValue(work)
				End If

			ElseIf str.StartsWith("船装備:") Then
				''船に装備されているアイテムを移動する場合
				Dim va() As String = str.Split(":")

				' Only a numeric ID after the colon is applied; other text skips straight to the
				' redraw.
				If IsNumeric(va(1)) Then
					Dim FromItemN As Integer
					Dim FromNo As Integer
					Dim i As Integer, v As Integer, lin As Integer
					Dim tar As Integer

					' Item previously in the target slot, whose owned count goes back up.
					FromItemN = CInt(iLatestItemSlot(s).GetValue())
					tar = CType(va(1), Integer)

					iLatestItemSlot(s).SetValue(tar)

					' Every row whose ID matches is updated, with no early exit. The replaced
					' item's count rises by one and the dropped item's falls by one. If an item is
					' dropped onto a slot already holding it, the +1 is read back before the -1,
					' so the count ends unchanged.
					For i = 0 To cList.LastRow
						v = CInt(cList.GetCellValueByHeader(i, "ID"))

						If FromItemN = v Then
							''対象を確認
							FromNo = CInt(cList.GetCellValueByHeader(i, "所持数"))
							cList.SetCellValue(i, 2, CStr(FromNo + 1))
						End If

						If tar = v Then
							''対象を確認
							lin = CInt(cList.GetCellValueByHeader(i, "所持数"))
							''選択元の数値を減らす
							cList.SetCellValue(i, 2, CStr(lin - 1))
						End If
					Next
				End If

			End If

			''表示を再構成
			Call DrawUsedItems()
			' Slot images are redrawn before stats, and both run after either drop kind.
			Call fship()
		End If
	End Sub


	Private Sub DOV(ByVal sender As Object, ByVal e As DragEventArgs)
		' Sets the drop effect while dragging over a slot; a None effect keeps DD from running.
		Dim s As Integer = CType(CType(sender, PictureBox).Tag, Integer)

		If e.Data.GetDataPresent(GetType(String)) Then
			Dim str As String = CType(e.Data.GetData(GetType(String)), String)
			If str.StartsWith("移動:") Then
				Dim va() As String = str.Split(":")

				' Slot-to-slot moves are accepted for any numeric index, with no Cost check.
				If IsNumeric(va(1)) Then
					e.Effect = DragDropEffects.Move
				Else
					e.Effect = DragDropEffects.None
				End If
			ElseIf str.StartsWith("船装備:") Then
				Dim va() As String = str.Split(":")

				If IsNumeric(va(1)) Then
					Dim b As Boolean = True
					Dim lin As Integer = CType(va(1), Integer)

					Dim sp As ItemRecord = Screens.ShipItems.GetShipItem(lin)

					' Items with Cost 1 are limited to one per ship. The drop is refused if
					' another slot within ship_width already holds a Cost 1 item. It is allowed
					' when that item sits in the target slot itself, since the drop replaces it.
					If sp.Cost = 1 Then

						Dim ii As Integer

						''船の中にスターターがあった場合ペケ
						For ii = 0 To (ship_width - 1)
							If iLatestItemSlot(ii).GetValue() > 0 Then
								Dim tar As ItemRecord = Screens.ShipItems.GetShipItem(CInt(iLatestItemSlot(ii).GetValue()))

								If tar.Cost = 1 Then

									''それが自分じゃなければ、ペケ
									If ii <> s Then
										b = False
										Exit For
									End If

								End If

							End If

						Next

					End If
					If b Then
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


	Private Sub GiveFeedb(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs)
		' Replaces the system drag cursor for slot drags with the item image on the slot frame.
		' The image name comes from iLatestName, which MD set before starting the drag.
		Dim s As Integer = CType(CType(sender, PictureBox).Tag, Integer)

		e.UseDefaultCursors = False

		Dim bm As Bitmap
		bm = New Bitmap(56, 56)

		Using gr As Graphics = Graphics.FromImage(bm)

			gr.DrawImage(Screens.Images.GetImage("枠船アイテム"),
			0,
			0,
			New Rectangle(0, 0, 56, 56),
			GraphicsUnit.Pixel
			)

			gr.DrawImage(
			Screens.Images.GetImage(iLatestName),
			3,
			3,
			New Rectangle(0, 0, 50, 50),
			GraphicsUnit.Pixel
			)

		End Using

		Dim icon As Drawing.Icon

		' The second argument to ControlCapture.agb follows the current effect: 0 for Copy, 1 for
		' Move, and 2 for anything else.
		If e.Effect = DragDropEffects.Copy Then
			''コピー
			icon = ControlCapture.agb(bm, 0, 56, False)
		ElseIf e.Effect = DragDropEffects.Move Then
			''移動
			icon = ControlCapture.agb(bm, 1, 56, False)
		ElseIf e.Effect = DragDropEffects.None Then
			''どちらでもない
			icon = ControlCapture.agb(bm, 2, 56, False)
		Else
			''どちらでもない
			icon = ControlCapture.agb(bm, 2, 56, False)
		End If

		''使用できるカーソルを作る
		Dim mCursor As Cursor
		mCursor = New Cursor(icon.Handle)

		''元のカーソルを使わないようにする
		Cursor.Current = mCursor
		ControlCapture.DestroyIcon(icon.Handle)

	End Sub

	Private Sub MD(ByVal sender As Object, ByVal e As MouseEventArgs)
		' A left press on a filled slot starts a drag carrying "移動:" and the slot index.
		' DoDragDrop blocks until the drop ends, so the cursor code after it runs only once the
		' drag is over.
		Dim s As Integer = CType(CType(sender, PictureBox).Tag, Integer)

		If e.Button = MouseButtons.Left Then
			If iLatestItemSlot(s).GetValue() > 0 Then

				''装備中のアイテムの情報を登録
				iLatestName = Screens.TradeGoods.GetEquipmentImageName(CInt(iLatestItemSlot(s).GetValue()))

				''ドラッグ開始
				Dim DE As System.Windows.Forms.DragDropEffects
				DE = lItemMini(s).DoDragDrop("移動:" & CType(s, String), DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)

				Dim bm As Bitmap
				bm = New Bitmap(56, 56)

				Using gr As Graphics = Graphics.FromImage(bm)

					gr.DrawImage(Screens.Images.GetImage("枠船アイテム"),
					0,
					0,
					New Rectangle(0, 0, 56, 56),
					GraphicsUnit.Pixel
					)

					gr.DrawImage(
					Screens.Images.GetImage(iLatestName),
					3,
					3,
					New Rectangle(0, 0, 50, 50),
					GraphicsUnit.Pixel
					)

				End Using

				Dim icon As Drawing.Icon
				icon = ControlCapture.agb(bm, 2, 56, False)
				''使用できるカーソルを作る
				Dim mCursor As Cursor
				mCursor = New Cursor(icon.Handle)

				''元のカーソルを使わないようにする
				Cursor.Current = mCursor
				ControlCapture.DestroyIcon(icon.Handle)
			End If
		End If
	End Sub

	''右クリックすると外せる
	Private Sub MU(ByVal sender As Object, ByVal e As MouseEventArgs)
		' A right-click empties a filled slot and adds one to the owned count of the grid row with
		' that ID, then redraws the slots and stats.
		Dim s As Integer = CType(CType(sender, PictureBox).Tag, Integer)


		If e.Button = MouseButtons.Right Then
			If iLatestItemSlot(s).GetValue() > 0 Then

				Dim ba As Integer = CInt(iLatestItemSlot(s).GetValue())
				iLatestItemSlot(s).SetValue(0)

				Dim bb As Integer
				Dim ii As Integer
				For ii = 0 To cList.LastRow
					bb = CInt(cList.GetCellValueByHeader(ii, "ID"))

					If bb = ba Then
						''対象を確認
						Dim bc As Integer
						bc = CInt(cList.GetCellValueByHeader(ii, "所持数"))
						cList.SetCellValue(ii, 2, CStr(bc + 1))
						' Only the first matching row is incremented, unlike the drop path in DD,
						' which updates every match.
						Exit For
					End If

				Next

				Call DrawUsedItems()
				Call fship()
			End If
		End If
	End Sub


	Private Sub [ME](ByVal sender As Object, ByVal e As EventArgs)
		' Hovering over a filled slot shows the description frame, with the item's name on one
		' line and its effect text below.
		Dim s As Integer = CType(CType(sender, PictureBox).Tag, Integer)

		If iLatestItemSlot(s).GetValue() > 0 Then
			Using gr As Graphics = Graphics.FromImage(iIconFrame.Image)

				' Crops the background at the frame's own position, so the semi-transparent box
				' appears drawn over the screen.
				gr.DrawImage(
				Screens.Images.GetImage("造船所"),
				0,
				0,
				New Rectangle(iIconFrame.Left, iIconFrame.Top, iIconFrame.Width, iIconFrame.Height),
				GraphicsUnit.Pixel
				)
				Helpers.FillTransparentRectangle(gr, New Point(0, 0), iIconFrame.Size, Color.Black, 50)
				Helpers.DrawRectangleBorder(gr, New Rectangle(0, 0, iIconFrame.Width, iIconFrame.Height), 1, Color.Gold)

				Dim s1 As String
				s1 = Screens.TradeGoods.GetEquipmentName(CInt(iLatestItemSlot(s).GetValue())) & vbCrLf & Screens.TradeGoods.GetEquipmentEffectText(CInt(iLatestItemSlot(s).GetValue()), False)

				Dim ft As New Font("MS UI Gothic", 12)
				Helpers.DrawAlignedText(gr, s1, ft, New RectangleF(0, 0, iIconFrame.Width, iIconFrame.Height), Color.White, StringAlignment.Center, StringAlignment.Center, False)

				ft.Dispose()

			End Using
			With iIconFrame
				.Refresh()
				.Visible = True
			End With
		End If
	End Sub

	Private Sub ML(ByVal sender As Object, ByVal e As EventArgs)
		' Leaving any slot hides the frame, whether or not ME showed it.
		Dim s As Integer = CType(CType(sender, PictureBox).Tag, Integer)
		''情報欄のアイテムセット枠のマウスをはずす
		iIconFrame.Visible = False
	End Sub


	''一覧からドラッグ開始
	Private Sub cList_RowTargeted(ByVal iRow As Integer, ByVal pic As PictureBox) Handles cList.RowTargeted
		' Starts a drag from the grid only when the row's owned count is above 0. The drag data is
		' "船装備:" plus the row's item ID, which DOV and DD read after the colon.
		Dim cnt As Integer
		Dim itm As Integer = CInt(cList.GetCellValueByHeader(iRow, "ID"))
		cnt = CInt(cList.GetCellValueByHeader(iRow, "所持数"))

		If cnt > 0 Then
			' Stored so cList_FeedbackRequested can draw the dragged item throughout the drag.
			iLatestName = Screens.TradeGoods.GetEquipmentImageName(itm)

			Dim bm As Bitmap = New Bitmap(56, 56)
			Dim mCursor As Cursor
			Dim DE As System.Windows.Forms.DragDropEffects
			Dim icon As Drawing.Icon

			Using gr As Graphics = Graphics.FromImage(bm)

				gr.DrawImage(Screens.Images.GetImage("枠船アイテム"),
				0,
				0,
				New Rectangle(0, 0, 56, 56),
				GraphicsUnit.Pixel
				)

				gr.DrawImage(
				Screens.Images.GetImage(iLatestName),
				3,
				3,
				New Rectangle(0, 0, 50, 50),
				GraphicsUnit.Pixel
				)

			End Using

			''ドラッグ開始
			DE = pic.DoDragDrop("船装備:" & CStr(itm), DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)

			' Runs after DoDragDrop has returned, so this cursor applies once the drag has
			' finished.
			icon = ControlCapture.agb(bm, 2, 56, False)
			''使用できるカーソルを作る
			mCursor = New Cursor(icon.Handle)

			''元のカーソルを使わないようにする
			Cursor.Current = mCursor
			ControlCapture.DestroyIcon(icon.Handle)
		End If
	End Sub

	''' <summary>
	''' Builds the cursor the same way as GiveFeedb, for drags that began in the grid.
	''' </summary>
	Private Sub cList_FeedbackRequested(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs) Handles cList.FeedbackRequested
		e.UseDefaultCursors = False

		Dim bm As Bitmap = New Bitmap(56, 56)
		Dim mCursor As Cursor
		Dim icon As Drawing.Icon

		Using gr As Graphics = Graphics.FromImage(bm)

			gr.DrawImage(Screens.Images.GetImage("枠船アイテム"),
			0,
			0,
			New Rectangle(0, 0, 56, 56),
			GraphicsUnit.Pixel
			)

			gr.DrawImage(
			Screens.Images.GetImage(iLatestName),
			3,
			3,
			New Rectangle(0, 0, 50, 50),
			GraphicsUnit.Pixel
			)

		End Using

		If e.Effect = DragDropEffects.Copy Then
			''コピー
			icon = ControlCapture.agb(bm, 0, 56, False)
		ElseIf e.Effect = DragDropEffects.Move Then
			''移動
			icon = ControlCapture.agb(bm, 1, 56, False)
		ElseIf e.Effect = DragDropEffects.None Then
			''どちらでもない
			icon = ControlCapture.agb(bm, 2, 56, False)
		Else
			''どちらでもない
			icon = ControlCapture.agb(bm, 2, 56, False)
		End If

		mCursor = New Cursor(icon.Handle)
		Cursor.Current = mCursor
		ControlCapture.DestroyIcon(icon.Handle)
	End Sub

	Private Sub cList_RowSelected(ByVal iRow As Integer, ByVal iCol As Integer) Handles cList.RowSelected
	End Sub

	Private Sub cList_SelectionCleared() Handles cList.SelectionCleared
	End Sub

	Private Sub cList_CellHovered(ByVal iRow As Integer, ByVal iCol As Integer) Handles cList.CellHovered
		Dim v As Integer = CInt(cList.GetCellValueByHeader(iRow, "ID"))
	End Sub


	''使われているアイテムを表示
	Private Sub DrawUsedItems()
		' Repaints only the first ship_width slots. Each gets the empty frame and, when its value
		' is above 0, the item image inset 3 pixels at 50 by 50.
		Dim i As Integer
		For i = 0 To (ship_width - 1)
			Using gr As Graphics = Graphics.FromImage(lItemMini(i).Image)

				gr.DrawImage(Screens.Images.GetImage("枠船アイテム"),
				0,
				0,
				New Rectangle(0, 0, 56, 56),
				GraphicsUnit.Pixel
				)

				If iLatestItemSlot(i).GetValue() > 0 Then
					gr.DrawImage(
					Screens.Images.GetImage(Screens.TradeGoods.GetEquipmentImageName(CInt(iLatestItemSlot(i).GetValue()))),
					3,
					3,
					New Rectangle(0, 0, 50, 50),
					GraphicsUnit.Pixel
					)
				End If
			End Using
			lItemMini(i).Refresh()
		Next
	End Sub


	''案内文を表示
	Private Sub DrawGuide()
		Dim ft As New Font("MS UI Gothic", 12)
		' close and strMSG are reset on every call; close becomes True only in the branch where
		' the grid is visible.
		close = False
		strMSG = ""

		Using gr As Graphics = Graphics.FromImage(iItemD.Image)

			gr.DrawImage(
			Screens.Images.GetImage("造船所"),
			0,
			0,
			New Rectangle(iItemD.Left, iItemD.Top, iItemD.Width, iItemD.Height),
			GraphicsUnit.Pixel
			)
			Helpers.FillTransparentRectangle(gr, New Point(0, 0), New Size(iItemD.Width, iItemD.Height), Color.Black, 30)
			Helpers.DrawBorder(gr, iItemD.Width, iItemD.Height, 1, Color.Gold)

			If Not cList.Visible Then
				Helpers.DrawAlignedText(gr, "船装備がありません", ft, New RectangleF(2, 2, 240, iItemD.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
			Else
				Helpers.DrawAlignedText(gr, "船首像は一つ、大砲は船のサイズと同じでないと装備できません", ft, New RectangleF(2, 2, 500, iItemD.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
				close = True
			End If

		End Using

		iItemD.Refresh()
		ft.Dispose()
	End Sub


	''' <summary>
	''' sh is the ship number used for every equipment lookup and save, and sSize is the number of
	''' usable slots.
	''' </summary>
	Public Sub LoadShip(ByVal sh As Integer, ByVal sSize As Integer)
		Dim Tnam As System.Collections.ArrayList
		Dim i As Integer

		Screens.DrawHeader(pDisp, "造船所")

		sendNo = sh
		ship_width = sSize

		sendItem = Screens.TradeGoods.BuildShipInfoRow(sendNo, False)

		''装備スロットを準備
		For i = 0 To lItemMini.Count - 1
			' Slots below sSize are shown and loaded from equipment positions 1 to sSize. The rest
			' are hidden and keep their old values, which later loops ignore because they stop at
			' ship_width - 1.
			If i <= ship_width - 1 Then
				lItemMini(i).Visible = True
				iLatestItemSlot(i).SetValue(Screens.TradeGoods.GetEquipmentId(sendNo, i + 1))
			Else
				lItemMini(i).Visible = False
			End If
		Next

		''船装備の一覧
		Tnam = Screens.TradeGoods.GetItemsForShip(sendNo)
		' The grid is loaded only when the ship has equipment to list, after sorting the rows on
		' column 3.
		If Tnam.Count > 0 Then
			Helpers.SortListWithDuplicates(Tnam, 3, False)
			cList.LoadGrid(Screens.Tables.GetTable("船アイテム装備"), Tnam, True)
		End If

		' Order matters here. Drawing needs the slot values and ship_width set above, and
		' DrawGuide reads the grid's visibility after LoadGrid to decide close.
		Call DrawUsedItems()
		Call fship()
		Call DrawGuide()

		With pDisp
			' Enabled last, so button clicks are accepted only once the screen is fully built.
			.BringToFront()
			.Enabled = True
		End With

	End Sub

	''船の性能を表示
	Private Sub fship()
		' Recomputes and draws the stats panel from the ship's row plus the equipment in the
		' active slots. Fields 0 to 15 are read from sendItem into a fresh record, and only that
		' record is written here.
		Dim ft14 As New Font("MS UI Gothic", 14)
		Dim ft As New Font("MS UI Gothic", 12)
		Dim rec As New CaptainRecord(15)
		Dim bonus6, bonus5, bonus7, bonus8 As Integer
		Dim shipDef As ShipDefinition
		Dim bonus3, i, ii As Integer
		Dim dbItem As ItemRecord
		Dim armor As Integer
		Dim txt As String

		With rec
			For i = 0 To 15
				.SetText(i, sendItem.GetText(i))
			Next
		End With

		bonus3 = 0
		bonus8 = 0
		bonus7 = 0
		bonus5 = 0
		bonus6 = 0

		''船の装備を確認
		For ii = 0 To ship_width - 1
			If iLatestItemSlot(ii).GetValue() > 0 Then
				dbItem = Screens.ShipItems.GetShipItem(CInt(iLatestItemSlot(ii).GetValue()))
				' An item's Cost selects which stat its Power adds to: 2 to 4 add to field 6, 5 to
				' field 8, 6 to field 5, 7 to field 3 and 8 to field 7, while Cost 1 adds nothing.
				' For example, two Cost 3 items with Power 2 and 3 give bonus6 = 5.
				Select Case dbItem.Cost
					Case 1
					Case 2, 3, 4
						bonus6 += dbItem.Power
					Case 5
						bonus8 += dbItem.Power
					Case 6
						bonus5 += dbItem.Power
					Case 7
						bonus3 += dbItem.Power
					Case 8
						bonus7 += dbItem.Power
				End Select
			End If
		Next

		' Field 15 holds the ship definition number. If converting or looking it up throws,
		' definition 1 is used instead.
		Try
			shipDef = Screens.ShipItems.GetShipDefinition(CInt(rec.GetText(15)))
		Catch ex As Exception
			shipDef = Screens.ShipItems.GetShipDefinition(1)
		End Try

		With iLatestItem
			Using gr As Graphics = Graphics.FromImage(iLatestItem.Image)

				gr.DrawImage(
				Screens.Images.GetImage("造船所"),
				0,
				0,
				New Rectangle(.Left, .Top, 120, 160),
				GraphicsUnit.Pixel
				)

				gr.DrawImage(
				Screens.Images.GetImage("船情報2"),
				0,
				0,
				New Rectangle(0, 0, 120, 160),
				GraphicsUnit.Pixel
				)

				txt = rec.GetText(0)
				Helpers.DrawAlignedText(gr, txt, ft, New RectangleF(2, 3, 116, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
				rec.SetText(0, txt)

				gr.DrawImage(
				Screens.Images.GetImage(rec.GetText(1)),
				7,
				27,
				New Rectangle(0, 0, 50, 50),
				GraphicsUnit.Pixel
				)

				txt = rec.GetText(2)
				Helpers.DrawAlignedText(gr, txt, ft, New RectangleF(82, 25, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
				rec.SetText(2, txt)

				armor = CInt(rec.GetText(3)) + bonus3
				' Armor with its bonus is capped at one and a half times the definition's Armor,
				' using integer division. Armor 21 gives a cap of 21 + 10 = 31, so a base of 25
				' plus a bonus of 10 shows 31.
				If shipDef.Armor + shipDef.Armor \ 2 < armor Then
					armor = shipDef.Armor + shipDef.Armor \ 2
				End If

				' A stat with a positive bonus is drawn in aqua as base plus bonus; for example,
				' field 6 "12" with bonus6 5 shows 17. Other stats show the stored text in white.
				If bonus3 > 0 Then
					Helpers.DrawAlignedText(gr, armor, ft, New RectangleF(82, 47, 32, 22), Color.Aqua, StringAlignment.Near, StringAlignment.Center, False)
				Else
					txt = rec.GetText(3)
					Helpers.DrawAlignedText(gr, txt, ft, New RectangleF(82, 47, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
					rec.SetText(3, txt)
				End If

				txt = rec.GetText(4)
				Helpers.DrawAlignedText(gr, txt, ft, New RectangleF(82, 69, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
				rec.SetText(4, txt)

				If bonus5 > 0 Then
					Helpers.DrawAlignedText(gr, CStr(CDbl(rec.GetText(5)) + bonus5), ft, New RectangleF(22, 91, 32, 22), Color.Aqua, StringAlignment.Near, StringAlignment.Center, False)
				Else
					txt = rec.GetText(5)
					Helpers.DrawAlignedText(gr, txt, ft, New RectangleF(22, 91, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
					rec.SetText(5, txt)
				End If

				If bonus6 > 0 Then
					Helpers.DrawAlignedText(gr, CStr(CDbl(rec.GetText(6)) + bonus6), ft, New RectangleF(82, 91, 32, 22), Color.Aqua, StringAlignment.Near, StringAlignment.Center, False)
				Else
					txt = rec.GetText(6)
					Helpers.DrawAlignedText(gr, txt, ft, New RectangleF(82, 91, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
					rec.SetText(6, txt)
				End If

				If bonus7 > 0 Then
					Helpers.DrawAlignedText(gr, CStr(CDbl(rec.GetText(7)) + bonus7), ft, New RectangleF(22, 113, 32, 22), Color.Aqua, StringAlignment.Near, StringAlignment.Center, False)
				Else
					txt = rec.GetText(7)
					Helpers.DrawAlignedText(gr, txt, ft, New RectangleF(22, 113, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
					rec.SetText(7, txt)
				End If

				If bonus8 > 0 Then
					Helpers.DrawAlignedText(gr, CStr(CDbl(rec.GetText(8)) + bonus8), ft, New RectangleF(82, 113, 32, 22), Color.Aqua, StringAlignment.Near, StringAlignment.Center, False)
				Else
					txt = rec.GetText(8)
					Helpers.DrawAlignedText(gr, txt, ft, New RectangleF(82, 113, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
					rec.SetText(8, txt)
				End If

				txt = rec.GetText(9)
				Helpers.DrawAlignedText(gr, txt, ft, New RectangleF(22, 135, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
				rec.SetText(9, txt)

				txt = rec.GetText(10)
				Helpers.DrawAlignedText(gr, txt, ft, New RectangleF(82, 135, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
				rec.SetText(10, txt)

			End Using

			.Visible = True
			.Refresh()
		End With

		ft14.Dispose()
		ft.Dispose()
	End Sub

	''' <summary>
	''' Parameterless handler types for the three public events.
	''' </summary>
	Public Delegate Sub ReturnHandler()
	Public Delegate Sub ConfirmHandler()
	Public Delegate Sub CancelHandler()

End Class
