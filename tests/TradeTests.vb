Imports System.Reflection
Imports Xunit

Public Class TradeTests
    ' Picks a listed crew member whose skill leaves the sale price alone.
    Private Shared Sub ChooseCrew(shop As PortShopForm)
        Dim list As GraphicalGridControl = Member(shop, "cList")
        Dim row As Integer = 0
        While Screens.Ships.GetSpecialty(CInt(list.GetCellValueByHeader(row, "ID"))) = CrewManager.Specialty.吹っかけ名人
            row += 1
        End While
        Handle(shop, "cList_RowSelected", row, 0)
    End Sub

    <Fact>
    Public Sub BuyingGoodsMovesGoldIntoCargoAndSellingElsewhereReturnsThatIslandsPrice()
        NewGameOnForm(7)
        Screens.Game.Location = 1
        Screens.TradeGoods.AddShip(Screens.TradeGoods.CreateRecruit(1, 7))
        Dim shop As New PortShopForm(Screens.MainForm)
        shop.ShowTradeHome()
        Handle(shop, "BulkButton_Click", "0")
        Assert.Equal("売買をする航海士がいません", Member(shop, "errorMessage"))
        ChooseCrew(shop)
        Dim offer As TimedState = Screens.Islands.GetVillageOffers(1)("ID0")
        Dim gold As Integer = Screens.Game.Gold
        Answering(shop, "cMSG", "cMSG_Closed", Sub() Handle(shop, "MenuButton_Click", "確定"))
        Dim ship As ItemRecord2 = Screens.TradeGoods.GetShipSummaryList()("ID0")
        Assert.Equal(offer.Tag, ship.Tag)
        Assert.True(ship.Rarity > 0)
        Assert.Equal(gold - offer.Min * ship.Rarity, Screens.Game.Gold)

        Screens.Game.Location = 2
        shop.ShowTradeHome()
        ChooseCrew(shop)
        Handle(shop, "MenuButton_Click", "すべて売却")
        ship = Screens.TradeGoods.GetShipSummaryList()("ID0")
        Dim sale As Integer = Screens.Islands.GetGoodsPrice(ship.Slots, 2, False) * ship.Rarity
        gold = Screens.Game.Gold
        Answering(shop, "cMSG", "cMSG_Closed", Sub() Handle(shop, "MenuButton_Click", "確定"))
        ' The guild takes a tenth of the sale as its fee.
        Assert.Equal(gold + sale - sale \ 10, Screens.Game.Gold)
        Assert.Equal(0, Screens.TradeGoods.GetShipSummaryList()("ID0").Rarity)
    End Sub

    ' Dropping more of a ship's own good on it fills it no further than its hold. Marking its cargo
    ' for sale and loading the same good again sells the old cargo: it carries only the new load.
    <Fact>
    Public Sub ReloadingAShipsOwnGoodNeverLoadsMoreThanItsHold()
        NewGameOnForm(7)
        Screens.Game.Location = 1
        Screens.TradeGoods.AddShip(Screens.TradeGoods.CreateRecruit(1, 7))
        Dim good As Integer = Screens.Islands.GetVillageOffers(1)("ID0").Primary
        Dim hold As Integer = Screens.TradeGoods.GetShipSummaryList()("ID0").Weight
        Screens.TradeGoods.SetShipExpedition(0, good, hold - 1)
        Dim shop As New PortShopForm(Screens.MainForm)
        shop.ShowTradeHome()
        ' Two on offer: one more than the room left in the hold.
        CType(Member(shop, "goodsOffers")("ID0"), TimedState).Secondary = 2
        Dim panel As PictureBox = CType(Member(shop, "shipPanels"), PictureBox())(0)
        GetType(PortShopForm).GetField("draggedGoodId", Flags).SetValue(shop, good)
        Dim drop As New DragEventArgs(New DataObject("特産品:0"), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move)
        Handle(shop, "ShipPanel_DragDrop", panel, drop)
        Handle(shop, "ShipPanel_DragDrop", panel, drop)
        Assert.Equal(1, CType(Member(shop, "cargoPlans")("ID0"), StatBlock3).SecondValue)

        shop.ShowTradeHome()
        Handle(shop, "ShipPanel_MouseUp", panel, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Handle(shop, "ShipPanel_DragDrop", panel, drop)
        Dim loaded As Integer = CType(Member(shop, "cargoPlans")("ID0"), StatBlock3).SecondValue
        ChooseCrew(shop)
        Answering(shop, "cMSG", "cMSG_Closed", Sub() Handle(shop, "MenuButton_Click", "確定"))
        Assert.Equal(loaded, Screens.TradeGoods.GetShipSummaryList()("ID0").Rarity)
    End Sub

    ' Taking one of two chosen crew off with a right click, or using an action point item, leaves
    ' the other crew's card shown in its slot.
    <Fact>
    Public Sub TheCrewLeftInTheSlotsStayShown()
        NewGameOnForm(7)
        Screens.Game.Location = 1
        Screens.Game.IncrementUpgrade(GameState.UpgradeKind.Trade)
        Dim shop As New PortShopForm(Screens.MainForm)
        shop.ShowTradeHome()
        Handle(shop, "cList_RowSelected", 0, 0)
        Handle(shop, "cList_RowSelected", 0, 0)
        AssertSecondSlotStaysShown(shop, CType(Member(shop, "crewSlots"), PictureBox()), "CrewSlot_MouseUp", "ApItem_MouseUp", "apItemIcons")
    End Sub

    <Fact>
    Public Sub ConsumingARecoveryItemRaisesActionPointsAndLowersItsCount()
        NewGameOnForm(7)
        Screens.Game.Location = 1
        Screens.Ships.AddItem(160)
        Screens.Ships.AddItem(160)
        Screens.Game.AddFame(100000)             ' levels up, so the points are not held at the level's cap
        Screens.Game.ConsumeActionPoints(30)
        Dim menu As New TownMenu(Screens.MainForm)
        menu.ShowMenu()
        Assert.Equal("アイテムを選択してください", Member(menu, "statusMessage"))

        Handle(menu, "OnItemGridRowSelected", 0, 5)
        Dim points As Integer = Screens.Game.ActionPoints
        Answering(menu, "MessageDialog", "OnMessageClosed", Sub() Handle(menu, "OnMenuButtonClicked", "確定"))
        Assert.Equal(points + Screens.ShipItems.GetItem(160).Defense, Screens.Game.ActionPoints)
        Assert.Equal(1, Screens.Ships.GetItemCount(160))
    End Sub
End Class
