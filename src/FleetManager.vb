' Holds the fleet side of the game state in one class: owned ships, item stock and per-ship
' equipment slots, blueprint flags, used-ship offers, one shipyard with at most one build in
' progress, improvement map cells, pirates with their generated fleets, and four battle counters.
' A ship's Strength is its id and collection key, and its Mana is its formation slot: 0 to 5 form
' the fleet, 6 to 17 are moored at the dock, and -1 marks a purchase before placement. Queries
' scan the Collections and read catalogue data through Screens.ShipItems, Screens.Islands and
' Screens.Game. The shipyard object exists only after InitializeMap or DeserializeState, and
' SerializeState writes fourteen sections in the order DeserializeState reads them.
Option Explicit On

''' <summary>
''' Keyed collections here use "ID" followed by the entity's own id field, and DeserializeState
''' rebuilds exactly those keys, so any new add path must use the same key form or later lookups and
''' removals by key will miss.
''' </summary>
Public Class FleetManager

    '建造船コレクション
    Dim ownedShips As New Collection
    ''' <summary>
    ''' Item stock as PairState entries: First is the item id and Second the number owned, keyed
    ''' "ID" &amp; item id; equipped copies stay counted here, and the free count is Second minus
    ''' CountEquippedItems.
    ''' </summary>
    Dim itemStock As New Collection
    ''' <summary>
    ''' Equipment slots as AttributeSet entries: Width is a slot id unique across all ships and the
    ''' collection key, Depth the owning ship id, Scale the slot number on that ship counted from 1,
    ''' and Height the equipped item id or 0 when empty.
    ''' </summary>
    Dim equipmentSlots As New Collection
    ''' <summary>
    ''' One FlagPair per ship definition: Count holds the ship type id and the key is "ID" &amp;
    ''' that id; IsEnabled turns True once MarkAreaCleared runs, and only enabled types appear in
    ''' GetBuildableShips.
    ''' </summary>
    Dim areaFlags As New Collection
    ''' <summary>
    ''' Used-ship offers as PlayerStats; before purchase Strength is the offer number used in the
    ''' key, and BuyUsedShip replaces it with a real ship id when moving the entry to ownedShips.
    ''' </summary>
    Dim recruits As New Collection
    ''' <summary>
    ''' The single shipyard: Infantry is the dock's port id with 0 meaning none, Cavalry the
    ''' shipyard level capped at 60, Archers the experience toward the next level, Siege the mooring
    ''' capacity and Navy the build turns left, 0 when idle.
    ''' </summary>
    Dim shipyard As Garrison
    ''' <summary>
    ''' The ship under construction; it has no id or slot until UpdateCrewStatus places it, and it
    ''' is Nothing when no build runs.
    ''' </summary>
    Dim buildingShip As PlayerStats
    '船改修フラグ
    Dim mapCells As New Collection
    '海賊
    Dim pirates As New Collection
    '海賊船
    Dim pirateShips As New Collection
    'セーブ用変数群
    Dim winCounter As Counter
    ''' <summary>
    ''' The four counters fill save sections 10 to 13: winCounter sums the points passed to
    ''' RecordPirateRank, lossCounter counts RecordDefeat, retreatCounter counts RecordDraw and
    ''' expeditionCounter counts RecordVictory.
    ''' </summary>
    Dim lossCounter As Counter
    Dim retreatCounter As Counter
    Dim expeditionCounter As Counter
