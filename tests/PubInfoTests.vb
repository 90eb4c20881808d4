Imports System.Reflection
Imports Xunit

Public Class PubInfoTests
    <Fact>
    Public Sub TreatingTakesGoldOnceAndTheDrawnLineRevealsAPirateFleet()
        NewGameOnForm(3)
        Dim island As Integer = Screens.Game.CurrentIsland
        ' Reads the private pirates field by reflection and counts enabled pirates whose Score is
        ' at least GetPirateMaxHp of their Health; a full report should raise this count by one.
        Dim pirates As Func(Of Integer) = Function() CType(Member(Screens.TradeGoods, "pirates"), IEnumerable).Cast(Of StatBlock)().Count(Function(p) p.IsEnabled AndAlso p.Score >= Screens.TradeGoods.GetPirateMaxHp(p.Health))
        ' Steers the draw (reputation after the treat + days + turns) to 5 mod 20: the full pirate report.
        Dim lot As Integer = Screens.Islands.GetReputation(island) + 1 + Screens.Game.Days + Screens.Game.Turns
        ' VB's Mod keeps the sign of the dividend, so adding 20 and taking Mod again gives 0 to
        ' 19. Lot minus this amount is then 5 mod 20: lot 3 gives 18 (3 − 18 = −15), and lot 27
        ' gives 2.
        Screens.Game.ConsumeActionPoints(((lot - 5) Mod 20 + 20) Mod 20, False)
        Dim revealed As Integer = pirates()
        Dim gold As Integer = Screens.Game.Gold
        ' The treat costs the island's price level times 100; a positive cost makes the gold
        ' change visible.
        Dim cost As Integer = Screens.Islands.GetPriceLevel(island) * 100
        Assert.True(cost > 0)
        Dim pub As New BartenderPanel(Screens.MainForm)
        pub.RefreshSlots()
        Dim click As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)

        ' The question, then the bartender's line.
        Assert.Equal(2, AnsweringOK(pub, Sub() Handle(pub, "Bartender_MouseUp", Nothing, click)))
        Assert.Equal(gold - cost, Screens.Game.Gold)
        Assert.True(Screens.Islands.TreatedToday)
        ' The bartender's line must reveal exactly one more pirate fleet than before.
        Assert.Equal(revealed + 1, pirates())

        ' Again in the same turn: only the "already treated" line, no gold.
        Assert.Equal(1, AnsweringOK(pub, Sub() Handle(pub, "Bartender_MouseUp", Nothing, click)))
        Assert.Equal(gold - cost, Screens.Game.Gold)
    End Sub

    <Fact>
    Public Sub IslandPageListsEveryShippedIslandWithItsVisitsAndBackReturnsToPort()
        NewGameOnForm(3)
        ' This raises island 3's count, so the check that GetPortSeed(3) is positive has a nonzero
        ' visit count to find.
        Screens.Islands.IncrementVillageCounter(3)
        Dim info As New PortMapPanel(Screens.MainForm)
        Dim returned As Boolean = False
        AddHandler info.ReturnToPort, Sub() returned = True
        info.ShowProfilePage()
        Handle(info, "p_Click", "島")

        Dim list As GraphicalGridControl = Member(info, "cList")
        Assert.True(list.Visible)
        Dim ids As New List(Of Integer)
        ' One row is read for each of the 20 islands; the empty cell in row 20 and the sorted IDs
        ' 1 to 20 show that each island is listed exactly once, in any order.
        For row As Integer = 0 To 19
            Dim id As Integer = CInt(list.GetCellValueByHeader(row, "ID"))
            ids.Add(id)
            Assert.Equal(Screens.Islands.GetPlaceName(id), list.GetCellValueByHeader(row, "島名"))
            Assert.Equal(CStr(Screens.Islands.GetPortSeed(id)), list.GetCellValueByHeader(row, "訪問回数"))
        Next
        Assert.Equal("", list.GetCellValue(20, 0))
        Assert.Equal(Enumerable.Range(1, 20), ids.OrderBy(Function(i) i))
        Assert.True(Screens.Islands.GetPortSeed(3) > 0)

        Handle(info, "CloseCheck", "港に戻る")
        Assert.True(returned)
    End Sub

    ' 酒場: a new game's start island has captains in its pub, whatever the seed. The one captain
    ' whose condition is a dock (拠点) refuses while there is none and joins once one is bought;
    ' 編成 then lists the captain.
    <Fact>
    Public Sub ACaptainJoinsThroughThePubOnlyOnceTheConditionIsMet()
        For Each seed As Integer In {3, 8, 21}
            NewGameOnForm(seed)
            Dim startPub As New BartenderPanel(Screens.MainForm)
            startPub.RefreshSlots()
            ' Every seed must put a captain ID greater than 0 in the first pub slot.
            Assert.True(CType(Member(startPub, "captainIds"), Integer())(0) > 0, "seed " & seed)
        Next
        ' Single requires exactly one crew whose Timeout is the HasDock condition; its Threshold
        ' is used as the island and its Offset as the captain ID.
        Dim captain As DeviceRegisters = CType(Member(Screens.Ships, "crews"), Collection).Cast(Of DeviceRegisters)().Single(Function(c) c.Timeout = CrewManager.ConditionKind.HasDock)
        ' The player is moved to that island so its pub offers this captain.
        Screens.Game.Location = captain.Threshold
        Dim pub As New BartenderPanel(Screens.MainForm)
        pub.RefreshSlots()
        ' The captain's slot is found by ID, and the portrait at the same index is the one
        ' clicked.
        Dim slot As Integer = Array.IndexOf(CType(Member(pub, "captainIds"), Integer()), captain.Offset)
        Dim portrait As PictureBox = CType(Member(pub, "pbCaptains"), PictureBox())(slot)
        Dim click As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
        ' While there is no dock, the click still answers two messages, but the captain stays
        ' inactive.
        Assert.Equal(2, AnsweringOK(pub, Sub() Handle(pub, "Captain_MouseUp", portrait, click)))
        Assert.False(captain.Active)

        ' Buying a dock on the captain's island meets the HasDock condition.
        Screens.TradeGoods.BuyDock(captain.Threshold)
        Assert.Equal(2, AnsweringOK(pub, Sub() Handle(pub, "Captain_MouseUp", portrait, click)))
        Assert.True(captain.Active)
        Dim formation As New PortScreen(Screens.MainForm)
        formation.BeginRoleChange()
        Dim list As GraphicalGridControl = Member(formation, "cList")
        ' All rows from 0 to LastRow are scanned for the captain's ID.
        Assert.Contains(CStr(captain.Offset), Enumerable.Range(0, list.LastRow + 1).Select(Function(r) list.GetCellValueByHeader(r, "ID")))
    End Sub
End Class
