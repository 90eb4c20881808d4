' Ruin-survey screen built on ExpeditionView. It lists the ruins on the nine map slots for the
' current ShipCount, draws a side panel with the selected ruin's stats and fee, and runs one
' excavation when the execute button is confirmed. RefreshSlots pushes each ruin's progress into
' the MapPanel and then redraws the side panel, while map events change SelectedSlot or trigger a
' redraw. cExcute_excute reads the crew in AssignedSlots and rolls seeded checks for discovery,
' skills, loot and treasure. It then advances the dig through TryDigLowerRuin, pays out the
' rewards, shows the results and calls RefreshSlots. Map indices are 0-based, while slot queries
' to Islands take the map index plus one.
Partial Public Class ExcavationPanel
    Inherits ExpeditionView
    ''' <summary>
    ''' Takes the map, the second menu button and the side panel from the base view so the handlers
    ''' below can use them; the execute button is wired with AddHandler to lClicked, so a click
    ''' reaches cExcute_ButtonClick.
    ''' </summary>
    Sub New(ByVal f As Form)
        MyBase.New(f, GameState.UpgradeKind.遺跡調査)
        cMap = MyBase.Map
        cExcute = MyBase.MenuButtons(1)
        cBase = MyBase.SidePanel
        AddHandler cExcute.lClicked, AddressOf cExcute_ButtonClick
    End Sub

#Region "ダンジョンマス 変更"
    ''' <summary>
    ''' Map of the nine ruin slots; its AreaClicked, Cleared and AreaFound events drive the
    ''' selection and the side-panel redraws.
    ''' </summary>
    WithEvents cMap As MapPanel
    ''' <summary>
    ''' Button that starts an excavation, taken from MenuButtons(1).
    ''' </summary>
    WithEvents cExcute As MenuButton
    ''' <summary>
    ''' Side panel whose Image is redrawn in place by cDrawBasicInfoPlaceholder_Click.
    ''' </summary>
    Private cBase As PictureBox
#End Region


    ''' <summary>
    ''' Repaints the side panel for map index nIndex and sets the inherited Cost, which is zero
    ''' unless an explorable ruin is shown. A negative index, such as the -1 set when an
    ''' unexplorable spot is clicked, leaves only the background and the border.
    ''' </summary>
    Private Sub cDrawBasicInfoPlaceholder_Click(ByVal nIndex As Integer)
        Dim fTemp As New Font("MS UI Gothic", 12)
        ' Draws straight onto the PictureBox's existing bitmap, so cBase.Image must already be
        ' set; the Refresh call below makes the change visible.
        Using g As Graphics = Graphics.FromImage(cBase.Image)
            With g
                ' The source rectangle uses cBase's own position, so the panel shows the part of
                ' the 探検 image that lies behind it.
                .DrawImage(Screens.Images.GetImage("探検"), 0, 0, New Rectangle(cBase.Left, cBase.Top, cBase.Width, cBase.Height), GraphicsUnit.Pixel)

                Call Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(cBase.Width, cBase.Height), Color.Black, 30)
                Call Helpers.DrawBorder(g, cBase.Width, cBase.Height, 1, Color.Gold)

                If nIndex >= 0 Then
                    Dim nExcavateValue As Integer
                    Dim nNeedExcavateValue As Integer
                    Dim nExcludeFiltering As Integer
                    ' Slot queries to Islands are 1-based, hence nIndex + 1.
                    If Screens.Islands.HasRuinAt(Screens.Game.ShipCount, nIndex + 1) = True Then
                        If Screens.Islands.CanExploreSpot(Screens.Game.ShipCount, nIndex + 1) Then
                            ' Despite its name, this holds the ruin id at the slot; it is used for
                            ' GetRuin, the island name and the cleared check.
                            nExcludeFiltering = Screens.Islands.FindRuinIdAt(Screens.Game.ShipCount, nIndex + 1)
                            Dim cBasic As ExtendedSettings = Screens.Islands.GetRuin(nExcludeFiltering)
                            Call Helpers.DrawAlignedText(g, Screens.Islands.GetIslandName(nExcludeFiltering), fTemp, New Rectangle(2, 8, cBase.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            ' One 15-pixel star is drawn per Counter8 step, spaced 20 pixels
                            ' apart: steps 1–4 are bronze, 5–8 silver, and 9 and above gold. With
                            ' Counter8 = 6, bronze stars sit at x = 2, 22, 42 and 62, and silver
                            ' stars at 82 and 102.
                            For nCnt As Integer = 1 To cBasic.Counter8
                                If nCnt <= 4 Then
                                    g.DrawImage(Screens.Images.GetImage("星bronze15"), 2 + (nCnt - 1) * 20, 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                                ElseIf nCnt <= 8 Then
                                    g.DrawImage(Screens.Images.GetImage("星silver15"), 2 + (nCnt - 1) * 20, 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                                Else
                                    g.DrawImage(Screens.Images.GetImage("星gold15"), 2 + (nCnt - 1) * 20, 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                                End If
                            Next
                            ' The needed value is the target shown after Counter7, the current
                            ' progress. The figure from CalcLowerRuinReward is shown as the fee,
                            ' and it is the same amount that cExcute_excute later passes to
                            ' SpendGold.
                            nNeedExcavateValue = Screens.Islands.CalcLowerRuinCost(cBasic.Counter8, cBasic.Counter10)
                            nExcavateValue = Screens.Islands.CalcLowerRuinReward(cBasic.Counter8, cBasic.Counter10)
                            Call Helpers.DrawAlignedText(g, "発掘 " & cBasic.Counter7 & " / " & nNeedExcavateValue, fTemp, New Rectangle(2, 50, cBase.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Call Helpers.DrawAlignedText(g, "発掘費用 " & nExcavateValue, fTemp, New Rectangle(2, 70, cBase.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                            If Screens.Islands.IsLowerRuinCleared(nExcludeFiltering) Then
                                Call Helpers.DrawAlignedText(g, "この遺跡の発掘は完了しています", fTemp, New Rectangle(2, 90, cBase.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            End If

                            ' Cost is set to the fee even when the ruin is already cleared; only
                            ' this branch gives a non-zero Cost.
                            Cost = nExcavateValue
                        Else
                            ' The spot has a ruin but CanExploreSpot is false. The same stats are
                            ' drawn, followed by a notice that digging opens once the floor survey
                            ' is done, and Cost becomes zero.
                            Dim nRuinIndex As Integer = Screens.Islands.FindRuinIdAt(Screens.Game.ShipCount, nIndex + 1)
                            Dim cBasic As ExtendedSettings = Screens.Islands.GetRuin(nRuinIndex)
                            Call Helpers.DrawAlignedText(g, Screens.Islands.GetIslandName(nRuinIndex), fTemp, New Rectangle(2, 8, cBase.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            For nCnt As Integer = 1 To cBasic.Counter8
                                If nCnt <= 4 Then
                                    g.DrawImage(Screens.Images.GetImage("星bronze15"), 2 + (nCnt - 1) * 20, 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                                ElseIf nCnt <= 8 Then
                                    g.DrawImage(Screens.Images.GetImage("星silver15"), 2 + (nCnt - 1) * 20, 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                                Else
                                    g.DrawImage(Screens.Images.GetImage("星gold15"), 2 + (nCnt - 1) * 20, 30, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                                End If
                            Next

                            nNeedExcavateValue = Screens.Islands.CalcLowerRuinCost(cBasic.Counter8, cBasic.Counter10)
                            nExcavateValue = Screens.Islands.CalcLowerRuinReward(cBasic.Counter8, cBasic.Counter10)
                            Call Helpers.DrawAlignedText(g, "発掘 " & cBasic.Counter7 & " / " & nNeedExcavateValue, fTemp, New Rectangle(2, 50, cBase.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Call Helpers.DrawAlignedText(g, "発掘費用 " & nExcavateValue, fTemp, New Rectangle(2, 70, cBase.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                            ' Uses a taller 40-pixel box so the two-line vbCrLf text fits.
                            Call Helpers.DrawAlignedText(g, "発掘できません" & vbCrLf & "階層の調査が完了すると発掘できます", fTemp, New Rectangle(2, 90, cBase.Width, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                            Cost = 0
                        End If
                    Else
                        Call Helpers.DrawAlignedText(g, "遺跡がありません", fTemp, New Rectangle(2, 8, cBase.Width, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Cost = 0
                    End If
                    ' Refreshes the info bar after Cost changes; for a negative index, Cost is
                    ' zeroed without this call.
                    RefreshInfoBar()
                Else
                    Cost = 0
                End If
            End With
        End Using
        cBase.Refresh()
        ' The font is created on each call, so it is disposed here after drawing.
        fTemp.Dispose()
    End Sub

#Region "探検結果"
    ''' <summary>
    ''' Runs one excavation at SelectedSlot. Every random draw is seeded from nFreePlMax or from
    ''' values derived from it, so the same crew, voyage count and action points give the same
    ''' outcome. Rewards are gathered in nTmpGold, nTmpValue, cGetItemCollection and sResultStone,
    ''' and are paid out only at the end, before ShowResults and RefreshSlots.
    ''' </summary>
    Private Sub cExcute_excute()
        Dim nTmpGold As Integer
        Dim nTmpValue As Integer
        Dim bLvUp2 As Boolean
        Dim nFreePlAry() As Integer
        Dim sCommand() As String
        Dim nHitPlCnt As Integer
        Dim nRuinCnt() As Integer
        Dim nRuinPower As Integer
        Dim nRuinArmor As Integer
        Dim nPlVp As Integer
        Dim nPlIdx As Integer
        Dim nPlTreasureHunt As Integer
        Dim nGetMaterialValue As Integer
        Dim cGetItemCollection As Microsoft.VisualBasic.Collection
        Dim bDiscovery As Boolean
        Dim bSpecialPL As Boolean
        Dim nSpecialRatio As Integer
        Dim nNowFloor As Integer
        Dim cNEED_ValueArray() As Integer
        Dim nIsComplete_NewStone As Integer
        Dim sResultStone As String
        Dim nIsComplete_NewSouseki As Integer
        Dim cBasic As ExtendedSettings
        Dim cGetItemData As TripleSettings
        Dim nRuinIndex As Integer
        Dim nExcavateValue As Integer
        Dim nTotalExcavate As Integer
        Dim nTotalBattle As Integer
        Dim bGetItem As Boolean
        Dim bResult As Boolean
        Dim nTmpScore As Integer
        Dim nTmpComplete As Integer

        nPlTreasureHunt = 0
        nHitPlCnt = 0
        nTotalExcavate = 0
        nTotalBattle = 0
        nTmpGold = 0
        nTmpValue = 0
        ' Seed base for all the random draws below; each assigned crew id is added to it in the
        ' next loop.
        Dim nFreePlMax As Integer = Screens.Game.VoyageCount + Screens.Game.ActionPoints + 4
        ' Six entries, indexes 0 to 5, one per crew slot; unused entries stay 0 and are skipped
        ' everywhere below.
        ReDim nFreePlAry(5)
        ReDim sCommand(5)
        sResultStone = ""

        cGetItemCollection = New Microsoft.VisualBasic.Collection
        nRuinIndex = Screens.Islands.FindRuinIdAt(Screens.Game.ShipCount, SelectedSlot + 1)
        cBasic = Screens.Islands.GetRuin(nRuinIndex)

        ' The number of crew slots equals the 遺跡調査 upgrade level; nHitPlCnt counts the slots that
        ' actually hold a crew id.
        For cnt As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.遺跡調査) - 1
            If AssignedSlots(cnt) > 0 Then
                nFreePlAry(cnt) = AssignedSlots(cnt)
                nHitPlCnt += 1
                nFreePlMax += nFreePlAry(cnt)
            End If
        Next

        bDiscovery = False

        ' Discovery check: the first value of a seeded sequence bounded by 100 must be lower than
        ' the first value of one bounded by Counter8 * 20, so the chance rises with Counter8. The
        ' second value of nExcavateNeedValueA is reused below for RollSpotYield.
        Dim nItemBasicArray() As Integer = Helpers.CreateShuffledSequence(2, 1, 100, nFreePlMax + SelectedSlot + 1)
        Dim nExcavateNeedValueA() As Integer = Helpers.CreateShuffledSequence(2, 1, cBasic.Counter8 * 20, cBasic.Counter7 + Screens.Game.VoyageCount + Screens.Game.ActionPoints)
        If nItemBasicArray(0) < nExcavateNeedValueA(0) Then bDiscovery = True

        For cnt As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.遺跡調査) - 1
            If nFreePlAry(cnt) > 0 Then
                ' nRuinArmor is this crew's dig value and nRuinPower its battle value; both are
                ' added to the team totals after the skill checks.
                nRuinArmor = Screens.Ships.GetAbilityValue(nFreePlAry(cnt), DeviceRegisters.RegisterIndex.発掘センス, True, True)
                ' Three per-crew draws, one for each specialty check below.
                nRuinCnt = Helpers.CreateRandomArray(3, 1, 100, nFreePlMax + nFreePlAry(cnt) * 3)
                nRuinPower = Screens.Ships.GetAbilityValue(nFreePlAry(cnt), DeviceRegisters.RegisterIndex.戦闘センス, True, True)

                sCommand(cnt) = Screens.Ships.GetCrewName(nFreePlAry(cnt))

                ' The ElseIf chain means at most one specialty applies per crew. The mastery boost
                ' multiplies by 1 + level/10 and is stored back as an Integer, so level 5 turns a
                ' dig value of 40 into 60.
                If Screens.Ships.GetSpecialty(nFreePlAry(cnt)) = CrewManager.Specialty.発掘センスマスタリー Then
                    'トレハンマスタリー
                    If nRuinCnt(0) <= Screens.Ships.GetTrainingCost(nFreePlAry(cnt), nRuinCnt(0)) Then
                        nRuinArmor = nRuinArmor * (1 + Screens.Ships.GetLevel(nFreePlAry(cnt), False, 1) / 10)
                        sCommand(cnt) = Helpers.AddLine(sCommand(cnt), Screens.Ships.GetSkillName(CrewManager.Specialty.発掘センスマスタリー) & "が発動")
                        If Screens.Ships.TryRandomLevelUp(nFreePlAry(cnt), nRuinCnt(0)) = True Then
                            sCommand(cnt) &= " (Lv" & Screens.Ships.GetLevel(nFreePlAry(cnt), False, 1) & "になった)"
                        End If
                    End If
                ElseIf bDiscovery = True AndAlso Screens.Ships.GetSpecialty(nFreePlAry(cnt)) = CrewManager.Specialty.ルインアーマーマスタリー Then
                    'ルインアーマーマスタリー
                    If nRuinCnt(1) <= Screens.Ships.GetTrainingCost(nFreePlAry(cnt), nRuinCnt(1)) Then
                        ' This mastery is tried only when discovery happened. It boosts the battle
                        ' value rather than the dig value, by the same 1 + level/10 factor.
                        nRuinPower = nRuinPower * (1 + Screens.Ships.GetLevel(nFreePlAry(cnt), False, 1) / 10)
                        sCommand(cnt) = Helpers.AddLine(sCommand(cnt), Screens.Ships.GetSkillName(CrewManager.Specialty.ルインアーマーマスタリー) & "が発動")
                        If Screens.Ships.TryRandomLevelUp(nFreePlAry(cnt), nRuinCnt(1)) = True Then
                            sCommand(cnt) &= " (Lv" & Screens.Ships.GetLevel(nFreePlAry(cnt), False, 1) & "になった)"
                        End If
                    End If
                ElseIf Screens.Ships.GetSpecialty(nFreePlAry(cnt)) = CrewManager.Specialty.宝探しマスタリー Then
                    ' Treasure hunting succeeds when the draw is at most 10 + 4 per level. Each
                    ' success adds the crew level to nPlTreasureHunt, which later sets the
                    ' treasure chance.
                    If nRuinCnt(2) <= 10 + Screens.Ships.GetLevel(nFreePlAry(cnt), True, nRuinCnt(2)) * 4 Then
                        nPlTreasureHunt += Screens.Ships.GetLevel(nFreePlAry(cnt), False, 1)
                        sCommand(cnt) = Helpers.AddLine(sCommand(cnt), Screens.Ships.GetSkillName(CrewManager.Specialty.宝探しマスタリー) & "が発動")
                        If Screens.Ships.TryRandomLevelUp(nFreePlAry(cnt), nRuinCnt(2)) = True Then
                            sCommand(cnt) &= " (Lv" & Screens.Ships.GetLevel(nFreePlAry(cnt), False, 1) & "になった)"
                        End If
                    End If
                End If
                nTotalExcavate += nRuinArmor
                nTotalBattle += nRuinPower
                ' SetMoodFlag runs for every assigned crew, whether or not a skill fired.
                Call Screens.Ships.SetMoodFlag(nFreePlAry(cnt))
            End If
        Next

        ' nPlIdx from GetCapacityCost goes to AddRenown and is also passed to ShowResults. nPlVp
        ' from GetCapacity is the action-point charge. Both depend only on the crew count.
        nPlIdx = Screens.Game.GetCapacityCost(nHitPlCnt, GameState.CapacityKind.人員)
        Screens.Game.AddRenown(nPlIdx)
        nPlVp = Screens.Game.GetCapacity(nHitPlCnt, GameState.CapacityKind.人員)
        Screens.Game.ConsumeActionPoints(nPlVp, True)
        ' Same fee the side panel shows, spent whatever the outcome.
        nExcavateValue = Screens.Islands.CalcLowerRuinReward(cBasic.Counter8, cBasic.Counter10)
        Screens.Game.SpendGold(nExcavateValue)

        ' The seed's remainder mod 8 picks one base reward. A remainder of 0 gives gold of
        ' Counter8² × (150 + roll). Remainders 1 and 7 give supplies of Counter8² × (50 + roll).
        ' Remainders 2 and 3 give Counter8 × NextSeededRandom(10, 30, …), and 4–6 give Counter8 ×
        ' 10. For example, nFreePlMax = 20 leaves 4, so Counter8 = 3 yields 30 supplies.
        Select Case nFreePlMax Mod 8
            Case 0
                nTmpGold = cBasic.Counter8 ^ 2 * (150 + Helpers.NextSeededRandom(1, 50, nFreePlMax))
            Case 1, 7
                nTmpValue = cBasic.Counter8 ^ 2 * (50 + Helpers.NextSeededRandom(1, 50, nFreePlMax))
            Case 2, 3
                nTmpValue = cBasic.Counter8 * Helpers.NextSeededRandom(10, 30, nFreePlMax)
            Case 4, 5, 6
                nTmpValue = cBasic.Counter8 * 10
        End Select

        Dim nChangeMatNo As Integer
        ' A material found for this floor is queued as an item with Counter0 = 2, while the relic
        ' items below use Counter0 = 1.
        nChangeMatNo = Screens.TradeGoods.GetMaterialNo(cBasic.Counter8, cBasic.Counter10, nFreePlMax + 10)
        If nChangeMatNo > 0 Then
            cGetItemData = New TripleSettings("王国見聞録2")
            With cGetItemData
                .Counter1 = nChangeMatNo
                .Counter0 = 2
                .Counter2 = 1
            End With
            cGetItemCollection.Add(cGetItemData)
        End If

        bSpecialPL = False
        nSpecialRatio = 0

        ' The team pattern bonus needs at least two crew. A ratio of 15 turns a total of 120 into
        ' Fix(138.0) = 138, for both the dig and battle totals.
        If nHitPlCnt > 1 Then
            nSpecialRatio = Screens.Ships.EvaluateCrewPattern(nFreePlAry)
            If nSpecialRatio > 0 Then
                bSpecialPL = True
                nTotalExcavate = Fix(nTotalExcavate * (1 + (nSpecialRatio / 100)))
                nTotalBattle = Fix(nTotalBattle * (1 + (nSpecialRatio / 100)))
            End If
        End If

        bGetItem = False

        If bDiscovery = True Then
            ' After a discovery, the team battle total must reach RollSpotYield. On success a
            ' relic candidate is queued; if none is picked, the gold reward grows by Counter8 ×
            ' Counter10 × 20 plus both totals. On failure the dig total is halved and all gold,
            ' including any from the mod-8 roll, is dropped, while supplies are kept.
            If nTotalBattle >= Screens.Islands.RollSpotYield(cBasic.Counter8, cBasic.Counter10, nExcavateNeedValueA(1)) Then
                nIsComplete_NewStone = Screens.Islands.PickRecruitCandidate(cBasic.Counter8, cBasic.Counter10, nFreePlMax + 15, WorldManager.CandidateGroup.遺物, DeviceRegisters.RegisterIndex.なし)
                If nIsComplete_NewStone > 0 Then
                    cGetItemData = New TripleSettings("王国見聞録2")
                    cGetItemData.Counter0 = 1
                    cGetItemData.Counter1 = nIsComplete_NewStone
                    cGetItemData.Counter2 = 1
                    cGetItemCollection.Add(cGetItemData)
                Else
                    nTmpGold = nTmpGold + (cBasic.Counter8 * cBasic.Counter10 * 20 + nTotalBattle + nTotalExcavate)
                End If
                bGetItem = True
            Else
                nTotalExcavate = nTotalExcavate / 2
                nTmpGold = 0
            End If
        End If

        If nPlTreasureHunt > 0 Then
            ' Treasure check: one draw bounded by 15 × Counter8 must not exceed ten times the
            ' summed treasure-hunter levels. With Counter8 = 4 and levels totalling 3, a draw up
            ' to 30 out of 60 succeeds.
            cNEED_ValueArray = Helpers.CreateShuffledSequence(1, 1, 15 * cBasic.Counter8, nFreePlMax + 30)

            If cNEED_ValueArray(0) <= nPlTreasureHunt * 10 Then
                nIsComplete_NewSouseki = Screens.Islands.PickRecruitCandidate(cBasic.Counter8, cBasic.Counter10, nFreePlMax + 20, WorldManager.CandidateGroup.遺物, DeviceRegisters.RegisterIndex.なし)
                If nIsComplete_NewSouseki > 0 Then
                    cGetItemData = New TripleSettings("王国見聞録2")
                    With cGetItemData
                        .Counter1 = nIsComplete_NewSouseki
                        .Counter0 = 1
                        .Counter2 = 1
                    End With
                    cGetItemCollection.Add(cGetItemData)
                End If
            End If

        End If

        ' The floor is saved before TryDigLowerRuin; the completion message and the clear bonus
        ' below use this saved value.
        nNowFloor = cBasic.Counter8
        nTmpScore = 0
        nTmpComplete = 0
        ' nTmpScore and nTmpComplete start at zero, so the reward entry below is added only when
        ' the dig clears the floor and both values come back positive.
        bResult = Screens.Islands.TryDigLowerRuin(nRuinIndex, nTotalExcavate, nTmpScore, nTmpComplete)

        If bResult = False Then
            sResultStone = Helpers.AddLine(sResultStone, "発掘値 " & cBasic.Counter7 & "/" & Screens.Islands.CalcLowerRuinCost(cBasic.Counter8, cBasic.Counter10))
        Else
            sResultStone = Helpers.AddLine(sResultStone, Screens.Islands.GetIslandName(nRuinIndex) & "" & nNowFloor & "階層の発掘が終わりました")
            If nTmpScore > 0 AndAlso nTmpComplete > 0 Then
                cGetItemData = New TripleSettings("王国見聞録2")
                With cGetItemData
                    .Counter1 = nTmpScore
                    .Counter0 = nTmpComplete
                    .Counter2 = 1
                End With
                cGetItemCollection.Add(cGetItemData)


            End If

        End If

        ' Renown scales the dig total down by (6 + Counter8 × Counter10) \ 3, using integer
        ' division. Counter8 = 3 and Counter10 = 2 give a divisor of 4, so a total of 100 yields
        ' 25, and clearing the floor adds Counter8² × 50 + 75, here 525.
        nGetMaterialValue = nTotalExcavate \ ((6 + cBasic.Counter8 * cBasic.Counter10) \ 3)

        If bResult Then
            nGetMaterialValue = nGetMaterialValue + (nNowFloor ^ 2 * 50 + 75)
        End If

        ' The speed factor is applied and truncated, and the result is floored at 1, so every
        ' excavation grants at least one point; the same amount is also passed to GainExperience.
        nGetMaterialValue = Fix(nGetMaterialValue * Screens.Game.GetSpeedFactor())
        If nGetMaterialValue < 1 Then nGetMaterialValue = 1
        sResultStone = Helpers.AddLine(sResultStone, "名声" & nGetMaterialValue & "を獲得")
        bLvUp2 = Screens.Game.GainExperience(nGetMaterialValue)
        If bLvUp2 = True Then
            sResultStone = Helpers.AddLine(sResultStone, "レベルアップしました　Lv" & Screens.Game.Level)
        End If
        sResultStone = Helpers.AddLine(sResultStone, Screens.Game.GetLevelUpMessage())

        If bSpecialPL = True Then
            sResultStone = Helpers.AddLine(sResultStone, "チームボーナス発動 発掘値と戦闘値+" & nSpecialRatio & "%")
        End If

        If bDiscovery = True Then
            If bGetItem = True Then
                sResultStone = Helpers.AddLine(sResultStone, "")
            Else
                sResultStone = Helpers.AddLine(sResultStone, "")
            End If

        End If


        ' Training amount is Counter8² × 7 + Counter8 × Counter10, plus each crew's share of the
        ' dig total when the floor was cleared. Counter8 = 3 and Counter10 = 2 give 69, and
        ' clearing with a total of 100 over two crew adds 50.
        Dim nSet_ConSkillRatio As Integer = cBasic.Counter8 ^ 2 * 7 + cBasic.Counter8 * cBasic.Counter10

        If bResult = True Then nSet_ConSkillRatio = nSet_ConSkillRatio + (nTotalExcavate \ nHitPlCnt)

        For cnt As Integer = 0 To Screens.Game.GetUpgradeLevel(GameState.UpgradeKind.遺跡調査) - 1
            If nFreePlAry(cnt) > 0 Then

                Dim bLvUp As Boolean = False
                Dim nGetGold As Integer = 0
                ' Dig training is given to every crew; battle training, at 1.5 times the amount,
                ' only when discovery happened.
                nGetGold = Screens.Ships.TrainAbility(nFreePlAry(cnt), DeviceRegisters.RegisterIndex.発掘センス, nSet_ConSkillRatio, bLvUp, True)
                Dim bLvUpBattle As Boolean = False
                Dim nGetVP As Integer = 0
                If bDiscovery = True Then
                    nGetVP = Screens.Ships.TrainAbility(nFreePlAry(cnt), DeviceRegisters.RegisterIndex.戦闘センス, CInt(nSet_ConSkillRatio * 1.5), bLvUpBattle, True)
                End If

                ' TmpS2 builds one sentence: the dig clause ends with に, and なった is appended
                ' either after the battle clause or alone, so it appears exactly once.
                Dim TmpS2 As String = ""

                If nGetGold > 0 Then
                    TmpS2 = "器用が" & Screens.Ships.GetAbilityValue(nFreePlAry(cnt), DeviceRegisters.RegisterIndex.発掘センス, True, False) & "(+" & nGetGold & ")に"
                End If

                If nGetVP > 0 Then
                    If TmpS2 = "" Then
                        TmpS2 = "戦闘が" & Screens.Ships.GetAbilityValue(nFreePlAry(cnt), DeviceRegisters.RegisterIndex.戦闘センス, True, False) & "(+" & nGetVP & ")になった"
                    Else
                        TmpS2 &= "、戦闘が" & Screens.Ships.GetAbilityValue(nFreePlAry(cnt), DeviceRegisters.RegisterIndex.戦闘センス, True, False) & "(+" & nGetVP & ")になった"
                    End If
                Else
                    If TmpS2 <> "" Then
                        TmpS2 &= "なった"
                    End If
                End If

                ' The learned skill is appended to TmpS2, which is added to the crew's line only
                ' when some ability rose.
                If bLvUp = True OrElse bLvUpBattle = True Then
                    TmpS2 = Helpers.AddLine(TmpS2, Screens.Ships.GetSkillName(Screens.Ships.GetSpecialty(nFreePlAry(cnt))) & "を覚えた")
                End If

                If nGetGold > 0 OrElse nGetVP > 0 Then
                    sCommand(cnt) = Helpers.AddLine(sCommand(cnt), TmpS2)
                End If

            End If
        Next

        ' Rewards are credited only now, after all the rolls, so a zeroed nTmpGold never reaches
        ' AddGold.
        Call Screens.Game.AddGold(nTmpGold)
        Call Screens.Game.AddSupplies(nTmpValue)

        Call ShowResults(sResultStone, sCommand, nTmpGold, nPlIdx, nTmpValue, cGetItemCollection)
        ' Redraws the map so the new progress and cleared state show.
        Call RefreshSlots()
    End Sub
#End Region

    ''' <summary>
    ''' Rebuilds the map from Islands: all nine entries are reset first, then each slot with a ruin
    ''' gets its progress, target and presence flag. Progress shows Counter7, the full target once
    ''' the ruin is cleared, or 0 when the spot cannot be explored yet.
    ''' </summary>
    Public Sub RefreshSlots()
        Dim bExecute(8) As Boolean

        Dim nCnt As Integer
        Dim nTmpGold As Integer
        For nCnt = 0 To 8
            cMap.UpdateEntry(nCnt, 0, 0, False)
        Next

        For nCnt = 1 To 9
            bExecute(nCnt - 1) = Screens.Islands.HasRuinAt(Screens.Game.ShipCount, nCnt)
            If Screens.Islands.HasRuinAt(Screens.Game.ShipCount, nCnt) = True Then
                Dim nIndex As Integer = Screens.Islands.FindRuinIdAt(Screens.Game.ShipCount, nCnt)
                Dim cBasic As ExtendedSettings = Screens.Islands.GetRuin(nIndex)
                Dim nExcavateNeedValue As Integer = Screens.Islands.CalcLowerRuinCost(cBasic.Counter8, cBasic.Counter10)

                If Screens.Islands.CanExploreSpot(Screens.Game.ShipCount, nCnt) Then
                    nTmpGold = cBasic.Counter7
                    If Screens.Islands.IsLowerRuinCleared(nIndex) Then
                        nTmpGold = nExcavateNeedValue
                    End If
                Else
                    nTmpGold = 0
                End If
                ' The entry is placed by the ruin's Counter2 − 1, not by the loop slot, so the map
                ' position comes from the ruin data.
                cMap.UpdateEntry(cBasic.Counter2 - 1, nTmpGold, nExcavateNeedValue, bExecute(nCnt - 1))
            End If

        Next
        ' BeginExpedition gets the nine presence flags, then the side panel is redrawn for the
        ' current selection.
        Call BeginExpedition(bExecute)
        Call cDrawBasicInfoPlaceholder_Click(SelectedSlot)
    End Sub

    ''' <summary>
    ''' The click is ignored unless the base view's CanConfirm allows it.
    ''' </summary>
    Private Sub cExcute_ButtonClick(ByVal ID As String)
        If CanConfirm Then Call cExcute_excute()
    End Sub

    ''' <summary>
    ''' Only explorable spots become the selection; any other click sets it to -1, which the side
    ''' panel treats as no selection, with zero Cost.
    ''' </summary>
    Private Sub cMap_cItemMko(ByVal nIndex As Integer) Handles cMap.AreaClicked
        If Screens.Islands.CanExploreSpot(Screens.Game.ShipCount, nIndex + 1) Then
            Me.SelectedSlot = nIndex
        Else
            Me.SelectedSlot = -1
        End If
    End Sub
    ''' <summary>
    ''' When the map clears, the panel is redrawn for the kept selection and the info bar is
    ''' refreshed.
    ''' </summary>
    Private Sub cMap_cItemRefresh() Handles cMap.Cleared
        Call cDrawBasicInfoPlaceholder_Click(SelectedSlot)
        Call RefreshInfoBar()
    End Sub

    ''' <summary>
    ''' Draws the panel for the reported index without changing SelectedSlot, so Cost follows that
    ''' index until the next redraw.
    ''' </summary>
    Private Sub cMap_AreaFound(ByVal nIndex As Integer) Handles cMap.AreaFound
        Call cDrawBasicInfoPlaceholder_Click(nIndex)
    End Sub
End Class
