''' <summary>
''' Holds the rival fleets, each a Nation keyed by "ID" plus its Wealth value, and builds, ages,
''' reports on and saves them. Generate or Load fills the collection, and both clear it first. Once
''' per season AgeFleets copies each fleet's Harvest into Rebels and zeroes Harvest, so the two Sum
''' methods read the current and previous figures. The counting and ranking methods bring in the
''' player through Screens.Calendar's current region index and pending gold. The row and list
''' builders turn fleets into display records using Screens.ShipItems and Screens.Islands.
''' CloseSeason and the Get-prefixed methods are one-line wrappers around the worker method just
''' above each.
''' </summary>
Public Class FleetRegistry
    ''' <summary>
    ''' Nations keyed "ID" &amp; Wealth, so FindById can look up a fleet by that number; adding a
    ''' second fleet with the same Wealth makes Collection.Add throw.
    ''' </summary>
    Private fleets As Collection = New Collection

    ''' <summary>
    ''' Runs once per season: each fleet's Harvest moves into Rebels and is reset, then its Tactics
    ''' may grow by one.
    ''' </summary>
    Public Sub AgeFleets()
        Dim entry As Nation
        Dim chance As Integer

        For Each entry In fleets
            With entry
                ' Rebels keeps last season's Harvest, which SumPreviousForGuild totals; the order
                ' matters, since zeroing Harvest first would store 0.
                .Rebels = .Harvest
                .Harvest = 0

                ' Only values below 99 can grow, and each step adds one, so this method caps
                ' Tactics at 99.
                If .Tactics < 99 Then

                    ' The chance shrinks as Tactics rises: Tactics 20 gives (110 - 20) \ 3 = 30
                    ' and Tactics 98 gives 12 \ 3 = 4; the fleet improves when the draw from
                    ' NextRandom(1, 100) is no greater than the chance.
                    chance = (110 - .Tactics) \ 3
                    If chance >= Helpers.NextRandom(1, 100) Then
                        .Tactics += 1
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Season-end entry point, which only ages the fleets.
    ''' </summary>
    Public Sub CloseSeason()
        AgeFleets()
    End Sub

    ''' <summary>
    ''' Randomly moves some fleets to other guilds and returns a text report: the number of changes,
    ''' then one line per region with its member count before and after. Counts come from
    ''' CountInGuild, so the player's own region adds one to its guild.
    ''' </summary>
    Public Function GuildChangeReport() As String
        Dim before() As Integer, fleetIds() As Integer, counts() As Integer, newGuilds() As Integer
        Dim report As String
        Dim attempts As Integer, changes As Integer
        ' Seed built from three game counters; every random draw below uses it with an offset of
        ' 0, 1 or 2, so the same counters give the seeded helpers the same inputs.
        Dim seed As Integer = Screens.Game.VoyageCount + Screens.Game.ActionPoints + Screens.Game.ShipCount
        Dim entry As Nation
        Dim oldGuild As Integer

        ' attempts draws a count in the 15 to 30 range; fleetIds shuffles the fleet numbers 1 to
        ' 200, and only its first attempts entries are tried; newGuilds holds one target guild
        ' from 0 to 4 for each attempt.
        attempts = Helpers.NextSeededRandom(15, 30, seed + 2)
        fleetIds = Helpers.CreateShuffledSequence(200, 1, 200, seed)
        newGuilds = Helpers.CreateShuffledSequence(attempts, 0, 4, seed + 1)
        ' counts is updated as fleets move, while before stays as the snapshot for the report.
        ReDim counts(4)
        ReDim before(4)
        changes = 0
        For i As Integer = 0 To 4
            counts(i) = CountInGuild(i)
            before(i) = counts(i)
        Next
        report = ""
        ' Attempt j looks for the fleet whose Wealth equals fleetIds(j); Exit For leaves the inner
        ' For Each once that fleet is handled, and a number with no fleet is skipped.
        For j As Integer = 0 To attempts - 1
            For Each entry In fleets
                With entry
                    If .Wealth = fleetIds(j) Then
                        ' A guild at 10 members or fewer, player included, keeps this fleet and
                        ' the move is skipped; the test uses counts already changed by earlier
                        ' moves.
                        If counts(.Province) <= 10 Then
                            Exit For
                        End If
                        oldGuild = .Province
                        .Province = newGuilds(j)
                        ' Drawing the fleet's current guild counts as no change. Example: guild 2
                        ' has 12 members and fleet 57 is drawn with newGuilds(j) = 4, giving
                        ' counts(2) = 11, counts(4) one higher and changes = 1.
                        If oldGuild <> .Province Then
                            changes += 1
                            counts(oldGuild) -= 1
                            counts(.Province) += 1
                        End If
                        Exit For
                    End If
                End With
            Next
        Next
        ' Replaces the empty string set earlier; the report starts with the change count followed
        ' by a fixed message.
        report = CStr(changes) & "船団がギルドを変更しました"
        ' Each region line reads name, old count, arrow, new count; guild index k is cast to
        ' GuildManager.RegionId, so guild numbers and RegionId values must line up.
        For k As Integer = 0 To 4
            report = report & vbCrLf & Screens.Calendar.GetRegionName(CType(k, GuildManager.RegionId)) & " " & CStr(before(k)) & " ⇒ " & CStr(counts(k))
        Next
        Return report
    End Function
    Public Function GetSeasonSummary() As String
        Return GuildChangeReport()
    End Function

    ''' <summary>
    ''' Total Harvest of the guild's fleets, plus the player's pending gold when the player's
    ''' current region is this guild; a guild with no fleets returns 0 or just the player's amount.
    ''' </summary>
    Public Function SumOfGuild(guild As Integer) As Integer
        Dim total As Integer = 0
        Dim entry As Nation

        For Each entry In fleets
            With entry
                If .Province = guild Then
                    total += .Harvest
                End If
            End With
        Next
        If Screens.Calendar.GetCurrentRegionIndex() = guild Then
            total += Screens.Calendar.GetCurrentPendingGold()
        End If
        Return total
    End Function
    Public Function GetRegularMaxStability(guild As Integer) As Integer
        Return SumOfGuild(guild)
    End Function

    ''' <summary>
    ''' Totals Rebels, which AgeFleets filled with each fleet's Harvest from before the reset, so
    ''' this is the guild's previous-season figure; unlike SumOfGuild it leaves the player out.
    ''' </summary>
    Public Function SumPreviousForGuild(guild As Integer) As Integer
        Dim total As Integer = 0
        Dim entry As Nation

        For Each entry In fleets
            With entry
                If .Province = guild Then
                    total += .Rebels
                End If
            End With
        Next
        Return total
    End Function
    Public Function GetRegularProfit(guild As Integer) As Integer
        Return SumPreviousForGuild(guild)
    End Function

    ''' <summary>
    ''' Lists the ships of the fleet whose Wealth equals fleetId, one RecordEntry per filled slot;
    ''' an unknown id gives an empty collection.
    ''' </summary>
    Public Function BuildShipList(fleetId As Integer) As Collection
        Dim list As Collection = New Collection

        For Each entry As Nation In fleets
            Dim slot As Integer
            Dim record As RecordEntry
            Dim pairInfo As Pair
            Dim ship As ShipDefinition

            With entry
                If .Wealth = fleetId Then
                    For slot = 1 To 6
                        ' Slots are read in order and the first empty primary slot ends the list,
                        ' so ships after a gap are not shown.
                        If .GetPrimaryStat(slot) <= 0 Then
                            Exit For
                        End If
                        ship = Screens.ShipItems.GetShipDefinition(.GetPrimaryStat(slot))
                        pairInfo = Screens.ShipItems.GetFleetRecord(fleetId)
                        record = New RecordEntry
                        record.Title = CStr(slot) & "番艦"
                        record.Summary = ship.Name
                        record.Rank = .GetQuaternaryStat(slot)
                        ' Cargo fields are filled only when the slot holds goods; otherwise
                        ' Category, Weight and Cost keep their RecordEntry defaults. Cost comes
                        ' from CalcTradeVolume for that good at the fleet's NationId.
                        If .GetSecondaryStat(slot) > 0 Then
                            record.Category = Screens.Islands.GetGoodName(.GetSecondaryStat(slot))
                            record.Weight = .GetTertiaryStat(slot)
                            record.Cost = Screens.Islands.CalcTradeVolume(.GetSecondaryStat(slot), .NationId, True)
                        End If
                        list.Add(record)
                    Next
                    ' The search stops at the first fleet whose Wealth matches.
                    Exit For
                End If
            End With
        Next
        Return list
    End Function
    Public Function GetRivalFleet(fleetId As Integer) As Collection
        Return BuildShipList(fleetId)
    End Function

    ''' <summary>
    ''' Number of fleets in the guild, plus one when the player's current region is this guild, so
    ''' the player counts as a member.
    ''' </summary>
    Public Function CountInGuild(guild As Integer) As Integer
        Dim total As Integer = 0
        Dim entry As Nation

        For Each entry In fleets
            With entry
                If .Province = guild Then
                    total += 1
                End If
            End With
        Next
        If Screens.Calendar.GetCurrentRegionIndex() = guild Then
            total += 1
        End If
        Return total
    End Function
    Public Function GetRegularShipCount(guild As Integer) As Integer
        Return CountInGuild(guild)
    End Function

    ''' <summary>
    ''' Player's overall rank by Harvest: it starts at 1 and adds one for each fleet whose Harvest
    ''' exceeds the player's pending gold. With three fleets above, the rank is 4; a fleet with
    ''' exactly equal Harvest does not push the player down.
    ''' </summary>
    Public Function CountAboveThreshold() As Integer
        Dim rank As Integer = 1
        Dim threshold As Integer = Screens.Calendar.GetCurrentPendingGold()
        Dim entry As Nation

        For Each entry In fleets
            With entry
                If .Harvest > threshold Then
                    rank += 1
                End If
            End With
        Next
        Return rank
    End Function
    Public Function GetTotalRank() As Integer
        Return CountAboveThreshold()
    End Function

    ''' <summary>
    ''' Same ranking limited to fleets in the player's current region, so the result runs from 1 up
    ''' to that guild's fleet count plus one.
    ''' </summary>
    Public Function CountInGuildAbove() As Integer
        Dim rank As Integer = 1
        Dim threshold As Integer = Screens.Calendar.GetCurrentPendingGold()
        Dim guild As Integer = Screens.Calendar.GetCurrentRegionIndex()
        Dim entry As Nation

        For Each entry In fleets
            With entry
                If .Province = guild AndAlso .Harvest > threshold Then
                    rank += 1
                End If
            End With
        Next
        Return rank
    End Function
    Public Function GetGuildRank() As Integer
        Return CountInGuildAbove()
    End Function

    ''' <summary>
    ''' Builds one display row per fleet with six columns: fleet label, guild region name, place
    ''' name, Harvest, Tactics and Wealth, which serves as the fleet's id.
    ''' </summary>
    Public Function BuildFleetRows() As ArrayList
        Dim rows As ArrayList = New ArrayList
        Dim entry As Nation
        Dim row As CaptainRecord
        Dim pairInfo As Pair

        For Each entry In fleets
            With entry
                row = New CaptainRecord(5)
                pairInfo = Screens.ShipItems.GetFleetRecord(.Wealth)
                row.SetText(0, pairInfo.Label)
                row.SetText(1, Screens.Calendar.GetRegionName(CType(.Province, GuildManager.RegionId)))
                row.SetText(2, Screens.Islands.GetPlaceName(.NationId))
                row.SetText(3, CStr(.Harvest))
                row.SetText(4, CStr(.Tactics))
                row.SetText(5, CStr(.Wealth))
                rows.Add(row)
            End With
        Next
        Return rows
    End Function
    Public Function GetRivalRows() As ArrayList
        Return BuildFleetRows()
    End Function

    ''' <summary>
    ''' Builds one row per cargo slot across all fleets: good name, category name from the good's
    ''' Depth, quantity, fleet label, island name and good id. Unlike BuildShipList, all six slots
    ''' are checked, so an empty slot does not stop the scan.
    ''' </summary>
    Public Function BuildShipRows() As ArrayList
        Dim rows As ArrayList = New ArrayList
        Dim entry As Nation
        Dim pairInfo As Pair
        Dim islandName As String
        Dim slot As Integer
        Dim row As CaptainRecord
        Dim segment As SegmentRecord

        For Each entry In fleets
            With entry
                ' The fleet label and island name are looked up once per fleet and reused for each
                ' of its cargo rows.
                pairInfo = Screens.ShipItems.GetFleetRecord(.Wealth)
                islandName = Screens.Islands.GetPlaceName(.NationId)
                For slot = 1 To 6
                    If .GetSecondaryStat(slot) > 0 Then
                        segment = Screens.ShipItems.GetGood(.GetSecondaryStat(slot))
                        row = New CaptainRecord(5)
                        row.SetText(0, Screens.Islands.GetGoodName(.GetSecondaryStat(slot)))
                        row.SetText(1, Screens.Islands.GetGoodCategoryName(segment.Depth))
                        row.SetText(2, CStr(.GetTertiaryStat(slot)))
                        row.SetText(3, pairInfo.Label)
                        row.SetText(4, islandName)
                        row.SetText(5, CStr(.GetSecondaryStat(slot)))
                        rows.Add(row)
                    End If
                Next
            End With
        Next
        Return rows
    End Function
    Public Function GetCargoRows() As ArrayList
        Return BuildShipRows()
    End Function

    ''' <summary>
    ''' Looks up a fleet by Wealth through the collection key. A missing key makes Collection throw,
    ''' and a new blank Nation is returned instead; it is not added to the registry, so changes to
    ''' it are not kept.
    ''' </summary>
    Public Function FindById(id As Integer) As Nation
        Dim result As Nation

        Try
            result = CType(fleets("ID" & CStr(id)), Nation)
        Catch ex As Exception
            result = New Nation("王国見聞録2")
        End Try
        Return result
    End Function
    Public Function GetNation(id As Integer) As Nation
        Return FindById(id)
    End Function

    Private Sub Clear()
        fleets.Clear()
    End Sub

    ''' <summary>
    ''' Writes each fleet's own Serialize text followed by a colon, then drops the trailing colon;
    ''' Load reads this format back.
    ''' </summary>
    Public Function Serialize() As String
        Dim parts(0) As String
        Dim result As String
        Dim entry As Nation

        For Each entry In fleets
            With entry
                parts(0) = parts(0) & .Serialize() & ":"
            End With
        Next
        parts(0) = Helpers.TrimLastChar(parts(0))
        ' parts has one element, so Join adds no slash and returns that string unchanged; Load
        ' still splits on "/" and reads only the first group.
        result = Join(parts, "/")
        Return result
    End Function

    ''' <summary>
    ''' Rebuilds the registry from Serialize output, clearing it first; each colon-separated record
    ''' becomes a Nation keyed by its Wealth.
    ''' </summary>
    Public Sub Load(data As String)
        Clear()
        Dim groups() As String, records() As String
        Dim entry As Nation
        Dim i As Integer

        groups = data.Split("/"c)
        ' An empty first group means no fleets, and the registry stays empty.
        If groups(0) <> "" Then
            records = groups(0).Split(":"c)
            For i = 0 To records.Length - 1
                entry = New Nation("王国見聞録2", records(i))
                fleets.Add(entry, "ID" & CStr(entry.Wealth))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the rival fleets from the ShipItems fleet records, with everything derived from seed
    ''' and with targetGuild given 40 members. Each record's Index, from 1 to 200, picks that
    ''' fleet's guild, NationId, level, Tactics bonus and ship seed from the shuffled arrays.
    ''' </summary>
    Public Sub Generate(seed As Integer, targetGuild As Integer)
        Clear()
        Dim guilds() As Integer, guildSizes() As Integer, tacticBonus() As Integer, nationIds() As Integer
        ' One seed per fleet, used below to draw that fleet's ship ids.
        Dim fleetSeeds() As Integer = Helpers.CreateShuffledSequence(200, 1, 10000000, seed)
        Dim levels() As Integer
        Dim index As Integer
        Dim catalog As Collection = Screens.ShipItems.GetFleetRecords()
        Dim temp As Integer
        Dim shipIds() As Integer
        Dim entry As Nation
        Dim pairInfo As Pair
        Dim ship As ShipDefinition
        Dim minArmor As Integer, slot As Integer

        ReDim guilds(199)
        ' Guild sizes 20, 30, 40, 50 and 60, which add up to the 200 entries in guilds.
        ReDim guildSizes(4)
        For i As Integer = 1 To 5
            guildSizes(i - 1) = i * 10 + 10
        Next
        guildSizes = Helpers.ShuffleArray(guildSizes, seed)
        ' Swaps sizes so that targetGuild gets 40, with no swap if it already has 40. Example:
        ' sizes 50, 40, 20, 60, 30 with targetGuild 3 become 50, 60, 20, 40, 30.
        For g As Integer = 0 To 4
            If guildSizes(g) = 40 AndAlso targetGuild <> g Then
                temp = guildSizes(targetGuild)
                guildSizes(targetGuild) = 40
                guildSizes(g) = temp
                Exit For
            End If
        Next
        index = 0
        ' Writes each guild number as many times as its size and then shuffles, so exactly that
        ' many fleets land in each guild.
        For g As Integer = 0 To 4
            For k As Integer = 0 To guildSizes(g) - 1
                guilds(index) = g
                index += 1
            Next
        Next
        guilds = Helpers.ShuffleArray(guilds, seed)
        ' Level pool of 55 fleets at 3, 40 at 4, 30 at 5, 25 at 6, 20 at 7, 15 at 8, 10 at 9 and 5
        ' at 10, totalling 200, shuffled with seed + 1.
        ReDim levels(199)
        For i As Integer = 0 To 54
            levels(i) = 3
        Next
        For i As Integer = 55 To 94
            levels(i) = 4
        Next
        For i As Integer = 95 To 124
            levels(i) = 5
        Next
        For i As Integer = 125 To 149
            levels(i) = 6
        Next
        For i As Integer = 150 To 169
            levels(i) = 7
        Next
        For i As Integer = 170 To 184
            levels(i) = 8
        Next
        For i As Integer = 185 To 194
            levels(i) = 9
        Next
        For i As Integer = 195 To 199
            levels(i) = 10
        Next
        levels = Helpers.ShuffleArray(levels, seed + 1)
        ' NationId pool of 200 values in the 1 to 20 range, reshuffled with seed + 2; tacticBonus
        ' holds 200 values in the 1 to 10 range.
        nationIds = Helpers.ShuffleArray(Helpers.CreateRandomArray(200, 1, 20, seed), seed + 2)
        tacticBonus = Helpers.CreateShuffledSequence(200, 1, 10, seed + 3)

        For Each pairInfo In catalog
            entry = New Nation("王国見聞録2")
            ' Ten ship ids in the 1 to 5 range from this fleet's own seed; the level below adds 0,
            ' 5, 10 or 15 to shift them to higher ship ids.
            shipIds = Helpers.CreateShuffledSequence(10, 1, 5, fleetSeeds(pairInfo.Index - 1))
            With entry
                ' Wealth holds the record's Index and later becomes the collection key, so Index
                ' must run from 1 to 200 to index the arrays and must not repeat.
                .Wealth = pairInfo.Index
                .Province = guilds(.Wealth - 1)
                .NationId = nationIds(.Wealth - 1)
                ' Scouting records the fleet's level, from 3 to 10.
                .Scouting = levels(.Wealth - 1)
                ' Level sets how many slots are filled and how strong they are. Levels 3, 4 and 5
                ' fill three, four and five slots; level 6 fills five and raises the first two by
                ' 5; levels 7 to 10 fill six, with raises of up to 15. Tactics is 10, 15, 20, 25,
                ' 30, 40, 50 or 60 plus the bonus. Each ship id field is paired with a field
                ' holding that ship's Firepower.
                Select Case levels(.Wealth - 1)
                    Case 3
                        .Tactics = 10 + tacticBonus(.Wealth - 1)
                        .Prestige = shipIds(0)
                        ship = Screens.ShipItems.GetShipDefinition(.Prestige)
                        .Priests = ship.Firepower
                        .Population = shipIds(1)
                        ship = Screens.ShipItems.GetShipDefinition(.Population)
                        .Scholars = ship.Firepower
                        .Soldiers = shipIds(2)
                        ship = Screens.ShipItems.GetShipDefinition(.Soldiers)
                        .Nobles = ship.Firepower
                    Case 4
                        .Tactics = 15 + tacticBonus(.Wealth - 1)
                        .Prestige = shipIds(0)
                        ship = Screens.ShipItems.GetShipDefinition(.Prestige)
                        .Priests = ship.Firepower
                        .Population = shipIds(1)
                        ship = Screens.ShipItems.GetShipDefinition(.Population)
                        .Scholars = ship.Firepower
                        .Soldiers = shipIds(2)
                        ship = Screens.ShipItems.GetShipDefinition(.Soldiers)
                        .Nobles = ship.Firepower
                        .Morale = shipIds(3)
                        ship = Screens.ShipItems.GetShipDefinition(.Morale)
                        .Farmers = ship.Firepower
                    Case 5
                        .Tactics = 20 + tacticBonus(.Wealth - 1)
                        .Prestige = shipIds(0)
                        ship = Screens.ShipItems.GetShipDefinition(.Prestige)
                        .Priests = ship.Firepower
                        .Population = shipIds(1)
                        ship = Screens.ShipItems.GetShipDefinition(.Population)
                        .Scholars = ship.Firepower
                        .Soldiers = shipIds(2)
                        ship = Screens.ShipItems.GetShipDefinition(.Soldiers)
                        .Nobles = ship.Firepower
                        .Morale = shipIds(3)
                        ship = Screens.ShipItems.GetShipDefinition(.Morale)
                        .Farmers = ship.Firepower
                        .Food = shipIds(4)
                        ship = Screens.ShipItems.GetShipDefinition(.Food)
                        .Miners = ship.Firepower
                    Case 6
                        .Tactics = 25 + tacticBonus(.Wealth - 1)
                        ' Example: level 6 with shipIds(0) = 3 stores Prestige = 8 and Priests =
                        ' the Firepower of ship definition 8.
                        .Prestige = shipIds(0) + 5
                        ship = Screens.ShipItems.GetShipDefinition(.Prestige)
                        .Priests = ship.Firepower
                        .Population = shipIds(1) + 5
                        ship = Screens.ShipItems.GetShipDefinition(.Population)
                        .Scholars = ship.Firepower
                        .Soldiers = shipIds(2)
                        ship = Screens.ShipItems.GetShipDefinition(.Soldiers)
                        .Nobles = ship.Firepower
                        .Morale = shipIds(3)
                        ship = Screens.ShipItems.GetShipDefinition(.Morale)
                        .Farmers = ship.Firepower
                        .Food = shipIds(4)
                        ship = Screens.ShipItems.GetShipDefinition(.Food)
                        .Miners = ship.Firepower
                    Case 7
                        .Tactics = 30 + tacticBonus(.Wealth - 1)
                        .Prestige = shipIds(0) + 5
                        ship = Screens.ShipItems.GetShipDefinition(.Prestige)
                        .Priests = ship.Firepower
                        .Population = shipIds(1) + 5
                        ship = Screens.ShipItems.GetShipDefinition(.Population)
                        .Scholars = ship.Firepower
                        .Soldiers = shipIds(2) + 5
                        ship = Screens.ShipItems.GetShipDefinition(.Soldiers)
                        .Nobles = ship.Firepower
                        .Morale = shipIds(3) + 5
                        ship = Screens.ShipItems.GetShipDefinition(.Morale)
                        .Farmers = ship.Firepower
                        .Food = shipIds(4) + 5
                        ship = Screens.ShipItems.GetShipDefinition(.Food)
                        .Miners = ship.Firepower
                        .Rations = shipIds(5) + 5
                        ship = Screens.ShipItems.GetShipDefinition(.Rations)
                        .Alliances = ship.Firepower
                    Case 8
                        .Tactics = 40 + tacticBonus(.Wealth - 1)
                        .Prestige = shipIds(0) + 10
                        ship = Screens.ShipItems.GetShipDefinition(.Prestige)
                        .Priests = ship.Firepower
                        .Population = shipIds(1) + 10
                        ship = Screens.ShipItems.GetShipDefinition(.Population)
                        .Scholars = ship.Firepower
                        .Soldiers = shipIds(2) + 10
                        ship = Screens.ShipItems.GetShipDefinition(.Soldiers)
                        .Nobles = ship.Firepower
                        .Morale = shipIds(3) + 5
                        ship = Screens.ShipItems.GetShipDefinition(.Morale)
                        .Farmers = ship.Firepower
                        .Food = shipIds(4) + 5
                        ship = Screens.ShipItems.GetShipDefinition(.Food)
                        .Miners = ship.Firepower
                        .Rations = shipIds(5) + 5
                        ship = Screens.ShipItems.GetShipDefinition(.Rations)
                        .Alliances = ship.Firepower
                    Case 9
                        .Tactics = 50 + tacticBonus(.Wealth - 1)
                        .Prestige = shipIds(0) + 15
                        ship = Screens.ShipItems.GetShipDefinition(.Prestige)
                        .Priests = ship.Firepower
                        .Population = shipIds(1) + 15
                        ship = Screens.ShipItems.GetShipDefinition(.Population)
                        .Scholars = ship.Firepower
                        .Soldiers = shipIds(2) + 10
                        ship = Screens.ShipItems.GetShipDefinition(.Soldiers)
                        .Nobles = ship.Firepower
                        .Morale = shipIds(3) + 10
                        ship = Screens.ShipItems.GetShipDefinition(.Morale)
                        .Farmers = ship.Firepower
                        .Food = shipIds(4) + 10
                        ship = Screens.ShipItems.GetShipDefinition(.Food)
                        .Miners = ship.Firepower
                        .Rations = shipIds(5) + 10
                        ship = Screens.ShipItems.GetShipDefinition(.Rations)
                        .Alliances = ship.Firepower
                    Case 10
                        .Tactics = 60 + tacticBonus(.Wealth - 1)
                        .Prestige = shipIds(0) + 15
                        ship = Screens.ShipItems.GetShipDefinition(.Prestige)
                        .Priests = ship.Firepower
                        .Population = shipIds(1) + 15
                        ship = Screens.ShipItems.GetShipDefinition(.Population)
                        .Scholars = ship.Firepower
                        .Soldiers = shipIds(2) + 15
                        ship = Screens.ShipItems.GetShipDefinition(.Soldiers)
                        .Nobles = ship.Firepower
                        .Morale = shipIds(3) + 15
                        ship = Screens.ShipItems.GetShipDefinition(.Morale)
                        .Farmers = ship.Firepower
                        .Food = shipIds(4) + 15
                        ship = Screens.ShipItems.GetShipDefinition(.Food)
                        .Miners = ship.Firepower
                        .Rations = shipIds(5) + 15
                        ship = Screens.ShipItems.GetShipDefinition(.Rations)
                        .Alliances = ship.Firepower
                End Select
                ' Defenders is the lowest Armor among the fleet's filled slots; 0 marks that no
                ' slot has been read yet, so a fleet with no filled slot gets 0.
                minArmor = 0
                For slot = 1 To 6
                    If .GetPrimaryStat(slot) > 0 Then
                        ship = Screens.ShipItems.GetShipDefinition(.GetPrimaryStat(slot))
                        If minArmor = 0 OrElse minArmor > ship.Armor Then
                            minArmor = ship.Armor
                        End If
                    End If
                Next
                .Defenders = minArmor
            End With
            ' Added under the same "ID" & Wealth key that FindById and Load use.
            fleets.Add(entry, "ID" & CStr(entry.Wealth))
        Next
    End Sub
End Class
