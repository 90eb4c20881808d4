Imports System.Reflection
Imports Xunit

Public Class SchemeGuildTests
    ' Puts the first listed navigator and the listed good needing the most (or least) wit on the 安売り
    ' scheme; returns that good.
    Private Shared Function ChooseSale(panel As VoyagePanel, most As Boolean) As Integer
        Dim goods As GraphicalGridControl = Member(panel, "cProductList")
        Dim row As Integer = 0
        For r As Integer = 1 To goods.LastRow
            If Screens.Islands.CalcSaleIncome(CInt(goods.GetCellValueByHeader(r, "ID"))) > Screens.Islands.CalcSaleIncome(CInt(goods.GetCellValueByHeader(row, "ID"))) = most Then row = r
        Next
        Handle(panel, "cListSelect", 0, 0)
        Handle(panel, "cProductListSelect", row, 0)
        Return CInt(goods.GetCellValueByHeader(row, "ID"))
    End Function

    ' By the code's rule (keisan \ 5 * 4 is keisan \ 20 in VB), 安売り surely fails when the navigators'
    ' wit is under a twentieth of what the good needs and surely succeeds when it is all of it even after
    ' the mood's cut (to a fifth at most); only success starts the island's discount. The fee is paid
    ' either way; without it, 確定 only tells お金が足りません。
    <Fact>
    Public Sub SaleSchemeSucceedsOrFailsByWitAndNeedsItsFee()
        NewGameOnForm(5)
        Screens.Game.AddActionPoints(100)
        Dim panel As New VoyagePanel(Screens.MainForm)
        panel.StartSale()
        Dim crew As GraphicalGridControl = Member(panel, "cList")
        Dim good As Integer = ChooseSale(panel, True)
        Assert.True(Screens.Ships.GetAbilityValue(CInt(crew.GetCellValueByHeader(0, "ID")), DeviceRegisters.RegisterIndex.Intellect) < Screens.Islands.CalcSaleIncome(good) \ 20)
        Dim gold As Integer = Screens.Game.Gold
        Answering(panel, "cMSG", "cmsgDecision", Sub() Handle(panel, "ButtonClick", "確定"))
        Assert.False(Screens.Islands.HasPromotion(WorldManager.PromotionKind.Sale, good))
        Assert.Equal(gold - Screens.Islands.CalcSaleFee(good), Screens.Game.Gold)

        Dim id As Integer = CInt(crew.GetCellValueByHeader(0, "ID"))
        good = ChooseSale(panel, False)
        Dim learned As Boolean
        While Screens.Ships.GetAbilityValue(id, DeviceRegisters.RegisterIndex.Intellect) < Screens.Islands.CalcSaleIncome(good) * 5
            Screens.Ships.TrainAbility(id, DeviceRegisters.RegisterIndex.Intellect, 1000, learned)
        End While
        Answering(panel, "cMSG", "cmsgDecision", Sub() Handle(panel, "ButtonClick", "確定"))
        Assert.True(Screens.Islands.HasPromotion(WorldManager.PromotionKind.Sale, good))

        Screens.Game.SpendGold(Screens.Game.Gold)
        good = ChooseSale(panel, False)
        Answering(panel, "cMSG", "cmsgDecision", Sub() Handle(panel, "ButtonClick", "確定"))
        Assert.Contains("お金が足りません。", CStr(Member(panel, "msgtxt")))
        Assert.False(Screens.Islands.HasPromotion(WorldManager.PromotionKind.Sale, good))
    End Sub

    ' Taking one of two chosen navigators off with a right click, or using an action point item,
    ' leaves the other navigator's card shown in its slot.
    <Fact>
    Public Sub TheNavigatorsLeftInTheSlotsStayShown()
        NewGameOnForm(5)
        Screens.Game.IncrementUpgrade(GameState.UpgradeKind.Navigators)
        Dim panel As New VoyagePanel(Screens.MainForm)
        panel.StartSale()
        Handle(panel, "cListSelect", 0, 0)
        Handle(panel, "cListSelect", 0, 0)
        AssertSecondSlotStaysShown(panel, CType(Member(panel, "cPlayer"), PictureBox()), "surfaceUp", "btngdMouseUp", "cBtnGd")
    End Sub

    ' A 金貨納品 request taken from the guild's board (確定) is on the 納品 board; delivering for it at
    ' its island pays the gold and adds its GP reward.
    <Fact>
    Public Sub DeliveringGoldForATakenRequestAddsItsGuildPoints()
        NewGameOnForm(5)
        Dim guild As New GuildPanel(Screens.MainForm)
        guild.ShowRequests()
        Dim index As Integer = 0
        Dim request As EightCounterStore = Nothing
        For Each offer As EightCounterStore In Screens.Calendar.GetOfferedRequests()
            If offer.Counter02 = GuildManager.RequestKind.金貨納品 Then request = offer : Exit For
            index += 1
        Next
        Handle(guild, "OnMouseEvent", CType(Member(guild, "DispBMs"), PictureBox())(index), Nothing)
        Answering(guild, "cMSG", "cMSG_はい", Sub() Handle(guild, "OnDispZentai", "確定"))
        Assert.Same(request, Screens.Calendar.GetActiveRequests()(1))

        Screens.Game.Location = request.Counter03
        Dim gold As Integer = Screens.Game.Gold
        Dim points As Integer = Screens.Calendar.GetCurrentGuildPoints()
        Handle(guild, "OnDispZentai", "納品")
        Answering(guild, "cMSG", "cMSG_はい", Sub() Handle(guild, "OnDispIraiKTI", "0"))
        Assert.Equal(points + request.Counter04, Screens.Calendar.GetCurrentGuildPoints())
        Assert.Equal(gold - request.Counter08, Screens.Game.Gold)
        Assert.Equal(0, Screens.Calendar.GetActiveRequestCount())
    End Sub

    ' A request taken from the guild's offers (確定) leaves the offers and is on the board of taken
    ' requests (納品); dropping it as the 破棄 button does removes it and counts one cancel.
    <Fact>
    Public Sub TakenRequestIsOnBoardAndDroppingItCountsACancel()
        TestGame.NewGame(5)
        Dim guild As New GuildManager
        guild.StartNewGame(1, 0)
        Dim offers As Integer = guild.GetOfferedRequests().Count
        Dim offer As EightCounterStore = CType(guild.GetOfferedRequests()(1), EightCounterStore)
        guild.ActivateOffer(offer.Counter01)
        Assert.Equal(offers - 1, guild.GetOfferedRequests().Count)
        Dim taken As EightCounterStore = CType(guild.GetActiveRequests()(1), EightCounterStore)
        Assert.Same(offer, taken)
        guild.RemoveActiveRequest(taken.Counter01)
        guild.HandleDroppedRequest()
        Assert.Equal(0, guild.GetActiveRequestCount())
        Assert.Equal(1, guild.SumFirstBonus())
    End Sub

    ' GP交換: marking gold exchanges (交換) past the GP held only tells GPが足りません, and 確定 exchanges
    ' nothing. With the points, a goods row and an equipment row each count up with 交換, and 確定
    ' exchanges both, taking the GP of both rows.
    <Fact>
    Public Sub ExchangingCountedRowsOfEveryKindTakesTheirPointsAndRefusesPastThePointsHeld()
        NewGameOnForm(5)
        Dim guild As New GuildPanel(Screens.MainForm)
        guild.ShowRequests()
        Handle(guild, "OnDispZentai", "GP交換")
        Dim list As GraphicalGridControl = Member(guild, "cList")
        Dim row As Integer = 0
        While CInt(list.GetCellValueByHeader(row, "GuildItemType")) <> GuildManager.ExchangeKind.Gold
            row += 1
        End While
        Dim gold As Integer = Screens.Game.Gold
        Dim count As Integer = 0
        While count * CInt(list.GetCellValueByHeader(row, "必要GP")) <= Screens.Calendar.GetCurrentGuildPoints()
            Handle(guild, "On_KomokuC", row, 4)
            count += 1
        End While
        Assert.Equal(CStr(count), list.GetCellValueByHeader(row, "交換数"))
        Assert.Equal("GPが足りません", CStr(Member(guild, "CMSGstr")))
        Handle(guild, "OnDispZentai", "確定")
        Assert.Equal(gold, Screens.Game.Gold)

        Screens.Calendar.UpdateCurrentTerritory(100000)
        Handle(guild, "OnDispZentai", "GP交換")
        Dim points As Integer = Screens.Calendar.GetCurrentGuildPoints()
        Dim ids As New Dictionary(Of GuildManager.ExchangeKind, Integer)
        For row = 0 To list.LastRow
            Dim kind As GuildManager.ExchangeKind = CInt(list.GetCellValueByHeader(row, "GuildItemType"))
            If (kind = GuildManager.ExchangeKind.Goods OrElse kind = GuildManager.ExchangeKind.Equipment) AndAlso Not ids.ContainsKey(kind) Then
                ids(kind) = CInt(list.GetCellValueByHeader(row, "ID"))
                Handle(guild, "On_KomokuC", row, 4)
                Handle(guild, "On_KomokuC", row, 4)
                Assert.Equal("2", list.GetCellValueByHeader(row, "交換数"))
                points -= 2 * CInt(list.GetCellValueByHeader(row, "必要GP"))
            End If
        Next
        Assert.Equal(2, ids.Count)
        Answering(guild, "cMSG", "cMSG_はい", Sub() Handle(guild, "OnDispZentai", "確定"))
        Assert.Equal(2, Screens.Ships.GetItemQuantity(ids(GuildManager.ExchangeKind.Goods)))
        Assert.True(Screens.TradeGoods.HasEquipment(ids(GuildManager.ExchangeKind.Equipment), 2))
        Assert.Equal(points, Screens.Calendar.GetCurrentGuildPoints())
    End Sub
End Class
