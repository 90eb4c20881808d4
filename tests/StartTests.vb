Imports System.Reflection
Imports Xunit

Public Class StartTests
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ' The window as the program starts it, loaded, with every screen built on it and the title up;
    ' then a new game, and the port shown as the prologue's end shows it.
    <Fact>
    Public Sub TheWindowStartsOnTheTitleAndANewGameReachesThePortWhoseMenuOpensEveryScreen()
        CopyData()
        Screens.ShipItems = New GameDataLoader
        Dim window As New MainWindow
        window.Show()
        For wait As Integer = 1 To 50
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
        Assert.Equal(New Size(1120, 630), window.ClientSize)
        Dim title As PictureBox = CType(GetType(MainWindow).GetProperty("title", Flags).GetValue(window), PictureBox)
        Assert.Same(title, window.Controls(0))

        MainWindow.SetUpNewGame("テスト", 2, 5)
        GetType(MainWindow).GetMethod("ShowPort", Flags).Invoke(window, Nothing)
        Dim port As Control = window.Controls(0)
        Assert.NotSame(title, port)
        Assert.Equal(3000, Screens.Game.Gold)
        Assert.Equal(1, Screens.TradeGoods.GetShipInfoList(1).Count)

        Dim hub As IslandHub = CType(GetType(MainWindow).GetProperty("hub", Flags).GetValue(window), IslandHub)
        For Each caption As String In {"交易", "探検", "調査", "発掘", "計略", "訓練", "ギルド", "討伐", "酒場", "造船所", "編成", "出航", "行動力回復", "AP交換", "情報", "システム", "セーブ"}
            Dim button As MenuButton = port.Controls.OfType(Of MenuButton)().First(Function(b) b.Caption = caption)
            GetType(Control).GetMethod("OnClick", Flags).Invoke(button, {EventArgs.Empty})
            Application.DoEvents()
            Assert.NotSame(port, window.Controls(0))
            hub.Shutdown(False)
            Assert.Same(port, window.Controls(0))
        Next

        ' A quick save is listed with its header in slot 20 and loads back the saved state.
        Dim saveMenu As SaveLoadMenu = CType(GetType(MainWindow).GetProperty("saveMenu", Flags).GetValue(window), SaveLoadMenu)
        saveMenu.SaveQuickSlot()
        saveMenu.Show("load")
        Dim slots As GraphicalGridControl = CType(GetType(SaveLoadMenu).GetProperty("cList", Flags).GetValue(saveMenu), GraphicalGridControl)
        Assert.Equal("テスト", slots.GetCellValueByHeader(19, "プレイヤー名"))
        Screens.Game.SpendGold(500)
        GetType(SaveLoadMenu).GetMethod("ReadSave", Flags).Invoke(saveMenu, {20})
        Assert.Equal(3000, Screens.Game.Gold)
        window.Close()
    End Sub
End Class
