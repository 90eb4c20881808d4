''' <summary>
''' Builds a full-window port screen on a form and redraws it each turn. The constructor stacks a
''' backdrop picture box, an 18-button menu grid and a hover label. ShowTurn paints the header,
''' island and fleet layers, redraws the request panel and enables the screen. If the grid position
''' of ship item 1 has a Y below Screens.Game.LimitY, it also shows a blocking overlay and raises
''' TurnEnded. A menu click disables the screen before raising ShopSelected or
''' SystemCommandSelected. Within this class, only ShowTurn and showMessage enable it again.
''' showMessage blocks until cMSG_Closed clears the shared cMSGWaitting flag.
''' </summary>
Public Class IslandScreen

    Sub New(ByRef Form As Form)
        Disp = New PictureBox
        ' The source rectangle matches the bitmap size, so the backdrop is copied unscaled from
        ' its top-left corner rather than stretched to fit.
        Dim b As New Bitmap(Form.Width, Form.Height)
        b.SetResolution(96.012, 96.012)
        Using gfx As Graphics = Graphics.FromImage(b)
            gfx.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(0, 0, b.Width, b.Height), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(Form.Width, Form.Height)
            .Image = CType(b, Image)
            ' Starts disabled so MenuButton_Click ignores input until ShowTurn enables the screen.
            .Enabled = False
            .Visible = True
        End With
        Form.Controls.Add(Disp)
        Dim btnImageIndex() As Integer = {2, 0, 0, 0, 0, 1, 2, 1, 2, 0, 2, 2, 3, 3, 3, 1, 1, 1}
        Dim btnTag() As Integer = {2, 3, 4, 2, 1, 1, 3, 0, 0, 0, 4, 1, 2, 1, 0, 4, 2, 3}
        Dim btnText() As String = New String() {"交易", "探検", "調査", "発掘", "計略", "訓練", "ギルド", _
                                               "討伐", "酒場", "造船所", "編成", "出航", "行動力回復", "AP交換", _
                                               "情報", "システム", "セーブ", "ロード"}
        For I As Integer = 0 To 17
            ' Four columns on a 55 px pitch with 50 px buttons. For example, I = 5 gives column 1,
            ' row 1 at (395, 135), and I = 17 gives column 1, row 4 at (395, 300), so the last row
            ' holds two buttons.
            cMENU(I) = New MenuButton(New Point(340 + (I Mod 4) * 55, 80 + (I \ 4) * 55), New Size(50, 50), MenuButton.ButtonStyle.Square, 0)
            With cMENU(I)
                ' Disp.Image is passed after the backdrop is drawn, so the button receives the
                ' finished background.
                .SetupImage(Disp.Image, Screens.Images.GetImage("メニュbase"), Screens.Images.GetImage("メニュover"), 50, 50, _
                             btnImageIndex(I), btnTag(I), btnText(I))
                .Visible = True
                .Enabled = True
                .Tag = btnText(I)
            End With
            ' Each handler receives a string that MenuButton_Click compares against the btnText
            ' entries.
            AddHandler cMENU(I).ButtonClicked, AddressOf MenuButton_Click
            AddHandler cMENU(I).HoverEnded, AddressOf MenuButton_Leave
            AddHandler cMENU(I).HoverStarted, AddressOf MenuButton_Enter
            Disp.Controls.Add(cMENU(I))
        Next
        cMSGLABEL = New Label
        With cMSGLABEL
            ' Sits below the grid, whose last row ends at y = 350.
            .Location = New Point(340, 370)
            .Size = New Size(120, 25)
            .Font = New Font("MS UI Gothic", 14)
            .ForeColor = Color.White
            .TextAlign = ContentAlignment.MiddleLeft
            .BackColor = Color.Transparent
        End With
        Disp.Controls.Add(cMSGLABEL)
    End Sub

    Public Delegate Sub ShopSelectedHandler(ByVal ShopName As String)
    Public Delegate Sub SystemCommandHandler(ByVal cmdName As String)
    Public Delegate Sub DialogOpeningHandler()
    Public Delegate Sub TurnEndedHandler()
    Public Delegate Sub DialogClosedHandler()

    Public Event ShopSelected As ShopSelectedHandler
    Public Event SystemCommandSelected As SystemCommandHandler
    Public Event DialogOpening As DialogOpeningHandler
    Public Event DialogClosed As DialogClosedHandler
    Public Event TurnEnded As TurnEndedHandler

    Private WithEvents Disp As PictureBox
    Private cMENU(17) As MenuButton
    Private cMSGLABEL As Label
    ''' <summary>
    ''' WithEvents lets cMSG_Closed hook each overlay, and showMessage creates a new one per call
    ''' and clears it afterwards.
    ''' </summary>
    Private WithEvents cMSG As ControlCapture.DialogOverlay
    ''' <summary>
    ''' Shared between showMessage's polling loop and cMSG_Closed.
    ''' </summary>
    Private cMSGWaitting As Boolean = False


    Private Sub enableDoProfitMarking()
        Dim dp As Collection = Screens.Calendar.BuildRequestBoard()
        ' The request panel area covers 520 by 210 px, which fits three rows of two boxes.
        Dim communMessageBoxR As New Rectangle(580, 80, 520, 210)

        If dp.Count > 0 Then
            Const border As Integer = 10
            Dim boxWidth As Integer = 250
            Dim messWidth As Integer = 250
            Dim messHeight As Integer = 60
            Dim xBorder As Integer = 0

            Dim messFont As New Font("MS UI Gothic", 12)
            Using gr As Graphics = Graphics.FromImage(Disp.Image)
                ' Disp.Image is drawn onto cumulatively, so the backdrop's own pixels are recopied
                ' here first to erase the previous turn's boxes.
                gr.DrawImage(Screens.Images.GetImage("埠頭"), communMessageBoxR.Left, communMessageBoxR.Top, New Rectangle(communMessageBoxR.Left, communMessageBoxR.Top, communMessageBoxR.Width, communMessageBoxR.Height), GraphicsUnit.Pixel)

                ' Each item is cast to EightCounterStore by For Each, so an item of any other type
                ' throws InvalidCastException.
                For Each doP As EightCounterStore In dp
                    With doP
                        ' Layout uses two columns. xBorder 0 goes to (580, 80), 1 to (840, 80), 2
                        ' to (580, 150) and 3 to (840, 150).
                        Dim y As Integer = 80 + (xBorder \ 2) * (messHeight + border)
                        Dim x As Integer = communMessageBoxR.Left + (xBorder Mod 2) * (messWidth + border)


                        Helpers.FillTransparentRectangle(gr, New Point(x, y), New Size(boxWidth, messHeight), Color.Black, 30)

                        ' Reward and period share the bottom line at y + 42, with the reward
                        ' offset 112 px right.
                        Helpers.DrawAlignedText(gr, "報酬　" & .Counter04.ToString("#,0") & "GP", messFont, New RectangleF(x + 112, y + 42, messWidth, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Helpers.DrawAlignedText(gr, "期間　" & CStr(.Counter06) & "Turn", messFont, New RectangleF(x + 2, y + 42, messWidth, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                        ' Counter02 picks the kind. Counter03 indexes an island, Counter05 a good,
                        ' Counter08 is the target and Counter07 the progress so far. A kind not
                        ' listed gets only its reward and period lines.
                        Select Case CType(.Counter02, GuildManager.RequestKind)
                            Case GuildManager.RequestKind.Undercut
                                Helpers.DrawAlignedText(gr, Screens.Islands.GoodsName(.Counter05) & "に安売りをしかけろ", messFont, New RectangleF(x + 2, y + 2, messWidth, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Case GuildManager.RequestKind.DeliverGold
                                Helpers.DrawAlignedText(gr, Screens.Islands.IslandName(.Counter03) & "へ金貨" & CStr(.Counter08) & "を納入", messFont, New RectangleF(x + 2, y + 2, messWidth, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Case GuildManager.RequestKind.DeliverGoods
                                Helpers.DrawAlignedText(gr, Screens.Islands.IslandName(.Counter03) & "へ" & Screens.Islands.GoodsName(.Counter05) & .Counter08 & "個納入" & vbCrLf & "現在" & .Counter07 & "個を納入", messFont, New RectangleF(x + 2, y + 2, messWidth, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Case GuildManager.RequestKind.Security
                                Helpers.DrawAlignedText(gr, "この島の危険度を" & .Counter08 & "以下にしろ" & vbCrLf & "現在の危険度" & Screens.Islands.DangerLevel(.Counter03), messFont, New RectangleF(x + 2, y + 2, messWidth, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Case GuildManager.RequestKind.Trend
                                Helpers.DrawAlignedText(gr, Screens.Islands.GoodsName(.Counter05) & "を流行させろ", messFont, New RectangleF(x + 2, y + 2, messWidth, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Case GuildManager.RequestKind.Letter
                                Helpers.DrawAlignedText(gr, Screens.Islands.IslandName(.Counter03) & "へ手紙を届ける", messFont, New RectangleF(x + 2, y + 2, messWidth, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Case GuildManager.RequestKind.DeliverMaterials
                                Helpers.DrawAlignedText(gr, Screens.Islands.IslandName(.Counter03) & "へ資材" & CStr(.Counter08) & "を納入", messFont, New RectangleF(x + 2, y + 2, messWidth, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Case GuildManager.RequestKind.SalesTarget
                                Helpers.DrawAlignedText(gr, Screens.Islands.IslandName(.Counter03) & "で金貨" & .Counter08 & "以上を" & vbCrLf & "売り上げろ(現在の売上 " & CStr(.Counter07) & ")", messFont, New RectangleF(x + 2, y + 2, messWidth, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Case GuildManager.RequestKind.Pirates
                                Helpers.DrawAlignedText(gr, "この島にいる海賊を討伐するか、" & vbCrLf & "移動させろ", messFont, New RectangleF(x + 2, y + 2, messWidth, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        End Select
                    End With
                    ' Counts drawn entries so the next one moves to the next cell.
                    xBorder += 1
                Next
            End Using
            messFont.Dispose()
        Else
            ' With no requests, the panel is only cleared.
            Using gr As Graphics = Graphics.FromImage(Disp.Image)
                gr.DrawImage(Screens.Images.GetImage("埠頭"), communMessageBoxR.Left, communMessageBoxR.Top, New Rectangle(communMessageBoxR.Left, communMessageBoxR.Top, communMessageBoxR.Width, communMessageBoxR.Height), GraphicsUnit.Pixel)
            End Using
        End If
    End Sub

    Public Sub ShowTurn()
        ' Layers are painted in order onto Disp before the request panel and the refresh.
        Screens.DrawHeader(Disp, "")
        Screens.DrawIsland(Disp, 0)
        Screens.DrawFleet(Disp, 0)

        enableDoProfitMarking()
        Disp.Refresh()
        With Disp
            .Refresh()
            .BringToFront()
            .Enabled = True
        End With

        Dim sx As GridPosition = Screens.ShipItems.GetGridPosition(1)
        ' When this holds, an empty blocking message runs before TurnEnded is raised, so TurnEnded
        ' fires only after the overlay closes.
        If sx.Y < Screens.Game.LimitY Then
            showMessage("")
            RaiseEvent TurnEnded()
        End If
    End Sub


    ''' <summary>
    ''' Returns the overlay's IsConfirmed answer, and Disp is disabled for the whole call.
    ''' </summary>
    Private Function showMessage(ByVal MSG As String, Optional ByVal YesNo As Boolean = False) As Boolean
        Disp.Enabled = False
        RaiseEvent DialogOpening()

        Dim pnlSize As New Size(640, 480)
        ' Centers a 640 by 480 panel. For example, a 1280 by 720 Disp gives (320, 120).
        Dim pnlLoc As New Point((Disp.Width - pnlSize.Width) \ 2, (Disp.Height - pnlSize.Height) \ 2)
        ' A snapshot of Disp, darkened and outlined in gold, becomes the overlay's background.
        Dim pnlImage As Bitmap = ControlCapture.CaptureToBitmap(Disp)
        Helpers.OverlayColorRectangle(pnlImage, pnlLoc, pnlSize, Color.Black, 50)
        Helpers.DrawBitmapBorder(pnlImage, pnlLoc, pnlSize, Color.Gold, 1)
        cMSGWaitting = True


        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, pnlLoc, pnlSize, pnlImage, "はい", "いいえ")
        cMSG.ShowMessage(MSG, YesNo, False, 10, "")
        Application.DoEvents()
        ' Sleeps 100 ms and pumps messages, and exits only after cMSG_Closed clears the flag.
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While cMSGWaitting

        Application.DoEvents()
        ' The answer is read before the overlay releases its bitmap and is cleared.
        Dim bx As Boolean = cMSG.IsConfirmed()
        pnlImage.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing

        RaiseEvent DialogClosed()
        Disp.Enabled = True
        Return bx

    End Function

#Region "Menu Op"
#Region "EventHandler"
    Private Sub MenuButton_Click(ByVal s As String)
        ' Drops clicks while a previous command or dialog holds Disp disabled, so each enable
        ' allows one command.
        If Disp.Visible = False OrElse Disp.Enabled = False Then Exit Sub
        Disp.Enabled = False

        ' Only these two texts map to the fixed names "save" and "load"; every other text is
        ' passed unchanged to ShopSelected.
        Select Case s
            Case "セーブ"
                RaiseEvent SystemCommandSelected("save")
            Case "ロード"
                RaiseEvent SystemCommandSelected("load")
            Case Else
                RaiseEvent ShopSelected(s)
        End Select
    End Sub
    Private Sub MenuButton_Enter(ByVal s As String)
        ' Shows the hovered button's name in the label, and MenuButton_Leave clears it.
        cMSGLABEL.Text = s
    End Sub
    Private Sub MenuButton_Leave()
        cMSGLABEL.Text = ""
    End Sub

    Private Sub cMSG_Closed() Handles cMSG.Closed
        ' Ends showMessage's wait loop.
        cMSGWaitting = False
    End Sub
#End Region
#End Region
End Class
