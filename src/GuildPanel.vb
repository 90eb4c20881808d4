' Builds and runs the guild screen: a full-window picture box with menu buttons that switches
' among four views named in Kindstr (offered requests, accepted requests for delivery, a GP
' exchange grid and an event reward board). Each view is entered through its On_ routine, which
' resets shared state such as KetteiOK, panel visibility and pick flags, draws into the panel
' bitmaps and then calls DispKettei to redraw the status strip and decide whether 確定 may proceed.
' The twelve request panels map position to request ID through NowSel, which the draw routines
' fill and the click handlers read, so a panel index means something only after the current view
' has been drawn. Modal dialogs come from OnCMSG, which disables the screen, shows an overlay and
' pumps messages until the overlay's Closed event clears Kettei. Leaving the screen and the
' opening and closing of dialogs are announced through the public events.
Option Explicit On

Partial Public Class GuildPanel
#Region "変数etc"
    ''' <summary>
    ''' Full-window surface that hosts every other control here; the constructor creates it
    ''' disabled, ShowRequests enables it, and OnCMSG disables it for the length of each dialog.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    ''' <summary>
    ''' Grid used only by the GP交換 view; DispKettei, On_KomokuC and the 確定 handler read its 交換数,
    ''' 必要GP, ID and GuildItemType cells by header name.
    ''' </summary>
    Private WithEvents cList As GraphicalGridControl
    '---------------------------------------------------------------------------------------
    Dim DispBM As PictureBox
    ''' <summary>
    ''' 250x150 minimap popup shown beside a hovered offer; it is hidden on mouse leave and on any
    ''' menu click.
    ''' </summary>
    Dim DispMsgBM As PictureBox
    '---------------------------------------------------------------------------------------
    Private Const ItemMax As Integer = 11
    Private Const ItemWidth As Integer = 250
    Private Const ItemHeight As Integer = 140
    ''' <summary>
    ''' The constructor fills slots 0 to 7; index 1 is the 確定 button, whose visibility each view
    ''' sets.
    ''' </summary>
    Private SubMenu(8) As MenuButton
    ''' <summary>
    ''' Name of the current view, set from the clicked menu text and tested by DispKettei, by the 確定
    ''' branch and by the mouse handlers.
    ''' </summary>
    Private Kindstr As String
    Private WithEvents cMSG As ControlCapture.DialogOverlay
    ''' <summary>
    ''' True while a dialog is open; OnCMSG waits until the cMSG Closed handler sets it back to
    ''' False.
    ''' </summary>
    Private Kettei As Boolean = False
    ''' <summary>
    ''' Set to True only by DispKettei when the pending GP total or request count is within its
    ''' limit; the 確定 click does nothing while it is False.
    ''' </summary>
    Private KetteiOK As Boolean = False
    Private CMSGstr As String = ""
    Private DispBMs(ItemMax) As PictureBox
    ''' <summary>
    ''' Per-panel pick flags for the 依頼 view, toggled by clicking a panel and cleared whenever the
    ''' 依頼 or 納品 view is entered.
    ''' </summary>
    Private DispNouhins(ItemMax) As Boolean
    ''' <summary>
    ''' Request ID (Counter01) shown on each panel; the draw routines fill it and the handlers use
    ''' it to look up, accept or drop that request.
    ''' </summary>
    Private NowSel(ItemMax) As Integer

    '納品された物をクリックすることで限定破棄できるボタン
    Private Disposes(ItemMax) As MenuButton
    ''' <summary>
    ''' Per-panel delivery buttons; DrawNouhinList shows one only for the request kinds that
    ''' OnDispIraiKTI can settle.
    ''' </summary>
    Private NouhinsN(ItemMax) As MenuButton
    ''' <summary>
    ''' 600x450 board drawn by On_EventKoukai and hidden by the other views.
    ''' </summary>
    Private EventDisp As PictureBox

    Public Delegate Sub ReturnHandler()
    Public Delegate Sub DialogOpeningHandler()
    Public Delegate Sub DialogClosedHandler()

    ''' <summary>
    ''' Raised by 港に戻る and after joining a guild, with Disp already disabled; DialogOpening and
    ''' DialogClosed bracket every OnCMSG dialog.
    ''' </summary>
    Public Event ReturnRequested As ReturnHandler
    Public Event DialogOpening As DialogOpeningHandler
    Public Event DialogClosed As DialogClosedHandler
