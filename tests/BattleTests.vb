Imports System.Reflection
Imports Xunit

Public Class BattleTests
    ' Clicks the shown drawn button with this caption on the screen's picture, as the player would.
    Private Shared Sub Click(ByVal form As Form, ByVal caption As String)
        ' Searches only two levels deep, the form's screens and their direct children, and clicks
        ' the first visible MenuButton whose caption matches exactly, so a button nested deeper is
        ' never found.
        For Each screen As Control In form.Controls
            For Each c As Control In screen.Controls
                Dim b As MenuButton = TryCast(c, MenuButton)
                If b IsNot Nothing AndAlso b.Visible AndAlso b.Caption = caption Then
                    ' OnClick is protected on Control, so it is reached through reflection with
                    ' NonPublic and Instance flags; it raises the button's Click event directly,
                    ' without any mouse input.
                    GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(b, {EventArgs.Empty})
                    Return
                End If
            Next
        Next
        ' Reaching here means no visible button had the caption, which fails the calling test.
        Throw New InvalidOperationException(caption & " is not shown")
    End Sub

    ' A small ship of the player's, by its id, fleet slot and hull.
    Private Shared Function SmallShip(ByVal id As Integer, ByVal slot As Integer, ByVal hull As Integer) As PlayerProfile
        Dim ship As New PlayerProfile(Screens.GameTitle)
        With ship
            ' The slot goes into both Strength and Deaths, and Notes is built as slot + 1 before
            ' the string join, so slot 0 gives "1番船".
            .Level = id : .Strength = slot : .Deaths = slot : .Agility = 50 : .Name = "小型船" : .Notes = slot + 1 & "番船"
            ' The hull argument lands in Mana; the sinking test passes 0 here for one ship.
            .Luck = 300 : .Dexterity = 300 : .Mana = hull : .Health = 500 : .Speed = 500 : .Focus = 10 : .Defense = 10
        End With
        Return ship
    End Function

    ' One weak pirate ship in slot 1 with a single crew.
    Private Shared Function WeakRaider() As EquipmentState
        Dim raider As New EquipmentState(Screens.GameTitle)
        With raider
            .Bonus = 1 : .FleetSlot = 1 : .Durability = 1 : .Rarity = 100 : .Icon = "100" : .Weight = 1 : .Tier = 10 : .StackLimit = 50 : .Prefix = "小型船" : .Suffix = "海賊船1"
        End With
        Return raider
    End Function

    <Fact>
    Public Sub BoardingBeatsAWeakPirateAndTheVoyageGoesOnAsWon()
        Screens.Game.StartNewGame(1)
        Dim form As New Form With {.Size = New Size(1120, 630)}
        form.Show()
        Dim battle As New BattleScreen(form)
        Dim ships As New Collection
        ' The key "ID1" follows the id passed as the first argument.
        ships.Add(SmallShip(1, 0, 500), "ID1")
        Dim pirate As New StatBlock(Screens.GameTitle)
        pirate.Stamina = 1 : pirate.Mana = 10
        Dim raider As EquipmentState = WeakRaider()
        Dim pirates As New Collection
        pirates.Add(raider)
        ' Nullable so that Assert.True fails when PlayerRetreated is never raised, not only when
        ' it reports False.
        Dim won As Boolean? = Nothing
        AddHandler battle.PlayerRetreated, Sub(r) won = r

        battle.BeginEncounter(ships, pirate, pirates)
        Click(form, "切込")
        ' One boarding click must bring the raider's Durability from 1 to 0.
        Assert.Equal(0, raider.Durability)
        Click(form, "確認")
        Assert.True(won)
        ' The single ship is still in the collection after the win.
        Assert.Equal(1, ships.Count)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub StayingReportsOnTheHarborAndConfirmingGoesOnToTheNextTurn()
        TestGame.NewGame(7)
        Dim form As New Form With {.Size = New Size(1120, 630)}
        form.Show()
        Dim harbor As New HarborScreen(form)
        Dim proceeded As Integer = 0
        AddHandler harbor.Proceeded, Sub() proceeded += 1

        ' VoyageCount is checked before and after 確認, so the count advances by exactly one, from 1
        ' to 2, when the report is confirmed.
        harbor.ShowRewardResult(0, New Collection(), 0, 0, 0, "この島に滞在しました", False)
        Assert.Equal(1, Screens.Game.VoyageCount)
        Click(form, "確認")
        Assert.Equal(1, proceeded)
        Assert.Equal(2, Screens.Game.VoyageCount)
        form.Dispose()
    End Sub

    ' A season ended eighth in the guild pays gold between what the seventh and the ninth get.
    <Fact>
    Public Sub ASeasonEndedEighthInTheGuildPaysItsGold()
        TestGame.NewGame(7)
        Dim form As New Form With {.Size = New Size(1120, 630)}
        form.Show()
        Dim harbor As New HarborScreen(form)
        Dim above As Integer = 0
        For Each fleet As Nation In CType(Member(Screens.Crew, "fleets"), Collection)
            fleet.Harvest = 0
            If fleet.Province = Screens.Calendar.GetCurrentRegionIndex() AndAlso above < 7 Then
                fleet.Harvest = 100000
                above += 1
            End If
        Next
        Assert.Equal(8, Screens.Crew.GetGuildRank())
        Dim gold As Integer = Screens.Game.Gold
        ' The report waits for 確認, which CloseDialog stands for.
        Answering(harbor, "waiting", "CloseDialog", Sub() Handle(harbor, "ShowSeasonEnd"))
        ' An eighth place is expected to pay exactly 9000 gold.
        Assert.Equal(gold + 9000, Screens.Game.Gold)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub AShipSunkInAFullFleetClosesUpTheSlotsBehindIt()
        Screens.Game.StartNewGame(1)
        Dim form As New Form With {.Size = New Size(1120, 630)}
        form.Show()
        Dim battle As New BattleScreen(form)
        Dim ships As New Collection
        ' Six ships fill slots 0 to 5, and only slot 2 gets hull 0.
        For slot As Integer = 0 To 5
            Dim owned As PlayerStats = Screens.TradeGoods.CreateRecruit(1, slot)
            Screens.TradeGoods.AddShip(owned)
            owned.Mana = slot
            ' Keys follow owned.Strength, the same value passed as the ship's id.
            ships.Add(SmallShip(owned.Strength, slot, If(slot = 2, 0, 500)), "ID" & owned.Strength)
        Next
        Dim pirate As New StatBlock(Screens.GameTitle)
        pirate.Stamina = 1 : pirate.Mana = 10
        Dim pirates As New Collection
        pirates.Add(WeakRaider())

        battle.BeginEncounter(ships, pirate, pirates)
        Click(form, "切込")
        Dim slots As New List(Of Integer)
        For Each ship As PlayerProfile In ships
            slots.Add(ship.Strength)
        Next
        ' Sorting keeps the check independent of the collection's order after removal.
        slots.Sort()
        ' Slots 0 to 5 without slot 2 would leave {0, 1, 3, 4, 5}; expecting {0, 1, 2, 3, 4} means
        ' the three ships behind each moved down one slot.
        Assert.Equal({0, 1, 2, 3, 4}, slots)
        form.Dispose()
    End Sub
End Class
