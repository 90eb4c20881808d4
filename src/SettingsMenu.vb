' Builds a settings screen as a full-size PictureBox laid over the host form, with sliders for BGM
' and SE volume, a sound-test button, option check boxes and a return button, all painted onto one
' shared bitmap. The constructor builds everything with the screen disabled. LoadSettings then
' copies the stored values from Screens.Settings into the controls, and brings the screen to the
' front and enables it. Each control's change handler writes its value straight back to
' Screens.Settings, and the volume sliders also push it to Screens.Sounds and to a number label.
' The return button disables the screen and raises ReturnRequested so the owner can switch away.
Partial Public Class SettingsMenu
    Public Event ReturnRequested As ReturnRequestedHandler 'コンフィグコントロールを終了させる
    Private WithEvents Disp As PictureBox 'Formを操作することなくコンフィグ画面を表示
    Private WithEvents cPort As ImageButton
    Private WithEvents cBGM, cSE As SliderControl
    Private WithEvents cPlay As ImageButton
    Private WithEvents cAutoSave1, cAutoSave2 As MenuButton
    Private WithEvents cAutoCoin, cShowDropProduct As MenuButton
    ''' <summary>
    ''' Number labels beside the BGM and SE sliders; only the slider handlers change their text
    ''' after construction.
    ''' </summary>
    Private log1, log2 As Label
    Private WithEvents cmdMenu As MenuButton
    ''' <summary>
    ''' Must run before the screen is usable, because Disp starts disabled and the return button
    ''' disables it again.
    ''' </summary>
    Public Sub LoadSettings()
        With Screens.Settings
            ' CInt and CBool throw if a stored value cannot be converted, so these settings
            ' entries must hold numbers or booleans, or text that converts to them.
            cBGM.Value = CInt(!bgm)
            cSE.Value = CInt(!se)
            If CBool(!autosave1) Then
                cAutoSave1.Checked = True
            Else
                cAutoSave1.Checked = False
            End If
            ' cAutoSave2 is loaded like the others even though the constructor leaves it hidden.
            If CBool(!autosave2) Then
                cAutoSave2.Checked = True
            Else
                cAutoSave2.Checked = False
            End If
            If CBool(!autocoin) Then
                cAutoCoin.Checked = True
            Else
                cAutoCoin.Checked = False
            End If
            If CBool(!showdropproduct) Then
                cShowDropProduct.Checked = True
            Else
                cShowDropProduct.Checked = False
            End If
        End With
        ' Raising Disp above other controls and enabling it is what makes the screen take input
        ' again after a previous return.
        Disp.BringToFront()
        Disp.Enabled = True
    End Sub
    ''' <summary>
    ''' Draws the current slider values right-aligned into the 50x20 boxes at x 300, the same
    ''' rectangles the log labels occupy.
    ''' </summary>
    Private Sub 表示()
        Dim fnt As New Font("MS UI Gothic", 14)
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Helpers.DrawAlignedText(g, cBGM.Value, fnt, New RectangleF(300, 80, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, cSE.Value, fnt, New RectangleF(300, 150, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
        End Using
        fnt.Dispose()
        Disp.Refresh()
    End Sub
    Public Sub New(ByRef p As Form)
        'Dispを作る
        Disp = New PictureBox
        ' The bitmap matches the form size. DrawImage copies the top-left region of that size from
        ' the source image at 1:1 pixels, so the source is cropped, not scaled.
        Dim b As New Bitmap(p.Width, p.Height)
        Using g As Graphics = Graphics.FromImage(b)
            g.DrawImage(Screens.Images.GetImage("埠頭"), 0, 0, New Rectangle(0, 0, b.Width, b.Height), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(p.Width, p.Height)
            .Image = b
            ' Disabled at first so the screen ignores input until LoadSettings runs.
            .Enabled = False
            .Visible = True
        End With
        p.Controls.Add(Disp)
        '港に戻る
        cmdMenu = New MenuButton(New Point(10, 600), New Size(100, 25), MenuButton.ButtonStyle.TextButton, 0)
        With cmdMenu
            ' Each control paints itself into Disp.Image, so controls must be created after the
            ' background is drawn; later drawing lands on top of earlier drawing.
            .DrawTextButton(Disp.Image, Screens.Images.GetImage("サブメニュbase"), Screens.Images.GetImage("サブメニュover"), 100, 25, 7, 1, "港に戻る")
            .Visible = True
            .Enabled = True
            .AllowDrop = True
            .Tag = "港に戻る"
        End With
        Disp.Controls.Add(cmdMenu)
        cBGM = New SliderControl(New Point(50, 80), New Size(250, 20))
        With cBGM
            .ShowText = True
            .SetTrackImage(Screens.Images.GetImage("スクロール"))
            .DrawOnto(Disp.Image)
        End With
        Disp.Controls.Add(cBGM)
        cSE = New SliderControl(New Point(50, 150), New Size(250, 20))
        With cSE
            .ShowText = True
            .SetTrackImage(Screens.Images.GetImage("スクロール"))
            .DrawOnto(Disp.Image)
        End With
        Disp.Controls.Add(cSE)
        cPlay = New ImageButton(New Point(350, 150), New Size(25, 25))
        With cPlay
            .FontSize = 14
            .Caption = "♪"
            .DrawOnto(Disp.Image)
        End With
        Disp.Controls.Add(cPlay)
        cAutoSave1 = New MenuButton(New Point(50, 220), New Size(200, 25), MenuButton.ButtonStyle.CheckBox, 0)
        With cAutoSave1
            .FontSize = 14
            .TextColor = Color.Black
            .DrawCheckBox(Disp.Image, Screens.Images.GetImage("check"), "島に到着したとき", False, True)
        End With
        Disp.Controls.Add(cAutoSave1)
        cAutoSave2 = New MenuButton(New Point(50, 250), New Size(200, 25), MenuButton.ButtonStyle.CheckBox, 0)
        With cAutoSave2
            .FontSize = 14
            .TextColor = Color.Black
            .DrawCheckBox(Disp.Image, Screens.Images.GetImage("check"), "海賊討伐に成功したとき", False, True)
        End With
        Disp.Controls.Add(cAutoSave2)
        cAutoSave2.Visible = False 'いずれ開放

        cAutoCoin = New MenuButton(New Point(50, 280), New Size(500, 25), MenuButton.ButtonStyle.CheckBox, 0)
        With cAutoCoin
            .FontSize = 14
            .TextColor = Color.Black
            .DrawCheckBox(Disp.Image, Screens.Images.GetImage("check"), "行動力を残して航海するとき、自動的にアルバイトをする", False, True)
        End With
        Disp.Controls.Add(cAutoCoin)

        cShowDropProduct = New MenuButton(New Point(50, 310), New Size(500, 25), MenuButton.ButtonStyle.CheckBox, 0)
        With cShowDropProduct
            .FontSize = 14
            .TextColor = Color.Black
            .DrawCheckBox(Disp.Image, Screens.Images.GetImage("check"), "島で特産品が暴落したとき表示する", False, True)
        End With
        Disp.Controls.Add(cShowDropProduct)
        log1 = New Label
        With log1
            .Location = New Point(300, 80)
            .Size = New Size(50, 20)
            .Font = New Font("MS UI Gothic", 14)
            .TextAlign = ContentAlignment.TopCenter
            .BackColor = Color.Transparent
            .ForeColor = Color.White
            ' Starts at 0; only BGMScroll changes it afterwards.
            .Text = "0"
            ' The integer 1 converts to True.
            .Visible = 1
            Disp.Controls.Add(log1)
        End With

        log2 = New Label
        With log2
            .Location = New Point(300, 150)
            .Size = New Size(50, 20)
            .Font = New Font("MS UI Gothic", 14)
            .TextAlign = ContentAlignment.TopCenter
            .BackColor = Color.Transparent
            .ForeColor = Color.White
            .Text = "0"
            .Visible = 1
            Disp.Controls.Add(log2)
        End With
        ' Section headings are drawn after every control has painted, then Refresh shows the
        ' finished bitmap.
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Dim fnt As New Font("MS UI Gothic", 14)
            Helpers.DrawAlignedText(g, "BGM", fnt, New RectangleF(50, 50, 100, 25), Color.Black, StringAlignment.Center, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, "SE", fnt, New RectangleF(50, 120, 100, 25), Color.Black, StringAlignment.Center, StringAlignment.Center, False)
            Helpers.DrawAlignedText(g, "オートセーブ", fnt, New RectangleF(50, 190, 200, 25), Color.Black, StringAlignment.Center, StringAlignment.Center, False)
            fnt.Dispose()
        End Using
        Disp.Refresh()
        ' cAutoSave1 is wired here rather than with Handles, so its handler is attached only once
        ' the screen is fully built.
        AddHandler cAutoSave1.ActiveChanged, AddressOf cAutoSave1_ActiveChanged
    End Sub
    ''' <summary>
    ''' Keeps three places in step on each slider move: the number label, the stored setting and the
    ''' live SE volume.
    ''' </summary>
    Private Sub SEScroll(ByRef v As Integer, ByRef sync As Boolean) Handles cSE.ValueChanged
        log2.Text = v
        Screens.Settings!se = v
        Screens.Sounds.SeVolume = v
    End Sub
    ''' <summary>
    ''' Same three-way update as SEScroll, for the BGM label, setting and volume.
    ''' </summary>
    Private Sub BGMScroll(ByRef v As Integer, ByRef sync As Boolean) Handles cBGM.ValueChanged
        log1.Text = v
        Screens.Settings!bgm = v
        Screens.Sounds.BgmVolume = v
    End Sub
    ''' <summary>
    ''' Stores the check state as a Boolean, which LoadSettings reads back with CBool.
    ''' </summary>
    Private Sub cAutoSave1_ActiveChanged(sender As Object, e As System.EventArgs)
        Screens.Settings!autosave1 = cAutoSave1.Checked
    End Sub
    Private Sub cAutoSave2_ActiveChanged(sender As Object, e As System.EventArgs) Handles cAutoSave2.ActiveChanged
        Screens.Settings!autosave2 = cAutoSave2.Checked
    End Sub
    ''' <summary>
    ''' Plays a fixed sound so the player can hear the current SE volume.
    ''' </summary>
    Private Sub cPlay_Click() Handles cPlay.Clicked

        Screens.Sounds.PlaySound("お金")
    End Sub
    Private Sub cMenu_Click(ByVal op As String) Handles cmdMenu.ButtonClick
        ' Disabling before the event is raised stops further input while the owner switches
        ' screens. Disp stays on the form and is reused by the next LoadSettings.
        Disp.Enabled = False
        RaiseEvent ReturnRequested()
    End Sub
    Private Sub cShowDropProduct_ActiveChanged(sender As Object, e As System.EventArgs) Handles cShowDropProduct.ActiveChanged
        Screens.Settings!showdropproduct = cShowDropProduct.Checked
    End Sub
    Private Sub cAutoCoin_ActiveChanged(sender As Object, e As System.EventArgs) Handles cAutoCoin.ActiveChanged
        Screens.Settings!autocoin = cAutoCoin.Checked
    End Sub
    ''' <summary>
    ''' Parameterless signature for ReturnRequested, which carries no data.
    ''' </summary>
    Public Delegate Sub ReturnRequestedHandler()
End Class