#End Region
    ''' <summary>
    ''' Picks the arrow image for a minimap point by the quadrant of the 250x150 minimap it lies in,
    ''' and moves the point back by the 25-pixel arrow size on the right or lower side so the arrow
    ''' stays inside the map. For X=150, Y=100 the name is 矢印右下 and the point becomes (125, 75);
    ''' type 1 and type 2 switch to the 矢印2 and 矢印3 image sets.
    ''' </summary>
    Private Function NextStage(ByRef _StartX As Integer, ByRef _StartY As Integer, Optional type As Integer = 0) As String
        NextStage = ""
        If _StartX <= 125 Then
            If _StartY <= 75 Then
                '左上
                NextStage = "矢印左上"
            Else
                '左下
                NextStage = "矢印左下"
                _StartY -= 25
            End If
        Else
            If _StartY <= 75 Then
                '右上
                NextStage = "矢印右上"
                _StartX -= 25
            Else
                '右下
                NextStage = "矢印右下"
                _StartX -= 25
                _StartY -= 25
            End If
        End If
        If type = 1 Then
            NextStage = NextStage.Replace("矢印", "矢印2")
        ElseIf type = 2 Then
            NextStage = NextStage.Replace("矢印", "矢印3")
        End If
    End Function
    ''' <summary>
    ''' Builds the minimap popup for the offer on panel index; itm is the request's Counter03 and
    ''' goal its Counter05, as passed by OnMouseEnter.
    ''' </summary>
    Private Sub DispMsgDraw(index As Integer, itm As Integer, itmKind As GuildManager.RequestKind, Optional goal As Integer = 0)
        ' The popup is hidden and the screen repainted first, so the capture below does not
        ' contain the previous popup.
        DispMsgBM.Visible = False
        Application.DoEvents()

        Dim tmp As Bitmap = ControlCapture.CaptureToBitmap(Disp)
        Dim itmI As PairRecord = Screens.ShipItems.GetPosition(Screens.Game.ShipCount)

        Dim MapName As String = ""
        Dim StartX, StartY As Integer
        ' Panels in columns 0 and 1 get the popup on their right and columns 2 and 3 on their
        ' left, keeping it on screen; with the constructor's 4-column layout, index Mod 4 is the
        ' column.
        Select Case index Mod 4
            Case 0, 1
                StartX = DispBMs(index).Left + DispBMs(index).Width + 40
            Case Else
                StartX = DispBMs(index).Left - DispMsgBM.Width - 40
        End Select
        StartY = DispBMs(index).Top

        DispMsgBM.Location = New Point(StartX, StartY)
        Using G As Graphics = Graphics.FromImage(DispMsgBM.Image)
            ' Copies the captured screen under the popup's new spot into its image, so any part
            ' the minimap leaves uncovered matches what lies behind it.
            G.DrawImage(tmp, 0, 0, New Rectangle(StartX, StartY, DispMsgBM.Width, DispMsgBM.Height), GraphicsUnit.Pixel)
            G.DrawImage(Screens.Images.GetImage("ミニマップ"), 0, 0, New Rectangle(0, 0, 250, 150), GraphicsUnit.Pixel)

            ' Positions are scaled to minimap pixels by subtracting 200 (or 100) and dividing by
            ' 20: a Width of 3200 gives X = (3200 - 200) \ 20 = 150, which NextStage then adjusts
            ' for the arrow.
            Dim NowX As Integer = (itmI.Width - 200) \ 20
            Dim NowY As Integer = (itmI.Height - 100) \ 20
            MapName = NextStage(NowX, NowY)
            G.DrawImage(Screens.Images.GetImage(MapName), NowX, NowY, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel) '現在位置

            ' Delivery-type kinds mark their goal place with a 矢印3 arrow; 品物納品 also marks with 矢印2
            ' the island GetOriginIsland returns for the goods, and 流行 and 安売り mark only that
            ' island.
            Select Case itmKind
                Case GuildManager.RequestKind.金貨納品, GuildManager.RequestKind.資材納品, GuildManager.RequestKind.手紙, GuildManager.RequestKind.品物納品, GuildManager.RequestKind.売上
                    Dim GoalI As PairRecord = Screens.ShipItems.GetPosition(itm)
                    NowX = (GoalI.Width - 200) \ 20
                    NowY = (GoalI.Height - 100) \ 20
                    MapName = NextStage(NowX, NowY, 2)
                    G.DrawImage(Screens.Images.GetImage(MapName), NowX, NowY, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
                    If itmKind = GuildManager.RequestKind.品物納品 Then
                        '経由地
                        Dim Keiyu As Integer = Screens.Islands.GetOriginIsland(goal)
                        GoalI = Screens.ShipItems.GetPosition(Keiyu)
                        NowX = (GoalI.Width - 200) \ 20
                        NowY = (GoalI.Height - 100) \ 20
                        MapName = NextStage(NowX, NowY, 1)
                        G.DrawImage(Screens.Images.GetImage(MapName), NowX, NowY, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
                    End If
                Case GuildManager.RequestKind.流行, GuildManager.RequestKind.安売り
                    Dim Keiyu As Integer = Screens.Islands.GetOriginIsland(goal)
                    Dim KeiyuI As PairRecord = Screens.ShipItems.GetPosition(Keiyu)
                    NowX = (KeiyuI.Width - 200) \ 20
                    NowY = (KeiyuI.Height - 100) \ 20
                    MapName = NextStage(NowX, NowY, 1)
                    G.DrawImage(Screens.Images.GetImage(MapName), NowX, NowY, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
            End Select
        End Using
        With DispMsgBM
            .Refresh()
            .Visible = True
            .BringToFront()
        End With
        ' The capture can be disposed here because the popup image already holds the copied part.
        tmp.Dispose()
    End Sub
    ''' <summary>
    ''' Shows a modal list dialog and returns whether it was confirmed; on confirmation Selected
    ''' receives the dialog's result text as an integer, so that text must be numeric for CInt to
    ''' succeed. The call blocks while pumping messages, and Disp stays disabled meanwhile so its
    ''' own buttons are ignored.
    ''' </summary>
    Private Function OnCMSG(ByVal MSG As String, stra As ArrayList, ByVal Kord As String, ByRef Selected As Integer) As Boolean
        OnCMSG = False
        Disp.Enabled = False
        RaiseEvent DialogOpening()
        Dim Siz As New Size(640, 480)
        ' Centers the 640x480 dialog on the screen; on a 1280x720 surface Loc is (320, 120).
        Dim Loc As New Point((Disp.Width - Siz.Width) \ 2, (Disp.Height - Siz.Height) \ 2)
        ' The dialog's backdrop is a snapshot of the screen, darkened and framed in gold where the
        ' dialog will sit.
        Dim tmp As Bitmap = ControlCapture.CaptureToBitmap(Disp)
        Helpers.OverlayColorRectangle(tmp, Loc, Siz, Color.Black, 50)
        Helpers.DrawBitmapBorder(tmp, Loc, Siz, Color.Gold, 1)

        ' Set before the overlay is created and shown, since its Closed event is the only thing
        ' that clears the flag the wait loop below tests.
        Kettei = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, Loc, Siz, tmp, "はい", "いいえ")
        cMSG.ShowList(MSG, stra, Kord, "ID", False, True, 20)

        Application.DoEvents()
        ' Polls every 100 ms while pumping messages, which keeps the UI responsive and lets the
        ' Closed event be handled on this thread.
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While Kettei
        Application.DoEvents()
        ' Read before cMSG is released and set to Nothing below.
        OnCMSG = cMSG.IsConfirmed()
        If OnCMSG Then
            Selected = CInt(cMSG.GetResultText())
        End If

        tmp.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing
        ' DialogClosed is raised just before Disp is re-enabled, mirroring DialogOpening, which is
        ' raised just after it is disabled.
        RaiseEvent DialogClosed()
        Disp.Enabled = True
    End Function
    ''' <summary>
    ''' Message-only form of the dialog, with the same disable, capture, wait and cleanup sequence
    ''' as the list form, returning what the overlay reports from IsConfirmed. Selend is passed
    ''' straight to ShowMessage; callers that only show a result ignore the return value.
    ''' </summary>
    Private Function OnCMSG(ByVal MSG As String, ByVal Selend As Boolean) As Boolean
        Disp.Enabled = False
        RaiseEvent DialogOpening()
        Dim Siz As New Size(640, 480)
        Dim Loc As New Point((Disp.Width - Siz.Width) \ 2, (Disp.Height - Siz.Height) \ 2)
        Dim tmp As Bitmap = ControlCapture.CaptureToBitmap(Disp)
        Helpers.OverlayColorRectangle(tmp, Loc, Siz, Color.Black, 50)
        Helpers.DrawBitmapBorder(tmp, Loc, Siz, Color.Gold, 1)

        Kettei = True
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, Loc, Siz, tmp, "はい", "いいえ")
        cMSG.ShowMessage(MSG, Selend, False, 10, "")

        Application.DoEvents()
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While Kettei
        Application.DoEvents()
        OnCMSG = cMSG.IsConfirmed()
        tmp.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing
        RaiseEvent DialogClosed()
        Disp.Enabled = True
    End Function
    ''' <summary>
    ''' Redraws the status strip for the current view and recomputes KetteiOK, which starts False on
    ''' every call, so only a passing check in the 依頼 or GP交換 branch lets 確定 proceed.
    ''' </summary>
    Private Sub DispKettei()
        Dim Fnt As New Font("MS UI Gothic", 12)
        KetteiOK = False
        Using G As Graphics = Graphics.FromImage(DispBM.Image)
            ' Copies the part of the ギルド background that lies under the strip, located by the
            ' strip's own Left and Top, so the strip blends with the screen.
            G.DrawImage(Screens.Images.GetImage("ギルド"), 0, 0, New Rectangle(DispBM.Left, DispBM.Top, DispBM.Width, DispBM.Height), GraphicsUnit.Pixel)

            Helpers.FillTransparentRectangle(G, New Point(0, 0), New Size(DispBM.Width, DispBM.Height), Color.Black, 30)
            Helpers.DrawBorder(G, DispBM.Width, DispBM.Height, 1, Color.Gold)

            Select Case Kindstr
                Case "GP交換"
                    ' The total GP cost is the sum of 必要GP times 交換数 over rows with a positive
                    ' count; rows of 2 x 100 and 1 x 300 give 500, which passes only if the
                    ' current guild points are at least 500.
                    Dim Maxs As Integer = 0
                    For I As Integer = 0 To cList.LastRow
                        Dim G1 As Integer = CInt(cList.GetCellValueByHeader(I, "交換数"))
                        Dim G3 As Integer = CInt(cList.GetCellValueByHeader(I, "必要GP"))
                        If G1 > 0 Then
                            Maxs += G3 * G1
                        End If
                    Next

                    Helpers.DrawAlignedText(G, "必要GP = ", Fnt, New RectangleF(2, 2, 80, DispBM.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    If Maxs <= Screens.Calendar.GetCurrentGuildPoints() Then
                        Helpers.DrawAlignedText(G, Maxs.ToString("#,0"), Fnt, New RectangleF(80, 0, 60, DispBM.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        KetteiOK = True
                    Else
                        Helpers.DrawAlignedText(G, Maxs.ToString("#,0"), Fnt, New RectangleF(80, 0, 60, DispBM.Height), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                        CMSGstr = "GPが足りません"
                    End If
                Case "依頼"
                    ' Counts the panels picked in the 依頼 view; the check passes while active
                    ' requests plus picks stay within the upgrade limit, so with a limit of 5, 3
                    ' active and 3 picked, the total of 6 is drawn red and KetteiOK stays False.
                    Dim SelNum As Integer = 0
                    For I As Integer = 0 To DispBMs.Count - 1
                        If DispNouhins(I) Then SelNum += 1
                    Next
                    Dim MaxIrai As Integer = Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.依頼数)
                    Dim NowIrai As Integer = Screens.Calendar.GetActiveRequestCount()

                    Helpers.DrawAlignedText(G, "依頼数 = ", Fnt, New RectangleF(2, 2, 80, DispBM.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    If MaxIrai >= NowIrai + SelNum Then
                        Helpers.DrawAlignedText(G, CStr(NowIrai + SelNum), Fnt, New RectangleF(80, 0, 36, DispBM.Height), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                        KetteiOK = True
                    Else
                        Helpers.DrawAlignedText(G, CStr(NowIrai + SelNum), Fnt, New RectangleF(80, 0, 36, DispBM.Height), Color.Red, StringAlignment.Far, StringAlignment.Center, False)
                        CMSGstr = "依頼数が上限を超えています"
                    End If
                    Helpers.DrawAlignedText(G, " / " & CStr(MaxIrai), Fnt, New RectangleF(110, 0, 60, DispBM.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Case "納品"
                    ' DrawNouhinList fills panel 0 first, so a hidden panel 0 means no accepted
                    ' requests were drawn.
                    If Not DispBMs(0).Visible Then
                        Helpers.DrawAlignedText(G, "依頼がありません", Fnt, New RectangleF(2, 2, 280, DispBM.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End If
                Case "イベント"
                    Helpers.DrawAlignedText(G, "最も到達したリストの報酬がもらえます", Fnt, New RectangleF(2, 2, 280, DispBM.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End Select
        End Using

        DispBM.Refresh()
        Fnt.Dispose()

    End Sub

    ''' <summary>
    ''' Draws each offered request onto the panel at the same position in the collection and records
    ''' its ID in NowSel. The fields used are Counter02 kind, Counter03 place, Counter04 GP reward,
    ''' Counter05 goods, Counter06 turns and Counter08 target amount. The collection must hold no
    ''' more than 12 entries, because its position indexes the panel arrays directly; panels past
    ''' its count are left as the caller set them.
    ''' </summary>
    Private Sub DrawIraiList(Optional SelIndex As Integer = -1)
        Dim tmpS As Collection = Screens.Calendar.GetOfferedRequests()
        Dim I As Integer = 0
        Dim Fnt As New Font("MS UI Gothic", 12)
        Dim Fnt_Ttl As New Font("MS UI Gothic", 14)
        Dim Kind As GuildManager.RequestKind
        Dim Pn As Pen
        For Each Swap As EightCounterStore In tmpS
            With Swap
                NowSel(I) = .Counter01
                Using G As Graphics = Graphics.FromImage(DispBMs(I).Image)
                    ' Each redraw starts from the background behind the panel, which erases
                    ' earlier text and frames.
                    G.DrawImage(Screens.Images.GetImage("ギルド"), 0, 0, New Rectangle(DispBMs(I).Left, DispBMs(I).Top, DispBMs(I).Width, DispBMs(I).Height), GraphicsUnit.Pixel)
                    Helpers.FillTransparentRectangle(G, New Point(0, 0), New Size(DispBMs(I).Width, DispBMs(I).Height), Color.Black, 30)
                    Helpers.DrawAlignedText(G, Screens.Calendar.GetRequestKindName(CType(.Counter02, GuildManager.RequestKind)), Fnt_Ttl, New RectangleF(2, 3, 250, 24), Color.Aqua, StringAlignment.Center, StringAlignment.Center, False)
                    Helpers.DrawAlignedText(G, "報酬　" & .Counter04.ToString("#,0") & "GP", Fnt, New RectangleF(2, 30, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Helpers.DrawAlignedText(G, "期間　" & .Counter06 & "Turn", Fnt, New RectangleF(2, 50, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Kind = CType(.Counter02, GuildManager.RequestKind)
                    Select Case Kind
                        Case GuildManager.RequestKind.安売り
                            Helpers.DrawAlignedText(G, Screens.Islands.GetGoodsName(.Counter05) & "に安売りをしかけろ", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.金貨納品
                            Helpers.DrawAlignedText(G, Screens.Islands.GetPlaceName(.Counter03) & "へ金貨" & .Counter08 & "を納入", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.品物納品
                            Helpers.DrawAlignedText(G, Screens.Islands.GetPlaceName(.Counter03) & "へ" & Screens.Islands.GetGoodsName(.Counter05) & .Counter08 & "個納入", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.危険度
                            Helpers.DrawAlignedText(G, "この島の危険度を" & .Counter08 & "以下にしろ", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.流行
                            Helpers.DrawAlignedText(G, Screens.Islands.GetGoodsName(.Counter05) & "を流行させろ", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.手紙
                            Helpers.DrawAlignedText(G, Screens.Islands.GetPlaceName(.Counter03) & "へ手紙を届ける", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.資材納品
                            Helpers.DrawAlignedText(G, Screens.Islands.GetPlaceName(.Counter03) & "へ資材" & .Counter08 & "を納入", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.売上
                            Helpers.DrawAlignedText(G, Screens.Islands.GetPlaceName(.Counter03) & "で金貨" & .Counter08 & "以上を" & vbCrLf & "売り上げろ", Fnt, New RectangleF(2, 70, 250, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.海賊
                            Helpers.DrawAlignedText(G, "この島にいる海賊を討伐するか、" & vbCrLf & "移動させろ", Fnt, New RectangleF(2, 70, 250, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End Select
                    ' A gold frame marks a panel picked for acceptance; the aqua frame below marks
                    ' the hovered panel, inset by one pixel inside the 250x140 panel.
                    If DispNouhins(I) Then
                        Helpers.DrawBorder(G, ItemWidth, ItemHeight, 1, Color.Gold)
                    End If
                    If SelIndex = I Then
                        Pn = New Pen(Brushes.Aqua)
                        G.DrawRectangle(Pn, New Rectangle(1, 1, 247, 137))
                    End If
                End Using
                DispBMs(I).Visible = True
                DispBMs(I).Refresh()
            End With
            I += 1
        Next
        Fnt.Dispose()
        Fnt_Ttl.Dispose()
    End Sub

    ''' <summary>
    ''' Same layout as DrawIraiList but for accepted requests, adding progress (Counter07) and the
    ''' current danger level, and showing each panel's drop button plus a delivery button for 金貨納品,
    ''' 品物納品, 手紙 and 資材納品. Delivery buttons are only ever made visible here, so callers that need
    ''' them hidden must reset them first, as On_Ayu納品 does.
    ''' </summary>
    Private Sub DrawNouhinList(Optional SelIndex As Integer = -1)
        Dim tmpS As Collection = Screens.Calendar.GetActiveRequests()
        Dim I As Integer = 0
        Dim Fnt As New Font("MS UI Gothic", 12)
        Dim Fnt_Ttl As New Font("MS UI Gothic", 14)
        Dim Kind As GuildManager.RequestKind
        Dim Pn As Pen
        For Each Swap As EightCounterStore In tmpS
            With Swap
                NowSel(I) = .Counter01
                Using G As Graphics = Graphics.FromImage(DispBMs(I).Image)
                    G.DrawImage(Screens.Images.GetImage("ギルド"), 0, 0, New Rectangle(DispBMs(I).Left, DispBMs(I).Top, DispBMs(I).Width, DispBMs(I).Height), GraphicsUnit.Pixel)
                    Helpers.FillTransparentRectangle(G, New Point(0, 0), New Size(DispBMs(I).Width, DispBMs(I).Height), Color.Black, 30)
                    Helpers.DrawAlignedText(G, Screens.Calendar.GetRequestKindName(CType(.Counter02, GuildManager.RequestKind)), Fnt_Ttl, New RectangleF(2, 3, 250, 24), Color.Aqua, StringAlignment.Center, StringAlignment.Center, False)
                    Helpers.DrawAlignedText(G, "報酬　" & .Counter04.ToString("#,0") & "GP", Fnt, New RectangleF(2, 30, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Helpers.DrawAlignedText(G, "期間　" & .Counter06 & "Turn", Fnt, New RectangleF(2, 50, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Kind = CType(.Counter02, GuildManager.RequestKind)
                    Select Case Kind
                        Case GuildManager.RequestKind.安売り
                            Helpers.DrawAlignedText(G, Screens.Islands.GetGoodsName(.Counter05) & "を安売りをしかけろ", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.金貨納品
                            Helpers.DrawAlignedText(G, Screens.Islands.GetPlaceName(.Counter03) & "へ金貨" & .Counter08 & "を納入", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            NouhinsN(I).Visible = True
                        Case GuildManager.RequestKind.品物納品
                            Helpers.DrawAlignedText(G, Screens.Islands.GetPlaceName(.Counter03) & "へ" & Screens.Islands.GetGoodsName(.Counter05) & .Counter08 & "個納入" & vbCrLf & "現在" & .Counter07 & "個を納入", Fnt, New RectangleF(2, 70, 250, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            NouhinsN(I).Visible = True
                        Case GuildManager.RequestKind.危険度
                            Helpers.DrawAlignedText(G, Screens.Islands.GetPlaceName(.Counter03) & "の危険度を" & .Counter08 & "以下にしろ" & vbCrLf & "現在の危険度" & Screens.Islands.GetDanger(.Counter03), Fnt, New RectangleF(2, 70, 250, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.流行
                            Helpers.DrawAlignedText(G, Screens.Islands.GetGoodsName(.Counter05) & "を流行させろ", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.手紙
                            Helpers.DrawAlignedText(G, Screens.Islands.GetPlaceName(.Counter03) & "へ手紙を届ける", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            NouhinsN(I).Visible = True
                        Case GuildManager.RequestKind.資材納品
                            Helpers.DrawAlignedText(G, Screens.Islands.GetPlaceName(.Counter03) & "へ資材" & .Counter08 & "を納入", Fnt, New RectangleF(2, 70, 250, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            NouhinsN(I).Visible = True
                        Case GuildManager.RequestKind.売上
                            Helpers.DrawAlignedText(G, Screens.Islands.GetPlaceName(.Counter03) & "で金貨" & .Counter08 & "以上を" & vbCrLf & "売り上げろ(現在の売り上げ " & .Counter07 & ")", Fnt, New RectangleF(2, 70, 250, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Case GuildManager.RequestKind.海賊
                            Helpers.DrawAlignedText(G, "この島にいる海賊を討伐するか、" & vbCrLf & "移動させろ", Fnt, New RectangleF(2, 70, 250, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End Select
                    If SelIndex = I Then
                        Pn = New Pen(Brushes.Aqua)
                        G.DrawRectangle(Pn, New Rectangle(1, 1, 247, 137))
                    End If
                End Using
                DispBMs(I).Visible = True
                ' The buttons sit on the panel and are refreshed after it so they repaint on top
                ' of the redrawn image.
                Disposes(I).Visible = True
                DispBMs(I).Refresh()
                Disposes(I).Refresh()
                If NouhinsN(I).Visible Then
                    NouhinsN(I).Refresh()
                End If
            End With
            I += 1
        Next
        Fnt.Dispose()
        Fnt_Ttl.Dispose()
    End Sub

#Region "依頼処理"
    ''' <summary>
    ''' Enters the 納品 view: clears picks, IDs and per-panel buttons, hides the grid, the event board
    ''' and the 確定 button, then draws the accepted requests and the status strip. It is also called
    ''' after each delivery or drop so the changed list is shown.
    ''' </summary>
    Private Sub On_Ayu納品()
        Dim I As Integer
        Screens.DrawHeader(Disp, "ギルド")
        KetteiOK = False
        CMSGstr = ""
        cList.Visible = False
        SubMenu(1).Visible = False
        EventDisp.Visible = False
        ' Hiding every panel first leaves visible only those that DrawNouhinList fills, which
        ' DispKettei relies on through panel 0.
        For I = 0 To DispBMs.Count - 1
            DispBMs(I).Visible = False
            DispNouhins(I) = False
            NowSel(I) = 0
            Disposes(I).Visible = False
            NouhinsN(I).Visible = False
        Next
        DrawNouhinList(-1)
        DispKettei()
    End Sub

    '依頼の処理
    Private Sub On_IraiList()
        ' Enters the 依頼 view with no offers picked; unlike the 納品 view it shows 確定 so the picks
        ' can be accepted.
        Dim I As Integer
        Screens.DrawHeader(Disp, "ギルド")
        KetteiOK = False
        CMSGstr = ""
        cList.Visible = False
        EventDisp.Visible = False
        For I = 0 To DispBMs.Count - 1
            DispBMs(I).Visible = False
            DispNouhins(I) = False
            NowSel(I) = 0
            Disposes(I).Visible = False
            NouhinsN(I).Visible = False
        Next
        SubMenu(1).Visible = True
        DrawIraiList(-1)
        DispKettei()
    End Sub
#End Region
    ''' <summary>
    ''' Enters the GP交換 view: hides the panels and the event board, loads the exchange rows into the
    ''' grid with the GP交換 table layout, shows the grid only when there is at least one row, then
    ''' recomputes the cost in the status strip.
    ''' </summary>
    Private Sub On_AyuGp交換()
        Dim Lst As ArrayList
        Dim I As Integer
        Screens.DrawHeader(Disp, "ギルド")
        KetteiOK = False
        CMSGstr = ""
        SubMenu(1).Visible = True
        For I = 0 To DispBMs.Count - 1
            DispBMs(I).Visible = False
        Next
        EventDisp.Visible = False
        Lst = Screens.Calendar.BuildExchangeList()
        If Lst.Count > 0 Then
            cList.LoadGrid(Screens.Tables.GetList("GP交換"), Lst, True)
            cList.Visible = True
        End If
        DispKettei()
    End Sub

    ''' <summary>
    ''' Enters the イベント view and paints the board: when an event is running, a header with its kind,
    ''' the current points for that kind, and one 20-pixel row per reward, with 到達 in gold when the
    ''' record's third cell is not empty.
    ''' </summary>
    Private Sub On_EventKoukai()
        Dim Fnt As Font
        Dim I As Integer
        Dim Rewards As Collection
        Dim Kind As GameState.RecordKind
        Dim Row, NowPt, TopY, Col1W, Col2W As Integer
        Screens.DrawHeader(Disp, "ギルド")
        KetteiOK = False
        CMSGstr = ""
        SubMenu(1).Visible = True
        For I = 0 To DispBMs.Count - 1
            DispBMs(I).Visible = False
        Next
        cList.Visible = False
        Fnt = New Font("MS UI Gothic", 12)
        Using G As Graphics = Graphics.FromImage(EventDisp.Image)
            G.DrawImage(Screens.Images.GetImage("ギルド"), 0, 0, New Rectangle(EventDisp.Left, EventDisp.Top, EventDisp.Width, EventDisp.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(G, New Point(0, 0), New Size(EventDisp.Width, EventDisp.Height), Color.Black, 30)
            Helpers.DrawBorder(G, EventDisp.Width, EventDisp.Height, 1, Color.Gold)
            If Not Screens.Game.IsRolled Then
                Helpers.DrawAlignedText(G, "イベントは開催されていません", Fnt, New Rectangle(2, 2, EventDisp.Width - 4, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                Rewards = Screens.Game.BuildRewardTable()
                ' Rows start at y = 47, below the headings; the 450-pixel board fits 20 rows, the
                ' last at y = 427.
                TopY = 47
                Col1W = 200
                Col2W = 200
                Kind = Screens.Game.CurrentKind
                NowPt = 0
                ' Any kind other than these three leaves the current points at 0.
                Select Case Kind
                    Case GameState.RecordKind.航海
                        NowPt = Screens.Game.GetSeaPoints()
                    Case GameState.RecordKind.資材
                        NowPt = Screens.Game.GetMaterials()
                    Case GameState.RecordKind.金貨
                        NowPt = Screens.Game.GetCoins()
                End Select
                Helpers.DrawAlignedText(G, Screens.Game.GetRecordKindName(Kind) & "イベント開催中", Fnt, New Rectangle(2, 2, EventDisp.Width - 4, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                Helpers.DrawAlignedText(G, "到達条件", Fnt, New Rectangle(20, 27, Col1W, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(G, "報酬", Fnt, New Rectangle(22 + Col1W, 27, Col2W, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(G, "現在" & NowPt & "pt", Fnt, New Rectangle(22 + Col1W + Col2W, 27, Col2W, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Row = 0
                For Each Rec As CaptainRecord In Rewards
                    With Rec
                        Helpers.DrawAlignedText(G, .Cell(0), Fnt, New Rectangle(2, TopY + Row * 20, Col1W, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Helpers.DrawAlignedText(G, .Cell(1), Fnt, New RectangleF(2 + Col1W, TopY + Row * 20, Col2W, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        If .Cell(2) <> "" Then
                            Helpers.DrawAlignedText(G, "到達", Fnt, New RectangleF(2 + Col1W + Col2W, TopY + Row * 20, Col2W, 20), Color.Gold, StringAlignment.Near, StringAlignment.Center, False)
                        End If
                    End With
                    Row += 1
                Next
            End If
        End Using
        With EventDisp
            .Refresh()
            .Visible = True
        End With
        Fnt.Dispose()
        DispKettei()
    End Sub

    ''' <summary>
    ''' Public entry into the screen: opens the 依頼 view and enables Disp, which the constructor
    ''' leaves disabled and 港に戻る disables again.
    ''' </summary>
    Public Sub ShowRequests()
        Kindstr = "依頼"
        On_IraiList()
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Builds the whole control tree on Frm (the full-size background picture box, menu buttons,
    ''' exchange grid, status strip, minimap popup, event board and the 12 request panels with their
    ''' buttons) and leaves Disp disabled until ShowRequests.
    ''' </summary>
    Public Sub New(ByRef Frm As Form)
        Disp = New PictureBox
        Dim BM As New Bitmap(Frm.Width, Frm.Height)
        BM.SetResolution(96.012F, 96.012F)
        Dim DispBM_Cls() As Bitmap
        Dim ItemCol, Margin_X As Integer
        Dim IconY() As Integer
        Dim Names() As String
        Dim IconX() As Integer
        Dim ItemPanelSize_Y, ItemPanelSize_X, ItemRows, Margin_Y, Idx As Integer
        Dim I As Integer
        Using G As Graphics = Graphics.FromImage(BM)
            G.DrawImage(Screens.Images.GetImage("ギルド"), 0, 0, New Rectangle(0, 0, BM.Width, BM.Height), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(Frm.Width, Frm.Height)
            .Image = BM
            .Enabled = False
            .Visible = True
        End With
        Frm.Controls.Add(Disp)

        ' Parallel arrays by SubMenu index: icon cell coordinates, and the text that becomes each
        ' button's Tag and matches the cases in OnDispZentai.
        IconX = New Integer() {7, 7, 0, 0, 0, 0, 0, 0}
        IconY = New Integer() {1, 0, 0, 2, 1, 3, 4, 6}
        Names = New String() {"港に戻る", "確定", "依頼", "納品", "入会", "GP交換", "アルバイト", "イベント"}

        SubMenu(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.画像, 0)
        With SubMenu(0)
            .SetupImages(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, IconX(0), IconY(0), Names(0))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = Names(0)
            AddHandler SubMenu(0).ButtonClick, AddressOf OnDispZentai
        End With
        Disp.Controls.Add(SubMenu(0))

        SubMenu(1) = New MenuButton(New Point(1010, 600), New Size(100, 25), MenuButton.ButtonStyle.画像, 0)
        With SubMenu(1)
            .SetupImages(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, IconX(1), IconY(1), Names(1))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = Names(1)
            AddHandler SubMenu(1).ButtonClick, AddressOf OnDispZentai
        End With
        Disp.Controls.Add(SubMenu(1))

        ' The top-row view buttons 2 to 7 are spaced 120 pixels apart, from x = 340 for index 2 to
        ' x = 940 for index 7.
        For Idx = 2 To 7
            SubMenu(Idx) = New MenuButton(New Point(100 + Idx * 120, 80), New Size(100, 25), MenuButton.ButtonStyle.画像, 0)
            With SubMenu(Idx)
                .SetupImages(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, IconX(Idx), IconY(Idx), Names(Idx))
                .Visible = True
                .Enabled = True
                .Tag = Names(Idx)
                AddHandler SubMenu(Idx).ButtonClick, AddressOf OnDispZentai
                .AllowDrop = True
            End With
            Disp.Controls.Add(SubMenu(Idx))
        Next

        cList = New GraphicalGridControl(New Point(350, 120), Disp.Image, False)
        With cList
            .CheckEnabled = False
            .MultiSelect = True
            .RowHeight = 21
            .VisibleRows = 21
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
        End With
        Disp.Controls.Add(cList)

        DispBM = New PictureBox
        With DispBM
            .Location = New Point(500, 600)
            .Size = New Size(500, 25)
            .Image = New Bitmap(.Size.Width, .Size.Height)
            .Visible = True
            .AllowDrop = True
        End With
        Disp.Controls.Add(DispBM)

        DispMsgBM = New PictureBox
        With DispMsgBM
            .Location = New Point(500, 200)
            .Size = New Size(250, 150)
            .Image = New Bitmap(.Size.Width, .Size.Height)
            .Visible = False
            .AllowDrop = True
        End With
        Disp.Controls.Add(DispMsgBM)

        EventDisp = New PictureBox
        With EventDisp
            .Location = New Point(420, 120)
            .Size = New Size(600, 450)
            .Image = New Bitmap(.Size.Width, .Size.Height)
            .Visible = False
        End With
        Disp.Controls.Add(EventDisp)

        ReDim DispBM_Cls(DispBMs.Count - 1)
        ItemPanelSize_X = 250
        ItemPanelSize_Y = 140
        ItemCol = 4
        ItemRows = 1 + (DispBMs.Count - 2) \ ItemCol
        Margin_X = 20
        Margin_Y = 20
        For I = 0 To DispBMs.Count - 1
            DispBMs(I) = New PictureBox
            With DispBMs(I)
                ' Centers the 4-column block horizontally and stacks the rows 160 pixels apart
                ' from y = 125; on a 1280-wide form the left margin is (1280 - 1000 - 60) \ 2 =
                ' 110, so panel 5 (column 1, row 1) sits at (380, 285).
                .Location = New Point((Disp.Width - ItemCol * ItemPanelSize_X - (ItemCol - 1) * Margin_X) \ 2 + (I Mod ItemCol) * (ItemPanelSize_X + Margin_X), 125 + (I \ ItemCol) * (ItemPanelSize_Y + Margin_Y))
                .Size = New Size(ItemPanelSize_X, ItemPanelSize_Y)
                ' Tag holds the panel index that the mouse handlers read back.
                .Tag = I
                .Visible = True
                DispBM_Cls(I) = New Bitmap(.Width, .Height)
                DispBM_Cls(I).SetResolution(96.012F, 96.012F)
                .Image = DispBM_Cls(I)
                AddHandler .MouseEnter, AddressOf OnMouseEnter
                AddHandler .MouseLeave, AddressOf OnMouseLeave
                AddHandler .MouseUp, AddressOf OnMouseEvent
            End With
            Disp.Controls.Add(DispBMs(I))
        Next

        For I = 0 To DispBMs.Count - 1
            ' The buttons sit near the panel's lower edge, drop at x = 60 and delivery at x = 140;
            ' each is 25 pixels high, so both end at y = 138 inside the 140-pixel panel.
            Disposes(I) = New MenuButton(New Point(60, 113), New Size(50, 25), MenuButton.ButtonStyle.画像, 0)
            With Disposes(I)
                ' The click handlers treat their string argument as the panel index, consistent
                ' with the CStr(I) given here.
                .SetupImages(DispBMs(I).Image, Screens.Images.GetImage("破棄base"), Screens.Images.GetImage("破棄over"), 50, 25, 0, 0, CStr(I))
                .Tag = I
                .Visible = True
                .Enabled = True
                AddHandler .ButtonClick, AddressOf OnDispHaki
            End With
            DispBMs(I).Controls.Add(Disposes(I))

            NouhinsN(I) = New MenuButton(New Point(140, 113), New Size(50, 25), MenuButton.ButtonStyle.画像, 0)
            With NouhinsN(I)
                .SetupImages(DispBMs(I).Image, Screens.Images.GetImage("納品base"), Screens.Images.GetImage("納品over"), 50, 25, 0, 0, CStr(I))
                .Tag = I
                .Visible = True
                .Enabled = True
                AddHandler .ButtonClick, AddressOf OnDispIraiKTI
            End With
            DispBMs(I).Controls.Add(NouhinsN(I))
        Next
    End Sub

    ''' <summary>
    ''' Settles the accepted request on panel e. 金貨納品 and 資材納品 need the full amount in hand, and
    ''' every kind handled here needs Screens.Game.ShipCount to equal the request's place
    ''' (Counter03); success pays, awards Counter04 GP and removes the request. Kinds with no case
    ''' here show an empty message and change nothing.
    ''' </summary>
    Private Sub OnDispIraiKTI(ByVal e As String) '納品の処理
        Dim tmp As EightCounterStore = Screens.Calendar.GetRequest(NowSel(CInt(e)))
        Dim DispOK, ReDisp As Boolean
        Dim MSG As String
        Dim SetItm As GuildManager.RequestKind = CType(tmp.Counter02, GuildManager.RequestKind)
        DispOK = False
        MSG = ""
        ReDisp = False
        Dim Had As Integer
        With tmp
            Select Case SetItm
                Case GuildManager.RequestKind.金貨納品
                    If .Counter08 <= Screens.Game.Gold AndAlso .Counter03 = Screens.Game.ShipCount Then
                        Screens.Game.SpendGold(.Counter08)
                        Screens.Calendar.UpdateCurrentTerritory(.Counter04)
                        DispOK = True
                        MSG = "金貨を納品しました(" & .Counter04 & "GP獲得)"
                    Else
                        If .Counter08 > Screens.Game.Gold Then MSG = "金貨が足りません"
                        If .Counter03 <> Screens.Game.ShipCount Then MSG = Helpers.JoinLines(MSG, "")
                    End If
                Case GuildManager.RequestKind.資材納品
                    If .Counter08 <= Screens.Game.Supplies AndAlso .Counter03 = Screens.Game.ShipCount Then
                        Screens.Game.UseSupplies(.Counter08)
                        Screens.Calendar.UpdateCurrentTerritory(.Counter04)
                        DispOK = True
                        MSG = "資材を納品しました(" & .Counter04 & "GP獲得)"
                    Else
                        If .Counter08 > Screens.Game.Supplies Then MSG = "資材が足りません"
                        If .Counter03 <> Screens.Game.ShipCount Then MSG = Helpers.JoinLines(MSG, "")
                    End If
                Case GuildManager.RequestKind.手紙
                    If .Counter03 = Screens.Game.ShipCount Then
                        Screens.Calendar.UpdateCurrentTerritory(.Counter04)
                        DispOK = True
                        MSG = "手紙を届けました(" & .Counter04 & "GP獲得)"
                    Else
                        MSG = Helpers.JoinLines(MSG, "")
                    End If
                ' 品物納品 can be settled in parts: with a target of 10, 4 already delivered and 3 in
                ' stock, all 3 are taken, Counter07 becomes 7 and 3 remain; with 8 in stock only
                ' 10 - 4 = 6 are taken and the request completes.
                Case GuildManager.RequestKind.品物納品
                    Had = Screens.TradeGoods.GetStock(.Counter05)
                    If .Counter03 = Screens.Game.ShipCount Then
                        If Had + .Counter07 >= .Counter08 Then
                            Screens.TradeGoods.RemoveStock(.Counter05, .Counter08 - .Counter07)
                            Screens.Calendar.UpdateCurrentTerritory(.Counter04)
                            DispOK = True
                            MSG = Screens.Islands.GetGoodsName(.Counter05) & "を" & .Counter08 - .Counter07 & "個納品しました(" & .Counter04 & "GP獲得)"
                        Else
                            Screens.TradeGoods.RemoveStock(.Counter05, Had)
                            .Counter07 += Had
                            MSG = Screens.Islands.GetGoodsName(.Counter05) & "を" & Had & "個納品しました(あと" & .Counter08 - .Counter07 & "個)"
                            ReDisp = True
                        End If
                    Else
                        MSG = Helpers.JoinLines(MSG, "")
                    End If
            End Select
        End With
        ' The result message is shown before the list changes, so the panel still shows the
        ' request while the message is read.
        OnCMSG(MSG, False)
        If DispOK Then
            ' Removal uses the ID stored for the panel, which DrawNouhinList set when the panel
            ' was drawn.
            Screens.Calendar.RemoveActiveRequest(NowSel(CInt(e)))
            Screens.Calendar.RetreatCurrentRequest()
            Call On_Ayu納品()
        End If
        ' A partial delivery redraws the view so the new progress count appears.
        If ReDisp Then Call On_Ayu納品()
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then removes the panel's accepted request, lets the calendar handle
    ''' the drop and redraws the 納品 view.
    ''' </summary>
    Private Sub OnDispHaki(ByVal e As String) '破棄の処理
        If OnCMSG("依頼を破棄しますか？", False) Then
            Screens.Calendar.RemoveActiveRequest(NowSel(CInt(e)))
            Screens.Calendar.HandleDroppedRequest()
            Call On_Ayu納品()
        End If
    End Sub

    ''' <summary>
    ''' Handles every menu button by its text. Clicks are ignored while Disp is hidden or disabled,
    ''' which covers the time a dialog is open and the time after 港に戻る.
    ''' </summary>
    Private Sub OnDispZentai(ByVal e As String) '全体
        If Not Disp.Visible Then Exit Sub
        If Not Disp.Enabled Then Exit Sub
        ' Any click dismisses the minimap popup so it cannot linger over another view.
        If DispMsgBM.Visible Then DispMsgBM.Visible = False

        Dim ChangNum, Changs As Integer
        Dim DecCan As Integer
        Dim I, Val1, Val2 As Integer
        Dim StrA As String
        Dim AllHPSpdB As GuildManager.ExchangeKind

        Select Case e
            Case "港に戻る"
                Disp.Enabled = False
                RaiseEvent ReturnRequested()
            Case "確定"
                ' KetteiOK comes from the last DispKettei run, so it reflects the current picks or
                ' grid counts.
                If KetteiOK = False Then Exit Sub

                Select Case Kindstr
                    Case "依頼"
                        ' Each picked panel's offer is activated by its ID; On_IraiList then
                        ' clears the picks and redraws the offers.
                        ChangNum = 0
                        For I = 0 To DispBMs.Count - 1
                            If DispNouhins(I) Then
                                Screens.Calendar.ActivateOffer(NowSel(I))
                                ChangNum += 1
                            End If
                        Next
                        Call OnCMSG(ChangNum & "個の依頼を請けました", False)
                        Call On_IraiList()

                    Case "GP交換"
                        StrA = ""
                        ' The ship level is read before and after all exchanges so one extra line
                        ' can report the total rise; a change from 3 to 5 adds 造船Lv5(+2)になりました.
                        Val1 = Screens.TradeGoods.GetShipLevel()
                        For I = 0 To cList.LastRow
                            Changs = CInt(cList.GetCellValueByHeader(I, "交換数")) '選択数
                            If Changs > 0 Then
                                DecCan = CInt(cList.GetCellValueByHeader(I, "ID"))
                                AllHPSpdB = CType(CInt(cList.GetCellValueByHeader(I, "GuildItemType")), GuildManager.ExchangeKind)
                                ' The text each exchange returns becomes one line of the summary
                                ' dialog.
                                StrA = Helpers.JoinLines(StrA, Screens.Calendar.Exchange(AllHPSpdB, DecCan, Changs))
                            End If

                        Next
                        Val2 = Screens.TradeGoods.GetShipLevel()

                        If Val1 <> Val2 Then
                            StrA = Helpers.JoinLines(StrA, "造船Lv" & Val2 & "(+" & Val2 - Val1 & ")になりました")
                        End If
                        Call OnCMSG(StrA, False)
                        Call On_AyuGp交換()
                End Select

            Case "依頼"
                Kindstr = e
                Call On_IraiList()
            Case "納品"
                Kindstr = e
                Call On_Ayu納品()
            Case "イベント"
                Kindstr = e
                Call On_EventKoukai()
            Case "アルバイト"
                ' Pay is 25 gold per remaining action point, so 8 points give 200; on confirmation
                ' all points are spent and the header is redrawn to show the new totals.
                Dim Sum As Integer = Screens.Game.ActionPoints * 25
                If OnCMSG("全ての行動力を労働で消費します" & vbCrLf & "貰える金貨" & Sum, True) Then
                    Screens.Game.AddGold(Sum)
                    Screens.Game.ConsumeActionPoints(Screens.Game.ActionPoints, False)
                    Screens.Sounds.Play("お金")
                    Screens.DrawHeader(Disp, "ギルド")
                End If
            Case "入会"
                Dim StrsS As ArrayList = Screens.Calendar.BuildRegionRows()
                Dim Selected As Integer = 0
                ' The fee is the level reward for the day after the current one; the conversion
                ' rate falls 5 points per day from 100 with a floor of 50, and the next rate shown
                ' is 5 lower with the same floor: day 4 gives 80⇒75, day 9 gives 55⇒50, and day 10
                ' or later gives 50⇒50.
                Dim SHIYO As Integer = Screens.Calendar.GetCurrentDay()
                Dim NeedG As Integer = Screens.Calendar.GetLevelReward(SHIYO + 1)
                Dim Num1, Num2 As Integer

                Num1 = 100 - SHIYO * 5
                If Num1 < 50 Then Num1 = 50
                Num2 = Num1 - 5
                If Num2 < 50 Then Num2 = 50

                Dim ErrMsg As String = "どのギルドに入会しますか？(入会料" & NeedG & "、手数料のGP変換率" & Num1 & "⇒" & Num2 & "%)" & vbCrLf & "受けている依頼はすべて破棄されます"

                ' The guild list is offered only when the fee is affordable; on confirmation the
                ' chosen value goes to AdvanceTurn, and the screen disables itself before asking
                ' to return.
                If Screens.Game.Gold >= NeedG Then
                    If OnCMSG(ErrMsg, StrsS, "ギルドリスト", Selected) Then
                        Screens.Game.SpendGold(NeedG)
                        Screens.Sounds.Play("お金")
                        Screens.Calendar.AdvanceTurn(Selected)
                        Disp.Enabled = False
                        RaiseEvent ReturnRequested()

                    End If
                Else
                    Call OnCMSG("ギルドの変更には入会料" & NeedG & "が必要です", False)
                End If
            Case "GP交換"
                Kindstr = e
                Call On_AyuGp交換()
        End Select

    End Sub

    ''' <summary>
    ''' Runs on the overlay's Closed event and releases the wait loop in OnCMSG; it does not look at
    ''' the answer, which OnCMSG reads afterward with IsConfirmed.
    ''' </summary>
    Private Sub cMSG_はい() Handles cMSG.Closed
        Kettei = False
    End Sub
    ''' <summary>
    ''' Clicking column 4 of a grid row raises its 交換数 and column 3 lowers it, never below 0. 造船木製
    ''' and 造船金属 rows switch only between 0 and 1; other kinds have no upper limit here, and the GP
    ''' total in DispKettei is what gates 確定.
    ''' </summary>
    Private Sub On_KomokuC(ByVal index As Integer, ByVal Col As Integer) Handles cList.RowSelected
        Dim ID As GuildManager.ExchangeKind = CType(CInt(cList.GetCellValueByHeader(index, "GuildItemType")), GuildManager.ExchangeKind)
        Dim SLD As Integer = CInt(cList.GetCellValueByHeader(index, "ID"))
        Dim SLT As Integer = CInt(cList.GetCellValueByHeader(index, "交換数"))
        If Col = 4 Then
            Select Case ID
                Case GuildManager.ExchangeKind.造船木製, GuildManager.ExchangeKind.造船金属
                    If SLT = 0 Then
                        ' The count is read by the 交換数 header but written by column index 5, so
                        ' the GP交換 table must keep 交換数 as column 5.
                        cList.SetCellValue(index, 5, CType(1, String))
                        DispKettei()
                    End If
                Case Else
                    cList.SetCellValue(index, 5, CType(SLT + 1, String))
                    DispKettei()

            End Select
        ElseIf Col = 3 Then
            Select Case ID
                Case GuildManager.ExchangeKind.造船木製, GuildManager.ExchangeKind.造船金属
                    If SLT > 0 Then
                        cList.SetCellValue(index, 5, CType(0, String))
                        DispKettei()
                    End If
                Case Else
                    If SLT > 0 Then
                        cList.SetCellValue(index, 5, CType(SLT - 1, String))
                        DispKettei()
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Releasing the mouse on a panel toggles its pick in the 依頼 view only, then redraws the offers
    ''' without a hover frame and rechecks the limit.
    ''' </summary>
    Private Sub OnMouseEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim NumS As Integer = CInt(CType(sender, PictureBox).Tag)
        If Kindstr = "依頼" Then
            DispNouhins(NumS) = Not DispNouhins(NumS)
            Call DrawIraiList(-1)
            Call DispKettei()
        End If
    End Sub
    ''' <summary>
    ''' In the 依頼 view this walks the offered requests to the one at the panel's position, in the
    ''' same order DrawIraiList uses, and shows its minimap popup before drawing the hover frame; in
    ''' every other view it only redraws the 納品 list with the frame.
    ''' </summary>
    Private Sub OnMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim CNum As Integer
        Dim NumS As Integer = CInt(CType(sender, PictureBox).Tag)
        CNum = 0
        If Kindstr = "依頼" Then
            For Each Swp As EightCounterStore In Screens.Calendar.GetOfferedRequests()
                If CNum = NumS Then
                    DispMsgDraw(NumS, Swp.Counter03, CType(Swp.Counter02, GuildManager.RequestKind), Swp.Counter05)
                    Exit For
                End If
                CNum += 1
            Next
            DrawIraiList(NumS)
        Else
            DrawNouhinList(NumS)
        End If
    End Sub
    ''' <summary>
    ''' Hides the popup and redraws the current list without a hover frame.
    ''' </summary>
    Private Sub OnMouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim NumS As Integer = CInt(CType(sender, PictureBox).Tag)
        DispMsgBM.Visible = False
        If Kindstr = "依頼" Then
            DrawIraiList(-1)
        Else
            DrawNouhinList(-1)
        End If
    End Sub
End Class
