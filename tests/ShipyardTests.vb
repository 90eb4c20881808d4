Imports Xunit

Public Class ShipyardTests
    ' A new game's fleet with the dock bought that has ordered the first ship of the data
    ' (what the shipyard's 新規造船 confirm does) and, when built, taken the turns it needs.
    Private Shared Function OrderShip(ByVal built As Boolean) As FleetManager
        LoadData()
        Dim fleet As New FleetManager
        fleet.InitializeMap(1)
        fleet.BuyDock(1)
        Dim shipType As Integer = CType(Screens.ShipItems.GetShipDefinitions()(1), ShipDefinition).Id
        fleet.StartShipBuild(shipType, "試験丸")
        If built Then
            For turn As Integer = 1 To fleet.GetExperienceNeeded(shipType)
                fleet.UpdateCrewStatus()
            Next
        End If
        Return fleet
    End Function

    <Fact>
    Public Sub AnOrderedShipIsMooredAfterItsBuildTurns()
        Dim fleet As FleetManager = OrderShip(False)
        Dim shipType As Integer = CType(Screens.ShipItems.GetShipDefinitions()(1), ShipDefinition).Id
        Dim turns As Integer = fleet.GetExperienceNeeded(shipType)
        Assert.True(turns > 0)
        For turn As Integer = 1 To turns - 1
            Assert.Equal("", fleet.UpdateCrewStatus())
        Next
        Assert.True(fleet.IsShipUnderConstruction())
        Assert.Equal("試験丸が完成しました", fleet.UpdateCrewStatus())
        Assert.False(fleet.IsShipUnderConstruction())
        ' The dock's one mooring is slot 6.
        Assert.Equal("試験丸", CType(fleet.GetShipRows()("ID6"), CaptainRecord).Value(0))
    End Sub

    <Fact>
    Public Sub RepairRestoresTheDurabilityOfTheChosenShip()
        Dim fleet As FleetManager = OrderShip(True)
        fleet.SetHull(CInt(CType(fleet.GetShipRows()("ID6"), CaptainRecord).Value(14)), 1)
        ' The repair list's durability (8) and maximum (9), by the slot (10) the screen repairs.
        Dim row As CaptainRecord = CType(fleet.GetRepairRows(True)("ID6"), CaptainRecord)
        Assert.Equal("1", row.Value(8))
        fleet.RepairShip(CInt(row.Value(10)))
        row = CType(fleet.GetRepairRows(True)("ID6"), CaptainRecord)
        Assert.Equal(row.Value(9), row.Value(8))
    End Sub

    ' 大砲は船のサイズと同じでないと装備できません: cannons (kind 2, 3, 4 for sizes 1, 2, 3) are
    ' offered only for a ship of their size, other equipment for any ship.
    <Fact>
    Public Sub OnlyCannonsOfTheShipsSizeAreOfferedForEquipping()
        Dim fleet As FleetManager = OrderShip(True)
        Dim shipId As Integer = CInt(CType(fleet.GetShipRows()("ID6"), CaptainRecord).Value(14))
        Dim size As Integer = CType(Screens.ShipItems.GetShipDefinitions()(1), ShipDefinition).Cost
        Dim stocked As New Dictionary(Of Integer, Integer)
        For Each item As ItemRecord In Screens.ShipItems.GetItems()
            If item.Cost >= 1 AndAlso item.Cost <= 4 AndAlso Not stocked.ContainsKey(item.Cost) Then
                stocked(item.Cost) = item.Id
                fleet.AddItemStock(item.Id)
            End If
        Next
        Assert.Equal(4, stocked.Count)
        Dim offered As New List(Of String)
        For Each row As CaptainRecord In fleet.GetItemsForShip(shipId)
            offered.Add(row.Value(3))
        Next
        For kind As Integer = 1 To 4
            Assert.Equal(kind = 1 OrElse kind = size + 1, offered.Contains(CStr(stocked(kind))))
        Next
    End Sub

    ' 買収 prices the dock by the island's distance from the chart's centre, in whole thousands; with
    ' a gold short of it only the refusal shows, with it はい takes exactly that price. The
    ' mooring expansion is then priced from the dock's island.
    <Fact>
    Public Sub BuyingTheDockTakesItsPriceInThousands()
        NewGameOnForm(5)
        Dim prices As New List(Of Integer)
        For island As Integer = 1 To 20
            prices.Add(Screens.TradeGoods.GetDockPrice(island))
        Next
        Assert.All(prices, Sub(p) Assert.True(p > 0 AndAlso p Mod 1000 = 0))
        Assert.True(prices.Distinct().Count() > 1)
        Dim price As Integer = Screens.TradeGoods.GetDockPrice(Screens.Game.ShipCount)
        Dim yard As New ShipyardScreen(Screens.MainForm)
        yard.OpenRepair()
        Screens.Game.SpendGold(Screens.Game.Gold)
        Screens.Game.AddGold(price - 1)
        Assert.Equal(1, AnsweringOK(yard, Sub() Handle(yard, "cnButtonClick", "買収")))
        Assert.False(Screens.TradeGoods.HasDock())
        Assert.Equal(price - 1, Screens.Game.Gold)

        Screens.Game.AddGold(1)
        Assert.Equal(1, AnsweringOK(yard, Sub() Handle(yard, "cnButtonClick", "買収")))
        Assert.Equal(Screens.Game.ShipCount, Screens.TradeGoods.DockIsland())
        Assert.Equal(0, Screens.Game.Gold)
        Assert.True(Screens.TradeGoods.GetExpansionPrice() > 0)
    End Sub
End Class
