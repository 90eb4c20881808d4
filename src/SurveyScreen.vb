' Shows a side panel describing the ruin in each map slot and runs a survey of the selected ruin
' with the assigned crew. AreaClicked only sets SelectedSlot, while AreaFound and Cleared redraw
' the panel through Draw_Excute, which also writes Cost, the fee shown to the player. Excute runs
' from the second menu button when CanConfirm holds. It draws seeded random values from the party
' and the ruin, trains the crew, grants gold, supplies, experience and items, and advances the
' ruin. It then calls RefreshMap, which rebuilds the nine map entries, restarts the expedition
' view with the ruin flags and redraws the panel.
Partial Public Class SurveyScreen
    Inherits ExpeditionView
    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    '　フィールド・WithEvents
    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    Private WithEvents cMap As MapPanel
    ''' <summary>
    ''' Second entry of the base view's menu buttons; its Choice event is wired with AddHandler in
    ''' the constructor rather than a Handles clause.
    ''' </summary>
    Private WithEvents cExcute As MenuButton

    '　参照
    Private cRumorPic As PictureBox

    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    '　表示
    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    Private Sub Draw_Excute(ByVal iSelectIndex As Integer)
        ' Created outside the Using block and disposed by hand at the end, after the picture box
        ' has been refreshed.
        Dim sFont As New Font("MS UI Gothic", 12)

        Using g As Graphics = Graphics.FromImage(cRumorPic.Image)
            ' The source rectangle uses the panel's own Left and Top, so the panel shows the part
            ' of the "探検" picture that lies behind it on the screen.
            g.DrawImage(Screens.Images.Grp("探検"), 0, 0, New Rectangle(cRumorPic.Left, cRumorPic.Top, cRumorPic.Width, cRumorPic.Height), GraphicsUnit.Pixel)
            FillTransparentRectangle(g, New Point(0, 0), New Size(cRumorPic.Width, cRumorPic.Height), Color.Black, 30)
            DrawBorder(g, cRumorPic.Width, cRumorPic.Height, 1, Color.Gold)

            ' A negative index means no slot is chosen; the panel keeps only its background and
            ' border, Cost drops to 0, and RefreshInfoBar is skipped.
            If iSelectIndex >= 0 Then
                Dim s As String

                ' Map slots are zero-based here, while the island lookups take positions 1 to 9
                ' for the current ShipCount, hence the +1.
                If Screens.Islands.HasRuinAt(Screens.Game.ShipCount, iSelectIndex + 1) Then
                    Dim iDungeon As Integer = Screens.Islands.FindRuinIdAt(Screens.Game.ShipCount, iSelectIndex + 1)
                    Dim tInfo As ExtendedSettings = Screens.Islands.GetRuin(iDungeon)

                    s = Screens.Islands.GetIslandName(iDungeon)
                    DrawAlignedText(g, s, sFont, New Rectangle(2, 8, cRumorPic.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    ' One 15-pixel star per depth level in Counter6, placed 20 pixels apart: stars
                    ' 1 to 4 are bronze, 5 to 8 silver, 9 and up gold, so the 5th star is silver
                    ' at x = 2 + 4 * 20 = 82.
                    For i As Integer = 1 To tInfo.Counter6
                        If i <= 4 Then
                            g.DrawImage(Screens.Images.Grp("星bronze15"), CInt(2 + (i - 1) * 20), 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                        ElseIf i <= 8 Then
                            g.DrawImage(Screens.Images.Grp("星silver15"), CInt(2 + (i - 1) * 20), 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                        Else
                            g.DrawImage(Screens.Images.Grp("星gold15"), CInt(2 + (i - 1) * 20), 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                        End If
                    Next

                    ' The progress target comes from CalcUpperRuinCost; the fee on the next line
                    ' comes from CalcUpperRuinReward, which is the same value Excute passes to
                    ' SpendGold.
                    Dim iNeed As Integer = Screens.Islands.CalcUpperRuinCost(tInfo.Counter6, tInfo.Counter9)
                    Dim iCost As Integer = Screens.Islands.CalcUpperRuinReward(tInfo.Counter6, tInfo.Counter9)
                    s = "調査 " & tInfo.Counter1 & " / " & iNeed
                    DrawAlignedText(g, s, sFont, New Rectangle(2, 50, cRumorPic.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    s = "調査費用 " & iCost
                    DrawAlignedText(g, s, sFont, New Rectangle(2, 70, cRumorPic.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                    ' Every branch of this method writes Cost, so it never keeps the fee of a slot
                    ' that was shown earlier.
                    Cost = iCost

                    If Screens.Islands.IsUpperRuinCleared(iDungeon) Then
                        s = "この遺跡の調査は完了しています"
                        DrawAlignedText(g, s, sFont, New Rectangle(2, 90, cRumorPic.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End If

                Else
                    s = "調査する遺跡がありません"
                    DrawAlignedText(g, s, sFont, New Rectangle(2, 8, cRumorPic.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Cost = 0
                End If

                RefreshInfoBar()
            Else
                Cost = 0
            End If

        End Using
        cRumorPic.Refresh()
        sFont.Dispose()
    End Sub

    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    '　Excute
    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    Private Sub Excute()
        Dim tDungeon As ExtendedSettings
        Dim iMapIndex As Integer
        Dim blnClear As Boolean

        Dim iExp As Integer,
            iEXPGold As Integer
        Dim iNewExp As Integer = 0

        Dim i_TeamBonus As Integer = 0
        Dim i_TeamNewBonus As Integer = 0
        Dim i_MaxExp As Integer = 0
        Dim i_MaxGold As Integer = 0

        Dim s_Bonus As String

        Dim i_BonusCount As Integer
        Dim s As String


        Dim i_Global As Integer
        Dim bl_Bonus As Boolean
        Dim I_Reputetion As Integer, i_Name As Integer
        Dim blnLevelupH As Boolean
        Dim s_ExcuteHistory As String = ""


        Dim i_TotalPaty As Integer = Screens.Game.VoyageCount + Screens.Game.ActionPoints + 3
        Dim i_Party(5) As Integer
        Dim s_PartyMessage(5) As String
        Dim i_ReputetionBonus As Integer
        Dim s_PartyMotto As String = ""
        Dim cAchive As New Collection
        Dim iRand As Integer()
        Dim blnClear_Bonus As Boolean
        Dim i As Integer
        Dim two As Integer()
        Dim i_over As Integer()
        Dim iCost As Integer


        Dim i_DropItemConsumption As Integer


        ' The ruin is looked up again from SelectedSlot instead of reusing what Draw_Excute found;
        ' Excute relies on CanConfirm having passed for a slot that holds a ruin.
        iMapIndex = Screens.Islands.FindRuinIdAt(Screens.Game.ShipCount, SelectedSlot + 1)
        tDungeon = Screens.Islands.GetRuin(iMapIndex)
        ' Only as many slots as the survey upgrade level are read; each filled slot adds to the
        ' member count and adds its id to i_TotalPaty, which then serves as the seed for every
        ' roll below.
        For i = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Survey) - 1
            If AssignedSlots(i) > 0 Then
                'パーティーリストが登録されている
                i_Party(i) = AssignedSlots(i)
                i_BonusCount += 1
                i_TotalPaty += i_Party(i)
            End If
        Next

        '獲得品
        blnClear_Bonus = False
        ' Two seeded draws decide the fight bonus. The first is bounded by 100 and the second by
        ' depth times 20, so at Counter6 = 3 the second range ends at 60. The bonus fires when the
        ' first value of the first draw is below the first value of the second.
        two = CreateShuffledSequence(2, 1, 100, i_TotalPaty + SelectedSlot + 1)
        i_over = CreateShuffledSequence(2, 1, tDungeon.Counter6 * 20, tDungeon.Counter1 + Screens.Game.VoyageCount + Screens.Game.ActionPoints)
        If two(0) < i_over(0) Then
            blnClear_Bonus = True
        End If

        s_Bonus = ""
        For i = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Survey) - 1
            If i_Party(i) > 0 Then
                ' Each member starts with its Sight value as survey power and its Fight value as
                ' fight power, and each specialty rolls against its own slot of the three-value
                ' array.
                iExp = Screens.Ships.GetAbilityValue(i_Party(i), DeviceRegisters.RegisterIndex.Sight, True, True)
                iRand = CreateRandomArray(3, 1, 100, i_TotalPaty + i_Party(i) * 3)
                iEXPGold = Screens.Ships.GetAbilityValue(i_Party(i), DeviceRegisters.RegisterIndex.Fight, True, True)
                s_PartyMessage(i) = Screens.Ships.GetCrewName(i_Party(i))
                ' The chain checks Melee first, then Range, then Support. A Range member counts
                ' only when the fight bonus fired. When a skill triggers, Melee or Range scales by
                ' 1 + level/10, so level 5 turns 40 into 60, while Support adds its level to
                ' iNewExp.
                If Screens.Ships.GetSpecialty(i_Party(i)) = CrewManager.Specialty.Melee Then
                    If iRand(0) <= Screens.Ships.GetTrainingCost(i_Party(i), iRand(0)) Then
                        iExp = CInt(iExp * (1 + Screens.Ships.GetLevel(i_Party(i), False, 1) / 10))
                        s_PartyMessage(i) = AddText(s_PartyMessage(i), Screens.Ships.GetSkillName(CrewManager.Specialty.Melee) & "が発動")
                        If Screens.Ships.TryRandomLevelUp(i_Party(i), iRand(0)) Then
                            s_PartyMessage(i) &= " (Lv" & CStr(Screens.Ships.GetLevel(i_Party(i), False, 1)) & "になった)"
                        End If
                    End If
                ElseIf blnClear_Bonus AndAlso Screens.Ships.GetSpecialty(i_Party(i)) = CrewManager.Specialty.Range Then
                    If iRand(1) <= Screens.Ships.GetTrainingCost(i_Party(i), iRand(1)) Then
                        iEXPGold = CInt(iEXPGold * (1 + Screens.Ships.GetLevel(i_Party(i), False, 1) / 10))
                        s_PartyMessage(i) = AddText(s_PartyMessage(i), Screens.Ships.GetSkillName(CrewManager.Specialty.Range) & "が発動")
                        If Screens.Ships.TryRandomLevelUp(i_Party(i), iRand(1)) Then
                            s_PartyMessage(i) &= " (Lv" & CStr(Screens.Ships.GetLevel(i_Party(i), False, 1)) & "になった)"
                        End If
                    End If
                ElseIf Screens.Ships.GetSpecialty(i_Party(i)) = CrewManager.Specialty.Support Then
                    If iRand(2) <= 10 + Screens.Ships.GetLevel(i_Party(i), True, iRand(2)) * 4 Then
                        iNewExp = iNewExp + Screens.Ships.GetLevel(i_Party(i), False, 1)
                        s_PartyMessage(i) = AddText(s_PartyMessage(i), Screens.Ships.GetSkillName(CrewManager.Specialty.Support) & "が発動")
                        If Screens.Ships.TryRandomLevelUp(i_Party(i), iRand(2)) Then
                            s_PartyMessage(i) &= " (Lv" & CStr(Screens.Ships.GetLevel(i_Party(i), False, 1)) & "になった)"
                        End If
                    End If
                End If

                ' Survey and fight totals are summed over the party whether or not a skill
                ' triggered.
                i_TeamBonus = i_TeamBonus + iExp
                i_TeamNewBonus = i_TeamNewBonus + iEXPGold
                Screens.Ships.SetMoodFlag(i_Party(i))
            End If
        Next

        ' Renown and action-point use both depend only on the number of filled slots; this renown
        ' value is what ShowResults receives, not i_Global.
        I_Reputetion = Screens.Game.GetCapacityCost(i_BonusCount, GameState.CapacityKind.Party)
        Screens.Game.AddRenown(I_Reputetion)

        i_DropItemConsumption = Screens.Game.GetCapacity(i_BonusCount, GameState.CapacityKind.Party)
        Screens.Game.ConsumeActionPoints(i_DropItemConsumption, True)

        ' The same fee that Draw_Excute displayed as the survey fee is charged here, before any
        ' reward is given.
        iCost = Screens.Islands.CalcUpperRuinReward(tDungeon.Counter6, tDungeon.Counter9)
        Screens.Game.SpendGold(iCost)

        ' The seed's remainder picks one kind of reward. At Counter6 = 3: remainder 0 gives 900
        ' gold, 1 gives 9 times a seeded 10-plus amount in gold, 2 gives 90 supplies, and 3 or 4
        ' give 30 supplies.
        Select Case i_TotalPaty Mod 5
            Case 0
                i_MaxGold = CInt(tDungeon.Counter6 ^ 2 * 100)
            Case 1
                i_MaxGold = CInt(tDungeon.Counter6 ^ 2 * (10 + NextSeededRandom(5, 10, i_TotalPaty)))
            Case 2
                i_MaxExp = CInt(tDungeon.Counter6 ^ 2 * 10)
            Case Else
                i_MaxExp = tDungeon.Counter6 * 10
        End Select

        ' A recipe candidate is picked at seed +10; a result of 0 or less means nothing is added
        ' to the achievement list.
        i_Name = Screens.Islands.PickRecruitCandidate(tDungeon.Counter6, tDungeon.Counter9, i_TotalPaty + 10, WorldManager.CandidateGroup.Recipe, DeviceRegisters.RegisterIndex.None)
        If i_Name > 0 Then
            Dim tBonus As New TripleSettings("王国見聞録2")
            With tBonus
                .Counter1 = i_Name
                .Counter0 = 1
                .Counter2 = 1
            End With
            cAchive.Add(tBonus)
        End If


        bl_Bonus = False
        i_ReputetionBonus = 0
        ' The team pattern bonus needs at least two members. It raises both totals by its
        ' percentage and truncates, so 15% on 200 gives 230.
        If i_BonusCount > 1 Then
            i_ReputetionBonus = Screens.Ships.EvaluateCrewPattern(i_Party)

            If i_ReputetionBonus > 0 Then
                bl_Bonus = True
                i_TeamBonus = Fix(i_TeamBonus * (1 + i_ReputetionBonus / 100))
                i_TeamNewBonus = Fix(i_TeamNewBonus * (1 + i_ReputetionBonus / 100))
            End If
        End If

        Dim havegem As Boolean = False
        If blnClear_Bonus Then

            ' With the fight bonus active, the fight total must reach a yield rolled from the ruin
            ' and the second value of the depth draw. On success an item is picked at seed +15,
            ' or, when none is found, gold grows by depth times Counter9 times 10 plus both
            ' totals. On failure the survey total is halved by CInt, which rounds halves to even
            ' (45 becomes 22), and all gold is lost while supplies stay.
            If i_TeamNewBonus >= Screens.Islands.RollSpotYield(tDungeon.Counter6, tDungeon.Counter9, i_over(1)) Then
                i_Name = Screens.Islands.PickRecruitCandidate(tDungeon.Counter6, tDungeon.Counter9, i_TotalPaty + 15, WorldManager.CandidateGroup.Item, DeviceRegisters.RegisterIndex.None)
                If i_Name > 0 Then
                    Dim tBonus As New TripleSettings("王国見聞録2")
                    tBonus.Counter0 = 1
                    tBonus.Counter1 = i_Name
                    tBonus.Counter2 = 1
                    cAchive.Add(tBonus)
                Else
                    i_MaxGold += (tDungeon.Counter6 * tDungeon.Counter9 * 10) + i_TeamNewBonus + i_TeamBonus
                End If
                havegem = True
            Else
                i_TeamBonus = CInt(i_TeamBonus / 2)
                i_MaxGold = 0
            End If
        End If


        If iNewExp > 0 Then
            ' Support levels give an extra item chance: a draw bounded by 15 times depth must not
            ' exceed ten times the summed levels, so at depth 2 (range 30) a summed level of 3
            ' always qualifies.
            Dim iTwo As Integer() = CreateShuffledSequence(1, 1, 15 * tDungeon.Counter6, i_TotalPaty + 30)
            If iTwo(0) <= iNewExp * 10 Then
                i_Name = Screens.Islands.PickRecruitCandidate(tDungeon.Counter6, tDungeon.Counter9, i_TotalPaty + 20, WorldManager.CandidateGroup.Item, DeviceRegisters.RegisterIndex.None)
                If i_Name > 0 Then
                    Dim tBonus As New TripleSettings("王国見聞録2")
                    With tBonus
                        .Counter1 = i_Name
                        .Counter0 = 1
                        .Counter2 = 1
                    End With
                    cAchive.Add(tBonus)
                End If
            End If
        End If


        Dim iBeforeFloor As Integer
        ' Depth is saved before TryDigUpperRuin so the clear message and the clear experience use
        ' the level as it stood before the dig.
        iBeforeFloor = tDungeon.Counter6
        blnClear = Screens.Islands.TryDigUpperRuin(iMapIndex, i_TeamBonus)
        If Not blnClear Then
            ' Progress is read from tDungeon after the dig, so the message shows the updated
            ' survey value.
            s_ExcuteHistory = AddText(s_ExcuteHistory, "調査値 " & tDungeon.Counter1 & "/" & Screens.Islands.CalcUpperRuinCost(tDungeon.Counter6, tDungeon.Counter9))
        Else
            s_ExcuteHistory = AddText(s_ExcuteHistory, Screens.Islands.GetIslandName(iMapIndex) & "" & CStr(iBeforeFloor) & "階層の調査が終わりました")
        End If


        ' Integer divisions throughout. With depth 2 and Counter9 3, the divisor is (6 + 6) \ 3 =
        ' 4, so a survey total of 100 gives 25, and a clear adds 2^2 * 25 + 50 = 150 for 175
        ' before the speed factor. The result is truncated and never below 1.
        i_Global = i_TeamBonus \ ((6 + (tDungeon.Counter6 * tDungeon.Counter9)) \ 3)
        If blnClear Then
            i_Global += CInt((iBeforeFloor ^ 2) * 25 + 50)
        End If
        i_Global = CInt(Fix(i_Global * Screens.Game.GetSpeedFactor()))
        If i_Global < 1 Then i_Global = 1

        s_ExcuteHistory = AddText(s_ExcuteHistory, "名声" & i_Global & "を獲得")
        ' The value labelled 名声 in the history is fed to GainExperience, and a level-up adds its
        ' own line.
        blnLevelupH = Screens.Game.GainExperience(i_Global)
        If blnLevelupH Then
            s_ExcuteHistory = AddText(s_ExcuteHistory, "レベルアップしました　Lv" & CStr(Screens.Game.Level))
        End If
        s_ExcuteHistory = AddText(s_ExcuteHistory, Screens.Game.GetLevelUpMessage())

        'ボーナス発動
        If bl_Bonus Then
            s_ExcuteHistory = AddText(s_ExcuteHistory, "チームボーナス発動 調査値と戦闘値+" & CStr(i_ReputetionBonus) & "%")
        End If
        If blnClear_Bonus Then
            If havegem Then
                s_ExcuteHistory = AddText(s_ExcuteHistory, "")
            Else
                s_ExcuteHistory = AddText(s_ExcuteHistory, "")
            End If
        End If

        ' i_Name is reused as the training amount. Depth 2 with Counter9 3 gives 4 * 7 + 6 = 34,
        ' and a clear adds the survey total divided evenly per member, so 100 over 2 members makes
        ' 84.
        i_Name = CInt(tDungeon.Counter6 ^ 2 * 7 + tDungeon.Counter6 * tDungeon.Counter9)
        If blnClear Then
            i_Name = i_Name + i_TeamBonus \ i_BonusCount
        End If

        For i = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.Survey) - 1
            If i_Party(i) > 0 Then
                Dim iPreNum As Integer
                Dim blnLevelup As Boolean
                blnLevelup = False
                iPreNum = Screens.Ships.TrainAbility(i_Party(i), DeviceRegisters.RegisterIndex.Sight, i_Name, blnLevelup, True)
                Dim blnLevelupFight As Boolean, iPreNumFight As Integer
                blnLevelupFight = False
                iPreNumFight = 0
                ' Fight is trained only when the fight bonus fired, at 1.5 times the survey amount
                ' (34 becomes 51).
                If blnClear_Bonus Then
                    iPreNumFight = Screens.Ships.TrainAbility(i_Party(i), DeviceRegisters.RegisterIndex.Fight, CInt(i_Name * 1.5), blnLevelupFight, True)
                End If
                s = ""
                ' The Sight phrase ends in "に" and is closed either by the Fight phrase ending in
                ' "になった" or by "なった" when Fight did not rise.
                If iPreNum > 0 Then
                    s = "観察が" & Screens.Ships.GetAbilityValue(i_Party(i), DeviceRegisters.RegisterIndex.Sight, True, False) & "(+" & iPreNum & ")に"
                End If

                If iPreNumFight > 0 Then
                    If s = "" Then
                        s = "戦闘が" & Screens.Ships.GetAbilityValue(i_Party(i), DeviceRegisters.RegisterIndex.Fight, True, False) & "(+" & iPreNumFight & ")になった"
                    Else
                        s = s & "、戦闘が" & Screens.Ships.GetAbilityValue(i_Party(i), DeviceRegisters.RegisterIndex.Fight, True, False) & "(+" & iPreNumFight & ")になった"
                    End If
                Else
                    If s <> "" Then s = s & "なった"
                End If



                If blnLevelup OrElse blnLevelupFight Then
                    s = AddText(s, Screens.Ships.GetSkillName(Screens.Ships.GetSpecialty(i_Party(i))) & "を覚えた")
                End If

                ' A member's message only gains the training line when at least one ability
                ' actually rose.
                If iPreNum > 0 OrElse iPreNumFight > 0 Then
                    s_PartyMessage(i) = AddText(s_PartyMessage(i), s)
                End If

            End If
        Next

        ' Gold and supplies are granted after all branches have settled their final amounts.
        Screens.Game.AddGold(i_MaxGold)
        Screens.Game.AddSupplies(i_MaxExp)

        ShowResults(s_ExcuteHistory, s_PartyMessage, i_MaxGold, I_Reputetion, i_MaxExp, cAchive)

        ' Redrawing the map also redraws the panel for the still-selected slot with the ruin's new
        ' progress.
        RefreshMap()
    End Sub


    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    '　凡用
    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    Public Sub RefreshMap()
        Dim bl(8) As Boolean

        Dim iNeedSearch As Integer
        Dim iMapIndex As Integer
        ' All nine entries are cleared first, so slots that no longer hold a ruin show as empty.
        For i As Integer = 0 To 8
            cMap.UpdateEntry(i, 0, 0, False)

        Next

        Dim iNowGrade As Integer
        For i As Integer = 1 To 9
            ' bl keeps one flag per position 1 to 9, stored zero-based, and is handed to
            ' BeginExpedition after the loop.
            bl(i - 1) = Screens.Islands.HasRuinAt(Screens.Game.ShipCount, i)

            If Screens.Islands.HasRuinAt(Screens.Game.ShipCount, i) Then
                Dim b As ExtendedSettings
                iMapIndex = Screens.Islands.FindRuinIdAt(Screens.Game.ShipCount, i)
                b = Screens.Islands.GetRuin(iMapIndex)
                iNeedSearch = Screens.Islands.CalcUpperRuinCost(b.Counter6, b.Counter9)
                ' A cleared ruin shows full progress (target over target) instead of its stored
                ' Counter1.
                If Screens.Islands.IsUpperRuinCleared(iMapIndex) Then
                    iNowGrade = iNeedSearch
                Else
                    iNowGrade = b.Counter1
                End If

                ' The entry index comes from the ruin's Counter2 rather than the loop position.
                cMap.UpdateEntry(b.Counter2 - 1, iNowGrade, iNeedSearch, bl(i - 1))
            End If

        Next
        BeginExpedition(bl)
        Draw_Excute(SelectedSlot)
    End Sub
    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    '　ユーザー操作
    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    Private Sub Event_ClickRumor(ByVal index As Integer) Handles cMap.AreaClicked
        ' A click only records the selection, or -1 when the slot holds no ruin; the panel is
        ' redrawn from SelectedSlot when the map raises Cleared.
        If Screens.Islands.HasRuinAt(Screens.Game.ShipCount, index + 1) Then
            SelectedSlot = index
        Else
            SelectedSlot = -1
        End If
    End Sub
    Private Sub Event_BeforeMove() Handles cMap.Cleared
        ' Redraws the panel for the recorded selection and refreshes the info bar even when
        ' SelectedSlot is -1, which Draw_Excute alone would skip.
        Draw_Excute(SelectedSlot)
        RefreshInfoBar()
    End Sub

    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    '　通常メソッド
    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    Public Sub New(ByVal cForm As Form)
        ' The base view is built for the survey upgrade kind, which also limits how many crew
        ' slots Excute reads.
        MyBase.New(cForm, GameState.UpgradeKind.Survey)
        cMap = MyBase.Map
        cExcute = MenuButtons(1)
        cRumorPic = SidePanel
        AddHandler cExcute.Choice, AddressOf Event_Choice
    End Sub

    Private Sub Event_Choice(ByVal ID As String)
        ' The button ID is ignored; Excute runs only when CanConfirm is true.
        If CanConfirm Then Excute()
    End Sub

    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    '　EventHandle_JobAction
    '－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－ 
    Private Sub Event_RumorURumorIndex_Change(ByVal index As Integer) Handles cMap.AreaFound
        ' Draws the panel for the index the map reports without changing SelectedSlot, so the
        ' panel can show another slot until the next redraw from the selection.
        Draw_Excute(index)
    End Sub
End Class
