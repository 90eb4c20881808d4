Imports Xunit

''' <summary>
''' StartNewGame is called on an object that already has renown and IsRolled set, so the test shows
''' it clears earlier play rather than just reading a fresh object's defaults.
''' </summary>
Public Class GameStateTests
    <Fact>
    Public Sub StartNewGameSetsTheStartingValues()
        Dim game As New GameState
        game.AddRenown(50)
        game.IsRolled = True
        ' The argument becomes Day, as the assertion on Day shows.
        game.StartNewGame(1234)
        Assert.Equal(1, game.Level)
        Assert.Equal(0, game.Fame)
        Assert.Equal(10, game.ActionPoints)
        Assert.Equal(1, game.VoyageCount)
        Assert.Equal(3000, game.Gold)
        Assert.Equal(0, game.Supplies)
        Assert.Equal(0, game.Renown)
        Assert.Equal(1234, game.Day)
        Assert.False(game.IsRolled)
        ' Both checked upgrades start at level 1, not 0.
        Assert.Equal(1, game.GetUpgradeLevel(GameState.UpgradeKind.Fleet))
        Assert.Equal(1, game.GetUpgradeLevel(GameState.UpgradeKind.依頼数))
    End Sub

    <Fact>
    Public Sub PayingTakesGoldAndGoldStopsAtItsCap()
        Dim game As New GameState
        game.StartNewGame(1)
        ' Gold starts at 3000 and both PayGold and PayMoney subtract: 3000 − 500 − 100 = 2400.
        game.PayGold(500)
        game.PayMoney(100)
        Assert.Equal(2400, game.Gold)
        ' Adding far past the limit leaves Gold at the 9999999 cap instead of overflowing or
        ' throwing.
        game.AddGold(99999999)
        Assert.Equal(9999999, game.Gold)
    End Sub

    ' Fame that reaches the level's cost exactly levels up and leaves none towards the next level.
    <Fact>
    Public Sub FameExactlyAtTheLevelsCostLevelsUpAndLeavesNone()
        Dim game As New GameState
        game.StartNewGame(1)
        game.AddFame(5)
        ' AddFame returns True when it levels up; here 5 + (cost − 5) reaches the cost exactly.
        Assert.True(game.AddFame(game.GetLevelCost(1) - 5))
        Assert.Equal(2, game.Level)
        Assert.Equal(0, game.Fame)
    End Sub

    <Fact>
    Public Sub SaveDataReadsBackIntoAFreshGameState()
        Dim game As New GameState
        game.StartNewGame(77)
        game.PlayerName = "ルーク"
        game.Stage = 2
        game.Location = 5
        ' 3000 − 250 = 2750, the gold checked after loading.
        game.SpendGold(250)
        game.AddFame(200)
        game.IncrementUpgrade(GameState.UpgradeKind.Scheme)
        ' The calls below change further fields, so the string comparison after loading covers
        ' more than the values asserted one by one.
        game.ConsumeActionPoints(3)
        game.AddDistance(40)
        game.RollEvent()
        game.AddRecord(1, GameState.RecordKind.Coins, 40)
        game.AddRecord(2, GameState.RecordKind.SeaPoints, 9)
        Dim saved As String = game.GetSaveData

        Dim loaded As New GameState
        loaded.LoadSaveData(saved)
        ' Writing the loaded state again must give the same string, so every field read back lands
        ' where it was written.
        Assert.Equal(saved, loaded.GetSaveData())
        Assert.Equal("ルーク", loaded.PlayerName)
        Assert.Equal(2750, loaded.Gold)
        Assert.Equal(2, loaded.Level)
        ' Location set before saving reads back as CurrentIsland.
        Assert.Equal(5, loaded.CurrentIsland)
        ' One IncrementUpgrade from the starting level 1 gives 2.
        Assert.Equal(2, loaded.GetUpgradeLevel(GameState.UpgradeKind.Scheme))
        Assert.Equal(40, loaded.TotalDistance)
        Assert.True(loaded.IsRolled)
    End Sub
End Class
