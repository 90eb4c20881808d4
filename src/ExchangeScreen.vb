''' <summary>
''' Runs a full-form screen where the player spends Renown, shown as AP, on rows of a selectable
''' grid, then raises BackRequested to leave. The constructor builds a picture box over the form
''' holding two menu buttons, the grid and a summary strip, but leaves it disabled until ResetScreen
''' loads the grid from Screens.Game.BuildUpgradeList and re-enables it. Row clicks change per-row
''' counts, and each change calls Redraw_Catalog, which totals the cost and sets the shared
''' CommandMode and CommandStatus that the confirm key later reads. aMSG shows a modal yes/no
''' overlay by pumping messages until the overlay's Closed event clears msgEnd.
''' </summary>
Public Class ExchangeScreen

    Public Delegate Sub BackHandler()
    Public Delegate Sub BeforeDialogHandler()
    Public Delegate Sub AfterDialogHandler()

    Public Event BackRequested As BackHandler
    Public Event BeforeDialog As BeforeDialogHandler
    Public Event AfterDialog As AfterDialogHandler

    ''' <summary>
    ''' Root surface for every child control; its Enabled flag is what コマンド処理 checks to ignore
    ''' clicks while a dialog is open or after leaving.
    ''' </summary>
    Private WithEvents Disp As New PictureBox
    '交換品選択リスト
    Private WithEvents cList As GraphicalGridControl
    ''' <summary>
    ''' Summary strip showing the total cost; it is painted into its own bitmap by Redraw_Catalog.
    ''' </summary>
    Private catlead As PictureBox
    ''' <summary>
    ''' Index 0 is the back button and index 1 the confirm button, matching the parallel arrays in
    ''' New.
    ''' </summary>
    Private cButtons(1) As MenuButton

    ''' <summary>
    ''' Recreated for every dialog and set to Nothing afterwards; WithEvents lets ACCMSG_Select
    ''' receive its Closed event.
    ''' </summary>
    Private WithEvents cMSG As DialogOverlay

    ''' <summary>
    ''' True while a dialog is open; the wait loop in aMSG spins until ACCMSG_Select sets it to
    ''' False.
    ''' </summary>
    Private msgEnd As Boolean = False
    ''' <summary>
    ''' True only when the last Redraw_Catalog pass found a positive total that Renown covers.
    ''' </summary>
    Private CommandMode As Boolean = False
    Private CommandStatus As String = ""


    ''' <summary>
    ''' Blocks the caller until the user closes the dialog and returns the overlay's IsConfirmed.
    ''' BeforeDialog and AfterDialog bracket the whole wait, and Disp stays disabled throughout.
    ''' </summary>
    Private Function aMSG(ByVal tMSG As String, ByVal Animation As Boolean) As Boolean
        Disp.Enabled = False
        RaiseEvent BeforeDialog()

        Dim tempimg As Bitmap
        Dim mpos As Point
        Dim msize As Size

        msize = New Size(640, 480)
        ' Centres the 640x480 box; for example, a 1280x720 Disp gives mpos (320, 120).
        mpos.X = (Disp.Width - msize.Width) \ 2
        mpos.Y = (Disp.Height - msize.Height) \ 2

        ' The dialog background is a snapshot of the current screen, darkened and gold-bordered
        ' only inside the dialog rectangle.
        tempimg = ControlCapture.CaptureToBitmap(Me.Disp)
        Helpers.OverlayColorRectangle(tempimg, mpos, msize, Color.Black, 50)
        Helpers.DrawBitmapBorder(tempimg, mpos, msize, Color.Gold, 1)

        ' Set before the overlay is created, so a Closed event raised at any point afterwards ends
        ' the loop below.
        msgEnd = True
        cMSG = New DialogOverlay(Screens.MainForm, mpos, msize, tempimg, "はい", "いいえ")
        cMSG.ShowMessage(tMSG, Animation, False, 10, "")

        Application.DoEvents()
        ' Polling every 100 ms while pumping messages keeps the UI responsive while this method
        ' waits.
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While msgEnd

        Application.DoEvents()
        ' The result is read before the overlay is released and dropped.
        aMSG = cMSG.IsConfirmed

        tempimg.Dispose()
        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing

        RaiseEvent AfterDialog()
        Disp.Enabled = True

        Return aMSG
    End Function

    ''' <summary>
    ''' Repaints the strip from scratch. The 埠頭 image is copied from the strip's own position, so
    ''' the strip blends with the Disp background drawn from the same image.
    ''' </summary>
    Private Sub Redraw_Catalog()
        Dim f As Font = New Font("MS UI Gothic", 12)

        ' Cleared first so that confirming is allowed only when this pass proves the total is
        ' affordable.
        CommandMode = False

        Using g As Graphics = Graphics.FromImage(catlead.Image)
            g.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(catlead.Left, catlead.Top, catlead.Width, catlead.Height), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(catlead.Width, catlead.Height), Color.Black, 30)
            Helpers.DrawBorder(g, catlead.Width, catlead.Height, 1, Color.Gold)


            If cList.Visible Then
                Dim mCount As Integer = 0
                Dim pCount As Integer
                ' Sums 必要AP times 交換数 over every row; for example, rows at 30 AP x2 and 50 AP x1
                ' give 110.
                For tnt As Integer = 0 To cList.LastRow
                    pCount = CInt(cList.GetCellValueByHeader(tnt, "交換数"))
                    If pCount > 0 Then
                        mCount += CInt(cList.GetCellValueByHeader(tnt, "必要AP")) * pCount
                    End If
                Next

                Helpers.DrawAlignedText(g, "消費AP = ", f, New RectangleF(1, 1, CSng(catlead.Width), CSng(catlead.Height)), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                If mCount > 0 Then
                    ' An affordable total is drawn white and enables confirming; a larger one is
                    ' drawn red and leaves CommandMode False.
                    If Screens.Game.Renown >= mCount Then
                        CommandMode = True
                        Helpers.DrawAlignedText(g, CStr(mCount), f, New RectangleF(80, 1, CSng(catlead.Width), CSng(catlead.Height)), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Else
                        Helpers.DrawAlignedText(g, CStr(mCount), f, New RectangleF(80, 1, CSng(catlead.Width), CSng(catlead.Height)), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                    End If
                Else
                    Helpers.DrawAlignedText(g, CStr(mCount), f, New RectangleF(80, 1, CSng(catlead.Width), CSng(catlead.Height)), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    CommandStatus = "交換品を選択してください"
                End If
            Else
                ' A hidden grid means SetACCdataForList found nothing to offer.
                Helpers.DrawAlignedText(g, "交換品がありません", f, New RectangleF(1, 1, CSng(catlead.Width), CSng(catlead.Height)), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                CommandStatus = "交換品がありません"
            End If
        End Using

        catlead.Refresh()
        f.Dispose()
    End Sub

    Private Sub SetACCdataForList()
        Dim temp As Collections.ArrayList = Screens.Game.BuildUpgradeList()
        Dim tc As Collection

        ' An empty list hides the grid instead of loading it, which Redraw_Catalog reports as
        ' having nothing to exchange.
        If temp.Count > 0 Then
            tc = Screens.Tables.GetCollection("AP交換")
            cList.LoadGrid(tc, temp, True)
            cList.Visible = True
        Else
            cList.Visible = False
        End If
        Call Redraw_Catalog()
    End Sub

    ''' <summary>
    ''' Clears the confirm state, reloads the grid, and is the step that enables Disp, which New
    ''' leaves disabled.
    ''' </summary>
    Public Sub ResetScreen()
        Call Screens.DrawHeader(Disp, "")
        Me.CommandMode = False
        Me.CommandStatus = ""
        Call Me.SetACCdataForList()

        Call Disp.BringToFront()
        Disp.Enabled = True
    End Sub

    Public Sub New(ByRef tForm As Form)
        Dim blankbox As Bitmap = New Bitmap(tForm.Width, tForm.Height)
        blankbox.SetResolution(96.012F, 96.012F)
        Using g As Graphics = Graphics.FromImage(blankbox)
            g.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(0, 0, blankbox.Width, blankbox.Height), GraphicsUnit.Pixel)
        End Using


        ' These three arrays are parallel per button. The key texts become button captions and
        ' Tags and are the cases matched in コマンド処理.
        Dim AP交換制限() As Integer = {&H7, &H7}
        Dim AP交換pms() As Integer = {1, 0}
        Dim AP交換キー() As String = {"港に戻る", "確定"}


        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(tForm.Width, tForm.Height)
            .Image = blankbox
            .Enabled = False
            .Visible = True
        End With
        tForm.Controls.Add(Disp)

        cButtons(0) = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.高さ25四角, 0)
        With cButtons(0)
            Call .SetImages(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"),
                             100, 25, AP交換制限(0), AP交換pms(0), AP交換キー(0))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = AP交換キー(0)
            AddHandler cButtons(0).ButtonClick, AddressOf コマンド処理
        End With
        Disp.Controls.Add(cButtons(0))

        cButtons(1) = New MenuButton(New Point(1010, 600), New Size(100, 25), MenuButton.ButtonStyle.高さ25四角, 0)
        With cButtons(1)
            Call .SetImages(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"),
                             100, 25, AP交換制限(1), AP交換pms(1), AP交換キー(1))
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = AP交換キー(1)
            AddHandler cButtons(1).ButtonClick, AddressOf コマンド処理
        End With
        Disp.Controls.Add(cButtons(1))

        ' The grid is drawn over Disp's background image, and its per-row counts are what the rest
        ' of this class reads and writes.
        Me.cList = New GraphicalGridControl(New Point(350, 120), Disp.Image, False)
        With cList
            .CheckEnabled = False
            .MultiSelect = True
            .RowHeight = 21
            .VisibleRows = 21
            Call .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
        End With
        Disp.Controls.Add(cList)

        catlead = New PictureBox
        With catlead
            .Location = New Point(500, 600)
            .Size = New Size(500, 25)
            ' Backing bitmap sized to the strip; Redraw_Catalog draws into it through
            ' catlead.Image.
            Dim tempimg As Bitmap = New Bitmap(CInt(.Size.Width), CInt(.Size.Height))
            .Image = tempimg
            .Visible = True
            .AllowDrop = True
        End With
        Disp.Controls.Add(catlead)
    End Sub

    ''' <summary>
    ''' Handles both menu buttons and ignores clicks while Disp is hidden or disabled.
    ''' </summary>
    Private Sub コマンド処理(ByVal tKey As String)
        If Disp.Visible = False Then
            Exit Sub
        End If

        If Disp.Enabled = False Then
            Exit Sub
        End If

        Select Case tKey
            Case "港に戻る"
                Disp.Enabled = False
                RaiseEvent BackRequested()

            Case "確定"
                If Me.CommandMode Then
                    '消費AP分の選択品を購入する
                    Dim tp As Integer = 0
                    Dim tIsError As Boolean = False

                    ' Recomputes each row's cost from FindUpgradeValue times the count rather than
                    ' from the grid's 必要AP, then checks Renown again before deducting it row by
                    ' row.
                    For tnt As Integer = 0 To cList.LastRow
                        Dim tpm As Integer = CInt(cList.GetCellValueByHeader(tnt, "交換数"))
                        If tpm > 0 Then
                            Dim tnum As Integer = CInt(cList.GetCellValueByHeader(tnt, "ID"))
                            Dim tk As GameState.UpgradeKind = CType(CInt(cList.GetCellValueByHeader(tnt, "ExpantionType")), GameState.UpgradeKind)
                            Dim tv As Integer = Screens.Game.FindUpgradeValue(tk, tnum) * tpm
                            If tv <= (Screens.Game.Renown) Then
                                '正常購入した
                                tp += tv

                                Call Screens.Game.RemoveRenown(tv)
                                ' The eight listed kinds are incremented once through
                                ' IncrementUpgrade; row clicks cap their count at 1. Every other
                                ' kind goes to Screens.Ships with its count.
                                Select Case tk
                                    Case GameState.UpgradeKind.労, GameState.UpgradeKind.美, GameState.UpgradeKind.学, GameState.UpgradeKind.働, GameState.UpgradeKind.運, GameState.UpgradeKind.銀, GameState.UpgradeKind.統, GameState.UpgradeKind.士
                                        Call Screens.Game.IncrementUpgrade(tk)

                                    Case Else
                                        Call Screens.Ships.AddItem(tk, tnum, tpm)

                                End Select
                            Else
                                'APが足りなくなった（ありえない処理）
                                tIsError = True
                                ' Stops at the first unaffordable row; purchases from earlier rows
                                ' are not undone.
                                Exit For
                            End If
                        End If
                    Next
                    Dim tresult As String = CStr(tp) + "APを消費しました"
                    If tIsError Then
                        tresult += vbCrLf + "消費APがおかしいので処理を中止しました"
                    End If
                    Call Me.aMSG(tresult, False)

                    ' After the result message, the screen always leaves through BackRequested.
                    Disp.Enabled = False
                    RaiseEvent BackRequested()
                Else
                    ' When confirming is not allowed, the user sees CommandStatus as last set by
                    ' Redraw_Catalog or ResetScreen.
                    Call Me.aMSG(CommandStatus, False)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Ends the wait loop in aMSG.
    ''' </summary>
    Private Sub ACCMSG_Select() Handles cMSG.Closed
        msgEnd = False
    End Sub

    ''' <summary>
    ''' tcost holds the row's 交換数 value and tcount its ID value. Button key 3 raises the count and
    ''' key 2 lowers it, writing to column index 4.
    ''' </summary>
    Private Sub cList_アイテムクリック時(ByVal tKey As Integer, ByVal tButtonKey As Integer) Handles cList.RowSelected
        Dim tcost As Integer = CInt(cList.GetCellValueByHeader(tKey, "交換数"))
        Dim tcount As Integer = CInt(cList.GetCellValueByHeader(tKey, "ID"))
        Dim tKind As GameState.UpgradeKind = CType(CInt(cList.GetCellValueByHeader(tKey, "ExpantionType")), GameState.UpgradeKind)

        Select Case tButtonKey
            Case 3
                Select Case tKind
                    Case GameState.UpgradeKind.労, GameState.UpgradeKind.美, GameState.UpgradeKind.学, GameState.UpgradeKind.働, GameState.UpgradeKind.運, GameState.UpgradeKind.銀, GameState.UpgradeKind.統, GameState.UpgradeKind.士
                        ' The listed kinds can only go from 0 to 1.
                        If tcost = 0 Then
                            Call cList.SetCellValue(tKey, 4, CStr(1))
                            Call Redraw_Catalog()
                        End If
                    Case Else
                        ' Other kinds rise while the current count is at most the ID value; for
                        ' example, an ID of 3 allows counts up to 4.
                        If tcost <= tcount Then
                            Call cList.SetCellValue(tKey, 4, CStr(tcost + 1))
                            Call Redraw_Catalog()
                        End If
                End Select

            Case 2
                ' Decreasing stops at 0, so counts never go negative.
                If tcost > 0 Then
                    Call cList.SetCellValue(tKey, 4, CStr(tcost - 1))
                    Call Redraw_Catalog()
                End If
        End Select
    End Sub
End Class
