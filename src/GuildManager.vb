Partial Public Class GuildManager
    ''' <summary>
    ''' Territory records, one SixteenCounterStore per territory, keyed "ID" plus the territory
    ''' index 0 to 4. Counter04 holds that same index. Counter01 holds spendable guild points.
    ''' Counter07 holds profit not yet settled. Counter15 and Counter16 hold the best and the last
    ''' settled profit. Counter11 holds the best rank.
    ''' </summary>
    Private 依頼達成回数 As Collection
    ''' <summary>
    ''' Accepted requests as EightCounterStore records, keyed "ID" plus Counter01. Counter02 is the
    ''' RequestKind, Counter03 the destination region, Counter04 the reward, Counter05 a specialty
    ''' id, Counter06 the countdown, Counter07 the progress and Counter08 a target amount or pirate
    ''' id.
    ''' </summary>
    Private 依頼データ As Collection
    ''' <summary>
    ''' Requests on offer but not yet accepted, using the same record layout and key scheme as
    ''' 依頼データ. GenerateOffers rebuilds this collection and ActivateOffer moves entries out of it.
    ''' </summary>
    Private 公開依頼データ As Collection
    ''' <summary>
    ''' Five territory names; position i is territory i and the RegionId value i.
    ''' </summary>
    Private 国名 As String()
    ''' <summary>
    ''' Holds the current territory index. Every "ID" &amp; GetValue lookup into 依頼達成回数 reads it, so
    ''' changing it redirects points, profit and the per-territory counters to another territory.
    ''' </summary>
    Private 最終更新時刻 As Counter
    ''' <summary>
    ''' Increased by one on each AdvanceTurn and reported by GetCurrentDay. It also drives
    ''' GetDiscountRate, and 常駐データクリア resets it to 0.
    ''' </summary>
    Private 依頼番号 As Counter

    ''' <summary>
    ''' Scans the territories for the first one whose Counter04 equals 地域ID and returns its
    ''' Counter16, the profit SettleProfit last moved out of Counter07. Returns 0 when no territory
    ''' matches, for example for an index outside 0 to 4.
    ''' </summary>
    Public Function GetLastProfit(ByVal 地域ID As Integer) As Integer
        Dim 回数 As Integer = 0
        For Each record As SixteenCounterStore In 依頼達成回数
            With record
                If .Counter04 = 地域ID Then
                    回数 = .Counter16
                    Exit For
                End If
            End With
        Next record

        Return 回数
    End Function

    ''' <summary>
    ''' Closes a profit period for every territory. Counter07 is copied to Counter16, the season
    ''' best in Counter15 is raised when Counter07 is larger, and Counter07 is then zeroed. Only the
    ''' current territory feeds the returned message, so the result is "" when 最終更新時刻 matches no
    ''' territory.
    ''' </summary>
    Public Function SettleProfit() As String
        Dim メッセージ As String = ""
        For Each record As SixteenCounterStore In 依頼達成回数
            With record
                If .Counter04 = 最終更新時刻.GetValue Then
                    メッセージ = .Counter07 & "GP獲得しました"
                End If
                ' The best is compared before Counter07 is cleared on the next lines; moving the
                ' reset above this check would leave the best unchanged. Example: Counter15 = 300
                ' and Counter07 = 450 gives best 450, Counter16 450 and Counter07 0.
                If .Counter15 < .Counter07 Then
                    .Counter15 = .Counter07
                    If .Counter04 = 最終更新時刻.GetValue Then
                        メッセージ &= "(シーズンベスト更新)"
                    End If
                End If
                .Counter16 = .Counter07
                .Counter07 = 0
            End With
        Next record

        Return メッセージ
    End Function

    ''' <summary>
    ''' Maps territory index 0 to 4 to a fixed id, using the same values StartNewGame stores in
    ''' Counter09 ({6, 7, 11, 13, 9}). Any other index falls back to 1. Keep the two lists in step.
    ''' </summary>
    Public Function GetBaseItemId(ByVal 地域ID As Integer) As Integer
        Dim 品目ID As Integer = 1
        Select Case 地域ID
            Case 0
                品目ID = 6
            Case 1
                品目ID = 7
            Case 2
                品目ID = 11
            Case 3
                品目ID = 13
            Case 4
                品目ID = 9
        End Select
        Return 品目ID
    End Function

    ''' <summary>
    ''' Delegates to GetBaseItemId, so it returns the same per-territory id.
    ''' </summary>
    Public Function GetRival(ByVal 地域ID As Integer) As Integer
        Return GetBaseItemId(地域ID)
    End Function

    ''' <summary>
    ''' Indexes 国名 directly. An id outside RegionOne to RegionFive raises IndexOutOfRangeException
    ''' rather than returning a default.
    ''' </summary>
    Public Function GetRegionName(ByVal id As RegionId) As String
        Dim 国名文字列 As String = 国名(id)
        Return 国名文字列
    End Function

    ''' <summary>
    ''' Same scan as GetLastProfit, but reads the season best in Counter15; returns 0 when no
    ''' territory matches.
    ''' </summary>
    Public Function GetBestProfit(ByVal id As RegionId) As Integer
        Dim 回数 As Integer = 0
        For Each record As SixteenCounterStore In 依頼達成回数
            With record
                If .Counter04 = id Then
                    回数 = .Counter15
                    Exit For
                End If
            End With
        Next record

        Return 回数
    End Function

    ''' <summary>
    ''' Returns Counter08, which UpdateCurrentTerritory raises together with the guild points.
    ''' SpendGuildPoints never lowers it, so it grows with points earned, not with the balance.
    ''' </summary>
    Public Function GetRegionLevel(ByVal id As RegionId) As Integer
        Dim 回数 As Integer = 0
        For Each record As SixteenCounterStore In 依頼達成回数
            With record
                If .Counter04 = id Then
                    回数 = .Counter08
                    Exit For
                End If
            End With
        Next record

        Return 回数
    End Function

    ''' <summary>
    ''' Builds one row for every territory except the current one, filling items 0 through 5. Column
    ''' 5 carries Counter04, so a caller selecting a row can recover the territory index. Columns 3
    ''' and 4 come from Screens.Crew for that same index.
    ''' </summary>
    Public Function BuildRegionRows() As ArrayList
        Dim リスト表示用 As New ArrayList

        For Each record As SixteenCounterStore In 依頼達成回数
            With record
                ' Excluding the current territory means five stored territories normally yield
                ' four rows.
                If .Counter04 <> 最終更新時刻.GetValue Then
                    Dim データ As New CrewRow(5)
                    データ.SetItem(0, 0)
                    データ.SetItem(1, 国名(.Counter04))
                    データ.SetItem(2, Screens.Islands.GetKindName(.Counter09))
                    データ.SetItem(3, Screens.Crew.GetRegularShipCount(.Counter04))
                    データ.SetItem(4, Screens.Crew.GetRegularMaxStability(.Counter04))
                    データ.SetItem(5, .Counter04)
                    リスト表示用.Add(データ)
                End If
            End With
        Next record

        Return リスト表示用
    End Function

    ''' <summary>
    ''' Each branch compares GetGuildPoints with the total cost before it grants anything and
    ''' charges the amount it checked. On a shortage nothing changes and the shortage message is
    ''' returned. ExchangeKind.Unused has no branch, so it returns "".
    ''' </summary>
    Public Function Exchange(ByVal 種類 As ExchangeKind, ByVal 番号 As Integer, ByVal 数 As Integer) As String
        Dim メッセージ As String = ""
        Dim レート As Triple
        Select Case 種類
            ' For the rate-based kinds, GetExchangeRate(番号) gives the cost per unit in Y and the
            ' amount per unit in Z. Example: Y = 1000, Z = 750 and 数 = 3 needs 3000 points and
            ' grants 2250 gold.
            Case ExchangeKind.Gold
                レート = Screens.ShipItems.GetExchangeRate(番号)
                If GetGuildPoints() >= レート.Y * 数 Then
                    Screens.Game.AddGold(レート.Z * 数)
                    SpendGuildPoints(レート.Y * 数)
                    メッセージ = "金貨" & レート.Z * 数 & "枚と交換しました"
                Else
                    メッセージ = "ギルドポイントが不足しているため、交換を中止しました"
                End If
            ' Same rate rules as gold, but the Z total goes to materials.
            Case ExchangeKind.Materials
                レート = Screens.ShipItems.GetExchangeRate(番号)
                If GetGuildPoints() >= レート.Y * 数 Then
                    Screens.Game.AddMaterials(レート.Z * 数)
                    SpendGuildPoints(レート.Y * 数)
                    メッセージ = "資材" & レート.Z * 数 & "と交換しました"
                Else
                    メッセージ = "ギルドポイントが不足しているため、交換を中止しました"
                End If
            ' Same rate rules. BuildExchangeList offers this kind with numbers 3 to 7 only when
            ' the shipyard is unlocked.
            Case ExchangeKind.ShipyardExperience
                レート = Screens.ShipItems.GetExchangeRate(番号)
                If GetGuildPoints() >= レート.Y * 数 Then
                    Screens.TradeGoods.AddShipyardExperience(レート.Z * 数)
                    SpendGuildPoints(レート.Y * 数)
                    メッセージ = "造船所の経験値" & レート.Z * 数 & "と交換しました"
                Else
                    メッセージ = "ギルドポイントが不足しているため、交換を中止しました"
                End If
            ' Goods cost Defense * 20 per unit, the same formula BuildExchangeList shows in its
            ' cost column. Example: Defense 15 and 数 2 costs 600 points. Points are spent first,
            ' then AddGoods is called once per unit.
            Case ExchangeKind.Goods
                Dim 特産品 As UnitStats = Screens.ShipItems.GetGoods(番号)
                If GetGuildPoints() >= 特産品.Defense * 20 * 数 Then
                    SpendGuildPoints(特産品.Defense * 20 * 数)
                    For i As Integer = 1 To 数
                        Screens.Ships.AddGoods(番号)
                    Next i
                    メッセージ = 特産品.Name & "を" & 数 & "個と交換しました"
                Else
                    メッセージ = "ギルドポイントが不足しているため、交換を中止しました"
                End If
            ' Equipment costs Rank * 2 per unit, so Rank 40 and 数 3 costs 240 points. One AddItem
            ' call is made per unit.
            Case ExchangeKind.Equipment
                Dim 装備 As ItemRecord = Screens.ShipItems.GetShipItem(番号)
                If GetGuildPoints() >= 装備.Rank * 2 * 数 Then
                    SpendGuildPoints(装備.Rank * 2 * 数)
                    For i As Integer = 1 To 数
                        Screens.TradeGoods.AddItem(番号)
                    Next i
                    メッセージ = 装備.Name & "を" & 数 & "個と交換しました"
                Else
                    メッセージ = "ギルドポイントが不足しているため、交換を中止しました"
                End If
            ' The blueprint branch ignores 数: one blueprint is granted for its Build cost.
            Case ExchangeKind.Blueprint
                Dim 設計図 As ShipDefinition = Screens.ShipItems.GetShipDefinition(番号)
                If GetGuildPoints() >= 設計図.Build Then
                    Screens.TradeGoods.AddBlueprint(設計図.Id)
                    SpendGuildPoints(設計図.Build)
                    メッセージ = 設計図.Name & "の設計図と交換しました"
                    ' After the grant, the current territory records which of its blueprints was
                    ' taken. A match on Counter02 sets Flag05, which drops the blueprint row from
                    ' BuildExchangeList; a match on Counter03 sets Flag06. A missing territory
                    ' record is swallowed, so the exchange itself still stands.
                    Try
                        Dim 領地データ As SixteenCounterStore = 依頼達成回数("ID" & 最終更新時刻.GetValue)
                        If 領地データ.Counter02 = 番号 Then
                            領地データ.Flag05 = True
                        ElseIf 領地データ.Counter03 = 番号 Then
                            領地データ.Flag06 = True
                        End If
                    Catch ex As Exception

                    End Try
                Else
                    メッセージ = "ギルドポイントが不足しているため、交換を中止しました"
                End If
        End Select

        Return メッセージ
    End Function

    ''' <summary>
    ''' Row layout: 0 label, 1 point cost shown, 2 description, 3 and 4 the "&lt;&lt;" and
    ''' "&gt;&gt;" texts, 5 starting at 0, 6 the ExchangeKind, 7 the number Exchange receives as 番号.
    ''' Columns 6 and 7 must agree with the cases in Exchange.
    ''' </summary>
    Public Function BuildExchangeList() As ArrayList
        Dim リスト表示用 As New ArrayList
        Dim 種類 As ExchangeKind = ExchangeKind.Gold
        Dim データA As New CrewRow(7)
        With データA
            .SetItem(0, "金貨750")
            ' The gold and material costs shown are literals, while Exchange charges
            ' GetExchangeRate(column 7).Y. Edit both together to keep the shown price right.
            .SetItem(1, 1000)
            .SetItem(2, "")
            .SetItem(3, "<<")
            .SetItem(4, ">>")
            .SetItem(5, 0)
            .SetItem(6, 種類)
            .SetItem(7, 1)
        End With
        リスト表示用.Add(データA)
        Dim データB As New CrewRow(7)
        With データB
            .SetItem(0, "金貨8000")
            .SetItem(1, 10000)
            .SetItem(2, "")
            .SetItem(3, "<<")
            .SetItem(4, ">>")
            .SetItem(5, 0)
            .SetItem(6, 種類)
            .SetItem(7, 8)
        End With
        リスト表示用.Add(データB)
        Dim データC As New CrewRow(7)
        With データC
            .SetItem(0, "金貨90000")
            .SetItem(1, 100000)
            .SetItem(2, "")
            .SetItem(3, "<<")
            .SetItem(4, ">>")
            .SetItem(5, 0)
            .SetItem(6, 種類)
            .SetItem(7, 9)
        End With
        リスト表示用.Add(データC)
        種類 = ExchangeKind.Materials
        Dim データD As New CrewRow(7)
        With データD
            .SetItem(0, "資材100")
            .SetItem(1, 1000)
            .SetItem(2, "")
            .SetItem(3, "<<")
            .SetItem(4, ">>")
            .SetItem(5, 0)
            .SetItem(6, 種類)
            .SetItem(7, 2)
        End With
        リスト表示用.Add(データD)
        Dim データE As New CrewRow(7)
        With データE
            .SetItem(0, "資材1100")
            .SetItem(1, 10000)
            .SetItem(2, "")
            .SetItem(3, "<<")
            .SetItem(4, ">>")
            .SetItem(5, 0)
            .SetItem(6, 種類)
            .SetItem(7, 10)
        End With
        リスト表示用.Add(データE)

        Dim データF As New CrewRow(7)
        With データF
            .SetItem(0, "資材12000")
            .SetItem(1, 100000)
            .SetItem(2, "")
            .SetItem(3, "<<")
            .SetItem(4, ">>")
            .SetItem(5, 0)
            .SetItem(6, 種類)
            .SetItem(7, 11)
        End With
        リスト表示用.Add(データF)

        ' Parallel arrays give the label and the shown cost for each of the five shipyard rows.
        ' Row i uses rate number i + 3, so the rows cover 3 to 7.
        Dim 造船所名() As String = {"造船の手引き", "造船入門", "良くわかる造船", "造船の心得", "造船の極意"}
        Dim 必要ポイント() As Integer = {2000, 3900, 7600, 19000, 36000}
        ' Shipyard rows appear only once the shipyard is unlocked. Without them, Exchange is never
        ' handed numbers 3 to 7 from this list.
        If Screens.TradeGoods.IsShipyardUnlocked() Then
            種類 = ExchangeKind.ShipyardExperience
            For i As Integer = 0 To 造船所名.Count - 1
                Dim レート As Triple = Screens.ShipItems.GetExchangeRate(i + 3)
                Dim データG As New CrewRow(7)
                With データG
                    .SetItem(0, 造船所名(i))
                    .SetItem(1, 必要ポイント(i))
                    .SetItem(2, "造船所に経験値+" & レート.Z)
                    .SetItem(3, "<<")
                    .SetItem(4, ">>")
                    .SetItem(5, 0)
                    .SetItem(6, 種類)
                    .SetItem(7, i + 3)
                End With
                リスト表示用.Add(データG)
            Next i
        End If

        種類 = ExchangeKind.Goods
        ' Six goods rows for ids i + 159, that is 160 to 165. Column 1 uses Defense * 20 to match
        ' the Goods branch of Exchange. Column 7 stores 特産品.Id, which Exchange passes back to
        ' GetGoods.
        For i As Integer = 1 To 6
            Dim データG As New CrewRow(7)
            Dim 特産品 As UnitStats = Screens.ShipItems.GetGoods(i + 159)
            With データG
                .SetItem(0, 特産品.Name)
                .SetItem(1, 特産品.Defense * 20)
                .SetItem(2, Screens.Ships.GetRewardName(特産品.Attack, 特産品.Defense))
                .SetItem(3, "<<")
                .SetItem(4, ">>")
                .SetItem(5, 0)
                .SetItem(6, 種類)
                .SetItem(7, 特産品.Id)
            End With
            リスト表示用.Add(データG)
        Next

        種類 = ExchangeKind.Equipment
        Dim 装備一覧 As Collection = Screens.ShipItems.GetItems()
        For Each 装備 As ItemRecord In 装備一覧
            ' Only items with Slot 6 or lower are offered.
            If 装備.Slot <= 6 Then
                Dim データG As New CrewRow(7)
                With データG
                    .SetItem(0, 装備.Name)
                    .SetItem(1, 装備.Rank * 2)
                    .SetItem(2, Screens.TradeGoods.GetItemDescription(装備.Id, True))
                    .SetItem(3, "<<")
                    .SetItem(4, ">>")
                    .SetItem(5, 0)
                    .SetItem(6, 種類)
                    .SetItem(7, 装備.Id)
                End With
                リスト表示用.Add(データG)
            End If
        Next

        種類 = ExchangeKind.Blueprint
        ' Adds at most one blueprint row: the current territory's Counter02 blueprint, shown while
        ' Flag05 is False. A missing territory record is swallowed, and the list is returned
        ' without that row.
        Try
            Dim 領地データ As SixteenCounterStore = 依頼達成回数("ID" & 最終更新時刻.GetValue)
            If Not 領地データ.Flag05 Then
                Dim 設計図 As ShipDefinition = Screens.ShipItems.GetShipDefinition(領地データ.Counter02)
                Dim データG As New CrewRow(7)
                With データG
                    .SetItem(0, 設計図.Name & "の設計図")
                    .SetItem(1, 設計図.Build)
                    .SetItem(2, "")
                    .SetItem(3, "<<")
                    .SetItem(4, ">>")
                    .SetItem(5, 0)
                    .SetItem(6, 種類)
                    .SetItem(7, 設計図.Id)
                End With
                リスト表示用.Add(データG)
            End If
        Catch ex As Exception

        End Try

        Return リスト表示用
    End Function

    Public Function GetCurrentRegionName() As String
        ' Indexes 国名 with the current territory; an index outside 0 to 4 raises.
        Dim 名前 As String = 国名(CInt(最終更新時刻.GetValue))
        Return 名前
    End Function

    Public Function GetCurrentRegionIndex() As Integer
        Dim id As Integer = CInt(最終更新時刻.GetValue)
        Return id
    End Function

    ''' <summary>
    ''' The order of steps matters. HandleDroppedRequest adds to Counter14 of the territory in
    ''' 最終更新時刻, so each open request is charged to the territory being left, before SetValue
    ''' switches to 新しい地域. Pirate requests also unregister their pirate (Counter08) through
    ''' RemovePirate. All accepted requests are then cleared and the day counter rises by one.
    ''' Example: three open requests in territory 2 add 3 to territory 2's Counter14.
    ''' </summary>
    Public Sub AdvanceTurn(ByVal 新しい地域 As Integer)
        For Each record As EightCounterStore In 依頼データ
            With record
                Select Case CType(.Counter02, RequestKind)
                    Case RequestKind.PirateSubjugation
                        Screens.TradeGoods.RemovePirate(.Counter08)
                End Select
            End With
            HandleDroppedRequest()
        Next record
        依頼データ.Clear()
        最終更新時刻.SetValue(新しい地域)
        依頼番号.Increase(1)
    End Sub

    Public Function GetCurrentDay() As Integer
        ' Returns the 依頼番号 counter that AdvanceTurn increases.
        Dim 日数 As Integer = CInt(依頼番号.GetValue)
        Return 日数
    End Function

    ''' <summary>
    ''' Computes level * 1000 + 500 * (level - 1)^2, with the level capped at 10. Level 3 gives 3000
    ''' + 2000 = 5000. Level 12 is treated as 10, giving 10000 + 40500 = 50500. Level 1 gives 1000.
    ''' The ^ operator yields a Double, hence the CInt.
    ''' </summary>
    Public Function GetLevelReward(ByVal レベル値 As Integer) As Integer
        Dim 報酬 As Integer
        Dim レベル As Integer = レベル値
        If レベル > 10 Then
            レベル = 10
        End If
        報酬 = CInt(レベル * 1000 + 500 * (レベル - 1) ^ 2)
        Return 報酬
    End Function

    Public Function CalculateCostPercent(ByVal 段階 As Integer) As Integer
        ' Subtracts 5 per 段階 from 100, with a floor of 50. 段階 4 gives 80, and 段階 10 or more gives
        ' 50. There is no upper clamp, so a negative 段階 gives more than 100.
        Dim 割合 As Integer = 100 - 段階 * 5
        If 割合 < 50 Then
            割合 = 50
        End If
        Return 割合
    End Function

    Public Function GetDiscountRate() As Double
        ' Follows the same 5-per-step curve as CalculateCostPercent, but as a fraction driven by
        ' the day counter. Day 3 gives 0.85, and day 10 or later gives 0.5.
        Dim 割引率 As Double = 1 - 依頼番号.GetValue * 5 / 100
        If 割引率 < 0.5 Then
            割引率 = 0.5
        End If
        Return 割引率
    End Function

    ''' <summary>
    ''' Reads Counter01 of the current territory directly. Unlike GetGuildPoints, a missing record
    ''' raises here instead of returning 0.
    ''' </summary>
    Public Function GetCurrentGuildPoints() As Integer
        Dim 領地データ As SixteenCounterStore
        Dim ポイント As Integer = 0
        領地データ = 依頼達成回数("ID" & 最終更新時刻.GetValue)
        ポイント = 領地データ.Counter01
        Return ポイント
    End Function

    ''' <summary>
    ''' Returns Counter07, the profit gathered since the last SettleProfit.
    ''' </summary>
    Public Function GetCurrentPendingGold() As Integer
        Dim 領地データ As SixteenCounterStore = 依頼達成回数("ID" & 最終更新時刻.GetValue)
        Dim 金額 As Integer = 領地データ.Counter07
        Return 金額
    End Function

    ''' <summary>
    ''' One amount raises three counters together: Counter01 (spendable points), Counter07
    ''' (unsettled profit, moved by SettleProfit) and Counter08 (read by GetRegionLevel). Spending
    ''' later lowers only Counter01.
    ''' </summary>
    Public Sub UpdateCurrentTerritory(ByVal 数 As Integer)
        Dim 領地データ As SixteenCounterStore = 依頼達成回数("ID" & 最終更新時刻.GetValue)
        領地データ.RaiseCounter01(数)
        領地データ.RaiseCounter07(数)
        領地データ.RaiseCounter08(数)
    End Sub

    ''' <summary>
    ''' Performs no balance check. Callers such as Exchange compare GetGuildPoints with the cost
    ''' first.
    ''' </summary>
    Public Sub SpendGuildPoints(ByVal 数 As Integer)
        Dim 領地データ As SixteenCounterStore = 依頼達成回数("ID" & 最終更新時刻.GetValue)
        領地データ.LowerCounter01(数)
    End Sub

    ''' <summary>
    ''' Returns 0 when the current index has no territory record, for example before StartNewGame or
    ''' Deserialize has filled the collection.
    ''' </summary>
    Public Function GetGuildPoints() As Integer
        Dim ポイント As Integer = 0
        Try
            Dim 領地データ As SixteenCounterStore = 依頼達成回数("ID" & 最終更新時刻.GetValue)
            ポイント = 領地データ.Counter01
        Catch ex As Exception

        End Try
        Return ポイント
    End Function

    ''' <summary>
    ''' Counter11 keeps the best (lowest) rank, and 0 means none recorded, so the first call always
    ''' stores its rank. Example: rank 3 then 5 keeps 3; a later 1 stores 1 and sets Flag10, which
    ''' nothing here clears.
    ''' </summary>
    Public Sub RecordRank(ByVal 順位 As Integer)
        Try
            Dim 領地データ As SixteenCounterStore = 依頼達成回数("ID" & 最終更新時刻.GetValue)
            If 領地データ.Counter11 = 0 OrElse 領地データ.Counter11 > 順位 Then
                領地データ.Counter11 = 順位
                If 順位 = 1 Then
                    領地データ.Flag10 = True
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds 12 columns for every territory, the current one included. Column 7 adds
    ''' Screens.Crew.GetRegularProfit to the last settled profit in Counter16. Columns 8 to 10 show
    ''' Counter12, 13 and 14, raised by RetreatCurrentRequest, AdvanceCurrentRequest and
    ''' HandleDroppedRequest. Column 11 carries the index for selection.
    ''' </summary>
    Public Function BuildTerritoryRows() As ArrayList
        Dim リスト表示用 As New ArrayList

        For Each record As SixteenCounterStore In 依頼達成回数
            With record
                Dim データ As New CrewRow(11)
                データ.SetItem(0, GetRegionName(CType(.Counter04, RegionId)))
                データ.SetItem(1, Screens.Crew.GetRegularShipCount(.Counter04))
                データ.SetItem(2, .Counter01)
                データ.SetItem(3, .Counter08)
                データ.SetItem(4, .Counter11 & "位")
                データ.SetItem(5, .Counter15)
                データ.SetItem(6, Screens.Crew.GetRegularMaxStability(.Counter04))
                データ.SetItem(7, Screens.Crew.GetRegularProfit(.Counter04) + .Counter16)
                データ.SetItem(8, .Counter12)
                データ.SetItem(9, .Counter13)
                データ.SetItem(10, .Counter14)
                データ.SetItem(11, .Counter04)
                リスト表示用.Add(データ)
            End With
        Next record

        Return リスト表示用
    End Function

    Public Function GetOfferedRequests() As Collection
        ' Returns the stored collection itself. Changes made through it alter the offers and what
        ' Serialize writes.
        Return 公開依頼データ
    End Function

    ''' <summary>
    ''' Builds the board of accepted requests relevant to Screens.Game.CurrentRegion.
    ''' Destination-bound kinds show when their destination matches. Trend and discount show when
    ''' the specialty's production region differs from the current region. Specialty delivery shows
    ''' at either its destination or its production region. Matches are gathered as (id, countdown)
    ''' pairs and sorted on column 1.
    ''' </summary>
    Public Function BuildRequestBoard() As Collection
        Dim 表示リスト As New Collection
        If 依頼データ.Count > 0 Then
            Dim 並べ替え用 As New ArrayList
            For Each record As EightCounterStore In 依頼データ
                With record
                    Dim 種類 As RequestKind = CType(.Counter02, RequestKind)
                    Dim 表示する As Boolean = False
                    Dim 産地 As Integer = 0
                    Select Case 種類
                        Case RequestKind.GoldDelivery, RequestKind.MaterialDelivery, RequestKind.LetterDelivery, RequestKind.SpecialtySales, RequestKind.DangerReduction, RequestKind.PirateSubjugation
                            If .Counter03 = Screens.Game.CurrentRegion Then
                                表示する = True
                            End If
                        Case RequestKind.SpecialtyTrend, RequestKind.SpecialtyDiscount
                            産地 = Screens.Islands.GetProductionRegion(.Counter05)
                            If 産地 <> Screens.Game.CurrentRegion Then
                                表示する = True
                            End If
                        Case RequestKind.SpecialtyDelivery
                            産地 = Screens.Islands.GetProductionRegion(.Counter05)
                            If .Counter03 = Screens.Game.CurrentRegion OrElse 産地 = Screens.Game.CurrentRegion Then
                                表示する = True
                            End If
                    End Select
                    If 表示する Then
                        Dim 行 As New CrewRow(2)
                        行.SetItem(0, .Counter01)
                        行.SetItem(1, .Counter06)
                        並べ替え用.Add(行)
                    End If
                End With
            Next record
            ' SortList orders CrewRow pairs rather than records, so each sorted id is looked up
            ' again in 依頼データ to return the record itself.
            If 並べ替え用.Count > 0 Then
                Dim 並べ替え条件 As New CrewIdList
                並べ替え条件.AddSortColumn(1)
                Helpers.SortList(並べ替え用, 並べ替え条件)
                Dim 件数 As Integer = 0
                For Each 行 As CrewRow In 並べ替え用
                    Dim 依頼ID As Integer = CInt(行.GetItem(0))
                    For Each record As EightCounterStore In 依頼データ
                        With record
                            If .Counter01 = 依頼ID Then
                                表示リスト.Add(record)
                                件数 += 1
                                Exit For
                            End If
                        End With
                    Next record
                    ' The check runs after the add, so the loop stops once the count reaches 7;
                    ' the board holds at most seven records.
                    If 件数 > 6 Then
                        Exit For
                    End If
                Next
            End If
        End If
        Return 表示リスト
    End Function

    ''' <summary>
    ''' Uses the same countdown sort but no region filter, so every accepted request is a candidate.
    ''' </summary>
    Public Function BuildFallbackRequestBoard() As Collection
        Dim 表示リスト As New Collection
        If 依頼データ.Count > 0 Then
            Dim 並べ替え用 As New ArrayList
            For Each record As EightCounterStore In 依頼データ
                With record
                    Dim 行 As New CrewRow(2)
                    行.SetItem(0, .Counter01)
                    行.SetItem(1, .Counter06)
                    並べ替え用.Add(行)
                End With
            Next record
            Dim 並べ替え条件 As New CrewIdList
            並べ替え条件.AddSortColumn(1)
            Helpers.SortList(並べ替え用, 並べ替え条件)
            Dim 件数 As Integer = 0
            For Each 行 As CrewRow In 並べ替え用
                Dim 依頼ID As Integer = CInt(行.GetItem(0))
                For Each record As EightCounterStore In 依頼データ
                    With record
                        If .Counter01 = 依頼ID Then
                            表示リスト.Add(record)
                            件数 += 1
                            Exit For
                        End If
                    End With
                Next record
                ' Stops once three records are collected.
                If 件数 > 2 Then
                    Exit For
                End If
            Next
        End If
        Return 表示リスト
    End Function

    Public Function GetActiveRequests() As Collection
        ' Returns the stored collection itself, not a copy.
        Return 依頼データ
    End Function

    ''' <summary>
    ''' Returns the display label for a request kind; a kind with no case returns "".
    ''' </summary>
    Public Function GetRequestKindName(ByVal 種類 As RequestKind) As String
        Dim 名前 As String = ""
        Select Case 種類
            Case RequestKind.SpecialtyDiscount
                名前 = "特産品を安売り"
            Case RequestKind.GoldDelivery
                名前 = "金貨納入"
            Case RequestKind.SpecialtyDelivery
                名前 = "特産品納入"
            Case RequestKind.DangerReduction
                名前 = "危険度低下"
            Case RequestKind.SpecialtyTrend
                名前 = "特産品の流行"
            Case RequestKind.LetterDelivery
                名前 = "手紙を届ける"
            Case RequestKind.MaterialDelivery
                名前 = "資材納入"
            Case RequestKind.SpecialtySales
                名前 = "特産品売り上げ"
            Case RequestKind.PirateSubjugation
                名前 = "海賊討伐"
        End Select
        Return 名前
    End Function

    ''' <summary>
    ''' Rebuilds the offers in steps. Pirate offers come first, numbered from 1. Seeded offers
    ''' follow, for ids after those up to 最大ID. Then, while fewer than 12 offers exist, at most one
    ''' letter offer and one danger-reduction offer are added. All draws are seeded from 依頼数, the
    ''' sum of three game counters.
    ''' </summary>
    Public Sub GenerateOffers()
        Dim 依頼数 As Integer = Screens.Game.VoyageCount + Screens.Game.TradeCount + Screens.Game.BattleCount
        ' Supplies one value per offer slot. Index 0 decides 最大ID, and index i decides the kind
        ' and parameters of offer i.
        Dim 難易度() As Integer = Helpers.CreateShuffledSequence(20, 1, 10000000, 依頼数)
        Dim 海賊数 As Integer = Helpers.NextSeededRandom(2, 4, 依頼数)
        Dim 海賊リスト As Collection = Screens.TradeGoods.CreatePirates(依頼数, 海賊数)
        ' 最大ID is 5 to 12 for non-negative values. Example: 4837 Mod 8 = 5, so 最大ID = 10.
        Dim 最大ID As Integer = 難易度(0) Mod 8 + 5
        公開依頼データ.Clear()
        Dim 番号 As Integer = 1

        For Each 行 As CrewRow In 海賊リスト
            Dim 依頼 As New EightCounterStore("王国見聞録2")
            Dim 強さ As Integer = CInt(行.GetItem(1))
            With 依頼
                .Counter01 = 番号
                .Counter02 = RequestKind.PirateSubjugation
                .Counter06 = 1
                ' The reward grows with strength 強さ (column 1 of the pirate row): round(sqrt(2 *
                ' 強さ^3)) * 100 + 強さ * 100. 強さ 2 gives 4 * 100 + 200 = 600. 強さ 3 gives sqrt(54) ≈
                ' 7.35, rounded to 7, so 700 + 300 = 1000. Math.Round rounds exact halves to even.
                .Counter04 = CInt(Math.Round(Math.Sqrt(強さ ^ 3 * 2), 0) * 100 + 強さ * 100)
                ' Counter08 holds the pirate id from column 0. ActivateOffer passes it to
                ' AddPirate, AdvanceTurn passes it to RemovePirate, and the lookup methods match
                ' it.
                .Counter08 = CInt(行.GetItem(0))
                .Counter03 = Screens.Game.CurrentRegion
            End With
            公開依頼データ.Add(依頼, "ID" & 依頼.Counter01)
            番号 += 1
        Next

        ' Starts after the pirate ids so ids stay unique. Example: 3 pirates and 最大ID 10 give
        ' slots 4 to 10. If the pirates already reach 最大ID, the body never runs.
        For i As Integer = 1 + 海賊リスト.Count To 最大ID
            ' Mod 7 + 1 gives 1 to 7, GoldDelivery through SpecialtySales for non-negative values.
            ' DangerReduction and PirateSubjugation come only from their own steps.
            Dim 種類 As RequestKind = CType(難易度(i) Mod 7 + 1, RequestKind)
            Dim 依頼 As New EightCounterStore("王国見聞録2")
            Dim 除外リスト As New Collection
            Dim 追加する As Boolean = True
            Dim 産地 As Integer = 0
            Dim 数 As Integer = 0
            Dim 発展度 As Integer = 0
            With 依頼
                .Counter02 = 種類
                .Counter01 = i
                追加する = True
                Select Case 種類
                    ' Collects the specialties already used by discount requests, accepted or
                    ' offered, and passes them to PickSpecialty as exclusions. A result of 0 or
                    ' less drops this offer.
                    Case RequestKind.SpecialtyDiscount
                        For Each record3 As EightCounterStore In 依頼データ
                            If CType(record3.Counter02, RequestKind) = RequestKind.SpecialtyDiscount Then
                                Dim 依頼データtmp As New CrewRow(1)
                                依頼データtmp.SetItem(0, record3.Counter05)
                                除外リスト.Add(依頼データtmp)
                            End If
                        Next
                        For Each record3 As EightCounterStore In 公開依頼データ
                            If CType(record3.Counter02, RequestKind) = RequestKind.SpecialtyDiscount Then
                                Dim 依頼データtmp As New CrewRow(1)
                                依頼データtmp.SetItem(0, record3.Counter05)
                                除外リスト.Add(依頼データtmp)
                            End If
                        Next
                        .Counter05 = Screens.Islands.PickSpecialty(RequestKind.SpecialtyDiscount, 除外リスト, 難易度(i))
                        If .Counter05 > 0 Then
                            Dim 区画 As SegmentRecord = Screens.ShipItems.GetSegment(.Counter05)
                            産地 = Screens.Islands.GetProductionRegion(.Counter05)
                            数 = Screens.Islands.GetDistance(産地, Screens.Game.CurrentRegion)
                            ' The reward is distance \ 500 * 50 + (31 - Width) * 30. Example:
                            ' distance 1200 and Width 11 give 100 + 600 = 700. The countdown is
                            ' drawn with bounds 5 and 8.
                            .Counter04 = 数 \ 500 * 50 + (31 - 区画.Width) * 30
                            .Counter06 = Helpers.NextSeededRandom(5, 8, 難易度(i))
                        Else
                            追加する = False
                        End If

                    Case RequestKind.GoldDelivery
                        ' PickRegion excludes the current region and any region already targeted
                        ' by another gold delivery.
                        .Counter03 = PickRegion(難易度(i), 種類)
                        数 = Screens.Islands.GetDistance(Screens.Game.CurrentRegion, .Counter03)
                        発展度 = Screens.Islands.GetDevelopment(.Counter03)
                        ' The required amount is (1 + development \ 4) * 1000, so development 9
                        ' gives 3000. The reward is distance \ 250 * 10 + amount \ 5, so distance
                        ' 750 gives 30 + 600 = 630.
                        .Counter08 = (1 + 発展度 \ 4) * 1000
                        .Counter04 = 数 \ 250 * 10 + .Counter08 \ 5
                        .Counter06 = Helpers.NextSeededRandom(6, 16, 難易度(i))

                    Case RequestKind.SpecialtyDelivery
                        For Each record3 As EightCounterStore In 依頼データ
                            If CType(record3.Counter02, RequestKind) = RequestKind.SpecialtyDelivery Then
                                Dim 依頼データtmp As New CrewRow(1)
                                依頼データtmp.SetItem(0, record3.Counter05)
                                除外リスト.Add(依頼データtmp)
                            End If
                        Next
                        For Each record3 As EightCounterStore In 公開依頼データ
                            If CType(record3.Counter02, RequestKind) = RequestKind.SpecialtyDelivery Then
                                Dim 依頼データtmp As New CrewRow(1)
                                依頼データtmp.SetItem(0, record3.Counter05)
                                除外リスト.Add(依頼データtmp)
                            End If
                        Next
                        .Counter05 = Screens.Islands.PickSpecialty(RequestKind.SpecialtyDelivery, 除外リスト, 難易度(i))
                        If .Counter05 > 0 Then
                            Dim 区画 As SegmentRecord = Screens.ShipItems.GetSegment(.Counter05)
                            産地 = Screens.Islands.GetProductionRegion(.Counter05)
                            ' When the drawn destination equals the production region, the current
                            ' region is used as the destination instead.
                            Dim 届け先 As Integer = PickRegion(難易度(i), 種類)
                            If 産地 = 届け先 Then
                                届け先 = Screens.Game.CurrentRegion
                            End If
                            .Counter03 = 届け先
                            数 = Screens.Islands.GetDistance(産地, Screens.Game.CurrentRegion)
                            数 = 数 + Screens.Islands.GetDistance(届け先, Screens.Game.CurrentRegion)
                            発展度 = Screens.Islands.GetDevelopment(.Counter03)
                            ' The quantity is 1 + Width \ 4 + (1 + development \ 3) * 3; Width 8
                            ' and development 6 give 1 + 2 + 9 = 12. The reward takes the two
                            ' distances summed above: total \ 400 * 50 + (12 + Height) * 50.
                            .Counter08 = 1 + 区画.Width \ 4 + (1 + 発展度 \ 3) * 3
                            .Counter04 = 数 \ 400 * 50 + (.Counter08 + 区画.Height) * 50
                            .Counter06 = Helpers.NextSeededRandom(8, 18, 難易度(i))
                        Else
                            追加する = False
                        End If

                    Case RequestKind.SpecialtyTrend
                        For Each record3 As EightCounterStore In 依頼データ
                            If CType(record3.Counter02, RequestKind) = RequestKind.SpecialtyTrend Then
                                Dim 依頼データtmp As New CrewRow(1)
                                依頼データtmp.SetItem(0, record3.Counter05)
                                除外リスト.Add(依頼データtmp)
                            End If
                        Next
                        For Each record3 As EightCounterStore In 公開依頼データ
                            If CType(record3.Counter02, RequestKind) = RequestKind.SpecialtyTrend Then
                                Dim 依頼データtmp As New CrewRow(1)
                                依頼データtmp.SetItem(0, record3.Counter05)
                                除外リスト.Add(依頼データtmp)
                            End If
                        Next
                        .Counter05 = Screens.Islands.PickSpecialty(RequestKind.SpecialtyTrend, 除外リスト, 難易度(i))
                        If .Counter05 > 0 Then
                            Dim 区画 As SegmentRecord = Screens.ShipItems.GetSegment(.Counter05)
                            産地 = Screens.Islands.GetProductionRegion(.Counter05)
                            数 = Screens.Islands.GetDistance(産地, Screens.Game.CurrentRegion)
                            ' Works like discount, but with a 300 distance step and 50 per point
                            ' of (31 - Width). Example: distance 900 and Width 21 give 150 + 500 =
                            ' 650.
                            .Counter04 = 数 \ 300 * 50 + (31 - 区画.Width) * 50
                            .Counter06 = Helpers.NextSeededRandom(5, 8, 難易度(i))
                        Else
                            追加する = False
                        End If

                    Case RequestKind.LetterDelivery
                        .Counter03 = PickRegion(難易度(i), 種類)
                        数 = Screens.Islands.GetDistance(Screens.Game.CurrentRegion, .Counter03)
                        ' Pays 5 per full 100 of distance, so distance 850 gives 40.
                        .Counter04 = 数 \ 100 * 5
                        .Counter06 = Helpers.NextSeededRandom(6, 17, 難易度(i))

                    Case RequestKind.MaterialDelivery
                        .Counter03 = PickRegion(難易度(i), 種類)
                        数 = Screens.Islands.GetDistance(Screens.Game.CurrentRegion, .Counter03)
                        ' The amount grows by 100 per 40 voyages, capped at 10000. Example:
                        ' VoyageCount 85 gives 300, so the reward is 900 + distance \ 200 * 10.
                        .Counter08 = (1 + Screens.Game.VoyageCount \ 40) * 100
                        If .Counter08 > 10000 Then
                            .Counter08 = 10000
                        End If
                        .Counter04 = .Counter08 * 3 + 数 \ 200 * 10
                        .Counter06 = Helpers.NextSeededRandom(7, 19, 難易度(i))

                    Case RequestKind.SpecialtySales
                        .Counter03 = PickRegion(難易度(i), 種類)
                        発展度 = Screens.Islands.GetDevelopment(.Counter03)
                        ' (2 + development) \ 3 feeds both the target and the reward. Example:
                        ' development 4 gives 2, so the sales target is 4000 and the reward is
                        ' distance \ 100 * 20 + 600.
                        .Counter08 = (2 + 発展度) \ 3 * 2000
                        数 = Screens.Islands.GetDistance(Screens.Game.CurrentRegion, .Counter03)
                        .Counter04 = 数 \ 100 * 20 + (2 + 発展度) \ 3 * 300
                        .Counter06 = Helpers.NextSeededRandom(12, 24, 難易度(i))

                End Select
            End With
            ' Offers whose specialty pick failed are skipped, which leaves their id unused.
            If 追加する Then
                公開依頼データ.Add(依頼, "ID" & 依頼.Counter01)
            End If
        Next

        ' The top-up letter offer takes id 最大ID + 1, above every id used by the loop. It reads 難易度
        ' at Count + 1 and is added only when PickRegion returns a positive region.
        If 公開依頼データ.Count < 12 Then
            Dim 依頼データtmp As New EightCounterStore("王国見聞録2")
            Dim 依頼種類tmp As RequestKind = RequestKind.LetterDelivery
            Dim 距離 As Integer = 0
            With 依頼データtmp
                .Counter01 = 最大ID + 1
                .Counter02 = 依頼種類tmp
                .Counter03 = PickRegion(難易度(公開依頼データ.Count + 1), RequestKind.LetterDelivery)
                If .Counter03 > 0 Then
                    距離 = Screens.Islands.GetDistance(Screens.Game.CurrentRegion, .Counter03)
                    .Counter04 = 距離 \ 100 * 5
                    .Counter06 = Helpers.NextSeededRandom(6, 17, 難易度(公開依頼データ.Count + 1))
                End If
            End With
            If 依頼データtmp.Counter03 > 0 Then
                公開依頼データ.Add(依頼データtmp, "ID" & 依頼データtmp.Counter01)
            End If
        End If

        ' A danger-reduction offer is made only when the current region's danger is at least 10,
        ' there is room below 12 offers, and no accepted danger reduction exists for this region.
        ' It takes id 最大ID + 2.
        If Screens.Islands.GetDanger(Screens.Game.CurrentRegion) >= 10 AndAlso 公開依頼データ.Count < 12 Then
            Dim 代理作成 As Boolean = False
            For Each record3 As EightCounterStore In 依頼データ
                With record3
                    If CType(.Counter02, RequestKind) = RequestKind.DangerReduction AndAlso .Counter03 = Screens.Game.CurrentRegion Then
                        代理作成 = True
                        Exit For
                    End If
                End With
            Next
            If Not 代理作成 Then
                Dim 依頼種類tmp As RequestKind = RequestKind.DangerReduction
                Dim 依頼データtmp As New EightCounterStore("王国見聞録2")
                With 依頼データtmp
                    .Counter02 = 依頼種類tmp
                    .Counter01 = 最大ID + 2
                    .Counter03 = Screens.Game.CurrentRegion
                    .Counter06 = Helpers.NextSeededRandom(8, 18, 難易度(公開依頼データ.Count + 1))
                    ' The target is (danger \ 5 - 1) * 5, and the remainder is danger minus the
                    ' target. Danger 17 gives target 10, remainder 7 and reward power * 600 +
                    ' 1400. Danger 10 gives target 5 and remainder 5.
                    .Counter08 = (Screens.Islands.GetDanger(Screens.Game.CurrentRegion) \ 5 - 1) * 5
                    Dim 残り As Integer = Screens.Islands.GetDanger(Screens.Game.CurrentRegion) - .Counter08
                    .Counter04 = Screens.Islands.GetPiratePower(Screens.Game.CurrentRegion) * 600 + 残り * 200
                End With
                公開依頼データ.Add(依頼データtmp, "ID" & 依頼データtmp.Counter01)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects the regions 1 to 20 that are not the current region and not already the destination
    ''' of the same kind, accepted or offered. It then returns the candidate at an index drawn from
    ''' NextSeededRandom(0, count - 1) with the given seed.
    ''' </summary>
    Private Function PickRegion(ByVal 難易度 As Integer, ByVal 依頼種類 As RequestKind) As Integer
        Dim 地域 As Integer = 0
        Dim ランク候補(18) As Integer
        Dim ポイント基本 As Integer = 0
        Dim ポイント最低 As Integer = Screens.Game.CurrentRegion
        Dim ランクチェック As Boolean
        Dim ポイント候補 As Integer = 1

        Do
            ランクチェック = False
            For Each record As EightCounterStore In 依頼データ
                With record
                    If CType(.Counter02, RequestKind) = 依頼種類 AndAlso .Counter03 = ポイント候補 Then
                        ランクチェック = True
                    End If
                End With
            Next
            If Not ランクチェック Then
                For Each record2 As EightCounterStore In 公開依頼データ
                    With record2
                        If CType(.Counter02, RequestKind) = 依頼種類 AndAlso .Counter03 = ポイント候補 Then
                            ランクチェック = True
                        End If
                    End With
                Next
            End If
            If ポイント候補 <> ポイント最低 AndAlso Not ランクチェック Then
                ランク候補(ポイント基本) = ポイント候補
                ポイント基本 = ポイント基本 + 1
            End If
            ポイント候補 = ポイント候補 + 1
        Loop While ポイント候補 <= 20

        ポイント基本 = Helpers.NextSeededRandom(0, ポイント基本 - 1, 難易度)
        地域 = ランク候補(ポイント基本)

        Return 地域
    End Function

    ''' <summary>
    ''' Returns the Counter01 of the first accepted request of the kind that meets that kind's rule,
    ''' or 0 when none does. 0 is never an issued id. SpecialtySales ignores 値 and matches a
    ''' current-region request whose progress Counter07 has reached target Counter08.
    ''' DangerReduction matches when its target is at least 値 in the current region. Unlisted kinds
    ''' never match.
    ''' </summary>
    Public Function FindRequestIdByValue(ByVal 依頼種類 As RequestKind, ByVal 値 As Integer) As Integer
        Dim 依頼ID As Integer = 0
        For Each record As EightCounterStore In 依頼データ
            With record
                If .Counter02 = 依頼種類 Then
                    Select Case 依頼種類
                        Case RequestKind.SpecialtyTrend, RequestKind.SpecialtyDiscount
                            If .Counter05 = 値 Then
                                依頼ID = .Counter01
                                Exit For
                            End If
                        Case RequestKind.PirateSubjugation
                            If .Counter08 = 値 Then
                                依頼ID = .Counter01
                                Exit For
                            End If
                        Case RequestKind.DangerReduction
                            If .Counter08 >= 値 AndAlso .Counter03 = Screens.Game.CurrentRegion Then
                                依頼ID = .Counter01
                                Exit For
                            End If
                        Case RequestKind.SpecialtySales
                            If .Counter08 <= .Counter07 AndAlso .Counter03 = Screens.Game.CurrentRegion Then
                                依頼ID = .Counter01
                                Exit For
                            End If
                    End Select
                End If
            End With
        Next
        Return 依頼ID
    End Function

    ''' <summary>
    ''' Searches only discount and trend offers by specialty id; any other kind returns 0.
    ''' </summary>
    Public Function FindRequestIdInOffers(ByVal 依頼種類 As RequestKind, ByVal 値 As Integer) As Integer
        Dim 依頼ID As Integer = 0
        For Each record As EightCounterStore In 公開依頼データ
            With record
                If .Counter02 = 依頼種類 Then
                    Select Case 依頼種類
                        Case RequestKind.SpecialtyDiscount
                            If .Counter05 = 値 Then
                                依頼ID = .Counter01
                                Exit For
                            End If
                        Case RequestKind.SpecialtyTrend
                            If .Counter05 = 値 Then
                                依頼ID = .Counter01
                                Exit For
                            End If
                    End Select
                End If
            End With
        Next
        Return 依頼ID
    End Function

    ''' <summary>
    ''' A missing key is ignored.
    ''' </summary>
    Public Sub RemoveOffer(ByVal 依頼ID As Integer)
        Try
            公開依頼データ.Remove("ID" & 依頼ID)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Applies the same rules as FindRequestIdByValue but answers True or False, with one
    ''' difference for SpecialtySales. There, 値 is compared with the target (target ≤ 値), and 地域
    ''' must equal both the destination and the current region. The default 地域 is 0.
    ''' </summary>
    Public Function HasRequest(ByVal 依頼種類 As RequestKind, ByVal 値 As Integer, Optional ByVal 地域 As Integer = 0) As Boolean
        Dim 存在する As Boolean = False
        For Each record As EightCounterStore In 依頼データ
            With record
                If .Counter02 = 依頼種類 Then
                    Select Case 依頼種類
                        Case RequestKind.SpecialtyTrend, RequestKind.SpecialtyDiscount
                            If .Counter05 = 値 Then
                                存在する = True
                                Exit For
                            End If
                        Case RequestKind.PirateSubjugation
                            If .Counter08 = 値 Then
                                存在する = True
                                Exit For
                            End If
                        Case RequestKind.DangerReduction
                            If .Counter03 = Screens.Game.CurrentRegion AndAlso .Counter08 >= 値 Then
                                存在する = True
                                Exit For
                            End If
                        Case RequestKind.SpecialtySales
                            If .Counter08 <= 値 AndAlso .Counter03 = 地域 AndAlso 地域 = Screens.Game.CurrentRegion Then
                                存在する = True
                                Exit For
                            End If
                    End Select
                End If
            End With
        Next
        Return 存在する
    End Function

    ''' <summary>
    ''' Adds 数 to the progress of the first SpecialtySales request in the current region and returns
    ''' True once the progress reaches the target. Later matches are untouched. Example: target
    ''' 4000, progress 3500 and 数 600 give 4100 and True.
    ''' </summary>
    Public Function ApplyProgress(ByVal 数 As Integer) As Boolean
        Dim 達成 As Boolean = False
        For Each record As EightCounterStore In 依頼データ
            Dim 種類 As RequestKind
            With record
                種類 = CType(.Counter02, RequestKind)
                If 種類 = RequestKind.SpecialtySales AndAlso .Counter03 = Screens.Game.CurrentRegion Then
                    .RaiseCounter07(数)
                    If .Counter07 < .Counter08 Then
                        Exit For
                    End If
                    達成 = True
                    Exit For
                End If
            End With
        Next
        Return 達成
    End Function

    ''' <summary>
    ''' Returns the lowest id from 1 to 100 not used by an accepted request, or 0 when all 100 are
    ''' taken. Offer ids are not checked.
    ''' </summary>
    Private Function GetFreeRequestId() As Integer
        Dim 空き番号 As Integer = 0
        Dim 使用中 As Boolean
        Dim 番号 As Integer = 1
        Do
            使用中 = False
            For Each record As EightCounterStore In 依頼データ
                With record
                    If .Counter01 = 番号 Then
                        使用中 = True
                        Exit For
                    End If
                End With
            Next
            If Not 使用中 Then
                空き番号 = 番号
                Exit Do
            End If
            番号 = 番号 + 1
        Loop While 番号 <= 100
        Return 空き番号
    End Function

    Public Function GetActiveRequestCount() As Integer
        Dim 件数 As Integer = 依頼データ.Count
        Return 件数
    End Function

    ''' <summary>
    ''' Renumbers the offer with a free active id before adding it. Removal uses the original 依頼ID
    ''' key, because Counter01 has been overwritten by then. Pirate offers also register their
    ''' pirate. An unknown id does nothing.
    ''' </summary>
    Public Sub ActivateOffer(ByVal 依頼ID As Integer)
        Try
            Dim 依頼 As EightCounterStore = 公開依頼データ("ID" & 依頼ID)
            依頼.Counter01 = GetFreeRequestId()
            依頼データ.Add(依頼, "ID" & 依頼.Counter01)
            Dim 種類 As RequestKind = CType(依頼.Counter02, RequestKind)
            If 種類 = RequestKind.PirateSubjugation Then
                Screens.TradeGoods.AddPirate(依頼.Counter08)
            End If
            公開依頼データ.Remove("ID" & 依頼ID)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub RemoveActiveRequest(ByVal 依頼ID As Integer)
        Try
            依頼データ.Remove("ID" & 依頼ID)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' An unknown id returns a new empty store rather than Nothing. That store is not added to
    ''' 依頼データ.
    ''' </summary>
    Public Function GetRequest(ByVal 依頼ID As Integer) As EightCounterStore
        Dim 依頼 As EightCounterStore
        Try
            依頼 = 依頼データ("ID" & 依頼ID)
        Catch ex As Exception
            依頼 = New EightCounterStore("王国見聞録2")
        End Try
        Return 依頼
    End Function

    ''' <summary>
    ''' Raises Counter13 of the current territory; called once per expired or removed letter
    ''' request.
    ''' </summary>
    Public Sub AdvanceCurrentRequest()
        Try
            Dim 領地データ As SixteenCounterStore = 依頼達成回数("ID" & 最終更新時刻.GetValue)
            領地データ.RaiseCounter13(1)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Raises Counter14 of the current territory; AdvanceTurn calls it once per open request.
    ''' </summary>
    Public Sub HandleDroppedRequest()
        Try
            Dim 領地データ As SixteenCounterStore = 依頼達成回数("ID" & 最終更新時刻.GetValue)
            領地データ.Counter14 += 1
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Raises Counter12 of the current territory.
    ''' </summary>
    Public Sub RetreatCurrentRequest()
        Try
            Dim 領地データ As SixteenCounterStore = 依頼達成回数("ID" & 最終更新時刻.GetValue)
            領地データ.RaiseCounter12(1)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sums Counter14 over all territories.
    ''' </summary>
    Public Function SumFirstBonus() As Integer
        Dim 合計 As Integer = 0
        For Each record As SixteenCounterStore In 依頼達成回数
            With record
                合計 = 合計 + .Counter14
            End With
        Next
        Return 合計
    End Function

    ''' <summary>
    ''' Sums Counter12 over all territories.
    ''' </summary>
    Public Function SumSecondBonus() As Integer
        Dim 合計 As Integer = 0
        For Each record As SixteenCounterStore In 依頼達成回数
            With record
                合計 = 合計 + .Counter12
            End With
        Next
        Return 合計
    End Function

    ''' <summary>
    ''' Sums Counter13 over all territories.
    ''' </summary>
    Public Function SumThirdBonus() As Integer
        Dim 合計 As Integer = 0
        For Each record As SixteenCounterStore In 依頼達成回数
            With record
                合計 = 合計 + .Counter13
            End With
        Next
        Return 合計
    End Function

    ''' <summary>
    ''' Counts down Counter06 on each accepted request. At 0 or below, the request is removed and
    ''' charged to the current territory through AdvanceCurrentRequest. A message is returned only
    ''' when something was removed; two removals give "2件の期限が来た依頼を破棄しました".
    ''' </summary>
    Public Function ExpireOverdueRequests() As String
        Dim 件数 As Integer
        Dim 破棄した As Boolean
        Dim メッセージ As String = ""
        破棄した = False
        件数 = 0
        For Each record As EightCounterStore In 依頼データ
            With record
                .Counter06 -= 1
                If .Counter06 <= 0 Then
                    依頼データ.Remove("ID" & .Counter01)
                    破棄した = True
                    件数 = 件数 + 1
                    AdvanceCurrentRequest()
                End If
            End With
        Next
        If 破棄した Then
            メッセージ = 件数 & "件の期限が来た依頼を破棄しました"
        End If
        Return メッセージ
    End Function

    ''' <summary>
    ''' Removes every letter delivery, charging each removal to the current territory through
    ''' AdvanceCurrentRequest.
    ''' </summary>
    Public Sub RemoveLetterRequests()
        Dim 種類 As RequestKind
        For Each record As EightCounterStore In 依頼データ
            With record
                種類 = CType(record.Counter02, RequestKind)
                If 種類 = RequestKind.LetterDelivery Then
                    依頼データ.Remove("ID" & .Counter01)
                    AdvanceCurrentRequest()
                End If
            End With
        Next
    End Sub

    Public Sub Reset()
        ' Only letter requests are cleared; other accepted requests and the offers stay.
        RemoveLetterRequests()
    End Sub

    ''' <summary>
    ''' Returns True only when every territory's Counter11 is exactly 1. A 0 (unranked) counts as
    ''' not first. An empty collection returns True.
    ''' </summary>
    Public Function AllTerritoriesRankedFirst() As Boolean
        Dim 全て1位 As Boolean = True
        For Each record As SixteenCounterStore In 依頼達成回数
            With record
                If .Counter11 > 1 OrElse .Counter11 = 0 Then
                    全て1位 = False
                    Exit For
                End If
            End With
        Next
        Return 全て1位
    End Function

    ''' <summary>
    ''' Leaves 最終更新時刻 as it is; both callers set it straight after.
    ''' </summary>
    Private Sub 常駐データクリア()
        依頼達成回数.Clear()
        依頼データ.Clear()
        公開依頼データ.Clear()
        依頼番号.SetValue(0)
    End Sub

    ''' <summary>
    ''' Produces five fields joined by "/": the current territory, 依頼番号, accepted records, offers
    ''' and territories. Each list is joined by ":" and TrimLastChar drops the trailing separator. A
    ''' record's own Serialize output must therefore contain neither "/" nor ":".
    ''' </summary>
    Public Function Serialize() As String
        Dim データ候補(4) As String
        データ候補(0) = 最終更新時刻.GetValue
        データ候補(1) = 依頼番号.GetValue
        For Each record As EightCounterStore In 依頼データ
            With record
                データ候補(2) = データ候補(2) & .Serialize & ":"
            End With
        Next
        データ候補(2) = Helpers.TrimLastChar(データ候補(2))

        For Each record As EightCounterStore In 公開依頼データ
            With record
                データ候補(3) = データ候補(3) & .Serialize & ":"
            End With
        Next
        データ候補(3) = Helpers.TrimLastChar(データ候補(3))

        For Each record As SixteenCounterStore In 依頼達成回数
            With record
                データ候補(4) = データ候補(4) & .Serialize & ":"
            End With
        Next
        データ候補(4) = Helpers.TrimLastChar(データ候補(4))

        Return Join(データ候補, "/")
    End Function

    ''' <summary>
    ''' Needs at least five "/" fields. Stored state is cleared first, so input that fails to
    ''' convert partway leaves it partly rebuilt.
    ''' </summary>
    Public Sub Deserialize(ByVal データ As String)
        Dim 初期() As String = データ.Split("/"c)
        常駐データクリア()
        最終更新時刻.SetValue(CInt(初期(0)))
        依頼番号.SetValue(CInt(初期(1)))

        If 初期(2) <> "" Then
            Dim 依頼データtmp() As String = 初期(2).Split(":"c)
            For i As Integer = 0 To 依頼データtmp.Length - 1
                ' Accepted records are keyed by their stored Counter01. A duplicate id in the data
                ' makes Collection.Add raise ArgumentException.
                Dim NewRecord As New EightCounterStore("王国見聞録2", 依頼データtmp(i))
                依頼データ.Add(NewRecord, "ID" & NewRecord.Counter01)
            Next
        End If

        If 初期(3) <> "" Then
            Dim 公開依頼データtmp() As String = 初期(3).Split(":"c)
            For i As Integer = 0 To 公開依頼データtmp.Length - 1
                Dim NewRecord As New EightCounterStore("王国見聞録2", 公開依頼データtmp(i))
                公開依頼データ.Add(NewRecord, "ID" & NewRecord.Counter01)
            Next
        End If

        If 初期(4) <> "" Then
            Dim 依頼達成回数tmp() As String = 初期(4).Split(":"c)
            For i As Integer = 0 To 依頼達成回数tmp.Length - 1
                ' Territories are keyed and named by position i, not by Counter04, so field order
                ' must follow territory index. More than five entries would run past the end of
                ' 国名.
                Dim record3 As New SixteenCounterStore(国名(i), 依頼達成回数tmp(i))
                依頼達成回数.Add(record3, "ID" & i)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Seeded setup. 難易度(0) shuffles the blueprint ids 1 to 5 into Counter02 of territories 0 to 4.
    ''' Counter09 takes the same ids GetBaseItemId returns. The current territory is set to 地域ID and
    ''' the offers are then generated. GenerateOffers seeds from game counters, not from 乱数種.
    ''' </summary>
    Public Sub StartNewGame(ByVal 乱数種 As Integer, ByVal 地域ID As Integer)
        Dim 依頼種類() As Integer
        Dim 難易度() As Integer = Helpers.CreateShuffledSequence(20, 1, 10000000, 乱数種)
        Dim 設計図() As Integer = Helpers.ShuffleArray(Helpers.CreateSequence(1, 5), 難易度(0))
        依頼種類 = {6, 7, 11, 13, 9}
        常駐データクリア()
        最終更新時刻.SetValue(地域ID)

        For i As Integer = 0 To 4
            Dim newRecord As New SixteenCounterStore(国名(i))
            With newRecord
                .Counter04 = i
                .Counter02 = 設計図(i)
                .Flag05 = False
                .Counter09 = 依頼種類(i)
            End With
            依頼達成回数.Add(newRecord, "ID" & i)
        Next
        GenerateOffers()
    End Sub

    ''' <summary>
    ''' Both counters are built from the same name string with initial value 0.
    ''' </summary>
    Private Sub 初期データセット(ByRef データA As String)
        最終更新時刻 = New Counter(データA, 0, "")
        依頼番号 = New Counter(データA, 0, "")
    End Sub

    ''' <summary>
    ''' The order of 国名 defines the territory indices used everywhere in this class.
    ''' </summary>
    Public Sub New()
        依頼達成回数 = New Collection
        依頼データ = New Collection
        公開依頼データ = New Collection
        国名 = {"晴嵐の大地", "遥かなる蒼", "黄昏の岸", "天上の虹", "渦潮の夢"}
        初期データセット("王国見聞録2")
    End Sub

    ''' <summary>
    ''' The values index 国名 and match each territory's Counter04.
    ''' </summary>
    Public Enum RegionId As Integer
        RegionOne = 0
        RegionTwo = 1
        RegionThree = 2
        RegionFour = 3
        RegionFive = 4
    End Enum

    ''' <summary>
    ''' Values 1 to 7 are the kinds GenerateOffers can draw with Mod 7 + 1. Values 8 and 9 come only
    ''' from its dedicated steps.
    ''' </summary>
    Public Enum RequestKind As Integer
        GoldDelivery = 1
        MaterialDelivery = 2
        LetterDelivery = 3
        SpecialtyTrend = 4
        SpecialtyDiscount = 5
        SpecialtyDelivery = 6
        SpecialtySales = 7
        DangerReduction = 8
        PirateSubjugation = 9
        金貨納品 = GoldDelivery
        DeliverGold = GoldDelivery
        投資 = GoldDelivery
        資材納品 = MaterialDelivery
        DeliverMaterials = MaterialDelivery
        資材 = MaterialDelivery
        手紙 = LetterDelivery
        Letter = LetterDelivery
        伝達 = LetterDelivery
        Trend = SpecialtyTrend
        流行 = SpecialtyTrend
        Sale = SpecialtyDiscount
        安売り = SpecialtyDiscount
        Undercut = SpecialtyDiscount
        売る = SpecialtyDiscount
        品物納品 = SpecialtyDelivery
        DeliverGoods = SpecialtyDelivery
        納品 = SpecialtyDelivery
        売上 = SpecialtySales
        SalesTarget = SpecialtySales
        売上達成系 = SpecialtySales
        開拓 = SpecialtySales
        危険度 = DangerReduction
        Danger = DangerReduction
        DangerLevel = DangerReduction
        Security = DangerReduction
        治安 = DangerReduction
        Pirates = PirateSubjugation
        PirateHunt = PirateSubjugation
        海賊 = PirateSubjugation
        討伐 = PirateSubjugation
    End Enum

    ''' <summary>
    ''' Unused has no branch in Exchange, so it returns "".
    ''' </summary>
    Public Enum ExchangeKind As Integer
        Gold = 1
        Materials = 2
        Blueprint = 3
        Equipment = 4
        Goods = 5
        ShipyardExperience = 6
        Unused = 7
        造船木製 = Blueprint
        造船金属 = Blueprint
    End Enum
End Class
