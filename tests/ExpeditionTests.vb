Imports System.Reflection
Imports Xunit

Public Class ExpeditionTests
    ' Clicks the drawn button as the player would, and answers every dialog it opens with OK.
    Private Shared Sub Click(screen As Object, button As MenuButton, closed As String)
        Dim running As Boolean = True
        Dim answerer As New Threading.Thread(Sub()
                                                 While running
                                                     If Member(screen, "cMSG") IsNot Nothing Then Handle(screen, closed)
                                                     Threading.Thread.Sleep(20)
                                                 End While
                                             End Sub)
        answerer.Start()
        Try
            GetType(Control).GetMethod("OnClick", Flags).Invoke(button, {EventArgs.Empty})
        Finally
            running = False
            answerer.Join()
        End Try
    End Sub

    ' 訓練: with nobody placed 確定 shows the code's message and takes nothing. The first two listed
    ' crew dropped on the slots and trained in 統率 three times (action points refilled) have
    ' grown in it, and each run took the fee.
    <Fact>
    Public Sub TrainingTwoCrewRaisesTheirAbilityAndTakesTheFee()
        NewGameOnForm(7)
        Screens.Game.Location = 1
        Screens.Game.IncrementUpgrade(GameState.UpgradeKind.Training)
        Dim training As New ExpeditionScreen(Screens.MainForm)
        training.Begin()
        Dim confirm As MenuButton = CType(Member(training, "メニューボタン"), MenuButton())(1)
        Dim gold As Integer = Screens.Game.Gold
        Click(training, confirm, "cMSG_Closed")
        Assert.Equal("訓練を実行する航海士がいません", Member(training, "実行不能メッセージ"))
        Assert.Equal(gold, Screens.Game.Gold)

        Dim list As GraphicalGridControl = CType(Member(training, "cList"), GraphicalGridControl)
        Dim crew() As Integer = {CInt(list.GetCellValueByHeader(0, "ID")), CInt(list.GetCellValueByHeader(1, "ID"))}
        Dim before() As Integer = crew.Select(Function(id) Screens.Ships.GetAbilityValue(id, DeviceRegisters.RegisterIndex.統率, True, False)).ToArray()
        For run As Integer = 1 To 3
            For i As Integer = 0 To 1
                Dim slot As PictureBox = CType(Member(training, "航海士枠"), PictureBox())(i)
                Handle(training, "航海士枠_DragDrop", slot, New DragEventArgs(New DataObject("航海士:" & crew(i)), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move))
            Next
            Click(training, confirm, "cMSG_Closed")
            Screens.Game.AddActionPoints(10)
        Next

        Assert.Equal(gold - Screens.Islands.GetVillageLevel(1) * 20 * 2 * 3, Screens.Game.Gold)
        For i As Integer = 0 To 1
            Assert.True(Screens.Ships.GetAbilityValue(crew(i), DeviceRegisters.RegisterIndex.統率, True, False) > before(i))
        Next
    End Sub

    ' 訓練: taking one of two placed crew off with a right click, or using an action point item,
    ' leaves the other crew's card shown in its slot.
    <Fact>
    Public Sub TheCrewLeftInTheSlotsStayShown()
        NewGameOnForm(7)
        Screens.Game.Location = 1
        Screens.Game.IncrementUpgrade(GameState.UpgradeKind.Training)
        Dim training As New ExpeditionScreen(Screens.MainForm)
        training.Begin()
        Dim list As GraphicalGridControl = CType(Member(training, "cList"), GraphicalGridControl)
        Dim slots() As PictureBox = CType(Member(training, "航海士枠"), PictureBox())
        For i As Integer = 0 To 1
            Handle(training, "航海士枠_DragDrop", slots(i), New DragEventArgs(New DataObject("航海士:" & list.GetCellValueByHeader(0, "ID")), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move))
        Next
        AssertSecondSlotStaysShown(training, slots, "航海士枠_MouseUp", "APアイテム_MouseUp", "APアイテム")
    End Sub

    ' 探検: with no crew the code's reason is kept for 確定; two crew sent to an area work it,
    ' pay its cost, are marked as used and the result is shown.
    <Fact>
    Public Sub ExplorationWithTwoCrewWorksTheAreaAndReportsIt()
        NewGameOnForm(7)
        Screens.Game.Location = 1
        Screens.Game.IncrementUpgrade(GameState.UpgradeKind.Expedition)
        Dim exploration As New ExplorationPanel(Screens.MainForm)
        Dim dialogs As Integer = 0
        AddHandler exploration.DialogOpening, Sub() dialogs += 1
        exploration.RefreshAreas()
        Handle(exploration, "cMap_AreaClicked", 0)
        Handle(exploration, "cMap_Cleared")
        Assert.Equal("探検する航海士がいません", Member(exploration, "mMsg"))

        Handle(exploration, "ListRowSelected", 0, 0)
        Handle(exploration, "ListRowSelected", 0, 0)
        Dim crew() As Integer = CType(Member(exploration, "AssignedSlots"), Integer()).Take(2).ToArray()
        Dim worked As Integer = Screens.Islands.GetSpot(1, 1).Counter2
        Dim level As Integer = Screens.Islands.GetSpotLevel(1, 1)
        Dim points As Integer = Screens.Game.ActionPoints
        Click(exploration, CType(Member(exploration, "MenuButtons"), MenuButton())(1), "mFinishing")

        Assert.Equal(1, dialogs)
        Assert.True(Screens.Islands.GetSpot(1, 1).Counter2 > worked OrElse Screens.Islands.GetSpotLevel(1, 1) > level)
        Assert.Equal(points - Screens.Game.GetCapacity(2, GameState.CapacityKind.Expedition), Screens.Game.ActionPoints)
        Assert.True(crew.All(Function(id) id > 0 AndAlso Screens.Ships.IsMoodFlagged(id)))
    End Sub

    ' An area at level 10 worked to exactly its cost stays at level 10, fully worked.
    <Fact>
    Public Sub AnAreaWorkedToExactlyItsLastCostStaysFinished()
        NewGame(7)
        Dim spot As MediumSettings = Screens.Islands.GetSpot(1, 1)
        spot.Counter3 = 10
        Dim cost As Integer = Screens.Islands.GetSpotCost(1, 1)
        Assert.True(Screens.Islands.TryWorkSpot(1, 1, cost, 0))
        Assert.Equal(10, spot.Counter3)
        Assert.Equal(cost, spot.Counter2)
    End Sub

    ' 調査 and 発掘 on the region's explored areas: an area whose ruin is not found is not taken for 調査
    ' (the code's message); two crew survey the ruin, and once a floor is surveyed two crew dig
    ' it the next turn. Each run advances the ruin and shows its result.
    <Fact>
    Public Sub SurveyAndExcavationWithTwoCrewWorkTheRuin()
        NewGameOnForm(7)
        Screens.Game.Location = 1
        Screens.Game.IncrementUpgrade(GameState.UpgradeKind.Survey)
        Screens.Game.IncrementUpgrade(GameState.UpgradeKind.Excavation)
        For a As Integer = 1 To 8
            Screens.Islands.GetSpot(1, a).Counter3 = 10
        Next
        ' The found ruin of the fewest stars, whose dig a new game's gold pays.
        Dim area As Integer = Enumerable.Range(1, 9).Where(Function(a) Screens.Islands.HasRuinAt(1, a)).OrderBy(Function(a) Screens.ShipItems.GetRuinRecord(Screens.Islands.FindRuinIdAt(1, a)).Length).First()
        Dim bare As Integer = Enumerable.Range(1, 9).First(Function(a) Not Screens.Islands.HasRuinAt(1, a))
        Dim ruin As ExtendedSettings = Screens.Islands.GetRuin(Screens.Islands.FindRuinIdAt(1, area))
        Dim dialogs As Integer = 0

        Dim survey As New SurveyScreen(Screens.MainForm)
        AddHandler survey.DialogOpening, Sub() dialogs += 1
        survey.RefreshMap()
        Handle(survey, "Event_ClickRumor", bare - 1)
        Handle(survey, "ListRowSelected", 0, 0)
        Assert.Contains("調査する場所が選択されていません", CStr(Member(survey, "mMsg")))
        Handle(survey, "Event_ClickRumor", area - 1)
        Handle(survey, "Event_BeforeMove")
        Handle(survey, "ListRowSelected", 0, 0)
        Dim surveyed As Integer = ruin.Counter1 + ruin.Counter6 * 100000
        Click(survey, CType(Member(survey, "MenuButtons"), MenuButton())(1), "mFinishing")
        Assert.Equal(1, dialogs)
        Assert.True(ruin.Counter1 + ruin.Counter6 * 100000 > surveyed)

        If ruin.Counter6 <= ruin.Counter8 Then ruin.Counter6 = ruin.Counter8 + 1
        Screens.Game.AddActionPoints(10)
        Screens.Ships.ClearMoodFlags()
        Dim excavation As New ExcavationPanel(Screens.MainForm)
        AddHandler excavation.DialogOpening, Sub() dialogs += 1
        excavation.RefreshSlots()
        Handle(excavation, "cMap_cItemMko", area - 1)
        Handle(excavation, "cMap_cItemRefresh")
        Handle(excavation, "ListRowSelected", 0, 0)
        Handle(excavation, "ListRowSelected", 0, 0)
        Dim dug As Integer = ruin.Counter7 + ruin.Counter8 * 100000
        Click(excavation, CType(Member(excavation, "MenuButtons"), MenuButton())(1), "mFinishing")
        Assert.Equal(2, dialogs)
        Assert.True(ruin.Counter7 + ruin.Counter8 * 100000 > dug)
    End Sub
End Class
