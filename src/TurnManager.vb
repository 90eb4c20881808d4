''' <summary>
''' Counts turns in a Shared counter, so every instance sees the same count, and on each advance
''' runs one nation's turn through ProcessRival. That routine builds a temporary stock from the
''' segments named by commands that match the nation's id. It then tries to turn filled slots into
''' finds that add harvest and yield, and refills empty slots from the stock. Last, it gives the
''' nation a new id chosen from those whose skill toward it is low enough.
''' </summary>
Public Class TurnManager

    Private Shared _turnCount As Integer

    Public Function GetTurnCount() As Integer
        Return _turnCount
    End Function
    Public Sub AdvanceTurn(ByVal EventID As Integer)

        _turnCount = _turnCount + 1
        ' The event id is used as the rival id. The id returned, which is the same value, is
        ' discarded.
        ProcessRival(EventID)

    End Sub
    Public Delegate Function RivalResolver(ByVal RivalID As Integer) As Object
    Private Shared Function ProcessRival(ByVal RivalID As Integer) As Integer
        Dim StockList As Collection
        Dim CmdList As Collection
        Dim Cp As Nation = Screens.Crew.GetNation(RivalID)
        CmdList = Screens.Islands.GetCommands()
        StockList = New Collection()
        Dim BenItemID0 As Integer
        Dim BenItemAdd() As Integer
        Dim BenItemKiso() As Integer
        Dim BenSyojiAdd As Integer
        Dim Cmd As FullSettings
        Dim MaxItU As Integer
        Dim MinItU As Integer
        Dim IU As StockEntry
        Dim BK As SegmentRecord
        Dim BSP As Integer
        Dim BSPMin As Integer
        Dim ItemMinP As Integer
        Dim MaxItID As Integer
        Dim MaxItU1 As Integer
        Dim IU1 As StockEntry
        ' ア延長イベント
        ' 冒険中の仲間についてのの処理

        For Each Cmd In CmdList
            Select Case Cmd.Counter1
                Case Cp.NationId
                    ' 仲間を冒険に出している

                    ' 仲間の情報取得
                    BK = Screens.ShipItems.GetSegment(Cmd.Counter0)

                    ' 仲間の活躍度
                    BSP = Fix(BK.Width * (1 + Cp.Tactics * 4 / 10))

                    ' 冒険の出来高を対象
                    BSP = Fix(BSP * Screens.Islands.GetYieldRate(Cmd.Counter1, Cp.Province) / 100)

                    ' 獲得品の下限
                    BSPMin = BK.Width \ 4

                    ' 攻撃力係数
                    BSPMin = BSPMin + Fix(Cp.Tactics * BK.Width \ 14)

                    ' Example: width 40 and tactics 5 give 40*3=120. A yield rate of 10 cuts that
                    ' to 12, which is below the floor of 40\4 plus 5*40\14, that is 10+14=24, so
                    ' BSP becomes 24. The clamp below then keeps it within 1 to 999.
                    If BSP < BSPMin Then BSP = BSPMin

                    If BSP = 0 Then
                        BSP = 1
                    ElseIf BSP > 999 Then
                        BSP = 999
                    End If


                    Dim dat As String = "王国見聞録2"
                    Dim r As New StockEntry(dat)
                    r.Weight = BK.Height
                    r.EntryId = Cmd.Counter0
                    r.Quantity = BSP

                    ' Keyed "ID" plus the segment id so the refill step can find the entry and
                    ' remove it. A repeated key makes Collection.Add throw.
                    StockList.Add(r, "ID" & Cmd.Counter0)

            End Select
        Next

        Cp.Cooldown = 0

        ReDim BenItemAdd(6)
        ReDim BenItemKiso(6)
        For i As Integer = 1 To 6
            ' アイテム取得
            If Cp.GetSecondaryStat(i) > 0 Then
                ' 必要な能力
                BenItemID0 = Screens.Islands.GetRequiredSkill(Cp.GetSecondaryStat(i))
                ' そのときの能力
                BenSyojiAdd = Screens.Islands.GetSkill(Cp.NationId, BenItemID0)
                If BenSyojiAdd > 0 Then
                    Dim itemk As SegmentRecord = Screens.ShipItems.GetSegment(Cp.GetSecondaryStat(i))
                    ' アイテムの基本点数
                    BenItemKiso(i) = Screens.Islands.GetBaseScore(Cp.GetSecondaryStat(i), Cp.NationId, True)
                    BenItemAdd(i) = BenItemKiso(i) * Cp.GetTertiaryStat(i)
                    ' 見つけやすさ
                    If Helpers.NextRandom(3, Cp.Scouting * 5) * 250 <= BenItemAdd(i) Then
                        ' それなりのアイテムを見つけた

                        Screens.Islands.RegisterFind(Cp.NationId, Cp.GetSecondaryStat(i), Cp.GetTertiaryStat(i))

                        Cp.ClearPair(i)


                        Cp.Harvest = Cp.Harvest + BenItemAdd(i) \ 10
                        Screens.Islands.AddYield(Cp.NationId, Cp.Province, BenItemAdd(i))
                    End If
                End If
            End If
        Next


        With Cp
            MaxItU = 0
            MaxItID = 0
            ' Makes up to six passes, each filling at most one slot. It stops once no slot has
            ' both its secondary and tertiary stats at 0.
            For MaxGo As Integer = 1 To 6
                ' 空いたスロットから

                MaxItU = 0
                MaxItID = 0
                For i As Integer = 1 To 6
                    ' 能力値で装備する
                    If .GetSecondaryStat(i) = 0 Then
                        ' Takes the empty slot with the highest quaternary stat. While the best so
                        ' far is 0, any later qualifying slot replaces it; above 0, only a
                        ' strictly higher stat does.
                        If (MaxItU = 0 AndAlso .GetTertiaryStat(i) = 0) OrElse (.GetTertiaryStat(i) = 0 AndAlso .GetQuaternaryStat(i) > MaxItU) Then
                            MaxItID = i
                            MaxItU = .GetQuaternaryStat(i)
                        End If
                    End If
                Next

                If MaxItID <= 0 Then Exit For


                ' 次に、Kの能力と比較して能力の高いアイテムを見つける
                ' 条件として、その能力値以上のアイテムが売っていれば上から買う
                ' 買ったアイテムが自キャラの能力以下になっていれば買わない
                MinItU = 0
                MaxItU1 = 0
                ItemMinP = 0
                For Each IU1 In StockList
                    ' Stock above the slot's stat scores weight times that stat and gives only
                    ' that much; smaller stock scores weight times its whole quantity. With stat
                    ' 5, weight 3 and quantity 8 scores 15 and gives 5, which beats weight 4 and
                    ' quantity 3 at 12.
                    If IU1.Quantity > .GetQuaternaryStat(MaxItID) Then
                        If IU1.Weight * .GetQuaternaryStat(MaxItID) > ItemMinP Then
                            ItemMinP = IU1.Weight * .GetQuaternaryStat(MaxItID)
                            MinItU = IU1.EntryId
                            MaxItU1 = .GetQuaternaryStat(MaxItID)
                        End If
                    ElseIf IU1.Weight * IU1.Quantity > ItemMinP Then
                        ItemMinP = IU1.Weight * IU1.Quantity
                        MinItU = IU1.EntryId
                        MaxItU1 = IU1.Quantity
                    End If

                    If MinItU > 0 AndAlso MaxItU1 = .GetQuaternaryStat(MaxItID) AndAlso Helpers.NextRandom(1, 100) Mod 5 = 0 Then
                        ' 能力値のちょっと上を5%で買う
                        Exit For
                    End If

                Next

                If MinItU > 0 Then
                    .SetPair(MaxItID, MinItU, MaxItU1)
                    ' The amount taken comes off the entry, and the entry is removed at 0 so later
                    ' passes skip it.
                    IU = StockList("ID" & MinItU)
                    IU.RemoveQuantity(MaxItU1)
                    If IU.Quantity = 0 Then
                        StockList.Remove("ID" & IU.EntryId)
                    End If
                End If


            Next

        End With

        Dim AllowKirikae() As Boolean
        Dim AllowKirikaeC As Integer
        Dim KirikaeRND As Integer
        Dim PreferredID As Integer
        Dim NewID As Integer
        ' 切り換え
        ReDim AllowKirikae(20)
        AllowKirikaeC = 0
        ' 適当にランダムで仲間を送り出す
        PreferredID = 0
        ' An id other than the nation's own is allowed when its skill toward the nation is at most
        ' Defenders*120, for example 360 for 3 defenders. The province's rival id is kept as
        ' preferred whether it is allowed or not.
        For i As Integer = 1 To 20
            If i <> Cp.NationId Then
                Dim t As Integer = Screens.Islands.GetSkill(i, Cp.NationId)
                If t <= Cp.Defenders * 120 Then
                    AllowKirikae(i) = True
                    AllowKirikaeC = AllowKirikaeC + 1
                End If

                If i = Screens.Calendar.GetRival(Cp.Province) Then PreferredID = i

            Else
                AllowKirikae(i) = False
            End If
        Next
        If PreferredID > 0 AndAlso Helpers.NextRandom(1, 100) Mod 5 = 0 Then
            ' 趣味
            NewID = PreferredID
        Else
            ' A draw between 0 and the allowed count minus 1 picks which allowed id to take,
            ' counting the allowed ids in order. Allowed ids 2, 5 and 9 with a draw of 1 give 5.
            KirikaeRND = Helpers.NextRandom(0, AllowKirikaeC - 1)
            AllowKirikaeC = 0
            For i As Integer = 1 To 20
                If AllowKirikae(i) = True Then
                    If AllowKirikaeC = KirikaeRND Then
                        NewID = i
                        Exit For
                    End If

                    AllowKirikaeC = AllowKirikaeC + 1
                End If

            Next
        End If

        Cp.NationId = NewID

        Return RivalID
    End Function

End Class