#Region "海賊討伐系"
    ''' <summary>
    ''' Walks the fleet slots and, for each one that holds a ship, asks Screens.Ships.FindRoleCrew
    ''' for that slot's captain; a result of 0 makes the answer False and stops both loops. Empty
    ''' slots are skipped, so with capacity 3 and ships only in slots 0 and 2, both with captains,
    ''' the answer is True.
    ''' </summary>
    Public Function HasAllCaptains() As Boolean
        Dim result As Boolean = True
        ' The FleetCapacity upgrade level is the number of slots checked, so slots at or beyond it
        ' are ignored even when occupied.
        For slot As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.FleetCapacity) - 1
            For Each ship As PlayerStats In ownedShips
                If ship.Mana = slot Then
                    Dim captain As Integer = Screens.Ships.FindRoleCrew(slot, CrewManager.CrewRole.Captain)
                    If captain = 0 Then
                        result = False
                    End If
                    ' Only the first ship found in a slot is checked, relying on one ship per
                    ' slot.
                    Exit For
                End If
            Next
            If result = False Then Exit For
        Next
        Return result
    End Function
    ''' <summary>
    ''' Pirates are keyed "ID" &amp; id; removing an unknown id raises inside Collection.Remove and
    ''' the empty Catch turns it into a no-op.
    ''' </summary>
    Public Sub RemovePirate(pirateId As Integer)
        Try
            pirates.Remove("ID" & pirateId)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Only the pirates entry goes; the pirate's ships in pirateShips are left in place, and
    ''' UpdatePirateStrength below performs the same removal.
    ''' </summary>
    Public Sub DefeatPirates(pirateId As Integer)
        RemovePirate(pirateId)
    End Sub
    Public Sub UpdatePirateStrength(pirateId As Integer)
        RemovePirate(pirateId)
    End Sub
    ''' <summary>
    ''' Chooses one enabled pirate still below its maximum knowledge and raises its Score through
    ''' SetPirateHp, returning the pirate's id, held in its Health field, or -1 when no pirate
    ''' qualifies. The first pass counts candidates and the second walks to the randomly picked
    ''' position among them, so both passes must apply the same filter.
    ''' </summary>
    Public Function RevealPirateFleet(fullReveal As Boolean) As Integer
        Dim targetId As Integer = -1
        Dim count As Integer = 0
        For Each item In pirates
            With DirectCast(item, StatBlock)
                If .IsEnabled = True AndAlso .Score < GetPirateMaxHp(.Health) Then
                    count += 1
                End If
            End With
        Next
        If count > 0 Then
            ' pick is a position among the candidates only, counted from 0 by the second pass
            ' below.
            Dim pick As Integer = Helpers.NextRandom(0, count - 1)
            count = 0
            For Each item In pirates
                With DirectCast(item, StatBlock)
                    If .IsEnabled = True AndAlso .Score < GetPirateMaxHp(.Health) Then
                        If pick = count Then
                            targetId = .Health
                            Dim maxHp As Integer = GetPirateMaxHp(.Health)
                            ' A full reveal adds the whole maximum, which SetPirateHp clamps;
                            ' otherwise half is added with integer division, e.g. maximum 100 and
                            ' Score 30 gives 30 + 50 = 80.
                            If fullReveal = True Then
                                SetPirateHp(.Health, maxHp)
                            Else
                                SetPirateHp(.Health, maxHp \ 2)
                            End If
                            Exit For
                        Else
                            count += 1
                        End If
                    End If
                End With
            Next

        End If
        Return targetId
    End Function

    '海賊の知ってるレベルを上げる
    Public Function SetPirateHp(pirateId As Integer, amount As Integer) As Boolean
        ' Finds the pirate by scanning for its id, adds amount to Score, or sets Score straight to
        ' the maximum when amount is 0, then clamps. Returns True only when clamping happened:
        ' maximum 80, Score 70, amount 20 gives 90, cut to 80, True; amount 0 sets exactly 80 and
        ' returns False. Unknown ids change nothing and return False.
        Dim capped As Boolean = False
        For Each item In pirates
            With DirectCast(item, StatBlock)
                If .Health = pirateId Then
                    If amount = 0 Then
                        .Score = GetPirateMaxHp(pirateId)
                    Else
                        .AddScore(amount)
                    End If
                    If .Score > GetPirateMaxHp(pirateId) Then
                        .Score = GetPirateMaxHp(pirateId)
                        capped = True
                    End If
                    Exit For
                End If
            End With
        Next
        Return capped
    End Function
    Public Function SetScouted(pirateId As Integer, amount As Integer) As Boolean
        Return SetPirateHp(pirateId, amount)
    End Function
    ''' <summary>
    ''' Wisdom needed for a trick: rank (Stamina) times 60 plus the truncated value of rank squared
    ''' × 10 × (1.2 − Score/maximum), so it falls as knowledge grows. Rank 2 has maximum 100, and at
    ''' Score 0 this is 120 + 48 = 168. A missing id gives 0 through the empty Catch.
    ''' </summary>
    Public Function GetRequiredWisdom(pirateId As Integer) As Integer
        Dim wisdom As Integer = 0
        Try
            Dim pirate As StatBlock = pirates("ID" & pirateId)
            Dim maxHp As Integer = GetPirateMaxHp(pirateId)
            ' Score divided by the maximum is a Double division, so the factor moves from 1.2 at
            ' no knowledge down to about 0.2 at full knowledge.
            wisdom = pirate.Stamina * 60 + Fix((pirate.Stamina ^ 2) * 10 * (1.2 - pirate.Score / maxHp))
        Catch ex As Exception

        End Try
        Return wisdom
    End Function
    Public Function GetSchemeRequirement(pirateId As Integer) As Integer
        Return GetRequiredWisdom(pirateId)
    End Function
    ''' <summary>
    ''' Maximum knowledge for a pirate is 30 × rank + 10 × rank squared, e.g. rank 3 gives 90 + 90 =
    ''' 180. The ^ operator yields a Double that is converted back to Integer on assignment. A
    ''' missing id gives 0.
    ''' </summary>
    Public Function GetPirateMaxHp(pirateId As Integer) As Integer
        Dim maxHp As Integer = 0
        Try
            Dim pirate As StatBlock = pirates("ID" & pirateId)
            maxHp = 30 * pirate.Stamina + pirate.Stamina ^ 2 * 10
        Catch ex As Exception

        End Try
        Return maxHp
    End Function
    Public Function GetIntelThreshold(pirateId As Integer) As Integer
        Return GetPirateMaxHp(pirateId)
    End Function
    '索敵に要る知略は、海賊を知り尽くすのに要る値
    Public Function GetScoutRequirement(pirateId As Integer) As Integer
        ' Scouting uses the same figure as the knowledge maximum, so a pirate's whole knowledge
        ' range is the requirement.
        Return GetPirateMaxHp(pirateId)
    End Function
    ''' <summary>
    ''' Cost for a feint from the level Screens.Islands.GetPortLevel returns for
    ''' Screens.Game.ShipCount, which this class passes wherever a port id is expected: 50 × level +
    ''' 10 × level squared, so level 4 gives 200 + 160 = 360.
    ''' </summary>
    Public Function GetFeintRequirement() As Integer
        Dim cost As Integer = 0

        Dim level As Integer = Screens.Islands.GetPortLevel(Screens.Game.ShipCount)
        cost = 50 * level + (level ^ 2) * 10
        Return cost
    End Function
    ''' <summary>
    ''' Search cost grows quadratically with rank: 100 × rank + 200 × rank squared, e.g. rank 2
    ''' gives 200 + 800 = 1000; a missing id gives 0.
    ''' </summary>
    Public Function GetSearchCost(pirateId As Integer) As Integer
        Dim cost As Integer = 0
        Try
            Dim pirate As StatBlock = pirates("ID" & pirateId)
            cost = 100 * pirate.Stamina + pirate.Stamina ^ 2 * 200
        Catch ex As Exception

        End Try
        Return cost
    End Function
    Public Function GetScoutCost(pirateId As Integer) As Integer
        Return GetSearchCost(pirateId)
    End Function

    ''' <summary>
    ''' Trick cost, shaped like GetRequiredWisdom with larger factors: rank × 1000 plus the
    ''' truncated value of rank squared × 500 × (1.2 − Score/maximum). Rank 2 with maximum 100 costs
    ''' 2000 + 2400 = 4400 at Score 0, and the second term shrinks as knowledge grows.
    ''' </summary>
    Public Function GetTrickCost(pirateId As Integer) As Integer
        Dim cost As Integer = 0
        Try
            Dim pirate As StatBlock = pirates("ID" & pirateId)
            Dim maxHp As Integer = GetPirateMaxHp(pirateId)
            cost = pirate.Stamina * 1000 + Fix((pirate.Stamina ^ 2) * 500 * (1.2 - pirate.Score / maxHp))
        Catch ex As Exception

        End Try
        Return cost
    End Function
    Public Function GetSchemeCost(pirateId As Integer) As Integer
        Return GetTrickCost(pirateId)
    End Function
    ''' <summary>
    ''' Builds the display row for one pirate: cell 0 is its rank, cell 1 its knowledge as "Score /
    ''' maximum" or, for the trick action literal, the required wisdom, with the matching cost
    ''' appended for the search and trick actions. Cells 3 to 8 list fleet slots 1 to 6, with ship
    ''' names only from 50 percent knowledge, and cell 2 shows the reward only at 100 percent. A
    ''' missing id returns the row as far as it was filled.
    ''' </summary>
    Public Function GetPirateRecord(pirateId As Integer, action As String) As CrewRow
        Dim row As New CrewRow(8)
        Try
            Dim pirate As StatBlock = pirates("ID" & pirateId)

            With row
                .SetCell(0, pirate.Stamina)
                Dim maxHp As Integer = GetPirateMaxHp(pirateId)
                Dim cost As Integer = 0
                ' The two action literals select GetSearchCost or GetTrickCost; any other action
                ' leaves cost at 0, so no cost text is appended.
                If action = "索敵" Then
                    .SetCell(1, pirate.Score & " / " & maxHp)
                    cost = GetSearchCost(pirateId)
                ElseIf action = "詭計" Then
                    .SetCell(1, "詭計必要知略" & GetRequiredWisdom(pirateId))
                    cost = GetTrickCost(pirateId)
                Else
                    .SetCell(1, pirate.Score & " / " & maxHp)
                End If
                If cost > 0 Then
                    .SetCell(1, .GetCell(1) & " 計略費用 = " & cost)
                End If
                ' Knowledge percent is truncated, so Score 49 of 100 gives 49 and keeps ship names
                ' hidden while 50 reveals them.
                Dim percent As Integer = Fix(pirate.Score / maxHp * 100)
                If percent >= 50 Then
                    ' Slots are scanned in order 1 to 6 and the first ship with that Bonus is
                    ' used; a slot with no ship leaves its cell untouched.
                    For slot As Integer = 1 To 6
                        For Each ship As EquipmentState In pirateShips
                            If ship.ItemId = pirateId AndAlso ship.Bonus = slot Then
                                Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(ship.Quantity)
                                .SetCell(slot + 2, slot & "番艦" & definition.Name)
                                Exit For
                            End If
                        Next
                    Next
                Else
                    For slot As Integer = 1 To 6
                        For Each ship As EquipmentState In pirateShips
                            If ship.ItemId = pirateId AndAlso ship.Bonus = slot Then
                                .SetCell(slot + 2, slot & "番艦 不明")
                                Exit For
                            End If
                        Next
                    Next

                End If
                If percent >= 100 Then
                    ' Gold and Materials rewards show the amount held in Experience; the two chest
                    ' kinds look up a unit or a ship item by the id stored in Level. CreatePirates
                    ' always assigns ItemChest with Experience 1.
                    Select Case pirate.Gold
                        Case RewardKind.Gold
                            .SetCell(2, "金貨" & pirate.Experience)
                        Case RewardKind.Materials
                            .SetCell(2, "資材" & pirate.Experience)
                        Case RewardKind.TreasureChest
                            Dim unit As UnitStats = Screens.ShipItems.GetUnit(pirate.Level)
                            .SetCell(2, "宝箱 " & unit.Name)
                        Case RewardKind.ItemChest
                            Dim reward As ItemRecord = Screens.ShipItems.GetShipItem(pirate.Level)
                            .SetCell(2, "宝箱 " & reward.Name)

                    End Select
                Else
                    .SetCell(2, "")
                End If
            End With
        Catch ex As Exception

        End Try
        Return row
    End Function


    ''' <summary>
    ''' Only enables a pirate that already exists, which is how a hidden pirate from CreatePirates
    ''' becomes visible; unknown ids are ignored.
    ''' </summary>
    Public Sub AddPirate(pirateId As Integer)
        Try
            Dim pirate As StatBlock = pirates("ID" & pirateId)
            pirate.IsEnabled = True
        Catch ex As Exception

        End Try
    End Sub

    '海賊が知られているか？
    Public Function HasPirate(pirateId As Integer) As Boolean
        ' True only for an existing, enabled entry with this id, so disabled hidden pirates count
        ' as unknown.
        Dim result As Boolean = False
        For Each item In pirates
            With DirectCast(item, StatBlock)
                If .Health = pirateId AndAlso .IsEnabled = True Then
                    result = True
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    Public Function HasPirates(pirateId As Integer) As Boolean
        Return HasPirate(pirateId)
    End Function
    ''' <summary>
    ''' Starts at True and only turns False when an enabled pirate with this id already has full
    ''' knowledge, so unknown or disabled ids also return True.
    ''' </summary>
    Public Function CanScout(pirateId As Integer) As Boolean
        Dim result As Boolean = True
        For Each item In pirates
            With DirectCast(item, StatBlock)
                If .Health = pirateId AndAlso .IsEnabled = True Then
                    If .Score < GetPirateMaxHp(.Health) Then
                        Exit For
                    Else
                        result = False
                        Exit For
                    End If
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns an image key from the pirate's state. It counts as identified once Score reaches the
    ''' smaller of rank × 100 and the maximum; up to rank 7 that is the maximum itself (rank 7 gives
    ''' 700 both ways), while rank 8 needs 800 of its 880. An open pirate-hunt request from
    ''' Screens.Calendar switches to the request variants, and unknown ids keep the default key.
    ''' </summary>
    Public Function GetPirateImageName(pirateId As Integer) As String
        Dim kind As String = "海賊未判明"
        For Each item In pirates
            With DirectCast(item, StatBlock)
                If .Health = pirateId Then
                    Dim identified As Boolean = False
                    If .Score >= Math.Min(.Stamina * 100, GetPirateMaxHp(.Health)) Then
                        identified = True
                    End If
                    If Screens.Calendar.HasRequest(GuildManager.RequestKind.PirateHunt, pirateId, 0) = True Then
                        If identified = True Then
                            kind = "海賊依頼"
                        Else
                            kind = "海賊依頼未判明"
                        End If
                    Else
                        If identified = True Then
                            kind = "海賊"
                        End If

                    End If
                    Exit For
                End If
            End With
        Next
        Return kind
    End Function
    '海賊ランク別の海賊船の種類
    Private Function GetPirateShipTypes(rank As Integer) As Integer()
        ' Values are ship type ids later passed to Screens.ShipItems.GetShipDefinition; ranks
        ' outside 1 to 10, including 0, get the single type 30.
        Dim types() As Integer
        Select Case rank
            Case 1
                types = New Integer() {2, 3, 4, 6, 7}
            Case 2
                types = New Integer() {5, 6, 7, 8, 9, 10}
            Case 3
                types = New Integer() {5, 9, 11, 12, 13}
            Case 4
                types = New Integer() {9, 11, 13, 14, 15}
            Case 5
                types = New Integer() {11, 14, 15, 17, 18}
            Case 6
                types = New Integer() {11, 14, 15, 17}
            Case 7
                types = New Integer() {15, 17, 19, 20}
            Case 8
                types = New Integer() {17, 19, 20, 21}
            Case 9
                types = New Integer() {21, 22, 23, 24}
            Case 10
                types = New Integer() {23, 24, 25, 26}
            Case Else
                types = New Integer() {30}
        End Select
        Return types
    End Function
    '海賊艦隊数
    Private Function GetPirateFleetSize(rank As Integer) As Integer
        ' Ranks outside 1 to 10 keep the default 6, which is also the largest size and matches the
        ' six slots GetPirateShips and GetPirateRecord read.
        Dim size As Integer = 6
        Select Case rank
            Case 1
                size = 2
            Case 2
                size = 3
            Case 3
                size = 3
            Case 4
                size = 4
            Case 5
                size = 4
            Case 6
                size = 5
            Case 7
                size = 5
            Case 8
                size = 6
            Case 9
                size = 6
            Case 10
                size = 6
        End Select
        Return size
    End Function
    ''' <summary>
    ''' Rolls three stats with Helpers.CreateRandomArray, with bounds scaled by rank and a band
    ''' chosen by ship type id: up to 10, 11 to 20, and above 20. Rank 3 with type 12 uses bounds 39
    ''' and 63. The three values become Power, Socket and RequiredLevel on the pirate ship.
    ''' </summary>
    Private Function RollPirateStats(shipType As Integer, rank As Integer) As Integer()
        Dim stats() As Integer
        Dim typeId As Integer = shipType
        If typeId <= 10 Then
            stats = Helpers.CreateRandomArray(3, rank * 6, rank * 14, 0)
        ElseIf typeId <= 20 Then
            stats = Helpers.CreateRandomArray(3, rank * 13, rank * 21, 0)
        Else
            stats = Helpers.CreateRandomArray(3, rank * 20, rank * 28, 0)
        End If
        Return stats
    End Function
    ''' <summary>
    ''' Builds a fresh fleet for a pirate without storing it in pirateShips, using the same per-ship
    ''' setup as CreatePirates. Types come from the pirate's rank; when the first roll is divisible
    ''' by 4 every ship gets one fixed type, otherwise each ship draws its own.
    ''' </summary>
    Public Function CreatePirateFleet(pirate As StatBlock) As Collection
        Dim result As New Collection
        Dim rank As Integer = pirate.Stamina
        Dim types As Integer() = GetPirateShipTypes(rank)
        Dim fixedType As Integer = 0
        If Helpers.NextRandom(1, 100) Mod 4 = 0 Then
            ' The fixed type comes from a seeded draw whose seed is itself a fresh random number,
            ' so it does not repeat between calls.
            fixedType = types(Helpers.NextSeededRandom(0, types.Count - 1, Helpers.NextRandom(1, 1000000)))
        End If

        Dim fleetSize As Integer = GetPirateFleetSize(rank)
        For index = 0 To fleetSize - 1
            Dim shipType As Integer = 0
            If fixedType > 0 Then
                shipType = fixedType
            Else
                shipType = types(Helpers.NextRandom(0, types.Count - 1))
            End If

            Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(shipType)
            Dim ship As New EquipmentState("王国見聞録2")
            Dim stats() As Integer = RollPirateStats(shipType, rank)
            With ship
                ' ItemId links the ship to its pirate by the pirate's Health id, and Bonus is the
                ' 1-based slot that GetPirateShips and GetPirateRecord match on.
                .ItemId = pirate.Health
                .Bonus = index + 1
                .FleetSlot = index + 1
                .Quantity = shipType
                ' Combat stats are copied from the definition, and Icon below takes the copied
                ' AntiAir value held in Rarity.
                .Weight = definition.Accuracy
                .Durability = definition.Torpedo
                .Rarity = definition.AntiAir
                .Slot = definition.Evasion
                .Tier = definition.Ammo
                .Value = definition.Range
                .Power = stats(0)
                .Socket = stats(1)
                .RequiredLevel = stats(2)
                .Prefix = definition.Name
                .Suffix = "海賊船" & index + 1
                .Icon = .Rarity
                ' definition.Cost is the size class 1 to 3, so capacity becomes 48, 72 or 96.
                .StackLimit = GetShipCapacity(definition.Cost)
            End With
            result.Add(ship)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Replaces all pirates and pirate ships with a new set drawn from seed, and returns one row
    ''' per hidden pirate with its id in cell 0 and rank in cell 1. Ids are a shuffle of 1 to 8, so
    ''' each pirate gets a distinct key; ranks are drawn with bounds minRank and the current port
    ''' level, and the count comes from counts(0).
    ''' </summary>
    Public Function CreatePirates(seed As Integer, Optional hiddenCount As Integer = 2) As Collection
        Dim hiddenRows As New Collection

        ' Twenty sub-seeds are drawn: 0 decides the count, 1 the ranks, 2 the hidden order, 3 the
        ' ids, 4 the reward seeds, and 5 onward one per pirate, which needs at most index 12 for
        ' eight pirates.
        Dim seeds() As Integer = Helpers.CreateShuffledSequence(20, 1, 1000000, seed)
        'ランク数
        Dim counts() As Integer = Helpers.CreateShuffledSequence(1, 5, 8, seeds(0))
        'HQレベル
        Dim portLevel As Integer = Screens.Islands.GetPortLevel(Screens.Game.ShipCount)
        ' Ranks stay within three levels of the port level: level 5 gives bounds 2 and 5, while
        ' level 2 would give -1 and keeps the floor of 1.
        Dim minRank As Integer = 1
        If portLevel - 3 >= 1 Then
            minRank = portLevel - 3
        End If
        Dim pirateIds() As Integer = Helpers.ShuffleArray(Helpers.CreateSequence(1, 8), seeds(3))
        Dim ranks() As Integer = Helpers.CreateShuffledSequence(counts(0), minRank, portLevel, seeds(1))
        Dim hiddenOrder() As Integer = Helpers.ShuffleArray(Helpers.CreateSequence(1, counts(0)), seeds(2))
        Dim rewardSeeds() As Integer = Helpers.CreateShuffledSequence(counts(0), 1, 1000000, seeds(4))
        Dim hiddenAdded As Integer = 0
        ' Clearing both collections first means the keyed adds below never meet a key left from an
        ' earlier set.
        pirates.Clear()
        pirateShips.Clear()
        For index = 1 To counts(0)
            Dim pirate As New StatBlock("王国見聞録2")
            ' One roll scaled by rank is stored in Mana, with bounds rank × 10 + 15 and rank × 30
            ' + 25, e.g. 35 and 85 for rank 2.
            Dim hpRolls() As Integer = Helpers.CreateShuffledSequence(1, ranks(index - 1) * 10 + 15, ranks(index - 1) * 30 + 25, seeds(index + 4))


            Dim shipTypes() As Integer = GetPirateShipTypes(ranks(index - 1))
            Dim fixedType As Integer = 0
            ' The fixed-type choice depends only on the pirate's seed, so it repeats for the same
            ' seed, but the non-fixed types below come from Helpers.NextRandom, which takes no
            ' seed here.
            If seeds(index + 4) Mod 4 = 0 Then
                fixedType = shipTypes(Helpers.NextSeededRandom(0, shipTypes.Count - 1, seeds(index + 4)))
            End If
            With pirate
                .Stamina = ranks(index - 1)
                .Health = pirateIds(index - 1)
                .Mana = hpRolls(0)
                .IsEnabled = True
                .Gold = RewardKind.ItemChest
                ' A chance of 1000 makes RollDropItem always drop, and the rank becomes its
                ' maxSlot, so stronger pirates can carry higher-slot items.
                .Level = RollDropItem(.Stamina, 1000, rewardSeeds(index - 1))
                .Experience = 1
                ' A pirate is hidden when its 1-based position appears among the first hiddenCount
                ' entries of hiddenOrder; it is disabled and reported, and hiddenAdded stops the
                ' search once hiddenCount pirates are hidden.
                If hiddenAdded < hiddenCount Then
                    For position = 0 To hiddenCount - 1
                        If hiddenOrder(position) = index Then
                            .IsEnabled = False
                            Dim row As New CrewRow(3)
                            row.SetCell(0, .Health)
                            row.SetCell(1, .Stamina)
                            hiddenRows.Add(row)
                            hiddenAdded += 1
                            Exit For
                        End If
                    Next
                End If
            End With

            ' The key must be "ID" & Health because every lookup by pirate id builds it that way.
            pirates.Add(pirate, "ID" & pirate.Health)
            Dim fleetSize As Integer = GetPirateFleetSize(ranks(index - 1))
            For shipIndex = 0 To fleetSize - 1
                Dim shipType As Integer = 0
                If fixedType > 0 Then
                    shipType = fixedType
                Else
                    shipType = shipTypes(Helpers.NextRandom(0, shipTypes.Count - 1))
                End If
                Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(shipType)
                Dim ship As New EquipmentState("王国見聞録2")
                Dim stats() As Integer = RollPirateStats(shipType, ranks(index - 1))
                With ship
                    .ItemId = pirate.Health
                    .Bonus = shipIndex + 1
                    .FleetSlot = shipIndex + 1
                    .Quantity = shipType
                    .Weight = definition.Accuracy
                    .Durability = definition.Torpedo
                    .Rarity = definition.AntiAir
                    .Slot = definition.Evasion
                    .Tier = definition.Ammo
                    .Value = definition.Range
                    .Power = stats(0)
                    .Socket = stats(1)
                    .RequiredLevel = stats(2)
                    .Prefix = definition.Name
                    .Suffix = "海賊船" & shipIndex + 1
                    .Icon = .Rarity
                    .StackLimit = GetShipCapacity(definition.Cost)
                End With
                pirateShips.Add(ship)
            Next
        Next
        Return hiddenRows
    End Function
    ''' <summary>
    ''' Returns a blank StatBlock instead of Nothing for a missing id, so callers always get an
    ''' object whose fields hold the constructor defaults.
    ''' </summary>
    Public Function GetPirate(pirateId As Integer) As StatBlock
        Try
            Dim pirate As StatBlock = pirates("ID" & pirateId)
            Return pirate
        Catch ex As Exception
            Dim pirate As New StatBlock("王国見聞録2")
            Return pirate
        End Try


    End Function
    ''' <summary>
    ''' Collects the pirate's ships in slot order 1 to 6, one per slot, skipping empty slots.
    ''' </summary>
    Public Function GetPirateShips(pirateId As Integer) As Collection
        Dim result As New Collection
        For slot As Integer = 1 To 6
            For Each ship As EquipmentState In pirateShips
                If ship.ItemId = pirateId AndAlso ship.Bonus = slot Then
                    result.Add(ship)
                    Exit For
                End If
            Next
        Next
        Return result
    End Function
#End Region
    ''' <summary>
    ''' Adds count to winCounter and the same amount to sea points in Screens.Game; SpawnPirates
    ''' below only forwards here.
    ''' </summary>
    Public Sub RecordPirateRank(count As Integer)
        winCounter.Increase(count)
        Screens.Game.AddSeaPoints(count)
    End Sub
    Public Sub SpawnPirates(count As Integer)
        RecordPirateRank(count)
    End Sub
    ''' <summary>
    ''' These record methods only raise a counter by 1; RecordPirateLoss, RecordPirateTruce and
    ''' RemovePirates forward to them and change no pirate data.
    ''' </summary>
    Public Sub RecordDefeat()
        lossCounter.Increase(1)
    End Sub
    Public Sub RecordPirateLoss()
        RecordDefeat()
    End Sub
    Public Sub RecordDraw()
        retreatCounter.Increase(1)
    End Sub
    Public Sub RecordPirateTruce()
        RecordDraw()
    End Sub
    Public Sub RecordVictory()
        expeditionCounter.Increase(1)
    End Sub
    Public Sub RemovePirates()
        RecordVictory()
    End Sub
    ''' <summary>
    ''' Points come from winCounter, while GetBattleWins reads expeditionCounter, the counter
    ''' RecordVictory increases.
    ''' </summary>
    Public Function GetBattlePoints() As Integer
        Dim count As Integer = winCounter.GetValue()
        Return count
    End Function

    Public Function GetBattleLosses() As Integer
        Dim count As Integer = lossCounter.GetValue()
        Return count
    End Function


    Public Function GetBattleDraws() As Integer
        Dim count As Integer = retreatCounter.GetValue()
        Return count
    End Function


    Public Function GetBattleWins() As Integer
        Dim count As Integer = expeditionCounter.GetValue()
        Return count
    End Function
    ''' <summary>
    ''' Looks up the bonus table, whose triples hold a size class, a bonus kind and an amount; the
    ''' first match wins and a missing pair gives 0. GetBonusValue performs the same lookup.
    ''' </summary>
    Private Function GetBonusRate(shipClass As Integer, kind As BonusKind) As Integer
        Dim amount As Integer = 0
        Dim table As Collection = Screens.ShipItems.GetBonusTable()
        Dim bonusSlot As ItemSlot = Screens.ShipItems.GetBonusSlot(kind)
        For Each entry In table
            With DirectCast(entry, ScoreTriple)
                If .FirstScore = shipClass AndAlso .SecondScore = kind Then
                    amount = .ThirdScore
                    Exit For
                End If
            End With
        Next
        Return amount
    End Function

    ''' <summary>
    ''' The table is searched by the ship's size class in definition.Cost, and the label is the
    ''' bonus slot's label followed by "-N%" for Discount or "+N" otherwise; no match returns an
    ''' empty string.
    ''' </summary>
    Public Function GetBonusLabel(shipType As Integer, kind As BonusKind) As String
        Dim label As String = ""
        Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(shipType)
        Dim table As Collection = Screens.ShipItems.GetBonusTable()
        Dim bonusSlot As ItemSlot = Screens.ShipItems.GetBonusSlot(kind)
        For Each entry In table
            With DirectCast(entry, ScoreTriple)
                If .FirstScore = definition.Cost AndAlso .SecondScore = kind Then
                    If kind = BonusKind.Discount Then
                        label = bonusSlot.SlotLabel & "-" & .ThirdScore & "%"
                    Else
                        label = bonusSlot.SlotLabel & "+" & .ThirdScore
                    End If
                    Exit For
                End If
            End With
        Next
        Return label
    End Function
    ''' <summary>
    ''' Compares the first argument with BonusTime, x with Retries and y with Streak, the three
    ''' fields InitializeMap fills with a cell's column, row and level; only unopened cells count.
    ''' </summary>
    Public Function HasUnopenedCell(shipType As Integer, x As Integer, y As Integer) As Boolean
        Dim result As Boolean = False
        For Each entry In mapCells
            With DirectCast(entry, MissionState)
                If .BonusTime = shipType AndAlso .Retries = x AndAlso .Streak = y AndAlso .IsCompleted = False Then
                    result = True
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Finds the map cell for this area (Score) and bonus kind (Rank) and returns True only when
    ''' that cell is opened; an unopened or missing cell gives False. Callers pass a ship type id as
    ''' the area number.
    ''' </summary>
    Private Function HasBonus(shipType As Integer, kind As BonusKind) As Boolean
        Dim result As Boolean = False
        For Each entry In mapCells
            With DirectCast(entry, MissionState)
                If .Score = shipType AndAlso .Rank = kind Then
                    If .IsCompleted = False Then
                        Exit For
                    Else
                        result = True
                        Exit For
                    End If
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' One row per ship definition, with cells 1 to 9 for bonus kinds 1 to 9: an opened bonus shows
    ''' its amount, as "-N%" for kind 9 (Discount) and "+N" otherwise, and an unopened one shows
    ''' "×"; cell 10 holds the type id.
    ''' </summary>
    Public Function GetBlueprintRows() As ArrayList
        Dim rows As New ArrayList
        Dim definitions As Collection = Screens.ShipItems.GetShipDefinitions()
        For Each entry In definitions
            With DirectCast(entry, ShipDefinition)
                Dim row As New CrewRow(11)
                row.SetCell(0, .Name)
                For kind = 1 To 9
                    If HasBonus(.Id, CType(kind, BonusKind)) = True Then
                        Dim amount = GetBonusRate(.Cost, CType(kind, BonusKind))
                        If kind < 9 Then
                            row.SetCell(kind, "+" & amount)
                        Else
                            row.SetCell(kind, "-" & amount & "%")
                        End If
                    Else
                        row.SetCell(kind, "×")
                    End If
                Next
                row.SetCell(10, .Id)
                rows.Add(row)
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Same table lookup as GetBonusRate, returning 0 when the size class and kind pair is absent.
    ''' </summary>
    Private Function GetBonusValue(shipClass As Integer, kind As BonusKind) As Integer
        Dim amount As Integer = 0
        Dim table As Collection = Screens.ShipItems.GetBonusTable()
        For Each entry In table
            With DirectCast(entry, ScoreTriple)
                If .FirstScore = shipClass AndAlso .SecondScore = kind Then
                    amount = .ThirdScore
                    Exit For
                End If
            End With
        Next
        Return amount
    End Function

    ''' <summary>
    ''' Reports area and kind of the first unopened cell at these coordinates through the ByRef
    ''' arguments; when none matches they keep whatever the caller passed in.
    ''' </summary>
    Public Sub FindMapCell(shipType As Integer, x As Integer, y As Integer, ByRef area As Integer, ByRef kind As BonusKind)
        For Each entry In mapCells
            With DirectCast(entry, MissionState)
                If .BonusTime = shipType AndAlso .Retries = x AndAlso .Streak = y AndAlso .IsCompleted = False Then
                    area = .Score
                    kind = CType(.Rank, BonusKind)
                    Exit Sub
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' Opens the first cell for this area and kind, which makes HasBonus True and adds the bonus to
    ''' later builds, offers and listings.
    ''' </summary>
    Public Sub SetMapCellOpened(shipType As Integer, kind As BonusKind)
        For Each entry In mapCells
            With DirectCast(entry, MissionState)
                If .Score = shipType AndAlso .Rank = kind Then
                    .IsCompleted = True
                    Exit Sub
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Enables the blueprint flag for the type; an unknown key is ignored by the empty Catch.
    ''' </summary>
    Public Sub MarkAreaCleared(shipType As Integer)
        Try
            Dim area As FlagPair = areaFlags("ID" & shipType)
            area.IsEnabled = True
        Catch ex As Exception
        End Try
    End Sub
    Public Sub AddBlueprint(shipType As Integer)
        MarkAreaCleared(shipType)
    End Sub
    ''' <summary>
    ''' Scans instead of using the key, and returns False for types without a flag.
    ''' </summary>
    Public Function IsAreaCleared(shipType As Integer) As Boolean
        Dim result As Boolean = False
        For Each entry In areaFlags
            With DirectCast(entry, FlagPair)
                If .Count = shipType Then
                    result = .IsEnabled
                    Exit For
                End If
            End With
        Next
        Return result

    End Function
    ''' <summary>
    ''' Counts enabled blueprint flags, the same set GetBuildableShips lists.
    ''' </summary>
    Public Function CountBlueprints() As Integer
        Dim count As Integer = 0
        For Each area As FlagPair In areaFlags
            With area
                If .IsEnabled = True Then count += 1
            End With
        Next
        Return count
    End Function
    ''' <summary>
    ''' Class holds the base price; with the Discount bonus opened, the size-class percentage is
    ''' taken off and truncated, e.g. 1000 with 20 percent gives 800. Any failure in the lookup
    ''' returns 0.
    ''' </summary>
    Public Function GetDiscountedPrice(shipType As Integer) As Integer
        Dim price As Integer = 0
        Try
            Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(shipType)
            If HasBonus(shipType, BonusKind.Discount) Then
                Dim discount = GetBonusValue(definition.Cost, BonusKind.Discount)
                price = Fix(definition.[Class] * (1 - discount / 100))
            Else
                price = definition.[Class]
            End If
        Catch ex As Exception

        End Try
        Return price
    End Function
    Public Function GetShipPrice(shipType As Integer) As Integer
        Return GetDiscountedPrice(shipType)
    End Function
    ''' <summary>
    ''' Build turns start at the definition's Rarity; when the type's Level exceeds the shipyard
    ''' level, each missing level adds 3, 6 or 12 turns by size class. Size 2, Rarity 5, Level 8 at
    ''' shipyard level 5 gives 5 + 3 × 6 = 23. A size class outside 1 to 3 in that case, or any
    ''' failure such as a missing shipyard, gives 0.
    ''' </summary>
    Public Function GetExperienceNeeded(shipType As Integer) As Integer
        Dim turns As Integer = 0
        Try
            Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(shipType)
            If definition.Level <= shipyard.Cavalry Then
                turns = definition.Rarity
            Else
                Select Case definition.Cost
                    Case 1
                        turns = definition.Rarity + (definition.Level - shipyard.Cavalry) * 3
                    Case 2
                        turns = definition.Rarity + (definition.Level - shipyard.Cavalry) * 6
                    Case 3
                        turns = definition.Rarity + (definition.Level - shipyard.Cavalry) * 12

                End Select
            End If
        Catch ex As Exception

        End Try
        Return turns
    End Function
    ''' <summary>
    ''' One row per enabled blueprint with the stats a new build would get: each stat adds its bonus
    ''' when the matching cell is opened, and SetMark flags that cell. Kinds map to stats as in
    ''' GetShapeRows and StartShipBuild: Fortune to Armor, Firepower to Firepower, Armor to AntiAir,
    ''' Gunnery to Evasion, Defense to Accuracy, Melee to Range, Speed to Ammo and Turning to Fuel.
    ''' </summary>
    Public Function GetBuildableShips() As ArrayList
        Dim rows As New ArrayList
        For Each area As FlagPair In areaFlags
            With area
                If .IsEnabled = True Then
                    Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(.Count)
                    Dim row As New CrewRow(15)
                    With definition
                        row.SetCell(0, 0)
                        row.SetCell(1, .Name)
                        If HasBonus(.Id, BonusKind.Discount) = True Then
                            Dim price = GetDiscountedPrice(.Id)
                            row.SetCell(2, price)
                            row.SetMark(2, "")
                        Else
                            row.SetCell(2, .[Class])
                        End If
                        row.SetCell(3, .Speed)
                        If HasBonus(.Id, BonusKind.Fortune) Then
                            row.SetCell(4, .Armor + GetBonusValue(.Cost, BonusKind.Fortune))
                            row.SetMark(4, "")
                        Else
                            row.SetCell(4, .Armor)
                        End If
                        If HasBonus(.Id, BonusKind.Firepower) Then
                            row.SetCell(5, .Firepower + GetBonusValue(.Cost, BonusKind.Firepower))
                            row.SetMark(5, "")
                        Else
                            row.SetCell(5, .Firepower)
                        End If
                        row.SetCell(6, .Torpedo)
                        If HasBonus(.Id, BonusKind.Armor) Then
                            row.SetCell(7, .AntiAir + GetBonusValue(.Cost, BonusKind.Armor))
                            row.SetMark(7, "")
                        Else
                            row.SetCell(7, .AntiAir)
                        End If
                        If HasBonus(.Id, BonusKind.Gunnery) Then
                            row.SetCell(8, .Evasion + GetBonusValue(.Cost, BonusKind.Gunnery))
                            row.SetMark(8, "")
                        Else
                            row.SetCell(8, .Evasion)
                        End If
                        If HasBonus(.Id, BonusKind.Defense) Then
                            row.SetCell(9, .Accuracy + GetBonusValue(.Cost, BonusKind.Defense))
                            row.SetMark(9, "")
                        Else
                            row.SetCell(9, .Accuracy)
                        End If
                        If HasBonus(.Id, BonusKind.Melee) Then
                            row.SetCell(10, .Range + GetBonusValue(.Cost, BonusKind.Melee))
                            row.SetMark(10, "")
                        Else
                            row.SetCell(10, .Range)
                        End If

                        If HasBonus(.Id, BonusKind.Speed) Then
                            row.SetCell(11, .Ammo + GetBonusValue(.Cost, BonusKind.Speed))
                            row.SetMark(11, "")
                        Else
                            row.SetCell(11, .Ammo)
                        End If
                        If HasBonus(.Id, BonusKind.Turning) Then
                            row.SetCell(12, .Fuel + GetBonusValue(.Cost, BonusKind.Turning))
                            row.SetMark(12, "")
                        Else
                            row.SetCell(12, .Fuel)
                        End If

                        ' Cell 13 is the build time, cell 14 the size name and cell 15 the type id
                        ' that StartShipBuild takes.
                        row.SetCell(13, GetExperienceNeeded(.Id))
                        row.SetCell(14, GetShipClassName(.Cost))
                        row.SetCell(15, .Id)

                    End With
                    rows.Add(row)
                End If
            End With
        Next
        Return rows
    End Function
    ''' <summary>
    ''' Like GetBuildableShips but for every definition whether or not its blueprint is held, with
    ''' "○" or "×" in cell 1, price in cell 11 and the type's Level and Rarity in cells 13 and 14.
    ''' </summary>
    Public Function GetShapeRows() As ArrayList
        Dim rows As New ArrayList
        Dim definitions As Collection = Screens.ShipItems.GetShipDefinitions()
        For Each entry In definitions
            With DirectCast(entry, ShipDefinition)
                Dim row As New CrewRow(16)
                row.SetCell(0, .Name)
                Dim cleared As Boolean = IsAreaCleared(.Id)
                If cleared Then
                    row.SetCell(1, "○")
                Else
                    row.SetCell(1, "×")
                End If
                If HasBonus(.Id, BonusKind.Fortune) Then
                    row.SetCell(2, .Armor + GetBonusValue(.Cost, BonusKind.Fortune))
                    row.SetMark(2, "")
                Else
                    row.SetCell(2, .Armor)
                End If
                If HasBonus(.Id, BonusKind.Firepower) Then
                    row.SetCell(3, .Firepower + GetBonusValue(.Cost, BonusKind.Firepower))
                    row.SetMark(3, "")
                Else
                    row.SetCell(3, .Firepower)
                End If
                row.SetCell(4, .Torpedo)
                If HasBonus(.Id, BonusKind.Armor) Then
                    row.SetCell(5, .AntiAir + GetBonusValue(.Cost, BonusKind.Armor))
                    row.SetMark(5, "")
                Else
                    row.SetCell(5, .AntiAir)
                End If
                If HasBonus(.Id, BonusKind.Gunnery) Then
                    row.SetCell(6, .Evasion + GetBonusValue(.Cost, BonusKind.Gunnery))
                    row.SetMark(6, "")
                Else
                    row.SetCell(6, .Evasion)
                End If
                If HasBonus(.Id, BonusKind.Defense) Then
                    row.SetCell(7, .Accuracy + GetBonusValue(.Cost, BonusKind.Defense))
                    row.SetMark(7, "")
                Else
                    row.SetCell(7, .Accuracy)
                End If
                If HasBonus(.Id, BonusKind.Melee) Then
                    row.SetCell(8, .Range + GetBonusValue(.Cost, BonusKind.Melee))
                    row.SetMark(8, "")
                Else
                    row.SetCell(8, .Range)
                End If

                If HasBonus(.Id, BonusKind.Speed) Then
                    row.SetCell(9, .Ammo + GetBonusValue(.Cost, BonusKind.Speed))
                    row.SetMark(9, "")
                Else
                    row.SetCell(9, .Ammo)
                End If
                If HasBonus(.Id, BonusKind.Turning) Then
                    row.SetCell(10, .Fuel + GetBonusValue(.Cost, BonusKind.Turning))
                    row.SetMark(10, "")
                Else
                    row.SetCell(10, .Fuel)
                End If
                If HasBonus(.Id, BonusKind.Discount) = True Then
                    row.SetCell(11, GetDiscountedPrice(.Id))
                    row.SetMark(11, "")
                Else
                    row.SetCell(11, .[Class])
                End If
                row.SetCell(12, .Speed)
                row.SetCell(13, .Level)
                row.SetCell(14, .Rarity)
                row.SetCell(15, GetShipClassName(.Cost))
                row.SetCell(16, .Id)
                rows.Add(row)
            End With
        Next
        Return rows
    End Function
    ''' <summary>
    ''' Sums Power of the items equipped on this ship whose item Cost code belongs to the category:
    ''' Luck 1, Gunnery 2 to 4 (one code per size class), Defense 5, Melee 6, Speed 7 and Turning 8.
    ''' Passing equipped as False returns 0, which gives base stats.
    ''' </summary>
    Private Function GetEquipmentBonus(category As EquipmentCategory, shipId As Integer, equipped As Boolean) As Integer
        Dim total As Integer = 0
        If equipped = True AndAlso equipmentSlots.Count > 0 Then
            For Each entry In equipmentSlots
                With DirectCast(entry, AttributeSet)
                    Dim item As ItemRecord
                    If .Depth = shipId AndAlso .Height > 0 Then
                        item = Screens.ShipItems.GetShipItem(.Height)
                        Select Case category
                            Case EquipmentCategory.Luck
                                If item.Cost = 1 Then
                                    total += item.Power
                                End If
                            Case EquipmentCategory.Gunnery
                                Select Case item.Cost
                                    Case 2, 3, 4
                                        total += item.Power
                                End Select
                            Case EquipmentCategory.Defense
                                If item.Cost = 5 Then
                                    total += item.Power
                                End If
                            Case EquipmentCategory.Melee
                                If item.Cost = 6 Then
                                    total += item.Power
                                End If
                            Case EquipmentCategory.Speed
                                If item.Cost = 7 Then
                                    total += item.Power
                                End If
                            Case EquipmentCategory.Turning
                                If item.Cost = 8 Then
                                    total += item.Power
                                End If
                        End Select
                    End If
                End With
            Next
        End If
        Return total
    End Function
    ''' <summary>
    ''' Returns the lowest Width from 1 to 1000 that no slot uses, or 0 when all are taken; each
    ''' candidate rescans the whole collection.
    ''' </summary>
    Private Function NextEquipmentSlotId() As Integer
        Dim slotId As Integer = 0
        Dim used As Boolean
        For candidate = 1 To 1000
            used = False
            For Each entry In equipmentSlots
                With DirectCast(entry, AttributeSet)
                    If .Width = candidate Then
                        used = True
                        Exit For
                    End If
                End With
            Next
            If used = False Then
                slotId = candidate
                Exit For
            End If
        Next
        Return slotId
    End Function

    ''' <summary>
    ''' Removes every slot owned by the ship by its Width key; counts in itemStock are unchanged, so
    ''' those items become free copies.
    ''' </summary>
    Public Sub RemoveEquipmentOfShip(shipId As Integer)
        For Each entry In equipmentSlots
            With DirectCast(entry, AttributeSet)
                If .Depth = shipId Then
                    equipmentSlots.Remove("ID" & .Width)
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Adds slotCount empty slots numbered 1 upward, each with a fresh unique Width; a count of 0
    ''' or less adds none. The ship creation paths pass the ship's Attack value as the count.
    ''' </summary>
    Public Sub CreateEquipmentSlots(shipId As Integer, slotCount As Integer)
        For index = 1 To slotCount
            Dim slotItem As New AttributeSet("王国見聞録2")
            With slotItem
                .Width = NextEquipmentSlotId()
                .Depth = shipId
                .Height = 0
                .Scale = index
            End With
            equipmentSlots.Add(slotItem, "ID" & slotItem.Width)
        Next
    End Sub

    ''' <summary>
    ''' Returns the item in that slot, or 0 when it is empty or does not exist.
    ''' </summary>
    Public Function GetEquipmentId(shipId As Integer, slotNo As Integer) As Integer
        Dim itemId As Integer = 0
        For Each entry In equipmentSlots
            With DirectCast(entry, AttributeSet)
                If .Depth = shipId AndAlso .Scale = slotNo Then
                    itemId = .Height
                    Exit For
                End If
            End With
        Next
        Return itemId
    End Function
    ''' <summary>
    ''' Writes the item id into the matching slot without checking stock; HasEquipment is the check
    ''' for free copies. An absent slot leaves everything unchanged.
    ''' </summary>
    Public Sub SetEquipmentId(shipId As Integer, slotNo As Integer, itemId As Integer)
        For Each entry In equipmentSlots
            With DirectCast(entry, AttributeSet)
                If .Depth = shipId AndAlso .Scale = slotNo Then
                    .Height = itemId
                    Exit Sub
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Returns a dropped item id or 0. A chance of 1000 or more always drops; otherwise the rate is
    ''' 25 percent plus 1 to 10 by chance tier, e.g. chance 35 gives 30, compared with a seeded roll
    ''' from 1 to 100. Candidates are items with Slot up to maxSlot, and above maxSlot 10 also at
    ''' least (maxSlot − 10) × 3, so maxSlot 12 allows 6 to 12; the second seed picks the position.
    ''' </summary>
    Public Function RollDropItem(maxSlot As Integer, chance As Integer, seed As Integer) As Integer
        Dim itemId As Integer = 0
        Dim rolls() As Integer = Helpers.CreateShuffledSequence(2, 1, 100000, seed)
        Dim dropped As Boolean = False
        If chance >= 1000 Then
            dropped = True
        Else
            Dim rate As Integer = 25
            Select Case chance
                Case Is >= 60
                    rate += 10
                Case Is >= 50
                    rate += 8
                Case Is >= 40
                    rate += 6
                Case Is >= 30
                    rate += 5
                Case Is >= 25
                    rate += 4
                Case Is >= 20
                    rate += 3
                Case Is >= 10
                    rate += 2
                Case Is >= 5
                    rate += 1
            End Select

            If Helpers.NextSeededRandom(1, 100, rolls(0)) <= rate Then
                dropped = True

            End If
        End If
        If dropped Then

            Dim items As Collection = Screens.ShipItems.GetItems()
            Dim candidates As New Collection
            For Each entry In items
                With DirectCast(entry, ItemRecord)
                    If .Slot <= maxSlot Then
                        Dim eligible As Boolean = False
                        If maxSlot > 10 Then
                            If .Slot >= (maxSlot - 10) * 3 Then
                                eligible = True
                            End If
                        Else
                            eligible = True

                        End If
                        If eligible = True Then
                            Dim row As New CrewRow(1)
                            row.SetCell(0, .Id)
                            candidates.Add(row)
                        End If
                    End If
                End With
            Next
            ' Positions count from 1 to match the range the seeded pick was drawn from.
            Dim position As Integer = 1
            Dim pick() As Integer = Helpers.CreateShuffledSequence(1, 1, candidates.Count, rolls(1))
            For Each candidate As CrewRow In candidates
                If position = pick(0) Then
                    itemId = CInt(candidate.GetCell(0))
                    Exit For
                End If
                position += 1
            Next

        End If
        Return itemId
    End Function
    Public Function RollLevel(maxSlot As Integer, chance As Integer, seed As Integer) As Integer
        Return RollDropItem(maxSlot, chance, seed)
    End Function
    Public Function GetMaterialNo(maxSlot As Integer, chance As Integer, seed As Integer) As Integer
        Return RollDropItem(maxSlot, chance, seed)
    End Function
    ''' <summary>
    ''' Values up to 60 map directly to "se" plus the number; 61 to 70 share two images by odd or
    ''' even, as do 71 to 80; larger values return an empty string.
    ''' </summary>
    Public Function GetEquipmentImageName(value As Integer) As String
        Dim name As String = ""
        Try
            Select Case value
                Case Is <= 60
                    name = "se" & value
                Case Is <= 70
                    If value Mod 2 = 1 Then
                        name = "se61"
                    Else
                        name = "se62"
                    End If

                Case Is <= 80
                    If value Mod 2 = 1 Then
                        name = "se71"
                    Else
                        name = "se72"
                    End If
            End Select
        Catch ex As Exception

        End Try
        Return name
    End Function
    '船アイテムの画像名
    Public Function GetItemImageName(itemId As Integer) As String
        Return GetEquipmentImageName(itemId)
    End Function
    Public Function GetIconKey(itemId As Integer) As String
        Return GetEquipmentImageName(itemId)
    End Function
    Public Function GetShipPart(itemId As Integer) As String
        Return GetEquipmentImageName(itemId)
    End Function
    ''' <summary>
    ''' Empty when the item lookup fails.
    ''' </summary>
    Public Function GetEquipmentName(itemId As Integer) As String
        Dim name As String = ""
        Try
            Dim item As ItemRecord = Screens.ShipItems.GetShipItem(itemId)
            name = item.Name


        Catch ex As Exception

        End Try
        Return name

    End Function
    ''' <summary>
    ''' Increments the count of an item already held, otherwise adds a new entry with count 1 under
    ''' key "ID" &amp; itemId, the key ConsumeItem uses to remove it.
    ''' </summary>
    Public Sub AddItemStock(itemId As Integer)
        Dim found As Boolean = False
        For Each entry In itemStock
            With DirectCast(entry, PairState)
                If .First = itemId Then
                    found = True
                    .Second += 1
                    Exit For
                End If
            End With
        Next
        If found = False Then
            Dim item As ItemRecord = Screens.ShipItems.GetShipItem(itemId)
            Dim stock As New PairState("王国見聞録2")
            With stock
                .First = item.Id
                .Second = 1
            End With
            itemStock.Add(stock, "ID" & itemId)
        End If
    End Sub
    Public Sub AddItem(itemId As Integer)
        AddItemStock(itemId)
    End Sub
    ''' <summary>
    ''' True when the copies not on any ship reach amount; CountEquippedItems with 0 excludes no
    ''' ship because ship ids start at 1. Holding 3 with 2 equipped and amount 2 gives False, and an
    ''' item not held gives False.
    ''' </summary>
    Public Function HasEquipment(itemId As Integer, amount As Integer) As Boolean
        Dim result As Boolean = False
        For Each entry In itemStock
            With DirectCast(entry, PairState)
                If .First = itemId Then
                    If .Second - CountEquippedItems(itemId, 0) < amount Then
                        Exit For
                    Else
                        result = True
                        Exit For
                    End If
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Lists every held item, equipped copies included, with its effect text, rank, count and the
    ''' item id in cell 4.
    ''' </summary>
    Public Function GetPartRows() As ArrayList
        Dim rows As New ArrayList
        Dim row As CrewRow
        Dim item As ItemRecord
        For Each entry In itemStock
            With DirectCast(entry, PairState)
                row = New CrewRow(4)
                item = Screens.ShipItems.GetShipItem(.First)
                row.SetCell(0, item.Name)
                row.SetCell(1, GetEquipmentEffectText(.First, True))
                row.SetCell(2, item.Rank)
                row.SetCell(3, .Second)
                row.SetCell(4, .First)
                rows.Add(row)
            End With
        Next
        Return rows
    End Function
    ''' <summary>
    ''' Subtracts through LowerSecond and drops the entry only when the count lands exactly on 0.
    ''' </summary>
    Public Sub ConsumeItem(itemId As Integer, amount As Integer)
        For Each entry In itemStock
            With DirectCast(entry, PairState)
                If .First = itemId Then
                    .LowerSecond(amount)
                    If .Second = 0 Then itemStock.Remove("ID" & itemId)
                    Exit For
                End If
            End With
        Next
    End Sub
    Public Sub RemoveEquipment(itemId As Integer, amount As Integer)
        ConsumeItem(itemId, amount)
    End Sub
    ''' <summary>
    ''' Lists only items with copies beyond those equipped; cell 3 is the free count, cells 4 and 5
    ''' hold arrow labels, cell 6 starts at 0 and cell 7 is the item id.
    ''' </summary>
    Public Function GetSellableEquipment() As ArrayList
        Dim rows As New ArrayList
        Dim row As CrewRow
        Dim item As ItemRecord
        Dim equippedCount As Integer
        For Each entry In itemStock
            With DirectCast(entry, PairState)
                equippedCount = CountEquippedItems(.First, 0)
                If .Second > equippedCount Then
                    row = New CrewRow(7)
                    item = Screens.ShipItems.GetShipItem(.First)
                    row.SetCell(0, item.Name)
                    row.SetCell(1, GetEquipmentEffectText(.First, True))
                    row.SetCell(2, item.Rank)
                    row.SetCell(3, .Second - equippedCount)
                    row.SetCell(4, "<<")
                    row.SetCell(5, ">>")
                    row.SetCell(6, 0)
                    row.SetCell(7, .First)
                    rows.Add(row)
                End If
            End With
        Next
        Return rows
    End Function
    ''' <summary>
    ''' Counts slots holding the item, skipping those on excludedShip; the default 0 matches no
    ''' ship.
    ''' </summary>
    Private Function CountEquippedItems(itemId As Integer, Optional excludedShip As Integer = 0) As Integer
        Dim count As Integer = 0
        For Each entry In equipmentSlots
            With DirectCast(entry, AttributeSet)
                If .Height = itemId AndAlso .Depth <> excludedShip Then count += 1
            End With
        Next
        Return count
    End Function

    ''' <summary>
    ''' Lists items this ship may equip: gun items with Cost 2, 3 and 4 need size class 1, 2 and 3
    ''' respectively, others fit any ship. The availability filter excludes this ship's own slots,
    ''' so an item already on it still appears, while cell 2 shows the copies free across all ships.
    ''' An unknown ship id leaves size class 0 and hides every gun.
    ''' </summary>
    Public Function GetItemsForShip(shipId As Integer) As ArrayList
        Dim rows As New ArrayList

        Dim sizeClass As Integer = 0
        For Each ship As PlayerStats In ownedShips
            With ship
                If .Strength = shipId Then
                    Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(.Agility)
                    sizeClass = definition.Cost
                    Exit For
                End If
            End With
        Next

        For Each entry In itemStock
            With DirectCast(entry, PairState)
                Dim usable As Boolean = False
                Dim item As ItemRecord = Screens.ShipItems.GetShipItem(.First)
                Dim category As RangeRecord = Screens.ShipItems.GetItemCategory(item.Cost)
                Select Case item.Cost
                    Case 2
                        If sizeClass = 1 Then
                            usable = True
                        End If
                    Case 3
                        If sizeClass = 2 Then
                            usable = True
                        End If
                    Case 4
                        If sizeClass = 3 Then
                            usable = True
                        End If
                    Case Else
                        usable = True
                End Select
                If usable = True AndAlso .Second > CountEquippedItems(.First, shipId) Then
                    Dim row As New CrewRow(3)
                    row.SetCell(0, item.Name)
                    row.SetCell(1, category.Label & " " & GetEquipmentEffectText(.First, False))

                    row.SetCell(2, .Second - CountEquippedItems(.First, 0))
                    row.SetCell(3, .First)

                    rows.Add(row)
                End If
            End With
        Next
        Return rows
    End Function
    ''' <summary>
    ''' Empty for size classes outside 1 to 3.
    ''' </summary>
    Public Function GetShipClassName(sizeClass As Integer) As String
        Dim name As String = ""
        Select Case sizeClass
            Case 1
                name = "小型船"
            Case 2
                name = "中型船"
            Case 3
                name = "大型船"
        End Select
        Return name
    End Function
    ''' <summary>
    ''' Text is picked by the item's Cost code, and for the three gun codes showSize appends which
    ''' size class the gun fits. Codes outside 1 to 8 give an empty string.
    ''' </summary>
    Public Function GetEquipmentEffectText(itemId As Integer, Optional showSize As Boolean = True) As String
        Dim text As String = ""
        Dim item As ItemRecord = Screens.ShipItems.GetShipItem(itemId)
        Select Case item.Cost
            Case 1
                text = "運" & "+" & item.Power
            Case 2
                text = "砲撃" & "+" & item.Power
                If showSize Then text &= "(小型船用)"
            Case 3
                text = "砲撃" & "+" & item.Power
                If showSize Then text &= "(中型船用)"
            Case 4
                text = "砲撃" & "+" & item.Power
                If showSize Then text &= "(大型船用)"
            Case 5
                text = "防御" & "+" & item.Power
            Case 6
                text = "白兵" & "+" & item.Power
            Case 7
                text = "速度" & "+" & item.Power
            Case 8
                text = "旋回" & "+" & item.Power

        End Select
        Return text
    End Function
    Public Function GetEquipmentOption(itemId As Integer, Optional showSize As Boolean = True) As String
        Return GetEquipmentEffectText(itemId, showSize)
    End Function
    Public Function GetItemDescription(itemId As Integer, Optional showSize As Boolean = True) As String
        Return GetEquipmentEffectText(itemId, showSize)
    End Function
    Public Function GetShipTypeName(shipType As Integer) As String
        Dim name As String = ""
        Try
            Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(shipType)
            name = definition.Name

        Catch ex As Exception

        End Try
        Return name
    End Function
    Public Function GetShipShape(shipType As Integer) As String
        Return GetShipTypeName(shipType)
    End Function

    ''' <summary>
    ''' Starts from the slowest ship in slots 0 to 5: each pace is Intellect plus speed equipment,
    ''' capped at Armor + Armor \ 2 of its type, so Armor 7 caps at 10. The initial 1 is replaced by
    ''' the first pace found and stays 1 with no ships. Then 1 to 3 is added when fleet attack is
    ''' below the strategist value.
    ''' </summary>
    Public Function GetFleetSpeed() As Integer
        Dim result As Integer = 1
        Dim shipCount As Integer = 0
        Dim slot As Integer = 0
        Do
            For Each ship As PlayerStats In ownedShips
                With ship
                    If .Mana = slot Then
                        shipCount += 1
                        Dim pace As Integer = .Intellect + GetEquipmentBonus(EquipmentCategory.Speed, .Strength, True)
                        Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(.Agility)
                        If definition.Armor + definition.Armor \ 2 < pace Then
                            pace = definition.Armor + definition.Armor \ 2
                        End If
                        If result = 1 OrElse pace < result Then result = pace
                    End If
                End With
            Next
            slot += 1
            If slot > 5 Then
                Exit Do
            End If
        Loop
        ' The penalty follows the ratio of strategist value to fleet attack: required 30 and
        ' attack 24 give 1.25 and add 2. With attack 0 the Double division yields infinity and
        ' adds 3.
        Dim required As Integer = Screens.Ships.GetRoleValue(6, CrewManager.CrewRole.Strategist, False)
        Dim attack As Integer = CalculateFleetAttack()
        If attack < required Then
            Dim ratio = required / attack
            If ratio <= 1.2 Then
                result += 1
            ElseIf ratio <= 1.4 Then
                result += 2
            Else
                result += 3
            End If
        End If
        Return result
    End Function
    Public Function GetSailSpeed() As Integer
        Return GetFleetSpeed()
    End Function
    ''' <summary>
    ''' Counts occupied fleet slots 0 to 5, one per slot however many ships share it.
    ''' </summary>
    Public Function CountDeployedShips() As Integer
        Dim count As Integer = 0
        Dim slot As Integer = 0
        Do
            For Each ship As PlayerStats In ownedShips
                With ship
                    If .Mana = slot Then
                        count += 1
                        Exit For
                    End If
                End With
            Next
            slot += 1
            If slot > 5 Then
                Exit Do
            End If
        Loop
        Return count
    End Function
    Public Function GetFleetCount() As Integer
        Return CountDeployedShips()
    End Function
    Public Function GetShipCount() As Integer
        Return CountDeployedShips()
    End Function
    ''' <summary>
    ''' Row for one ship by id; equipment bonuses count only when equipped is True. Cells 11 and 12
    ''' both hold the slot, and cell 13 holds the slot for fleet ships and 0 for moored ones. A
    ''' missing id returns an empty row.
    ''' </summary>
    Public Function BuildShipInfoRow(shipId As Integer, Optional equipped As Boolean = False) As CrewRow
        Dim row As New CrewRow(15)
        Try
            Dim ship As PlayerStats = ownedShips("ID" & shipId)
            Dim definition As ShipDefinition
            With ship
                definition = Screens.ShipItems.GetShipDefinition(.Agility)
                row = New CrewRow(15)
                row.SetCell(0, .Name)
                row.SetCell(1, definition.Name)
                row.SetCell(2, .Luck)
                row.SetCell(3, .Intellect + GetEquipmentBonus(EquipmentCategory.Speed, shipId, equipped))
                row.SetCell(4, .Vitality)
                row.SetCell(5, .Stamina + GetEquipmentBonus(EquipmentCategory.Melee, shipId, equipped))
                row.SetCell(6, .Speed + GetEquipmentBonus(EquipmentCategory.Gunnery, shipId, equipped))
                row.SetCell(7, .Charisma + GetEquipmentBonus(EquipmentCategory.Turning, shipId, equipped))
                row.SetCell(8, .Defense + GetEquipmentBonus(EquipmentCategory.Defense, shipId, equipped))
                row.SetCell(9, .Wisdom)
                row.SetCell(10, .Attack)
                row.SetCell(11, .Mana)
                row.SetCell(12, .Mana)
                row.SetCell(13, 0)
                If .Mana < 6 Then row.SetCell(13, .Mana)
                row.SetCell(14, .Strength)
                row.SetCell(15, .Agility)

            End With
        Catch ex As Exception

        End Try
        Return row
    End Function

    ''' <summary>
    ''' Level is the ship's current durability and Luck its maximum, as RepairShip and the percent
    ''' columns use them; the value is written without clamping.
    ''' </summary>
    Public Sub SetHull(shipId As Integer, hp As Integer)
        For Each ship As PlayerStats In ownedShips
            With ship
                If .Strength = shipId Then
                    .Level = hp
                    Exit Sub
                End If
            End With
        Next

    End Sub
    Public Sub UpdateCrewHealth(shipId As Integer, hp As Integer)
        SetHull(shipId, hp)
    End Sub
    ''' <summary>
    ''' Setting cargo to 0 also clears the goods id in Evasion, so the ship counts as empty in every
    ''' cargo check.
    ''' </summary>
    Public Sub SetCargo(shipId As Integer, amount As Integer)
        For Each ship As PlayerStats In ownedShips
            With ship
                If .Strength = shipId Then
                    .Critical = amount
                    If .Critical = 0 Then .Evasion = 0
                    Exit Sub
                End If
            End With
        Next

    End Sub
    ''' <summary>
    ''' Rows for all slots 0 to 17 in slot order, keyed "ID" &amp; slot; speed uses the same cap as
    ''' GetFleetSpeed, and cell 13 is the 1-based fleet position, 0 for moored ships.
    ''' </summary>
    Public Function GetShipRows() As Collection
        Dim rows As New Collection
        For slot = 0 To 17
            For Each ship As PlayerStats In ownedShips
                With ship
                    If .Mana = slot Then
                        Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(.Agility)

                        Dim row As New CrewRow(15)
                        row.SetCell(0, .Name)
                        row.SetCell(1, definition.Name)
                        row.SetCell(2, .Luck)
                        Dim pace As Integer = .Intellect + GetEquipmentBonus(EquipmentCategory.Speed, .Strength, True)
                        If definition.Armor + definition.Armor \ 2 >= pace Then
                            row.SetCell(3, pace)
                        Else
                            row.SetCell(3, definition.Armor + definition.Armor \ 2)
                        End If
                        row.SetCell(4, .Vitality)
                        row.SetCell(5, .Stamina + GetEquipmentBonus(EquipmentCategory.Melee, .Strength, True))
                        row.SetCell(6, .Speed + GetEquipmentBonus(EquipmentCategory.Gunnery, .Strength, True))
                        row.SetCell(7, .Charisma + GetEquipmentBonus(EquipmentCategory.Turning, .Strength, True))
                        row.SetCell(8, .Defense + GetEquipmentBonus(EquipmentCategory.Defense, .Strength, True))
                        row.SetCell(9, .Wisdom)
                        row.SetCell(10, .Attack)
                        row.SetCell(11, .Mana)
                        row.SetCell(12, .Mana)
                        row.SetCell(13, 0)
                        If slot < 6 Then row.SetCell(13, slot + 1)

                        row.SetCell(14, .Strength)
                        row.SetCell(15, .Agility)
                        rows.Add(row, "ID" & slot)
                        Exit For
                    End If
                End With
            Next
        Next
        Return rows
    End Function
    ''' <summary>
    ''' Moves a ship to a slot without checking whether another ship holds it; slot lookups
    ''' elsewhere take the first ship found.
    ''' </summary>
    Public Sub SetFormation(shipId As Integer, slot As Integer)
        For Each ship As PlayerStats In ownedShips
            With ship
                If .Strength = shipId Then
                    .Mana = slot
                    Exit Sub
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Sums a value per fleet ship, its type id plus 0, 5 or 10 by type band, then scales by 1 +
    ''' (ships − 1)/25. Types 3, 12 and 25 give 3 + 17 + 35 = 55, times 1.08 = 59.4, truncated to
    ''' 59.
    ''' </summary>
    Public Function CalculateFleetAttack() As Integer
        Dim total As Integer = 0
        Dim count As Integer = 0
        For slot As Integer = 0 To 5
            For Each ship As PlayerStats In ownedShips
                With ship
                    If .Mana = slot Then
                        count += 1
                        Dim shipType As Integer = .Agility
                        Dim value As Integer = 0
                        Select Case shipType
                            Case Is <= 10
                                value = .Agility
                            Case Is <= 20
                                value = .Agility + 5
                            Case Else
                                value = .Agility + 10
                        End Select
                        total += value
                        Exit For
                    End If
                End With
            Next
        Next
        If count > 1 Then
            total = Fix(total * (1 + (count - 1) / 25))
        End If
        Return total

    End Function
    ''' <summary>
    ''' Stays 80 when own power exceeds the enemy's; otherwise adds 10 to 50 by ratio, e.g. 50
    ''' against 80 is 1.6 and gives 110. Both 0 makes 0/0 a NaN that fails every comparison and
    ''' gives 130.
    ''' </summary>
    Public Function GetEncounterDifficulty(ownPower As Integer, enemyPower As Integer) As Integer
        Dim difficulty As Integer = 80
        If ownPower <= enemyPower Then
            Dim ratio = enemyPower / ownPower
            If ratio <= 1.2 Then
                difficulty += 10
            ElseIf ratio <= 1.4 Then
                difficulty += 20
            ElseIf ratio <= 1.7 Then
                difficulty += 30
            ElseIf ratio <= 2 Then
                difficulty += 40
            Else
                difficulty += 50
            End If

        End If
        Return difficulty
    End Function
    ''' <summary>
    ''' Unknown classes get the small-ship value 48.
    ''' </summary>
    Public Function GetShipCapacity(sizeClass As Integer) As Integer
        Dim capacity As Integer
        Select Case sizeClass
            Case 1
                capacity = 48
            Case 2
                capacity = 72
            Case 3
                capacity = 96
            Case Else
                capacity = 48
        End Select
        Return capacity

    End Function

    ''' <summary>
    ''' Builds a battle profile per fleet ship in slot order, keyed "ID" &amp; ship id. Armor and
    ''' Wisdom take ship.Wisdom times multiplier, Agility a capacity of 48, 72 or 96 by type band,
    ''' stats include equipment, and four crew roles come from Screens.Ships for the slot. Cargo
    ''' fields are filled only when the ship carries goods.
    ''' </summary>
    Public Function GetShipInfoList(multiplier As Integer) As Collection
        Dim list As New Collection
        Dim factor As Integer = multiplier
        For slot = 0 To 5
            For Each ship As PlayerStats In ownedShips
                If ship.Mana = slot Then
                    Dim profile As New PlayerProfile("王国見聞録2")
                    With profile
                        .Level = ship.Strength
                        .Name = GetShipTypeName(ship.Agility)
                        .Notes = ship.Name
                        .Gold = 0
                        .Health = ship.Luck
                        .Mana = ship.Level
                        .Strength = slot
                        .Deaths = slot
                        If ship.Evasion > 0 Then
                            .Experience = ship.Critical
                            .Title = Screens.Islands.GetGoodsName(ship.Evasion)
                        End If

                        Select Case ship.Agility
                            Case Is <= 10
                                .Agility = 48
                            Case Is <= 20
                                .Agility = 72
                            Case Else
                                .Agility = 96
                        End Select
                        .Armor = ship.Wisdom * factor
                        .Wisdom = ship.Wisdom * factor
                        .Dexterity = ship.Wisdom
                        .Luck = ship.Wisdom
                        .Stamina = GetEquipmentBonus(EquipmentCategory.Luck, ship.Strength, True)
                        .Defense = ship.Defense + GetEquipmentBonus(EquipmentCategory.Defense, ship.Strength, True)
                        .Focus = ship.Speed + GetEquipmentBonus(EquipmentCategory.Gunnery, ship.Strength, True)
                        .Speed = ship.Stamina + GetEquipmentBonus(EquipmentCategory.Melee, ship.Strength, True)
                        .Charm = ship.Charisma + GetEquipmentBonus(EquipmentCategory.Turning, ship.Strength, True)
                        .Spirit = ship.Agility
                        .Rank = Screens.Ships.FindRoleCrew(slot, CrewManager.CrewRole.BoardingLeader)
                        .Kills = Screens.Ships.FindRoleCrew(slot, CrewManager.CrewRole.Gunner)
                        .Bank = Screens.Ships.FindRoleCrew(slot, CrewManager.CrewRole.Helmsman)
                        .Wins = Screens.Ships.FindRoleCrew(slot, CrewManager.CrewRole.Captain)
                    End With
                    list.Add(profile, "ID" & ship.Strength)

                    Exit For
                End If
            Next
        Next
        Return list
    End Function
    Public Function HasShip(slot As Integer) As Boolean

        Dim result As Boolean = False

        For Each ship As PlayerStats In ownedShips
            With ship
                If .Mana = slot Then
                    result = True
                    Exit For
                End If
            End With
        Next

        Return result
    End Function
    Public Function HasSlot(slot As Integer) As Boolean
        Return HasShip(slot)
    End Function

    ''' <summary>
    ''' Fleet rows keyed by slot; portId 0 means Screens.Game.ShipCount. Cell 6 is durability
    ''' percent, e.g. Level 45 of Luck 60 gives 75, and cargo cells 2, 3, 4, 7 and 11 are set only
    ''' when goods are loaded, priced at portId.
    ''' </summary>
    Public Function GetShipDetailsList(Optional portId As Integer = 0) As Collection
        Dim rows As New Collection
        If portId = 0 Then portId = Screens.Game.ShipCount
        For slot = 0 To 5
            For Each ship As PlayerStats In ownedShips
                With ship
                    If .Mana = slot Then
                        Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(.Agility)
                        Dim row As New CrewRow(11)
                        row.SetCell(0, .Name)
                        row.SetCell(1, definition.Name)
                        row.SetCell(5, .Vitality)
                        row.SetCell(6, Fix(.Level / .Luck * 100))

                        row.SetCell(8, .Level)
                        row.SetCell(9, .Luck)
                        row.SetCell(10, .Mana)
                        If .Evasion > 0 Then
                            row.SetCell(2, Screens.Islands.GetGoodsName(.Evasion))
                            row.SetCell(3, .Critical)
                            row.SetCell(4, Screens.Islands.GetGoodsPrice(.Evasion, portId, False))
                            row.SetCell(7, 0)
                            row.SetCell(11, .Evasion)
                        End If
                        rows.Add(row, "ID" & slot)
                        Exit For
                    End If
                End With
            Next
        Next
        Return rows
    End Function
    Public Function GetShipList(Optional portId As Integer = 0) As Collection
        Return GetShipDetailsList(portId)
    End Function
    ''' <summary>
    ''' Outputs are reset to 0 first, so an unknown ship or an empty hold returns False with both at
    ''' 0.
    ''' </summary>
    Public Function GetSpecialtyCargo(shipId As Integer, ByRef goodsId As Integer, ByRef amount As Integer) As Boolean
        Dim result As Boolean = False
        goodsId = 0
        amount = 0
        Try
            Dim ship As PlayerStats = ownedShips("ID" & shipId)
            With ship
                If .Evasion > 0 Then
                    result = True
                    goodsId = .Evasion
                    amount = .Critical
                End If
            End With
        Catch ex As Exception
        End Try
        Return result

    End Function
    ''' <summary>
    ''' Same data as GetShipDetailsList in ItemRecord2 form, always priced at
    ''' Screens.Game.ShipCount.
    ''' </summary>
    Public Function GetShipSummaryList() As Collection
        Dim list As New Collection
        Dim portId As Integer = Screens.Game.ShipCount

        For slot As Integer = 0 To 5
            For Each ship As PlayerStats In ownedShips
                If ship.Mana = slot Then

                    Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(ship.Agility)
                    Dim summary As New ItemRecord2("王国見聞録2")
                    With summary
                        .Label = ship.Name
                        .Description = definition.Name
                        .Weight = ship.Vitality
                        .Durability = Fix(ship.Level / ship.Luck * 100)
                        .Price = ship.Level
                        If ship.Evasion > 0 Then
                            .Tag = Screens.Islands.GetGoodsName(ship.Evasion)
                            .Slots = ship.Evasion
                            .Rarity = ship.Critical
                            .Tier = Screens.Islands.GetGoodsPrice(ship.Evasion, portId, False)
                        End If
                    End With
                    list.Add(summary, "ID" & slot)
                    Exit For
                End If
            Next
        Next
        Return list
    End Function

    ''' <summary>
    ''' Closes gaps in slot numbers, first in the fleet range 0 to 5, then in the port range 6 to
    ''' 17, and each pass moves only ships inside its range. For an empty slot, ships above it drop
    ''' by the lowest slot value in the range, offset by 6 in the port range: fleet ships in slots 1
    ''' and 2 with slot 0 empty move to 0 and 1.
    ''' </summary>
    Public Sub RenumberShips()
        For slot = 0 To 5
            Dim found As Boolean = False
            Dim minSlot As Integer = -1
            For Each ship As PlayerStats In ownedShips
                With ship
                    If minSlot = -1 OrElse .Mana < minSlot Then
                        If .Mana <= 5 Then
                            minSlot = .Mana
                        End If
                    End If
                    If .Mana = slot Then
                        found = True
                        Exit For
                    End If
                End With
            Next

            If found = False AndAlso minSlot > 0 Then
                For Each ship As PlayerStats In ownedShips
                    With ship
                        If .Mana > slot AndAlso .Mana <= 5 Then
                            .Mana -= minSlot

                        End If
                    End With
                Next
            End If
        Next

        For slot = 6 To 17
            Dim found As Boolean = False
            Dim minSlot As Integer = -1
            For Each ship As PlayerStats In ownedShips
                With ship
                    If minSlot = -1 OrElse .Mana < minSlot Then
                        If .Mana >= 6 Then
                            minSlot = .Mana
                        End If
                    End If
                    If .Mana = slot Then
                        found = True
                        Exit For
                    End If
                End With
            Next

            If found = False AndAlso minSlot > 0 Then
                For Each ship As PlayerStats In ownedShips
                    With ship
                        If .Mana > slot AndAlso .Mana >= 6 Then
                            .Mana -= (minSlot - 6)
                        End If
                    End With
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sells the cargo of the ship in this slot: at the goods' origin port for half the base price,
    ''' elsewhere at the market price. Price 30 with 10 units gives 300, recorded as a sale, and the
    ''' port's stock grows by four times the quantity, 40. The hold is then emptied; an empty or
    ''' absent slot returns 0.
    ''' </summary>
    Public Function HarvestShipSupply(slot As Integer) As Integer
        Dim total As Integer = 0
        For Each ship As PlayerStats In ownedShips
            With ship
                If .Mana = slot AndAlso .Evasion > 0 Then
                    Dim price As Integer = 0
                    If Screens.Game.ShipCount = Screens.Islands.GetGoodsOrigin(.Evasion) Then
                        price = Screens.Islands.GetGoodsBasePrice(.Evasion) \ 2
                    Else
                        price = Screens.Islands.GetGoodsPrice(.Evasion, Screens.Game.ShipCount, False)
                    End If
                    total = price * .Critical

                    ' The sale and stock are recorded before the hold is cleared, since both read
                    ' Evasion and Critical.
                    Screens.Islands.RecordSale(.Evasion, .Critical, total)
                    Screens.Islands.AddStock(Screens.Game.ShipCount, .Evasion, .Critical * 4)

                    .Evasion = 0
                    .Critical = 0
                    Exit For
                End If

            End With

        Next
        Return total

    End Function

    ''' <summary>
    ''' Loads goods id and amount into the first ship found in the slot, replacing any cargo it had.
    ''' </summary>
    Public Sub SetShipExpedition(slot As Integer, goodsId As Integer, amount As Integer)
        For Each entry In ownedShips
            With DirectCast(entry, PlayerStats)
                If .Mana = slot Then
                    .Evasion = goodsId
                    .Critical = amount
                    Exit Sub
                End If
            End With

        Next

    End Sub

    ''' <summary>
    ''' Totals this goods across ships whose Mana is at most 5.
    ''' </summary>
    Public Function GetStock(goodsId As Integer) As Integer
        Dim total As Integer = 0
        For Each ship As PlayerStats In ownedShips
            With ship
                If .Evasion = goodsId AndAlso .Mana <= 5 Then
                    total += .Critical
                End If
            End With
        Next
        Return total
    End Function
    ''' <summary>
    ''' True as soon as the running sum reaches amount; the check runs only at a matching ship, so
    ''' with none loaded the answer is False even for amount 0.
    ''' </summary>
    Public Function IsExpeditionSatisfied(goodsId As Integer, amount As Integer) As Boolean
        Dim result As Boolean = False
        Dim remaining As Integer = amount
        For Each entry In ownedShips

            With DirectCast(entry, PlayerStats)
                If .Evasion = goodsId AndAlso .Mana <= 5 Then
                    remaining -= .Critical
                    If remaining <= 0 Then
                        result = True
                        Exit For
                    End If

                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Takes goods from matching ships in collection order until the amount is met, clearing the
    ''' goods id of any emptied ship. Needing 15 from holds of 10 and 8 leaves 0 and 3.
    ''' </summary>
    Public Sub RemoveStock(goodsId As Integer, amount As Integer)
        Dim remaining As Integer = amount
        For Each ship As PlayerStats In ownedShips

            With ship
                If .Evasion = goodsId AndAlso .Mana <= 5 Then

                    If .Critical >= remaining Then
                        .Critical -= remaining
                        If .Critical = 0 Then
                            .Evasion = 0
                        End If
                        Exit Sub
                    Else
                        remaining -= .Critical
                        .Critical = 0
                        .Evasion = 0
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Lowest unused ship id from 1 to 1000, or 0 when all are taken.
    ''' </summary>
    Private Function NextShipId() As Integer
        Dim shipId As Integer = 0
        Dim used As Boolean = False
        For candidate = 1 To 1000
            used = False
            For Each ship As PlayerStats In ownedShips
                With ship
                    If .Strength = candidate Then
                        used = True
                        Exit For
                    End If
                End With
            Next
            If used = False Then
                If used = False Then
                    shipId = candidate
                    Exit For
                End If
            End If
        Next
        Return shipId
    End Function
    ''' <summary>
    ''' Gives the ship a fresh id, stores it under that key and creates empty slots for it, using
    ''' Attack as the count; its Mana is left as the caller set it.
    ''' </summary>
    Public Sub AddShip(ship As PlayerStats)

        With ship
            .Strength = NextShipId()
        End With
        ownedShips.Add(ship, "ID" & ship.Strength)
        CreateEquipmentSlots(ship.Strength, ship.Attack)
    End Sub

    ''' <summary>
    ''' With consumeItems True, one copy of every equipped item is taken from stock; the slots are
    ''' removed and then the ship. Ships above the old slot move down by one, within slots 0 to 5
    ''' for a fleet ship and among all higher slots for a moored one: removing slot 2 moves ships in
    ''' 3 and 4 to 2 and 3.
    ''' </summary>
    Public Sub RemoveShip(shipId As Integer, Optional consumeItems As Boolean = False)
        If consumeItems = True Then
            For Each entry In equipmentSlots
                With DirectCast(entry, AttributeSet)
                    If .Depth = shipId AndAlso .Height > 0 Then
                        ConsumeItem(.Height, 1)
                    End If
                End With
            Next
        End If
        RemoveEquipmentOfShip(shipId)
        Try
            Dim ship As PlayerStats = ownedShips("ID" & shipId)
            ' The old slot is read before removal because the shift below depends on it.
            Dim oldSlot As Integer = ship.Mana
            ownedShips.Remove("ID" & shipId)
            If oldSlot <= 5 Then
                For Each other As PlayerStats In ownedShips
                    With other
                        If .Mana > oldSlot AndAlso .Mana <= 5 Then
                            .Mana -= 1
                        End If
                    End With
                Next
            Else
                For Each other As PlayerStats In ownedShips
                    With other
                        If .Mana > oldSlot Then
                            .Mana -= 1
                        End If
                    End With
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub SetShipOwned(shipId As Integer, Optional consumeItems As Boolean = False)
        RemoveShip(shipId, consumeItems)
    End Sub
    Public Sub SetCrewLost(shipId As Integer, Optional consumeItems As Boolean = False)
        RemoveShip(shipId, consumeItems)
    End Sub

    ''' <summary>
    ''' Half the base price, halved again when IsActive is set, which GenerateRecruits sets on
    ''' offers and StartShipBuild clears: base 1000 gives 500 or 250.
    ''' </summary>
    Public Function GetTradeInPrice(shipId As Integer) As Integer
        Dim cost As Integer = 0
        Try
            Dim ship As PlayerStats = ownedShips("ID" & shipId)
            Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(ship.Agility)
            cost = definition.[Class] \ 2
            If ship.IsActive = True Then
                cost = cost \ 2
            End If
        Catch ex As Exception

        End Try
        Return cost
    End Function

    ''' <summary>
    ''' Cell 2 shows the same half price BuyUsedShip charges, and cell 13 the offer id it takes.
    ''' </summary>
    Public Function GetUsedShips() As ArrayList
        Dim rows As New ArrayList
        Dim row As CrewRow
        For Each recruit As PlayerStats In recruits
            row = New CrewRow(13)
            Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(recruit.Agility)
            row.SetCell(0, 0)
            row.SetCell(1, definition.Name)
            row.SetCell(2, definition.[Class] \ 2)
            row.SetCell(3, recruit.Intellect)
            row.SetCell(4, recruit.Vitality)
            row.SetCell(5, recruit.Wisdom)
            row.SetCell(6, recruit.Luck)
            row.SetCell(7, recruit.Charisma)
            row.SetCell(8, recruit.Stamina)
            row.SetCell(9, recruit.Speed)
            row.SetCell(10, recruit.Defense)
            row.SetCell(11, recruit.Attack)
            row.SetCell(12, GetShipClassName(definition.Cost))
            row.SetCell(13, recruit.Strength)
            rows.Add(row)
        Next

        Return rows
    End Function
#Region "船の新造"
    ''' <summary>
    ''' Rebuilds the offers from Screens.Game.VoyageCount, ActionPoints, ShipCount and the port
    ''' seed, so repeated calls in the same state give the same list. The count is a seeded roll
    ''' between 4 and 10, and each offer's ship type is drawn up to a cap that rises with voyages: 5
    ''' up to 200, 10 up to 400, 15 up to 1000, 20 beyond.
    ''' </summary>
    Public Sub GenerateRecruits()
        recruits.Clear()
        Dim seed As Integer = Screens.Game.VoyageCount + Screens.Game.ActionPoints + Screens.Game.ShipCount + Screens.Islands.GetPortSeed(Screens.Game.ShipCount)
        Dim seeds() As Integer = Helpers.CreateShuffledSequence(30, 1, 10000, seed)
        '建造船数決定
        Dim shipCount As Integer = Helpers.NextSeededRandom(4, 10, seeds(0))
        Dim maxLevel As Integer = 0
        '船数と考慮可能種類数の閾値テーブル
        Select Case Screens.Game.VoyageCount
            Case Is <= 200
                maxLevel = 5
            Case Is <= 400
                maxLevel = 10
            Case Is <= 1000
                maxLevel = 15
            Case Else
                maxLevel = 20

        End Select
        Dim recruit As PlayerStats
        Dim level As Integer
        For index = 1 To shipCount
            ' The drawn value is passed to CreateRecruit as the ship type id; seeds 2 to 11 choose
            ' types and 12 to 21 the stats.
            level = Helpers.NextSeededRandom(1, maxLevel, seeds(1 + index))
            If level > 20 Then level = 20
            recruit = CreateRecruit(level, seeds(11 + index))
            ' Strength is the offer number here, and IsActive marks the ship as used for
            ' GetTradeInPrice.
            recruit.Strength = index
            recruit.IsActive = True
            recruits.Add(recruit, "ID" & index)
        Next
    End Sub
    Public Sub AdvanceDay()
        GenerateRecruits()
    End Sub
    ''' <summary>
    ''' Adds one offer of the given type under the lowest free offer number from 1 to 100; when all
    ''' hundred are taken nothing is added.
    ''' </summary>
    Public Sub MarkUsedShip(shipType As Integer, seed As Integer)
        Dim recruit As PlayerStats = CreateRecruit(shipType, seed)
        Dim recruitId As Integer = 0

        Dim free As Boolean
        For candidate = 1 To 100

            free = True
            For Each other As PlayerStats In recruits
                If other.Strength = candidate Then
                    free = False
                    Exit For
                End If
            Next

            If free = True Then
                recruitId = candidate
                Exit For
            End If
        Next
        If recruitId > 0 Then
            recruit.Strength = recruitId
            recruits.Add(recruit, "ID" & recruitId)
        End If

    End Sub
    ''' <summary>
    ''' Returns a ship type drawn from a range that widens and rises with voyages, e.g. 300 voyages
    ''' draws with bounds 6 and 18.
    ''' </summary>
    Public Function FindHiddenUsedShip(seed As Integer) As Integer
        Dim level As Integer = 0
        Dim voyages As Integer = Screens.Game.VoyageCount

        If voyages <= 100 Then
            level = Helpers.NextSeededRandom(6, 10, seed)
        ElseIf voyages <= 250 Then
            level = Helpers.NextSeededRandom(6, 14, seed)
        ElseIf voyages <= 500 Then
            level = Helpers.NextSeededRandom(6, 18, seed)
        ElseIf voyages <= 1000 Then
            level = Helpers.NextSeededRandom(11, 22, seed)
        Else
            level = Helpers.NextSeededRandom(16, 25, seed)
        End If
        Return level
    End Function
    ''' <summary>
    ''' Buys an offer for half its base price when gold suffices, naming it and giving it a real
    ''' ship id. It goes to the first free fleet slot while the FleetCapacity upgrade level exceeds
    ''' the deployed count, otherwise to the first free port slot from 6 to 17, then gets its
    ''' equipment slots and leaves the offer list. Returns False when gold is short or the offer is
    ''' missing.
    ''' </summary>
    Public Function BuyUsedShip(recruitId As Integer, name As String) As Boolean
        Dim result As Boolean = False
        Try
            Dim recruit As PlayerStats = recruits("ID" & recruitId)
            Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(recruit.Agility)
            recruit.Name = name
            recruit.Strength = NextShipId()
            recruit.Mana = -1
            ' The charge is half the base price, the same figure GetUsedShips shows.
            If definition.[Class] \ 2 <= Screens.Game.Gold Then
                Screens.Game.SpendGold(definition.[Class] \ 2)
                result = True
                If Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.FleetCapacity) > CountDeployedShips() Then
                    For slot = 0 To 5
                        Dim taken As Boolean = False
                        For Each ship As PlayerStats In ownedShips
                            If ship.Mana = slot Then
                                taken = True
                                Exit For
                            End If
                        Next
                        If taken = False Then
                            recruit.Mana = slot
                            Exit For
                        End If

                    Next
                    ' Mana was set to -1 before the search, so it stays negative only when every
                    ' fleet slot from 0 to 5 is taken.
                    If recruit.Mana >= 0 Then
                        ownedShips.Add(recruit, "ID" & recruit.Strength)
                    End If
                Else

                    For slot = 6 To 17
                        Dim taken As Boolean = False
                        For Each ship As PlayerStats In ownedShips
                            If ship.Mana = slot Then
                                taken = True
                                Exit For
                            End If
                        Next
                        If taken = False Then
                            recruit.Mana = slot
                            Exit For
                        End If

                    Next
                    If recruit.Mana >= 6 Then

                        ownedShips.Add(recruit, "ID" & recruit.Strength)
                    End If

                End If

                CreateEquipmentSlots(recruit.Strength, recruit.Attack)
                recruits.Remove("ID" & recruitId)
            End If

        Catch ex As Exception

        End Try
        Return result

    End Function

    ''' <summary>
    ''' Builds a used ship of a type with stats at two thirds of the definition, truncated (Armor 14
    ''' gives 9), and Attack as Fuel minus size class. Then 1 to 4 bonuses from a shuffle of kinds 1
    ''' to 7 are added at the size-class amount, using the stat mapping of StartShipBuild. Intellect
    ''' is raised to at least 9, Gold is Intellect times Wisdom, and Level starts at Luck, full
    ''' durability.
    ''' </summary>
    Public Function CreateRecruit(shipType As Integer, seed As Integer) As PlayerStats
        Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(shipType)
        Dim rolls() As Integer = Helpers.CreateShuffledSequence(10, 1, 10000, seed)
        Dim kinds() As Integer = Helpers.ShuffleArray(Helpers.CreateSequence(1, 7), seed + 1)
        Dim bonusCount As Integer = Helpers.NextSeededRandom(1, 4, rolls(0))
        Dim recruit As New PlayerStats("王国見聞録2")
        With recruit

            .Agility = shipType
            .Intellect = Fix(definition.Armor * 2 / 3)
            .Vitality = Fix(definition.Firepower * 2 / 3)
            .Wisdom = Fix(definition.Torpedo * 2 / 3)
            .Luck = Fix(definition.AntiAir * 2 / 3)
            .Charisma = Fix(definition.Evasion * 2 / 3)
            .Stamina = Fix(definition.Accuracy * 2 / 3)
            .Speed = Fix(definition.Range * 2 / 3)
            .Defense = Fix(definition.Ammo * 2 / 3)
            ' Attack becomes the equipment slot count when the ship is bought, so used ships have
            ' fewer slots than new builds of the same type.
            .Attack = definition.Fuel - definition.Cost
            .Experience = .Wisdom
            Dim index As Integer
            Dim amount As Integer
            Dim kind As BonusKind
            For index = 1 To bonusCount
                kind = CType(kinds(index), BonusKind)
                amount = GetBonusValue(definition.Cost, kind)
                Select Case kind
                    Case BonusKind.Melee
                        .Speed += amount
                    Case BonusKind.Firepower
                        .Vitality += amount
                    Case BonusKind.Defense
                        .Stamina += amount
                    Case BonusKind.Speed
                        .Defense += amount
                    Case BonusKind.Armor
                        .Luck += amount
                    Case BonusKind.Gunnery
                        .Charisma += amount
                    Case BonusKind.Fortune
                        .Intellect += amount
                End Select
            Next
            If .Intellect < 9 Then .Intellect = 9
            .Gold = .Intellect * .Wisdom
            .Level = .Luck
        End With
        Return recruit

    End Function
