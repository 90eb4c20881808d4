Imports Xunit

Public Class FleetTests
    ' A new game at island 1 with its world, and a fleet with its map and used ships drawn.
    Private Shared Function NewFleet() As FleetManager
        LoadData()
        Screens.Game = New GameState
        Screens.Game.StartNewGame(1)
        Screens.Game.Location = 1
        Screens.Islands = New WorldManager
        Screens.Islands.GenerateWorld(7)
        Dim fleet As New FleetManager
        fleet.InitializeMap(7)
        Return fleet
    End Function

    ' The shipyard's 中古船 confirm and 船下取り: a used ship costs half its price, joins the first
    ' free fleet slot, and trades in for half of what it cost (a new one for half its price).
    <Fact>
    Public Sub UsedShipCostsHalfItsPriceAndTradesInForHalfOfThat()
        Dim fleet As FleetManager = NewFleet()
        Dim offers As ArrayList = fleet.GetUsedShips()
        Dim offer As CaptainRecord = CType(offers(0), CaptainRecord)
        Dim price As Integer = CInt(offer.Value(2))
        Screens.Game.AddGold(price)
        Dim gold As Integer = Screens.Game.Gold

        Assert.True(fleet.BuyUsedShip(CInt(offer.Value(13)), "中古丸"))
        Assert.Equal(gold - price, Screens.Game.Gold)
        Assert.Equal(offers.Count - 1, fleet.GetUsedShips().Count)
        Assert.Equal(1, fleet.GetFleetCount())
        Dim row As CaptainRecord = CType(fleet.GetShipRows()("ID0"), CaptainRecord)
        Assert.Equal("中古丸", row.Value(0))
        Assert.Equal(price \ 2, fleet.GetTradeInPrice(CInt(row.Value(14))))

        fleet.SetShipOwned(CInt(row.Value(14)), False)
        Assert.Equal(0, fleet.GetFleetCount())
    End Sub

    ' Selling the ship in the fleet's last slot leaves the ships in port in port.
    <Fact>
    Public Sub SellingTheLastFleetShipKeepsThePortShipsInPort()
        Dim fleet As FleetManager = NewFleet()
        Dim ids As New List(Of Integer)
        For slot As Integer = 0 To 6
            Dim ship As PlayerStats = fleet.CreateRecruit(1, slot)
            fleet.AddShip(ship)
            ship.Mana = slot
            ids.Add(ship.Strength)
        Next
        fleet.SetShipOwned(ids(5))
        Assert.Equal(5, fleet.GetFleetCount())
        Assert.Equal(1, fleet.CountShipsInPort())
    End Sub

    ' 買収 and the dock's expansion, and the repairs done at the dock that level its shipyard.
    <Fact>
    Public Sub DockIsBoughtExpandedAndLevelledByRepairs()
        Dim fleet As FleetManager = NewFleet()
        Assert.False(fleet.HasDock())
        fleet.BuyDock(3)
        Assert.True(fleet.HasDock())
        Assert.Equal(3, fleet.DockIsland())
        Assert.Equal(1, fleet.MaxMooring())
        fleet.ExpandDock()
        Assert.Equal(2, fleet.MaxMooring())

        Dim cost As Integer = fleet.GetShipyardLevelCost(1)
        Assert.False(fleet.AddRepairExperience(cost - 1))
        Assert.Equal(1, fleet.DockLevel())
        Assert.True(fleet.AddRepairExperience(1 + fleet.GetShipyardLevelCost(2)))
        Assert.Equal(3, fleet.DockLevel())
        Assert.Equal(0, fleet.GetShipyardExp())
    End Sub

    ' 索敵: a failed scout adds to what is known of a pirate; at half of it the fleet's ships are
    ' shown, and once all is known the reward is shown and it cannot be scouted any more.
    <Fact>
    Public Sub ScoutingShowsAPiratesShipsAtHalfAndEndsWhenAllIsKnown()
        Dim fleet As FleetManager = NewFleet()
        fleet.CreatePirates(11, 0)
        Dim pirateId As Integer = Enumerable.Range(1, 8).First(Function(id) fleet.HasPirate(id))
        Dim threshold As Integer = fleet.GetIntelThreshold(pirateId)
        Assert.True(fleet.CanScout(pirateId))
        Assert.Equal("1番艦 不明", fleet.GetPirateRecord(pirateId, "索敵").Value(3))

        Assert.False(fleet.SetScouted(pirateId, (threshold + 1) \ 2))
        Dim ship As EquipmentState = CType(fleet.GetPirateShips(pirateId)(1), EquipmentState)
        Assert.Equal("1番艦" & Screens.ShipItems.GetShipDefinition(ship.Quantity).Name, fleet.GetPirateRecord(pirateId, "索敵").Value(3))
        Assert.Equal("", fleet.GetPirateRecord(pirateId, "索敵").Value(2))
        Assert.True(fleet.CanScout(pirateId))

        fleet.SetScouted(pirateId, 0)
        Assert.StartsWith("宝箱 ", fleet.GetPirateRecord(pirateId, "索敵").Value(2))
        Assert.False(fleet.CanScout(pirateId))
        Assert.DoesNotContain("未判明", fleet.GetPirateImageName(pirateId))
    End Sub

    ' A battle's results are counted (a beaten pirate's rank as sea battle points) and, with the
    ' dock, the ships and the item stock, come back from the save body's fleet section.
    <Fact>
    Public Sub BattleResultsDockAndShipsSurviveASave()
        Dim fleet As FleetManager = NewFleet()
        fleet.BuyDock(2)
        fleet.ExpandDock()
        fleet.AddItem(3)
        fleet.AddItem(3)
        fleet.AddShip(fleet.CreateRecruit(1, 7))
        fleet.RecordVictory()
        fleet.RecordPirateRank(4)
        fleet.RecordDraw()
        fleet.RecordDefeat()
        Assert.Equal(4, Screens.Game.GetSeaPoints())

        Dim loaded As New FleetManager
        loaded.DeserializeState(fleet.SerializeState())
        Assert.Equal(fleet.SerializeState(), loaded.SerializeState())
        Assert.Equal(4, loaded.GetBattlePoints())
        Assert.Equal(1, loaded.GetBattleWins())
        Assert.Equal(1, loaded.GetBattleDraws())
        Assert.Equal(1, loaded.GetBattleLosses())
        Assert.Equal(2, loaded.DockIsland())
        Assert.Equal(2, loaded.MaxMooring())
        Assert.True(loaded.HasEquipment(3, 2))
        Assert.Equal(1, loaded.GetShipRows().Count)
    End Sub

    ' A crew item raises the ability it is for while held, items bought by the upgrade exchange
    ' are its manuals, items are used up one by one, and held items and the fleet's crew links
    ' come back from the save body's crew section.
    <Fact>
    Public Sub CrewItemsRaiseTheirAbilityAreUsedUpAndSurviveASave()
        LoadData()
        Dim crew As New CrewManager
        crew.CreateInitialState(7)
        Dim command As Integer = crew.GetAbilityValue(1, DeviceRegisters.RegisterIndex.統率)
        crew.AddItem(1)
        crew.SetPort(1, 1)
        Assert.Equal(command + Screens.ShipItems.GetItem(1).Defense, crew.GetAbilityValue(1, DeviceRegisters.RegisterIndex.統率))
        Assert.Equal(command, crew.GetAbilityValue(1, DeviceRegisters.RegisterIndex.統率, False))

        crew.AddItem(CType(9, GameState.UpgradeKind), 1, 3)
        Assert.Equal(3, crew.GetItemCount(121))
        crew.ConsumeItem(121, 1)
        crew.lSub(121)
        Assert.Equal(1, crew.GetItemCount(121))
        crew.SetFleetLinkValue(CType(2, GameState.UpgradeKind), 1, 4, 2)

        Dim loaded As New CrewManager
        loaded.Load(crew.Save())
        Assert.Equal(1, loaded.GetItemCount(121))
        Assert.Equal(2, loaded.GetFleetLinkValue(CType(2, GameState.UpgradeKind), 1, 4))
        Assert.Equal(command + Screens.ShipItems.GetItem(1).Defense, loaded.GetAbilityValue(1, DeviceRegisters.RegisterIndex.統率))
        loaded.RemoveItem(121, 1)
        Assert.Equal(0, loaded.GetItemCount(121))
        Assert.Equal(1, loaded.GetCrewItemRows().Count)
    End Sub

    ' Experience raises an ability by one when it reaches what the ability's level needs; the
    ' rest is kept towards the next level.
    <Fact>
    Public Sub TrainingRaisesAnAbilityWhenItsExperienceIsReached()
        LoadData()
        Dim crew As New CrewManager
        crew.CreateInitialState(7)
        Dim kind As DeviceRegisters.RegisterIndex = DeviceRegisters.RegisterIndex.交渉
        Dim level As Integer = crew.GetAbilityValue(2, kind, False)
        Dim learned As Boolean
        Assert.Equal(0, crew.TrainAbility(2, kind, crew.GetExperienceForLevel(level) - 1, learned, False))
        Assert.Equal(level, crew.GetAbilityValue(2, kind, False))
        Assert.Equal(1, crew.TrainAbility(2, kind, 1 + crew.GetExperienceForLevel(level + 1) \ 2, learned, False))
        Assert.Equal(level + 1, crew.GetAbilityValue(2, kind, False))
        Assert.Equal((crew.GetExperienceForLevel(level + 1) \ 2) * 100 \ crew.GetExperienceForLevel(level + 1), crew.GetTrainingPercent(2, kind))
        ' Experience that reaches the level exactly leaves none towards the next.
        Assert.Equal(1, crew.TrainAbility(2, kind, crew.GetExperienceForLevel(level + 1) - crew.GetExperienceForLevel(level + 1) \ 2, learned, False))
        Assert.Equal(0, crew.GetTrainingPercent(2, kind))
    End Sub

    ' After a voyage each crew member with a role on a ship trains with the captain's command
    ' bonus once: the gunner trains the same whether or not others before them have roles.
    <Fact>
    Public Sub EveryRoleMemberGetsTheCaptainsBonusOnce()
        LoadData()
        Dim trained As New List(Of Integer)
        For Each others As Boolean In {False, True}
            Dim crew As New CrewManager
            crew.CreateInitialState(7)
            crew.SetRoleCrew(0, CrewManager.CrewRole.Captain, 1)
            If others Then
                crew.SetRoleCrew(0, CrewManager.CrewRole.Deputy, 3)
                crew.SetRoleCrew(0, CrewManager.CrewRole.BoardingLeader, 4)
            End If
            crew.SetRoleCrew(0, CrewManager.CrewRole.Gunner, 2)
            crew.ApplyRoleEffects(0, 0)
            trained.Add(crew.GetAbilityValue(2, 0, False) * 1000 + crew.GetTrainingPercent(2, 0))
        Next
        Assert.Equal(trained(0), trained(1))
    End Sub

    ' The tavern: a captain who asks for a crew member of some command refuses until one of the
    ' joined crew has trained that far.
    <Fact>
    Public Sub ACaptainJoinsOnlyOnceTheirConditionIsMet()
        LoadData()
        Dim crew As New CrewManager
        crew.CreateInitialState(7)
        Dim captainId As Integer = 0, needed As Integer = 0
        Dim met As Boolean
        For id As Integer = 3 To 8
            Dim text As String = crew.GetCaptainDescription(id, met)
            If text.StartsWith("統率が") Then
                captainId = id
                needed = CInt(text.Substring(3, text.IndexOf("以上") - 3))
                Exit For
            End If
        Next
        Assert.True(captainId > 0)
        Assert.False(met)
        Dim message As String = ""
        Assert.False(crew.RecruitCaptain(captainId, message))
        Assert.Equal(crew.GetCaptainName(captainId) & "に断られました", message)

        Dim learned As Boolean
        While crew.GetAbilityValue(1, DeviceRegisters.RegisterIndex.統率, False) < needed
            crew.TrainAbility(1, DeviceRegisters.RegisterIndex.統率, 1000, learned, False)
        End While
        crew.GetCaptainDescription(captainId, met)
        Assert.True(met)
        Dim joined As Integer = crew.CountJoined()
        Assert.True(crew.RecruitCaptain(captainId, message))
        Assert.Equal(crew.GetCaptainName(captainId) & "が仲間になりました", message)
        Assert.Equal(joined + 1, crew.CountJoined())
    End Sub

    ' The season's end moves each guild's takings of the rival fleets into last season's, which
    ' the guild list adds up; both come back from the save body's rival section.
    <Fact>
    Public Sub RivalTakingsMoveToLastSeasonAndSurviveASave()
        LoadData()
        Screens.Calendar = New GuildManager
        Screens.Calendar.StartNewGame(7, 0)
        Dim rivals As New FleetRegistry
        rivals.Generate(7, 2)
        Dim rows As ArrayList = rivals.GetRivalRows()
        Dim first As CaptainRecord = CType(rows(0), CaptainRecord)
        Dim nation As Nation = rivals.GetNation(CInt(first.Value(5)))
        Dim guild As Integer = nation.Province
        Dim members As Integer = Enumerable.Range(0, 5).Sum(Function(g) rivals.GetRegularShipCount(g))
        Assert.Equal(rows.Count + 1, members)                  ' the player counts in one guild

        Dim before As Integer = rivals.GetRegularMaxStability(guild)
        nation.Harvest += 500
        Assert.Equal(before + 500, rivals.GetRegularMaxStability(guild))
        rivals.CloseSeason()
        ' What stays this season's is only the player's own pending takings.
        Assert.Equal(before + 500, rivals.GetRegularProfit(guild) + rivals.GetRegularMaxStability(guild))

        Dim loaded As New FleetRegistry
        loaded.Load(rivals.Serialize())
        Assert.Equal(rivals.Serialize(), loaded.Serialize())
        Assert.Equal(rivals.GetRegularProfit(guild), loaded.GetRegularProfit(guild))
    End Sub
End Class
