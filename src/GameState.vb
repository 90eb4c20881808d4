''' <summary>
''' GameState holds one player's progress as a set of Cell counters: level, fame, action points,
''' gold, supplies, upgrade and capacity levels, and the state of the current rolled event. It also
''' keeps a collection of three-value records. The constructors call Initialize to create every Cell
''' under one key, and StartNewGame then resets the values for a fresh run. Gameplay methods change
''' the counters and derive costs, messages and display rows, partly from tables supplied by
''' Screens.ShipItems. RollEvent stores an event kind and difficulty, which BuildRewardTable and
''' ComputeRewardId read back later. GetSaveData and LoadSaveData round-trip the whole state as a
''' slash-separated string whose field positions must stay in step.
''' </summary>
Public Class GameState
    Private playerNameText As String
    Private levelCell As Cell 'Lv
    Private fameCell As Cell '次のLvまでの名声
    Private actionPointCell As Cell '行動力
    Private voyageCountCell As Cell
    Private goldCell As Cell
    Private suppliesCell As Cell
    Private renownCell As Cell
    Private shipCountCell As Cell '所有の総船数
    Private stageCell As Cell
    Private dayCell As Cell
    ''' <summary>
    ''' Eight cells indexed by UpgradeKind values 0 (Fleet) through 7 (Request); they are saved at
    ''' positions 11 to 18 of the save string.
    ''' </summary>
    Private upgradeLevels(7) As Cell
    ''' <summary>
    ''' Four cells indexed by CapacityKind, set to 4, 4, 2 and 20 in Initialize; they are not part
    ''' of the save string and nothing in this class changes them afterwards.
    ''' </summary>
    Private capacityLevels(3) As Cell
    Private eventSeenCell As Cell
    ''' <summary>
    ''' Accumulated play time; GetProfileData adds the seconds elapsed since lastUpdateTime to it.
    ''' </summary>
    Private playTime As PlayTimeCounter
    Private lastUpdateTime As DateTime '最終アップデート時刻

    Private sailorsCell As Cell
    Private coinsCell As Cell
    Private goodsCell As Cell
    Private materialsCell As Cell
    Private seaPointsCell As Cell

    ''' <summary>
    ''' Holds 1 once RollEvent has run and 0 otherwise; read through IsRolled.
    ''' </summary>
    Private rolledCell As Cell
    ''' <summary>
    ''' Event kind chosen by RollEvent, always 0 to 2 when set there, interpreted as RecordKind.
    ''' </summary>
    Private kindCell As Cell
    ''' <summary>
    ''' Event difficulty: 0 to 5 for a sea-battle event, 0 for the others; it shifts reward item ids
    ''' in ComputeRewardId.
    ''' </summary>
    Private difficultyCell As Cell

    ''' <summary>
    ''' ThreeCounterStore entries added by AddRecord, cleared on a new game and rebuilt from field
    ''' 34 when loading.
    ''' </summary>
    Private records As New Collection
    Private Const MatchupLevelGap As Integer = 10

    ''' <summary>
    ''' Only 0, 1 and 2 are distinct values; every later member is an alias with one of those
    ''' values, so Select Case on an alias lands in the same branch as its base member.
    ''' </summary>
    Public Enum RecordKind
        SeaBattle = 0 '戦闘 0
        ActionPoints '行動力 1
        Distance '航行距離　2
        SeaPoints = SeaBattle '海戦ポイント(GetSeaPoints)
        航海 = SeaBattle
        Materials = ActionPoints '行動力消費ポイント(GetMaterials)
        資材 = ActionPoints
        Coins = Distance '航行距離ポイント(GetCoins)
        金貨 = Distance
    End Enum
    Public Enum Rank
        First = 1
        Second
        Third
        Fourth
        Fifth
    End Enum

    ''' <summary>
    ''' Values 0 to 7 index upgradeLevels, 8 is the skill entry, and 9 to 14 are the six manuals;
    ''' the aliases below reuse those numbers and add no new slots.
    ''' </summary>
    Public Enum UpgradeKind

        Fleet = 0 '所有船の数
        Trade '交易所
        Expedition '探検所
        Survey '調査所
        Excavation '発掘所
        Scheme '計略所
        Training '訓練所
        Request '依頼所
        SkillMastery 'スキル
        CommandManual '統率マニュアル
        BattleManual '戦闘マニュアル
        ObservationManual '観察マニュアル
        StrategyManual '知略マニュアル
        DexterityManual '器用マニュアル
        NegotiationManual '交渉マニュアル

        '呼び出し側の別名
        積荷 = Fleet '埠頭の船枠
        FleetSize = Fleet
        FleetCapacity = Fleet
        手番分割数 = Trade '交易の航海士枠
        Exploration = Expedition
        r探検 = Expedition
        r調査 = Survey
        遺跡調査 = Excavation
        r発掘 = Excavation
        Navigators = Scheme '計略の航海士枠
        Crew = Scheme
        戦艦 = Training '訓練の航海士枠（戦艦 + 能力値の種類でリンク先）
        依頼数 = Request
        '交換所で枠を一つずつ増やす8項目（Fleet～Request の順）
        労 = Fleet
        美 = Trade
        学 = Expedition
        働 = Survey
        運 = Excavation
        銀 = Scheme
        統 = Training
        士 = Request
    End Enum

    ''' <summary>
    ''' Values 0 to 3 index capacityLevels; the aliases map onto those four slots.
    ''' </summary>
    Public Enum CapacityKind
        Expedition = 0
        Trade = 1
        Voyage = 2
        Battle = 3 '出撃に要る行動力、討伐で得る名声
        人数 = Expedition '訓練
        人員 = Expedition '発掘
        Party = Expedition '調査
        航海士特産品投資提案 = Trade
        航海士期間売買 = Trade
        Scheme = Voyage
        Sortie = Battle

    End Enum

    ''' <summary>
    ''' Appends one record with no key, so the same id and kind can appear more than once; entries
    ''' keep insertion order for GetRecordRows and GetSaveData.
    ''' </summary>
    Public Sub AddRecord(ByVal recordId As Integer, ByVal kind As GameState.RecordKind, ByVal amount As Integer)

        Dim store As ThreeCounterStore = New ThreeCounterStore("王国見聞録2")
        With store
            .Counter01 = recordId
            .Counter02 = kind
            .Counter03 = amount
        End With
        records.Add(store)

    End Sub

    '内容を ArrayListに制作する関数
    Public Function GetRecordRows() As ArrayList

        ' Builds one display row per stored record in insertion order: column 0 and column 3 both
        ' carry the id, column 1 the kind name, and column 2 the amount.
        Dim rows As New ArrayList
        Dim store As ThreeCounterStore
        Dim row As CaptainRecord
        For Each store In records

            With store
                row = New CaptainRecord(3)
                row.SetItem(0, CStr(.Counter01))
                row.SetItem(1, GetRecordKindName(.Counter02))
                row.SetItem(2, CStr(.Counter03))
                row.SetItem(3, CStr(.Counter01))

            End With
            rows.Add(row)
        Next


        Return rows
    End Function


    ''' <summary>
    ''' Finds the first Viewport in the reward table whose Left equals recordId and copies fields
    ''' chosen by kind: kind 0 takes Top, Right and Bottom; kind 1 takes ScaleX and ScaleY; kind 2
    ''' takes OffsetX and OffsetY. For kinds 1 and 2, third stays 0. Returns False, with all three
    ''' outputs at zero, when no entry matches.
    ''' </summary>
    Public Function TryGetRecord(ByVal recordId As Integer, ByVal kind As GameState.RecordKind, ByRef first As Integer, ByRef second As Integer, ByRef third As Integer) As Boolean
        Dim table As Collection = Screens.ShipItems.GetRewardTable() 'ドロップ可能テーブル
        Dim result As Boolean = False
        ' The outputs are zeroed first so a failed lookup never leaves values from an earlier call
        ' in the caller's variables.
        first = 0
        second = 0
        third = 0
        For Each entry As Viewport In table
            With entry

                If .Left = recordId Then
                    Select Case kind
                        Case Is = 0
                            first = .Top
                            second = .Right
                            third = .Bottom
                        Case Is = 1
                            first = .ScaleX
                            second = .ScaleY
                        Case Is = 2
                            first = .OffsetX
                            second = .OffsetY

                    End Select
                    result = True
                    Exit For
                End If
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' Stores a new event kind and difficulty and marks the event as rolled. The seed is the sum of
    ''' voyage count, action points, level and ship count, so identical state gives an identical
    ''' roll.
    ''' </summary>
    Public Sub RollEvent()
        '依頼を受ける

        IsRolled = True

        Dim seed As Integer

        '乱数値を定める
        seed = CInt(VoyageCount + ActionPoints + Level + shipCountCell.GetValue())

        'ランダム値
        Dim randoms() As Integer = Helpers.CreateShuffledSequence(2, 1, 100000, seed)

        ' Mod 3 maps the first random value onto the three RecordKind values 0 to 2.
        Me.kindCell.SetValue(randoms(0) Mod 3)

        '依頼の種類
        Dim kind As GameState.RecordKind
        ' Reads the kind back from the cell, so the branch below uses exactly the stored value.
        kind = Me.kindCell.GetValue


        '依頼の条件を設定
        If kind = GameState.RecordKind.SeaBattle Then
            '戦闘
            Me.difficultyCell.SetValue(randoms(1) Mod 6)


        Else
            ' Only sea-battle events use difficulty, so every other kind resets it to 0 and does
            ' not keep a value from an earlier roll.
            Me.difficultyCell.SetValue(0)
        End If

    End Sub

    ''' <summary>
    ''' Returns an empty string for any value outside 0 to 2; aliases resolve to their base names.
    ''' </summary>
    Public Function GetRecordKindName(ByVal kind As RecordKind) As String
        Dim name As String = ""
        Select Case kind
            Case Is = RecordKind.SeaBattle '0
                name = "海戦"
            Case Is = RecordKind.ActionPoints '1
                name = "行動力"
            Case Is = RecordKind.Distance
                name = "航行距離"

        End Select
        Return name
    End Function

    ''' <summary>
    ''' Tries reward ids 1 to 20 against the current event kind and adds one row per id found.
    ''' Column 0 holds the label plus cost, and column 1 holds the reward. For sea battles the
    ''' reward is an offset turned into an item id, and amount is the item count. Column 2 is always
    ''' set to an empty string.
    ''' </summary>
    Public Function BuildRewardTable() As Collection
        Dim result As New Collection

        Dim cost As Integer = 0
        Dim reward As Integer = 0
        Dim amount As Integer = 0
        Dim kind As GameState.RecordKind = kindCell.GetValue
        Dim msgs As String = ""
        Select Case kind
            Case Is = GameState.RecordKind.SeaBattle
                msgs = "海戦ポイント "
            Case Is = GameState.RecordKind.ActionPoints
                msgs = "行動力消費 "
            Case Is = GameState.RecordKind.Distance
                msgs = "航行距離 "

        End Select

        For i As Integer = 1 To 20

            ' cost, reward and amount are shared across iterations, but TryGetRecord zeroes them
            ' on every call, so earlier ids do not leak into later rows.
            If TryGetRecord(i, kindCell.GetValue, cost, reward, amount) Then

                Dim row As New CaptainRecord(2)
                With row

                    .SetItem(0, msgs & cost)
                    Select Case kind
                        Case Is = 0
                            ' Example: with difficulty 2 and a table reward of 3, ComputeRewardId
                            ' gives 120 + 10 + 3 = 133, and that item's name is shown.
                            Dim itemId As Integer = ComputeRewardId(reward)
                            Dim item As UnitStats = Screens.ShipItems.GetItem(itemId)
                            .SetItem(1, item.Name & " " & amount & "個")
                            If Me.GetSeaPoints >= cost Then
                                .SetItem(2, "")
                            Else
                                .SetItem(2, "")
                            End If

                        Case Is = 1
                            .SetItem(1, "資材 " & reward)
                            If Me.GetMaterials >= cost Then
                                .SetItem(2, "")
                            Else
                                .SetItem(2, "")
                            End If

                        Case Is = 2
                            .SetItem(1, "金貨 " & reward)
                            If Me.GetCoins >= cost Then
                                .SetItem(2, "")
                            Else
                                .SetItem(2, "")
                            End If
                    End Select

                End With
                result.Add(row)

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Each difficulty step moves the item id by 5 from base 120; for example, difficulty 0 with
    ''' offset 4 gives 124, and difficulty 5 with offset 4 gives 149.
    ''' </summary>
    Public Function ComputeRewardId(ByVal offset As Integer) As Integer
        Dim indexval As Integer = 120 + (difficultyCell.GetValue * 5) + offset

        Return indexval

    End Function

    'スロットで使う文字列を作成
    Public Function GetUpgradeName(ByVal kind As GameState.UpgradeKind, ByVal level As Integer) As String

        Dim result As String = ""

        Dim prefixes() As String

        ' Prefix per manual rank: rank 1 has none, and ranks 2 to 5 take the four marks in order.
        Dim yozora(4) As String
        yozora(0) = ""
        yozora(1) = "続" 'つづき
        yozora(2) = "改"
        yozora(3) = "超"
        yozora(4) = "極"
        prefixes = yozora

        Select Case kind

            Case Is = GameState.UpgradeKind.Fleet
                result = "船団所持船" & level & "隻"
            Case Is = GameState.UpgradeKind.Expedition
                result = "最大探検枠" & level & "人"
            Case Is = GameState.UpgradeKind.Trade
                result = "最大交易枠" & level & "人"
            Case Is = GameState.UpgradeKind.Excavation
                result = "最大発掘枠" & level & "人"
            Case Is = GameState.UpgradeKind.Survey
                result = "最大調査枠" & level & "人"
            Case Is = GameState.UpgradeKind.Scheme
                result = "最大計略枠" & level & "人"
            Case Is = GameState.UpgradeKind.Training
                result = "最大訓練枠" & level & "人"
            Case Is = GameState.UpgradeKind.Request
                result = "最大依頼受注数" & level & ""
            Case Is = GameState.UpgradeKind.SkillMastery
                result = "スキル奥義" & level & ""
            Case Is = GameState.UpgradeKind.CommandManual
                result = prefixes(level - 1) & "統率マニュアル"
            Case Is = GameState.UpgradeKind.BattleManual
                result = prefixes(level - 1) & "戦闘マニュアル"
            Case Is = GameState.UpgradeKind.ObservationManual
                result = prefixes(level - 1) & "観察マニュアル"
            Case Is = GameState.UpgradeKind.StrategyManual
                result = prefixes(level - 1) & "知略マニュアル"
            Case Is = GameState.UpgradeKind.DexterityManual
                result = prefixes(level - 1) & "器用マニュアル"
            Case Is = GameState.UpgradeKind.NegotiationManual
                result = prefixes(level - 1) & "交渉マニュアル"

        End Select
        Return result
    End Function

    ''' <summary>
    ''' Returns the Z value of the first matching upgrade-table entry, or 0 if none matches. For
    ''' kinds 0 to 7 the level argument is ignored and the next level (stored level + 1) is used.
    ''' The skill kind matches X = 8 at the given level. All six manuals look up the X = 9 entries,
    ''' so they share one set of values.
    ''' </summary>
    Public Function FindUpgradeValue(ByVal kind As GameState.UpgradeKind, ByVal level As Integer) As Integer
        Dim result As Integer = 0
        Dim table As Collection = Screens.ShipItems.GetUpgradeTable()
        Dim entry As Coordinates

        For Each entry In table
            With entry

                Select Case kind

                    ' Kinds 0 to 7 are matched by their own number in X.
                    Case GameState.UpgradeKind.Fleet To GameState.UpgradeKind.Request
                        If .X = kind AndAlso .Y = Me.upgradeLevels(kind).GetValue + 1 Then
                            result = .Z
                            Exit For
                        End If

                    Case GameState.UpgradeKind.SkillMastery

                        If .X = kind AndAlso .Y = level Then
                            result = .Z
                            Exit For
                        End If
                    Case GameState.UpgradeKind.CommandManual To GameState.UpgradeKind.NegotiationManual

                        If .X = 9 AndAlso .Y = level Then

                            result = .Z
                            Exit For
                        End If

                    ' Kinds outside 0 to 14 stop the scan immediately and return 0.
                    Case Else
                        Exit For

                End Select
            End With
        Next


        Return result
    End Function

    ''' <summary>
    ''' Builds the rows of the upgrade shop, each with columns 0 to 6: name, cost (Z), the two arrow
    ''' labels, a starting count of 0, the kind number and a level. Kinds 0 to 6 offer their next
    ''' level while below the cap from GetGridPosition(3). Request uses a fixed cap of 12. Skill
    ''' rows unlock every 20 levels, and manual ranks unlock every 40 levels starting at level 10.
    ''' </summary>
    Public Function BuildUpgradeList() As ArrayList
        '出ているスロットを列挙する
        Dim result As New ArrayList

        Dim table As Collection = Screens.ShipItems.GetUpgradeTable()
        Dim levelCap As GridPosition = Screens.ShipItems.GetGridPosition(3)
        Dim kind As GameState.UpgradeKind

        For index As Integer = 0 To 6

            ' Assigns the loop index to the enum, so index 0 to 6 becomes Fleet through Training.
            kind = index

            ' A kind already at or above the cap's Y value adds no row; below it, the first table
            ' entry for the next level is used.
            If Me.upgradeLevels(kind).GetValue < levelCap.Y Then
                For Each entry As Coordinates In table
                    With entry
                        If .X = kind AndAlso .Y = Me.upgradeLevels(kind).GetValue + 1 Then
                            Dim row As New CaptainRecord(6)
                            row.SetItem(0, Me.GetUpgradeName(kind, CInt(Me.upgradeLevels(kind).GetValue + 1)))
                            row.SetItem(1, CStr(.Z))
                            row.SetItem(2, "<<")
                            row.SetItem(3, ">>")
                            row.SetItem(4, CStr(0))
                            row.SetItem(5, CStr(CInt(kind)))
                            row.SetItem(6, CStr(Me.upgradeLevels(kind).GetValue))
                            result.Add(row)
                            Exit For
                        End If
                    End With
                Next
            End If
        Next

        ' Request (slot 7) is handled apart from kinds 0 to 6 because its ceiling is the constant
        ' 12 rather than the grid cap.
        If Me.upgradeLevels(7).GetValue < 12 Then

            kind = GameState.UpgradeKind.Request
            For Each entry As Coordinates In table
                With entry
                    If .X = 7 AndAlso .Y = Me.upgradeLevels(7).GetValue + 1 Then
                        Dim row As New CaptainRecord(6)
                        row.SetItem(0, Me.GetUpgradeName(kind, CInt(Me.upgradeLevels(7).GetValue + 1)))
                        row.SetItem(1, CStr(.Z))
                        row.SetItem(2, "<<")
                        row.SetItem(3, ">>")
                        row.SetItem(4, CStr(0))
                        row.SetItem(5, CStr(CInt(kind)))
                        row.SetItem(6, CStr(Me.upgradeLevels(7).GetValue))
                        result.Add(row)
                        Exit For
                    End If
                End With
            Next
        End If


        ' Every X = 8 entry whose (Y - 1) * 20 is at most the player level is listed, with no
        ' early exit. At level 45, for example, Y = 1, 2 and 3 appear (thresholds 0, 20, 40).
        kind = GameState.UpgradeKind.SkillMastery
        For Each entry As Coordinates In table
            With entry
                If .X = 8 AndAlso (.Y - 1) * 20 <= Me.levelCell.GetValue Then
                    Dim row As New CaptainRecord(6)
                    row.SetItem(0, Me.GetUpgradeName(kind, .Y))
                    row.SetItem(1, CStr(.Z))
                    row.SetItem(2, "")
                    row.SetItem(3, "")
                    row.SetItem(4, CStr(0))
                    row.SetItem(5, CStr(CInt(kind)))
                    row.SetItem(6, CStr(.Y))
                    result.Add(row)
                End If
            End With
        Next


        ' kind = 9 + manualIndex walks the six manuals, CommandManual through NegotiationManual.
        For manualIndex As Integer = 0 To 5

            kind = 9 + manualIndex

            For rank As Integer = 1 To 5

                ' Rank thresholds are 10, 50, 90, 130 and 170. At level 60, for example, ranks 1
                ' and 2 of every manual are offered, each priced from the shared X = 9 entry.
                If (rank - 1) * 40 + 10 <= Me.levelCell.GetValue Then

                    For Each entry As Coordinates In table
                        With entry

                            If .X = 9 AndAlso .Y = rank Then
                                Dim row As New CaptainRecord(6)
                                row.SetItem(0, Me.GetUpgradeName(kind, .Y))
                                row.SetItem(1, CStr(.Z))
                                row.SetItem(2, "<<")
                                row.SetItem(3, ">>")
                                row.SetItem(4, CStr(0))
                                row.SetItem(5, CStr(CInt(kind)))
                                row.SetItem(6, CStr(.Y))
                                result.Add(row)
                                Exit For
                            End If
                        End With
                    Next
                End If
            Next
        Next

        Return result

    End Function

    ''' <summary>
    ''' For kinds 0 to 2 the result is the stored capacity level times amount; for example, level 4
    ''' and amount 3 give 12. Battle (3) returns 0.
    ''' </summary>
    Public Function GetCapacity(ByVal amount As Integer, ByVal kind As GameState.CapacityKind) As Integer
        Dim result As Integer = 0
        Select Case kind
            Case Is = 0, 1, 2
                result = capacityLevels(kind).GetValue * amount
        End Select
        Return result
    End Function

    ''' <summary>
    ''' For kinds 0 and 1 the cost is 4 plus 4k for k = 0 to count - 1, which equals 4 + 2 * count *
    ''' (count - 1). For example, count 3 gives 4 + 0 + 4 + 8 = 16, and count 1 or less gives 4.
    ''' Kind 2 costs its capacity level times count, so 2 * 3 = 6 at the initial level. Kind 3
    ''' returns 0.
    ''' </summary>
    Public Function GetCapacityCost(ByVal count As Integer, ByVal kind As GameState.CapacityKind) As Integer
        Dim result As Integer = 0

        Select Case kind

            Case Is = 0, 1

                result = 4

                If count > 1 Then
                    For k As Integer = 0 To count - 1
                        result += 4 * k
                    Next
                End If

            Case Is = 2

                result = Me.GetCapacityLevel(kind) * count

        End Select

        Return result
    End Function

    ''' <summary>
    ''' Indexes capacityLevels directly, so kind must be 0 to 3.
    ''' </summary>
    Public Function GetCapacityLevel(ByVal kind As CapacityKind) As Integer
        Dim result As Integer
        result = capacityLevels(kind).GetValue
        Return result
    End Function

    ''' <summary>
    ''' Every exception is swallowed, so kinds 8 to 14, which have no slot in upgradeLevels, change
    ''' nothing.
    ''' </summary>
    Public Sub IncrementUpgrade(ByVal kind As GameState.UpgradeKind)
        Try
            upgradeLevels(kind).Increase(1)
        Catch ex As Exception

        End Try

    End Sub
    Public Function GetUpgradeLevel(ByVal kind As GameState.UpgradeKind) As Integer

        Dim result As Integer = 0

        Select Case kind

            ' Only values up to 7 have a stored level; skill and manual kinds return 0.
            Case Is <= upgradeLevels.Length - 1
                result = Me.upgradeLevels(kind).GetValue
        End Select


        Return result

    End Function


    ''' <summary>
    ''' Cost uses the natural log: level 1 gives 150 (log 1 = 0), level 2 gives 28 * 0.693 + 150,
    ''' which rounds to 169, and level 10 gives about 398.7, which rounds to 399. Level must be at
    ''' least 1 for the logarithm to be finite.
    ''' </summary>
    Public Function GetLevelCost(ByVal level As Integer) As Integer
        Dim result As Integer = CInt((10.0 * level + 8.0) * Math.Log(level) + 150)
        Return result
    End Function

    Public Function GetLevelUpMessage() As String
        Dim result As String = ""
        If Me.levelCell.MaxValue > Me.levelCell.GetValue Then
            ' The remaining fame is the cost of the current level minus the fame already held,
            ' because GainExperience keeps only the leftover fame after each level-up.
            result = "次のレベルには、" & Me.GetLevelCost(Me.levelCell.GetValue) - Me.fameCell.GetValue & "の名声が必要です"

        Else
            result = "これ以上あがりません"
        End If

        Return result

    End Function
    Public Function GetRankMessage() As String
        Return GetLevelUpMessage()
    End Function

    Public Function GetMaxActionPoints() As Integer
        ' Level plus 9, so level 1 gives 10, which matches the value StartNewGame sets.
        ' AddActionPoints enforces the same cap.
        Dim result As Integer = 10 + Me.levelCell.GetValue - 1

        Return result

    End Function


    Public ReadOnly Property Level() As Integer
        Get


            Return levelCell.GetValue
        End Get
    End Property
    ''' <summary>
    ''' Stage 0 gives 2, stage 1 gives 1.6, stage 2 gives 1.0 and stage 3 gives 0.8; any other
    ''' stage, including negative ones, gives 0.6.
    ''' </summary>
    Public Function GetSpeedFactor() As Double
        Dim bai As Double = 1.0
        Select Case stageCell.GetValue
            Case Is = 0
                bai = 2
            Case Is = 1
                bai = 1.6
            Case Is = 2
                bai = 1.0
            Case Is = 3
                bai = 0.8
            Case Else
                bai = 0.6
        End Select

        Return bai

    End Function

    ''' <summary>
    ''' Adds amount to the current fame and levels up while the pool covers the current level's
    ''' cost. Each level-up subtracts that cost and adds one action point, which is not capped here.
    ''' Returns True if at least one level was gained. At max level nothing changes and the amount
    ''' is dropped.
    ''' </summary>
    Public Function GainExperience(ByVal amount As Integer) As Boolean
        Dim result As Boolean = False

        If Me.levelCell.GetValue < levelCell.MaxValue Then

            '上限に達していない
            Dim ext As Integer = amount + Me.fameCell.GetValue

            ' Example: level 1, fame 100, amount 300 gives a pool of 400. Paying 150 reaches level
            ' 2 with 250 left. Paying 169 reaches level 3 with 81 left. The next cost is 192, so
            ' fame stays 81 and the loop ends.
            Do


                If Me.GetLevelCost(levelCell.GetValue) <= ext Then
                    'ちょうどランクアップの時成功
                    ext -= Me.GetLevelCost(Me.levelCell.GetValue)
                    Me.fameCell.SetValue(ext)
                    Me.levelCell.Increase(1)
                    Me.actionPointCell.Increase(1)
                    result = True
                Else
                    ' Setting ext to 0 is what ends the loop once the pool cannot pay for the next
                    ' level.
                    Me.fameCell.SetValue(ext)
                    ext = 0
                End If

            Loop While ext > 0 AndAlso levelCell.GetValue < levelCell.MaxValue
            '次のレベルにならない場合はループ終了

        End If

        Return result

    End Function
    Public Function AddFame(ByVal amount As Integer) As Boolean
        Return GainExperience(amount)
    End Function

    Public ReadOnly Property Fame() As Integer
        Get


            Return fameCell.GetValue
        End Get
    End Property
    Public Function GetLevelProgressPercent() As Integer
        Dim result As Integer
        If levelCell.GetValue = levelCell.MaxValue Then
            result = 100
        Else

            '最大になっていないときだけ実行
            result = Fix(CDbl(fameCell.GetValue / GetLevelCost(levelCell.GetValue)) * 100)
        End If


        Return result
    End Function

    Public Sub AddActionPoints(ByVal amount As Integer)
        Me.actionPointCell.Increase(amount)

        ' Caps action points at level + 9, the same limit as GetMaxActionPoints.
        If Me.actionPointCell.GetValue > Me.levelCell.GetValue + 10 - 1 Then
            Me.actionPointCell.SetValue(Me.levelCell.GetValue + 10 - 1)
        End If

    End Sub
    Public Sub RecoverActionPoints(ByVal amount As Integer)
        AddActionPoints(amount)
    End Sub

    '航海遅れによる行動力減少
    '50%までに制限
    Public Function ReduceActionPoints(ByVal delayPercent As Integer) As String
        Dim result As String = ""
        If delayPercent <= 0 Then
            Me.actionPointCell.SetValue(GetMaxActionPoints)
        Else
            If delayPercent > 50 Then
                delayPercent = 50
            End If

            Dim bai As Double = 1 - delayPercent / 100

            Me.actionPointCell.SetValue(Fix(Me.GetMaxActionPoints * bai))
            result = "航海が遅れたため、行動力が" & Me.GetMaxActionPoints - Me.actionPointCell.GetValue & "減りました"

        End If

        Return result

    End Function

    ''' <summary>
    ''' Unless addResources is False, the points spent are also added to the goods counter and the
    ''' materials counter, which BuildRewardTable compares for action-point events.
    ''' </summary>
    Public Sub ConsumeActionPoints(ByVal amount As Integer, Optional ByVal addResources As Boolean = True)

        actionPointCell.Decrease(amount)
        If addResources Then
            Me.goodsCell.Increase(amount)
            Me.materialsCell.Increase(amount)

        End If

    End Sub


    Public ReadOnly Property ActionPoints() As Integer
        Get


            Return actionPointCell.GetValue
        End Get
    End Property
    '乱数の種や行動力を残した航海のアルバイトで使う別名
    Public ReadOnly Property TradeCount() As Integer
        Get
            Return ActionPoints
        End Get
    End Property
    Public ReadOnly Property Turns() As Integer
        Get
            Return ActionPoints
        End Get
    End Property
    Public ReadOnly Property CrewCount() As Integer
        Get
            Return ActionPoints
        End Get
    End Property
    Public Sub AddVoyage()
        Me.voyageCountCell.Increase(1)
    End Sub


    Public ReadOnly Property VoyageCount() As Integer
        Get


            Return voyageCountCell.GetValue
        End Get
    End Property
    ''' <summary>
    ''' Both properties return the voyage count.
    ''' </summary>
    Public ReadOnly Property Days() As Integer
        Get
            Return VoyageCount
        End Get
    End Property
    Public ReadOnly Property LimitY() As Integer
        Get
            Return VoyageCount
        End Get
    End Property
    Public Sub AddGold(ByVal amount As Integer)
        Me.goldCell.Increase(amount)
    End Sub
    Public Sub SpendGold(ByVal amount As Integer)
        Me.goldCell.Decrease(amount)
    End Sub
    Public Sub PayGold(ByVal amount As Integer)
        SpendGold(amount)
    End Sub
    Public Sub PayMoney(ByVal amount As Integer)
        SpendGold(amount)
    End Sub
    '行動力を残して航海するときのアルバイト代
    Public Sub ChargeCost(ByVal amount As Integer)
        AddGold(amount)
    End Sub

    Public ReadOnly Property Gold() As Integer
        Get


            Return goldCell.GetValue
        End Get
    End Property
    ''' <summary>
    ''' Money returns the same value as Gold.
    ''' </summary>
    Public ReadOnly Property Money() As Integer
        Get
            Return Gold
        End Get
    End Property

    ''' <summary>
    ''' Offers five fixed amounts, each priced at five times the amount (for example, 1000 costs
    ''' 5000), with arrow labels and a starting count of 0.
    ''' </summary>
    Public Function BuildShopItems() As ArrayList

        Dim items As New ArrayList
        Dim amounts() As Integer = {1000, 5000, 10000, 50000, 100000}

        Dim row As CaptainRecord
        For index As Integer = 0 To amounts.Length - 1


            row = New CaptainRecord(4)
            With row
                .SetItem(0, CStr(amounts(index)))
                .SetItem(1, CStr(amounts(index) * 5))
                .SetItem(2, "<<")
                .SetItem(3, ">>")
                .SetItem(4, CStr(0))

            End With

            items.Add(row)
        Next

        Return items

    End Function

    ''' <summary>
    ''' After adding, the value is clamped to 1000 unless Screens.TradeGoods reports unlimited mode;
    ''' the Cell's own maximum is 9999999.
    ''' </summary>
    Public Sub AddSupplies(ByVal amount As Integer)
        Me.suppliesCell.Increase(amount)

        '上限チェックの追加
        If Me.suppliesCell.GetValue > 1000 AndAlso Not (Screens.TradeGoods.IsUnlimited()) Then
            Me.suppliesCell.SetValue(1000)
        End If

    End Sub
    Public Sub UseSupplies(ByVal amount As Integer)
        Me.suppliesCell.Decrease(amount)
    End Sub
    ''' <summary>
    ''' AddMaterials and UseMaterials change suppliesCell, while GetMaterials reads the separate
    ''' materialsCell.
    ''' </summary>
    Public Sub AddMaterials(ByVal amount As Integer)
        AddSupplies(amount)
    End Sub
    Public Sub UseMaterials(ByVal amount As Integer)
        UseSupplies(amount)
    End Sub

    Public ReadOnly Property Supplies() As Integer
        Get


            Return suppliesCell.GetValue
        End Get
    End Property
    ''' <summary>
    ''' Materials returns the supplies counter.
    ''' </summary>
    Public ReadOnly Property Materials() As Integer
        Get
            Return Supplies
        End Get
    End Property

    Public Sub AddRenown(ByVal amount As Integer)
        Me.renownCell.Increase(amount)
    End Sub
    Public Sub RemoveRenown(ByVal amount As Integer)
        Me.renownCell.Decrease(amount)
    End Sub

    Public ReadOnly Property Renown() As Integer
        Get


            Return renownCell.GetValue
        End Get
    End Property

    ''' <summary>
    ''' The stored event kind, as RecordKind.
    ''' </summary>
    Public ReadOnly Property CurrentKind() As GameState.RecordKind
        Get
            Return Me.kindCell.GetValue
        End Get

    End Property

    ''' <summary>
    ''' Stored as 1 or 0; any stored value other than 1 reads as False.
    ''' </summary>
    Public Property IsRolled() As Boolean
        Get
            Dim rolled As Boolean
            If rolledCell.GetValue = 1 Then
                rolled = True
            Else
                rolled = False
            End If

            Return rolled
        End Get
        Set(ByVal value As Boolean)

            If value Then
                rolledCell.SetValue(1)
            Else
                rolledCell.SetValue(0)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Both counters rise by the same amount. TotalDistance reads sailors, which
    ''' ClearResourceCounters leaves alone, while coins is the event counter that
    ''' ClearResourceCounters resets.
    ''' </summary>
    Public Sub AddSailorsAndCoins(ByVal amount As Integer)
        Me.sailorsCell.Increase(amount)
        Me.coinsCell.Increase(amount)
    End Sub
    '航行距離（総航行距離とイベントの距離ポイント）
    Public Sub AddDistance(ByVal amount As Integer)
        AddSailorsAndCoins(amount)
    End Sub
    Public ReadOnly Property TotalDistance() As Integer
        Get
            Return GetSailors()
        End Get
    End Property
    ''' <summary>
    ''' Adds the same amount to the goods and materials counters; ConsumeActionPoints also adds to
    ''' both when addResources is True.
    ''' </summary>
    Public Sub AddGoodsAndMaterials(ByVal amount As Integer)
        Me.goodsCell.Increase(amount)
        Me.materialsCell.Increase(amount)
    End Sub
    Public Sub AddSeaPoints(ByVal amount As Integer)
        Me.seaPointsCell.Increase(amount)
    End Sub
    Public Function GetSailors() As Integer
        Return Me.sailorsCell.GetValue
    End Function
    Public Function GetCoins() As Integer
        Return Me.coinsCell.GetValue
    End Function
    Public Function GetGoods() As Integer
        Return Me.goodsCell.GetValue
    End Function
    Public Function GetMaterials() As Integer
        Return Me.materialsCell.GetValue
    End Function
    Public Function GetSeaPoints() As Integer
        Return Me.seaPointsCell.GetValue
    End Function

    ''' <summary>
    ''' Resets the three counters that BuildRewardTable compares for the three event kinds; goods
    ''' and sailors are kept.
    ''' </summary>
    Public Sub ClearResourceCounters()

        Me.materialsCell.SetValue(0)
        Me.coinsCell.SetValue(0)
        Me.seaPointsCell.SetValue(0)


    End Sub

    ''' <summary>
    ''' The ship count feeds the RollEvent seed. Location, CurrentIsland, CurrentRegion and
    ''' BattleCount below all read this same cell.
    ''' </summary>
    Public Property ShipCount() As Integer
        Get


            Return shipCountCell.GetValue
        End Get
        Set(ByVal value As Integer)


            shipCountCell.SetValue(value)
        End Set
    End Property
    '今いる島（呼び出し側の別名）
    Public Property Location() As Integer
        Get
            Return ShipCount
        End Get
        Set(ByVal value As Integer)
            ShipCount = value
        End Set
    End Property
    Public ReadOnly Property CurrentIsland() As Integer
        Get
            Return ShipCount
        End Get
    End Property
    Public ReadOnly Property CurrentRegion() As Integer
        Get
            Return ShipCount
        End Get
    End Property
    Public ReadOnly Property BattleCount() As Integer
        Get
            Return ShipCount
        End Get
    End Property

    ''' <summary>
    ''' Resets progress counters for a new run; starting gold ends at 3000 (1000 plus the later
    ''' 2000). Upgrade levels go back to 1. Stage, ship count, player name and capacity levels are
    ''' not touched here.
    ''' </summary>
    Public Sub StartNewGame(ByVal day As Integer)
        '初期化
        Me.dayCell.SetValue(day)
        Me.levelCell.SetValue(1)
        Me.fameCell.SetValue(0)
        Me.actionPointCell.SetValue(10)

        Me.voyageCountCell.SetValue(1)

        Me.goldCell.SetValue(1000)
        Me.suppliesCell.SetValue(0)
        Me.renownCell.SetValue(0)
        Me.playTime.Reset()
        ' Starting the play-time clock here makes the first GetProfileData count only time since
        ' the new game began.
        Me.lastUpdateTime = DateAndTime.Now
        Me.eventSeenCell.SetValue(0)

        Me.AddGold(2000)
        For k As Integer = 0 To Me.upgradeLevels.Count - 1
            Me.upgradeLevels(k).SetValue(1)
        Next


        Me.goodsCell.SetValue(0)
        Me.sailorsCell.SetValue(0)

        Me.materialsCell.SetValue(0)
        Me.seaPointsCell.SetValue(0)
        Me.coinsCell.SetValue(0)
        Me.rolledCell.SetValue(0)
        Me.difficultyCell.SetValue(0)
        Me.kindCell.SetValue(0)

        Me.records.Clear()

    End Sub

    ''' <summary>
    ''' Creates every Cell under the given key and must run before any other member, since all the
    ''' Cell fields start as Nothing. Upgrade levels start at 1, and the max values limit level,
    ''' gold, supplies and renown.
    ''' </summary>
    Private Sub Initialize(ByRef key As String)

        levelCell = New Cell(key, 0, "")
        fameCell = New Cell(key, 0, "")

        actionPointCell = New Cell(key, 0, "")
        voyageCountCell = New Cell(key, 0, "")
        goldCell = New Cell(key, 0, "")
        suppliesCell = New Cell(key, 0, "")
        renownCell = New Cell(key, 0, "")
        shipCountCell = New Cell(key, 0, "")

        Me.stageCell = New Cell(key, 0, "")
        Me.dayCell = New Cell(key, 0, "")


        Me.eventSeenCell = New Cell(key, 0, "")
        Me.playTime = New PlayTimeCounter()

        For k As Integer = 0 To Me.upgradeLevels.Length - 1
            Me.upgradeLevels(k) = New Cell(key, 0, "")
            Me.upgradeLevels(k).SetValue(1)
        Next

        levelCell.MaxValue = 255
        goldCell.MaxValue = 9999999
        suppliesCell.MaxValue = 9999999
        renownCell.MaxValue = 999999

        ' Initial capacity levels in CapacityKind order: Expedition 4, Trade 4, Voyage 2, Battle
        ' 20.
        Dim initialCapacities() As Integer = {4, 4, 2, 20}


        For index As Integer = 0 To Me.capacityLevels.Length - 1
            Me.capacityLevels(index) = New Cell(key, 0, "")
            Me.capacityLevels(index).SetValue(initialCapacities(index))
        Next

        Me.sailorsCell = New Cell(key, 0, "")
        Me.coinsCell = New Cell(key, 0, "")

        Me.goodsCell = New Cell(key, 0, "")
        Me.materialsCell = New Cell(key, 0, "")
        Me.seaPointsCell = New Cell(key, 0, "")

        Me.rolledCell = New Cell(key, 0, "")
        Me.difficultyCell = New Cell(key, 0, "")
        Me.kindCell = New Cell(key, 0, "")
    End Sub

    Public Sub New(ByRef key As String)

        Initialize(key)
    End Sub


    ''' <summary>
    ''' The parameterless constructor uses the same fixed key string as the record stores.
    ''' </summary>
    Public Sub New()
        Initialize("王国見聞録2")
    End Sub


    ''' <summary>
    ''' Returns 11 fields joined with a backslash: name, stage, voyage count, level, ship-screen day
    ''' count, gold, supplies, region name, play time, current timestamp and version text. As a side
    ''' effect it adds the elapsed seconds to playTime and restarts the clock, so calling it twice
    ''' does not count the same interval twice.
    ''' </summary>
    Public Function GetProfileData() As String

        Dim astr() As String

        ReDim astr(10)

        astr(0) = Me.playerNameText
        astr(1) = Me.stageCell.GetValue
        astr(2) = Me.voyageCountCell.GetValue
        astr(3) = Me.levelCell.GetValue
        astr(4) = Screens.Ships.GetDayCount
        astr(5) = Me.goldCell.GetValue

        astr(6) = Me.suppliesCell.GetValue
        astr(7) = Screens.Calendar.GetRegionName(Screens.Calendar.GetCurrentRegionIndex)

        '経過時間を秒に
        astr(8) = Me.playTime.AddElapsedSeconds(DateDiff(DateInterval.Second, Me.lastUpdateTime, DateAndTime.Now))

        astr(9) = DateAndTime.Now.ToString("yyyy/MM/dd HH:mm:ss")

        astr(10) = SystemHelpers.GetVersionText(False, False)

        Dim joined As String = Join(astr, "\")

        Me.lastUpdateTime = DateAndTime.Now

        Return joined

    End Function

    ''' <summary>
    ''' Writes 35 fields joined with "/". Positions 0 to 10 hold the core counters, name, stage and
    ''' day. Positions 11 to 18 hold the upgrade levels, 19 to 23 stay empty, 24 is the event-seen
    ''' flag, 25 the play time, 26 to 33 the resource and event cells, and 34 the records.
    ''' LoadSaveData reads these same positions, so the two methods must change together.
    ''' </summary>
    Public Function GetSaveData() As String
        Dim astr() As String

        ReDim astr(34)

        astr(0) = CStr(Me.levelCell.GetValue)
        astr(1) = Me.fameCell.GetValue
        astr(2) = Me.actionPointCell.GetValue
        astr(3) = Me.voyageCountCell.GetValue
        astr(4) = Me.goldCell.GetValue
        astr(5) = Me.suppliesCell.GetValue
        astr(6) = Me.renownCell.GetValue
        astr(7) = Me.shipCountCell.GetValue
        ' The player name is stored unescaped, so it must not contain "/" or later fields would
        ' shift on load.
        astr(8) = Me.playerNameText
        astr(9) = Me.stageCell.GetValue
        astr(10) = Me.dayCell.GetValue

        For k As Integer = 0 To Me.upgradeLevels.Length - 1
            astr(11 + k) = Me.upgradeLevels(k).GetValue
        Next

        astr(24) = Me.eventSeenCell.GetValue
        astr(25) = Me.playTime.ToSaveString

        astr(26) = Me.sailorsCell.GetValue
        astr(27) = Me.coinsCell.GetValue
        astr(28) = Me.goodsCell.GetValue
        astr(29) = Me.materialsCell.GetValue
        astr(30) = Me.rolledCell.GetValue
        astr(31) = Me.kindCell.GetValue
        astr(32) = Me.difficultyCell.GetValue
        astr(33) = Me.seaPointsCell.GetValue

        '各フラグを反映

        If Me.records.Count > 0 Then

            For Each record As ThreeCounterStore In Me.records
                With record
                    ' Each record adds its serialized form and a trailing colon; TrimLastChar then
                    ' drops the final colon, so two records become "a:b".
                    astr(34) = astr(34) & .Serialize & ":"
                End With

            Next

            astr(34) = Helpers.TrimLastChar(astr(34))

        End If

        Dim joined As String = Join(astr, "/")

        Return joined

    End Function

    ''' <summary>
    ''' Splits on "/" and reads fixed positions 0 to 33. CInt throws on a missing or non-numeric
    ''' field, so the string must come from GetSaveData. Records are rebuilt only when field 34
    ''' exists and is not empty.
    ''' </summary>
    Public Sub LoadSaveData(ByVal data As String)
        Dim astr() As String = data.Split("/")

        levelCell.SetValue(CInt(astr(0)))
        fameCell.SetValue(CInt(astr(1)))
        actionPointCell.SetValue(CInt(astr(2)))
        voyageCountCell.SetValue(CInt(astr(3)))
        goldCell.SetValue(CInt(astr(4)))
        suppliesCell.SetValue(CInt(astr(5)))
        renownCell.SetValue(CInt(astr(6)))
        shipCountCell.SetValue(CInt(astr(7)))


        Me.playerNameText = astr(8)
        Me.stageCell.SetValue(CInt(astr(9)))
        Me.dayCell.SetValue(CInt(astr(10)))

        For k As Integer = 0 To Me.upgradeLevels.Length - 1
            Me.upgradeLevels(k).SetValue(CInt(astr(11 + k)))
        Next


        Me.eventSeenCell.SetValue(CInt(astr(24)))
        Me.playTime.LoadSaveString(astr(25))

        Me.sailorsCell.SetValue(CInt(astr(26)))
        Me.coinsCell.SetValue(CInt(astr(27)))
        Me.goodsCell.SetValue(CInt(astr(28)))
        Me.materialsCell.SetValue(CInt(astr(29)))


        Me.rolledCell.SetValue(CInt(astr(30)))
        Me.kindCell.SetValue(CInt(astr(31)))
        Me.difficultyCell.SetValue(CInt(astr(32)))
        Me.seaPointsCell.SetValue(CInt(astr(33)))


        ' Clearing first keeps records from an earlier load or game out of the loaded state.
        Me.records.Clear()

        If UBound(astr) >= 34 AndAlso astr(34) <> "" Then

            Dim joined As String = astr(34)

            Dim parts() As String = joined.Split(":")

            For k As Integer = 0 To parts.Length - 1

                Dim page As New ThreeCounterStore("王国見聞録2", parts(k))

                Me.records.Add(page)

            Next

        End If

        ' Restarts the play-time clock so time before the load is not added by the next
        ' GetProfileData.
        lastUpdateTime = Now

    End Sub

    Public Property IsEventSeen() As Boolean
        Get
            Dim seen As Boolean
            ' Any nonzero stored value reads as True.
            If Me.eventSeenCell.GetValue = 0 Then
                seen = False
            Else
                seen = True
            End If

            Return seen
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.eventSeenCell.SetValue(1)
            Else
                Me.eventSeenCell.SetValue(0)
            End If
        End Set
    End Property


    Public Property Stage() As Integer

        Get


            Return stageCell.GetValue
        End Get
        Set(ByVal value As Integer)


            stageCell.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Difficulty returns the stage cell, not the event difficulty stored by RollEvent.
    ''' </summary>
    Public ReadOnly Property Difficulty() As Integer
        Get
            Return Stage
        End Get
    End Property


    Public Property PlayerName() As String

        Get


            Return Me.playerNameText
        End Get
        Set(ByVal value As String)


            Me.playerNameText = value
        End Set
    End Property


    ''' <summary>
    ''' Set only by StartNewGame and LoadSaveData.
    ''' </summary>
    Public ReadOnly Property Day() As Integer
        Get


            Return dayCell.GetValue
        End Get
    End Property


End Class