#End Region
    ''' <summary>
    ''' The dock exists once BuyDock has stored a non-zero port id; HasBase, IsShipyardUnlocked and
    ''' IsUnlimited give the same answer.
    ''' </summary>
    Public Function HasDock() As Boolean
        Dim result As Boolean = False
        If shipyard.Infantry > 0 Then result = True
        Return result
    End Function
    Public Function HasBase() As Boolean
        Return HasDock()
    End Function
    Public Function IsShipyardUnlocked() As Boolean
        Return HasDock()
    End Function
    'ドックがあれば資材を1000より多く持てる
    Public Function IsUnlimited() As Boolean
        Return HasDock()
    End Function
    ''' <summary>
    ''' Experience needed for the next level is 30 × (1 + level squared × 13/100), rounded to
    ''' Integer on assignment. Level 0 costs 30, level 5 costs 127.5 rounded to 128, level 10 costs
    ''' 420.
    ''' </summary>
    Public Function GetShipyardLevelCost(level As Integer) As Integer
        Dim cost As Integer = 30 * (1 + level ^ 2 * 13 / 100)
        Return cost
    End Function
    Public Function MaxMooring() As Integer
        Dim slots As Integer = shipyard.Siege
        Return slots
    End Function
    ''' <summary>
    ''' Counts moored ships, Mana 6 and up, plus one while a build runs, so the build takes a
    ''' mooring place.
    ''' </summary>
    Public Function CountShipsInPort() As Integer
        Dim count As Integer = 0
        For Each ship As PlayerStats In ownedShips
            With ship
                If .Mana >= 6 Then count += 1
            End With
        Next
        If shipyard.Navy > 0 Then count += 1
        Return count
    End Function
    Public Function MooredCount() As Integer
        Return CountShipsInPort()
    End Function
    Public Sub AdvanceShipyardTurn()
        shipyard.AddProgress(1)
    End Sub
    '係留上限を1隻増やす
    Public Sub ExpandDock()
        shipyard.Siege += 1
    End Sub
    Public Function GetShipyardLevel() As Integer
        Dim level As Integer = shipyard.Cavalry
        Return level
    End Function
    Public Function DockLevel() As Integer
        Return GetShipyardLevel()
    End Function
    Public Function GetShipLevel() As Integer
        Return GetShipyardLevel()
    End Function
    '造船所の経験値を加算し、造船Lvが上がったらTrueを返す
    Public Function AddShipyardExperience(amount As Integer) As Boolean
        ' Adds the experience, then pays level costs one at a time until the remainder falls short
        ' or level 60 is reached.
        Dim levelUp As Boolean = False
        shipyard.GrowArchers(amount)
        ' One large amount can raise several levels: level 5 with 200 pays 128, reaches 6 with 72
        ' left, and stops because 170 is needed next.
        Do While shipyard.Cavalry < 60 AndAlso shipyard.Archers >= GetShipyardLevelCost(shipyard.Cavalry)
            shipyard.ShrinkArchers(GetShipyardLevelCost(shipyard.Cavalry))
            shipyard.GrowCavalry(1)
            levelUp = True
        Loop
        Return levelUp
    End Function
    Public Function AddRepairExperience(amount As Integer) As Boolean
        Return AddShipyardExperience(amount)
    End Function
    ''' <summary>
    ''' Reports 0 at the cap level 60 whatever Archers holds.
    ''' </summary>
    Public Function GetShipyardExp() As Integer
        Dim remaining As Integer = shipyard.Archers
        If shipyard.Cavalry >= 60 Then remaining = 0
        Return remaining
    End Function
    ''' <summary>
    ''' Progress toward the next level in percent, e.g. 64 of 128 gives 50; at the cap it is always
    ''' 100.
    ''' </summary>
    Public Function GetBaseDurabilityPercent() As Integer
        Dim percent As Integer
        If shipyard.Cavalry < 60 Then
            percent = Fix(shipyard.Archers / GetShipyardLevelCost(shipyard.Cavalry) * 100)
        Else
            percent = 100
        End If

        Return percent
    End Function
    ''' <summary>
    ''' A tenth of the dock price at the dock's port, times 2 × Siege + 2; a dock price of 40000
    ''' with capacity 3 gives 4000 × 8 = 32000.
    ''' </summary>
    Public Function GetExpansionPrice() As Integer
        Dim income As Integer = CalculateTravelCost(shipyard.Infantry) \ 10
        income = income * (shipyard.Siege * 2 + 2)
        Return income
    End Function
    '船の建造
    Public Sub StartShipBuild(shipType As Integer, name As String)

        ' Prepares the new ship from the definition plus every opened bonus and sets the build
        ' timer from GetExperienceNeeded; any build already running is replaced. Level starts at
        ' Luck, so the ship is finished at full durability, and its id and slot are assigned on
        ' completion.
        Dim ship As New PlayerStats("王国見聞録2")
        Dim definition As ShipDefinition
        definition = Screens.ShipItems.GetShipDefinition(shipType)

        With ship
            .Name = name
            .Agility = shipType
            .IsActive = False
            If HasBonus(shipType, BonusKind.Fortune) = True Then
                .Intellect = definition.Armor + GetBonusValue(definition.Cost, BonusKind.Fortune)
            Else
                .Intellect = definition.Armor
            End If
            If HasBonus(shipType, BonusKind.Firepower) = True Then
                .Vitality = definition.Firepower + GetBonusValue(definition.Cost, BonusKind.Firepower)
            Else
                .Vitality = definition.Firepower
            End If
            .Wisdom = definition.Torpedo
            If HasBonus(shipType, BonusKind.Armor) = True Then
                .Luck = definition.AntiAir + GetBonusValue(definition.Cost, BonusKind.Armor)
            Else
                .Luck = definition.AntiAir
            End If
            .Level = .Luck
            If HasBonus(shipType, BonusKind.Gunnery) = True Then
                .Charisma = definition.Evasion + GetBonusValue(definition.Cost, BonusKind.Gunnery)
            Else
                .Charisma = definition.Evasion
            End If
            If HasBonus(shipType, BonusKind.Defense) = True Then
                .Stamina = definition.Accuracy + GetBonusValue(definition.Cost, BonusKind.Defense)
            Else
                .Stamina = definition.Accuracy
            End If
            If HasBonus(shipType, BonusKind.Melee) = True Then
                .Speed = definition.Range + GetBonusValue(definition.Cost, BonusKind.Melee)
            Else
                .Speed = definition.Range
            End If

            If HasBonus(shipType, BonusKind.Speed) = True Then
                .Defense = definition.Ammo + GetBonusValue(definition.Cost, BonusKind.Speed)
            Else
                .Defense = definition.Ammo
            End If
            If HasBonus(shipType, BonusKind.Turning) = True Then
                .Attack = definition.Fuel + GetBonusValue(definition.Cost, BonusKind.Turning)
            Else
                .Attack = definition.Fuel
            End If
        End With
        buildingShip = ship
        ' Navy counts down in UpdateCrewStatus, and CountShipsInPort and GetShipyardSummary read
        ' it while it is above 0.
        shipyard.Navy = GetExperienceNeeded(shipType)

    End Sub
    ''' <summary>
    ''' Advances the running build by one turn per call; when the counter reaches 0 it returns the
    ''' completion message and places the ship in the first free mooring slot from 6 to 5 + Siege,
    ''' with a fresh id and empty equipment slots. buildingShip is cleared after the placement
    ''' search, and with no build running the call returns an empty string and changes nothing.
    ''' </summary>
    Public Function UpdateCrewStatus() As String
        Dim message As String = ""

        If shipyard.Navy > 0 Then
            shipyard.Navy -= 1

            If shipyard.Navy = 0 Then
                message = buildingShip.Name & "が完成しました"
                Dim placed As Boolean = False
                For slot As Integer = 6 To 6 + shipyard.Siege - 1
                    Dim taken = False
                    For Each ship As PlayerStats In ownedShips
                        If ship.Mana = slot Then
                            taken = True
                            Exit For
                        End If
                    Next
                    If taken = False Then
                        buildingShip.Mana = slot
                        ' The id is issued only at completion, so it cannot collide with ship ids
                        ' handed out while the build was running.
                        buildingShip.Strength = NextShipId()
                        ownedShips.Add(buildingShip, "ID" & buildingShip.Strength)
                        placed = True
                        CreateEquipmentSlots(buildingShip.Strength, buildingShip.Attack)
                        Exit For
                    End If
                Next
                buildingShip = Nothing

            End If
        End If

        Return message
    End Function
    Public Function IsShipUnderConstruction() As Boolean
        Dim result As Boolean = False
        If shipyard.Navy > 0 Then result = True
        Return result
    End Function

    ''' <summary>
    ''' Storing a non-zero port id creates the dock for every HasDock check.
    ''' </summary>
    Public Sub BuyDock(portId As Integer)
        shipyard.Infantry = portId
    End Sub
    Public Sub AdvanceShipyardBuildQueue()
        shipyard.AddProgress(1)
    End Sub
    Public Function DockIsland() As Integer
        Dim portId As Integer = shipyard.Infantry
        Return portId
    End Function
    ''' <summary>
    ''' Price for a dock at a port, falling with its distance from the point (2700, 1600): 2500 −
    ''' distance, passed through a square root and squared again, truncated, times 20 and rounded
    ''' down to thousands. At distance 900 this is 1600 × 20 = 32000. Beyond 2500 the root of a
    ''' negative number is NaN, the Integer conversion fails and the Catch returns 0, as for an
    ''' unknown port.
    ''' </summary>
    Public Function CalculateTravelCost(portId As Integer) As Integer
        Dim cost As Integer = 0
        Try
            Dim location As PairRecord = Screens.ShipItems.GetPortLocation(portId)
            Dim distance As Integer = Fix(Math.Sqrt(Math.Abs(location.Width - 2700) ^ 2 + Math.Abs(location.Height - 1600) ^ 2))
            cost = Fix((Math.Sqrt(2500 - distance)) ^ 2) * 20
            cost = (cost \ 1000) * 1000
        Catch ex As Exception

        End Try
        Return cost
    End Function
    Public Function GetDockPrice(portId As Integer) As Integer
        Return CalculateTravelCost(portId)
    End Function
    ''' <summary>
    ''' Rows for moored ships, or for all slots from 0 when includeFleet is True, keyed by slot.
    ''' Cell 4 uses the pricing of HarvestShipSupply, half the base price at the goods' origin port,
    ''' and cell 7 flags that case with 1.
    ''' </summary>
    Public Function GetRepairRows(Optional includeFleet As Boolean = False) As Collection
        Dim rows As New Collection
        Dim firstSlot As Integer = 6
        If includeFleet = True Then firstSlot = 0
        For slot = firstSlot To 17
            For Each ship As PlayerStats In ownedShips
                Dim definition As ShipDefinition
                With ship
                    If .Mana = slot Then
                        definition = Screens.ShipItems.GetShipDefinition(.Agility)
                        Dim row As New CrewRow(13)
                        row.SetCell(11, .Strength)
                        row.SetCell(12, .Attack)
                        row.SetCell(13, definition.Id)
                        row.SetCell(0, .Name)
                        row.SetCell(1, definition.Name)
                        row.SetCell(5, .Vitality)
                        row.SetCell(6, Fix(.Level / .Luck * 100))
                        row.SetCell(8, .Level)
                        row.SetCell(9, .Luck)
                        row.SetCell(10, .Mana)
                        If .Evasion > 0 Then
                            row.SetCell(2, Screens.Islands.GetGoodsName(.Evasion))
                            row.SetCell(3, .Critical)
                            If Screens.Game.ShipCount = Screens.Islands.GetGoodsOrigin(.Evasion) Then
                                row.SetCell(4, Screens.Islands.GetGoodsBasePrice(.Evasion) \ 2)
                                row.SetCell(7, 1)
                            Else
                                row.SetCell(4, Screens.Islands.GetGoodsPrice(.Evasion, Screens.Game.ShipCount, False))
                                row.SetCell(7, 0)
                            End If
                        End If
                        rows.Add(row, "ID" & slot)
                        Exit For
                    End If
                End With
            Next
        Next
        Return rows
    End Function
    ''' <summary>
    ''' Restores full durability by setting Level back to Luck for the first ship in the slot.
    ''' </summary>
    Public Sub RepairShip(slot As Integer)

        For Each ship As PlayerStats In ownedShips
            With ship
                If .Mana = slot Then
                    .Level = .Luck
                    Exit Sub
                End If
            End With

        Next
    End Sub
    ''' <summary>
    ''' Without a dock returns the fixed no-dock text; otherwise port name, level and moored count
    ''' against capacity, with the build's name and turns left while one runs.
    ''' </summary>
    Public Function GetShipyardSummary() As String
        If shipyard.Infantry = 0 Then Return "なし"
        Dim summary = Screens.Islands.GetPortName(shipyard.Infantry) & " 造船Lv " & shipyard.Cavalry & " 係留 " & CountShipsInPort() & " / " & shipyard.Siege
        If shipyard.Navy > 0 Then summary &= " " & buildingShip.Name & "(" & shipyard.Navy & ")"
        Return summary
    End Function
    ''' <summary>
    ''' Empties every collection, zeroes the counters and drops the shipyard and build, so shipyard
    ''' methods fail until InitializeMap or DeserializeState assigns a new shipyard.
    ''' </summary>
    Private Sub ClearState()
        ownedShips.Clear()
        itemStock.Clear()
        equipmentSlots.Clear()
        mapCells.Clear()
        areaFlags.Clear()
        recruits.Clear()
        pirates.Clear()
        pirateShips.Clear()

        winCounter.SetValue(0)
        lossCounter.SetValue(0)
        retreatCounter.SetValue(0)
        expeditionCounter.SetValue(0)
        shipyard = Nothing
        buildingShip = Nothing

    End Sub
    ''' <summary>
    ''' Fourteen sections joined by "/": ships, stock, slots, blueprint flags, offers, shipyard,
    ''' build, map cells, pirates, pirate ships and the four counters. Entries within a section are
    ''' joined by ":" with the trailing separator trimmed, and the build section stays empty when no
    ''' build runs, which DeserializeState reads as no build.
    ''' </summary>
    Public Function SerializeState() As String
        Dim parts(13) As String
        Dim result As String
        For Each ship As PlayerStats In ownedShips
            parts(0) &= ship.Serialize() & ":"
        Next
        parts(0) = Helpers.TrimLastChar(parts(0))
        For Each stock As PairState In itemStock
            parts(1) &= stock.Serialize() & ":"
        Next
        parts(1) = Helpers.TrimLastChar(parts(1))
        For Each slotItem As AttributeSet In equipmentSlots
            parts(2) &= slotItem.Serialize() & ":"
        Next
        parts(2) = Helpers.TrimLastChar(parts(2))
        For Each area As FlagPair In areaFlags
            parts(3) &= area.Serialize() & ":"
        Next
        parts(3) = Helpers.TrimLastChar(parts(3))
        For Each recruit As PlayerStats In recruits
            parts(4) &= recruit.Serialize() & ":"
        Next
        parts(4) = Helpers.TrimLastChar(parts(4))
        parts(5) = shipyard.Serialize()
        If buildingShip IsNot Nothing Then parts(6) = buildingShip.Serialize()
        For Each cell As MissionState In mapCells
            parts(7) &= cell.Serialize() & ":"
        Next
        parts(7) = Helpers.TrimLastChar(parts(7))
        For Each pirate As StatBlock In pirates
            parts(8) &= pirate.ToSaveString() & ":"
        Next
        parts(8) = Helpers.TrimLastChar(parts(8))
        For Each ship As EquipmentState In pirateShips
            parts(9) &= ship.Serialize() & ":"
        Next
        parts(9) = Helpers.TrimLastChar(parts(9))
        parts(10) = winCounter.GetValue()
        parts(11) = lossCounter.GetValue()
        parts(12) = retreatCounter.GetValue()
        parts(13) = expeditionCounter.GetValue()
        result = Join(parts, "/")
        Return result
    End Function

    ''' <summary>
    ''' Clears everything, then rebuilds each non-empty section, re-adding entries under the keys
    ''' the rest of the class uses: ship and offer Strength, item First, slot Width, flag Count and
    ''' pirate Health; map cells and pirate ships stay unkeyed. The shipyard stays Nothing when its
    ''' section is empty. Fewer than fourteen sections or a non-numeric counter raises an exception,
    ''' since nothing here catches it.
    ''' </summary>
    Public Sub DeserializeState(data As String)
        Dim sections() As String = data.Split("/"c)
        ClearState()
        Dim keyText As String
        '船
        If sections(0) <> "" Then
            Dim entries() As String = sections(0).Split(":"c)
            Dim ship As PlayerStats
            For index = 0 To entries.Length - 1
                keyText = "王国見聞録2"
                ship = New PlayerStats(keyText, entries(index))
                ownedShips.Add(ship, "ID" & ship.Strength)
            Next
        End If
        If sections(1) <> "" Then
            Dim entries() As String = sections(1).Split(":"c)
            Dim stock As PairState
            For index = 0 To entries.Length - 1
                keyText = "王国見聞録2"
                stock = New PairState(keyText, entries(index))
                itemStock.Add(stock, "ID" & stock.First)
            Next
        End If
        If sections(2) <> "" Then
            Dim entries As String() = sections(2).Split(":"c)
            Dim slotItem As AttributeSet
            For index = 0 To entries.Length - 1
                keyText = "王国見聞録2"
                slotItem = New AttributeSet(keyText, entries(index))
                equipmentSlots.Add(slotItem, "ID" & slotItem.Width)
            Next
        End If

        If sections(3) <> "" Then
            Dim entries As String() = sections(3).Split(":"c)
            Dim area As FlagPair
            For index = 0 To entries.Length - 1
                keyText = "王国見聞録2"
                area = New FlagPair(keyText, entries(index))
                areaFlags.Add(area, "ID" & area.Count)
            Next
        End If

        If sections(4) <> "" Then
            Dim entries As String() = sections(4).Split(":"c)
            Dim recruit As PlayerStats
            For index = 0 To entries.Length - 1

                keyText = "王国見聞録2"
                recruit = New PlayerStats(keyText, entries(index))
                recruits.Add(recruit, "ID" & recruit.Strength)
            Next
        End If
        '造船所
        If sections(5) <> "" Then
            keyText = "王国見聞録2"
            Dim yard As New Garrison(keyText, sections(5))
            shipyard = yard
        End If
        If sections(6) <> "" Then
            keyText = "王国見聞録2"
            Dim ship As New PlayerStats(keyText, sections(6))
            buildingShip = ship
        End If
        '船改修
        If sections(7) <> "" Then
            Dim entries As String() = sections(7).Split(":"c)
            Dim cell As MissionState
            For index As Integer = 0 To entries.Length - 1
                keyText = "王国見聞録2"
                cell = New MissionState(keyText, entries(index))

                mapCells.Add(cell)
            Next
        End If

        '海賊
        If sections(8) <> "" Then
            Dim entries As String() = sections(8).Split(":"c)
            Dim pirate As StatBlock
            For index As Integer = 0 To entries.Length - 1
                keyText = "王国見聞録2"
                pirate = New StatBlock(keyText, entries(index))
                pirates.Add(pirate, "ID" & pirate.Health)
            Next
        End If

        '海賊船
        If sections(9) <> "" Then
            Dim entries As String() = sections(9).Split(":"c)
            Dim ship As EquipmentState
            For index As Integer = 0 To entries.Length - 1
                keyText = "王国見聞録2"
                ship = New EquipmentState(keyText, entries(index))
                pirateShips.Add(ship)
            Next
        End If

        winCounter.SetValue(CInt(sections(10)))
        lossCounter.SetValue(CInt(sections(11)))
        retreatCounter.SetValue(CInt(sections(12)))
        expeditionCounter.SetValue(CInt(sections(13)))

    End Sub

    ''' <summary>
    ''' Sets up a new game with 270 map cells, 90 per band for areas 1 to 10, 11 to 20 and 21 to 30,
    ''' one per bonus kind 1 to 9. Each band shuffles positions 0 to 179 and uses the first 90, so
    ''' cells in a band never share a position, and levels come from 2 to 4, 5 to 7 and 8 to 10 by
    ''' band. A new shipyard, one disabled blueprint flag per definition and a fresh offer list
    ''' follow.
    ''' </summary>
    Public Sub InitializeMap(seed As Integer)
        Dim seeds() As Integer = Helpers.CreateShuffledSequence(10, 1, 10000000, seed)
        Dim positionsA() As Integer
        Dim positionsB() As Integer
        Dim positionsC() As Integer
        Dim definitions As Collection = Screens.ShipItems.GetShipDefinitions()
        positionsA = Helpers.ShuffleArray(Helpers.CreateSequence(0, 179), seeds(0))
        positionsB = Helpers.ShuffleArray(Helpers.CreateSequence(0, 179), seeds(1))
        positionsC = Helpers.ShuffleArray(Helpers.CreateSequence(0, 179), seeds(2))
        Dim levelsA() As Integer = Helpers.CreateShuffledSequence(90, 2, 4, seeds(3))
        Dim levelsB() As Integer = Helpers.CreateShuffledSequence(90, 5, 7, seeds(4))
        Dim levelsC() As Integer = Helpers.CreateShuffledSequence(90, 8, 10, seeds(5))
        ' ClearState runs after the seeds are drawn and before anything is added, which also
        ' zeroes the counters and empties the pirates.
        ClearState()
        For area = 1 To 10
            For kind As Integer = 1 To 9
                Dim keyText As String = "王国見聞録2"
                Dim cell As New MissionState(keyText)
                ' Position p gives column p \ 9 + 1 and row p Mod 9 + 1, so 47 gives column 6, row
                ' 3, and 179 gives column 20, row 9.
                Dim index = (area - 1) * 9 + (kind - 1)
                Dim x = positionsA(index) \ 9 + 1
                Dim y = positionsA(index) Mod 9 + 1

                With cell
                    .Score = area
                    .Rank = kind
                    .IsCompleted = False
                    .BonusTime = x
                    .Retries = y
                    .Streak = levelsA(index)
                End With

                mapCells.Add(cell)
            Next
        Next
        For area = 11 To 20
            For kind As Integer = 1 To 9
                Dim keyText As String = "王国見聞録2"
                Dim cell As New MissionState(keyText)
                Dim index = (area - 11) * 9 + (kind - 1)
                Dim x = positionsB(index) \ 9 + 1
                Dim y = positionsB(index) Mod 9 + 1
                With cell
                    .Score = area
                    .Rank = kind
                    .IsCompleted = False
                    .BonusTime = x
                    .Retries = y
                    .Streak = levelsB(index)
                End With

                mapCells.Add(cell)
            Next
        Next


        For area = 21 To 30
            For kind As Integer = 1 To 9
                Dim keyText As String = "王国見聞録2"
                Dim cell As New MissionState(keyText)
                Dim index = (area - 21) * 9 + (kind - 1)
                Dim x = positionsC(index) \ 9 + 1
                Dim y = positionsC(index) Mod 9 + 1

                With cell
                    .Score = area
                    .Rank = kind
                    .IsCompleted = False
                    .BonusTime = x
                    .Retries = y
                    .Streak = levelsC(index)
                End With

                mapCells.Add(cell)
            Next
        Next
        shipyard = New Garrison("王国見聞録2")
        For Each definition As ShipDefinition In definitions
            Dim flag As New FlagPair("王国見聞録2")
            With flag
                .Count = definition.Id
                .IsEnabled = False
            End With
            areaFlags.Add(flag, "ID" & definition.Id)
        Next
        GenerateRecruits()

    End Sub

    ''' <summary>
    ''' Only the counters are created here; the collections come from field initializers, and
    ''' shipyard stays Nothing until InitializeMap or DeserializeState.
    ''' </summary>
    Public Sub New()
        winCounter = New Counter("王国見聞録2", 0, "")
        lossCounter = New Counter("王国見聞録2", 0, "")
        retreatCounter = New Counter("王国見聞録2", 0, "")
        expeditionCounter = New Counter("王国見聞録2", 0, "")
    End Sub
#Region "Enum"

    ''' <summary>
    ''' Values 1 to 9 are stored in map cell Rank and in bonus table triples, and GetBlueprintRows
    ''' uses them as column numbers; Discount is the only percentage kind.
    ''' </summary>
    Enum BonusKind
        Fortune = 1
        Firepower = 2
        Armor = 3
        Gunnery = 4
        Defense = 5
        Melee = 6
        Speed = 7
        Turning = 8
        Discount = 9
    End Enum

    ''' <summary>
    ''' Stored in a pirate's Gold field and read by GetPirateRecord to format the reward.
    ''' </summary>
    Enum RewardKind
        TreasureChest = 1
        ItemChest = 2
        Gold = 3
        Materials = 4
    End Enum

    ''' <summary>
    ''' Selects which item Cost codes GetEquipmentBonus adds up.
    ''' </summary>
    Enum EquipmentCategory
        Luck = 1
        Gunnery = 2
        Defense = 3
        Melee = 4
        Speed = 5
        Turning = 6
    End Enum
#End Region
End Class
