''' <summary>
''' BartenderPanel is a tavern screen drawn on one full-window PictureBox (Disp), with a return
''' button, three captain portrait slots and a clickable bartender image. The constructor builds the
''' controls and leaves Disp disabled; RefreshSlots fills the slots from Screens.Ships and then
''' enables the panel. Hovering a slot shows a ship card and an info box, and clicking a slot or the
''' bartender opens a modal yes/no overlay through ShowConfirm. ShowConfirm blocks by pumping
''' messages until the overlay's Closed event clears waitingDialog. The panel talks to its owner
''' only through the ReturnRequested, DialogOpening and DialogClosed events.
''' </summary>
Public Class BartenderPanel
    ''' <summary>
    ''' Full-size surface holding every other control; its Enabled flag doubles as the "panel
    ''' accepts input" gate checked in OnMenuClicked.
    ''' </summary>
    Dim WithEvents Disp As PictureBox
    Dim WithEvents cList As GraphicalGridControl
    Dim pbStatus As PictureBox
    Dim WithEvents pbBartender As PictureBox
    Dim pbCaptains(2) As PictureBox
    Dim pbShipCard As PictureBox
    Dim pbCaptainInfo As PictureBox
    ''' <summary>
    ''' Captain ids per slot index, where 0 marks an empty slot; the slot PictureBox's Tag is the
    ''' index into this array.
    ''' </summary>
    Dim captainIds(5) As Integer
    Dim subMenus(0) As MenuButton
    Dim selectedMenu As String
    Dim WithEvents cMSG As ControlCapture.DialogOverlay
    ''' <summary>
    ''' Set True just before an overlay is created and cleared by OnDialogClosed; ShowConfirm's
    ''' polling loop waits on it.
    ''' </summary>
    Dim waitingDialog As Boolean = False
    Dim busy As Boolean = False
    Dim statusText As String = ""

    Public Event ReturnRequested As ReturnRequestedHandler
    Public Event DialogOpening As DialogOpeningHandler
    Public Event DialogClosed As DialogClosedHandler

    Public Delegate Sub ReturnRequestedHandler()
    Public Delegate Sub DialogOpeningHandler()
    Public Delegate Sub DialogClosedHandler()

    ''' <summary>
    ''' Shows message in a modal overlay and returns cMSG.IsConfirmed(); isQuestion is passed on to
    ''' ShowMessage, and callers use False for plain notices and ignore the result.
    ''' </summary>
    Private Function ShowConfirm(ByVal message As String, ByVal isQuestion As Boolean) As Boolean
        Dim capture As Bitmap
        Dim origin As Point
        Dim dialogSize As Size
        Dim result As Boolean

        ' Disp stays disabled while the overlay is up, so OnMenuClicked ignores menu clicks until
        ' the end of this function re-enables it.
        Disp.Enabled = False
        RaiseEvent DialogOpening()
        dialogSize = New Size(640, 480)
        ' Centres the 640x480 box on Disp, e.g. a 1024x768 Disp gives origin (192, 144).
        origin = New Point((Disp.Width - dialogSize.Width) \ 2, (Disp.Height - dialogSize.Height) \ 2)
        ' The overlay is drawn on a snapshot of the current screen rather than over live controls,
        ' darkened and framed in gold at the dialog rectangle.
        capture = ControlCapture.CaptureToBitmap(Disp)
        '黒枠
        Helpers.OverlayColorRectangle(capture, origin, dialogSize, Color.Black, 50)
        Helpers.DrawBitmapBorder(capture, origin, dialogSize, Color.Gold, 1)
        '主
        waitingDialog = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, origin, dialogSize, capture, "はい", "いいえ")
        cMSG.ShowMessage(message, isQuestion, False, 10, "")

        '起動

        Application.DoEvents()
        ' Blocks the caller while still processing window messages every 100 ms; the loop runs at
        ' least once and exits only after OnDialogClosed clears waitingDialog.
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop Until waitingDialog = False
        Application.DoEvents()
        result = cMSG.IsConfirmed()

        ' The snapshot and the overlay's bitmap are released only after the result has been read.
        capture.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing
        RaiseEvent DialogClosed()
        Disp.Enabled = True
        ShowConfirm = result
    End Function

    ''' <summary>
    ''' Rebuilds the slots for the current island: clears all ids, hides every slot, then draws each
    ''' tavern captain's portrait into the next slot in order and shows it, so unused slots stay
    ''' hidden with id 0.
    ''' </summary>
    Public Sub RefreshSlots()
        Dim captains As Collection
        Dim slot As Integer
        Dim i As Integer
        Dim captain As CaptainRecord
        Dim portrait As Bitmap
        Dim captainId As Integer

        Call Screens.DrawHeader(Me.Disp, "酒場")
        captains = Screens.Ships.GetTavernCaptains(Screens.Game.CurrentIsland)
        slot = 0

        For i = 0 To 5
            Me.captainIds(i) = 0
        Next
        For i = 0 To Me.pbCaptains.Length - 1
            Me.pbCaptains(i).Visible = False
        Next
        If captains.Count > 0 Then
            For Each captain In captains
                With captain
                    ' Field 0 of the record is read as the captain id used by every other lookup
                    ' in this class.
                    captainId = CType(.GetField(0), Integer)
                    portrait = Screens.Ships.GetCaptainPortrait(captainId)
                    Using gr As Graphics = Graphics.FromImage(Me.pbCaptains(slot).Image)
                        ' Copies only the top-left 56x56 pixels of the portrait, matching the slot
                        ' size set in the constructor.
                        gr.DrawImage(portrait, 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        Me.captainIds(slot) = captainId
                    End Using
                    portrait.Dispose()
                    Me.pbCaptains(slot).Refresh()
                    Me.pbCaptains(slot).Visible = True
                    slot = slot + 1
                End With
            Next
        End If
        ' Enabling Disp here is what first makes the panel accept input after construction or a
        ' dialog.
        With Me.Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Builds the controls only; nothing is enabled or filled until RefreshSlots is called.
    ''' </summary>
    Public Sub New(ByRef owner As System.Windows.Forms.Form)
        Me.Disp = New PictureBox
        ' Background is sized to the owner and filled from the "酒場" image starting at its top-left
        ' corner.
        Dim background As New Bitmap(owner.Width, owner.Height)
        background.SetResolution(96.012, 96.012)

        Using gr As Graphics = Graphics.FromImage(background)
            gr.DrawImage(Screens.Images.GetImage("酒場"), 0, 0, _
                                New Rectangle(0, 0, background.Width, background.Height), _
                                GraphicsUnit.Pixel)
        End Using

        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = background
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Disp)

        ''''''''''''''''''''''''''''''''''''''''''''''
        'サブメニュー
        ''''''''''''''''''''''''''''''''''''''''''''''
        Dim menuNames() As String = {"港に戻る", _
                        "確定", "依頼", "納品", "入会", _
                        "GP交換", "アルバイト"}
        Dim menuColors() As Integer = {7, 7, 0, 0, 0, 0, 0}
        Dim menuIcons() As Integer = {1, 0, 0, 2, 1, 3, 4}

        ' Only the first entry of the menu arrays ("港に戻る") gets a button, since subMenus holds one
        ' element.
        Me.subMenus(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.商品, 0)
        With Me.subMenus(0)
            .Setup(Me.Disp.Image, _
                 Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), _
                 100, 25, _
                 menuColors(0), menuIcons(0), menuNames(0))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = menuNames(0)
        End With
        AddHandler Me.subMenus(0).ButtonClicked, AddressOf OnMenuClicked
        Me.Disp.Controls.Add(Me.subMenus(0))

        Me.pbStatus = New PictureBox
        With Me.pbStatus
            .Location = New Point(500, 600)
            .Size = New Size(500, 25)
            .Image = New Bitmap(.Size.Width, .Size.Height)
            .Visible = False
            .AllowDrop = True
        End With
        Me.Disp.Controls.Add(Me.pbStatus)

        Dim slotImage As Bitmap
        For n As Integer = 0 To Me.pbCaptains.Count - 1
            Me.pbCaptains(n) = New PictureBox
            With Me.pbCaptains(n)
                ' Slots sit in a row at y 125, at x 50, 150 and 250 for n 0 to 2; Tag n is read
                ' back by the mouse handlers.
                .Location = New Point(50 + n * 100, 125)
                .Size = New Size(56, 56)
                slotImage = New Bitmap(.Width, .Height)
                slotImage.SetResolution(96.012, 96.012)
                .Image = slotImage
                .Enabled = True
                .Visible = False
                .Tag = n
                AddHandler .MouseEnter, AddressOf Captain_MouseEnter
                AddHandler .MouseLeave, AddressOf Captain_MouseLeave
                AddHandler .MouseUp, AddressOf Captain_MouseUp
            End With
            Me.Disp.Controls.Add(Me.pbCaptains(n))
        Next

        Me.pbBartender = New PictureBox
        With Me.pbBartender
            .Location = New Point(800, 200)
            .Size = New Size(192, 192)
            Dim bartenderImage As New Bitmap(.Width, .Height)
            bartenderImage.SetResolution(96.012, 96.012)
            Using bartenderGraphics As Graphics = Graphics.FromImage(bartenderImage)
                ' Copies the background region under the bartender's position (800, 200) first, so
                ' the sprite drawn next appears over the same scenery as the panel behind it.
                bartenderGraphics.DrawImage(Screens.Images.GetImage("酒場"), 0, 0, _
                                New Rectangle(.Left, .Top, .Width, .Height), _
                                GraphicsUnit.Pixel)
                bartenderGraphics.DrawImage(Screens.Images.GetImage("kgバーテン"), 0, 0, _
                                New Rectangle(0, 0, 192, 192), _
                                GraphicsUnit.Pixel)
            End Using
            .Image = bartenderImage
            .Visible = True
        End With
        Me.Disp.Controls.Add(Me.pbBartender)

        Me.pbShipCard = New PictureBox
        With Me.pbShipCard
            .Location = New Point(50, 220)
            .Size = New Size(230, 210)
            .Image = New Bitmap(.Size.Width, .Size.Height)
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.pbShipCard)

        Me.pbCaptainInfo = New PictureBox
        With Me.pbCaptainInfo
            .Location = New Point(300, 220)
            .Size = New Size(300, 100)
            .Image = New Bitmap(.Size.Width, .Size.Height)
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.pbCaptainInfo)

    End Sub

    ''' <summary>
    ''' Acts only when Disp is visible and enabled, so clicks during a dialog or after returning are
    ''' dropped.
    ''' </summary>
    Private Sub OnMenuClicked(ByVal menuName As String)
        If Me.Disp.Visible = True AndAlso Me.Disp.Enabled = True Then
            Select Case menuName
                Case "港に戻る"
                    ' Disabling first stops repeated return requests until RefreshSlots enables
                    ' the panel again.
                    Me.Disp.Enabled = False
                    RaiseEvent ReturnRequested()

                Case Else

            End Select
        End If
    End Sub
    ''' <summary>
    ''' Handles the overlay's Closed event and releases ShowConfirm's wait loop.
    ''' </summary>
    Private Sub OnDialogClosed() Handles cMSG.Closed
        Me.waitingDialog = False
    End Sub
    ''' <summary>
    ''' Redraws the info box in place: the background region at the box's own location is painted
    ''' first, which erases the previous captain's text before the tint, border and new description
    ''' are drawn.
    ''' </summary>
    Private Sub ShowCaptainInfo(ByVal captainId As Integer)
        With Me.pbCaptainInfo
            Using gr As Graphics = Graphics.FromImage(.Image)
                Dim infoFont As Font = New Font("MS UI Gothic", 12)
                Dim available As Boolean
                ' available is filled by the call and picks the text colour: white when True, red
                ' when False.
                Dim description As String = Screens.Ships.GetCaptainDescription(captainId, available)
                gr.DrawImage(Screens.Images.GetImage("酒場"), 0, 0, _
                         New Rectangle(.Left, .Top, .Width, .Height), _
                         GraphicsUnit.Pixel)
                Helpers.FillTransparentRectangle(gr, New Point(0, 0), New Size(.Width, .Height), Color.Black, 30)
                Helpers.DrawBorder(gr, .Width, .Height, 1, Color.Gold)

                If available = True Then
                    Helpers.DrawAlignedText(gr, description, infoFont, New Rectangle(2, 2, .Width - 4, .Height), Color.White, _
                         StringAlignment.Near, StringAlignment.Center, False)
                Else
                    Helpers.DrawAlignedText(gr, description, infoFont, New Rectangle(2, 2, .Width - 4, .Height), Color.Red, _
                         StringAlignment.Near, StringAlignment.Center, False)
                End If

                infoFont.Dispose()
            End Using

            .Refresh()
        End With


        Me.pbCaptainInfo.Visible = True
    End Sub
    ''' <summary>
    ''' Reacts to any mouse button; asks for confirmation, tries the recruit, then shows message as
    ''' it stands after RecruitCaptain returns, and reloads the slots only when the recruit
    ''' succeeded.
    ''' </summary>
    Private Sub Captain_MouseUp(ByVal sender As Object, ByVal e As  _
                System.Windows.Forms.MouseEventArgs)
        Dim index As Integer = CInt(CType(sender, PictureBox).Tag)
        Dim message As String = Screens.Ships.GetCaptainName(Me.captainIds(index)) & "を仲間に誘いますか？"
        If Me.ShowConfirm(message, True) Then
            Dim recruited As Boolean = Screens.Ships.RecruitCaptain(Me.captainIds(index), message)
            Me.ShowConfirm(message, False)
            If recruited = True Then
                Me.RefreshSlots()
            End If
        End If
    End Sub
    Private Sub Captain_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim index As Integer = CInt(CType(sender, PictureBox).Tag)

        ' Hover shows both the ship card and the info box for the slot's captain; MouseLeave hides
        ' both again.
        Screens.DrawShipCard(Me.Disp, _
             Me.pbShipCard, _
             Me.captainIds(index))
        Me.ShowCaptainInfo(Me.captainIds(index))
    End Sub

    Private Sub Captain_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.pbShipCard.Visible = False
        Me.pbCaptainInfo.Visible = False
    End Sub
    ''' <summary>
    ''' Left click only; the treat can happen once while TreatedToday is False, and otherwise a
    ''' fixed notice is shown.
    ''' </summary>
    Private Sub Bartender_MouseUp(ByVal sender As Object, ByVal e As  _
                          System.Windows.Forms.MouseEventArgs) Handles pbBartender.MouseUp
        If e.Button = MouseButtons.Left Then
            Dim message As String = ""
            If Screens.Islands.TreatedToday = False Then
                ' Cost is the island's price level times 100, e.g. level 3 costs 300 gold.
                Dim cost As Integer = Screens.Islands.GetPriceLevel(Screens.Game.CurrentIsland) * 100
                message = "店にいるお客全員におごりますか？" & vbCrLf & _
                       "金貨" & cost & "必要です"
                If Me.ShowConfirm(message, True) Then

                    '支払い＆抽選
                    Screens.Islands.TreatedToday = True
                    Screens.Game.PayGold(cost)
                    Screens.Islands.RaiseReputation(Screens.Game.CurrentIsland)
                    Dim reputation As Integer = Screens.Islands.GetReputation(Screens.Game.CurrentIsland)
                    ' The outcome is deterministic from game state: e.g. reputation 12, day 30,
                    ' turn 4 gives lot 46, and 46 Mod 20 = 6 gives the partial pirate-fleet hint.
                    Dim lot As Integer = reputation + Screens.Game.Days + Screens.Game.Turns
                    message = ""
                    ' Remainders 0 to 2 hint at a specialty, 5 gives full pirate info, 6 to 8
                    ' partial info, 10 a hidden used ship, 14 and 16 rumors, and every other value
                    ' the default line.
                    Select Case lot Mod 20
                        Case 0, 1, 2
                            '特産品
                            Dim level As Integer = Screens.Islands.GetNextSpecialtyLevel(Screens.Game.CurrentIsland)
                            ' A level of 0 or less means no hint, and the default line is shown
                            ' instead.
                            If level > 0 Then
                                message = "この島の投資Lvを" & level & "にすると、新しい特産品が出来るらしいですよ"
                            End If
                        Case 5
                            Dim fleet As Integer = Screens.TradeGoods.RevealPirateFleet(True)
                            If fleet >= 0 Then
                                message = "そういえば海賊船団が飲みに来ていたとき、こんな話をしていましたよ" & vbCrLf & _
                                     "海賊船団の情報を貰った"
                            End If
                        Case 6, 7, 8
                            Dim fleet As Integer = Screens.TradeGoods.RevealPirateFleet(False)
                            If fleet >= 0 Then
                                message = "そういえば海賊船団が飲みに来ていたとき、こんな話をしていたなあ" & vbCrLf & _
                                     "海賊船団の一部情報を貰った"
                            End If
                        Case 10
                            ' A shipId of 0 or less means no hidden ship was found and the default
                            ' line is used.
                            Dim shipId As Integer = Screens.TradeGoods.FindHiddenUsedShip(lot)
                            If shipId > 0 Then
                                Screens.TradeGoods.MarkUsedShip(shipId, lot)
                                Dim ship As ShipDefinition = Screens.ShipItems.GetShip(shipId)
                                message = "造船所の親父は中古の" & ship.Name & "を隠していますよ"
                            End If
                        Case 14
                            message = Screens.Islands.GetTradeRumor(Screens.Game.CurrentIsland, lot)
                        Case 16
                            message = Screens.Islands.GetIslandRumor(Screens.Game.CurrentIsland, lot)
                        Case Else
                            message = "お客さんが喜んでいます"
                    End Select
                    ' Any branch that produced no text falls back to the default line.
                    If message = "" Then message = "お客さんが喜んでいます"
                    If message <> "" Then
                        Me.ShowConfirm(message, False)
                    End If

                    ' Redraws the panel after the overlay closes.
                    Me.RefreshSlots()
                End If
            Else
                message = "お客におごりましたよ"
                Me.ShowConfirm(message, False)
            End If
        End If
    End Sub
End Class
