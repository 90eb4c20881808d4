' Reads one encoded data file from the Data folder beside the executable and decodes it with a key
' supplied by the caller. The resulting text is split on semicolons into exactly 18 sections, one
' per game table. Each section goes to its own Load method, which breaks it into lines and parses
' each non-empty line into a record stored in a Collection field. Fourteen tables are keyed by the
' string "ID" plus a number taken from the parsed record, and the single-record getters rebuild
' that string from their id argument. The other four tables have no key. LoadGameData must run
' before any getter, or the getters see empty collections.
Option Explicit On
Option Strict On
Public Class GameDataLoader
    ''' <summary>
    ''' Each Collection is filled only by its matching Load method and lives as long as the loader.
    ''' The whole-table getters hand out these same instances, so a change made through one caller
    ''' is seen by every other caller and by the keyed lookups.
    ''' </summary>
    Private shipDefinitionRecords As New Collection
    Private skillRecords As New Collection
    Private questRecords As New Collection
    Private mapRecords As New Collection
    Private shipItemRecords As New Collection
    Private crewRecords As New Collection
    Private fleetRecords As New Collection
    Private ruinRecords As New Collection
    Private islandRecords As New Collection
    Private terrainRecords As New Collection
    Private itemEffectRecords As New Collection
    Private itemStatRecords As New Collection
    Private trophyRecords As New Collection
    Private goodRecords As New Collection
    Private zoneRecords As New Collection
    Private weaponRecords As New Collection
    Private levelRecords As New Collection
    Private gridPositionRecords As New Collection

    ''' <summary>
    ''' Returns True only when the file exists and the decoded text splits into exactly 18 sections.
    ''' Exceptions thrown inside the Load methods are not caught here and pass straight to the
    ''' caller, leaving the tables loaded before the failing one already filled. Nothing is cleared
    ''' first, and keyed tables reject a key already present. A second successful call on the same
    ''' instance therefore throws at the first keyed table.
    ''' </summary>
    Public Function LoadGameData(ByVal key As String) As Boolean
        Dim loaded As Boolean
        Dim path As String
        ' The path is built from the executable's folder, not the current working directory, so
        ' the result does not depend on how the program was started.
        path = Application.StartupPath & "\Data\krpe2gamedatatrial.yrt"
        ' A missing file leaves loaded False and skips all decoding and parsing, without showing
        ' any message.
        loaded = Screens.Archive.FileExists(path)
        If loaded = True Then
            Dim encrypted() As Byte = Screens.Archive.ReadFile(path)
            Dim sections() As String
            ' The key passed to LoadGameData is used only here, to turn the stored bytes into the
            ' bytes of the data text.
            Dim decoded() As Byte = Helpers.DecodeBytes(encrypted, key)
            ' The decoded bytes are read as UTF-16 little-endian text, two bytes per character.
            Dim text As String = System.Text.Encoding.Unicode.GetString(decoded, 0, decoded.Length)
            Dim dataText As String = text
            ' Semicolons separate tables, so no record line may itself contain one. A single extra
            ' semicolon anywhere gives 19 sections and the whole load is refused. For example,
            ' text "a;b" gives 2 sections and goes to the Else branch.
            sections = dataText.Split(";"c)
            ' The order of the calls below fixes which section feeds which table: section 0 holds
            ' ship definitions and section 17 holds grid positions, in the same order as the
            ' fields above.
            If sections.Length = 18 Then
                LoadShipDefinitionRecords(sections(0))
                LoadSkillRecords(sections(1))
                LoadQuestRecords(sections(2))
                LoadMapRecords(sections(3))
                LoadShipItemRecords(sections(4))
                LoadCrewRecords(sections(5))
                LoadFleetRecords(sections(6))
                LoadRuinRecords(sections(7))
                LoadIslandRecords(sections(8))
                LoadTerrainRecords(sections(9))
                LoadItemEffectRecords(sections(10))
                LoadItemStatRecords(sections(11))
                LoadTrophyRecords(sections(12))
                LoadGoodRecords(sections(13))
                LoadZoneRecords(sections(14))
                LoadWeaponRecords(sections(15))
                LoadLevelRecords(sections(16))
                LoadGridPositionRecords(sections(17))
            Else
                MsgBox("ゲームデータを正常に復号できませんでした")
                ' The file did exist, so loaded is True at this point and must be forced back to
                ' False after the message about failed decoding.
                loaded = False
            End If
        End If
        Return loaded
    End Function
    ''' <summary>
    ''' Every Load method follows this pattern. CRLF pairs are first collapsed to a lone CR, so
    ''' splitting on CR yields one element per line whether the section used CRLF or CR endings. A
    ''' bare LF is not a separator and stays inside its line. Empty elements, such as the one after
    ''' a trailing line break, are skipped. Example: "1,a" CRLF "2,b" CRLF becomes "1,a" CR "2,b"
    ''' CR, splits into "1,a", "2,b" and "", and yields two records.
    ''' </summary>
    Private Sub LoadShipDefinitionRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New ShipDefinition
                record.Parse(lines(i))
                ' The key is "ID" plus the parsed Id, so Id 12 gives "ID12", and GetShipDefinition
                ' builds the same string from its argument. A second row with the same Id makes
                ' Add throw and stops the whole load.
                shipDefinitionRecords.Add(record, "ID" & record.Id)
                ' Clearing the local only drops this variable's reference. The Collection still
                ' holds the record, and the next pass creates a fresh object.
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadSkillRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New ScoreTriple
                record.Parse(lines(i))
                ' Skill rows are stored without a key. They can be reached only by position or
                ' enumeration through GetBonusTable, in file order starting at index 1.
                skillRecords.Add(record)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadQuestRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New ItemSlot
                record.Parse(lines(i))
                ' Keyed by SlotIndex, which GetBonusSlot takes as its id.
                questRecords.Add(record, "ID" & record.SlotIndex)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadMapRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New RangeRecord
                record.Parse(lines(i))
                ' Map rows are the table read by GetItemCategory, looked up by the parsed Id.
                mapRecords.Add(record, "ID" & record.Id)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadShipItemRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New ItemRecord
                record.Parse(lines(i))
                ' Ship item rows are read back by GetShipItem through the parsed Id.
                shipItemRecords.Add(record, "ID" & record.Id)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadCrewRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New MixedRecord
                record.Parse(lines(i))
                ' Keyed by Code, which GetCrewInfo takes as its id.
                crewRecords.Add(record, "ID" & record.Code)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadFleetRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New Pair
                ' Pair is filled through ParseLine, while every other record type here is filled
                ' through Parse.
                record.ParseLine(lines(i))
                ' Keyed by Index, which GetFleetRecord takes as its id.
                fleetRecords.Add(record, "ID" & record.Index)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadRuinRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New ShortRecord
                record.Parse(lines(i))
                ' Keyed by Code, which GetRuinRecord takes as its id.
                ruinRecords.Add(record, "ID" & record.Code)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadIslandRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New PairRecord
                record.Parse(lines(i))
                ' Island rows serve GetPort and the three position aliases that call it, all keyed
                ' by the parsed Id.
                islandRecords.Add(record, "ID" & record.Id)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadTerrainRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New Ratings
                record.Parse(lines(i))
                ' Terrain rows have no key and are reachable only through GetRoutePoints.
                terrainRecords.Add(record)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadItemEffectRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New SingleRecord
                record.Parse(lines(i))
                ' Item effect rows are read back by GetEffect through the parsed Id.
                itemEffectRecords.Add(record, "ID" & record.Id)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadItemStatRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New UnitStats
                record.Parse(lines(i))
                ' Item stat rows serve GetItem and the five aliases that call it.
                itemStatRecords.Add(record, "ID" & record.Id)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadTrophyRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New NineFieldRecord
                record.Parse(lines(i))
                ' Keyed by Value1, which GetGrowthTable takes as its id. Two rows with the same
                ' Value1 throw while loading.
                trophyRecords.Add(record, "ID" & record.Value1)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadGoodRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New SegmentRecord
                record.Parse(lines(i))
                ' Keyed by Ordinal, which GetGood takes as its id.
                goodRecords.Add(record, "ID" & record.Ordinal)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadZoneRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New Coordinates
                record.Parse(lines(i))
                ' Zone rows have no key and are reachable only through GetUpgradeTable.
                zoneRecords.Add(record)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadWeaponRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New Triple
                record.Parse(lines(i))
                ' Weapon rows are keyed by each Triple's X value and read back by GetExchangeRate.
                ' Two rows sharing X collide on Add and stop the load.
                weaponRecords.Add(record, "ID" & record.X)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadLevelRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New Viewport
                record.Parse(lines(i))
                ' Level rows have no key and are reachable only through GetRewardTable.
                levelRecords.Add(record)
                record = Nothing
            End If
        Next
    End Sub
    Private Sub LoadGridPositionRecords(ByVal data As String)
        Dim normalized As String = data.Replace(vbCrLf, vbCr)
        Dim lines() As String
        lines = normalized.Split(CChar(vbCr))
        For i As Integer = 0 To lines.Count - 1
            If lines(i) <> "" Then
                Dim record As New GridPosition
                record.Parse(lines(i))
                ' Grid positions are keyed by X alone, so the line "3,4" is stored under "ID3" and
                ' a later "3,9" would throw on Add. Y plays no part in the key.
                gridPositionRecords.Add(record, "ID" & record.X)
                record = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' The whole-table getters return the field itself. Adding or removing items through the result
    ''' changes what every keyed lookup below sees.
    ''' </summary>
    Public Function GetShipDefinitions() As Collection
        Return shipDefinitionRecords
    End Function
    ''' <summary>
    ''' Returns the unkeyed skill rows, in file order.
    ''' </summary>
    Public Function GetBonusTable() As Collection
        Return skillRecords
    End Function
    Public Function GetQuestRecords() As Collection
        Return questRecords
    End Function
    Public Function GetMapRecords() As Collection
        Return mapRecords
    End Function
    Public Function GetItems() As Collection
        Return shipItemRecords
    End Function
    Public Function GetCrewList() As Collection
        Return crewRecords
    End Function
    Public Function GetFleetRecords() As Collection
        Return fleetRecords
    End Function
    Public Function GetRuinRecords() As Collection
        Return ruinRecords
    End Function
    Public Function GetIslands() As Collection
        Return islandRecords
    End Function
    ''' <summary>
    ''' Returns the unkeyed terrain rows.
    ''' </summary>
    Public Function GetRoutePoints() As Collection
        Return terrainRecords
    End Function
    Public Function GetItemEffectRecords() As Collection
        Return itemEffectRecords
    End Function
    Public Function GetItemStats() As Collection
        Return itemStatRecords
    End Function
    Public Function GetTrophyRecords() As Collection
        Return trophyRecords
    End Function
    Public Function GetGoodRecords() As Collection
        Return goodRecords
    End Function
    ''' <summary>
    ''' Returns the unkeyed zone rows.
    ''' </summary>
    Public Function GetUpgradeTable() As Collection
        Return zoneRecords
    End Function
    Public Function GetWeaponRecords() As Collection
        Return weaponRecords
    End Function
    ''' <summary>
    ''' Returns the unkeyed level rows.
    ''' </summary>
    Public Function GetRewardTable() As Collection
        Return levelRecords
    End Function
    Public Function GetGridPositionRecords() As Collection
        Return gridPositionRecords
    End Function

    ''' <summary>
    ''' Every single-record getter has this shape: it rebuilds the key "ID" &amp; id and indexes the
    ''' Collection by that string. A missing key makes the Collection throw, and the Catch turns
    ''' that, or a failed cast, into a freshly constructed default record. Callers therefore never
    ''' get Nothing, but they also cannot tell a missing row from a real one. Example: with no row
    ''' of Id 7, GetShipDefinition(7) returns New ShipDefinition.
    ''' </summary>
    Public Function GetShipDefinition(ByVal id As Integer) As ShipDefinition
        Dim record As ShipDefinition
        Try
            record = CType(shipDefinitionRecords("ID" & id), ShipDefinition)
        Catch
            record = New ShipDefinition
        End Try
        Return record
    End Function
    Public Function GetBonusSlot(ByVal id As Integer) As ItemSlot
        Dim record As ItemSlot
        Try
            record = CType(questRecords("ID" & id), ItemSlot)
        Catch
            record = New ItemSlot
        End Try
        Return record
    End Function
    ''' <summary>
    ''' Reads mapRecords, matching id against each RangeRecord's parsed Id.
    ''' </summary>
    Public Function GetItemCategory(ByVal id As Integer) As RangeRecord
        Dim record As RangeRecord
        Try
            record = CType(mapRecords("ID" & id), RangeRecord)
        Catch
            record = New RangeRecord
        End Try
        Return record
    End Function
    Public Function GetShipItem(ByVal id As Integer) As ItemRecord
        Dim record As ItemRecord
        Try
            record = CType(shipItemRecords("ID" & id), ItemRecord)
        Catch
            record = New ItemRecord
        End Try
        Return record
    End Function
    Public Function GetCrewInfo(ByVal id As Integer) As MixedRecord
        Dim record As MixedRecord
        Try
            record = CType(crewRecords("ID" & id), MixedRecord)
        Catch
            record = New MixedRecord
        End Try
        Return record
    End Function
    ''' <summary>
    ''' On a miss this returns a new Pair that ParseLine has never filled.
    ''' </summary>
    Public Function GetFleetRecord(ByVal id As Integer) As Pair
        Dim record As Pair
        Try
            record = CType(fleetRecords("ID" & id), Pair)
        Catch
            record = New Pair
        End Try
        Return record
    End Function
    Public Function GetRuinRecord(ByVal id As Integer) As ShortRecord
        Dim record As ShortRecord
        Try
            record = CType(ruinRecords("ID" & id), ShortRecord)
        Catch
            record = New ShortRecord
        End Try
        Return record
    End Function
    Public Function GetPort(ByVal id As Integer) As PairRecord
        Dim record As PairRecord
        Try
            record = CType(islandRecords("ID" & id), PairRecord)
        Catch
            record = New PairRecord
        End Try
        Return record
    End Function
    Public Function GetEffect(ByVal id As Integer) As SingleRecord
        Dim record As SingleRecord
        Try
            record = CType(itemEffectRecords("ID" & id), SingleRecord)
        Catch
            record = New SingleRecord
        End Try
        Return record
    End Function
    Public Function GetItem(ByVal id As Integer) As UnitStats
        Dim record As UnitStats
        Try
            record = CType(itemStatRecords("ID" & id), UnitStats)
        Catch
            record = New UnitStats
        End Try
        Return record
    End Function
    Public Function GetGrowthTable(ByVal id As Integer) As NineFieldRecord
        Dim record As NineFieldRecord
        Try
            record = CType(trophyRecords("ID" & id), NineFieldRecord)
        Catch
            record = New NineFieldRecord
        End Try
        Return record
    End Function
    Public Function GetGood(ByVal id As Integer) As SegmentRecord
        Dim record As SegmentRecord
        Try
            record = CType(goodRecords("ID" & id), SegmentRecord)
        Catch
            record = New SegmentRecord
        End Try
        Return record
    End Function
    ''' <summary>
    ''' Reads weaponRecords, so id here is matched against each Triple's X value.
    ''' </summary>
    Public Function GetExchangeRate(ByVal id As Integer) As Triple
        Dim record As Triple
        Try
            record = CType(weaponRecords("ID" & id), Triple)
        Catch
            record = New Triple
        End Try
        Return record
    End Function
    ''' <summary>
    ''' id is matched against X only, and the returned Y comes from the one row stored under that X.
    ''' </summary>
    Public Function GetGridPosition(ByVal id As Integer) As GridPosition
        Dim record As GridPosition
        Try
            record = CType(gridPositionRecords("ID" & id), GridPosition)
        Catch
            record = New GridPosition
        End Try
        Return record
    End Function

    ''' <summary>
    ''' The other names under which callers reach the tables above.
    ''' </summary>
    Public Function GetIslandKeys() As Collection
        ' Passes the island Collection straight through, so it is the same live object that
        ' GetIslands returns.
        Return GetIslands()
    End Function
    Public Function GetShip(ByVal id As Integer) As ShipDefinition
        Return GetShipDefinition(id)
    End Function
    Public Function GetMixedRecord(ByVal id As Integer) As MixedRecord
        Return GetCrewInfo(id)
    End Function
    Public Function GetRecord(ByVal id As Integer) As MixedRecord
        Return GetCrewInfo(id)
    End Function
    Public Function GetPosition(ByVal id As Integer) As PairRecord
        Return GetPort(id)
    End Function
    Public Function GetPortLocation(ByVal id As Integer) As PairRecord
        Return GetPort(id)
    End Function
    Public Function GetIslandPosition(ByVal id As Integer) As PairRecord
        Return GetPort(id)
    End Function
    ''' <summary>
    ''' Each UnitStats alias below reads itemStatRecords through GetItem and shares its
    ''' default-record fallback.
    ''' </summary>
    Public Function GetStage(ByVal id As Integer) As UnitStats
        Return GetItem(id)
    End Function
    Public Function GetUnit(ByVal id As Integer) As UnitStats
        Return GetItem(id)
    End Function
    Public Function GetUnitStats(ByVal id As Integer) As UnitStats
        Return GetItem(id)
    End Function
    Public Function GetCrewItem(ByVal id As Integer) As UnitStats
        Return GetItem(id)
    End Function
    Public Function GetGoods(ByVal id As Integer) As UnitStats
        Return GetItem(id)
    End Function
    ''' <summary>
    ''' Reads goodRecords through GetGood, keyed by each record's Ordinal.
    ''' </summary>
    Public Function GetSegment(ByVal id As Integer) As SegmentRecord
        Return GetGood(id)
    End Function
End Class
