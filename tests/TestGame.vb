Imports System.Reflection
Imports Xunit

''' <summary>
''' The shipped game data, which LoadGameData takes from StartupPath\Data (the test runner's
''' folder), loaded once into Screens.ShipItems; and a new game set up as the title screen does.
''' </summary>
Module TestGame
    Private ReadOnly Gate As New Object

    Sub CopyData()
        Dim folder As String = IO.Path.Combine(Application.StartupPath, "Data")
        IO.Directory.CreateDirectory(folder)
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "krpe2gamedatatrial.yrt"), IO.Path.Combine(folder, "krpe2gamedatatrial.yrt"), True)
    End Sub

    Sub LoadData()
        SyncLock Gate
            If Screens.ShipItems.GetIslands().Count > 0 Then Return
            CopyData()
            Dim data As New GameDataLoader
            Assert.True(data.LoadGameData(Screens.GameTitle))
            Screens.ShipItems = data
        End SyncLock
    End Sub

    Friend Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    ' A screen's field or handler, also one its base class declares.
    Function Member(target As Object, name As String) As Object
        Dim t As Type = target.GetType()
        Do
            If t.GetField(name, Flags) IsNot Nothing Then Return t.GetField(name, Flags).GetValue(target)
            If t.GetProperty(name, Flags) IsNot Nothing Then Return t.GetProperty(name, Flags).GetValue(target)
            t = t.BaseType
        Loop
    End Function

    Sub Handle(target As Object, name As String, ParamArray args() As Object)
        Dim t As Type = target.GetType()
        While t.GetMethod(name, Flags) Is Nothing
            t = t.BaseType
        End While
        t.GetMethod(name, Flags).Invoke(target, args)
    End Sub

    ' Runs a screen action and answers every message box it opens, as the player's OK would.
    Sub Answering(target As Object, dialog As String, closed As String, action As Action)
        Dim running As Boolean = True
        Dim answerer As New Threading.Thread(Sub()
                                                 While running
                                                     If Member(target, dialog) IsNot Nothing Then Handle(target, closed)
                                                     Threading.Thread.Sleep(20)
                                                 End While
                                             End Sub)
        answerer.Start()
        Try
            action()
        Finally
            running = False
            answerer.Join()
        End Try
    End Sub

    ' Runs a screen action, presses OK once on every dialog it opens and returns how many opened.
    Function AnsweringOK(target As Object, action As Action) As Integer
        Dim running As Boolean = True
        Dim count As Integer = 0
        Dim answerer As New Threading.Thread(Sub()
                                                 Dim last As Object = Nothing
                                                 While running
                                                     Dim dialog As Object = Member(target, "cMSG")
                                                     If dialog IsNot Nothing AndAlso dialog IsNot last Then
                                                         last = dialog
                                                         count += 1
                                                         Handle(dialog, "lblOK_Click", Nothing, EventArgs.Empty)
                                                     End If
                                                     Threading.Thread.Sleep(20)
                                                 End While
                                             End Sub)
        answerer.Start()
        Try
            action()
        Finally
            running = False
            answerer.Join()
        End Try
        Return count
    End Function

    ' The empty crew frame is drawn red here, so that a slot showing a card can be told from it.
    Private Function ShowsCard(slot As PictureBox) As Boolean
        Return CType(slot.Image, Bitmap).GetPixel(28, 28).ToArgb() <> Color.Red.ToArgb()
    End Function

    ' With crew in the first two slots, takes the first off with a right click (slotUp) and then
    ' uses an action point item (itemUp on the first of the icons); the second stays shown.
    Sub AssertSecondSlotStaysShown(screen As Object, slots() As PictureBox, slotUp As String, itemUp As String, icons As String)
        Dim blank As New Bitmap(56, 56)
        Using g As Graphics = Graphics.FromImage(blank)
            g.Clear(Color.Red)
        End Using
        CType(Member(Screens.Images, "images"), Dictionary(Of String, Bitmap))("枠空欄") = blank
        Handle(screen, slotUp, slots(0), New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
        Assert.False(ShowsCard(slots(0)))
        Assert.True(ShowsCard(slots(1)))

        Screens.Ships.AddItem(160)
        Screens.Game.ConsumeActionPoints(10)
        Handle(screen, itemUp, CType(Member(screen, icons), PictureBox())(0), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Assert.Equal(0, Screens.Ships.GetItemCount(160))
        Assert.True(ShowsCard(slots(1)))
    End Sub

    Sub NewGame(ByVal seed As Integer)
        LoadData()
        MainWindow.SetUpNewGame("テスト", 2, seed)
    End Sub

    ' A new game on a shown main form with the tables built, as the screens need.
    Sub NewGameOnForm(ByVal seed As Integer)
        NewGame(seed)
        Screens.BuildTables()
        Screens.MainForm = New Form With {.Width = 1120, .Height = 630}
        Screens.MainForm.Show()
    End Sub
End Module
