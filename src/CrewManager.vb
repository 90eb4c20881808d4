Partial Public Class CrewManager
    ''' <summary>
    ''' Crew records (DeviceRegisters) keyed "ID" &amp; Offset; Active marks a joined crew member,
    ''' Enabled is the mood flag, Mode holds the equipped item id and Limit is the value ranked by
    ''' GetRankTier.
    ''' </summary>
    Private crews As New Collection '　航海士一覧
    ''' <summary>
    ''' Item stock as DualBlock entries keyed "ID" &amp; Primary, where Primary is the item id and
    ''' Secondary the quantity; AddItem and GetItemCount rely on that key.
    ''' </summary>
    Private items As New Collection
    ''' <summary>
    ''' Unkeyed QuadBlock rows matched on First, Second and Third, with the stored value in Fourth;
    ''' only searched linearly.
    ''' </summary>
    Private fleetLinks As New Collection
    ''' <summary>
    ''' Unkeyed TripleBlock rows: First is the ship, Third the role number and Second the assigned
    ''' crew id, with 0 meaning nobody.
    ''' </summary>
    Private roles As New Collection '　役職一覧
    ''' <summary>
    ''' Unkeyed QuadStore rows matched on First, Second and Fourth (a role), with the stored value
    ''' in Third.
    ''' </summary>
    Private bonds As New Collection

    '--------------------------------------
    '　条件を満たしているか
    '--------------------------------------
    '　crewId:　航海士ID
    '　satisfied:　条件を満たしているかをbyrefで返す
    Public Function GetCaptainDescription(ByVal crewId As Integer, ByRef satisfied As Boolean) As String
        ' Builds the condition text for a crew member not yet recruited and reports through
        ' satisfied whether the condition currently holds, without changing any state.
        Dim ok As Boolean
        Dim result As String
        ' Stays empty when the lookup fails or Timeout holds a value no case handles, so the
        ' result is then only a line break followed by the not-satisfied text.
        Dim message As String = "" '　制限メッセージ
        ok = False

        Try
            ' An unknown id throws here; the empty Catch below leaves ok False.
            Dim crew As DeviceRegisters = crews("ID" & crewId)

            '　制限内容をチェック
            With crew
                ' Timeout holds the ConditionKind and Retries the required amount, both set in
                ' CreateInitialState; each case compares Retries <= current value, so reaching the
                ' amount exactly is enough, e.g. Retries 12 with 12 visited islands passes.
                Select Case CType(.Timeout, ConditionKind)
                    Case ConditionKind.CrewCount
                        message = "航海士が" & .Retries & "人以上"
                        If .Retries <= CountJoined() Then : ok = True : End If
                    Case ConditionKind.IslandsVisited
                        message = "訪れた島が" & .Retries & "島以上"
                        If .Retries <= Screens.Islands.CountVisitedIslands() Then : ok = True : End If
                    Case ConditionKind.HasDock
                        message = "拠点（ドック）がある"
                        If Screens.TradeGoods.HasDock() Then : ok = True : End If
                    Case ConditionKind.BattlePoints
                        message = "海戦ポイントが" & .Retries & "以上"
                        If .Retries <= Screens.TradeGoods.GetBattlePoints() Then : ok = True : End If
                    Case ConditionKind.GoodsTraded
                        message = "扱った特産品が" & .Retries & "以上"
                        If .Retries <= Screens.Islands.CountGoodsHandled() Then : ok = True : End If
                    Case ConditionKind.Level
                        message = "Lvが" & .Retries & "以上"
                        If .Retries <= Screens.Game.Level Then : ok = True : End If
                    Case ConditionKind.FleetSize
                        message = "船団の船の数が" & .Retries & "隻以上"
                        ' Upgrade kind 0's level is what is compared against the required number
                        ' of ships.
                        If .Retries <= Screens.Game.GetUpgradeLevel(CType(0, GameState.UpgradeKind)) Then : ok = True : End If
                    Case ConditionKind.BlueprintCount
                        message = "船の設計図が" & .Retries & "枚以上"
                        If .Retries <= Screens.TradeGoods.CountBlueprints() Then : ok = True : End If
                    Case ConditionKind.RuinsExcavated
                        message = "遺跡の発掘が" & .Retries & "箇所以上完了している"
                        If .Retries <= Screens.Islands.CountExcavatedRuins() Then : ok = True : End If
                    Case ConditionKind.QuestsCompleted
                        message = "依頼を" & .Retries & "回以上達成している"
                        ' Quests completed are read as SumSecondBonus from the Calendar screen.
                        If .Retries <= Screens.Calendar.SumSecondBonus() Then : ok = True : End If
                    Case ConditionKind.SalesTotal
                        message = "売り上げ合計が金貨" & .Retries & "枚以上"
                        If .Retries <= Screens.Islands.GetSalesTotal() Then : ok = True : End If

                    Case ConditionKind.TradeGoodsOne
                        ' The five region cases 12 to 16 map to RegionId 0 to 4; the region name
                        ' goes into the text and its level is compared with Retries.
                        message = Screens.Calendar.GetRegionName(CType(0, GuildManager.RegionId)) & "で合計" & .Retries & "GP以上"
                        If .Retries <= Screens.Calendar.GetRegionLevel(CType(0, GuildManager.RegionId)) Then : ok = True : End If
                    Case ConditionKind.TradeGoodsTwo
                        message = Screens.Calendar.GetRegionName(CType(1, GuildManager.RegionId)) & "で合計" & .Retries & "GP以上"
                        If .Retries <= Screens.Calendar.GetRegionLevel(CType(1, GuildManager.RegionId)) Then : ok = True : End If
                    Case ConditionKind.TradeGoodsThree
                        message = Screens.Calendar.GetRegionName(CType(2, GuildManager.RegionId)) & "で合計" & .Retries & "GP以上"
                        If .Retries <= Screens.Calendar.GetRegionLevel(CType(2, GuildManager.RegionId)) Then : ok = True : End If
                    Case ConditionKind.TradeGoodsFour
                        message = Screens.Calendar.GetRegionName(CType(3, GuildManager.RegionId)) & "で合計" & .Retries & "GP以上"
                        If .Retries <= Screens.Calendar.GetRegionLevel(CType(3, GuildManager.RegionId)) Then : ok = True : End If
                    Case ConditionKind.TradeGoodsFive
                        message = Screens.Calendar.GetRegionName(CType(4, GuildManager.RegionId)) & "で合計" & .Retries & "GP以上"
                        If .Retries <= Screens.Calendar.GetRegionLevel(CType(4, GuildManager.RegionId)) Then : ok = True : End If

                    Case ConditionKind.CommandSkill
                        message = "統率が" & .Retries & "以上の航海士がいる"
                        ' The six ability cases 17 to 22 map to registers 0 to 5 in the same order
                        ' GetAbilityName names them, and pass if any joined crew member reaches
                        ' Retries.
                        If HasCrewWithAbility(CType(0, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : End If
                    Case ConditionKind.CombatSkill
                        message = "戦闘が" & .Retries & "以上の航海士がいる"
                        If HasCrewWithAbility(CType(1, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : End If
                    Case ConditionKind.ObservationSkill
                        message = "観察が" & .Retries & "以上の航海士がいる"
                        If HasCrewWithAbility(CType(2, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : End If
                    Case ConditionKind.WitSkill
                        message = "知略が" & .Retries & "以上の航海士がいる"
                        If HasCrewWithAbility(CType(3, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : End If
                    Case ConditionKind.DexteritySkill
                        message = "器用が" & .Retries & "以上の航海士がいる"
                        If HasCrewWithAbility(CType(4, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : End If
                    Case ConditionKind.NegotiationSkill
                        message = "交渉が" & .Retries & "以上の航海士がいる"
                        If HasCrewWithAbility(CType(5, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : End If

                End Select
            End With

        Catch ex As Exception

        End Try

        ' Written even after a failed lookup, so the caller always receives a definite False in
        ' that case.
        satisfied = ok

        '　メッセージを設定
        If ok Then
            ' The condition text and the verdict are joined with vbCrLf into two display lines.
            result = message & vbCrLf & "条件を満たしています"
        Else
            result = message & vbCrLf & "条件を満たしていません"
        End If

        Return result
    End Function


    '--------------------------------------
    '　仲間にする
    '--------------------------------------
    '　crewId:　航海士ID
    '　message:　メッセージをbyrefで返す
    Public Function RecruitCaptain(ByVal crewId As Integer, ByRef message As String) As Boolean
        ' Runs the same condition checks as GetCaptainDescription and, if the condition holds,
        ' marks the crew member as joined; message gets the joined or refused text.
        message = "" '　メッセージ
        Dim ok As Boolean = False
        Try
            ' An unknown id throws and the empty Catch returns False with message still "".
            Dim crew As DeviceRegisters = crews("ID" & crewId) '　航海士を取得

            '　制限内容をチェック
            With crew
                Select Case CType(.Timeout, ConditionKind)
                    Case ConditionKind.CrewCount
                        If .Retries <= CountJoined() Then : ok = True : Else : message = "航海士が" & .Retries & "人以上" : End If
                    Case ConditionKind.IslandsVisited
                        If .Retries <= Screens.Islands.CountVisitedIslands() Then : ok = True : Else : message = "訪れた島が" & .Retries & "島以上" : End If
                    Case ConditionKind.HasDock
                        If Screens.TradeGoods.HasDock() Then : ok = True : Else : message = "拠点（ドック）がある" : End If
                    Case ConditionKind.BattlePoints
                        If .Retries <= Screens.TradeGoods.GetBattlePoints() Then : ok = True : Else : message = "海戦ポイントが" & .Retries & "以上" : End If
                    Case ConditionKind.GoodsTraded
                        If .Retries <= Screens.Islands.CountGoodsTraded() Then : ok = True : Else : message = "扱った特産品が" & .Retries & "以上" : End If
                    Case ConditionKind.Level
                        If .Retries <= Screens.Game.Level Then : ok = True : Else : message = "Lvが" & .Retries & "以上" : End If
                    Case ConditionKind.FleetSize
                        If .Retries <= Screens.Game.GetUpgradeLevel(CType(0, GameState.UpgradeKind)) Then : ok = True : Else : message = "船団の船の数が" & .Retries & "隻以上" : End If
                    Case ConditionKind.BlueprintCount
                        If .Retries <= Screens.TradeGoods.CountBlueprints() Then : ok = True : Else : message = "船の設計図が" & .Retries & "枚以上" : End If
                    Case ConditionKind.RuinsExcavated
                        If .Retries <= Screens.Islands.CountExcavatedRuins() Then : ok = True : Else : message = "遺跡の発掘が" & .Retries & "箇所以上完了している" : End If
                    Case ConditionKind.QuestsCompleted
                        If .Retries <= Screens.Calendar.SumSecondBonus() Then : ok = True : Else : message = "依頼を" & .Retries & "回以上達成している" : End If
                    Case ConditionKind.SalesTotal
                        If .Retries <= Screens.Islands.GetSalesTotal() Then : ok = True : Else : message = "売り上げ合計が金貨" & .Retries & "枚以上" : End If

                    Case ConditionKind.TradeGoodsOne
                        If .Retries <= Screens.Calendar.GetRegionLevel(CType(0, GuildManager.RegionId)) Then : ok = True : Else : message = Screens.Calendar.GetRegionName(CType(0, GuildManager.RegionId)) & "で合計" & .Retries & "GP以上" : End If
                    Case ConditionKind.TradeGoodsTwo
                        If .Retries <= Screens.Calendar.GetRegionLevel(CType(1, GuildManager.RegionId)) Then : ok = True : Else : message = Screens.Calendar.GetRegionName(CType(1, GuildManager.RegionId)) & "で合計" & .Retries & "GP以上" : End If
                    Case ConditionKind.TradeGoodsThree
                        If .Retries <= Screens.Calendar.GetRegionLevel(CType(2, GuildManager.RegionId)) Then : ok = True : Else : message = Screens.Calendar.GetRegionName(CType(2, GuildManager.RegionId)) & "で合計" & .Retries & "GP以上" : End If
                    Case ConditionKind.TradeGoodsFour
                        If .Retries <= Screens.Calendar.GetRegionLevel(CType(3, GuildManager.RegionId)) Then : ok = True : Else : message = Screens.Calendar.GetRegionName(CType(3, GuildManager.RegionId)) & "で合計" & .Retries & "GP以上" : End If
                    Case ConditionKind.TradeGoodsFive
                        If .Retries <= Screens.Calendar.GetRegionLevel(CType(4, GuildManager.RegionId)) Then : ok = True : Else : message = Screens.Calendar.GetRegionName(CType(4, GuildManager.RegionId)) & "で合計" & .Retries & "GP以上" : End If

                    Case ConditionKind.CommandSkill
                        If HasCrewWithAbility(CType(0, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : Else : message = "統率が" & .Retries & "以上の航海士がいる" : End If
                    Case ConditionKind.CombatSkill
                        If HasCrewWithAbility(CType(1, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : Else : message = "戦闘が" & .Retries & "以上の航海士がいる" : End If
                    Case ConditionKind.ObservationSkill
                        If HasCrewWithAbility(CType(2, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : Else : message = "観察が" & .Retries & "以上の航海士がいる" : End If
                    Case ConditionKind.WitSkill
                        If HasCrewWithAbility(CType(3, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : Else : message = "知略が" & .Retries & "以上の航海士がいる" : End If
                    Case ConditionKind.DexteritySkill
                        If HasCrewWithAbility(CType(4, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : Else : message = "器用が" & .Retries & "以上の航海士がいる" : End If
                    Case ConditionKind.NegotiationSkill
                        If HasCrewWithAbility(CType(5, DeviceRegisters.RegisterIndex), .Retries) Then : ok = True : Else : message = "交渉が" & .Retries & "以上の航海士がいる" : End If

                End Select
            End With

            ' Setting Active makes the crew member count in CountJoined, HasCrewWithAbility and
            ' the crew lists, and removes them from the tavern lists.
            If ok Then
                crew.Active = True
                message = GetCrewName(crewId) & "が仲間になりました"
            Else
                message = GetCrewName(crewId) & "に断られました"
            End If
        Catch ex As Exception

        End Try

        Return ok
    End Function


    ''' <summary>
    ''' True as soon as one joined crew member has the ability at or above minimum; the raw
    ''' ReadPrimary value is used, so equipped item bonuses do not help meet recruitment conditions.
    ''' </summary>
    Private Function HasCrewWithAbility(ByVal kind As DeviceRegisters.RegisterIndex, ByVal minimum As Integer) As Boolean
        Dim found As Boolean = False
        For Each crew As DeviceRegisters In crews
            With crew
                If .Active AndAlso .ReadPrimary(kind) >= minimum Then : found = True : Exit For : End If
            End With
        Next

        Return found
    End Function

    '--------------------------------------
    '　仲間にする
    '--------------------------------------
    '　crewId:　航海士ID
    Public Sub MarkAsJoined(ByVal crewId As Integer)

        Try
            ' Joins a crew member directly, with no condition check; an unknown id is ignored.
            Dim crew As DeviceRegisters = crews("ID" & crewId) '　航海士を取得
            crew.Active = True
        Catch ex As Exception

        End Try

    End Sub


    '　まだ仲間でない航海士を返す
    Public Function GetTavernCaptains(ByVal port As Integer) As Collection
        ' Lists crew members at the given port (Threshold) who have not joined yet, the same
        ' filter CountUnjoinedAtPort counts.
        Dim list As New Collection
        For Each crew As DeviceRegisters In crews
            With crew
                If .Threshold = port AndAlso .Active = False Then
                    ' Each row carries only the crew id as text in column 0.
                    Dim row As New CrewRow(1)
                    row.SetValue(0, CStr(.Offset))
                    list.Add(row)
                End If
            End With
        Next

        Return list
    End Function

    Public Function EvaluateCrewPattern(ByVal ids() As Integer) As Integer
        ' counts(1..6) tallies the party by personality (Scale); index 0 is never used because
        ' personalities run 1 to 6.
        Dim counts(6) As Integer
        Dim total As Integer = 0
        Dim singles As Integer = 0
        '　合計人数をチェック
        If ids.Count <> 6 Then : Return 0 : End If
        For i As Integer = 0 To 5
            ' Slots with 0 or a negative id count as empty; an id missing from crews ends the
            ' tally, so only the slots read before it are scored.
            If ids(i) > 0 Then
                Try
                    Dim crew As DeviceRegisters = crews("ID" & ids(i))
                    counts(crew.Scale) += 1
                    total += 1
                Catch ex As Exception
                    Exit For
                End Try
            End If
        Next
        ' An empty party or a lone member scores nothing.
        If total <= 1 Then : Return 0 : End If
        ' Scores depend on how many members share a personality, and mixed groups only score when
        ' the two personalities are not 3 apart; LoneWolf-Carefree, Stubborn-Competitive and
        ' Honest-Willful are the pairs 3 apart, the same ones ApplyRoleEffects treats as clashing.
        Select Case total
            Case 2
                For i As Integer = 1 To 6
                    ' Two members of the same personality score 2.
                    If counts(i) = 2 Then : Return 2 : End If
                Next
            Case 3
                For i As Integer = 1 To 6
                    ' Three of one personality score 6; three different personalities score 3.
                    If counts(i) = 3 Then : Return 6 : End If
                Next
                For i As Integer = 1 To 6
                    If counts(i) = 1 Then : singles += 1 : End If
                Next
                If singles = 3 Then : Return 3 : End If
            Case 4
                For i As Integer = 1 To 6
                    ' Four of a kind score 18.
                    If counts(i) = 4 Then : Return 18 : End If
                Next
                'フタエノニ
                Dim tripleIndex As Integer = 0
                ' Three plus one scores 14 unless the two personalities are 3 apart, e.g. three
                ' LoneWolf (1) with one Carefree (4) falls through.
                Dim singleIndex As Integer = 0
                For i As Integer = 1 To 6
                    If counts(i) = 3 Then
                        tripleIndex = i
                    ElseIf counts(i) = 1 Then
                        singleIndex = i
                    End If
                Next
                If tripleIndex > 0 AndAlso singleIndex > 0 AndAlso Math.Abs(tripleIndex - singleIndex) <> 3 Then
                    Return 14
                End If

                'ニドリ
                Dim pairIndex As Integer = 0
                ' Two pairs score 10; the second pair is always found at a higher index, so
                ' pairIndex + 3 <> i is the same 3-apart test as elsewhere.
                For i As Integer = 1 To 6
                    If counts(i) = 2 Then
                        If pairIndex = 0 Then
                            pairIndex = i
                        ElseIf pairIndex > 0 AndAlso pairIndex + 3 <> i Then
                            Return 10
                        End If
                    End If
                Next


                For i As Integer = 1 To 6
                    If counts(i) = 1 Then : singles += 1 : End If
                Next
                ' Four different personalities score 6; a 2+1+1 party reaches no return and ends
                ' with 0.
                If singles = 4 Then : Return 6 : End If

            Case 5
                For i As Integer = 1 To 6
                    ' Five of a kind score 28, four plus one scores 23 and three plus two scores
                    ' 18, the mixed ones again only when not 3 apart.
                    If counts(i) = 5 Then : Return 28 : End If
                Next
                Dim quadIndex As Integer = 0
                Dim singleIndex As Integer = 0
                For i As Integer = 1 To 6
                    If counts(i) = 4 Then
                        quadIndex = i
                    ElseIf counts(i) = 1 Then
                        singleIndex = i
                    End If
                Next
                If quadIndex > 0 AndAlso singleIndex > 0 AndAlso Math.Abs(quadIndex - singleIndex) <> 3 Then
                    Return 23
                End If

                Dim tripleIndex As Integer = 0
                Dim pairIndex As Integer = 0
                For i As Integer = 1 To 6
                    If counts(i) = 2 Then
                        pairIndex = i
                    ElseIf counts(i) = 3 Then
                        tripleIndex = i
                    End If
                Next
                If tripleIndex > 0 AndAlso pairIndex > 0 AndAlso Math.Abs(tripleIndex - pairIndex) <> 3 Then
                    Return 18
                End If


                For i As Integer = 1 To 6
                    If counts(i) = 1 Then : singles += 1 : End If
                Next
                ' Five different personalities score 13.
                If singles = 5 Then : Return 13 : End If
            Case 6
                For i As Integer = 1 To 6
                    ' Six of a kind score 50, five plus one scores 44 and four plus two scores 38,
                    ' each mixed case only when not 3 apart.
                    If counts(i) = 6 Then : Return 50 : End If
                Next
                Dim fiveIndex As Integer = 0
                Dim singleIndex As Integer = 0
                For i As Integer = 1 To 6
                    If counts(i) = 5 Then
                        fiveIndex = i
                    ElseIf counts(i) = 1 Then
                        singleIndex = i
                    End If
                Next
                If fiveIndex > 0 AndAlso singleIndex > 0 AndAlso Math.Abs(fiveIndex - singleIndex) <> 3 Then
                    Return 44
                End If

                Dim pairIndex As Integer = 0
                Dim quadIndex As Integer = 0
                For i As Integer = 1 To 6
                    If counts(i) = 4 Then
                        quadIndex = i
                    ElseIf counts(i) = 2 Then
                        pairIndex = i
                    End If
                Next
                If pairIndex > 0 AndAlso quadIndex > 0 AndAlso Math.Abs(pairIndex - quadIndex) <> 3 Then
                    Return 38
                End If

                'ニドリ
                Dim tripleIndex As Integer = 0
                ' Two triples score 32 unless 3 apart: personalities 1,1,1,2,2,2 give 32, while
                ' 1,1,1,4,4,4 continue and end with 0.
                For i As Integer = 1 To 6
                    If counts(i) = 3 Then
                        If tripleIndex = 0 Then
                            tripleIndex = i
                        ElseIf tripleIndex > 0 AndAlso Math.Abs(tripleIndex - i) <> 3 Then
                            Return 32
                        End If
                    End If
                Next

                ' singles first counts pairs (three pairs score 26) and then adds the single
                ' counts on top, so it can reach 6 only with no pairs and six distinct
                ' personalities, which scores 20.
                For i As Integer = 1 To 6
                    If counts(i) = 2 Then : singles += 1 : End If
                Next
                If singles = 3 Then : Return 26 : End If

                For i As Integer = 1 To 6
                    If counts(i) = 1 Then : singles += 1 : End If
                Next
                If singles = 6 Then : Return 20 : End If
        End Select


        ' Every other shape, such as 2+2+1+1 at six members, scores 0.
        Return 0
    End Function

    '--------------------------------------
    '　士気を更新する
    '--------------------------------------
    Public Function ApplyMoodChange(ByVal aboard As Boolean) As String
        ' Runs over joined crew only, updates each one's Limit from their mood flag and role,
        ' clears the flags, and may trigger a burst that raises Limit for the whole crew; returns
        ' the burst message or "".
        Dim lowestId As Integer
        Dim lowest As Integer
        Dim total As Integer
        Dim message As String = ""
        lowest = 0
        lowestId = 0

        For Each crew As DeviceRegisters In crews
            With crew
                If .Active Then  '　仲間にしている航海士のみで

                    Dim assigned As Boolean = IsRoleAssigned(.Offset)
                    Dim flagged As Boolean = False
                    '　船に乗っている場合は満足
                    If .Enabled AndAlso aboard AndAlso assigned Then
                        .ForceLimit(3)
                    ElseIf .Enabled OrElse (aboard AndAlso assigned) Then
                        .ForceLimit(1)
                    Else : .PreloadLimit(3) : flagged = True
                    End If

                    ' The flag is cleared every run, so a SetMoodFlag call only affects the next
                    ' ApplyMoodChange.
                    .Enabled = False

                    ' Only candidates from the third branch are tracked; lowest = 0 doubles as
                    ' "none yet", so the first candidate always replaces it.
                    If flagged Then
                        If lowest = 0 OrElse lowest > .Limit Then
                            lowest = .Limit : lowestId = .Offset
                        End If
                    End If


                End If
            End With
        Next
        ' The roll is seeded from voyage count, ship count and level, so the same game state gives
        ' the same outcome.
        total = Screens.Game.VoyageCount + Screens.Game.ShipCount + Screens.Game.Level
        ' lowest is the smallest candidate Limit, so every candidate must be above 60; with lowest
        ' 80 the burst fires when the seeded 1-100 roll is below 40.
        If lowest > 60 AndAlso Helpers.NextSeededRandom(1, 100, total) < lowest \ 2 Then
            For Each crew As DeviceRegisters In crews
                With crew
                    If .Active Then  '　仲間にしている航海士のみで
                        ' The candidate with the lowest Limit gets ForceLimit with 10-20 and every
                        ' other joined crew member gets PreloadLimit with 5-15.
                        If .Offset <> lowestId Then
                            .PreloadLimit(Helpers.NextRandom(5, 15))
                        Else
                            .ForceLimit(Helpers.NextRandom(10, 20))
                        End If

                    End If
                End With
            Next
            message = GetCrewName(lowestId) & "の不満が爆発し、" & vbCrLf & "航海士全体の不満が高まっています"
        End If

        Return message
    End Function

    '--------------------------------------
    '　不満ストックを返す
    '--------------------------------------
    '　crewId:　見たい航海士のID
    Public Function IsMoodFlagged(ByVal crewId As Integer) As Boolean
        ' Ids of 0 or below return False without a lookup; an unknown positive id also returns
        ' False.
        Dim result As Boolean = False
        If crewId > 0 Then
            Try
                Dim crew As DeviceRegisters = crews("ID" & crewId) '　航海士
                result = crew.Enabled
            Catch ex As Exception

            End Try
        End If
        Return result
    End Function


    '--------------------------------------
    '　不満のストックを設定
    '--------------------------------------
    '　crewId:　見たい航海士のID
    Public Sub SetMoodFlag(ByVal crewId As Integer)

        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId) '　航海士を取得
            ' Sets the mood flag that ApplyMoodChange reads and then clears; an unknown id is
            ' ignored.
            crew.Enabled = True
        Catch ex As Exception

        End Try
    End Sub

    '--------------------------------------
    '　仲間の人数を返す
    '--------------------------------------
    Public Function CountJoined() As Integer
        ' Counts joined crew; used for the CrewCount recruitment condition and through
        ' GetDayCount.
        Dim count As Integer = 0

        For Each crew As DeviceRegisters In crews
            With crew
                If .Active Then  '　仲間にしている航海士のみで
                    count += 1
                End If
            End With
        Next

        Return count

    End Function
    'セーブ一覧に出す仲間の人数
    Public Function GetDayCount() As Integer
        ' Same count as CountJoined, under the name other screens call.
        Return CountJoined()
    End Function

    Public Function CountUnjoinedAtPort(ByVal port As Integer) As Integer
        ' Counts crew members at the port who have not joined, matching the rows GetTavernCaptains
        ' returns.
        Dim count As Integer = 0

        For Each crew As DeviceRegisters In crews
            With crew
                If .Active = False AndAlso .Threshold = port Then
                    count += 1
                End If
            End With
        Next

        Return count

    End Function

    Public Sub ClearMoodFlags()

        ' Clears mood flags of joined crew only; flags on members who have not joined stay set.
        For Each crew As DeviceRegisters In crews
            With crew
                If .Active Then  '　仲間にしている航海士のみで
                    If .Enabled Then
                        .Enabled = False
                    End If
                End If
            End With
        Next

    End Sub

    Public Function CountMoodFlagged() As Integer
        Dim count As Integer = 0

        ' Unlike ClearMoodFlags, this counts flagged members whether or not they have joined.
        For Each crew As DeviceRegisters In crews
            With crew
                If .Enabled Then
                    count += 1
                End If

            End With
        Next

        Return count

    End Function

    Public Function GetExperienceForLevel(ByVal level As Integer) As Integer
        ' Experience needed to go from level to the next: 50 * (1 + ((level - 1) * 13 + level^2 /
        ' 5) / 100), truncated; level 1 needs 50 and level 10 needs 50 * 2.37 = 118. Level must be
        ' at least 1, since 0 makes the cube term 0/0 and the Integer conversion fails.
        Dim result As Integer = CInt(Fix(50 * (1 + (((level - 1) * 13 + ((level ^ 3) / (level * 5))) / 100))))
        Return result
    End Function

    '--------------------------------------
    '　経験値を追加する
    '--------------------------------------
    '　crewId:　見たい航海士のID
    Public Function TrainAbility(ByVal crewId As Integer, ByVal kind As DeviceRegisters.RegisterIndex, ByVal amount As Integer, ByRef learned As Boolean, Optional ByVal useBonus As Boolean = True) As Integer
        ' Converts amount into experience for one ability, adds the carried-over experience and
        ' levels the ability up as often as it allows; returns the number of levels gained and
        ' sets learned when the crew's specialty unlocks during this call.
        Dim gained As Integer = 0
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId) '　航海士
            ' Abilities at 255 gain nothing; the loop below also stops at 255.
            If crew.ReadPrimary(kind) < 255 Then

                ' The crew record's indexer value for the ability selects the growth table, whose
                ' rate depends on the current level band.
                Dim table As NineFieldRecord = Screens.ShipItems.GetGrowthTable(crew(kind))
                Dim level As Integer = crew.ReadPrimary(kind)
                Dim rate As Integer

                ' Bands of 30 levels choose Value2 to Value9; 211 and above use Value9.
                ' GetAbilityRate repeats this choice.
                If level <= 30 Then
                    rate = table.Value2
                ElseIf level <= 60 Then
                    rate = table.Value3
                ElseIf level <= 90 Then
                    rate = table.Value4
                ElseIf level <= 120 Then
                    rate = table.Value5
                ElseIf level <= 150 Then
                    rate = table.Value6
                ElseIf level <= 180 Then
                    rate = table.Value7
                ElseIf level <= 210 Then
                    rate = table.Value8
                Else
                    rate = table.Value9
                End If

                ' factor = (rate / 3 + (7 - Stage) / 3) / 2; with rate 3 at Stage 1 it is (1 + 2)
                ' / 2 = 1.5, so amount 20 gives 30 points.
                Dim factor As Double = (((1 * rate) / 3) + (7 - Screens.Game.Stage) / 3) / 2

                '　追加経験点
                Dim points As Integer = CInt(Fix(amount * factor))

                '　船性能
                Dim bonus As Double = 1
                ' An equipped item whose Attack is 7 to 12 boosts experience for ability Attack -
                ' 7 by Defense percent, e.g. Defense 20 turns 30 points into 36.
                If crew.Mode > 0 Then
                    Dim item As UnitStats = Screens.ShipItems.GetItem(crew.Mode)
                    '　スキルタイプを調べる
                    If item.Attack - 7 = CInt(kind) Then
                        bonus = 1 + (item.Defense / 100)
                        points = CInt(Fix(points * bonus))
                    End If
                End If

                ' At least 1 point is always awarded, unless useBonus False replaces the whole
                ' calculation with the raw amount.
                If points < 1 Then : points = 1 : End If

                If useBonus = False Then : points = amount : End If

                ev_Add:
                ' Experience stored from earlier calls is added before levelling, so partial
                ' progress is never lost.
                points += crew.ReadSecondary(kind)

                '　レベルアップする
                Dim hasSkill As Boolean = HasSpecialty(crew)
                learned = False

                ' Each pass spends one level's requirement, stores the remainder and calls Pulse;
                ' e.g. 130 points at level 10 (needs 118) gain one level, then 12 points are
                ' stored.
                Do
                    If GetExperienceForLevel(crew.ReadPrimary(kind)) <= points Then
                        points -= GetExperienceForLevel(crew.ReadPrimary(kind))
                        crew.WriteSecondary(kind, points)
                        crew.Pulse(kind)
                        gained += 1
                        If hasSkill = False Then
                            ' A newly learned specialty starts at Range 1, the level
                            ' TryRandomLevelUp and ForceLevelUp raise later.
                            If HasSpecialty(crew) Then : learned = True : hasSkill = True : crew.Range = 1 : End If
                        End If
                    Else
                        ' Not enough for another level: the remainder is stored and points is
                        ' zeroed to leave the loop.
                        crew.WriteSecondary(kind, points)
                        points = 0
                    End If
                Loop While points > 0 AndAlso crew.ReadPrimary(kind) < 255
            End If

        Catch ex As Exception

        End Try

        ' Stays 0 for an unknown id, a capped ability or a failure inside the loop.
        Return gained
    End Function

    Public Function GetRank(ByVal crewId As Integer) As Integer
        Dim result As Integer = 0
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId) '　航海士
            ' Returns Limit, the value GetRankTier and GetRankIndex turn into a tier; 0 for an
            ' unknown id.
            result = crew.Limit

        Catch ex As Exception

        End Try

        Return result
    End Function

    Public Function GetRankTier(ByVal value As Integer) As Integer
        Dim result As Integer = 0
        ' Limit up to 10 is tier 0, 11-20 tier 1, 21-35 tier 2, 36-60 tier 3 and above 60 tier 4.
        Select Case value
            Case Is <= 10
                result = 0
            Case Is <= 20
                result = 1
            Case Is <= 35
                result = 2
            Case Is <= 60
                result = 3
            Case Else
                result = 4
        End Select

        Return result
    End Function

    '--------------------------------------
    '　スキルの成長率を返す
    '--------------------------------------
    '　crewId:　見たい航海士のID
    '　kind:　スキルタイプ
    Public Function GetAbilityRate(ByVal crewId As Integer, ByVal kind As DeviceRegisters.RegisterIndex) As Integer
        ' Returns the growth-table rate for the ability's current level band, or 1 if the lookup
        ' fails.
        Dim result As Integer = 1
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId) '　航海士を取得
            Dim table As NineFieldRecord = Screens.ShipItems.GetGrowthTable(crew(kind))

            Dim level As Integer = crew.ReadPrimary(kind)
            Dim rate As Integer
            If level <= 30 Then
                rate = table.Value2
            ElseIf level <= 60 Then
                rate = table.Value3
            ElseIf level <= 90 Then
                rate = table.Value4
            ElseIf level <= 120 Then
                rate = table.Value5
            ElseIf level <= 150 Then
                rate = table.Value6
            ElseIf level <= 180 Then
                rate = table.Value7
            ElseIf level <= 210 Then
                rate = table.Value8
            Else
                rate = table.Value9
            End If

            result = rate

        Catch ex As Exception
        End Try

        Return result

    End Function

    '　ベースステータス
    Public Function GetAbilityValue(ByVal crewId As Integer, ByVal kind As DeviceRegisters.RegisterIndex, Optional ByVal withItem As Boolean = True, Optional ByVal withDiscount As Boolean = False) As Integer
        ' Reads an ability, optionally scales it by RollDiscount on Limit and then adds the
        ' equipped item's flat bonus; returns 0 for an unknown id.
        Dim value As Integer
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId) '　航海士を取得
            value = crew.ReadPrimary(kind)
            With crew
                If withDiscount Then
                    Dim discount As Integer = RollDiscount(.Limit)
                    If discount > 0 Then
                        ' value * (1 - (100 - discount) / 100) equals value * discount / 100, so
                        ' discount is the percentage kept: 50 with discount 30 becomes 15. A
                        ' discount of 0 leaves the value whole.
                        value = CInt(Fix(value * (1 - ((100 - discount) / 100))))
                    End If
                End If

                ' Here the item bonus is added after the discount; GetRoleValue applies them in
                ' the opposite order.
                If .Mode > 0 Then
                    If withItem Then
                        value = ApplyItemBonus(value, kind, .Mode)
                    End If

                End If
            End With

        Catch ex As Exception
            value = 0
        End Try

        Return value
    End Function

    '　仲間リスト
    Public Function GetCrewRows() As ArrayList
        ' One row per joined crew member: name, personality, six abilities with item bonus,
        ' specialty and its Range, rank tier, an empty column 10 and the crew id in column 11.
        Dim rows As New ArrayList
        For Each crew As DeviceRegisters In crews
            With crew
                If .Active Then
                    Dim info As MixedRecord = Screens.ShipItems.GetCrewInfo(.Offset)
                    Dim row As New CrewRow(11)
                    row.SetValue(0, info.Name)
                    row.SetValue(1, GetPersonalityName(.Scale))
                    For i As Integer = 0 To 5
                        row.SetValue(2 + i, CStr(ApplyItemBonus(.ReadPrimary(CType(i, DeviceRegisters.RegisterIndex)), CType(i, DeviceRegisters.RegisterIndex), .Mode)))
                    Next
                    If HasSpecialty(crew) Then
                        ' The specialty shows as its name plus Range, e.g. "炎の切込み 2", only once
                        ' HasSpecialty is True.
                        row.SetValue(8, GetSkillName(CType(.Speed, Specialty)) & " " & .Range)
                    Else
                        row.SetValue(8, "")
                    End If
                    ' The tier is stored as an Integer through the default indexer rather than as
                    ' text.
                    row(9) = GetRankTier(.Limit)
                    If Not .Enabled Then
                        row.SetValue(10, "")
                    Else
                        row.SetValue(10, "")
                    End If
                    row.SetValue(11, CStr(.Offset))
                    rows.Add(row)
                End If
            End With
        Next

        Return rows
    End Function

    Public Function BuildRecruitRows(Optional ByVal excluded As Collection = Nothing) As ArrayList
        ' Same columns as GetCrewRows except there is no column 10 and the id sits in column 10;
        ' crew members whose id appears in column 0 of an excluded row are left out.
        Dim rows As New ArrayList
        For Each crew As DeviceRegisters In crews
            With crew
                If .Active Then
                    Dim found As Boolean = False
                    ' With excluded Nothing every joined crew member is listed; otherwise column 0
                    ' of each excluded row is read as a crew id with CInt.
                    If Not IsNothing(excluded) Then
                        For Each entry As CrewRow In excluded
                            If CInt(entry.GetValue(0)) = .Offset Then
                                found = True
                            End If
                        Next
                    End If
                    If Not found Then
                        Dim info As MixedRecord = Screens.ShipItems.GetCrewInfo(.Offset)
                        Dim row As New CrewRow(10)
                        row.SetValue(0, info.Name)
                        row.SetValue(1, GetPersonalityName(.Scale))
                        For i As Integer = 0 To 5
                            row.SetValue(2 + i, CStr(ApplyItemBonus(.ReadPrimary(CType(i, DeviceRegisters.RegisterIndex)), CType(i, DeviceRegisters.RegisterIndex), .Mode)))
                        Next
                        If HasSpecialty(crew) Then
                            row.SetValue(8, GetSkillName(CType(.Speed, Specialty)) & " " & .Range)
                        Else
                            row.SetValue(8, "")
                        End If
                        row(9) = GetRankTier(.Limit)
                        row.SetValue(10, CStr(.Offset))
                        rows.Add(row)
                    End If
                End If
            End With
        Next

        Return rows
    End Function

    Public Function GetTrainingPercent(ByVal crewId As Integer, ByVal kind As DeviceRegisters.RegisterIndex) As Integer
        ' Progress toward the next level in whole percent: 59 stored points against a 118
        ' requirement gives 50; 0 on failure.
        Dim result As Integer = 0
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId)
            Dim need As Integer = GetExperienceForLevel(crew.ReadPrimary(kind))
            result = CInt(Fix(crew.ReadSecondary(kind) / need * 100))
        Catch ex As Exception

        End Try
        Return result
    End Function

    Public Function GetCrewName(ByVal crewId As Integer) As String
        Dim name As String = ""
        ' Names come from the ShipItems crew info by id, not from crews, so unrecruited crew
        ' members also have names.
        Dim info As MixedRecord = Screens.ShipItems.GetCrewInfo(crewId)
        name = info.Name
        Return name
    End Function
    Public Function GetCaptainName(ByVal crewId As Integer) As String
        ' Same as GetCrewName.
        Return GetCrewName(crewId)
    End Function

    Public Function GetSkillName(ByVal skill As Specialty) As String
        Dim name As String = ""
        ' A value outside the twelve specialties gives "".
        Select Case skill
            Case Specialty.FlameCharge
                name = "炎の切込み"
            Case Specialty.LoneFighter
                name = "一騎無双"
            Case Specialty.Haggler
                name = "吹っかけ名人"
            Case Specialty.Negotiator
                name = "交渉名人"
            Case Specialty.QuickOrders
                name = "迅速な指示"
            Case Specialty.CannonBoost
                name = "砲撃強化"
            Case Specialty.ThiefNose
                name = "盗賊の鼻"
            Case Specialty.ExplorerInstinct
                name = "探検者の勘"
            Case Specialty.RumorSpreader
                name = "風説の流布者"
            Case Specialty.NinjaHeart
                name = "忍びの心"
            Case Specialty.DiggerWisdom
                name = "発掘の知恵"
            Case Specialty.HighSpeed
                name = "高速機動"
        End Select
        Return name
    End Function

    Public Function TryRandomLevelUp(ByVal crewId As Integer, ByVal seed As Integer) As Boolean
        ' Called once per use of the specialty: AddMarker(1) runs every time, and a level-up roll
        ' is only attempted while Range is below 10 and Marker has reached Range * 4.
        Dim result As Boolean = False
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId)
            With crew
                .AddMarker(1)
                If .Range < 10 AndAlso .Range * 4 <= .Marker Then
                    Dim rolls() As Integer = Helpers.CreateRandomArray(1, 1, 90, seed)
                    ' The 1-90 roll + 10 must not exceed (11 - Range) * 2 + Marker - Range * 2; at
                    ' Range 2 with Marker 8 that is 18 + 8 - 4 = 22, so rolls up to 12 succeed,
                    ' and success resets Marker.
                    If rolls(0) + 10 <= (11 - .Range) * 2 + .Marker - .Range * 2 Then
                        result = True
                        .Range += 1
                        .Marker = 0
                    End If
                End If
            End With
        Catch ex As Exception

        End Try
        Return result
    End Function

    Public Sub ForceLevelUp(ByVal crewId As Integer)
        ' Raises Range and resets Marker unconditionally, without the cap of 10 that
        ' TryRandomLevelUp keeps.
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId)
            With crew
                .Range += 1
                .Marker = 0
            End With
        Catch ex As Exception

        End Try
    End Sub

    Public Function GetTrainingCost(ByVal crewId As Integer, ByVal seed As Integer) As Integer
        ' 10 + (possibly reduced level) * 4 + (12 - level) * 2; at level 3 with no reduction, 10 +
        ' 12 + 18 = 40.
        Dim cost As Integer = 10 + GetLevel(crewId, True, seed) * 4 + (12 - GetLevel(crewId, False, 1)) * 2
        Return cost
    End Function

    Public Function GetLevel(ByVal crewId As Integer, Optional ByVal randomize As Boolean = False, Optional ByVal seed As Integer = 1) As Integer
        ' Returns the specialty level (Range), 0 for an unknown id; with randomize, a level above
        ' 1 may be lowered at random.
        Dim level As Integer = 0
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId)
            level = crew.Range
            If randomize AndAlso level > 1 Then
                Dim roll As Integer = Helpers.NextSeededRandom(1, 100, seed)
                Dim drop As Integer = 0
                ' The higher the Limit, the likelier the drop: a seeded roll below Limit subtracts
                ' a seeded 1 to level - 1, so the result stays at least 1.
                If roll < crew.Limit Then
                    drop = Helpers.NextSeededRandom(1, level - 1, seed)
                    level -= drop
                End If
            End If
        Catch ex As Exception

        End Try
        Return level
    End Function

    Public Function GetSpecialty(ByVal crewId As Integer) As Specialty
        ' Left at the enum default 0, which no Specialty member has, when the specialty is not
        ' learned or the id is unknown.
        Dim result As Specialty
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId)
            If HasSpecialty(crew) Then
                result = CType(crew.Speed, Specialty)
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' The specialty in Speed is learned once its linked ability reaches Delay; each pair of
    ''' specialties shares one ability register.
    ''' </summary>
    Public Function HasSpecialty(ByVal crew As DeviceRegisters) As Boolean
        Dim result As Boolean = False
        Select Case CType(crew.Speed, Specialty)
            Case Specialty.FlameCharge, Specialty.LoneFighter
                ' FlameCharge and LoneFighter check register 1, named 戦闘 by GetAbilityName; a
                ' Speed outside 1 to 12 matches no case and stays False.
                If crew.ReadPrimary(CType(1, DeviceRegisters.RegisterIndex)) >= crew.Delay Then : result = True : End If
            Case Specialty.Haggler, Specialty.Negotiator
                If crew.ReadPrimary(CType(5, DeviceRegisters.RegisterIndex)) >= crew.Delay Then : result = True : End If
            Case Specialty.QuickOrders, Specialty.CannonBoost
                If crew.ReadPrimary(CType(0, DeviceRegisters.RegisterIndex)) >= crew.Delay Then : result = True : End If
            Case Specialty.ThiefNose, Specialty.ExplorerInstinct
                If crew.ReadPrimary(CType(2, DeviceRegisters.RegisterIndex)) >= crew.Delay Then : result = True : End If
            Case Specialty.NinjaHeart, Specialty.RumorSpreader
                If crew.ReadPrimary(CType(3, DeviceRegisters.RegisterIndex)) >= crew.Delay Then : result = True : End If
            Case Specialty.DiggerWisdom, Specialty.HighSpeed
                If crew.ReadPrimary(CType(4, DeviceRegisters.RegisterIndex)) >= crew.Delay Then : result = True : End If
        End Select
        Return result
    End Function

    Public Function GetAbilityName(ByVal kind As DeviceRegisters.RegisterIndex) As String
        ' Maps register 0-5 to its display name; these are the same six abilities ApplyRoleEffects
        ' and the conditions use.
        Dim name As String = ""
        Select Case kind
            Case CType(0, DeviceRegisters.RegisterIndex)
                name = "統率"
            Case CType(1, DeviceRegisters.RegisterIndex)
                name = "戦闘"
            Case CType(5, DeviceRegisters.RegisterIndex)
                name = "交渉"
            Case CType(2, DeviceRegisters.RegisterIndex)
                name = "観察"
            Case CType(4, DeviceRegisters.RegisterIndex)
                name = "器用"
            Case CType(3, DeviceRegisters.RegisterIndex)
                name = "知略"
        End Select
        Return name
    End Function

    Public Function GetPersonalityName(ByVal personalityId As Integer) As String
        ' Maps Personality 1-6 to its display name, which RenderCrewCard also uses to build an
        ' image key.
        Dim name As String = ""
        Select Case personalityId
            Case Personality.LoneWolf
                name = "一匹狼"
            Case Personality.Stubborn
                name = "頑固者"
            Case Personality.Honest
                name = "正直者"
            Case Personality.Carefree
                name = "のんきもの"
            Case Personality.Competitive
                name = "負けず嫌い"
            Case Personality.Willful
                name = "わがまま"
        End Select
        Return name
    End Function

    Public Function GetRankIndex(ByVal value As Integer) As Integer
        Dim result As Integer
        ' Same bands as GetRankTier; RenderCrewCard uses the index as a row in the icon strip.
        Select Case value
            Case Is <= 10
                result = 0
            Case Is <= 20
                result = 1
            Case Is <= 35
                result = 2
            Case Is <= 60
                result = 3
            Case Else
                result = 4
        End Select
        Return result
    End Function

    Public Function RenderCrewCard(ByVal crewId As Integer) As Bitmap
        ' Composes a 56x56 card from the personality background, the face scaled to 50x50 at (3,3)
        ' and a 20x20 rank icon at (33,3); the caller owns and must dispose the returned Bitmap.
        Dim card As New Bitmap(56, 56)
        Dim info As MixedRecord = Screens.ShipItems.GetCrewInfo(crewId)
        ' This lookup has no Try, so an unknown id throws to the caller.
        Dim crew As DeviceRegisters = crews("ID" & crewId)
        Dim face As New Bitmap(50, 50)
        Using g As Graphics = Graphics.FromImage(face)
            ' The face image is first scaled into its own 50x50 bitmap and then copied unscaled
            ' onto the card.
            g.DrawImage(Screens.Images.GetImage(info.Tag), 0, 0, 50, 50)
        End Using
        Using g As Graphics = Graphics.FromImage(card)
            g.DrawImage(Screens.Images.GetImage("性格" & GetPersonalityName(crew.Scale)), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            g.DrawImage(face, 3, 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
            Dim rank As Integer = GetRankIndex(crew.Limit)
            ' The icon strip holds one 20-pixel row per rank index, so index 3 takes pixels 60-79.
            g.DrawImage(Screens.Images.GetImage("不満リスト"), 33, 3, New Rectangle(0, rank * 20, 20, 20), GraphicsUnit.Pixel)
        End Using
        ' Only the temporary face bitmap is released here.
        face.Dispose()
        Return card
    End Function
    Public Function GetCaptainPortrait(ByVal crewId As Integer) As Bitmap
        ' Same as RenderCrewCard.
        Return RenderCrewCard(crewId)
    End Function

    Public Function BuildFreeCrewRows(ByVal excluded As Collection) As ArrayList
        ' Lists joined, unflagged crew members not in excluded, showing register 3 (知略) with item
        ' bonus; excluded must not be Nothing, since For Each over Nothing throws.
        Dim rows As New ArrayList
        For Each crew As DeviceRegisters In crews
            With crew
                If .Active Then
                    Dim found As Boolean = False
                    For Each entry As CrewRow In excluded
                        If CInt(entry.GetValue(0)) = .Offset Then
                            found = True
                        End If
                    Next
                    ' Crew members with the mood flag set are left out of this list, as in
                    ' BuildExplorationRows and BuildDiplomacyRows.
                    If Not found AndAlso Not .Enabled Then
                        Dim info As MixedRecord = Screens.ShipItems.GetCrewInfo(.Offset)
                        Dim row As New CrewRow(6)
                        row.SetValue(0, info.Name)
                        row.SetValue(1, GetPersonalityName(.Scale))
                        row.SetValue(2, CStr(ApplyItemBonus(.ReadPrimary(CType(3, DeviceRegisters.RegisterIndex)), CType(3, DeviceRegisters.RegisterIndex), .Mode)))
                        If HasSpecialty(crew) Then
                            row.SetValue(3, GetSkillName(CType(.Speed, Specialty)) & " " & .Range)
                        Else
                            row.SetValue(3, "")
                        End If
                        row(4) = GetRankIndex(.Limit)
                        row.SetValue(5, CStr(.Offset))
                        rows.Add(row)
                    End If
                End If
            End With
        Next
        Return rows
    End Function

    Public Function BuildExplorationRows(ByVal excluded As Collection, ByVal mode As String) As ArrayList
        ' Like BuildFreeCrewRows, but column 2 shows the ability the mode needs and column 3 raw
        ' combat.
        Dim rows As New ArrayList
        For Each crew As DeviceRegisters In crews
            With crew
                If .Active Then
                    Dim found As Boolean = False
                    For Each entry As CrewRow In excluded
                        If CInt(entry.GetValue(0)) = .Offset Then
                            found = True
                        End If
                    Next
                    If Not found AndAlso Not .Enabled Then
                        Dim info As MixedRecord = Screens.ShipItems.GetCrewInfo(.Offset)
                        Dim row As New CrewRow(6)
                        row.SetValue(0, info.Name)
                        row.SetValue(1, GetPersonalityName(.Scale))
                        ' "探検" shows register 0, "調査" register 2 and "発掘" register 4, each with
                        ' item bonus; any other mode leaves column 2 unset.
                        Select Case mode
                            Case "探検"
                                row.SetValue(2, CStr(ApplyItemBonus(.ReadPrimary(CType(0, DeviceRegisters.RegisterIndex)), CType(0, DeviceRegisters.RegisterIndex), .Mode)))
                            Case "調査"
                                row.SetValue(2, CStr(ApplyItemBonus(.ReadPrimary(CType(2, DeviceRegisters.RegisterIndex)), CType(2, DeviceRegisters.RegisterIndex), .Mode)))
                            Case "発掘"
                                row.SetValue(2, CStr(ApplyItemBonus(.ReadPrimary(CType(4, DeviceRegisters.RegisterIndex)), CType(4, DeviceRegisters.RegisterIndex), .Mode)))
                        End Select
                        ' Combat is shown without the item bonus.
                        row.SetValue(3, CStr(.ReadPrimary(CType(1, DeviceRegisters.RegisterIndex))))
                        If HasSpecialty(crew) Then
                            row.SetValue(4, GetSkillName(CType(.Speed, Specialty)) & " " & .Range)
                        Else
                            row.SetValue(4, "")
                        End If
                        row(5) = GetRankIndex(.Limit)
                        row.SetValue(6, CStr(.Offset))
                        rows.Add(row)
                    End If
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Adds the item's Defense as a flat bonus when its Attack is 1 to 6 and matches ability Attack
    ''' - 1; a failed item lookup leaves the value unchanged.
    ''' </summary>
    Private Function ApplyItemBonus(ByVal value As Integer, ByVal kind As DeviceRegisters.RegisterIndex, ByVal itemId As Integer) As Integer
        Dim result As Integer = value
        If itemId > 0 Then
            Try
                Dim item As UnitStats = Screens.ShipItems.GetItem(itemId)
                If item.Attack - 1 = CInt(kind) Then
                    ' An item with Attack 3 and Defense 5 turns an observation (register 2) of 40
                    ' into 45.
                    result = value + item.Defense
                End If
            Catch ex As Exception

            End Try
        End If
        Return result
    End Function

    Public Function BuildDiplomacyRows(ByVal excluded As Collection) As ArrayList
        ' Like BuildFreeCrewRows, but column 2 shows negotiation (register 5) with item bonus.
        Dim rows As New ArrayList
        For Each crew As DeviceRegisters In crews
            With crew
                If .Active Then
                    Dim found As Boolean = False
                    For Each entry As CrewRow In excluded
                        If CInt(entry.GetValue(0)) = .Offset Then
                            found = True
                        End If
                    Next
                    If Not found AndAlso Not .Enabled Then
                        Dim info As MixedRecord = Screens.ShipItems.GetCrewInfo(.Offset)
                        Dim row As New CrewRow(5)
                        row.SetValue(0, info.Name)
                        row.SetValue(1, GetPersonalityName(.Scale))
                        row.SetValue(2, CStr(ApplyItemBonus(.ReadPrimary(CType(5, DeviceRegisters.RegisterIndex)), CType(5, DeviceRegisters.RegisterIndex), .Mode)))
                        If HasSpecialty(crew) Then
                            row.SetValue(3, GetSkillName(CType(.Speed, Specialty)) & " " & .Range)
                        Else
                            row.SetValue(3, "")
                        End If
                        row(4) = GetRankIndex(.Limit)
                        row.SetValue(5, CStr(.Offset))
                        rows.Add(row)
                    End If
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Overwrites the first matching row; with no match nothing is added, so only keys created by
    ''' CreateInitialState or Load can be set.
    ''' </summary>
    Public Sub SetFleetLinkValue(ByVal kind As GameState.UpgradeKind, ByVal first As Integer, ByVal second As Integer, ByVal value As Integer)
        For Each link As QuadBlock In fleetLinks
            With link
                If .First = CInt(kind) AndAlso .Second = first AndAlso .Third = second Then
                    .Fourth = value
                    Exit Sub
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 when no row matches.
    ''' </summary>
    Public Function GetFleetLinkValue(ByVal kind As GameState.UpgradeKind, ByVal first As Integer, ByVal second As Integer) As Integer
        Dim value As Integer = 0
        For Each link As QuadBlock In fleetLinks
            With link
                If .First = CInt(kind) AndAlso .Second = first AndAlso .Third = second Then
                    value = .Fourth
                    Exit For
                End If
            End With
        Next
        Return value
    End Function

    '--------------------------------------
    '　船に乗っている航海士をカウント
    '--------------------------------------
    Private Function CountCrewOnShip(ByVal itemId As Integer, Optional ByVal excludeId As Integer = -1) As Integer
        ' Counts crew members whose equipped item (Mode) is itemId, skipping excludeId; -1 skips
        ' nobody.
        Dim count As Integer = 0
        For Each crew As DeviceRegisters In crews
            With crew
                If .Mode = itemId AndAlso .Offset <> excludeId Then
                    count += 1
                End If
            End With
        Next

        Return count

    End Function

    '--------------------------------------
    '　航海士の所属を設定
    '--------------------------------------
    '　crewId:　見たい航海士のID
    '　value:　代入するID
    Public Sub SetPort(ByVal crewId As Integer, ByVal value As Integer)

        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId) '　航海士
            ' Writes Mode, the equipped item id read by ApplyItemBonus and CountCrewOnShip; an
            ' unknown id is ignored.
            crew.Mode = value
        Catch ex As Exception

        End Try

    End Sub

    '--------------------------------------
    '　航海士の所属を返す
    '--------------------------------------
    '　crewId:　見たい航海士のID
    Public Function GetPort(ByVal crewId As Integer) As Integer
        Dim result As Integer = 0
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId) '　航海士
            ' Returns Mode, or 0 for an unknown id.
            result = crew.Mode
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Lists stock items usable in training: for a crew member with a learned specialty, items with
    ''' Attack 19 whose Defense is exactly the next specialty level, then every item with Attack 13
    ''' to 18.
    ''' </summary>
    Public Function BuildTrainingRows(ByVal crewId As Integer) As ArrayList
        Dim rows As New ArrayList
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId)
            If HasSpecialty(crew) Then
                Dim level As Integer = GetLevel(crewId, False, 1)
                For Each entry As DualBlock In items
                    With entry
                        Dim item As UnitStats = Screens.ShipItems.GetItem(.Primary)
                        Dim kind As Integer = item.Attack
                        ' At specialty level 3 only an Attack 19 item with Defense 4 is offered.
                        If kind = 19 AndAlso level + 1 = item.Defense Then
                            Dim row As New CrewRow(5)
                            row.SetValue(0, item.Name)
                            row.SetValue(1, CStr(.Secondary))
                            row.SetValue(2, "<<")
                            row.SetValue(3, ">>")
                            row.SetValue(4, CStr(0))
                            row.SetValue(5, CStr(.Primary))
                            rows.Add(row)
                        End If
                    End With
                Next
            End If
        Catch ex As Exception

        End Try

        ' This part runs even if the crew lookup failed, so an unknown id still gets the 13-18
        ' items.
        For Each entry As DualBlock In items
            With entry
                Dim item As UnitStats = Screens.ShipItems.GetItem(.Primary)
                Select Case item.Attack
                    Case 13 To 18
                        Dim row As New CrewRow(5)
                        row.SetValue(0, item.Name)
                        row.SetValue(1, CStr(.Secondary))
                        row.SetValue(2, "<<")
                        row.SetValue(3, ">>")
                        row.SetValue(4, CStr(0))
                        row.SetValue(5, CStr(.Primary))
                        rows.Add(row)
                End Select
            End With
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Lists every stock entry with its effect text from FormatEffect, Health, quantity and id.
    ''' </summary>
    Public Function GetCrewItemRows() As ArrayList
        Dim rows As New ArrayList
        For Each entry As DualBlock In items
            With entry
                Dim item As UnitStats = Screens.ShipItems.GetItem(.Primary)
                Dim row As New CrewRow(4)
                row.SetValue(0, item.Name)
                row.SetValue(1, FormatEffect(item.Attack, item.Defense))
                row.SetValue(2, CStr(item.Health))
                row.SetValue(3, CStr(.Secondary))
                row.SetValue(4, CStr(.Primary))
                rows.Add(row)
            End With
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Lists equippable items (Attack up to 12) with copies not yet taken by any crew member, plus
    ''' the item the given crew member already has.
    ''' </summary>
    Public Function BuildDockRows(ByVal crewId As Integer) As ArrayList
        Dim rows As New ArrayList
        Dim current As Integer = 0
        Try
            Dim crew As DeviceRegisters = crews("ID" & crewId)
            current = crew.Mode
        Catch ex As Exception

        End Try

        For Each entry As DualBlock In items
            With entry
                Dim used As Integer = CountCrewOnShip(.Primary, -1)
                Dim item As UnitStats = Screens.ShipItems.GetItem(.Primary)
                Dim effect As SingleRecord = Screens.ShipItems.GetEffect(item.Attack)
                If item.Attack <= 12 Then
                    Dim show As Boolean = False
                    ' Secondary is the stock quantity and used the number equipped, so 3 owned
                    ' with 3 in use are hidden unless one is this crew member's own.
                    If .Secondary > used Then
                        show = True
                    ElseIf .Primary = current Then
                        show = True
                    End If
                    If show Then
                        Dim row As New CrewRow(4)
                        row.SetValue(0, item.Name)
                        row.SetValue(1, FormatEffect(item.Attack, item.Defense))
                        row.SetValue(2, CStr(item.Health))
                        ' The free count shown can be 0 for the crew member's own item.
                        row.SetValue(3, CStr(.Secondary - used))
                        row.SetValue(4, CStr(.Primary))
                        rows.Add(row)
                    End If
                End If
            End With
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Lists stock items with Attack 20; column 8 repeats the Defense value on its own.
    ''' </summary>
    Public Function GetItemList() As ArrayList
        Dim rows As New ArrayList

        For Each entry As DualBlock In items
            With entry
                Dim item As UnitStats = Screens.ShipItems.GetItem(.Primary)
                If item.Attack = 20 Then
                    Dim row As New CrewRow(8)
                    row.SetValue(0, item.Name)
                    row.SetValue(1, FormatEffect(item.Attack, item.Defense))
                    row.SetValue(2, CStr(item.Health))
                    row.SetValue(3, CStr(.Secondary))
                    row.SetValue(4, "<<")
                    row.SetValue(5, ">>")
                    row.SetValue(6, CStr(0))
                    row.SetValue(7, CStr(.Primary))
                    row.SetValue(8, CStr(item.Defense))
                    rows.Add(row)
                End If
            End With
        Next

        Return rows
    End Function

    '　アイコン名を返す
    Public Function GetIconKey(ByVal id As Integer) As String
        ' Ids up to 120 and 160-169 have their own icon; 121-159 share one icon per block, e.g.
        ' 123 maps to oe121 and 155 to oe151. Ids above 169 get "".
        Dim key As String = ""
        Select Case id
            Case Is <= 120
                key = "oe" & id
            Case Is <= 125
                key = "oe121"
            Case Is <= 130
                key = "oe126"
            Case Is <= 135
                key = "oe131"
            Case Is <= 140
                key = "oe136"
            Case Is <= 145
                key = "oe141"
            Case Is <= 150
                key = "oe146"
            Case Is <= 159
                key = "oe151"
            Case Is <= 169
                key = "oe" & id
        End Select
        Return key
    End Function
    Public Function GetCrewItemImage(ByVal id As Integer) As String
        ' Same as GetIconKey.
        Return GetIconKey(id)
    End Function

    ''' <summary>
    ''' Keyed lookup of the stock quantity; 0 when the item is not held.
    ''' </summary>
    Public Function GetItemCount(ByVal id As Integer) As Integer
        Dim count As Integer = 0
        Try
            Dim entry As DualBlock = items("ID" & id)
            count = entry.Secondary
        Catch ex As Exception

        End Try

        Return count
    End Function

    '--------------------------------------
    '　効果の説明を返す
    '--------------------------------------
    Public Function FormatEffect(ByVal kind As Integer, ByVal value As Integer) As String
        ' Starts from the effect's name and appends the value: kinds up to 6 plain, 7 to 12 with
        ' "%", 13 to 18 plain, 19 with "にする", 20 plain.
        Dim text As String
        Dim effect As SingleRecord = Screens.ShipItems.GetEffect(kind)
        text = effect.Name
        Select Case kind
            Case Is <= 6
                text &= CStr(value)
            Case Is <= 12
                text = text & value & "%"
            Case Is <= 18
                text &= CStr(value)
            Case 19
                text = text & value & "にする"
            Case 20
                text &= CStr(value)
        End Select


        Return text
    End Function
    Public Function GetRewardName(ByVal kind As Integer, ByVal value As Integer) As String
        ' Same as FormatEffect.
        Return FormatEffect(kind, value)
    End Function

    Public Function BuildRewardRows() As ArrayList
        ' Lists stock items other than Attack 20 that still have free copies, showing the free
        ' count in column 3.
        Dim rows As New ArrayList
        For Each entry As DualBlock In items
            With entry
                Dim used As Integer = CountCrewOnShip(.Primary, -1)
                Dim item As UnitStats = Screens.ShipItems.GetItem(.Primary)
                Dim effect As SingleRecord = Screens.ShipItems.GetEffect(item.Attack)
                If item.Attack <> 20 AndAlso .Secondary > used Then
                    Dim row As New CrewRow(7)
                    row.SetValue(0, item.Name)
                    row.SetValue(1, FormatEffect(item.Attack, item.Defense))
                    row.SetValue(2, CStr(item.Health))
                    row.SetValue(3, CStr(.Secondary - used))
                    row.SetValue(4, "")
                    row.SetValue(5, "")
                    row.SetValue(6, "")
                    row.SetValue(7, CStr(.Primary))
                    rows.Add(row)
                End If
            End With
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Turns an upgrade kind 8 to 14 plus offset into an item id and adds count copies to the
    ''' stock; count of 0 or less adds nothing.
    ''' </summary>
    Public Sub AddShipUnits(ByVal kind As GameState.UpgradeKind, ByVal offset As Integer, ByVal count As Integer)
        Dim itemId As Integer = 0
        If count <= 0 Then : Exit Sub : End If
        Select Case kind
            ' Kind 9 with offset 2 gives item 122; each kind from 9 to 14 starts 5 ids after the
            ' previous one.
            Case CType(8, GameState.UpgradeKind)
                itemId = 149 + offset
            Case CType(9, GameState.UpgradeKind)
                itemId = 120 + offset
            Case CType(10, GameState.UpgradeKind)
                itemId = 125 + offset
            Case CType(11, GameState.UpgradeKind)
                itemId = 130 + offset
            Case CType(12, GameState.UpgradeKind)
                itemId = 135 + offset
            Case CType(13, GameState.UpgradeKind)
                itemId = 140 + offset
            Case CType(14, GameState.UpgradeKind)
                itemId = 145 + offset
        End Select

        For i As Integer = 1 To count
            AddItem(itemId)
        Next
    End Sub
    Public Sub AddItem(ByVal kind As GameState.UpgradeKind, ByVal offset As Integer, ByVal count As Integer)
        ' Same as AddShipUnits.
        AddShipUnits(kind, offset, count)
    End Sub

    Public Function GetItemQuantity(ByVal id As Integer) As Integer
        ' Linear search for the quantity; gives the same result as GetItemCount, 0 when not held.
        Dim quantity As Integer = 0
        For Each entry As DualBlock In items
            With entry
                If .Primary = id Then
                    quantity = .Secondary : Exit For
                End If
            End With
        Next

        Return quantity
    End Function
    '　アイテムを1個加える
    Public Sub AddItem(ByVal id As Integer)
        ' Raises an existing entry with PresetSecondary(1); a missing key throws and the Catch
        ' creates the entry with quantity 1 under the same "ID" & id key.
        Try
            Dim entry As DualBlock = items("ID" & id)
            entry.PresetSecondary(1)
        Catch ex As Exception
            Dim entry As New DualBlock("王国見聞録2")
            entry.Primary = id
            entry.Secondary = 1
            items.Add(entry, "ID" & id)
        End Try
    End Sub
    Public Sub AddGoods(ByVal id As Integer)
        ' Same as AddItem.
        AddItem(id)
    End Sub

    ''' <summary>
    ''' Applies ForceSecondary(amount) to the entry with the id and removes it by key once its
    ''' Secondary reads 0; an id not in stock is ignored.
    ''' </summary>
    Public Sub ReduceItem(ByVal id As Integer, ByVal amount As Integer)
        For Each entry As DualBlock In items
            With entry
                If .Primary = id Then
                    ' Exit Sub right after the removal means the loop never continues over the
                    ' changed collection.
                    .ForceSecondary(amount) : If .Secondary = 0 Then : items.Remove("ID" & .Primary) : End If : Exit Sub
                End If
            End With
        Next

    End Sub
    Public Sub ConsumeItem(ByVal id As Integer, ByVal amount As Integer)
        ' Same as ReduceItem.
        ReduceItem(id, amount)
    End Sub
    Public Sub RemoveItem(ByVal id As Integer, ByVal amount As Integer)
        ' Same as ReduceItem.
        ReduceItem(id, amount)
    End Sub
    Public Sub lSub(ByVal id As Integer)
        ' Reduces the item by one.
        ReduceItem(id, 1)
    End Sub

    Public Function GetRoleName(ByVal role As CrewRole) As String
        ' Maps a CrewRole to its display name; 0 or an unknown value gives "".
        Dim name As String = ""
        Select Case role
            Case CrewRole.Deputy
                name = "副官"
            Case CrewRole.Strategist
                name = "参謀"
            Case CrewRole.Captain
                name = "艦長"
            Case CrewRole.BoardingLeader
                name = "切込み隊長"
            Case CrewRole.Cook
                name = "料理長"
            Case CrewRole.Gunner
                name = "砲撃手"
            Case CrewRole.Shipwright
                name = "船大工"
            Case CrewRole.Helmsman
                name = "操舵手"
            Case CrewRole.Surveyor
                name = "測量士"
            Case CrewRole.Lookout
                name = "見張り"
        End Select
        Return name
    End Function

    '--------------------------------------
    '　役職による経験を加算する
    '--------------------------------------
    '　shipId:　船のID
    '　bonus:　加算する値
    Public Function ApplyRoleEffects(ByVal shipId As Integer, ByVal bonus As Integer) As String
        ' Gives every crew member with a role on the ship experience for the ability that role
        ' uses, adds a bonus from the ship's Captain, applies personality clashes and returns the
        ' joined level-up messages.
        Dim kind As DeviceRegisters.RegisterIndex
        Dim captainId As Integer
        Dim points As Integer
        Dim message As String = ""
        captainId = 0
        points = 0
        ' bonus 21 or more gives 100 + bonus points, 11-20 gives 50 + bonus, below that 10 +
        ' bonus; bonus 15 gives 65.
        Select Case bonus
            Case Is >= 21
                points = 100 + bonus
            Case Is >= 11
                points = 50 + bonus
            Case Else
                points = 10 + bonus
        End Select

        ' The Captain is the role 1 entry on this ship; captainId stays 0 if none is assigned.
        For Each role As TripleBlock In roles
            With role
                If .First = shipId AndAlso .Third = 1 Then
                    captainId = .Second : Exit For
                End If
            End With
        Next

        For Each role As TripleBlock In roles
            With role
                '　スキルタイプを取得
                If .First = shipId AndAlso .Second > 0 Then
                    Dim roleKind As CrewRole = CType(.Third, CrewRole)
                    Dim learned As Boolean = False
                    Dim text As String = ""
                    Select Case roleKind
                        ' Deputy trains negotiation, Captain and Gunner command, BoardingLeader
                        ' and Shipwright combat, Lookout and Surveyor observation, Helmsman and
                        ' Cook dexterity, Strategist wit.
                        Case CrewRole.Deputy : kind = CType(5, DeviceRegisters.RegisterIndex)
                        Case CrewRole.Captain, CrewRole.Gunner : kind = CType(0, DeviceRegisters.RegisterIndex)
                        Case CrewRole.BoardingLeader, CrewRole.Shipwright : kind = CType(1, DeviceRegisters.RegisterIndex)
                        Case CrewRole.Lookout, CrewRole.Surveyor : kind = CType(2, DeviceRegisters.RegisterIndex)
                        Case CrewRole.Helmsman, CrewRole.Cook : kind = CType(4, DeviceRegisters.RegisterIndex)
                        Case CrewRole.Strategist : kind = CType(3, DeviceRegisters.RegisterIndex)
                    End Select

                    Dim memberPoints As Integer = points
                    ' Members other than the Captain get 1 + command \ 10 extra points, using
                    ' command with item bonus; command 37 adds 4, so 65 becomes 69.
                    If captainId > 0 AndAlso .Third <> 1 Then
                        Dim command As Integer = GetAbilityValue(captainId, CType(0, DeviceRegisters.RegisterIndex), True, False)
                        Dim gain As Integer = 1 + command \ 10
                        memberPoints += gain
                        ' These lookups have no Try of their own, so an unknown id ends the whole
                        ' method with an exception.
                        Dim captain As DeviceRegisters = crews("ID" & captainId)
                        Dim member As DeviceRegisters = crews("ID" & .Second)

                        Dim captainType As Personality = CType(captain.Scale, Personality)
                        Dim memberType As Personality = CType(member.Scale, Personality)
                        ' A member whose personality is 3 away from the Captain's gets
                        ' PreloadLimit(1); the six cases are exactly those pairs.
                        Select Case captainType
                            Case Personality.LoneWolf
                                If memberType = Personality.Carefree Then : member.PreloadLimit(1) : End If
                            Case Personality.Stubborn
                                If memberType = Personality.Competitive Then : member.PreloadLimit(1) : End If
                            Case Personality.Honest
                                If memberType = Personality.Willful Then : member.PreloadLimit(1) : End If
                            Case Personality.Carefree
                                If memberType = Personality.LoneWolf Then : member.PreloadLimit(1) : End If
                            Case Personality.Competitive
                                If memberType = Personality.Stubborn Then : member.PreloadLimit(1) : End If
                            Case Personality.Willful
                                If memberType = Personality.Honest Then : member.PreloadLimit(1) : End If
                        End Select
                    End If

                    ' Trained with bonuses on, so growth rate, Stage and the equipped item all
                    ' apply to memberPoints.
                    Dim gained As Integer = TrainAbility(.Second, kind, memberPoints, learned, True)

                    If gained > 0 Then
                        Dim info As MixedRecord = Screens.ShipItems.GetCrewInfo(.Second)
                        ' The message shows the new value with item bonus and the number of levels
                        ' gained, plus the specialty name if it was just learned.
                        text = info.Name & "の" & GetAbilityName(kind) & "が" & GetAbilityValue(.Second, kind, True, False) & "(+" & gained & ")になった"
                        If learned Then
                            text = text & GetSkillName(GetSpecialty(.Second)) & "を覚えた"
                        End If
                        message = Helpers.JoinMessage(message, text)
                    End If


                End If
            End With
        Next

        Return message
    End Function


    '--------------------------------------
    '　役職の能力値を返す
    '--------------------------------------
    '　shipId:　船のID
    '　role:　役職
    Public Function GetRoleValue(ByVal shipId As Integer, ByVal role As CrewRole, Optional ByVal withDiscount As Boolean = False) As Integer
        ' Returns the ability that the role uses, with item bonus and optional discount, for
        ' whoever fills the role on the ship; an empty role or unknown crew gives 1.
        Dim value As Integer = 1

        '　任命されていない人は無視
        Dim crewId As Integer = FindRoleCrew(shipId, role)
        If crewId > 0 Then
            Try
                Dim crew As DeviceRegisters = crews("ID" & crewId)
                With crew
                    ' The mapping matches ApplyRoleEffects, so a role is valued by the same
                    ' ability it trains.
                    Select Case role
                        Case CrewRole.Deputy
                            value = ApplyItemBonus(.ReadPrimary(CType(5, DeviceRegisters.RegisterIndex)), CType(5, DeviceRegisters.RegisterIndex), .Mode)
                        Case CrewRole.Strategist
                            value = ApplyItemBonus(.ReadPrimary(CType(3, DeviceRegisters.RegisterIndex)), CType(3, DeviceRegisters.RegisterIndex), .Mode)
                        Case CrewRole.Captain
                            value = ApplyItemBonus(.ReadPrimary(CType(0, DeviceRegisters.RegisterIndex)), CType(0, DeviceRegisters.RegisterIndex), .Mode)
                        Case CrewRole.BoardingLeader
                            value = ApplyItemBonus(.ReadPrimary(CType(1, DeviceRegisters.RegisterIndex)), CType(1, DeviceRegisters.RegisterIndex), .Mode)
                        Case CrewRole.Cook
                            value = ApplyItemBonus(.ReadPrimary(CType(4, DeviceRegisters.RegisterIndex)), CType(4, DeviceRegisters.RegisterIndex), .Mode)
                        Case CrewRole.Gunner
                            value = ApplyItemBonus(.ReadPrimary(CType(0, DeviceRegisters.RegisterIndex)), CType(0, DeviceRegisters.RegisterIndex), .Mode)
                        Case CrewRole.Shipwright
                            value = ApplyItemBonus(.ReadPrimary(CType(1, DeviceRegisters.RegisterIndex)), CType(1, DeviceRegisters.RegisterIndex), .Mode)
                        Case CrewRole.Helmsman
                            value = ApplyItemBonus(.ReadPrimary(CType(4, DeviceRegisters.RegisterIndex)), CType(4, DeviceRegisters.RegisterIndex), .Mode)
                        Case CrewRole.Surveyor
                            value = ApplyItemBonus(.ReadPrimary(CType(2, DeviceRegisters.RegisterIndex)), CType(2, DeviceRegisters.RegisterIndex), .Mode)
                        Case CrewRole.Lookout
                            value = ApplyItemBonus(.ReadPrimary(CType(2, DeviceRegisters.RegisterIndex)), CType(2, DeviceRegisters.RegisterIndex), .Mode)
                    End Select

                    ' Here the discount applies after the item bonus, unlike GetAbilityValue; a
                    ' value of 30 with discount 50 becomes 15.
                    If withDiscount Then
                        Dim discount As Integer = RollDiscount(.Limit)
                        If discount > 0 Then
                            value = CInt(Fix(value * (1 - ((100 - discount) / 100))))
                        End If
                    End If
                End With
            Catch ex As Exception

            End Try
        End If

        Return value
    End Function

    ''' <summary>
    ''' Higher values give a larger percentage: 80 or more gives 60-90, 60-79 gives 45-75, 40-59
    ''' gives 30-60, 20-39 gives 20-40, lower gives 0.
    ''' </summary>
    Public Function RollDiscount(ByVal value As Integer) As Integer
        Dim discount As Integer = 0
        Select Case value
            Case Is >= 80
                discount = Helpers.NextRandom(60, 90)
                ' The drawn percentage is cancelled when the second roll's last digit is within
                ' the band's limit (0 here, up to 5 in the lowest band), and callers leave the
                ' value whole on 0.
                If Helpers.NextRandom(1, 100) Mod 10 <= 0 Then : discount = 0 : End If
            Case Is >= 60
                discount = Helpers.NextRandom(45, 75)
                If Helpers.NextRandom(1, 100) Mod 10 <= 1 Then : discount = 0 : End If
            Case Is >= 40
                discount = Helpers.NextRandom(30, 60)
                If Helpers.NextRandom(1, 100) Mod 10 <= 3 Then : discount = 0 : End If
            Case Is >= 20
                discount = Helpers.NextRandom(20, 40)
                If Helpers.NextRandom(1, 100) Mod 10 <= 5 Then : discount = 0 : End If
            Case Else
                discount = 0
        End Select
        Return discount
    End Function

    ''' <summary>
    ''' Returns the crew id in the role slot, 0 if empty or if the ship has no such slot.
    ''' </summary>
    Public Function FindRoleCrew(ByVal shipId As Integer, ByVal role As CrewRole) As Integer
        Dim crewId As Integer = 0
        For Each entry As TripleBlock In roles
            With entry
                If .First = shipId AndAlso .Third = CInt(role) Then
                    crewId = .Second : Exit For
                End If
            End With
        Next

        Return crewId
    End Function

    ''' <summary>
    ''' Returns the first role found for the crew id, or 0, which no CrewRole member uses.
    ''' </summary>
    Public Function GetRoleOfCrew(ByVal crewId As Integer) As CrewRole
        Dim role As CrewRole
        For Each entry As TripleBlock In roles
            With entry
                If .Second = crewId Then
                    role = CType(.Third, CrewRole) : Exit For
                End If
            End With
        Next

        Return role
    End Function

    ''' <summary>
    ''' True if the crew id sits in any role slot on any ship; ApplyMoodChange uses this.
    ''' </summary>
    Public Function IsRoleAssigned(ByVal crewId As Integer) As Boolean
        Dim assigned As Boolean = False
        For Each entry As TripleBlock In roles
            With entry
                If .Second = crewId Then
                    assigned = True : Exit For
                End If
            End With
        Next

        Return assigned
    End Function

    ''' <summary>
    ''' Only fills an existing slot; a ship/role pair with no row is ignored, and nothing clears the
    ''' crew id from another slot.
    ''' </summary>
    Public Sub SetRoleCrew(ByVal shipId As Integer, ByVal role As CrewRole, ByVal crewId As Integer)
        For Each entry As TripleBlock In roles
            With entry
                If .First = shipId AndAlso .Third = CInt(role) Then
                    .Second = crewId : Exit Sub
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Moves roles 1-8 of ship shipId + 1 down onto shipId and empties them on shipId + 1; shipId's
    ''' previous assignments are overwritten.
    ''' </summary>
    Public Sub ShiftRoles(ByVal shipId As Integer)
        Dim moved(8) As Integer
        ' Ship 5 and above have no following ship to pull from here.
        If shipId >= 5 Then : Exit Sub : End If
        ' moved(1..8) holds the crew ids taken from the next ship; a missing role leaves 0, which
        ' then empties the target slot.
        For r As Integer = 1 To 8
            For Each entry As TripleBlock In roles
                With entry
                    If .First = shipId + 1 AndAlso .Third = r Then
                        moved(r) = .Second
                        .Second = 0
                        Exit For
                    End If
                End With
            Next
        Next
        For r As Integer = 1 To 8
            For Each entry As TripleBlock In roles
                With entry
                    If .First = shipId AndAlso .Third = r Then
                        .Second = moved(r)
                        Exit For
                    End If
                End With
            Next
        Next
    End Sub

    ''' <summary>
    ''' Overwrites the first matching row's value; with no match nothing is added.
    ''' </summary>
    Public Sub SetBondValue(ByVal first As Integer, ByVal second As Integer, ByVal role As CrewRole, ByVal value As Integer)
        For Each bond As QuadStore In bonds
            With bond
                If .First = first AndAlso .Second = second AndAlso .Fourth = CInt(role) Then
                    .Third = value
                    Exit Sub
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 when no row matches.
    ''' </summary>
    Public Function GetBondValue(ByVal first As Integer, ByVal second As Integer, ByVal role As CrewRole) As Integer
        Dim value As Integer = 0
        For Each bond As QuadStore In bonds
            With bond
                If .First = first AndAlso .Second = second AndAlso .Fourth = CInt(role) Then
                    value = .Third : Exit For
                End If
            End With
        Next
        Return value
    End Function

    ''' <summary>
    ''' 30 * (1 + (level - 1) * 13 / 100), truncated: level 1 costs 30 and level 11 costs 69.
    ''' </summary>
    Public Function GetBaseCost(ByVal level As Integer) As Integer
        Dim cost As Integer = CInt(Fix(30 * (1 + (level - 1) * 13 / 100)))
        Return cost
    End Function

    ''' <summary>
    ''' Fills kinds and values entries 0 to 47 with ConditionKind numbers and required amounts;
    ''' CreateInitialState picks from them through a shuffled order.
    ''' </summary>
    Private Sub BuildConditionTable(ByRef kinds() As Integer, ByRef values() As Integer, ByVal seed As Integer)
        Dim picks() As Integer = Helpers.CreateShuffledSequence(20, 20, 40, seed)

        '　0-4
        For i As Integer = 0 To 4
            ' CrewCount conditions need 4, 8, 12, 16 and 20 crew.
            kinds(i) = 1
            values(i) = (i + 1) * 4
        Next

        '　5-7
        For i As Integer = 5 To 7
            kinds(i) = 2
            ' IslandsVisited needs 10, 15 or 20, and HasDock at index 8 needs no amount.
            values(i) = (i - 3) * 5
        Next

        '　8-8
        kinds(8) = 3
        values(8) = 0

        '　9-12
        Dim steps() As Integer = {4, 10, 22, 40}
        For i As Integer = 9 To 12
            kinds(i) = 4
            ' BattlePoints steps are 4, 10, 22 and 40.
            values(i) = steps(i - 9)
        Next

        '　13-16
        For i As Integer = 13 To 16
            kinds(i) = 5
            ' GoodsTraded needs 8-32 and Level 6-30 in steps of 6.
            values(i) = (i - 12) * 8
        Next

        '　17-21
        For i As Integer = 17 To 21
            kinds(i) = 6
            values(i) = (i - 16) * 6
        Next

        '　22-23
        For i As Integer = 22 To 23
            kinds(i) = 7
            ' FleetSize needs 2 or 3 ships; BlueprintCount needs 3, 6 or 9.
            values(i) = (i - 20)
        Next

        '　24-26
        For i As Integer = 24 To 26
            kinds(i) = 8
            values(i) = (i - 23) * 3
        Next

        '　27-29
        For i As Integer = 27 To 29
            kinds(i) = 9
            ' RuinsExcavated needs 4, 8 or 12, QuestsCompleted 10 to 40 and SalesTotal 40000 to
            ' 120000.
            values(i) = (i - 26) * 4
        Next

        '　30-33
        For i As Integer = 30 To 33
            kinds(i) = 10
            values(i) = (i - 29) * 10
        Next

        '　34-36
        For i As Integer = 34 To 36
            kinds(i) = 11
            values(i) = (i - 33) * 40000
        Next

        '　37-41
        For i As Integer = 37 To 41
            ' Indexes 37-41 become region kinds 12-16 with picks(0..4) * 100 as the amount.
            kinds(i) = i - 25
            values(i) = picks(i - 37) * 100
        Next

        '　42-47
        For i As Integer = 42 To 47
            ' Indexes 42-47 become ability kinds 17-22 with picks(6..11) used directly as the
            ' required ability.
            kinds(i) = 17 + i - 42
            values(i) = picks(6 + i - 42)
        Next

    End Sub

    '　データをクリアする
    Private Sub ClearAll()
        ' Empties all five collections so Load and CreateInitialState start from nothing.
        crews.Clear()
        fleetLinks.Clear()
        roles.Clear()
        items.Clear()
        bonds.Clear()
    End Sub

    ''' <summary>
    ''' Serializes the five collections into sections joined by "/", records within a section joined
    ''' by ":"; the order crews, fleet links, roles, items, bonds must match Load, and no record's
    ''' text may contain either separator.
    ''' </summary>
    Public Function Save() As String
        Dim parts(4) As String
        For Each crew As DeviceRegisters In crews
            With crew
                parts(0) &= .Serialize() & ":"
            End With
        Next
        ' Removes the trailing ":" left by the loop.
        parts(0) = Helpers.TrimLastChar(parts(0))


        For Each link As QuadBlock In fleetLinks
            With link
                parts(1) &= .Serialize() & ":"
            End With
        Next
        parts(1) = Helpers.TrimLastChar(parts(1))


        For Each role As TripleBlock In roles
            With role
                parts(2) &= .Serialize() & ":"
            End With
        Next
        parts(2) = Helpers.TrimLastChar(parts(2))


        For Each entry As DualBlock In items
            With entry
                parts(3) &= .Serialize() & ":"
            End With
        Next
        parts(3) = Helpers.TrimLastChar(parts(3))


        For Each bond As QuadStore In bonds
            With bond
                parts(4) &= .Serialize() & ":"
            End With
        Next
        parts(4) = Helpers.TrimLastChar(parts(4))


        Dim result As String = Join(parts, "/")

        Return result
    End Function

    Public Sub Load(ByVal data As String)
        ' Rebuilds all collections from Save's format; at least four "/" sections are needed, and
        ' an empty section leaves its collection empty.
        Dim parts() As String = data.Split("/"c)
        ClearAll()
        '　航海士の読み込み
        If parts(0) <> "" Then
            Dim values() As String = parts(0).Split(":"c)
            For i As Integer = 0 To values.Length - 1
                Dim crew As New DeviceRegisters("王国見聞録2", values(i))
                ' Crews are keyed by their own Offset, the id every "ID" & crewId lookup uses.
                crews.Add(crew, "ID" & crew.Offset)
            Next
        End If

        If parts(1) <> "" Then
            Dim values() As String = parts(1).Split(":"c)
            For i As Integer = 0 To values.Length - 1
                Dim link As New QuadBlock("王国見聞録2", values(i))
                fleetLinks.Add(link)
            Next
        End If

        '　役職の読み込み
        If parts(2) <> "" Then
            Dim values() As String = parts(2).Split(":"c)
            For i As Integer = 0 To values.Length - 1
                Dim role As New TripleBlock("王国見聞録2", values(i))
                roles.Add(role)
            Next
        End If

        If parts(3) <> "" Then
            Dim values() As String = parts(3).Split(":"c)
            For i As Integer = 0 To values.Length - 1
                Dim entry As New DualBlock("王国見聞録2", values(i))
                ' Items are keyed by Primary so AddItem and GetItemCount find them.
                items.Add(entry, "ID" & entry.Primary)
            Next
        End If

        ' Without a fifth section the bond table is rebuilt zeroed, in the same layout
        ' CreateInitialState uses.
        If UBound(parts) >= 4 Then
            Dim values() As String = parts(4).Split(":"c)
            For i As Integer = 0 To values.Length - 1
                Dim bond As New QuadStore("王国見聞録2", values(i))
                bonds.Add(bond)
            Next
        Else

            For k As Integer = 0 To 2
                For i As Integer = 0 To 5
                    For r As Integer = 1 To 8
                        Dim bond As New QuadStore("王国見聞録2")
                        With bond
                            .First = k
                            .Second = i
                            .Fourth = r
                            .Third = 0
                        End With
                        bonds.Add(bond)
                    Next
                Next
                For r As Integer = 9 To 10
                    Dim bond As New QuadStore("王国見聞録2")
                    With bond
                        .First = k
                        .Second = 6
                        .Fourth = r
                        .Third = 0
                    End With
                    bonds.Add(bond)
                Next
            Next
        End If

    End Sub

    '　初期状態にする
    Public Sub CreateInitialState(ByVal seed As Integer)
        ' Generates a new game from seed: twenty sub-seeds drive all random tables, so the same
        ' seed always yields the same crew, conditions and layout.
        Dim seeds() As Integer = Helpers.CreateRandomArray(20, 1, 10000000, seed)
        ClearAll()

        ' Crew data comes from the ShipItems crew list, and each crew takes position index in
        ' every table below, so the list must not be longer than those tables.
        Dim list As Collection = Screens.ShipItems.GetCrewList()

        Dim personalities() As Integer = Helpers.CreateShuffledSequence(50, 1, 6, seeds(0))
        Dim specialties() As Integer = Helpers.CreateShuffledSequence(50, 1, 12, seeds(1))
        Dim thresholds() As Integer = Helpers.CreateShuffledSequence(50, 12, 36, seeds(2))
        Dim ports() As Integer = Helpers.CreateShuffledSequence(50, 1, 20, seeds(3))
        Dim command() As Integer = Helpers.CreateShuffledSequence(50, 1, 20, seeds(4))
        Dim combat() As Integer = Helpers.CreateShuffledSequence(50, 1, 20, seeds(5))
        Dim observation() As Integer = Helpers.CreateShuffledSequence(50, 1, 20, seeds(6))
        Dim wit() As Integer = Helpers.CreateShuffledSequence(50, 1, 20, seeds(7))
        Dim dexterity() As Integer = Helpers.CreateShuffledSequence(50, 1, 20, seeds(8))
        Dim negotiation() As Integer = Helpers.CreateShuffledSequence(50, 1, 20, seeds(9))

        Dim slot1() As Integer = Helpers.CreateShuffledSequence(50, 1, 10, seeds(10))
        Dim slot2() As Integer = Helpers.CreateShuffledSequence(50, 1, 10, seeds(11))
        Dim slot3() As Integer = Helpers.CreateShuffledSequence(50, 1, 10, seeds(12))
        Dim slot4() As Integer = Helpers.CreateShuffledSequence(50, 1, 10, seeds(13))
        Dim slot5() As Integer = Helpers.CreateShuffledSequence(50, 1, 10, seeds(14))
        Dim slot6() As Integer = Helpers.CreateShuffledSequence(50, 1, 10, seeds(15))

        ' A shuffled order over the 48 conditions; each crew member not joined at the start takes
        ' the next one.
        Dim order() As Integer = Helpers.CreateShuffledSequence(48, 0, 47, seeds(16))

        Dim kinds(49) As Integer
        Dim values(49) As Integer
        BuildConditionTable(kinds, values, seeds(17))
        Dim index As Integer = 0
        Dim conditionIndex As Integer = 0

        For Each info As MixedRecord In list
            Dim crew As New DeviceRegisters("王国見聞録2")
            With crew
                ' Code becomes both Offset and the collection key, linking the record to
                ' GetCrewInfo.
                .Offset = info.Code
                .Scale = personalities(index)
                .Speed = specialties(index)
                ' Delay is the ability level at which the crew's specialty unlocks in
                ' HasSpecialty.
                .Delay = thresholds(index)
                .Threshold = ports(index)
                crew(CType(0, DeviceRegisters.RegisterIndex)) = command(index)
                crew(CType(1, DeviceRegisters.RegisterIndex)) = combat(index)
                crew(CType(2, DeviceRegisters.RegisterIndex)) = observation(index)
                crew(CType(3, DeviceRegisters.RegisterIndex)) = wit(index)
                crew(CType(4, DeviceRegisters.RegisterIndex)) = dexterity(index)
                crew(CType(5, DeviceRegisters.RegisterIndex)) = negotiation(index)
                .LoadSlots(slot1(index), slot2(index), slot3(index), slot4(index), slot5(index), slot6(index))

                ' Codes 1 and 2 start joined and get no condition; every other crew member starts
                ' unjoined with a condition.
                If info.Code <= 2 Then
                    .Active = True
                Else
                    .Active = False
                    .Timeout = kinds(order(conditionIndex))
                    .Retries = values(order(conditionIndex))
                    conditionIndex += 1
                End If

            End With
            ' A duplicate Code would throw here, since Collection keys must be unique.
            crews.Add(crew, "ID" & info.Code)
            index += 1
        Next

        ' 11 kinds x 3 x 6 gives 198 fleet link rows, all starting at 0.
        For k As Integer = 1 To 11
            For i As Integer = 0 To 2
                For j As Integer = 0 To 5
                    Dim link As New QuadBlock("王国見聞録2")
                    With link
                        .First = k
                        .Second = i
                        .Third = j
                        .Fourth = 0
                    End With
                    fleetLinks.Add(link)
                Next
            Next
        Next

        '　役職を設定
        For s As Integer = 0 To 5
            ' Ships 0-5 each get role slots 1-8 with no crew assigned.
            For r As Integer = 1 To 8
                Dim role As New TripleBlock("王国見聞録2")
                With role
                    .First = s
                    .Third = r
                End With
                roles.Add(role)
            Next
        Next

        ' Ship 6 gets only roles 9 and 10, Strategist and Surveyor.
        Dim extraRole1 As New TripleBlock("王国見聞録2")
        Dim extraRole2 As New TripleBlock("王国見聞録2")

        With extraRole1
            .First = 6
            .Third = 9
        End With
        roles.Add(extraRole1)

        With extraRole2
            .First = 6
            .Third = 10
        End With
        roles.Add(extraRole2)

        ' Three groups of 6 x 8 bonds plus two for ship 6, 150 rows at 0, matching Load's
        ' fallback.
        For k As Integer = 0 To 2
            For i As Integer = 0 To 5
                For r As Integer = 1 To 8
                    Dim bond As New QuadStore("王国見聞録2")
                    With bond
                        .First = k
                        .Second = i
                        .Fourth = r
                        .Third = 0
                    End With
                    bonds.Add(bond)
                Next
            Next
            For r As Integer = 9 To 10
                Dim bond As New QuadStore("王国見聞録2")
                With bond
                    .First = k
                    .Second = 6
                    .Fourth = r
                    .Third = 0
                End With
                bonds.Add(bond)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Opposing personalities differ by 3 (1-4, 2-5, 3-6), which EvaluateCrewPattern and
    ''' ApplyRoleEffects both rely on.
    ''' </summary>
    Public Enum Personality As Integer
        LoneWolf = 1
        Stubborn = 2
        Honest = 3
        Carefree = 4
        Competitive = 5
        Willful = 6
    End Enum

    ''' <summary>
    ''' Values match the kinds written by BuildConditionTable and read from Timeout in the
    ''' recruitment checks.
    ''' </summary>
    Public Enum ConditionKind As Integer
        CrewCount = 1
        IslandsVisited = 2
        HasDock = 3
        BattlePoints = 4
        GoodsTraded = 5
        Level = 6
        FleetSize = 7
        BlueprintCount = 8
        RuinsExcavated = 9
        QuestsCompleted = 10
        SalesTotal = 11
        TradeGoodsOne = 12
        TradeGoodsTwo = 13
        TradeGoodsThree = 14
        TradeGoodsFour = 15
        TradeGoodsFive = 16
        CommandSkill = 17
        CombatSkill = 18
        ObservationSkill = 19
        WitSkill = 20
        DexteritySkill = 21
        NegotiationSkill = 22
    End Enum

    ''' <summary>
    ''' The later names reuse the first twelve values, so a Select Case on either name reaches the
    ''' same branch.
    ''' </summary>
    Public Enum Specialty As Integer
        FlameCharge = 1
        LoneFighter = 2
        Haggler = 3
        Negotiator = 4
        QuickOrders = 5
        CannonBoost = 6
        ThiefNose = 7
        ExplorerInstinct = 8
        NinjaHeart = 9
        RumorSpreader = 10
        DiggerWisdom = 11
        HighSpeed = 12
        '　各画面での呼び名
        Boarding = FlameCharge
        WarGenius = LoneFighter
        Range = LoneFighter
        ルインアーマーマスタリー = LoneFighter
        吹っかけ名人 = Haggler
        暗算 = Negotiator
        Entertainer = Negotiator
        Hero = QuickOrders
        Gunnery = CannonBoost
        宝探しマスタリー = ThiefNose
        Support = ThiefNose
        Melee = ExplorerInstinct
        Strategist = NinjaHeart
        Merchant = RumorSpreader
        発掘センスマスタリー = DiggerWisdom
        Evasion = HighSpeed
    End Enum

    ''' <summary>
    ''' Roles 1-8 exist on ships 0-5; 9 and 10 exist only on ship 6. The later names reuse those
    ''' values.
    ''' </summary>
    Public Enum CrewRole As Integer
        Captain = 1
        Deputy = 2
        BoardingLeader = 3
        Gunner = 4
        Lookout = 5
        Helmsman = 6
        Cook = 7
        Shipwright = 8
        Strategist = 9
        Surveyor = 10
        '　航海中の呼び名
        Navigator = Lookout
        Quartermaster = Captain
        Purser = Deputy
        Carpenter = Shipwright
        Admiral = Surveyor
    End Enum

    ''' <summary>
    ''' The later names are aliases of the first two values.
    ''' </summary>
    Public Enum Tier As Integer
        FirstTier = 1
        SecondTier = 2
        ThirdTier = 3
        FourthTier = 4
        '　報酬の種類としての呼び名
        航海士アイテム = FirstTier
        Navigator = FirstTier
        ShipItem = SecondTier
        Ship = SecondTier
    End Enum

End Class
