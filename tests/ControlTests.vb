Imports System.Reflection
Imports Xunit

''' <summary>
''' Each test builds a control over a PictureBox and drives it through its protected On... methods
''' with Send, then checks the events it raised, its state and, for MenuButton, the pixels it holds.
''' </summary>
Public Class ControlTests
    ' Calls a control's protected On... method, as the user's pointer would.
    Private Shared Sub Send(c As Control, name As String, e As EventArgs)
        ' GetMethod looks the name up on Control, and Invoke still runs a subclass's override. A
        ' misspelt name returns Nothing, so the Invoke call throws.
        GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    Private Shared Function Shown(c As MenuButton) As Bitmap
        ' The drawing only makes the control paint; what the assertions read is MyBitMap, not the
        ' bitmap passed in.
        c.DrawToBitmap(New Bitmap(c.Width, c.Height), New Rectangle(0, 0, c.Width, c.Height))
        Return c.MyBitMap
    End Function

    ' A 3 x 3 sheet of 10 x 5 cells, the cell at column 1, row 2 in the given colour.
    Private Shared Function Sheet(cellColor As Color) As Bitmap
        Dim b As New Bitmap(30, 15)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(Color.White)
            ' Column 1 and row 2 start at x = 1 × 10 = 10 and y = 2 × 5 = 10, so the filled
            ' rectangle is exactly that one cell.
            g.FillRectangle(New SolidBrush(cellColor), 10, 10, 10, 5)
        End Using
        Return b
    End Function

    <Fact>
    Public Sub MenuButtonShowsItsCellAndPassesItsCaptionOnClickAndHover()
        Dim disp As New PictureBox With {.Size = New Size(100, 50), .Image = New Bitmap(100, 50)}
        Dim btn As New MenuButton(New Point(20, 20), New Size(10, 5), MenuButton.ButtonStyle.SubMenu, 0)
        ' 10, 5, 1, 2 match the sheets' cell size and the filled cell's column and row, and the
        ' button is one cell in size. The button then shows only red (first sheet) or blue (second
        ' sheet).
        btn.SetupImages(disp.Image, Sheet(Color.Red), Sheet(Color.Blue), 10, 5, 1, 2, "確定")
        disp.Controls.Add(btn)
        Dim got As New List(Of String)
        AddHandler btn.ButtonClicked, Sub(s) got.Add("clicked " & s)
        AddHandler btn.lClicked, Sub(s) got.Add("l " & s)
        AddHandler btn.HoverStarted, Sub(s) got.Add("enter " & s)
        AddHandler btn.HoverEnded, Sub() got.Add("leave")

        ' (5, 2) is inside the 10 × 5 button, so it reads the shown cell: red at rest, blue while
        ' hovered.
        Assert.Equal(Color.Red.ToArgb(), Shown(btn).GetPixel(5, 2).ToArgb())
        Send(btn, "OnMouseEnter", EventArgs.Empty)
        Assert.Equal(Color.Blue.ToArgb(), Shown(btn).GetPixel(5, 2).ToArgb())
        Send(btn, "OnClick", EventArgs.Empty)
        Send(btn, "OnMouseLeave", EventArgs.Empty)
        Assert.Equal(Color.Red.ToArgb(), Shown(btn).GetPixel(5, 2).ToArgb())

        ' One click raises ButtonClicked before lClicked, and both pass the caption.
        Assert.Equal({"enter 確定", "clicked 確定", "l 確定", "leave"}, got)
        Assert.Equal("ucGraphicalButton", btn.Name)
    End Sub

    <Fact>
    Public Sub CheckBoxTogglesOnClickButNotWhenDrawn()
        Dim disp As New PictureBox With {.Size = New Size(300, 50), .Image = New Bitmap(300, 50)}
        Dim box As New MenuButton(New Point(0, 0), New Size(200, 25), MenuButton.ButtonStyle.CheckBox, 0)
        Dim changes As Integer = 0
        AddHandler box.ActiveChanged, Sub(s, e) changes += 1
        ' The drawing sets the box checked without raising ActiveChanged; only the click below
        ' counts as a change.
        box.DrawCheckBox(disp.Image, New Bitmap(20, 40), "島に到着したとき", True, True)
        disp.Controls.Add(box)
        Assert.True(box.Checked)
        Assert.Equal(0, changes)

        Send(box, "OnClick", EventArgs.Empty)
        Assert.False(box.Checked)
        Assert.Equal(1, changes)
    End Sub

    <Fact>
    Public Sub ImageButtonRaisesItsClicksWithTheCaption()
        Dim disp As New PictureBox With {.Size = New Size(300, 50), .Image = New Bitmap(300, 50)}
        Dim btn As New ImageButton(New Point(10, 10), New Size(150, 25))
        btn.FontSize = 14
        btn.DrawOnto(disp.Image)
        ' Caption is set after DrawOnto, yet both click events below pass it.
        btn.Caption = "戻る"
        disp.Controls.Add(btn)
        Dim got As New List(Of String)
        AddHandler btn.ButtonClick, Sub(s) got.Add("click " & s)
        AddHandler btn.Clicked, Sub(s) got.Add("clicked " & s)

        Send(btn, "OnClick", EventArgs.Empty)
        ' Sorted, so only that both events fired once is checked, not their order.
        Assert.Equal({"click 戻る", "clicked 戻る"}, got.OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub SliderRaisesTheClampedValueAndFollowsADraggedThumb()
        Dim disp As New PictureBox With {.Size = New Size(300, 50), .Image = New Bitmap(300, 50)}
        Dim slider As New SliderControl(New Point(0, 0), New Size(212, 20))
        slider.MaxValue = 10
        slider.MinValue = 2
        Dim got As New List(Of String)
        AddHandler slider.ValueChanged, Sub(ByRef v As Integer, ByRef b As Boolean) got.Add(v & " " & b)
        ' 15 is clamped to MaxValue 10 and -3 to MinValue 2. Values set in code pass False.
        slider.setValue(disp.Image, 15)
        slider.Value = -3
        Assert.Equal({"10 False", "2 False"}, got)

        ' Track 212 - 2 border - 10 thumb = 200 px for 8 steps, so 25 px a step.
        got.Clear()
        Send(slider, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 3, 10, 0))
        ' x = 81 is 3 steps of 25 px past 6, so the value is 2 + 3 = 5. True marks a move during
        ' the drag, and the release repeats 5 with False.
        Send(slider, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 6 + 3 * 25, 10, 0))
        Send(slider, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 6 + 3 * 25, 10, 0))
        Assert.Equal({"5 True", "5 False"}, got)
        Assert.Equal(5, slider.Value)
    End Sub

    ' The name box: a pasted name holding the save's separator "/" leaves OK off; a plain name
    ' turns it on.
    <Fact>
    Public Sub ANameHoldingTheSavesSeparatorIsNotTaken()
        Dim form As New Form With {.Size = New Size(1120, 630)}
        form.Show()
        Dim dialog As New ControlCapture.DialogOverlay(form, New Point(240, 75), New Size(640, 480), New Bitmap(1120, 630))
        dialog.ShowMessage("名前を入力してください", True, True, 10, "")
        Dim box As TextBox = CType(Member(dialog, "cText"), TextBox)
        box.Text = "ルーク/1"
        Assert.False(CType(Member(dialog, "lblOK"), Label).Enabled)
        box.Text = "ルーク"
        Assert.True(CType(Member(dialog, "lblOK"), Label).Enabled)
        form.Dispose()
    End Sub
End Class
