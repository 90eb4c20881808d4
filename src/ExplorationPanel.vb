' Runs the exploration screen on top of ExpeditionView, drawing the chosen map area's status on
' the side picture box and responding to map events. On confirmation it resolves an expedition: it
' rolls whether a battle happens, applies crew specialty effects, charges costs, advances the
' area's progress and grants gold, supplies, fame and items. It then trains the crew, shows the
' results and redraws every area. All of this works through SelectedSlot, AssignedSlots and Cost,
' which the base class shares, and FinishExpedition reads AssignedSlots only for as many slots as
' the exploration upgrade level allows.
Partial Public Class ExplorationPanel
	Inherits ExpeditionView


    ''' <summary>
    ''' Bound to the base class Map in the constructor; WithEvents lets the Handles clauses below
    ''' receive AreaClicked, Cleared and AreaFound.
    ''' </summary>
    Private WithEvents cMap As MapPanel
    ''' <summary>
    ''' Holds the second menu button; its eClick event is wired by AddHandler in the constructor
    ''' rather than by a Handles clause.
    ''' </summary>
    Private WithEvents cExcute As MenuButton
    Private ptMapLeft As PictureBox  'ptMapLeftの部分

#Region "現在進行中の探検表示"
    ''' <summary>
    ''' areaIndex is zero-based while every Islands lookup takes areaIndex + 1; a negative index
    ''' draws only the background and border and resets Cost to 0.
    ''' </summary>
    Private Sub DrawAreaInfo(ByVal areaIndex As Integer)
        Dim sFont As New Font("MS UI Gothic", 12)
        Using g As Graphics = Graphics.FromImage(ptMapLeft.Image)
            With g
                ' Copies the region of the "探検" image that lies at the picture box's own position
                ' and size, so the panel shows the part of that picture behind it.
                .DrawImage(Screens.Images.GetImage("探検"), 0, 0, New Rectangle(ptMapLeft.Left, ptMapLeft.Top, ptMapLeft.Width, ptMapLeft.Height), GraphicsUnit.Pixel)

                'ベースの黒塗り
                Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(ptMapLeft.Width, ptMapLeft.Height), Color.Black, 30)
                Helpers.DrawBorder(g, ptMapLeft.Width, ptMapLeft.Height, 1, Color.Gold)
            End With


            '探検表示 ptMapLeft
            If areaIndex >= 0 Then
                Helpers.DrawAlignedText(g, AreaNames(areaIndex), sFont, New Rectangle(2, 8, ptMapLeft.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                Dim spot As MediumSettings = Screens.Islands.GetSpot(Screens.Game.ShipCount, areaIndex + 1)
                ' Counter3 sets the star count: stars 1 to 4 are bronze, 5 to 8 silver and 9
                ' onward gold, spaced 20 px from x = 2; with Counter3 = 6, the two silver stars
                ' land at x = 82 and 102.
                For i As Integer = 1 To spot.Counter3
                    If i <= 4 Then
                        g.DrawImage(Screens.Images.GetImage("星bronze15"), 2 + (i - 1) * 20, 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                    ElseIf i <= 8 Then
                        g.DrawImage(Screens.Images.GetImage("星silver15"), 2 + (i - 1) * 20, 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                    Else
                        g.DrawImage(Screens.Images.GetImage("星gold15"), 2 + (i - 1) * 20, 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                    End If
                Next

                Dim spotCost As Integer = Screens.Islands.GetSpotCost(Screens.Game.ShipCount, areaIndex + 1)
                Dim spotValue As Integer = Screens.Islands.GetSpotValue(Screens.Game.ShipCount, areaIndex + 1)
                ' Shows the area's progress, Counter2, against the total returned by GetSpotCost,
                ' with the fee from GetSpotValue on the next row.
                Helpers.DrawAlignedText(g, "探検 " & spot.Counter2 & " / " & spotCost, sFont, New Rectangle(2, 50, ptMapLeft.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "探検費用 " & spotValue, sFont, New Rectangle(2, 70, ptMapLeft.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                '注目改良
                If Screens.Islands.HasRuinAt(Screens.Game.ShipCount, areaIndex + 1) Then
                    ' The ruin name is drawn only when HasRuinAt is true, and the completion
                    ' notice only when IsSpotMaxed is also true.
                    Dim ruinId As Integer = Screens.Islands.FindRuinIdAt(Screens.Game.ShipCount, areaIndex + 1)
                    Helpers.DrawAlignedText(g, Screens.Islands.GetIslandName(ruinId), sFont, New Rectangle(2, 90, ptMapLeft.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    If Screens.Islands.IsSpotMaxed(Screens.Game.ShipCount, areaIndex + 1) Then
                        Helpers.DrawAlignedText(g, "このエリアの探検は完了しています", sFont, New Rectangle(2, 110, ptMapLeft.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End If
                End If

                ' Cost keeps the fee of the area currently shown and is set before RefreshInfoBar
                ' is called.
                Cost = spotValue
                RefreshInfoBar()   '予約ボタン状況を確認

            Else
                Cost = 0
            End If
        End Using
        ' Refresh runs after the Using block has released the Graphics, so the finished image is
        ' shown; the font is created outside that block and is disposed separately.
        ptMapLeft.Refresh()
        sFont.Dispose()
    End Sub
#End Region

#Region "探検を終了させる"
    ''' <summary>
    ''' Steps run in a fixed order: gather the crew, roll for battle, apply specialties, charge
    ''' costs, resolve battle and banquet, work the spot, compute fame and experience, train the
    ''' crew, then pay out and show results.
    ''' </summary>
    Private Sub FinishExpedition()
        Dim renown As Integer
        Dim banquetLevel As Integer = 0
        Dim gold As Integer = 0
        Dim totalLeadership As Integer = 0
        Dim totalCombat As Integer = 0
        Dim supplies As Integer = 0
        Dim experience As Integer = 0
        Dim resultText As String = ""
        Dim items As New Collection		    'アイテム獲得表示
        Dim capacity As Integer

        ' power adds each assigned member's value to VoyageCount + ActionPoints + 2 and seeds
        ' later rolls; for example, 3 voyages, 5 action points and members 12 and 7 give 10 + 19 =
        ' 29.
        Dim power As Integer = Screens.Game.VoyageCount + Screens.Game.ActionPoints + 2
        ' Six slots are reserved, but only the first GetUpgradeLevel(Exploration) are read;
        ' unassigned slots stay 0 and every later loop skips them.
        Dim members(5) As Integer
        Dim memberTexts(5) As String

        Dim spot As MediumSettings = Screens.Islands.GetSpot(Screens.Game.ShipCount, SelectedSlot + 1)

        Dim memberCount As Integer = 0
        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Exploration) - 1
            If AssignedSlots(i) > 0 Then
                members(i) = AssignedSlots(i)
                memberCount += 1

                'しりょく
                power += members(i)
            End If
        Next

        Dim battle As Boolean = False
        ' A battle happens when the first value drawn from 1..100 is below the first drawn from
        ' 1..(spot level × 20); at level 3 that range is 1..60. The second values are used later
        ' for the gold and yield checks.
        Dim argD1 As Integer() = Helpers.CreateShuffledSequence(2, 1, 100, power + SelectedSlot + 1)
        Dim argD2 As Integer() = Helpers.CreateShuffledSequence(2, 1, Screens.Islands.GetSpotLevel(Screens.Game.ShipCount, SelectedSlot + 1) * 20, spot.Counter2 + Screens.Game.VoyageCount)
        If argD1(0) < argD2(0) Then battle = True

        '戦闘処理
        Dim combatValue As Integer
        Dim leadershipValue As Integer
        Dim rolls As Integer()

        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Exploration) - 1
            If members(i) > 0 Then
                leadershipValue = Screens.Ships.GetAbilityValue(members(i), DeviceRegisters.RegisterIndex.Leadership, True, True)
                ' Each member gets three rolls: rolls(0) is checked for Hero, rolls(1) for
                ' WarGenius and rolls(2) for Entertainer.
                rolls = Helpers.CreateRandomArray(3, 1, 100, power + members(i) * 3)
                combatValue = Screens.Ships.GetAbilityValue(members(i), DeviceRegisters.RegisterIndex.Combat, True, True)
                memberTexts(i) = Screens.Ships.GetCrewName(members(i))

                '称号等での影響下
                If Screens.Ships.GetSpecialty(members(i)) = CrewManager.Specialty.Hero Then
                    '#1 英雄の技術力上昇
                    If rolls(0) <= Screens.Ships.GetTrainingCost(members(i), rolls(0)) Then
                        ' Scales leadership by 1 + level/10; leadership 40 at level 5 becomes 40 ×
                        ' 1.5 = 60, and the Double result is rounded back into the Integer.
                        leadershipValue = leadershipValue * (1 + Screens.Ships.GetLevel(members(i), False, 1) / 10)
                        memberTexts(i) = Helpers.AppendLine(memberTexts(i), Screens.Ships.GetSkillName(CrewManager.Specialty.Hero) & "が発動")

                        If Screens.Ships.TryRandomLevelUp(members(i), rolls(0)) Then
                            memberTexts(i) = memberTexts(i) & " (Lv" & Screens.Ships.GetLevel(members(i), False, 1) & "になった)"
                        End If

                    End If

                ElseIf battle AndAlso Screens.Ships.GetSpecialty(members(i)) = CrewManager.Specialty.WarGenius Then
                    '#2 戦の天才上昇
                    If rolls(1) <= Screens.Ships.GetTrainingCost(members(i), rolls(1)) Then
                        combatValue = combatValue * (1 + Screens.Ships.GetLevel(members(i), False, 1) / 10)
                        memberTexts(i) = Helpers.AppendLine(memberTexts(i), Screens.Ships.GetSkillName(CrewManager.Specialty.WarGenius) & "が発動")

                        If Screens.Ships.TryRandomLevelUp(members(i), rolls(1)) Then
                            memberTexts(i) = memberTexts(i) & " (Lv" & Screens.Ships.GetLevel(members(i), False, 1) & "になった)"
                        End If

                    End If

                ElseIf Screens.Ships.GetSpecialty(members(i)) = CrewManager.Specialty.Entertainer AndAlso rolls(2) <= 10 + Screens.Ships.GetLevel(members(i), True, rolls(2)) * 4 Then
                    '#7 宴会芸人
                    banquetLevel = banquetLevel + Screens.Ships.GetLevel(members(i), False, 1)
                    ' banquetLevel sums the levels of every Entertainer that fired and later
                    ' decides the meeting roll.
                    memberTexts(i) = Helpers.AppendLine(memberTexts(i), Screens.Ships.GetSkillName(CrewManager.Specialty.Entertainer) & "が発動")

                    If Screens.Ships.TryRandomLevelUp(members(i), rolls(2)) Then
                        memberTexts(i) = memberTexts(i) & " (Lv" & Screens.Ships.GetLevel(members(i), False, 1) & "になった)"
                    End If

                End If

                totalLeadership = totalLeadership + leadershipValue
                totalCombat = totalCombat + combatValue

                ' Every assigned member is passed to SetMoodFlag once its values have been added
                ' to the totals.
                Screens.Ships.SetMoodFlag(members(i))   'エビデンス消去
            End If
        Next

        '探検結果処理
        renown = Screens.Game.GetCapacityCost(memberCount, 0)
        ' renown and capacity both come from the member count; renown is also passed to
        ' ShowResults.
        Screens.Game.AddRenown(renown)

        capacity = Screens.Game.GetCapacity(memberCount, 0)
        Screens.Game.ConsumeActionPoints(capacity, True)

        Dim cost As Integer = Screens.Islands.GetSpotValue(Screens.Game.ShipCount, SelectedSlot + 1)
        Screens.Game.SpendGold(cost)

        ' Supplies are (2 × Counter3 − 1) × 10, so Counter3 = 4 gives 70.
        supplies = (spot.Counter3 + spot.Counter3 - 1) * 10

        ' When the second battle-check value is 40 or less, gold starts at Counter3² × 100, for
        ' example 900 at Counter3 = 3.
        If argD1(1) <= 40 Then
            'ボスでかつ運がいい
            gold = spot.Counter3 ^ 2 * 100
        End If

        '#2のチームボーナス
        Dim teambonus As Boolean = False
        Dim teamHosei As Integer = 0
        If memberCount > 1 Then
            ' With two or more members, a positive EvaluateCrewPattern percentage raises both
            ' totals, and Fix truncates the result; 15% on 200 gives 230.
            teamHosei = Screens.Ships.EvaluateCrewPattern(members)
            If teamHosei > 0 Then
                teambonus = True
                totalLeadership = Fix(totalLeadership * (1 + teamHosei / 100))
                totalCombat = Fix(totalCombat * (1 + teamHosei / 100))
            End If
        End If

        '親密度
        Dim aitetsu As Boolean = False
        If battle Then
            ' In a battle the combat total must reach RollSpotYieldAt. Success grants a companion
            ' record item, or gold when no candidate is found. Failure halves leadership with
            ' Integer rounding, so 45 becomes 22, and clears all gold, including the bonus gold
            ' above.
            If totalCombat >= Screens.Islands.RollSpotYieldAt(Screens.Game.ShipCount, SelectedSlot + 1, argD2(1)) Then
                '#3 あいてつのう
                Dim candidate As Integer = Screens.Islands.PickRecruitCandidate(spot.Counter3, spot.Counter4, power + 10, WorldManager.CandidateGroup.Companion, DeviceRegisters.RegisterIndex.Leadership)
                If candidate > 0 Then
                    '親密度アイテム獲得
                    Dim title As String = "王国見聞録2"
                    Dim item As TripleSettings = New TripleSettings(title)
                    item.Counter0 = 1
                    item.Counter1 = candidate
                    item.Counter2 = 1
                    items.Add(item)
                Else
                    gold = gold + spot.Counter3 * spot.Counter4 * 10 + totalCombat + totalLeadership

                End If
                aitetsu = True
            Else
                totalLeadership = totalLeadership / 2
                gold = 0
            End If
        End If

        '宴会（宴会芸人の発動）

        If banquetLevel > 0 Then
            '#4 であいきん
            Dim meetRoll As Integer() = Helpers.CreateShuffledSequence(1, 1, 15 * spot.Counter3, power + 30)
            If meetRoll(0) <= banquetLevel * 10 Then
                Dim candidate As Integer = Screens.Islands.PickRecruitCandidate(spot.Counter3, spot.Counter4, power + 20, WorldManager.CandidateGroup.Companion, DeviceRegisters.RegisterIndex.Leadership)
                If candidate > 0 Then
                    '衣装アイテム獲得
                    Dim title As String = "王国見聞録2"
                    Dim item As TripleSettings = New TripleSettings(title)
                    With item
                        .Counter1 = candidate
                        .Counter0 = 1
                        .Counter2 = 1
                    End With

                    items.Add(item)
                End If
            End If
        End If

        '探検終了チェック
        Dim spotLevel As Integer = spot.Counter3
        Dim treasureId As Integer = 0
        ' spotLevel is read before TryWorkSpot is called, and the messages, area-item lookup and
        ' fame all use that value; TryWorkSpot applies the leadership total and returns completion
        ' plus any treasure id through treasureId.
        Dim completed As Boolean = Screens.Islands.TryWorkSpot(Screens.Game.ShipCount, SelectedSlot + 1, totalLeadership, treasureId)
        If completed Then
            resultText = Helpers.AppendLine(resultText, AreaNames(SelectedSlot) & "Lv" & spotLevel & "の探検が終わりました")

            'エリア限定アイテムの獲得
            Dim itemId As Integer = 0
            Dim bonusKind As Integer = 0
            If Screens.TradeGoods.HasUnopenedCell(Screens.Game.ShipCount, SelectedSlot + 1, spotLevel) Then
                ' FindMapCell fills itemId and bonusKind by reference; the record's Counter0 is 4
                ' here, against 1 for the companion entries.
                Screens.TradeGoods.FindMapCell(Screens.Game.ShipCount, SelectedSlot + 1, spotLevel, itemId, bonusKind)

                '見聞録に記載
                Dim title As String = "王国見聞録2"
                Dim areaItem As TripleSettings = New TripleSettings(title)
                With areaItem
                    .Counter0 = 4
                    .Counter1 = itemId
                    .Counter2 = bonusKind
                End With
                items.Add(areaItem)
            End If

        Else
            resultText = Helpers.AppendLine(resultText, "探検値 " & spot.Counter2 & "/" & Screens.Islands.GetSpotCost(Screens.Game.ShipCount, SelectedSlot + 1))
        End If

        '名声
        Dim fame As Integer = totalLeadership \ ((1 + spot.Counter3 * spot.Counter4) \ 3)
        If completed Then
            fame = fame + (spotLevel ^ 2 * 10 + 50)
        End If

        fame = Fix(fame * Screens.Game.GetSpeedFactor())
        If fame < 1 Then fame = 1
        resultText = Helpers.AppendLine(resultText, "名声" & fame & "を獲得")
        ' The same fame value is fed to GainExperience, which reports whether the player's level
        ' rose.
        Dim leveledUp As Boolean = Screens.Game.GainExperience(fame)
        If leveledUp Then
            resultText = Helpers.AppendLine(resultText, "レベルアップしました　Lv" & Screens.Game.Level)
        End If
        resultText = Helpers.AppendLine(resultText, Screens.Game.GetLevelUpMessage())

        If teambonus = True Then
            resultText = Helpers.AppendLine(resultText, "チームボーナス発動" & " 統率値と戦闘値+" & teamHosei & "%")
        End If

        '#3あいてつ結果
        If battle Then
            If aitetsu Then
                resultText = Helpers.AppendLine(resultText, "")
            Else
                resultText = Helpers.AppendLine(resultText, "")
            End If
        End If

        'お宝
        If treasureId > 0 Then
            resultText = Helpers.AppendLine(resultText, Screens.Islands.GetIslandName(treasureId) & "を発見しました")
        End If

        '経験値追加　探検値最大*7+繰り返し値
        experience = spot.Counter3 ^ 2 * 7 + spot.Counter4 * spot.Counter3
        If completed Then experience = experience + totalLeadership \ memberCount        '探検完了ボーナス

        For i As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Exploration) - 1
            If members(i) > 0 Then
                Dim learnedLeadership As Boolean = False
                Dim leadershipGain As Integer = Screens.Ships.TrainAbility(members(i), DeviceRegisters.RegisterIndex.Leadership, experience, learnedLeadership, True)
                Dim learnedCombat As Boolean = False
                Dim combatGain As Integer = 0
                ' Combat is trained only after a battle, using 1.5 times the experience.
                If battle Then combatGain = Screens.Ships.TrainAbility(members(i), DeviceRegisters.RegisterIndex.Combat, experience * 1.5, learnedCombat, True)

                '成長結果描画
                Dim growthText As String = ""
                ' A leadership-only gain ends with "なった", while both gains are joined with "、".
                ' The whole text, including any learned-skill line, is attached only when at least
                ' one ability rose.
                If leadershipGain > 0 Then
                    growthText = "統率が" & Screens.Ships.GetAbilityValue(members(i), DeviceRegisters.RegisterIndex.Leadership, True, False) & "(+" & leadershipGain & ")に"
                End If

                If combatGain > 0 Then
                    If growthText = "" Then
                        growthText = "戦闘が" & Screens.Ships.GetAbilityValue(members(i), DeviceRegisters.RegisterIndex.Combat, True, False) & "(+" & combatGain & ")になった"
                    Else
                        growthText = growthText & "、戦闘が" & Screens.Ships.GetAbilityValue(members(i), DeviceRegisters.RegisterIndex.Combat, True, False) & "(+" & combatGain & ")になった"
                    End If
                Else
                    If growthText <> "" Then growthText = growthText & "なった"
                End If
                If learnedLeadership Or learnedCombat Then
                    growthText = Helpers.AppendLine(growthText, Screens.Ships.GetSkillName(Screens.Ships.GetSpecialty(members(i))) & "を覚えた")
                End If

                If leadershipGain > 0 OrElse combatGain > 0 Then
                    memberTexts(i) = Helpers.AppendLine(memberTexts(i), growthText)
                End If


            End If
        Next

        ' Gold and supplies are paid only after every adjustment; the results are then shown and
        ' all areas redrawn.
        Screens.Game.AddGold(gold)
        Screens.Game.AddSupplies(supplies)
        ShowResults(resultText, memberTexts, gold, renown, supplies, items)
        RefreshAreas()
    End Sub
#End Region

#Region "エリア状況確認"
    ''' <summary>
    ''' Walks the nine areas with the 1-based spot numbers the Islands calls use, filling 0-based
    ''' map entries and ruin flags. It passes the flags to BeginExpedition and redraws the side
    ''' panel for the selected slot.
    ''' </summary>
    Public Sub RefreshAreas()
        Dim flags(8) As Boolean

        For i As Integer = 1 To 9
            flags(i - 1) = Screens.Islands.HasRuinAt(Screens.Game.ShipCount, i)

            Dim areaSpot As MediumSettings = Screens.Islands.GetSpot(Screens.Game.ShipCount, i)

            Dim spotCost As Integer = Screens.Islands.GetSpotCost(Screens.Game.ShipCount, i)

            Me.cMap.UpdateEntry(i - 1, areaSpot.Counter2, spotCost, True)
        Next

        BeginExpedition(flags)         'ボタン無効化

        DrawAreaInfo(SelectedSlot) '探検フィールド状況描画

    End Sub
#End Region

#Region "マウス操作処理"

    ''' <summary>
    ''' Only records the selection; nothing is drawn here.
    ''' </summary>
    Private Sub cMap_AreaClicked(ByVal areaIndex As Integer) Handles cMap.AreaClicked
        'マップのクリックが反応したときの処理
        SelectedSlot = areaIndex

    End Sub

    ''' <summary>
    ''' Redraws the selected area, replacing whatever a hover over another area displayed.
    ''' </summary>
    Private Sub cMap_Cleared() Handles cMap.Cleared
        'マップ上のエリアの上にマウスが乗ったときの表示
        DrawAreaInfo(SelectedSlot)

        RefreshInfoBar() '予約ボタンの状態を再チェック

    End Sub
#End Region

    Public Sub New(ByVal owner As Form)
        MyBase.New(owner, GameState.UpgradeKind.Exploration)

        ' Assigning the WithEvents field attaches the Handles methods to the base map's events.
        Me.cMap = MyBase.Map

        '操作対象の操作部分にObjectを代入する（ただしPictureBoxはフォーム上から代入してよい）
        Me.cExcute = MenuButtons(1)
        ptMapLeft = SidePanel
        AddHandler cExcute.eClick, AddressOf ConfirmClicked
    End Sub

    ''' <summary>
    ''' Shows the area under the pointer without changing SelectedSlot.
    ''' </summary>
    Private Sub cMap_AreaFound(ByVal areaIndex As Integer) Handles cMap.AreaFound
        DrawAreaInfo(areaIndex)
    End Sub

    '確定ボタン（実行できない理由は基底クラスが表示する）
    Private Sub ConfirmClicked(ByVal ID As String)
        ' FinishExpedition runs only while CanConfirm is true.
        If CanConfirm Then FinishExpedition()
    End Sub

    Private Sub EmptyHandler()

    End Sub
End Class
