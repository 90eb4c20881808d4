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
            If Screens.ShipItems.dja().Count > 0 Then Return
            CopyData()
            Dim data As New GameDataLoader
            Assert.True(data.LoadGameData(Screens.GameTitle))
            Screens.ShipItems = data
        End SyncLock
    End Sub

    Sub NewGame(ByVal seed As Integer)
        LoadData()
        MainWindow.SetUpNewGame("テスト", 2, seed)
    End Sub
End Module
