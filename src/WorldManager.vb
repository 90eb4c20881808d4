''' <summary>
''' Holds the whole world state of the trading and exploring game as seven keyed collections and two
''' cells: villages, goods listings, per-village allocation slots, nine work spots per island, ruins
''' with an upper and a lower dig, running promotions, and per-place-per-good saturation entries.
''' GenerateWorld builds everything from one seed, and SerializeState and LoadState round-trip it as
''' '/'-separated sections. Turn-level passes (UpdateListingPrices, UpdateVillageGrowth,
''' ProcessPromotionEnds, CollectVoyageReturns, RebalanceAllocations) rewrite derived fields that
''' the report, rumor and price methods then read. Static tables come from Screens.ShipItems. Most
''' lookups go through string keys such as "ID" plus an id, and many methods swallow a missing-key
''' exception and return 0, False or an empty string. Many public members are plain aliases that
''' forward to one implementation.
''' </summary>
Public Class WorldManager
    ''' <summary>
    ''' One EightSettingStore per island, keyed "ID" plus the place id (Counter01). Counter04 is the
    ''' level compared with listing unlock levels. Counter02 is read by GetVillageStage and
    ''' CalcHomeVillageBonus. Counter05 is raised by UpdateVillageGrowth, Counter07 holds upgrade
    ''' progress, Counter03 and Counter08 are simple tallies, and Flag06 is the recruited mark.
    ''' </summary>
    Private villages As New Collection
    ''' <summary>
    ''' One FullSettings per good, keyed "ID" plus the good id (Counter0). Counter1 is the producing
    ''' village, Counter2 the village level that unlocks the good, and Counter3 the current price.
    ''' Counter9 is a trend cooldown, Flag4 marks the listing as active and Flag5 as supplied.
    ''' Counter6 to Counter8 are running totals.
    ''' </summary>
    Private listings As New Collection
    ''' <summary>
    ''' Five ShortSettings per village, one for each slot 0 to 4. They are added without keys and
    ''' found by scanning Counter0 (village) and Counter1 (slot). Counter2 accumulates a raw weight,
    ''' and Counter3 holds the percent that RebalanceAllocations derives from it.
    ''' </summary>
    Private allocations As New Collection
    ''' <summary>
    ''' Nine MediumSettings per island, keyed "ID&lt;region&gt;:&lt;spot&gt;". Counter3 is the spot
    ''' level, from 1 to 10. Counter2 is progress toward the next level, and Counter4 is a bonus
    ''' that feeds both the level cost and the yield.
    ''' </summary>
    Private spots As New Collection
    ''' <summary>
    ''' One ExtendedSettings per ruin record, keyed "ID" plus the ruin code (Counter0), with
    ''' Counter2 giving the spot that holds it. Counter6, Counter1 and Counter9 are the upper dig's
    ''' floor, progress and depth; Counter8, Counter7 and Counter10 are the lower dig's. Counter3
    ''' and Counter4 are the reward kind and id, and Flag5 marks the reward as handed out.
    ''' </summary>
    Private ruins As New Collection
    ''' <summary>
    ''' Running sales and trends, keyed "ID" plus an id from FindFreePromotionId. Counter1 is the
    ''' good, Counter2 a PromotionKind value, and Counter3 the turns remaining before
    ''' ProcessPromotionEnds removes the entry.
    ''' </summary>
    Private promotions As New Collection
    ''' <summary>
    ''' One MixedSettings per place and good, keyed "ID&lt;place&gt;:&lt;good&gt;". GenerateWorld
    ''' creates 20 places by 100 goods. RawValue3 accumulates the amount traded in the current
    ''' period, and Counter2 is a saturation countdown that lowers trade volume while it is above 0.
    ''' </summary>
    Private voyages As New Collection
    ''' <summary>
    ''' Cell built in New with a MaxValue. SetDayCounter feeds it through Add, while ClearAll and
    ''' LoadState write it outright with SetValue.
    ''' </summary>
    Private dayCounter As Cell
    ''' <summary>
    ''' Backing cell for IsCompleted, holding 1 for true and 0 for false.
    ''' </summary>
    Private completedFlag As Cell

    ''' <summary>
    ''' Progress needed to clear floor `level` of an upper dig whose depth is `depth`. The ^
    ''' operator yields a Double, which is converted back to Integer on assignment. Example: level
    ''' 3, depth 13 gives (3 + 4) * 100 + 13 * 8 * 3 = 700 + 312 = 1012; level 1, depth 2 gives 100
    ''' + 16 = 116.
    ''' </summary>
    Public Function CalcUpperRuinCost(ByVal level As Integer, ByVal depth As Integer) As Integer
        Dim cost As Integer
        cost = 0
        cost = (level + (level - 1) ^ 2) * 100 + depth * 8 * level
        Return cost
    End Function

    ''' <summary>
    ''' Reward scale for an upper dig, growing with the cube of the level. Example: level 2, depth 6
    ''' gives (8 + 24) * 30 = 960.
    ''' </summary>
    Public Function CalcUpperRuinReward(ByVal level As Integer, ByVal depth As Integer) As Integer
        Dim reward As Integer
        reward = (level ^ 3 + depth * 4) * 30
        Return reward
    End Function

    ''' <summary>
    ''' Same formula as CalcUpperRuinCost, so for equal level and depth both digs cost the same per
    ''' floor. The two digs of one ruin differ through the separate depths Counter9 and Counter10
    ''' that GenerateWorld draws.
    ''' </summary>
    Public Function CalcLowerRuinCost(ByVal level As Integer, ByVal depth As Integer) As Integer
        Dim cost As Integer
        cost = 0
        cost = (level + (level - 1) ^ 2) * 100 + depth * 8 * level
        Return cost
    End Function

    ''' <summary>
    ''' Lower-dig reward, using larger depth and overall factors than the upper formula. Example:
    ''' level 2, depth 6 gives (8 + 36) * 40 = 1760, against 960 from CalcUpperRuinReward.
    ''' </summary>
    Public Function CalcLowerRuinReward(ByVal level As Integer, ByVal depth As Integer) As Integer
        Dim reward As Integer
        reward = (level ^ 3 + depth * 6) * 40
        Return reward
    End Function

    ''' <summary>
    ''' True when a ruin in region regionId sits on spot spotIndex and that spot has reached the
    ''' record's Length + 1. The first ruin found on the spot decides the answer, even when it is
    ''' still hidden. Example: a ruin whose Length is 3 on spot 4 becomes visible once that spot's
    ''' Counter3 is 4 or more.
    ''' </summary>
    Public Function HasRuinAt(ByVal regionId As Integer, ByVal spotIndex As Integer) As Boolean
        Dim found As Boolean
        found = False
        Dim ruin As ExtendedSettings
        Dim ruinInfo As ShortRecord
        Dim spot As MediumSettings
        Dim requiredLevel As Integer
        For Each ruin In ruins
            With ruin
                ' The static record supplies Start, compared with the region, and Length, which
                ' sets the spot level needed.
                ruinInfo = Screens.ShipItems.GetRuinRecord(.Counter0)
                If ruinInfo.Start = regionId And .Counter2 = spotIndex Then
                    ' GetSpot falls back to a new MediumSettings when the key is unknown, so an
                    ' unregistered spot is judged on that default object's level.
                    spot = GetSpot(regionId, spotIndex)
                    requiredLevel = ruinInfo.Length + 1
                    If requiredLevel <= spot.Counter3 Then
                        found = True
                    End If
                    ' Stop at the first ruin on this spot, whether or not it turned out to be
                    ' revealed.
                    Exit For
                End If
            End With
        Next
        Return found
    End Function

    ''' <summary>
    ''' Maps spot numbers to display names. 1 to 5 name the island's centre and its north, west,
    ''' south and east parts; 6 to 9 name the surrounding sea to the north, west, south and east.
    ''' Any other number gives an empty string.
    ''' </summary>
    Public Function GetRegionName(ByVal spotIndex As Integer) As String
        Dim name As String
        name = ""
        Select Case spotIndex
            Case 1
                name = "島中央"
            Case 2
                name = "島北部"
            Case 3
                name = "島西部"
            Case 4
                name = "島南部"
            Case 5
                name = "島東部"
            Case 6
                name = "島周辺海域北"
            Case 7
                name = "島周辺海域西"
            Case 8
                name = "島周辺海域南"
            Case 9
                name = "島周辺海域東"
        End Select
        Return name
    End Function

    ''' <summary>
    ''' Builds a hint about a spot that is not yet revealed. The first pass records HasRuinAt for
    ''' spots 1 to 9 and counts the spots where it is False. A seeded pick then selects one of those
    ''' spots, and the second pass walks to it and, when a ruin record sits there, names its region
    ''' and its Length + 1. The result is empty when all nine spots are revealed, or when the chosen
    ''' spot holds no ruin at all.
    ''' </summary>
    Public Function GetRuinRumor(ByVal regionId As Integer, ByVal seed As Integer) As String
        Dim rumor As String
        rumor = ""
        ' Indexed 1 to 9; element 0 is never written.
        Dim hasRuin(9) As Boolean
        Dim spotIndex As Integer
        spotIndex = 1
        Dim hiddenCount As Integer
        Dim pick As Integer
        Dim ruin As ExtendedSettings
        Dim ruinInfo As ShortRecord
        Do
            ' Spots with no ruin at all also count as hidden here, because HasRuinAt returns False
            ' for them too.
            hasRuin(spotIndex) = HasRuinAt(regionId, spotIndex)
            If hasRuin(spotIndex) = False Then
                hiddenCount = hiddenCount + 1
            End If
            spotIndex = spotIndex + 1
        Loop Until spotIndex = 10
        If hiddenCount > 0 Then
            ' pick is zero-based among the hidden spots. Example: with hidden spots 2, 5 and 7 and
            ' pick 1, the second pass stops at spot 5.
            pick = Helpers.NextSeededRandom(0, hiddenCount - 1, seed)
            ' hiddenCount is reused as the running position for the second pass.
            hiddenCount = 0
            spotIndex = 1
            Do
                If hasRuin(spotIndex) = False Then
                    If hiddenCount = pick Then
                        For Each ruin In ruins
                            With ruin
                                ruinInfo = Screens.ShipItems.GetRuinRecord(.Counter0)
                                ' Finds the ruin record on the picked spot, so the rumor describes
                                ' a ruin that working the spot further can reveal.
                                If ruinInfo.Start = regionId And .Counter2 = spotIndex Then
                                    rumor = GetRegionName(spotIndex) & "の★" & CStr(ruinInfo.Length + 1) & "に遺跡があるらしいですよ"
                                    Exit For
                                End If
                            End With
                        Next
                        ' Leaving the Do here ends the search at the picked spot, even when no
                        ' ruin matched it and the rumor stays empty.
                        Exit Do
                    End If
                    hiddenCount = hiddenCount + 1
                End If
                spotIndex = spotIndex + 1
            Loop Until spotIndex = 10
        End If
        Return rumor
    End Function

    ''' <summary>
    ''' Alias of GetRuinRumor with the same arguments and result.
    ''' </summary>
    Public Function GetIslandRumor(ByVal regionId As Integer, ByVal seed As Integer) As String
        Return GetRuinRumor(regionId, seed)
    End Function

    ''' <summary>
    ''' True only for a revealed ruin that IsRuinCompleted accepts. Exit Function returns the
    ''' function's default value, False, on the early path.
    ''' </summary>
    Public Function CanExploreSpot(ByVal regionId As Integer, ByVal spotIndex As Integer) As Boolean
        Dim result As Boolean
        result = False
        If HasRuinAt(regionId, spotIndex) = False Then
            Exit Function
        End If
        ' HasRuinAt has just confirmed a visible ruin, and FindRuinIdAt stops at the same first
        ' match, so the id passed here is that ruin's code.
        result = IsRuinCompleted(FindRuinIdAt(regionId, spotIndex))
        Return result
    End Function

    ''' <summary>
    ''' Returns True when the upper dig's floor Counter6 is ahead of the lower dig's floor Counter8.
    ''' It also returns True when the upper dig sits on its final floor (Length + 1) with progress
    ''' exactly equal to that floor's cost, which is the value TryDigUpperRuin stores on clearing.
    ''' Id 0 and any failed lookup give False.
    ''' </summary>
    Public Function IsRuinCompleted(ByVal ruinId As Integer) As Boolean
        Dim completed As Boolean
        completed = False
        ' 0 is the "no ruin" value that FindRuinIdAt returns.
        If ruinId = 0 Then
            Exit Function
        End If
        Dim ruin As ExtendedSettings
        Dim ruinInfo As ShortRecord
        Try
            ruin = ruins("ID" & ruinId)
            ruinInfo = Screens.ShipItems.GetRuinRecord(ruinId)
            With ruin
                ' Example: floors 3 and 2 give True at once, while floors 2 and 2 fall through to
                ' the final-floor check.
                If .Counter6 > .Counter8 Then
                    completed = True
                Else
                    If .Counter6 = ruinInfo.Length + 1 Then
                        ' Equality, not at least, is tested here; TryDigUpperRuin pins progress at
                        ' exactly this cost when the last floor clears.
                        If .Counter1 = CalcUpperRuinCost(ruinInfo.Length + 1, ruin.Counter9) Then
                            completed = True
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
        End Try
        Return completed
    End Function

    ''' <summary>
    ''' Same search as HasRuinAt, but returns the ruin code Counter0. The result is 0 when the first
    ''' ruin on that spot is still hidden or when none exists, and callers treat 0 as "nothing
    ''' here".
    ''' </summary>
    Public Function FindRuinIdAt(ByVal regionId As Integer, ByVal spotIndex As Integer) As Integer
        Dim ruinId As Integer
        ruinId = 0
        Dim ruin As ExtendedSettings
        Dim ruinInfo As ShortRecord
        Dim spot As MediumSettings
        Dim requiredLevel As Integer
        For Each ruin In ruins
            With ruin
                ruinInfo = Screens.ShipItems.GetRuinRecord(.Counter0)
                If ruinInfo.Start = regionId And .Counter2 = spotIndex Then
                    spot = GetSpot(regionId, spotIndex)
                    requiredLevel = ruinInfo.Length + 1
                    If requiredLevel <= spot.Counter3 Then
                        ruinId = .Counter0
                    End If
                    Exit For
                End If
            End With
        Next
        Return ruinId
    End Function

    ''' <summary>
    ''' Looks a ruin up by code. A missing key yields a fresh ExtendedSettings with an empty tag
    ''' that is not added to ruins, so changes made to it are not kept.
    ''' </summary>
    Public Function GetRuin(ByVal ruinId As Integer) As ExtendedSettings
        Dim ruin As ExtendedSettings
        Try
            ruin = ruins("ID" & ruinId)
        Catch ex As Exception
            Dim tag As String
            tag = ""
            ruin = New ExtendedSettings(tag)
        End Try
        Return ruin
    End Function

    ''' <summary>
    ''' Returns the Name of the static ruin record for ruinId, not a place title.
    ''' </summary>
    Public Function GetIslandName(ByVal ruinId As Integer) As String
        Dim name As String
        name = ""
        Dim ruinInfo As ShortRecord
        ruinInfo = Screens.ShipItems.GetRuinRecord(ruinId)
        name = ruinInfo.Name
        Return name
    End Function

    ''' <summary>
    ''' True when the spot is at level 10 and its progress has reached the level-10 cost, which is
    ''' the state TryWorkSpot writes when a spot passes level 10. Example: with bonus 8 this needs
    ''' Counter2 of at least 100 * 50 + (20 + 8) * 5 = 5140.
    ''' </summary>
    Public Function IsSpotMaxed(ByVal regionId As Integer, ByVal spotIndex As Integer) As Boolean
        Dim maxed As Boolean
        maxed = False
        Dim spot As MediumSettings
        spot = GetSpot(regionId, spotIndex)
        With spot
            If .Counter3 = 10 Then
                If .Counter2 >= CalcSpotLevelCost(.Counter3, .Counter4) Then
                    maxed = True
                End If
            End If
        End With
        Return maxed
    End Function

    ''' <summary>
    ''' True when the upper floor Counter6 equals the final floor (Length + 1) and progress has
    ''' reached that floor's cost, matching what TryDigUpperRuin stores on its last level-up. It
    ''' goes through GetRuin, so an unknown code is checked against a fresh default record instead
    ''' of raising.
    ''' </summary>
    Public Function IsUpperRuinCleared(ByVal ruinId As Integer) As Boolean
        Dim cleared As Boolean
        cleared = False
        Dim ruin As ExtendedSettings
        Dim ruinInfo As ShortRecord
        ruin = GetRuin(ruinId)
        ruinInfo = Screens.ShipItems.GetRuinRecord(ruinId)
        With ruin
            If .Counter6 = ruinInfo.Length + 1 Then
                ' Uses at least, unlike the exact match in IsRuinCompleted.
                If .Counter1 >= CalcUpperRuinCost(.Counter6, .Counter9) Then
                    cleared = True
                End If
            End If
        End With
        Return cleared
    End Function

    ''' <summary>
    ''' Lower-dig counterpart of IsUpperRuinCleared, using floor Counter8, progress Counter7 and
    ''' depth Counter10.
    ''' </summary>
    Public Function IsLowerRuinCleared(ByVal ruinId As Integer) As Boolean
        Dim cleared As Boolean
        cleared = False
        Dim ruin As ExtendedSettings
        Dim ruinInfo As ShortRecord
        ruin = GetRuin(ruinId)
        ruinInfo = Screens.ShipItems.GetRuinRecord(ruinId)
        With ruin
            If .Counter8 = ruinInfo.Length + 1 Then
                If .Counter7 >= CalcLowerRuinCost(.Counter8, .Counter10) Then
                    cleared = True
                End If
            End If
        End With
        Return cleared
    End Function

    ''' <summary>
    ''' Counts ruins whose Flag5 is set. TryDigLowerRuin sets that flag once, when the lower dig
    ''' first passes its final floor and hands out the reward.
    ''' </summary>
    Public Function CountCompletedRuins() As Integer
        Dim count As Integer
        count = 0
        Dim ruin As ExtendedSettings
        For Each ruin In ruins
            With ruin
                If .Flag5 = True Then
                    count = count + 1
                End If
            End With
        Next
        Return count
    End Function

    ''' <summary>
    ''' Alias of CountCompletedRuins.
    ''' </summary>
    Public Function CountExcavatedRuins() As Integer
        Return CountCompletedRuins()
    End Function

    ''' <summary>
    ''' Adds amount to the upper dig's progress and returns True when a floor clears. When progress
    ''' reaches the cost of the current floor Counter6, the floor rises and progress resets to 0,
    ''' dropping any excess. Past the final floor (Length + 1), the floor is clamped back and
    ''' progress is pinned at the final cost, so IsUpperRuinCleared holds. Once cleared, the second
    ''' guard blocks further changes. A missing ruin or record is swallowed, and the method returns
    ''' False.
    ''' </summary>
    Public Function TryDigUpperRuin(ByVal ruinId As Integer, ByVal amount As Integer) As Boolean
        Dim levelUp As Boolean
        levelUp = False
        Dim ruin As ExtendedSettings
        Try
            ruin = ruins("ID" & ruinId)
            Dim progress As Integer
            Dim ruinInfo As ShortRecord
            ruinInfo = Screens.ShipItems.GetRuinRecord(ruinId)
            ' progress is computed before the guards but stored only in the branch that does not
            ' level up.
            progress = ruin.Counter1 + amount
            With ruin
                If .Counter6 <= ruinInfo.Length + 1 Then
                    ' Stops changes once progress already sits at the final floor's cost, the
                    ' cleared marker.
                    If .Counter1 < CalcUpperRuinCost(ruinInfo.Length + 1, ruin.Counter9) Then
                        ' Example: final floor 3, depth 7, floor 1 gives a cost of 100 + 56 = 156.
                        ' With Counter1 = 100 and amount 60, progress is 160 ≥ 156, so the floor
                        ' becomes 2, Counter1 resets to 0 and the excess of 4 is lost.
                        If CalcUpperRuinCost(.Counter6, ruin.Counter9) <= progress Then
                            .AddToCounter6(1)
                            levelUp = True
                            ' Reached only from the final floor: the floor is clamped and the
                            ' final cost is stored as the cleared marker.
                            If .Counter6 > ruinInfo.Length + 1 Then
                                .Counter6 = ruinInfo.Length + 1
                                .Counter1 = CalcUpperRuinCost(.Counter6, ruin.Counter9)
                            Else
                                .Counter1 = 0
                            End If
                        Else
                            ' Below the floor cost, the sum is simply kept for the next call.
                            .Counter1 = progress
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
        End Try
        Return levelUp
    End Function

    ''' <summary>
    ''' Lower-dig counterpart of TryDigUpperRuin, on Counter7, Counter8 and Counter10, with a reward
    ''' added. When the dig passes its final floor for the first time, rewardKind receives Counter3,
    ''' rewardId receives Counter4, and Flag5 is set so later calls and CountCompletedRuins see it.
    ''' Both ByRef outputs are reset to 0 only after the two lookups succeed; if either lookup
    ''' raises, the caller's values stay as passed and the method returns False.
    ''' </summary>
    Public Function TryDigLowerRuin(ByVal ruinId As Integer, ByVal amount As Integer, ByRef rewardId As Integer, ByRef rewardKind As Integer) As Boolean
        Dim levelUp As Boolean
        levelUp = False
        Try
            Dim ruin As ExtendedSettings
            Dim progress As Integer
            Dim ruinInfo As ShortRecord
            ruin = ruins("ID" & ruinId)
            ruinInfo = Screens.ShipItems.GetRuinRecord(ruinId)
            progress = ruin.Counter7 + amount
            rewardId = 0
            rewardKind = 0
            With ruin
                If .Counter8 <= ruinInfo.Length + 1 Then
                    If .Counter7 < CalcLowerRuinCost(ruinInfo.Length + 1, ruin.Counter10) Then
                        ' Example: floor 2 with depth 8 costs (2 + 1) * 100 + 8 * 8 * 2 = 428, so
                        ' a progress of 428 or more clears the floor.
                        If CalcLowerRuinCost(.Counter8, ruin.Counter10) <= progress Then
                            .AddToCounter8(1)
                            levelUp = True
                            If .Counter8 > ruinInfo.Length + 1 Then
                                .Counter8 = ruinInfo.Length + 1
                                .Counter7 = CalcLowerRuinCost(.Counter8, ruin.Counter10)
                                ' Flag5 guards the reward so it is handed out at most once per
                                ' ruin; a later clear of the same ruin returns True with both
                                ' outputs at 0.
                                If .Flag5 = False Then
                                    rewardId = .Counter4
                                    rewardKind = .Counter3
                                    .Flag5 = True
                                End If
                            Else
                                .Counter7 = 0
                            End If
                        Else
                            .Counter7 = progress
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
        End Try
        Return levelUp
    End Function

    ''' <summary>
    ''' Adds amount to a spot's progress and raises the level when the current level's cost is met,
    ''' returning True on any level-up. foundRuinId receives the ruin code when this level-up is
    ''' what turns HasRuinAt from False to True. Progress resets to 0 on a level-up, except past
    ''' level 10: there the level is clamped to 10 and progress pinned at the level-10 cost, the
    ''' state IsSpotMaxed checks.
    ''' </summary>
    Public Function TryWorkSpot(ByVal regionId As Integer, ByVal spotIndex As Integer, ByVal amount As Integer, ByRef foundRuinId As Integer) As Boolean
        Dim levelUp As Boolean
        levelUp = False
        Dim spot As MediumSettings
        Dim progress As Integer
        Dim hadRuin As Boolean
        spot = GetSpot(regionId, spotIndex)
        ' Example: level 1 with bonus 8 costs 1 * 50 + (2 + 8) * 5 = 100. With Counter2 = 80 and
        ' amount 30, progress 110 reaches the cost, so the level becomes 2 and Counter2 is reset
        ' to 0.
        progress = amount + spot.Counter2
        ' Sampled before the level rises, so a ruin that was already visible is not reported
        ' again.
        hadRuin = HasRuinAt(regionId, spotIndex)
        foundRuinId = 0
        With spot
            If .Counter3 <= 10 Then
                ' A spot already pinned at the level-10 cost is left untouched.
                If .Counter2 < CalcSpotLevelCost(10, spot.Counter4) Then
                    ' GetSpotCost reads the stored spot by key and returns 0 for an unknown one.
                    If GetSpotCost(regionId, spotIndex) <= progress Then
                        .AddToCounter3(1)
                        If hadRuin = False Then
                            ' Checked after AddToCounter3, so it sees the raised level when the
                            ' stored spot is the one updated.
                            If HasRuinAt(regionId, spotIndex) = True Then
                                foundRuinId = FindRuinIdAt(regionId, spotIndex)
                            End If
                        End If
                        ' Level 11 is folded back to 10 and marked as maxed when the progress
                        ' covers the level-10 cost.
                        If .Counter3 = 11 Then
                            If progress >= CalcSpotLevelCost(10, spot.Counter4) Then
                                .Counter3 = 10
                                .Counter2 = CalcSpotLevelCost(10, spot.Counter4)
                                levelUp = True
                            Else
                                .Counter2 = 0
                                levelUp = True
                            End If
                        Else
                            .Counter2 = 0
                            levelUp = True
                        End If
                    Else
                        ' No level-up, so the accumulated progress is kept for the next call.
                        .Counter2 = progress
                    End If
                End If
            End If
        End With
        Return levelUp
    End Function

    ''' <summary>
    ''' Collects revealed ruins in the region whose reward kind Counter3 is 3 and whose reward has
    ''' not been handed out, then names one of them, chosen by a seeded pick, as holding a ship
    ''' blueprint. Returns an empty string when there is no candidate. Candidate rows carry the spot
    ''' number and the ruin name as text, so the spot is parsed back with CInt.
    ''' </summary>
    Public Function GetShipBlueprintRumor(ByVal regionId As Integer, ByVal seed As Integer) As String
        Dim rumor As String
        rumor = ""
        Dim candidates As Collection
        candidates = New Collection
        Dim ruin As ExtendedSettings
        Dim ruinInfo As ShortRecord
        For Each ruin In ruins
            With ruin
                ruinInfo = Screens.ShipItems.GetRuinRecord(.Counter0)
                If ruinInfo.Start = regionId Then
                    ' Only ruins that HasRuinAt reports as revealed become candidates.
                    If HasRuinAt(regionId, .Counter2) = True Then
                        If .Flag5 = False Then
                            ' Kind 3 is the blueprint reward that GenerateWorld assigns.
                            If .Counter3 = 3 Then
                                Dim row As CaptainRecord
                                row = New CaptainRecord(2)
                                row.SetText(0, CStr(.Counter2))
                                row.SetText(1, ruinInfo.Name)
                                candidates.Add(row)
                            End If
                        End If
                    End If
                End If
            End With
        Next
        If candidates.Count > 0 Then
            Dim index As Integer
            Dim pick As Integer
            index = 0
            ' pick is zero-based, matching index in the walk below.
            pick = Helpers.NextSeededRandom(0, candidates.Count - 1, seed)
            For Each candidate As CaptainRecord In candidates
                If pick = index Then
                    rumor = GetRegionName(CInt(candidate.GetText(0))) & "の" & candidate.GetText(1) & "には船の設計図があるって噂ですよ"
                    Exit For
                End If
                index = index + 1
            Next
        End If
        Return rumor
    End Function

    ''' <summary>
    ''' Alias of GetShipBlueprintRumor.
    ''' </summary>
    Public Function GetTradeRumor(ByVal regionId As Integer, ByVal seed As Integer) As String
        Return GetShipBlueprintRumor(regionId, seed)
    End Function

    ''' <summary>
    ''' Returns one row per revealed ruin with seven text columns: ruin name, place title of its
    ''' region, spot name followed by a star mark and the record's Length, upper and lower floor
    ''' labels (blank once that dig is cleared), the reward name once Flag5 is set, and the ruin
    ''' code. Reward names come from the item table for kind 1 and from the ship type names for kind
    ''' 3. Other kinds leave that column unset.
    ''' </summary>
    Public Function GetRuinReport() As ArrayList
        Dim rows As ArrayList
        rows = New ArrayList
        Dim ruin As ExtendedSettings
        Dim ruinInfo As ShortRecord
        Dim row As CaptainRecord
        Dim unit As UnitStats
        For Each ruin In ruins
            With ruin
                ruinInfo = Screens.ShipItems.GetRuinRecord(.Counter0)
                ' The record's Start serves as the region, so each ruin is checked against its own
                ' spot.
                If HasRuinAt(ruinInfo.Start, .Counter2) = True Then
                    row = New CaptainRecord(6)
                    row.SetText(0, ruinInfo.Name)
                    row.SetText(1, GetPlaceName(ruinInfo.Start))
                    row.SetText(2, GetRegionName(.Counter2) & "★" & CStr(ruinInfo.Length))
                    If IsUpperRuinCleared(.Counter0) = True Then
                        row.SetText(3, "")
                    Else
                        row.SetText(3, CStr(.Counter6) & "階層目")
                    End If
                    If IsLowerRuinCleared(.Counter0) = True Then
                        row.SetText(4, "")
                    Else
                        row.SetText(4, CStr(.Counter8) & "階層目")
                    End If
                    ' The reward column stays blank until TryDigLowerRuin has handed the reward
                    ' out.
                    If .Flag5 = True Then
                        If .Counter3 = 1 Then
                            unit = Screens.ShipItems.GetItem(.Counter4)
                            row.SetText(5, unit.Name)
                        ElseIf .Counter3 = 3 Then
                            row.SetText(5, Screens.TradeGoods.GetShipTypeName(.Counter4))
                        End If
                    Else
                        row.SetText(5, "")
                    End If
                    row.SetText(6, CStr(.Counter0))
                    rows.Add(row)
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Returns the stored spot for the key "ID&lt;region&gt;:&lt;spot&gt;" that GenerateWorld and
    ''' LoadState use. An unknown key gives a new MediumSettings that is not stored, so updates made
    ''' to it are lost.
    ''' </summary>
    Public Function GetSpot(ByVal regionId As Integer, ByVal spotIndex As Integer) As MediumSettings
        Dim spot As MediumSettings
        Try
            spot = spots("ID" & regionId & ":" & spotIndex)
        Catch ex As Exception
            Dim tag As String
            tag = "王国見聞録2"
            spot = New MediumSettings(tag)
        End Try
        Return spot
    End Function

    ''' <summary>
    ''' Returns the spot level Counter3, or 0 when the key is missing; GetSpot returns a default
    ''' object in that case instead.
    ''' </summary>
    Public Function GetSpotLevel(ByVal regionId As Integer, ByVal spotIndex As Integer) As Integer
        Dim level As Integer
        level = 0
        Try
            Dim spot As MediumSettings
            spot = spots("ID" & regionId & ":" & spotIndex)
            level = spot.Counter3
        Catch ex As Exception
        End Try
        Return level
    End Function

    ''' <summary>
    ''' Computes (level^3 + bonus) * 50. Example: level 2 with bonus 8 gives (8 + 8) * 50 = 800. A
    ''' missing spot gives 0.
    ''' </summary>
    Public Function GetSpotValue(ByVal regionId As Integer, ByVal spotIndex As Integer) As Integer
        Dim value As Integer
        value = 0
        Try
            Dim spot As MediumSettings
            spot = spots("ID" & regionId & ":" & spotIndex)
            value = (spot.Counter3 ^ 3 + spot.Counter4) * 50
        Catch ex As Exception
        End Try
        Return value
    End Function

    ''' <summary>
    ''' Progress needed to finish a level: level^2 * 50 plus (2 * level + bonus) * 5. Example: level
    ''' 3 with bonus 18 gives 450 + (6 + 18) * 5 = 570. TryWorkSpot and IsSpotMaxed call it with
    ''' level 10 as the ceiling.
    ''' </summary>
    Public Function CalcSpotLevelCost(ByVal level As Integer, ByVal bonus As Integer) As Integer
        Dim cost As Integer
        cost = level ^ 2 * 50 + (level * 2 + bonus) * 5
        Return cost
    End Function

    ''' <summary>
    ''' Cost of the spot's current level, or 0 for a missing spot.
    ''' </summary>
    Public Function GetSpotCost(ByVal regionId As Integer, ByVal spotIndex As Integer) As Integer
        Dim cost As Integer
        cost = 0
        Try
            Dim spot As MediumSettings
            spot = spots("ID" & regionId & ":" & spotIndex)
            cost = CalcSpotLevelCost(spot.Counter3, spot.Counter4)
        Catch ex As Exception
        End Try
        Return cost
    End Function

    ''' <summary>
    ''' Returns the stored progress Counter2, which TryWorkSpot resets to 0 on each ordinary
    ''' level-up; a missing spot gives 0.
    ''' </summary>
    Public Function GetSpotProgress(ByVal regionId As Integer, ByVal spotIndex As Integer) As Integer
        Dim progress As Integer
        progress = 0
        Try
            Dim spot As MediumSettings
            spot = spots("ID" & regionId & ":" & spotIndex)
            progress = spot.Counter2
        Catch ex As Exception
        End Try
        Return progress
    End Function

    ''' <summary>
    ''' Draws one amount between a minimum of (level^2 * bonus) \ 5 + 10 * level and a maximum of
    ''' (level^2 * bonus) \ 3 + 30 * level. It takes the first value of a one-element shuffled
    ''' sequence, so the same seed gives the same amount. Example: level 2 with bonus 10 gives 40 \
    ''' 5 + 20 = 28 and 40 \ 3 + 60 = 73.
    ''' </summary>
    Public Function RollSpotYield(ByVal level As Integer, ByVal bonus As Integer, ByVal seed As Integer) As Integer
        Dim amount As Integer
        Dim minimum As Integer
        Dim maximum As Integer
        Dim rolls() As Integer
        minimum = (level ^ 2 * bonus) \ 5 + level * 10
        maximum = (level ^ 2 * bonus) \ 3 + level * 30
        rolls = Helpers.CreateShuffledSequence(1, minimum, maximum, seed)
        amount = rolls(0)
        Return amount
    End Function

    ''' <summary>
    ''' Feeds the spot's level and bonus to RollSpotYield; an unknown spot uses the fields of
    ''' GetSpot's default object.
    ''' </summary>
    Public Function RollSpotYieldAt(ByVal regionId As Integer, ByVal spotIndex As Integer, ByVal seed As Integer) As Integer
        Dim amount As Integer
        Dim spot As MediumSettings
        spot = GetSpot(regionId, spotIndex)
        amount = RollSpotYield(spot.Counter3, spot.Counter4, seed)
        Return amount
    End Function

    ''' <summary>
    ''' First decides whether anyone joins, then picks one unit id from the item stats table.
    ''' Popularity of 1000 or more always passes the join step. Otherwise the chance is 25 percent
    ''' plus a bracket bonus, up to +10 at 60 or more, tested against a seeded roll of 1 to 100.
    ''' Candidates need Speed of at most maxRank and an Attack value that fits group. Returns 0 when
    ''' the roll fails or no candidate row is chosen.
    ''' </summary>
    Public Function PickRecruitCandidate(ByVal maxRank As Integer, ByVal popularity As Integer, ByVal seed As Integer, Optional ByVal group As CandidateGroup = CandidateGroup.Youth, Optional ByVal registerIndex As DeviceRegisters.RegisterIndex = DeviceRegisters.RegisterIndex.None) As Integer
        Dim candidateId As Integer
        candidateId = 0
        Dim seeds() As Integer
        ' Two derived seeds keep the join roll and the candidate pick separate while both stay
        ' reproducible from seed.
        seeds = Helpers.CreateShuffledSequence(2, 1, 100000, seed)
        Dim recruited As Boolean
        recruited = False
        If popularity >= 1000 Then
            recruited = True
        Else
            Dim chance As Integer
            chance = 25
            ' Brackets are tried from the top, so the first threshold met wins. Example:
            ' popularity 45 matches >= 40 for a chance of 31, while popularity 4 keeps 25.
            Select Case popularity
                Case Is >= 60
                    chance = chance + 10
                Case Is >= 50
                    chance = chance + 8
                Case Is >= 40
                    chance = chance + 6
                Case Is >= 30
                    chance = chance + 5
                Case Is >= 25
                    chance = chance + 4
                Case Is >= 20
                    chance = chance + 3
                Case Is >= 10
                    chance = chance + 2
                Case Is >= 5
                    chance = chance + 1
            End Select
            Dim roll As Integer
            ' A roll of 1 to chance joins; with chance 31, 31 of the 100 possible rolls pass.
            roll = Helpers.NextSeededRandom(1, 100, seeds(0))
            If roll <= chance Then
                recruited = True
            End If
        End If
        If recruited = True Then
            Dim candidates As Collection
            Dim units As Collection
            candidates = New Collection
            units = Screens.ShipItems.GetItemStats()
            Dim unit As UnitStats
            For Each unit In units
                With unit
                    If .Speed <= maxRank Then
                        Dim matches As Boolean
                        matches = False
                        ' Youth accepts Attack up to 18, Twenties exactly 20, and Child up to 6;
                        ' any other group value matches nothing.
                        Select Case group
                            Case CandidateGroup.Youth
                                If .Attack <= 18 Then
                                    matches = True
                                End If
                            Case CandidateGroup.Twenties
                                If .Attack = 20 Then
                                    matches = True
                                End If
                            Case CandidateGroup.Child
                                If .Attack <= 6 Then
                                    matches = True
                                End If
                        End Select
                        If matches = True Then
                            Dim row As CaptainRecord
                            row = New CaptainRecord(1)
                            row.SetText(0, CStr(.Id))
                            candidates.Add(row)
                        End If
                    End If
                End With
            Next
            Dim position As Integer
            position = 1
            Dim picks() As Integer
            ' picks(0) is one-based here and is matched against position, which starts at 1.
            picks = Helpers.CreateShuffledSequence(1, 1, candidates.Count, seeds(1))
            For Each candidate As CaptainRecord In candidates
                If position = picks(0) Then
                    candidateId = CInt(candidate.GetText(0))
                    Exit For
                End If
                position = position + 1
            Next
        End If
        Return candidateId
    End Function

    ''' <summary>
    ''' Saturation capacity for each good category 1 to 5, the categories GetGoodCategoryName names;
    ''' any other category gives 0.
    ''' </summary>
    Public Function GetCargoCapacity(ByVal category As Integer) As Integer
        Dim capacity As Integer
        capacity = 0
        Select Case category
            Case 1
                capacity = 4
            Case 2
                capacity = 8
            Case 3
                capacity = 12
            Case 4
                capacity = 20
            Case 5
                capacity = 16
        End Select
        Return capacity
    End Function

    ''' <summary>
    ''' Per-period pass over every place-and-good entry. The amount accumulated in RawValue3 since
    ''' the last call is compared with the good's Width. Above 9 * Width while not saturated, or
    ''' above 13 * Width at any time, the countdown Counter2 is set to the category capacity and a
    ''' Totals pair (place in FirstTotal, good in SecondTotal) is returned. Otherwise a running
    ''' countdown drops by 1. RawValue3 is then cleared for the next period.
    ''' </summary>
    Public Function CollectVoyageReturns() As Collection
        Dim returns As Collection
        returns = New Collection
        Dim voyage As MixedSettings
        Dim goodInfo As SegmentRecord
        Dim firstReturn As Totals
        Dim secondReturn As Totals
        For Each voyage In voyages
            With voyage
                goodInfo = Screens.ShipItems.GetGood(.Counter1)
                ' Example: with Width 10 and capacity 8, an amount of 95 starts saturation only
                ' when Counter2 is 0, since 95 > 90. With Counter2 already at 3, it would need
                ' more than 130, so Counter2 instead drops to 2.
                If .RawValue3 > 0 AndAlso .RawValue3 > goodInfo.Width * 9 AndAlso .Counter2 = 0 Then
                    .Counter2 = GetCargoCapacity(goodInfo.Depth)
                    firstReturn = New Totals
                    firstReturn.FirstTotal = .Counter0
                    firstReturn.SecondTotal = .Counter1
                    returns.Add(firstReturn)
                ' A very large amount refills a countdown that is already running, and the pair is
                ' reported again.
                ElseIf .RawValue3 > 0 AndAlso .RawValue3 > goodInfo.Width * 13 Then
                    .Counter2 = GetCargoCapacity(goodInfo.Depth)
                    secondReturn = New Totals
                    secondReturn.FirstTotal = .Counter0
                    secondReturn.SecondTotal = .Counter1
                    returns.Add(secondReturn)
                ElseIf .Counter2 > 0 Then
                    .SubtractFromCounter2(1)
                End If
                ' Cleared on every entry, including entries that reported nothing.
                .RawValue3 = 0
            End With
        Next
        Return returns
    End Function

    ''' <summary>
    ''' Percentage of normal trade volume left for a saturated good at a place. It is 100 with no
    ''' countdown; otherwise it is 20 plus 80 times the share of capacity already counted down,
    ''' clamped to 20..100. Example with capacity 8: Counter2 of 8 gives 20, and Counter2 of 2 gives
    ''' 6 * 10 + 20 = 80. A placeId of 0 or less, or a missing entry, gives 100.
    ''' </summary>
    Public Function CalcVoyageEfficiency(ByVal placeId As Integer, ByVal goodId As Integer) As Integer
        Dim efficiency As Integer
        efficiency = 100
        If placeId <= 0 Then
            Return efficiency
        End If
        Try
            Dim voyage As MixedSettings
            voyage = voyages("ID" & placeId & ":" & goodId)
            Dim goodInfo As SegmentRecord
            goodInfo = Screens.ShipItems.GetGood(goodId)
            Dim capacity As Integer
            capacity = GetCargoCapacity(goodInfo.Depth)
            With voyage
                If .Counter2 > 0 Then
                    Dim rate As Double
                    rate = (capacity - .Counter2) * (80 / capacity) + 20
                    If rate < 20 Then
                        rate = 20
                    ElseIf rate > 100 Then
                        rate = 100
                    End If
                    ' Converting the Double to Integer rounds rather than truncates.
                    efficiency = rate
                End If
            End With
        Catch ex As Exception
        End Try
        Return efficiency
    End Function

    ''' <summary>
    ''' Price-like amount for goodId at placeId, found through the good's listing. Away from the
    ''' producing village, it scales the good's Height by the distance between the two ports, a
    ''' factor tied to Screens.Game.Stage (the buying factor falls with stage, the selling factor
    ''' rises), promotions, and the saturation efficiency at this place. At the producing village it
    ''' is half the Height, or a quarter during a sale. A good without a listing gives 0.
    ''' </summary>
    Public Function CalcTradeVolume(ByVal goodId As Integer, ByVal placeId As Integer, Optional ByVal isSelling As Boolean = False) As Integer
        Dim volume As Integer
        volume = 0
        Dim origin As PairRecord
        origin = Screens.ShipItems.GetPort(placeId)
        Dim listing As FullSettings
        For Each listing In listings
            With listing
                If .Counter0 = goodId Then
                    Dim source As PairRecord
                    source = Screens.ShipItems.GetPort(.Counter1)
                    If placeId <> .Counter1 Then
                        Dim dx As Long
                        dx = Math.Abs(origin.Width - source.Width)
                        Dim dy As Long
                        dy = Math.Abs(origin.Height - source.Height)
                        Dim distance As Long
                        ' The Long assignment rounds the square root, and distanceSquared is taken
                        ' from that rounded value.
                        distance = Math.Sqrt(dx ^ 2 + dy ^ 2)
                        Dim distanceSquared As Long
                        distanceSquared = distance ^ 2
                        Dim distanceFactor As Double
                        Dim rate As Double
                        distanceFactor = (distanceSquared / 100000)
                        ' Example: ports 700 apart give distanceSquared 490000, distanceFactor
                        ' 4.9, and rate = 2 * 1.049 = 2.098. Buying at stage 1 doubles that to
                        ' 4.196, and Height 30 gives Fix(125.88) = 125.
                        rate = (distance / 350) * (1 + (distanceFactor / 100))
                        Dim goodInfo As SegmentRecord
                        goodInfo = Screens.ShipItems.GetGood(.Counter0)
                        If isSelling = False Then
                            ' Buying factors run 3, 2, 1.5, 1.2 and then 0.9 for stage 4 and
                            ' above; the selling factors below run 1.5, 2, 4, 6 and then 10.
                            Select Case Screens.Game.Stage
                                Case 0
                                    rate = rate * 3
                                Case 1
                                    rate = rate * 2
                                Case 2
                                    rate = rate * 1.5
                                Case 3
                                    rate = rate * 1.2
                                Case Else
                                    rate = rate * 0.9
                            End Select
                        Else
                            Select Case Screens.Game.Stage
                                Case 0
                                    rate = rate * 1.5
                                Case 1
                                    rate = rate * 2
                                Case 2
                                    rate = rate * 4
                                Case 3
                                    rate = rate * 6
                                Case Else
                                    rate = rate * 10
                            End Select
                        End If
                        ' Trend and Sale are not combined: a trend triples the rate, and a sale
                        ' halves it only when no trend is running.
                        If HasPromotion(PromotionKind.Trend, .Counter0) = True Then
                            rate = rate * 3
                        ElseIf HasPromotion(PromotionKind.Sale, .Counter0) = True Then
                            rate = rate / 2
                        End If
                        volume = Fix(goodInfo.Height * rate)
                        Dim capacity As Integer
                        capacity = GetCargoCapacity(goodInfo.Depth)
                        ' Same clamp as CalcVoyageEfficiency, applied in place. Example: capacity
                        ' 8 and Counter2 4 give 60 percent, turning 125 into 75. A missing voyage
                        ' entry leaves the volume unchanged.
                        Try
                            Dim voyage As MixedSettings
                            voyage = voyages("ID" & placeId & ":" & .Counter0)
                            With voyage
                                If .Counter2 > 0 Then
                                    Dim efficiency As Double
                                    efficiency = (capacity - .Counter2) * (80 / capacity) + 20
                                    If efficiency < 20 Then
                                        efficiency = 20
                                    ElseIf efficiency > 100 Then
                                        efficiency = 100
                                    End If
                                    volume = Fix(volume * (efficiency / 100))
                                End If
                            End With
                        Catch ex As Exception
                        End Try
                    Else
                        ' At the producing village, distance, stage and saturation are ignored.
                        ' Example: Height 30 gives 15, or Fix(7.5) = 7 during a sale.
                        Dim localInfo As SegmentRecord
                        localInfo = Screens.ShipItems.GetGood(.Counter0)
                        If HasPromotion(PromotionKind.Sale, localInfo.Ordinal) = True Then
                            volume = Fix(localInfo.Height / 4)
                        Else
                            volume = Fix(localInfo.Height / 2)
                        End If
                    End If
                    ' Listings are keyed by good id, one per good, so the first match ends the
                    ' search.
                    Exit For
                End If
            End With
        Next
        Return volume
    End Function

    ''' <summary>
    ''' Alias of CalcTradeVolume.
    ''' </summary>
    Public Function GetGoodsPrice(ByVal goodId As Integer, ByVal placeId As Integer, Optional ByVal isSelling As Boolean = False) As Integer
        Return CalcTradeVolume(goodId, placeId, isSelling)
    End Function

    ''' <summary>
    ''' Alias of CalcTradeVolume.
    ''' </summary>
    Public Function GetBaseScore(ByVal goodId As Integer, ByVal placeId As Integer, Optional ByVal isSelling As Boolean = False) As Integer
        Return CalcTradeVolume(goodId, placeId, isSelling)
    End Function

    ''' <summary>
    ''' Goes through Add rather than SetValue, which ClearAll and LoadState use to write the cell
    ''' outright.
    ''' </summary>
    Public Sub SetDayCounter(ByVal value As Integer)
        dayCounter.Add(value)
    End Sub

    Public Function GetDayCounter() As Integer
        Dim day As Integer
        day = dayCounter.GetValue()
        Return day
    End Function

    ''' <summary>
    ''' Alias of GetDayCounter.
    ''' </summary>
    Public Function GetSalesTotal() As Integer
        Return GetDayCounter()
    End Function

    ''' <summary>
    ''' Counts listings whose Flag5 was set by MarkListingSupplied.
    ''' </summary>
    Public Function CountSuppliedListings() As Integer
        Dim count As Integer
        count = 0
        Dim listing As FullSettings
        For Each listing In listings
            With listing
                If .Flag5 = True Then
                    count = count + 1
                End If
            End With
        Next
        Return count
    End Function

    ''' <summary>
    ''' Alias of CountSuppliedListings.
    ''' </summary>
    Public Function CountGoodsTraded() As Integer
        Return CountSuppliedListings()
    End Function

    ''' <summary>
    ''' Alias of CountSuppliedListings.
    ''' </summary>
    Public Function CountGoodsHandled() As Integer
        Return CountSuppliedListings()
    End Function

    ''' <summary>
    ''' Sets Flag5 on the good's listing; an unknown good id is ignored by the empty Catch.
    ''' </summary>
    Public Sub MarkListingSupplied(ByVal goodId As Integer)
        Try
            Dim listing As FullSettings
            listing = listings("ID" & goodId)
            listing.Flag5 = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Counts listings whose Flag4 is set: the first 20 goods from GenerateWorld, plus any turned
    ''' on by ActivateListing or ActivateNextListing.
    ''' </summary>
    Public Function CountActiveListings() As Integer
        Dim count As Integer
        count = 0
        Dim listing As FullSettings
        For Each listing In listings
            With listing
                If .Flag4 = True Then
                    count = count + 1
                End If
            End With
        Next
        Return count
    End Function

    ''' <summary>
    ''' Turns a listing on directly, without the level check that ActivateNextListing applies; an
    ''' unknown good is ignored.
    ''' </summary>
    Public Sub ActivateListing(ByVal goodId As Integer)
        Try
            Dim listing As FullSettings
            listing = listings("ID" & goodId)
            listing.Flag4 = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Hands out the field itself rather than a copy, so callers that add, remove or change entries
    ''' alter this manager's listings.
    ''' </summary>
    Public Function GetListings() As Collection
        Dim result As Collection
        result = listings
        Return result
    End Function

    ''' <summary>
    ''' Alias of GetListings.
    ''' </summary>
    Public Function GetCommands() As Collection
        Return GetListings()
    End Function

    ''' <summary>
    ''' Recomputes Counter3 of every listing for the current calendar region slot. Active listings
    ''' take Width, raise it 40 percent per village level, then scale it by the village's allocation
    ''' percent for that slot; the result is floored at a minimum and held within 1..999. Inactive
    ''' listings get 0. The village lookup has no Try, so a listing whose village id is missing
    ''' raises out of the loop.
    ''' </summary>
    Public Sub UpdateListingPrices()
        Dim regionIndex As Integer
        regionIndex = Screens.Calendar.GetCurrentRegionIndex()
        Dim listing As FullSettings
        For Each listing In listings
            With listing
                If .Flag4 = True Then
                    Dim goodInfo As SegmentRecord
                    goodInfo = Screens.ShipItems.GetGood(.Counter0)
                    Dim village As EightSettingStore
                    village = villages("ID" & .Counter1)
                    Dim price As Integer
                    ' Example: Width 40 at village level 2 gives Fix(40 * 1.8) = 72. With an
                    ' allocation of 20 percent, Fix(72 * 20 / 100) = 14.
                    price = Fix(goodInfo.Width * (1 + (village.Counter04 * 4) / 10))
                    price = Fix(price * GetAllocationTarget(.Counter1, regionIndex) / 100)
                    Dim minimum As Integer
                    ' The minimum is Width \ 4 plus (level * Width) \ 14, since * binds before \.
                    ' For the example that is 10 + 80 \ 14 = 15, which lifts the price from 14 to
                    ' 15.
                    minimum = goodInfo.Width \ 4
                    minimum = minimum + Fix(village.Counter04 * goodInfo.Width \ 14)
                    If price < minimum Then
                        price = minimum
                    End If
                    ' A price of 0 after the floor is raised to 1, and anything above 999 is
                    ' capped.
                    If price = 0 Then
                        price = 1
                    ElseIf price > 999 Then
                        price = 999
                    End If
                    .Counter3 = price
                Else
                    ' Inactive listings read as price 0 through GetListingPrice.
                    .Counter3 = 0
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Starts from the good's Height and halves it once for every promotion on the good whose kind
    ''' is 1 (PromotionKind.Sale). The Double quotient is rounded to even on assignment, so 25
    ''' becomes 12 (12.5) and 27 becomes 14 (13.5).
    ''' </summary>
    Public Function GetAdjustedGoodPrice(ByVal goodId As Integer) As Integer
        Dim price As Integer
        price = 0
        Dim goodInfo As SegmentRecord
        goodInfo = Screens.ShipItems.GetGood(goodId)
        price = goodInfo.Height
        Dim promotion As QuadSettings
        For Each promotion In promotions
            With promotion
                If .Counter1 = goodId Then
                    If .Counter2 = 1 Then
                        price = price / 2
                    End If
                End If
            End With
        Next
        Return price
    End Function

    ''' <summary>
    ''' Alias of GetAdjustedGoodPrice.
    ''' </summary>
    Public Function GetGoodsBasePrice(ByVal goodId As Integer) As Integer
        Return GetAdjustedGoodPrice(goodId)
    End Function

    ''' <summary>
    ''' One row per saturated entry, meaning Counter2 is above 0. Each row holds the place, good
    ''' name, category name, the volume cut as 100 minus the efficiency rate, the remaining
    ''' countdown and the good id. Example: capacity 8 with Counter2 8 gives rate 20 and a cut of
    ''' 80.
    ''' </summary>
    Public Function GetVoyageReport() As ArrayList
        Dim rows As ArrayList
        rows = New ArrayList
        Dim voyage As MixedSettings
        Dim row As CaptainRecord
        Dim rate As Double
        Dim capacity As Integer
        Dim goodInfo As SegmentRecord
        For Each voyage In voyages
            With voyage
                If .Counter2 > 0 Then
                    row = New CaptainRecord(5)
                    goodInfo = Screens.ShipItems.GetGood(.Counter1)
                    row.SetText(0, GetPlaceName(.Counter0))
                    row.SetText(1, GetGoodName(.Counter1))
                    row.SetText(2, GetGoodCategoryName(goodInfo.Depth))
                    capacity = GetCargoCapacity(goodInfo.Depth)
                    rate = (capacity - .Counter2) * (80 / capacity) + 20
                    row.SetText(3, CStr(Fix(100 - rate)))
                    row.SetText(4, CStr(.Counter2))
                    row.SetText(5, CStr(.Counter1))
                    rows.Add(row)
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Adds to the period total RawValue3, which CollectVoyageReturns compares with the good's
    ''' Width and then clears; an unknown place-and-good pair is ignored.
    ''' </summary>
    Public Sub AddVoyageProgress(ByVal placeId As Integer, ByVal goodId As Integer, ByVal amount As Integer)
        Try
            Dim voyage As MixedSettings
            voyage = voyages("ID" & placeId & ":" & goodId)
            With voyage
                .RawValue3 = .RawValue3 + amount
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Alias of AddVoyageProgress.
    ''' </summary>
    Public Sub AddStock(ByVal placeId As Integer, ByVal goodId As Integer, ByVal amount As Integer)
        AddVoyageProgress(placeId, goodId, amount)
    End Sub

    ''' <summary>
    ''' Alias of AddVoyageProgress.
    ''' </summary>
    Public Sub RegisterFind(ByVal placeId As Integer, ByVal goodId As Integer, ByVal amount As Integer)
        AddVoyageProgress(placeId, goodId, amount)
    End Sub

    ''' <summary>
    ''' Lowest unlock level Counter2 among the village's listings that are not yet active, or 0 when
    ''' there are none. Example: inactive listings at levels 14 and 5 give 5. Because 0 is also the
    ''' starting value, a Counter2 of 0 does not hold as the minimum once another inactive listing
    ''' follows.
    ''' </summary>
    Public Function GetMinListingQuantity(ByVal villageId As Integer) As Integer
        Dim quantity As Integer
        quantity = 0
        Dim listing As FullSettings
        For Each listing In listings
            With listing
                If .Counter1 = villageId Then
                    If .Flag4 = False Then
                        If quantity = 0 Or quantity > .Counter2 Then
                            quantity = .Counter2
                        End If
                    End If
                End If
            End With
        Next
        Return quantity
    End Function

    ''' <summary>
    ''' Alias of GetMinListingQuantity.
    ''' </summary>
    Public Function GetNextSpecialtyLevel(ByVal villageId As Integer) As Integer
        Return GetMinListingQuantity(villageId)
    End Function

    ''' <summary>
    ''' Returns the producing village Counter1 of the good's listing, or 0 for an unknown good.
    ''' </summary>
    Public Function GetListingVillageId(ByVal goodId As Integer) As Integer
        Dim villageId As Integer
        Try
            Dim listing As FullSettings
            listing = listings("ID" & goodId)
            villageId = listing.Counter1
        Catch ex As Exception
            villageId = 0
        End Try
        Return villageId
    End Function

    ''' <summary>
    ''' Alias of GetListingVillageId.
    ''' </summary>
    Public Function GetProductionRegion(ByVal goodId As Integer) As Integer
        Return GetListingVillageId(goodId)
    End Function

    ''' <summary>
    ''' Alias of GetListingVillageId.
    ''' </summary>
    Public Function GetGoodsOrigin(ByVal goodId As Integer) As Integer
        Return GetListingVillageId(goodId)
    End Function

    ''' <summary>
    ''' Alias of GetListingVillageId.
    ''' </summary>
    Public Function GetOriginIsland(ByVal goodId As Integer) As Integer
        Return GetListingVillageId(goodId)
    End Function

    ''' <summary>
    ''' Alias of GetListingVillageId.
    ''' </summary>
    Public Function GetRequiredSkill(ByVal goodId As Integer) As Integer
        Return GetListingVillageId(goodId)
    End Function

    ''' <summary>
    ''' Returns the price last written to Counter3 by UpdateListingPrices (0 for inactive listings),
    ''' minus anything SetListingStock has subtracted since; an unknown good gives 0.
    ''' </summary>
    Public Function GetListingPrice(ByVal goodId As Integer) As Integer
        Dim price As Integer
        Try
            Dim listing As FullSettings
            listing = listings("ID" & goodId)
            price = listing.Counter3
        Catch ex As Exception
            price = 0
        End Try
        Return price
    End Function

    ''' <summary>
    ''' Subtracts amount from Counter3, the field UpdateListingPrices writes as the price, so the
    ''' reduction lasts only until the next price update. An unknown good is ignored.
    ''' </summary>
    Public Sub SetListingStock(ByVal goodId As Integer, ByVal amount As Integer)
        Try
            Dim listing As FullSettings
            listing = listings("ID" & goodId)
            listing.SubtractFromCounter3(amount)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Chooses a good for a guild request of the given kind. Candidates are active listings outside
    ''' the village whose id equals Screens.Game.ShipCount, and not named in excluded (matched on
    ''' column 0 of each row). They also need no cooldown in Counter9 unless kind is Sale, and no
    ''' running promotion of the same kind for Sale and Trend requests. One is picked through the
    ''' first value of a zero-based shuffled sequence; 0 means there was no candidate.
    ''' </summary>
    Public Function PickSpecialty(ByVal kind As GuildManager.RequestKind, ByVal excluded As Collection, ByVal seed As Integer) As Integer
        Dim targetId As Integer
        targetId = 0
        Dim candidates As Collection
        candidates = New Collection
        Dim listing As FullSettings
        Dim skip As Boolean
        Dim excludedRow As CaptainRecord
        Dim salePromotion As QuadSettings
        Dim saleKind As PromotionKind
        Dim trendPromotion As QuadSettings
        Dim trendKind As PromotionKind
        Dim row As CaptainRecord
        For Each listing In listings
            With listing
                If .Flag4 = True Then
                    ' Screens.Game.ShipCount is used as a village id here, in
                    ' TryAdvanceVillageProgress, and in the fee and income distance calculations.
                    If .Counter1 <> Screens.Game.ShipCount Then
                        ' Sale requests ignore the trend cooldown; other kinds need Counter9 to be
                        ' 0.
                        If kind = GuildManager.RequestKind.Sale Or .Counter9 = 0 Then
                            skip = False
                            For Each excludedRow In excluded
                                If .Counter0 = CInt(excludedRow.GetText(0)) Then
                                    skip = True
                                    Exit For
                                End If
                            Next
                            If skip = False Then
                                ' Only Sale and Trend requests check running promotions; other
                                ' kinds skip this filter.
                                If kind = GuildManager.RequestKind.Sale Then
                                    For Each salePromotion In promotions
                                        saleKind = salePromotion.Counter2
                                        If salePromotion.Counter1 = .Counter0 Then
                                            If saleKind = PromotionKind.Sale Then
                                                skip = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                ElseIf kind = GuildManager.RequestKind.Trend Then
                                    For Each trendPromotion In promotions
                                        trendKind = trendPromotion.Counter2
                                        If trendPromotion.Counter1 = .Counter0 Then
                                            If trendKind = PromotionKind.Trend Then
                                                skip = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            If skip = False Then
                                row = New CaptainRecord(1)
                                row.SetText(0, CStr(.Counter0))
                                candidates.Add(row)
                            End If
                        End If
                    End If
                End If
            End With
        Next
        If candidates.Count > 0 Then
            Dim picks() As Integer
            ' Zero-based here, unlike the one-based pick in PickRecruitCandidate.
            picks = Helpers.CreateShuffledSequence(1, 0, candidates.Count - 1, seed)
            Dim position As Integer
            position = 0
            For Each row In candidates
                If position = picks(0) Then
                    targetId = CInt(row.GetText(0))
                    Exit For
                End If
                position = position + 1
            Next
        End If
        Return targetId
    End Function

    ''' <summary>
    ''' Builds the village's shop list from every listing of the village whose unlock level Counter2
    ''' is at or below the village level Counter04, whether or not Flag4 is set. Each TimedState
    ''' carries the good id, label, current listing price, base Height (halved with integer division
    ''' during a sale) and its zero-based position, and is keyed "ID" plus that position. The
    ''' village lookup has no Try, so an unknown village raises.
    ''' </summary>
    Public Function GetVillageOffers(ByVal villageId As Integer) As Collection
        Dim village As EightSettingStore
        Dim offers As Collection
        offers = New Collection
        Dim result As Collection
        Dim index As Integer
        index = 0
        village = villages("ID" & villageId)
        Dim listing As FullSettings
        For Each listing In listings
            With listing
                If .Counter1 = villageId Then
                    If .Counter2 <= village.Counter04 Then
                        Dim offer As TimedState
                        offer = New TimedState("王国見聞録2")
                        Dim goodInfo As SegmentRecord
                        goodInfo = Screens.ShipItems.GetGood(.Counter0)
                        offer.Primary = .Counter0
                        offer.Tag = goodInfo.Label
                        offer.Secondary = .Counter3
                        offer.Min = goodInfo.Height
                        If HasPromotion(PromotionKind.Sale, .Counter0) = True Then
                            ' Integer division, so an odd Height such as 25 becomes 12.
                            offer.Min = offer.Min \ 2
                        End If
                        offer.Max = index
                        offers.Add(offer, "ID" & index)
                        index = index + 1
                    End If
                End If
            End With
        Next
        result = offers
        Return result
    End Function

    ''' <summary>
    ''' Returns the Label of the good's static record.
    ''' </summary>
    Public Function GetGoodName(ByVal goodId As Integer) As String
        Dim name As String
        name = ""
        Dim goodInfo As SegmentRecord
        goodInfo = Screens.ShipItems.GetGood(goodId)
        name = goodInfo.Label
        Return name
    End Function

    ''' <summary>
    ''' Alias of GetGoodName.
    ''' </summary>
    Public Function GetGoodsName(ByVal goodId As Integer) As String
        Return GetGoodName(goodId)
    End Function

    ''' <summary>
    ''' Alias of GetGoodName.
    ''' </summary>
    Public Function GoodsName(ByVal goodId As Integer) As String
        Return GetGoodName(goodId)
    End Function

    ''' <summary>
    ''' Alias of GetGoodName.
    ''' </summary>
    Public Function GetSpecialtyName(ByVal goodId As Integer) As String
        Return GetGoodName(goodId)
    End Function

    ''' <summary>
    ''' Rows for the sale or trend screen, selected by kindName. "安売り" lists active goods outside
    ''' the current village with no running sale; "流行" lists those with no running trend and no
    ''' cooldown; any other name yields no rows. Each row holds a placeholder 0, the label, the fee
    ''' (coloured red when Screens.Game.Gold is below it), the expected income, ○/× for a pending
    ''' calendar request, ○/× for the expedition check, and the good id.
    ''' </summary>
    Public Function GetPromotionRows(ByVal kindName As String) As ArrayList
        Dim rows As ArrayList
        rows = New ArrayList
        Dim listing As FullSettings
        For Each listing In listings
            With listing
                If .Flag4 = True Then
                    If .Counter1 <> Screens.Game.ShipCount Then
                        Dim eligible As Boolean
                        eligible = False
                        If kindName = "安売り" Then
                            If HasPromotion(PromotionKind.Sale, .Counter0) = False Then
                                eligible = True
                            End If
                        ElseIf kindName = "流行" Then
                            If HasPromotion(PromotionKind.Trend, .Counter0) = False Then
                                If .Counter9 = 0 Then
                                    eligible = True
                                End If
                            End If
                        End If
                        If eligible = True Then
                            Dim goodInfo As SegmentRecord
                            goodInfo = Screens.ShipItems.GetGood(.Counter0)
                            Dim row As CaptainRecord
                            row = New CaptainRecord(6)
                            row.SetText(0, CStr(0))
                            row.SetText(1, goodInfo.Label)
                            Dim fee As Integer
                            fee = 0
                            If kindName = "安売り" Then
                                fee = CalcSaleFee(.Counter0)
                                row.SetText(2, CStr(fee))
                                ' The fee column is only coloured, not hidden, so unaffordable
                                ' goods still appear.
                                If Screens.Game.Gold < fee Then
                                    row.SetColor(2, "ff0000")
                                End If
                                row.SetText(3, CStr(CalcSaleIncome(.Counter0)))
                                If Screens.Calendar.HasRequest(GuildManager.RequestKind.Sale, .Counter0, 0) = True Then
                                    row.SetText(4, "○")
                                Else
                                    row.SetText(4, "×")
                                End If
                            ElseIf kindName = "流行" Then
                                fee = CalcTrendFee(.Counter0)
                                row.SetText(2, CStr(fee))
                                If Screens.Game.Gold < fee Then
                                    row.SetColor(2, "ff0000")
                                End If
                                row.SetText(3, CStr(CalcTrendIncome(.Counter0)))
                                If Screens.Calendar.HasRequest(GuildManager.RequestKind.Trend, .Counter0, 0) = True Then
                                    row.SetText(4, "○")
                                Else
                                    row.SetText(4, "×")
                                End If
                            End If
                            If Screens.TradeGoods.IsExpeditionSatisfied(.Counter0, 1) = True Then
                                row.SetText(5, "○")
                            Else
                                row.SetText(5, "×")
                            End If
                            row.SetText(6, CStr(.Counter0))
                            rows.Add(row)
                        End If
                    End If
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Income estimate for a sale: (9 - Width / 4) * (1 + Height / 10) * (1 + level / 50) *
    ''' (distance / 400), with the distance taken from the current village to the producing one.
    ''' Example: Width 8, Height 20, level 5 and distance 800 give 7 * 3 * 1.1 * 2 = 46.2, rounded
    ''' to 46. The result is 0 at distance 0, negative once Width exceeds 36, and 0 for an unknown
    ''' good or village.
    ''' </summary>
    Public Function CalcSaleIncome(ByVal goodId As Integer) As Integer
        Dim income As Integer
        income = 0
        Try
            Dim listing As FullSettings
            listing = listings("ID" & goodId)
            Dim village As EightSettingStore
            village = villages("ID" & listing.Counter1)
            Dim goodInfo As SegmentRecord
            goodInfo = Screens.ShipItems.GetGood(goodId)
            Dim villageFactor As Double
            villageFactor = 1 + (village.Counter04 / 50)
            Dim priceFactor As Double
            priceFactor = 1 + (goodInfo.Height / 10)
            Dim distance As Integer
            distance = CalcPlaceDistance(Screens.Game.ShipCount, listing.Counter1)
            Dim distanceFactor As Double
            distanceFactor = distance / 400
            Dim baseValue As Double
            baseValue = 9 - goodInfo.Width / 4
            income = baseValue * priceFactor * villageFactor * distanceFactor
        Catch ex As Exception
        End Try
        Return income
    End Function

    ''' <summary>
    ''' Fee for starting a sale: (12 - distance / 500) * 100, scaled by 1 + Height / 8 and 1 + level
    ''' / 30 and rounded to Integer. Example product: distance 1000, Height 16 and level 3 give 1000
    ''' * 3 * 1.1 = 3300 before the last two steps. When the lookups succeed the result is at least
    ''' 1000; an unknown good or village returns 0.
    ''' </summary>
    Public Function CalcSaleFee(ByVal goodId As Integer) As Integer
        Dim fee As Integer
        fee = 0
        Try
            Dim listing As FullSettings
            listing = listings("ID" & goodId)
            Dim village As EightSettingStore
            village = villages("ID" & listing.Counter1)
            Dim goodInfo As SegmentRecord
            goodInfo = Screens.ShipItems.GetGood(goodId)
            Dim villageFactor As Double
            villageFactor = 1 + (village.Counter04 / 30)
            Dim priceFactor As Double
            priceFactor = 1 + (goodInfo.Height / 8)
            Dim distance As Integer
            distance = CalcPlaceDistance(Screens.Game.ShipCount, listing.Counter1)
            Dim baseFee As Double
            baseFee = (12 - (distance / 500)) * 100
            fee = baseFee * priceFactor * villageFactor
            fee = fee \ 1000 * 1000
            If fee < 1000 Then
                fee = 1000
            End If
        Catch ex As Exception
        End Try
        Return fee
    End Function

    ''' <summary>
    ''' Fee for starting a trend: (21 - distance / 500) * 300, scaled by 1 + Height / 4 and 1 +
    ''' level / 30 and rounded to Integer. Example product: distance 1000, Height 8 and level 3 give
    ''' 5700 * 3 * 1.1 = 18810 before the last step. There is no lower bound here, unlike
    ''' CalcSaleFee, and an unknown good or village gives 0.
    ''' </summary>
    Public Function CalcTrendFee(ByVal goodId As Integer) As Integer
        Dim fee As Integer
        fee = 0
        Try
            Dim listing As FullSettings
            listing = listings("ID" & goodId)
            Dim village As EightSettingStore
            village = villages("ID" & listing.Counter1)
            Dim goodInfo As SegmentRecord
            goodInfo = Screens.ShipItems.GetGood(goodId)
            Dim villageFactor As Double
            villageFactor = 1 + (village.Counter04 / 30)
            Dim priceFactor As Double
            priceFactor = 1 + (goodInfo.Height / 4)
            Dim distance As Integer
            distance = CalcPlaceDistance(Screens.Game.ShipCount, listing.Counter1)
            Dim baseFee As Double
            baseFee = (21 - (distance / 500)) * 300
            fee = baseFee * priceFactor * villageFactor
            fee = fee \ 1000 * 1000
        Catch ex As Exception
        End Try
        Return fee
    End Function

    ''' <summary>
    ''' Income estimate for a trend: (12 - Width / 4) * (1 + Height / 8) * (1 + level / 30) *
    ''' (distance / 300). Example: Width 8, Height 16, level 3 and distance 600 give 10 * 3 * 1.1 *
    ''' 2 = 66. Distance 0 gives 0, and a failed lookup gives 0.
    ''' </summary>
    Public Function CalcTrendIncome(ByVal goodId As Integer) As Integer
        Dim income As Integer
        income = 0
        Try
            Dim listing As FullSettings
            listing = listings("ID" & goodId)
            Dim village As EightSettingStore
            village = villages("ID" & listing.Counter1)
            Dim goodInfo As SegmentRecord
            goodInfo = Screens.ShipItems.GetGood(goodId)
            Dim villageFactor As Double
            villageFactor = 1 + (village.Counter04 / 30)
            Dim priceFactor As Double
            priceFactor = 1 + (goodInfo.Height / 8)
            Dim distance As Integer
            distance = CalcPlaceDistance(Screens.Game.ShipCount, listing.Counter1)
            Dim distanceFactor As Double
            distanceFactor = distance / 300
            Dim baseValue As Double
            baseValue = 12 - goodInfo.Width / 4
            income = baseValue * priceFactor * villageFactor * distanceFactor
        Catch ex As Exception
        End Try
        Return income
    End Function

    ''' <summary>
    ''' True when any running promotion has this kind and this good. Each kind is checked
    ''' separately, so a good can hold a sale and a trend at the same time.
    ''' </summary>
    Public Function HasPromotion(ByVal kind As PromotionKind, ByVal goodId As Integer) As Boolean
        Dim found As Boolean
        found = False
        Dim promotion As QuadSettings
        For Each promotion In promotions
            With promotion
                If .Counter2 = kind Then
                    If .Counter1 = goodId Then
                        found = True
                        Exit For
                    End If
                End If
            End With
        Next
        Return found
    End Function

    ''' <summary>
    ''' Smallest id from 1 to 1000 not used by a running promotion, found by rescanning the
    ''' collection for each candidate; 0 when all 1000 are taken. Ids freed by ProcessPromotionEnds
    ''' are reused.
    ''' </summary>
    Private Function FindFreePromotionId() As Integer
        Dim freeId As Integer
        freeId = 0
        Dim used As Boolean
        Dim candidate As Integer
        candidate = 1
        Do
            used = False
            Dim promotion As QuadSettings
            For Each promotion In promotions
                With promotion
                    If .Counter0 = candidate Then
                        used = True
                        Exit For
                    End If
                End With
            Next
            If used = False Then
                freeId = candidate
                Exit Do
            End If
            candidate = candidate + 1
        Loop Until candidate > 1000
        Return freeId
    End Function

    ''' <summary>
    ''' Registers a promotion with a fresh id and an unseeded duration of NextRandom(6, 12) turns in
    ''' Counter3, which ProcessPromotionEnds counts down. It does not check for an existing
    ''' promotion of the same kind; StartRandomPromotion filters with HasPromotion before calling
    ''' it.
    ''' </summary>
    Public Sub StartPromotion(ByVal kind As PromotionKind, ByVal goodId As Integer)
        Dim promotion As QuadSettings
        promotion = New QuadSettings("王国見聞録2")
        With promotion
            .Counter0 = FindFreePromotionId()
            .Counter1 = goodId
            .Counter2 = kind
            .Counter3 = Helpers.NextRandom(6, 12)
        End With
        promotions.Add(promotion, "ID" & promotion.Counter0)
    End Sub

    ''' <summary>
    ''' Seeded chance to start one promotion. rolls(0) divisible by 10 opens the chance, rolls(1)
    ''' even chooses a trend and odd a sale, and rolls(2) seeds the pick among active goods that
    ''' lack that promotion and a pending calendar request of that kind; trends also need Counter9 =
    ''' 0. goodId and kind are written only when a promotion starts, and the returned message is
    ''' always empty.
    ''' </summary>
    Public Function StartRandomPromotion(ByVal seed As Integer, ByRef goodId As Integer, ByRef kind As PromotionKind) As String
        Dim message As String
        message = ""
        Dim rolls() As Integer
        rolls = Helpers.CreateShuffledSequence(5, 1, 100, seed)
        ' With values from 1 to 100, ten of them (10, 20, ... 100) pass this gate.
        If rolls(0) Mod 10 = 0 Then
            Dim candidates As Collection
            candidates = New Collection
            Dim chosenKind As PromotionKind
            If rolls(1) Mod 2 = 0 Then
                chosenKind = PromotionKind.Trend
                Dim trendListing As FullSettings
                For Each trendListing In listings
                    With trendListing
                        If .Flag4 = True Then
                            If HasPromotion(PromotionKind.Trend, .Counter0) = False Then
                                If Screens.Calendar.HasRequest(GuildManager.RequestKind.Trend, .Counter0, 0) = False Then
                                    If .Counter9 = 0 Then
                                        Dim trendRow As CaptainRecord
                                        trendRow = New CaptainRecord(1)
                                        trendRow.SetText(0, CStr(.Counter0))
                                        candidates.Add(trendRow)
                                    End If
                                End If
                            End If
                        End If
                    End With
                Next
            Else
                chosenKind = PromotionKind.Sale
                Dim saleListing As FullSettings
                For Each saleListing In listings
                    With saleListing
                        If .Flag4 = True Then
                            If HasPromotion(PromotionKind.Sale, .Counter0) = False Then
                                If Screens.Calendar.HasRequest(GuildManager.RequestKind.Sale, .Counter0, 0) = False Then
                                    Dim saleRow As CaptainRecord
                                    saleRow = New CaptainRecord(1)
                                    saleRow.SetText(0, CStr(.Counter0))
                                    candidates.Add(saleRow)
                                End If
                            End If
                        End If
                    End With
                Next
            End If
            If candidates.Count > 0 Then
                Dim position As Integer
                Dim pick As Integer
                position = 0
                ' Zero-based pick, matched against position starting at 0.
                pick = Helpers.NextSeededRandom(0, candidates.Count - 1, rolls(2))
                Dim candidate As CaptainRecord
                For Each candidate In candidates
                    With candidate
                        If position = pick Then
                            StartPromotion(chosenKind, CInt(candidate.GetText(0)))
                            goodId = CInt(candidate.GetText(0))
                            kind = chosenKind
                            Exit For
                        End If
                        position = position + 1
                    End With
                Next
            End If
        End If
        Return message
    End Function

    ''' <summary>
    ''' Names the categories 1 to 5 as animals and plants, processed food, minerals, jewellery and
    ''' metalwork; any other value gives an empty string.
    ''' </summary>
    Public Function GetGoodCategoryName(ByVal category As Integer) As String
        Dim name As String
        name = ""
        Select Case category
            Case 1
                name = "動植物"
            Case 2
                name = "食品加工"
            Case 3
                name = "鉱物"
            Case 4
                name = "宝飾品"
            Case 5
                name = "金属加工"
        End Select
        Return name
    End Function

    ''' <summary>
    ''' Returns the Ordinal of the first good record whose Label equals goodName, or 0 when none
    ''' does.
    ''' </summary>
    Public Function FindGoodIdByName(ByVal goodName As String) As Integer
        Dim goodId As Integer
        goodId = 0
        Dim goods As Collection
        goods = Screens.ShipItems.GetGoodRecords()
        Dim goodInfo As SegmentRecord
        For Each goodInfo In goods
            With goodInfo
                If .Label = goodName Then
                    goodId = .Ordinal
                    Exit For
                End If
            End With
        Next
        Return goodId
    End Function

    ''' <summary>
    ''' One row per active listing with thirteen text columns: label, place, ○/× supplied, Height,
    ''' Width, ○/× sale, trend state, category name, Counter6, Counter7, Counter8, the Counter8 to
    ''' Counter7 ratio, and the good id.
    ''' </summary>
    Public Function GetActiveListingRows() As ArrayList
        Dim rows As ArrayList
        rows = New ArrayList
        Dim listing As FullSettings
        Dim row As CaptainRecord
        Dim goodInfo As SegmentRecord
        For Each listing In listings
            With listing
                If .Flag4 = True Then
                    row = New CaptainRecord(12)
                    goodInfo = Screens.ShipItems.GetGood(.Counter0)
                    row.SetText(0, goodInfo.Label)
                    row.SetText(1, GetPlaceName(.Counter1))
                    If .Flag5 = True Then
                        row.SetText(2, "○")
                    Else
                        row.SetText(2, "×")
                    End If
                    row.SetText(3, CStr(goodInfo.Height))
                    row.SetText(4, CStr(goodInfo.Width))
                    If HasPromotion(PromotionKind.Sale, .Counter0) = True Then
                        row.SetText(5, "○")
                    Else
                        row.SetText(5, "×")
                    End If
                    ' Trend column: ○ while a trend runs, else the remaining cooldown turns when
                    ' Counter9 is above 0, else ×.
                    If HasPromotion(PromotionKind.Trend, .Counter0) = True Then
                        row.SetText(6, "○")
                    ElseIf .Counter9 > 0 Then
                        row.SetText(6, CStr(.Counter9))
                    Else
                        row.SetText(6, "×")
                    End If
                    row.SetText(7, GetGoodCategoryName(goodInfo.Depth))
                    row.SetText(8, CStr(.Counter6))
                    row.SetText(9, CStr(.Counter7))
                    row.SetText(10, CStr(.Counter8))
                    ' The ratio uses banker's rounding, so 25 / 10 = 2.5 shows 2 and 35 / 10 = 3.5
                    ' shows 4. A Counter7 of 0 shows 0 instead of dividing.
                    If .Counter7 > 0 Then
                        row.SetText(11, CStr(Math.Round(.Counter8 / .Counter7, 0, MidpointRounding.ToEven)))
                    Else
                        row.SetText(11, "0")
                    End If
                    row.SetText(12, CStr(.Counter0))
                    rows.Add(row)
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Per-turn, unseeded update of each village. A Counter02 above 1 has a Counter02 * 4 percent
    ''' chance to fall by 1, for example 12 percent at 3. Then Counter05, when below 90 and below
    ''' Counter02 * 4 + 25, rises by a random 5 + Counter02 to 15 + Counter02 and is capped at 100.
    ''' Example: Counter02 of 2 and Counter05 of 30 (threshold 33) add 7 to 17. The second step uses
    ''' Counter02 after any drop.
    ''' </summary>
    Public Sub UpdateVillageGrowth()
        Dim village As EightSettingStore
        For Each village In villages
            With village
                If .Counter02 > 1 Then
                    Dim dropChance As Integer
                    dropChance = .Counter02 * 4
                    If Helpers.NextRandom(1, 100) <= dropChance Then
                        .Counter02 = .Counter02 - 1
                    End If
                End If
                If .Counter05 < 90 Then
                    If .Counter05 < .Counter02 * 4 + 25 Then
                        .RaiseCounter05(Helpers.NextRandom(5 + .Counter02, 15 + .Counter02))
                        ' A value just under 90 plus the largest raise can pass 100, so it is
                        ' capped here.
                        If .Counter05 > 100 Then
                            .Counter05 = 100
                        End If
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Per-turn tick. Every trend cooldown Counter9 above 0 drops by 1, then every promotion's
    ''' remaining turns Counter3 drops by 1. A promotion that reaches 0 is removed, with a line
    ''' added to the returned message. An ending trend puts its listing on a cooldown of a random 40
    ''' - Width to 2 * (40 - Width) turns; for example, Width 10 gives 30 to 60.
    ''' </summary>
    Public Function ProcessPromotionEnds() As String
        Dim message As String
        message = ""
        Dim listing As FullSettings
        For Each listing In listings
            With listing
                ' Cooldowns are decremented before new ones are set below, so a trend ending this
                ' turn keeps its full cooldown.
                If .Counter9 > 0 Then
                    .SubtractFromCounter9(1)
                End If
            End With
        Next
        If promotions.Count > 0 Then
            Dim promotion As QuadSettings
            For Each promotion In promotions
                With promotion
                    .Counter3 = .Counter3 - 1
                    If .Counter3 = 0 Then
                        Dim kindName As String
                        kindName = ""
                        Dim kind As PromotionKind
                        kind = .Counter2
                        ' Sales end without a cooldown; only trends block the same good for a
                        ' while afterwards.
                        If kind = PromotionKind.Trend Then
                            kindName = "流行"
                            Try
                                Dim trendListing As FullSettings
                                trendListing = listings("ID" & .Counter1)
                                Dim goodInfo As SegmentRecord
                                goodInfo = Screens.ShipItems.GetGood(.Counter1)
                                Dim baseDays As Integer
                                Dim cooldown As Integer
                                baseDays = 40 - goodInfo.Width
                                cooldown = Helpers.NextRandom(baseDays, baseDays * 2)
                                trendListing.Counter9 = cooldown
                            Catch ex As Exception
                            End Try
                        ElseIf kind = PromotionKind.Sale Then
                            kindName = "安売り"
                        End If
                        ' The message collects an entry for each promotion that ended this turn,
                        ' naming the good and the kind.
                        message = Helpers.AppendLine(message, GetGoodName(.Counter1) & "の" & kindName & "が終わりました")
                        promotions.Remove("ID" & .Counter0)
                    End If
                End With
            Next
        End If
        Return message
    End Function

    ''' <summary>
    ''' Returns the id of the island closest to (posX, posY) by Euclidean distance truncated to an
    ''' integer. On a tie the earlier island keeps the spot, and with no islands the result is 1.
    ''' The value -1 marks that no distance has been seen yet.
    ''' </summary>
    Public Function FindNearestPlaceId(ByVal posX As Integer, ByVal posY As Integer) As Integer
        Dim nearestId As Integer
        nearestId = 1
        Dim nearestDistance As Integer
        nearestDistance = -1
        Dim places As Collection
        places = Screens.ShipItems.GetIslands()
        Dim place As PairRecord
        For Each place In places
            With place
                Dim distance As Integer
                distance = Fix(Math.Sqrt(Math.Abs(.Width - posX) ^ 2 + Math.Abs(.Height - posY) ^ 2))
                If nearestDistance = -1 Or nearestDistance > distance Then
                    nearestDistance = distance
                    nearestId = .Id
                End If
            End With
        Next
        Return nearestId
    End Function

    ''' <summary>
    ''' Truncated Euclidean distance between two ports' Width and Height coordinates; for example,
    ''' (0, 0) and (300, 400) give 500. The result is 0 when a lookup raises, and the fee and income
    ''' formulas rely on it.
    ''' </summary>
    Public Function CalcPlaceDistance(ByVal fromId As Integer, ByVal toId As Integer) As Integer
        Dim distance As Integer
        distance = 0
        Try
            Dim origin As PairRecord
            origin = Screens.ShipItems.GetPort(fromId)
            Dim destination As PairRecord
            destination = Screens.ShipItems.GetPort(toId)
            distance = Fix(Math.Sqrt(Math.Abs(origin.Width - destination.Width) ^ 2 + Math.Abs(origin.Height - destination.Height) ^ 2))
        Catch ex As Exception
        End Try
        Return distance
    End Function

    ''' <summary>
    ''' Alias of CalcPlaceDistance.
    ''' </summary>
    Public Function GetDistance(ByVal fromId As Integer, ByVal toId As Integer) As Integer
        Return CalcPlaceDistance(fromId, toId)
    End Function

    ''' <summary>
    ''' Alias of CalcPlaceDistance.
    ''' </summary>
    Public Function GetSkill(ByVal fromId As Integer, ByVal toId As Integer) As Integer
        Return CalcPlaceDistance(fromId, toId)
    End Function

    ''' <summary>
    ''' Counts villages whose Flag06 was set by MarkVillageRecruited.
    ''' </summary>
    Public Function CountRecruitedVillages() As Integer
        Dim count As Integer
        count = 0
        Dim village As EightSettingStore
        For Each village In villages
            With village
                If .Flag06 = True Then
                    count = count + 1
                End If
            End With
        Next
        Return count
    End Function

    ''' <summary>
    ''' Alias of CountRecruitedVillages.
    ''' </summary>
    Public Function CountVisitedIslands() As Integer
        Return CountRecruitedVillages()
    End Function

    ''' <summary>
    ''' Sets Flag06; GetVillageRows shows a village's port head-count only after this. An unknown
    ''' village is ignored.
    ''' </summary>
    Public Sub MarkVillageRecruited(ByVal villageId As Integer)
        Try
            Dim village As EightSettingStore
            village = villages("ID" & villageId)
            village.Flag06 = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Raises Counter03 by 1, which GetVillageIncome reads back; an unknown village is ignored.
    ''' </summary>
    Public Sub AdvanceVillageSchedule(ByVal villageId As Integer)
        Try
            Dim village As EightSettingStore
            village = villages("ID" & villageId)
            village.RaiseCounter03(1)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Alias of AdvanceVillageSchedule.
    ''' </summary>
    Public Sub RaiseReputation(ByVal villageId As Integer)
        AdvanceVillageSchedule(villageId)
    End Sub

    ''' <summary>
    ''' Returns Counter03 of the village, or 0 when the village is unknown.
    ''' </summary>
    Public Function GetVillageIncome(ByVal villageId As Integer) As Integer
        Dim income As Integer
        income = 0
        Try
            Dim village As EightSettingStore
            village = villages("ID" & villageId)
            income = village.Counter03
        Catch ex As Exception
        End Try
        Return income
    End Function

    ''' <summary>
    ''' Alias of GetVillageIncome.
    ''' </summary>
    Public Function GetReputation(ByVal villageId As Integer) As Integer
        Return GetVillageIncome(villageId)
    End Function

    ''' <summary>
    ''' Stored in completedFlag as 1 or 0. When reading, any stored value other than 1, such as a
    ''' different number loaded by LoadState, gives False.
    ''' </summary>
    Public Property IsCompleted() As Boolean
        Set(ByVal value As Boolean)
            If value = True Then
                completedFlag.SetValue(1)
            Else
                completedFlag.SetValue(0)
            End If
        End Set
        Get
            Dim completed As Boolean
            If completedFlag.GetValue() = 1 Then
                completed = True
            Else
                completed = False
            End If
            Return completed
        End Get
    End Property

    ''' <summary>
    ''' Alias property that reads and writes IsCompleted.
    ''' </summary>
    Public Property TreatedToday() As Boolean
        Get
            Return IsCompleted
        End Get
        Set(ByVal value As Boolean)
            IsCompleted = value
        End Set
    End Property

    ''' <summary>
    ''' One row per village: port title, Counter08, Counter04, Counter02, Counter05, Counter03, a
    ''' head-count of unjoined units at the port (or "不明" until recruited), and the place id.
    ''' </summary>
    Public Function GetVillageRows() As ArrayList
        Dim rows As ArrayList
        rows = New ArrayList
        Dim village As EightSettingStore
        Dim row As CaptainRecord
        Dim place As PairRecord
        For Each village In villages
            With village
                place = Screens.ShipItems.GetPort(.Counter01)
                row = New CaptainRecord(7)
                row.SetText(0, place.Title)
                row.SetText(1, CStr(.Counter08))
                row.SetText(2, CStr(.Counter04))
                row.SetText(3, CStr(.Counter02))
                row.SetText(4, CStr(.Counter05))
                row.SetText(5, CStr(.Counter03))
                If .Flag06 = True Then
                    row.SetText(6, CStr(Screens.Ships.CountUnjoinedAtPort(.Counter01)) & "人")
                Else
                    row.SetText(6, "不明")
                End If
                row.SetText(7, CStr(.Counter01))
                rows.Add(row)
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Returns the Title of the port record. LoadState also uses it to name villages by their
    ''' position in the saved data.
    ''' </summary>
    Public Function GetPlaceName(ByVal placeId As Integer) As String
        Dim name As String
        Dim place As PairRecord
        place = Screens.ShipItems.GetPort(placeId)
        name = place.Title
        Return name
    End Function

    ''' <summary>
    ''' Alias of GetPlaceName.
    ''' </summary>
    Public Function IslandName(ByVal placeId As Integer) As String
        Return GetPlaceName(placeId)
    End Function

    ''' <summary>
    ''' Alias of GetPlaceName.
    ''' </summary>
    Public Function GetKindName(ByVal placeId As Integer) As String
        Return GetPlaceName(placeId)
    End Function

    ''' <summary>
    ''' Alias of GetPlaceName.
    ''' </summary>
    Public Function GetPortName(ByVal placeId As Integer) As String
        Return GetPlaceName(placeId)
    End Function

    ''' <summary>
    ''' Returns Counter05 of the village. There is no Try here, so an unknown village raises.
    ''' </summary>
    Public Function GetVillageValue(ByVal villageId As Integer) As Integer
        Dim value As Integer
        Dim village As EightSettingStore
        village = villages("ID" & villageId)
        value = village.Counter05
        Return value
    End Function

    ''' <summary>
    ''' Alias of GetVillageValue.
    ''' </summary>
    Public Function GetDanger(ByVal villageId As Integer) As Integer
        Return GetVillageValue(villageId)
    End Function

    ''' <summary>
    ''' Alias of GetVillageValue.
    ''' </summary>
    Public Function DangerLevel(ByVal villageId As Integer) As Integer
        Return GetVillageValue(villageId)
    End Function

    ''' <summary>
    ''' Lowers Counter05 by amount through the record's own method; an unknown village is ignored.
    ''' </summary>
    Public Sub SetVillageValue(ByVal villageId As Integer, ByVal amount As Integer)
        Try
            Dim village As EightSettingStore
            village = villages("ID" & villageId)
            village.LowerCounter05(amount)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the village level Counter04, which gates listings. There is no Try here, so an
    ''' unknown village raises.
    ''' </summary>
    Public Function GetVillageLevel(ByVal villageId As Integer) As Integer
        Dim level As Integer
        Dim village As EightSettingStore
        village = villages("ID" & villageId)
        level = village.Counter04
        Return level
    End Function

    ''' <summary>
    ''' Alias of GetVillageLevel.
    ''' </summary>
    Public Function GetDevelopment(ByVal villageId As Integer) As Integer
        Return GetVillageLevel(villageId)
    End Function

    ''' <summary>
    ''' Alias of GetVillageLevel.
    ''' </summary>
    Public Function GetPriceLevel(ByVal villageId As Integer) As Integer
        Return GetVillageLevel(villageId)
    End Function

    ''' <summary>
    ''' Progress needed to leave a village level: 10 * level + 5 * (level - 1). Level 1 needs 10,
    ''' and level 4 needs 40 + 15 = 55.
    ''' </summary>
    Public Function CalcVillageUpgradeCost(ByVal level As Integer) As Integer
        Dim cost As Integer
        cost = level * 10 + (level - 1) * 5
        Return cost
    End Function

    ''' <summary>
    ''' Adds amount to the current village's progress Counter07. When that reaches the cost of the
    ''' current level, progress resets to 0, dropping any excess, and ActivateNextListing raises the
    ''' level and may unlock a good. Returns True on a level-up; an unknown village gives False.
    ''' </summary>
    Public Function TryAdvanceVillageProgress(ByVal amount As Integer, ByRef newGoodId As Integer) As Boolean
        Dim advanced As Boolean
        advanced = False
        Try
            Dim village As EightSettingStore
            village = villages("ID" & Screens.Game.ShipCount)
            With village
                .RaiseCounter07(amount)
                ' Example: at level 1 the cost is 10, so progress 7 plus amount 5 = 12 resets to 0
                ' and the village reaches level 2.
                If .Counter07 >= CalcVillageUpgradeCost(.Counter04) Then
                    .Counter07 = 0
                    ' newGoodId is written only on this path. ActivateNextListing raises the level
                    ' even when no listing unlocks, and returns 0 in that case.
                    newGoodId = 0
                    newGoodId = ActivateNextListing(Screens.Game.ShipCount)
                    advanced = True
                End If
            End With
        Catch ex As Exception
        End Try
        Return advanced
    End Function

    ''' <summary>
    ''' Returns the upgrade progress Counter07, or 0 when the village is unknown.
    ''' </summary>
    Public Function GetVillageProgress(ByVal villageId As Integer) As Integer
        Dim progress As Integer
        progress = 0
        Try
            Dim village As EightSettingStore
            village = villages("ID" & villageId)
            progress = village.Counter07
        Catch ex As Exception
        End Try
        Return progress
    End Function

    ''' <summary>
    ''' Sums a per-level amount over levels 1 to maxLevel, in brackets of ten levels: 100, 200, 300,
    ''' 400, 600, 800, 1000, 1500, 2000, then 3000 from level 91 on. Example: maxLevel 12 gives 10 *
    ''' 100 + 2 * 200 = 1400. A maxLevel of 0 or less gives 0.
    ''' </summary>
    Public Function CalcCumulativeCost(ByVal maxLevel As Integer) As Integer
        Dim total As Integer
        total = 0
        Dim level As Integer
        Dim bracket As Integer
        For level = 1 To maxLevel
            ' Example: level 10 gives bracket 1 and level 11 gives bracket 2, since (level - 1) \
            ' 10 runs 0 for levels 1 to 10.
            bracket = (level - 1) \ 10 + 1
            Select Case bracket
                Case 1
                    total = total + 100
                Case 2
                    total = total + 200
                Case 3
                    total = total + 300
                Case 4
                    total = total + 400
                Case 5
                    total = total + 600
                Case 6
                    total = total + 800
                Case 7
                    total = total + 1000
                Case 8
                    total = total + 1500
                Case 9
                    total = total + 2000
                Case Else
                    total = total + 3000
            End Select
        Next
        Return total
    End Function

    ''' <summary>
    ''' Raises Counter08 by 1, which GetPortSeed reads back; an unknown village is ignored.
    ''' </summary>
    Public Sub IncrementVillageCounter(ByVal villageId As Integer)
        Try
            Dim village As EightSettingStore
            village = villages("ID" & villageId)
            village.RaiseCounter08(1)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns Counter08 of the village, or 0 when the village is unknown.
    ''' </summary>
    Public Function GetPortSeed(ByVal villageId As Integer) As Integer
        Dim visits As Integer
        visits = 0
        Try
            Dim village As EightSettingStore
            village = villages("ID" & villageId)
            visits = village.Counter08
        Catch ex As Exception
        End Try
        Return visits
    End Function

    ''' <summary>
    ''' Adds value to the running total Counter6 shown in GetActiveListingRows; an unknown good is
    ''' ignored.
    ''' </summary>
    Public Sub SetListingValue(ByVal goodId As Integer, ByVal value As Integer)
        Try
            Dim listing As FullSettings
            listing = listings("ID" & goodId)
            listing.AddToCounter6(value)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds to the running totals Counter7 and Counter8, whose ratio GetActiveListingRows shows; an
    ''' unknown good is ignored.
    ''' </summary>
    Public Sub SetListingRange(ByVal goodId As Integer, ByVal firstAmount As Integer, ByVal secondAmount As Integer)
        Try
            Dim listing As FullSettings
            listing = listings("ID" & goodId)
            With listing
                .AddToCounter7(firstAmount)
                .AddToCounter8(secondAmount)
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Alias of SetListingRange.
    ''' </summary>
    Public Sub RecordSale(ByVal goodId As Integer, ByVal firstAmount As Integer, ByVal secondAmount As Integer)
        SetListingRange(goodId, firstAmount, secondAmount)
    End Sub

    ''' <summary>
    ''' Raises the village level Counter04 by 1 first, then activates the first inactive listing of
    ''' that village whose unlock level equals the new level. Returns that good id, or 0 when no
    ''' listing matches; the level rise stays either way. Only one listing is activated per call,
    ''' even if several share the level.
    ''' </summary>
    Public Function ActivateNextListing(ByVal villageId As Integer) As Integer
        Dim goodId As Integer
        goodId = 0
        Try
            Dim village As EightSettingStore
            village = villages("ID" & villageId)
            village.RaiseCounter04(1)
            Dim listing As FullSettings
            For Each listing In listings
                With listing
                    If .Flag4 = False Then
                        If .Counter1 = villageId Then
                            ' An exact match, so a listing whose unlock level was skipped stays
                            ' inactive here.
                            If .Counter2 = village.Counter04 Then
                                .Flag4 = True
                                goodId = .Counter0
                                Exit For
                            End If
                        End If
                    End If
                End With
            Next
        Catch ex As Exception
        End Try
        Return goodId
    End Function

    ''' <summary>
    ''' Computes Counter02 squared times 5000 for the current village; for example, 3 gives 45000.
    ''' Returns 0 when the lookup fails.
    ''' </summary>
    Public Function CalcHomeVillageBonus() As Integer
        Dim bonus As Integer
        bonus = 0
        Try
            Dim village As EightSettingStore
            village = villages("ID" & Screens.Game.ShipCount)
            bonus = village.Counter02 ^ 2 * 5000
        Catch ex As Exception
        End Try
        Return bonus
    End Function

    ''' <summary>
    ''' Raises Counter02 by 1; an unknown village is ignored.
    ''' </summary>
    Public Sub AdvanceVillageLevel(ByVal villageId As Integer)
        Try
            Dim village As EightSettingStore
            village = villages("ID" & villageId)
            village.RaiseCounter02(1)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns Counter02 of the village. There is no Try here, so an unknown village raises.
    ''' </summary>
    Public Function GetVillageStage(ByVal villageId As Integer) As Integer
        Dim stage As Integer
        Dim village As EightSettingStore
        village = villages("ID" & villageId)
        stage = village.Counter02
        Return stage
    End Function

    ''' <summary>
    ''' Alias of GetVillageStage.
    ''' </summary>
    Public Function GetPortLevel(ByVal villageId As Integer) As Integer
        Return GetVillageStage(villageId)
    End Function

    ''' <summary>
    ''' Alias of GetVillageStage.
    ''' </summary>
    Public Function GetPiratePower(ByVal villageId As Integer) As Integer
        Return GetVillageStage(villageId)
    End Function

    ''' <summary>
    ''' Returns the percent Counter3 that RebalanceAllocations set for this village and slot, or 0
    ''' when there is no row. UpdateListingPrices multiplies by it, so 0 pushes a price down to its
    ''' minimum.
    ''' </summary>
    Public Function GetAllocationTarget(ByVal villageId As Integer, ByVal slot As Integer) As Integer
        Dim target As Integer
        target = 0
        Dim allocation As ShortSettings
        For Each allocation In allocations
            With allocation
                If .Counter0 = villageId Then
                    If .Counter1 = slot Then
                        target = .Counter3
                        Exit For
                    End If
                End If
            End With
        Next
        Return target
    End Function

    ''' <summary>
    ''' Alias of GetAllocationTarget.
    ''' </summary>
    Public Function GetYieldRate(ByVal villageId As Integer, ByVal slot As Integer) As Integer
        Return GetAllocationTarget(villageId, slot)
    End Function

    ''' <summary>
    ''' Adds amount to the raw weight Counter2 of the matching row; the percent Counter3 changes
    ''' only at the next RebalanceAllocations. With no matching row, nothing happens.
    ''' </summary>
    Public Sub SetAllocationTarget(ByVal villageId As Integer, ByVal slot As Integer, ByVal amount As Integer)
        Dim allocation As ShortSettings
        For Each allocation In allocations
            With allocation
                If .Counter0 = villageId Then
                    If .Counter1 = slot Then
                        .AddToCounter2(amount)
                        Exit For
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Alias of SetAllocationTarget.
    ''' </summary>
    Public Sub AddYield(ByVal villageId As Integer, ByVal slot As Integer, ByVal amount As Integer)
        SetAllocationTarget(villageId, slot, amount)
    End Sub

    ''' <summary>
    ''' Returns the raw weight Counter2 gathered since the last rebalance, or 0 when there is no
    ''' row.
    ''' </summary>
    Public Function GetAllocationCurrent(ByVal villageId As Integer, ByVal slot As Integer) As Integer
        Dim current As Integer
        current = 0
        Dim allocation As ShortSettings
        For Each allocation In allocations
            With allocation
                If .Counter0 = villageId Then
                    If .Counter1 = slot Then
                        current = .Counter2
                        Exit For
                    End If
                End If
            End With
        Next
        Return current
    End Function

    ''' <summary>
    ''' For each village from 1 to 20, turns the five raw weights Counter2 into whole percents in
    ''' Counter3 and resets the weights to 0. Percents are truncated, so they can sum below 100. The
    ''' shortfall is handed out one point at a time to slots in the order
    ''' Helpers.SortListWithDuplicates leaves them when sorting by percent. Example: weights 100,
    ''' 100, 100, 0 and 0 give 33, 33, 33, 0 and 0, and the one missing point goes to the first slot
    ''' in that order.
    ''' </summary>
    Public Sub RebalanceAllocations()
        ' Indexed by slot 0 to 4, the range each row's Counter1 must stay within.
        Dim weights(4) As Integer
        Dim villageId As Integer
        villageId = 1
        Do
            Dim allocation As ShortSettings
            For Each allocation In allocations
                With allocation
                    If .Counter0 = villageId Then
                        weights(.Counter1) = .Counter2
                    End If
                End With
            Next
            Dim total As Integer
            Dim index As Integer
            total = 0
            index = 0
            Do
                total = total + weights(index)
                index = index + 1
            Loop Until index > 4
            Dim percents() As Integer
            ReDim percents(4)
            Dim slot As Integer
            slot = 0
            Do
                ' weights(slot) / total is floating division, so Fix truncates only the final
                ' percent. Example: 200 / 700 * 100 = 28.57 gives 28.
                percents(slot) = Fix(weights(slot) / total * 100)
                slot = slot + 1
            Loop Until slot > 4
            index = 0
            Dim percentSum As Integer
            percentSum = 0
            Do
                percentSum = percentSum + percents(index)
                index = index + 1
            Loop Until index > 4
            Dim adjustSlot As Integer
            Dim position As Integer
            Dim sortedRows As ArrayList
            Dim row As CaptainRecord
            ' Sorting rows of (slot, percent) finds which slots to adjust while percents stays
            ' indexed by slot.
            If percentSum <> 100 Then
                adjustSlot = 0
                sortedRows = New ArrayList
                position = 0
                Do
                    row = New CaptainRecord(1)
                    With row
                        .SetText(0, CStr(position))
                        .SetText(1, CStr(percents(position)))
                    End With
                    sortedRows.Add(row)
                    position = position + 1
                Loop Until position > 4
                Helpers.SortListWithDuplicates(sortedRows, 1, True)
                If percentSum < 100 Then
                    Dim remaining As Integer
                    remaining = 100 - percentSum
                    For Each row In sortedRows
                        With row
                            percents(CInt(.GetText(0))) = percents(CInt(.GetText(0))) + 1
                            remaining = remaining - 1
                            If remaining <= 0 Then
                                Exit For
                            End If
                        End With
                    Next
                Else
                    ' The other direction takes the whole excess from slot 0.
                    percents(adjustSlot) = percents(adjustSlot) - (percentSum - 100)
                End If
            End If
            Dim target As ShortSettings
            Dim targetSlot As Integer
            targetSlot = 0
            Do
                For Each target In allocations
                    With target
                        If .Counter0 = villageId Then
                            If .Counter1 = targetSlot Then
                                ' Weights are consumed here, so SetAllocationTarget calls made
                                ' before the next rebalance build a fresh set.
                                .Counter2 = 0
                                .Counter3 = percents(targetSlot)
                                Exit For
                            End If
                        End If
                    End With
                Next
                targetSlot = targetSlot + 1
            Loop Until targetSlot > 4
            villageId = villageId + 1
        Loop Until villageId > 20
    End Sub

    ''' <summary>
    ''' Empties every collection and resets both cells, so LoadState and GenerateWorld each start
    ''' from nothing. The assignment IsCompleted = False writes 0 through the property.
    ''' </summary>
    Private Sub ClearAll()
        villages.Clear()
        listings.Clear()
        allocations.Clear()
        spots.Clear()
        ruins.Clear()
        promotions.Clear()
        voyages.Clear()
        dayCounter.SetValue(0)
        IsCompleted = False
    End Sub

    ''' <summary>
    ''' Writes nine sections separated by '/': day counter, completion flag, then villages,
    ''' listings, allocations, spots, ruins, promotions and voyages. Each collection section is its
    ''' records' Serialize outputs joined by ':'. LoadState splits on the same characters, so the
    ''' round trip holds only while no Serialize output contains '/' or ':'. Records are written in
    ''' collection order, which LoadState relies on when naming villages and listings by position.
    ''' </summary>
    Public Function SerializeState() As String
        Dim result As String
        Dim sections() As String
        ReDim sections(8)
        sections(0) = dayCounter.GetValue()
        sections(1) = completedFlag.GetValue()
        Dim village As EightSettingStore
        For Each village In villages
            With village
                ' Appending ':' after each record and trimming the last character leaves
                ' separators only between records.
                sections(2) = sections(2) & .Serialize() & ":"
            End With
        Next
        sections(2) = Helpers.TrimLastChar(sections(2))
        Dim listing As FullSettings
        For Each listing In listings
            With listing
                sections(3) = sections(3) & .Serialize() & ":"
            End With
        Next
        sections(3) = Helpers.TrimLastChar(sections(3))
        Dim allocation As ShortSettings
        For Each allocation In allocations
            With allocation
                sections(4) = sections(4) & .Serialize() & ":"
            End With
        Next
        sections(4) = Helpers.TrimLastChar(sections(4))
        Dim spot As MediumSettings
        For Each spot In spots
            With spot
                sections(5) = sections(5) & .Serialize() & ":"
            End With
        Next
        sections(5) = Helpers.TrimLastChar(sections(5))
        Dim ruin As ExtendedSettings
        For Each ruin In ruins
            With ruin
                sections(6) = sections(6) & .Serialize() & ":"
            End With
        Next
        sections(6) = Helpers.TrimLastChar(sections(6))
        Dim promotion As QuadSettings
        For Each promotion In promotions
            With promotion
                sections(7) = sections(7) & .Serialize() & ":"
            End With
        Next
        sections(7) = Helpers.TrimLastChar(sections(7))
        Dim voyage As MixedSettings
        ' The voyage section is written only when there are entries; LoadState treats it as
        ' optional.
        If voyages.Count > 0 Then
            For Each voyage In voyages
                With voyage
                    sections(8) = sections(8) & .Serialize() & ":"
                End With
            Next
            sections(8) = Helpers.TrimLastChar(sections(8))
        End If
        result = Join(sections, "/")
        Return result
    End Function

    ''' <summary>
    ''' Rebuilds state from SerializeState output after ClearAll. Villages and listings are named
    ''' from their position (GetPlaceName and GetGoodName of index + 1) but keyed by the id read
    ''' from their data. Allocations are added without keys, while spots, ruins, promotions and
    ''' voyages get the same keys GenerateWorld uses. Sections 0 to 7 must exist and the first two
    ''' must parse as integers, or this raises after state has been cleared.
    ''' </summary>
    Public Sub LoadState(ByVal data As String)
        Dim sections() As String
        sections = data.Split("/"c)
        Dim index As Integer
        ClearAll()
        dayCounter.SetValue(CInt(sections(0)))
        completedFlag.SetValue(CInt(sections(1)))
        ' An empty section means an empty collection.
        If sections(2) <> "" Then
            Dim villageParts() As String
            villageParts = sections(2).Split(":"c)
            Dim village As EightSettingStore
            For index = 0 To villageParts.Length - 1
                village = New EightSettingStore(GetPlaceName(index + 1), villageParts(index))
                ' The key comes from the loaded record, so a later lookup by place id works even
                ' if the saved order differs from the place order.
                villages.Add(village, "ID" & village.Counter01)
            Next
        End If
        If sections(3) <> "" Then
            Dim listingParts() As String
            listingParts = sections(3).Split(":"c)
            Dim listing As FullSettings
            For index = 0 To listingParts.Length - 1
                listing = New FullSettings(GetGoodName(index + 1), listingParts(index))
                listings.Add(listing, "ID" & listing.Counter0)
            Next
        End If
        If sections(4) <> "" Then
            Dim allocationParts() As String
            allocationParts = sections(4).Split(":"c)
            Dim allocation As ShortSettings
            For index = 0 To allocationParts.Length - 1
                allocation = New ShortSettings("王国見聞録2", allocationParts(index))
                allocations.Add(allocation)
            Next
        End If
        If sections(5) <> "" Then
            Dim spotParts() As String
            spotParts = sections(5).Split(":"c)
            Dim spot As MediumSettings
            For index = 0 To spotParts.Length - 1
                spot = New MediumSettings("王国見聞録2", spotParts(index))
                spots.Add(spot, "ID" & spot.Counter0 & ":" & spot.Counter1)
            Next
        End If
        If sections(6) <> "" Then
            Dim ruinParts() As String
            ruinParts = sections(6).Split(":"c)
            Dim ruin As ExtendedSettings
            For index = 0 To ruinParts.Length - 1
                ruin = New ExtendedSettings("王国見聞録2", ruinParts(index))
                ruins.Add(ruin, "ID" & ruin.Counter0)
            Next
        End If
        If sections(7) <> "" Then
            Dim promotionParts() As String
            promotionParts = sections(7).Split(":"c)
            Dim promotion As QuadSettings
            For index = 0 To promotionParts.Length - 1
                promotion = New QuadSettings("王国見聞録2", promotionParts(index))
                promotions.Add(promotion, "ID" & promotion.Counter0)
            Next
        End If
        ' Data with no voyage section loads with no voyage entries, so voyage lookups then miss
        ' and fall back to their defaults.
        If UBound(sections) >= 8 Then
            If sections(8) <> "" Then
                Dim voyageParts() As String
                voyageParts = sections(8).Split(":"c)
                Dim voyage As MixedSettings
                For index = 0 To voyageParts.Length - 1
                    voyage = New MixedSettings("王国見聞録2", voyageParts(index))
                    voyages.Add(voyage, "ID" & voyage.Counter0 & ":" & voyage.Counter1)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a new world from seed after ClearAll. Eighty derived seeds drive every shuffled
    ''' sequence below, so the same seed and the same static tables give the same world. The steps
    ''' run in order: villages with nine spots each, listings, allocation weights rebalanced to
    ''' percents, ruins with depths and spots, blueprint rewards on selected ruins, the 20 by 100
    ''' voyage entries, and finally the initial listing prices.
    ''' </summary>
    Public Sub GenerateWorld(ByVal seed As Integer)
        ClearAll()
        Dim seeds() As Integer
        seeds = Helpers.CreateShuffledSequence(80, 1, 10000000, seed)
        Dim villageIndex As Integer
        Dim spotIndex As Integer
        Dim places As Collection
        places = Screens.ShipItems.GetIslands()
        Dim villageValues() As Integer
        Dim villageStages() As Integer
        ' Both arrays are indexed by island position, and villageStages holds 20 values, so the
        ' loop below covers up to 20 islands.
        villageValues = Helpers.CreateShuffledSequence(60, 10, 40, seeds(0))
        villageStages = Helpers.CreateShuffledSequence(20, 1, 4, seeds(1))
        villageIndex = 0
        Dim goods As Collection
        Dim village As EightSettingStore
        Dim place As PairRecord
        For Each place In places
            village = New EightSettingStore(place.Title)
            With village
                .Counter01 = place.Id
                .Flag06 = False
                ' Every village starts at level 1 and not recruited.
                .Counter04 = 1
                .Counter02 = villageStages(villageIndex)
                .Counter05 = villageValues(villageIndex)
            End With
            villages.Add(village, "ID" & place.Id)
            Dim lowBonuses() As Integer
            Dim highBonuses() As Integer
            ' Both bonus sequences come from the same per-island seed, one drawn from 4..11 and
            ' one from 15..22. Spots 1 to 5 take the low range and spots 6 to 9 the high range,
            ' indexed by spot position.
            lowBonuses = Helpers.CreateShuffledSequence(9, 4, 11, seeds(10 + place.Id))
            highBonuses = Helpers.CreateShuffledSequence(9, 15, 22, seeds(10 + place.Id))
            spotIndex = 1
            Dim spot As MediumSettings
            Do
                spot = New MediumSettings("王国見聞録2")
                With spot
                    .Counter1 = spotIndex
                    .Counter0 = place.Id
                    ' Spots start at level 1 with no progress.
                    .Counter3 = 1
                    If spotIndex <= 5 Then
                        .Counter4 = lowBonuses(spotIndex - 1)
                    Else
                        .Counter4 = highBonuses(spotIndex - 1)
                    End If
                End With
                ' The key matches the one GetSpot builds from region and spot.
                spots.Add(spot, "ID" & village.Counter01 & ":" & spotIndex)
                spotIndex = spotIndex + 1
            Loop Until spotIndex = 10
            villageIndex = villageIndex + 1
        Next

        Dim tier1Villages() As Integer
        Dim tier2Villages() As Integer
        Dim tier3Villages() As Integer
        Dim tier4Villages() As Integer
        Dim tier5Villages() As Integer
        tier1Villages = Helpers.CreateShuffledSequence(20, 1, 20, seeds(2))
        tier2Villages = Helpers.CreateShuffledSequence(20, 1, 20, seeds(3))
        tier3Villages = Helpers.CreateShuffledSequence(20, 1, 20, seeds(4))
        tier4Villages = Helpers.CreateShuffledSequence(20, 1, 20, seeds(5))
        tier5Villages = Helpers.CreateShuffledSequence(20, 1, 20, seeds(6))
        Dim tier2Levels() As Integer
        tier2Levels = Helpers.CreateShuffledSequence(20, 3, 6, seeds(7))
        Dim tier3Levels() As Integer
        tier3Levels = Helpers.CreateShuffledSequence(20, 12, 18, seeds(8))
        Dim tier4Levels() As Integer
        tier4Levels = Helpers.CreateShuffledSequence(20, 24, 32, seeds(9))
        Dim tier5Levels() As Integer
        tier5Levels = Helpers.CreateShuffledSequence(20, 48, 64, seeds(10))
        Dim tier1Index As Integer
        tier1Index = 0
        Dim tier2Index As Integer
        tier2Index = 0
        Dim tier3Index As Integer
        tier3Index = 0
        Dim tier4Index As Integer
        tier4Index = 0
        Dim tier5Index As Integer
        tier5Index = 0
        goods = Screens.ShipItems.GetGoodRecords()
        Dim goodInfo As SegmentRecord
        Dim listing As FullSettings
        ' Goods are split by ordinal into tiers of 20. Ordinals 1 to 20 start active with unlock
        ' level 0. Ordinals 21–40, 41–60, 61–80 and above 80 need village levels drawn from 3..6,
        ' 12..18, 24..32 and 48..64. Each tier takes village ids in order from its own shuffled
        ' sequence of 1..20, so each tier holds at most 20 goods.
        For Each goodInfo In goods
            listing = New FullSettings(goodInfo.Label)
            With listing
                .Counter0 = goodInfo.Ordinal
                Select Case .Counter0
                    Case Is <= 20
                        .Counter1 = tier1Villages(tier1Index)
                        .Counter2 = 0
                        tier1Index = tier1Index + 1
                        ' The only listings active from the start; higher tiers wait for
                        ' ActivateNextListing to reach their level.
                        .Flag4 = True
                    Case Is <= 40
                        .Counter1 = tier2Villages(tier2Index)
                        .Counter2 = tier2Levels(tier2Index)
                        tier2Index = tier2Index + 1
                    Case Is <= 60
                        .Counter1 = tier3Villages(tier3Index)
                        .Counter2 = tier3Levels(tier3Index)
                        tier3Index = tier3Index + 1
                    Case Is <= 80
                        .Counter1 = tier4Villages(tier4Index)
                        .Counter2 = tier4Levels(tier4Index)
                        tier4Index = tier4Index + 1
                    Case Else
                        .Counter1 = tier5Villages(tier5Index)
                        .Counter2 = tier5Levels(tier5Index)
                        tier5Index = tier5Index + 1
                End Select
            End With
            listings.Add(listing, "ID" & listing.Counter0)
        Next

        ' 100 weights, five per village for villages 1 to 20: village v, slot s takes shares((v -
        ' 1) * 5 + s), so village 3, slot 2 reads index 12.
        Dim shares() As Integer
        shares = Helpers.CreateShuffledSequence(100, 1, 1000, seeds(11))
        Dim allocationVillage As Integer
        allocationVillage = 1
        Dim slot As Integer
        Dim allocation As ShortSettings
        Do
            slot = 0
            Do
                allocation = New ShortSettings("王国見聞録2")
                With allocation
                    .Counter0 = allocationVillage
                    .Counter1 = slot
                    .Counter3 = 0
                    .Counter2 = shares((allocationVillage - 1) * 5 + slot)
                End With
                allocations.Add(allocation)
                slot = slot + 1
            Loop Until slot > 4
            allocationVillage = allocationVillage + 1
        Loop Until allocationVillage > 20
        ' Converts the raw weights to percents and zeroes them, so Counter3 is ready for
        ' UpdateListingPrices.
        RebalanceAllocations()

        Dim ruinInfos As Collection
        ruinInfos = Screens.ShipItems.GetRuinRecords()
        Dim star1Depths() As Integer
        Dim star2Depths() As Integer
        Dim star3Depths() As Integer
        Dim star4Depths() As Integer
        Dim star5Depths() As Integer
        Dim star6Depths() As Integer
        Dim star7Depths() As Integer
        Dim star8Depths() As Integer
        Dim star9Depths() As Integer
        ' Each Length value has its own depth range. The upper and lower depths for the i-th ruin
        ' of a given Length come from opposite ends of the same sequence (i and 19 - i), so up to
        ' 20 ruins per Length fit.
        star1Depths = Helpers.CreateShuffledSequence(20, 2, 3, seeds(31))
        star2Depths = Helpers.CreateShuffledSequence(20, 6, 8, seeds(32))
        star3Depths = Helpers.CreateShuffledSequence(20, 13, 16, seeds(33))
        star4Depths = Helpers.CreateShuffledSequence(20, 20, 23, seeds(34))
        star5Depths = Helpers.CreateShuffledSequence(20, 27, 30, seeds(35))
        star6Depths = Helpers.CreateShuffledSequence(20, 34, 38, seeds(36))
        star7Depths = Helpers.CreateShuffledSequence(20, 41, 45, seeds(37))
        star8Depths = Helpers.CreateShuffledSequence(20, 53, 57, seeds(38))
        star9Depths = Helpers.CreateShuffledSequence(20, 62, 67, seeds(39))
        Dim star1Index As Integer
        star1Index = 0
        Dim star2Index As Integer
        star2Index = 0
        Dim star3Index As Integer
        star3Index = 0
        Dim star4Index As Integer
        star4Index = 0
        Dim star5Index As Integer
        star5Index = 0
        Dim star6Index As Integer
        star6Index = 0
        Dim star7Index As Integer
        star7Index = 0
        Dim star8Index As Integer
        star8Index = 0
        Dim star9Index As Integer
        star9Index = 0
        Dim lowSpots01() As Integer
        ' lowSpots and highSpots for a region share one seed. Ruins with Length 5 or less go to
        ' spots 1–5 and longer ones to spots 6–9, each region using its two sequences in order, so
        ' up to five low and four high ruins per region fit.
        lowSpots01 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(40))
        Dim lowSpots02() As Integer
        lowSpots02 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(41))
        Dim lowSpots03() As Integer
        lowSpots03 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(42))
        Dim lowSpots04() As Integer
        lowSpots04 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(43))
        Dim lowSpots05() As Integer
        lowSpots05 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(44))
        Dim lowSpots06() As Integer
        lowSpots06 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(45))
        Dim lowSpots07() As Integer
        lowSpots07 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(46))
        Dim lowSpots08() As Integer
        lowSpots08 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(47))
        Dim lowSpots09() As Integer
        lowSpots09 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(48))
        Dim lowSpots10() As Integer
        lowSpots10 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(49))
        Dim lowSpots11() As Integer
        lowSpots11 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(50))
        Dim lowSpots12() As Integer
        lowSpots12 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(51))
        Dim lowSpots13() As Integer
        lowSpots13 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(52))
        Dim lowSpots14() As Integer
        lowSpots14 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(53))
        Dim lowSpots15() As Integer
        lowSpots15 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(54))
        Dim lowSpots16() As Integer
        lowSpots16 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(55))
        Dim lowSpots17() As Integer
        lowSpots17 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(56))
        Dim lowSpots18() As Integer
        lowSpots18 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(57))
        Dim lowSpots19() As Integer
        lowSpots19 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(58))
        Dim lowSpots20() As Integer
        lowSpots20 = Helpers.CreateShuffledSequence(5, 1, 5, seeds(59))
        Dim highSpots01() As Integer
        highSpots01 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(40))
        Dim highSpots02() As Integer
        highSpots02 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(41))
        Dim highSpots03() As Integer
        highSpots03 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(42))
        Dim highSpots04() As Integer
        highSpots04 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(43))
        Dim highSpots05() As Integer
        highSpots05 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(44))
        Dim highSpots06() As Integer
        highSpots06 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(45))
        Dim highSpots07() As Integer
        highSpots07 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(46))
        Dim highSpots08() As Integer
        highSpots08 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(47))
        Dim highSpots09() As Integer
        highSpots09 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(48))
        Dim highSpots10() As Integer
        highSpots10 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(49))
        Dim highSpots11() As Integer
        highSpots11 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(50))
        Dim highSpots12() As Integer
        highSpots12 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(51))
        Dim highSpots13() As Integer
        highSpots13 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(52))
        Dim highSpots14() As Integer
        highSpots14 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(53))
        Dim highSpots15() As Integer
        highSpots15 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(54))
        Dim highSpots16() As Integer
        highSpots16 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(55))
        Dim highSpots17() As Integer
        highSpots17 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(56))
        Dim highSpots18() As Integer
        highSpots18 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(57))
        Dim highSpots19() As Integer
        highSpots19 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(58))
        Dim highSpots20() As Integer
        highSpots20 = Helpers.CreateShuffledSequence(4, 6, 9, seeds(59))
        Dim lowIndex01 As Integer = 0
        Dim lowIndex02 As Integer = 0
        Dim lowIndex03 As Integer = 0
        Dim lowIndex04 As Integer = 0
        Dim lowIndex05 As Integer = 0
        Dim lowIndex06 As Integer = 0
        Dim lowIndex07 As Integer = 0
        Dim lowIndex08 As Integer = 0
        Dim lowIndex09 As Integer = 0
        Dim lowIndex10 As Integer = 0
        Dim lowIndex11 As Integer = 0
        Dim lowIndex12 As Integer = 0
        Dim lowIndex13 As Integer = 0
        Dim lowIndex14 As Integer = 0
        Dim lowIndex15 As Integer = 0
        Dim lowIndex16 As Integer = 0
        Dim lowIndex17 As Integer = 0
        Dim lowIndex18 As Integer = 0
        Dim lowIndex19 As Integer = 0
        Dim lowIndex20 As Integer = 0
        Dim highIndex01 As Integer = 0
        Dim highIndex02 As Integer = 0
        Dim highIndex03 As Integer = 0
        Dim highIndex04 As Integer = 0
        Dim highIndex05 As Integer = 0
        Dim highIndex06 As Integer = 0
        Dim highIndex07 As Integer = 0
        Dim highIndex08 As Integer = 0
        Dim highIndex09 As Integer = 0
        Dim highIndex10 As Integer = 0
        Dim highIndex11 As Integer = 0
        Dim highIndex12 As Integer = 0
        Dim highIndex13 As Integer = 0
        Dim highIndex14 As Integer = 0
        Dim highIndex15 As Integer = 0
        Dim highIndex16 As Integer = 0
        Dim highIndex17 As Integer = 0
        Dim highIndex18 As Integer = 0
        Dim highIndex19 As Integer = 0
        Dim highIndex20 As Integer = 0
        Dim ruin As ExtendedSettings
        Dim ruinInfo As ShortRecord
        ' Every ruin starts on floor 1 of both digs with its reward unclaimed. The default reward
        ' is kind 1 with id 150 + Length, which the blueprint step below overwrites for selected
        ' ruins.
        For Each ruinInfo In ruinInfos
            ruin = New ExtendedSettings("王国見聞録2")
            With ruin
                .Counter0 = ruinInfo.Code
                .Counter6 = 1
                .Counter8 = 1
                .Flag5 = False
                .Counter3 = 1
                .Counter4 = 150 + ruinInfo.Length
                ' A Length outside 1..9 leaves both depths unset, and a region outside 1..20
                ' leaves Counter2 unset.
                Select Case ruinInfo.Length
                    Case 1
                        .Counter9 = star1Depths(star1Index)
                        .Counter10 = star1Depths(19 - star1Index)
                        star1Index = star1Index + 1
                    Case 2
                        .Counter9 = star2Depths(star2Index)
                        .Counter10 = star2Depths(19 - star2Index)
                        star2Index = star2Index + 1
                    Case 3
                        .Counter9 = star3Depths(star3Index)
                        .Counter10 = star3Depths(19 - star3Index)
                        star3Index = star3Index + 1
                    Case 4
                        .Counter9 = star4Depths(star4Index)
                        .Counter10 = star4Depths(19 - star4Index)
                        star4Index = star4Index + 1
                    Case 5
                        .Counter9 = star5Depths(star5Index)
                        .Counter10 = star5Depths(19 - star5Index)
                        star5Index = star5Index + 1
                    Case 6
                        .Counter9 = star6Depths(star6Index)
                        .Counter10 = star6Depths(19 - star6Index)
                        star6Index = star6Index + 1
                    Case 7
                        .Counter9 = star7Depths(star7Index)
                        .Counter10 = star7Depths(19 - star7Index)
                        star7Index = star7Index + 1
                    Case 8
                        .Counter9 = star8Depths(star8Index)
                        .Counter10 = star8Depths(19 - star8Index)
                        star8Index = star8Index + 1
                    Case 9
                        .Counter9 = star9Depths(star9Index)
                        .Counter10 = star9Depths(19 - star9Index)
                        star9Index = star9Index + 1
                End Select
                Select Case ruinInfo.Start
                    Case 1
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots01(lowIndex01)
                            lowIndex01 = lowIndex01 + 1
                        Else
                            .Counter2 = highSpots01(highIndex01)
                            highIndex01 = highIndex01 + 1
                        End If
                    Case 2
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots02(lowIndex02)
                            lowIndex02 = lowIndex02 + 1
                        Else
                            .Counter2 = highSpots02(highIndex02)
                            highIndex02 = highIndex02 + 1
                        End If
                    Case 3
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots03(lowIndex03)
                            lowIndex03 = lowIndex03 + 1
                        Else
                            .Counter2 = highSpots03(highIndex03)
                            highIndex03 = highIndex03 + 1
                        End If
                    Case 4
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots04(lowIndex04)
                            lowIndex04 = lowIndex04 + 1
                        Else
                            .Counter2 = highSpots04(highIndex04)
                            highIndex04 = highIndex04 + 1
                        End If
                    Case 5
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots05(lowIndex05)
                            lowIndex05 = lowIndex05 + 1
                        Else
                            .Counter2 = highSpots05(highIndex05)
                            highIndex05 = highIndex05 + 1
                        End If
                    Case 6
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots06(lowIndex06)
                            lowIndex06 = lowIndex06 + 1
                        Else
                            .Counter2 = highSpots06(highIndex06)
                            highIndex06 = highIndex06 + 1
                        End If
                    Case 7
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots07(lowIndex07)
                            lowIndex07 = lowIndex07 + 1
                        Else
                            .Counter2 = highSpots07(highIndex07)
                            highIndex07 = highIndex07 + 1
                        End If
                    Case 8
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots08(lowIndex08)
                            lowIndex08 = lowIndex08 + 1
                        Else
                            .Counter2 = highSpots08(highIndex08)
                            highIndex08 = highIndex08 + 1
                        End If
                    Case 9
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots09(lowIndex09)
                            lowIndex09 = lowIndex09 + 1
                        Else
                            .Counter2 = highSpots09(highIndex09)
                            highIndex09 = highIndex09 + 1
                        End If
                    Case 10
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots10(lowIndex10)
                            lowIndex10 = lowIndex10 + 1
                        Else
                            .Counter2 = highSpots10(highIndex10)
                            highIndex10 = highIndex10 + 1
                        End If
                    Case 11
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots11(lowIndex11)
                            lowIndex11 = lowIndex11 + 1
                        Else
                            .Counter2 = highSpots11(highIndex11)
                            highIndex11 = highIndex11 + 1
                        End If
                    Case 12
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots12(lowIndex12)
                            lowIndex12 = lowIndex12 + 1
                        Else
                            .Counter2 = highSpots12(highIndex12)
                            highIndex12 = highIndex12 + 1
                        End If
                    Case 13
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots13(lowIndex13)
                            lowIndex13 = lowIndex13 + 1
                        Else
                            .Counter2 = highSpots13(highIndex13)
                            highIndex13 = highIndex13 + 1
                        End If
                    Case 14
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots14(lowIndex14)
                            lowIndex14 = lowIndex14 + 1
                        Else
                            .Counter2 = highSpots14(highIndex14)
                            highIndex14 = highIndex14 + 1
                        End If
                    Case 15
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots15(lowIndex15)
                            lowIndex15 = lowIndex15 + 1
                        Else
                            .Counter2 = highSpots15(highIndex15)
                            highIndex15 = highIndex15 + 1
                        End If
                    Case 16
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots16(lowIndex16)
                            lowIndex16 = lowIndex16 + 1
                        Else
                            .Counter2 = highSpots16(highIndex16)
                            highIndex16 = highIndex16 + 1
                        End If
                    Case 17
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots17(lowIndex17)
                            lowIndex17 = lowIndex17 + 1
                        Else
                            .Counter2 = highSpots17(highIndex17)
                            highIndex17 = highIndex17 + 1
                        End If
                    Case 18
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots18(lowIndex18)
                            lowIndex18 = lowIndex18 + 1
                        Else
                            .Counter2 = highSpots18(highIndex18)
                            highIndex18 = highIndex18 + 1
                        End If
                    Case 19
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots19(lowIndex19)
                            lowIndex19 = lowIndex19 + 1
                        Else
                            .Counter2 = highSpots19(highIndex19)
                            highIndex19 = highIndex19 + 1
                        End If
                    Case 20
                        If ruinInfo.Length <= 5 Then
                            .Counter2 = lowSpots20(lowIndex20)
                            lowIndex20 = lowIndex20 + 1
                        Else
                            .Counter2 = highSpots20(highIndex20)
                            highIndex20 = highIndex20 + 1
                        End If
                End Select
            End With
            ' Keyed by ruin code, the key GetRuin and the blueprint step below look up.
            ruins.Add(ruin, "ID" & ruin.Counter0)
        Next

        ' Code lists per Length: Length s gets s, s + 9, ..., s + 171. These keys find the
        ' intended ruins only when ruin codes follow that layout; a missing key is skipped by the
        ' empty Catch.
        Dim star1Ids(19) As Integer
        Dim star2Ids(19) As Integer
        Dim star3Ids(19) As Integer
        Dim star4Ids(19) As Integer
        Dim star5Ids(19) As Integer
        Dim star6Ids(19) As Integer
        Dim star7Ids(19) As Integer
        Dim star8Ids(19) As Integer
        Dim star9Ids(19) As Integer
        Dim position As Integer
        position = 0
        Do
            star1Ids(position) = position * 9 + 1
            star2Ids(position) = position * 9 + 2
            star3Ids(position) = position * 9 + 3
            star4Ids(position) = position * 9 + 4
            star5Ids(position) = position * 9 + 5
            star6Ids(position) = position * 9 + 6
            star7Ids(position) = position * 9 + 7
            star8Ids(position) = position * 9 + 8
            star9Ids(position) = position * 9 + 9
            position = position + 1
        Loop Until position > 19
        Dim star1Shuffled() As Integer
        star1Shuffled = Helpers.ShuffleArray(star1Ids, seeds(69))
        Dim star2Shuffled() As Integer
        star2Shuffled = Helpers.ShuffleArray(star2Ids, seeds(70))
        Dim star3Shuffled() As Integer
        star3Shuffled = Helpers.ShuffleArray(star3Ids, seeds(60))
        Dim star4Shuffled() As Integer
        star4Shuffled = Helpers.ShuffleArray(star4Ids, seeds(61))
        Dim star5Shuffled() As Integer
        star5Shuffled = Helpers.ShuffleArray(star5Ids, seeds(62))
        Dim star6Shuffled() As Integer
        star6Shuffled = Helpers.ShuffleArray(star6Ids, seeds(68))
        Dim star7Shuffled() As Integer
        star7Shuffled = Helpers.ShuffleArray(star7Ids, seeds(66))
        Dim star8Shuffled() As Integer
        star8Shuffled = Helpers.ShuffleArray(star8Ids, seeds(67))
        Dim star9Shuffled() As Integer
        star9Shuffled = Helpers.ShuffleArray(star9Ids, seeds(63))
        Dim smallBlueprints() As Integer
        Dim mediumBlueprints() As Integer
        Dim largeBlueprints() As Integer
        ' Blueprint ids are split into 6–10, 11–20 and 21–30 and handed out in order. Lengths 1
        ' and 2 take 2 and 3 small ids; Lengths 3 to 6 take 2, 2, 3 and 3 medium ids; Lengths 7 to
        ' 9 take 3, 3 and 4 large ids. That makes 25 ruins in all, with each position of the three
        ' arrays used once.
        smallBlueprints = Helpers.ShuffleArray(Helpers.CreateSequence(6, 10), seeds(71))
        mediumBlueprints = Helpers.ShuffleArray(Helpers.CreateSequence(11, 20), seeds(64))
        largeBlueprints = Helpers.ShuffleArray(Helpers.CreateSequence(21, 30), seeds(65))
        Dim blueprintRuin As ExtendedSettings
        Dim index As Integer
        index = 0
        Do
            Try
                blueprintRuin = ruins("ID" & star1Shuffled(index))
                With blueprintRuin
                    ' Kind 3 marks a blueprint reward, which GetShipBlueprintRumor looks for and
                    ' GetRuinReport names through the ship type table.
                    .Counter3 = 3
                    .Counter4 = smallBlueprints(index)
                End With
            Catch ex As Exception
            End Try
            index = index + 1
        Loop Until index > 1
        index = 0
        Do
            Try
                blueprintRuin = ruins("ID" & star2Shuffled(index))
                With blueprintRuin
                    .Counter3 = 3
                    .Counter4 = smallBlueprints(index + 2)
                End With
            Catch ex As Exception
            End Try
            index = index + 1
        Loop Until index > 2
        index = 0
        Do
            Try
                blueprintRuin = ruins("ID" & star3Shuffled(index))
                With blueprintRuin
                    .Counter3 = 3
                    .Counter4 = mediumBlueprints(index)
                End With
            Catch ex As Exception
            End Try
            index = index + 1
        Loop Until index > 1
        index = 0
        Do
            Try
                blueprintRuin = ruins("ID" & star4Shuffled(index))
                With blueprintRuin
                    .Counter3 = 3
                    .Counter4 = mediumBlueprints(index + 2)
                End With
            Catch ex As Exception
            End Try
            index = index + 1
        Loop Until index > 1
        index = 0
        Do
            Try
                blueprintRuin = ruins("ID" & star5Shuffled(index))
                With blueprintRuin
                    .Counter3 = 3
                    .Counter4 = mediumBlueprints(index + 4)
                End With
            Catch ex As Exception
            End Try
            index = index + 1
        Loop Until index > 2
        index = 0
        Do
            Try
                blueprintRuin = ruins("ID" & star6Shuffled(index))
                With blueprintRuin
                    .Counter3 = 3
                    .Counter4 = mediumBlueprints(index + 7)
                End With
            Catch ex As Exception
            End Try
            index = index + 1
        Loop Until index > 2
        index = 0
        Do
            Try
                blueprintRuin = ruins("ID" & star7Shuffled(index))
                With blueprintRuin
                    .Counter3 = 3
                    .Counter4 = largeBlueprints(index)
                End With
            Catch ex As Exception
            End Try
            index = index + 1
        Loop Until index > 2
        index = 0
        Do
            Try
                blueprintRuin = ruins("ID" & star8Shuffled(index))
                With blueprintRuin
                    .Counter3 = 3
                    .Counter4 = largeBlueprints(index + 3)
                End With
            Catch ex As Exception
            End Try
            index = index + 1
        Loop Until index > 2
        index = 0
        Do
            Try
                blueprintRuin = ruins("ID" & star9Shuffled(index))
                With blueprintRuin
                    .Counter3 = 3
                    .Counter4 = largeBlueprints(index + 6)
                End With
            Catch ex As Exception
            End Try
            index = index + 1
        Loop Until index > 3

        ' Creates an empty entry for every place from 1 to 20 and good from 1 to 100, the pairs
        ' that AddVoyageProgress and CalcTradeVolume look up by key.
        Dim voyagePlace As Integer
        voyagePlace = 1
        Dim voyageGood As Integer
        Dim voyage As MixedSettings
        Do
            voyageGood = 1
            Do
                voyage = New MixedSettings("王国見聞録2")
                With voyage
                    .Counter0 = voyagePlace
                    .Counter1 = voyageGood
                End With
                voyages.Add(voyage, "ID" & voyagePlace & ":" & voyageGood)
                voyageGood = voyageGood + 1
            Loop Until voyageGood > 100
            voyagePlace = voyagePlace + 1
        Loop Until voyagePlace > 20
        ' Runs last so the allocation percents and village levels set above feed the first prices.
        UpdateListingPrices()
    End Sub

    ''' <summary>
    ''' The collections are created by the field initialisers, so only the two cells are built here,
    ''' and only the day counter gets a MaxValue.
    ''' </summary>
    Public Sub New()
        dayCounter = New Cell("王国見聞録2", 0, "")
        dayCounter.MaxValue = 99999999
        completedFlag = New Cell("王国見聞録2", 0, "")
    End Sub

    ''' <summary>
    ''' Selects the Attack filter in PickRecruitCandidate. The extra members are aliases sharing the
    ''' three values, so Item, Recipe and Companion behave exactly like Youth.
    ''' </summary>
    Public Enum CandidateGroup As Integer
        Youth = 1
        Twenties = 2
        Child = 3
        Item = Youth
        Recipe = Youth
        Companion = Youth
        遺物 = Twenties
        航海士 = Child
    End Enum

    ''' <summary>
    ''' The value stored in a promotion's Counter2: None is 0, Sale is 1 and Trend is 2, and the
    ''' remaining members are aliases of Sale or Trend. GetAdjustedGoodPrice tests for the number 1
    ''' directly.
    ''' </summary>
    Public Enum PromotionKind As Integer
        None = 0
        Sale = 1
        Trend = 2
        安売り = Sale
        安売り特産品 = Sale
        廃れ = Sale
        流行 = Trend
        流行特産品 = Trend
    End Enum
End Class
