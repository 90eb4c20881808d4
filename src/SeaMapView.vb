' Runs a fleet's voyage between two places as one blocking animation loop on a picture box laid
' over the owning form, drawing the sea, the ships, per-ship status boxes and a scrolling message
' log on each tick. RunVoyage reads the route waypoints and moves the lead ship one step per tick.
' It records the lead ship's past positions in a trail, and the following ships are drawn from
' that trail. On fixed tick intervals it applies food, repair, discontent, mutiny, random-event
' and crew-growth rules to every ship. Pirate fights are handed out through PirateEncounter, and
' the loop waits until SetBattleResult is called back. The voyage ends with SailingStopped and
' then VoyageEnded, carrying either arrival rewards or the washed-ashore result.
Imports CrewRole = Game.CrewManager.CrewRole
Partial Public Class SeaMapView
    '航海処理（コンストラクタ含む）
    Private picture As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' VoyageStarted fires before any setup and SailingStopped fires once the loop ends.
    ''' VoyageEnded fires last with the results. PirateEncounter is raised from inside the loop
    ''' while it waits for the fight to finish.
    ''' </summary>
    Public Event VoyageEnded As VoyageEndedHandler
    Public Event VoyageStarted As VoyageStartedHandler
    Public Event SailingStopped As SailingStoppedHandler
    Public Event PirateEncounter As PirateEncounterHandler
    Private defaultFont As System.Drawing.Font = New System.Drawing.Font("MS UI Gotic", 14)
    ''' <summary>
    ''' Ten log lines, with index 0 the oldest and index 9 the newest. RunVoyage blanks them at the
    ''' start of each voyage, and DrawMessages skips blank entries.
    ''' </summary>
    Private messages(9) As String
    Private unusedValue As Integer
    ''' <summary>
    ''' Materials gathered by the Supplies event during the current voyage. It is reset to zero at
    ''' the start and reported through VoyageEnded; this class never adds it to the game's stock.
    ''' </summary>
    Private materials As Cell
    ''' <summary>
    ''' inBattle and battleWon form the handshake with the PirateEncounter handler. RunVoyage sets
    ''' inBattle and spins until SetBattleResult clears it, then reads battleWon.
    ''' </summary>
    Private inBattle As Boolean = False
    Private battleWon As Boolean = False
    ''' <summary>
    ''' One counter per EventKind, indexed by the enum value. The upper bound is the last member, so
    ''' there is exactly one cell per member. The counters cap how often each event can happen
    ''' within one voyage.
    ''' </summary>
    Private eventCounts(EventKind.Spoilage) As Cell

    ''' <summary>
    ''' Arguments in the order RunVoyage passes them: delay penalty, collection of picked-up items,
    ''' experience, materials gathered, 20 per surviving ship, and the closing log message.
    ''' </summary>
    Public Delegate Sub VoyageEndedHandler(Penalty As Integer, clDI As Collection, pExp As Integer, pMaterial As Integer, pAP As Integer, pMSG As String)
    Public Delegate Sub VoyageStartedHandler()
    Public Delegate Sub SailingStoppedHandler()
    ''' <summary>
    ''' clShip is the same fleet collection RunVoyage keeps using after the fight, so a handler can
    ''' change it in place.
    ''' </summary>
    Public Delegate Sub PirateEncounterHandler(ByRef clShip As Collection, cPirate As StatBlock, clPirate As Collection)

    ''' <summary>
    ''' The values double as indexes into eventCounts. RunVoyage tests them in its own order (Wind,
    ''' FoundItem, Rain, BigCatch, Supplies, Pirates, Storm, Spoilage, Reef, Rats), not in
    ''' declaration order.
    ''' </summary>
    Private Enum EventKind
        Wind
        FoundItem
        Rain
        BigCatch
        Supplies
        Storm
        Reef
        Rats
        Pirates
        Spoilage
    End Enum

    ''' <summary>
    ''' Copies a window the size of the picture box out of the sea image, centred on the given
    ''' position, so the map scrolls while the lead ship stays in the middle. For a 1000x600 box at
    ''' position (700,400), the source rectangle starts at (200,100).
    ''' </summary>
    Private Sub DrawSea(ByRef e As Graphics, position As Transaction)
        '背景描画
        e.DrawImage(Screens.Images.GetImage("海"), 0, 0, New Rectangle(position.Amount - picture.ClientSize.Width \ 2, position.Count - picture.ClientSize.Height \ 2, picture.ClientSize.Width, picture.ClientSize.Height), GraphicsUnit.Pixel)
        Return

    End Sub
    ''' <summary>
    ''' The log scrolls up: every entry moves one index down, the oldest (index 0) drops out and the
    ''' new message takes the last index, which DrawMessages shows as the newest.
    ''' </summary>
    Private Sub AddMessage(ByVal message As String)
        Dim i As Integer
        For i = 0 To messages.Length - 2
            messages(i) = messages(i + 1)
        Next
        messages(messages.Length - 1) = message
    End Sub
    ''' <summary>
    ''' Draws the log from the bottom up. Entry i sits (9 - i) rows of 20 pixels above y 430 and
    ''' loses 20 alpha per row. The newest line is therefore opaque at y 430, and the oldest is at
    ''' alpha 75 near y 250.
    ''' </summary>
    Private Sub DrawMessages(ByRef e As Graphics)
        'メッセージログ描画
        Dim fade As Integer = 20
        Dim format As System.Drawing.StringFormat = New System.Drawing.StringFormat
        format.Alignment = StringAlignment.Near
        format.LineAlignment = StringAlignment.Center
        format.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
        Dim i As Integer
        For i = 0 To messages.Length - 1
            If messages(i) <> "" Then
                Dim brush As SolidBrush = New System.Drawing.SolidBrush(Color.FromArgb(255 - ((messages.Length - 1 - i) * fade), Color.White))
                Dim messageFont As Font = New Font("MS UI Gothic", 16)
                e.DrawString(messages(i), messageFont, brush, New RectangleF(30, 430 - ((messages.Length - 1 - i) * 20), 1000, 20), format)
                brush.Dispose()
                messageFont.Dispose()
            End If
        Next
        format.Dispose()
        Return

    End Sub
    ''' <summary>
    ''' Draws ships by slot from 0 to 5. A ship in slot s takes its position and heading from
    ''' track(s * 8), which is where the lead ship was 8 ticks per slot earlier, so the fleet
    ''' follows in a line. Slot 0 is always drawn at the box centre; every other ship is offset by
    ''' its distance from track(0).
    ''' </summary>
    Private Sub DrawShips(ByRef e As Graphics, ByRef ships As Collection, ByRef track As Transaction())
        '船描画
        Dim spacing As Integer = 8
        Dim slot As Integer
        For slot = 0 To 5
            Dim ship As PlayerProfile
            For Each ship In ships
                With ship
                    If .Strength = slot Then
                        If track(slot * spacing).Amount > 0 Then
                            Dim direction As Integer = 0
                            ' Picks one of eight sprite directions from the heading in degrees,
                            ' using 45-degree sectors centred on multiples of 45. A heading of 0
                            ' (moving right) gives 2, +90 (moving down the screen, since Y grows
                            ' downward) gives 0, and -90 gives 4. Headings near ±180 fall through
                            ' to the Else branch and give 6. A heading exactly on a sector edge
                            ' takes the first branch that matches.
                            If track(slot * spacing).Rate * 180 / Math.PI >= -180 / 8 * 7 AndAlso track(slot * spacing).Rate * 180 / Math.PI <= -180 / 8 * 5 Then
                                direction = "5"
                            ElseIf track(slot * spacing).Rate * 180 / Math.PI >= -180 / 8 * 5 AndAlso track(slot * spacing).Rate * 180 / Math.PI <= -180 / 8 * 3 Then
                                direction = "4"
                            ElseIf track(slot * spacing).Rate * 180 / Math.PI >= -180 / 8 * 3 AndAlso track(slot * spacing).Rate * 180 / Math.PI <= -180 / 8 * 1 Then
                                direction = "3"
                            ElseIf track(slot * spacing).Rate * 180 / Math.PI >= -180 / 8 * 1 AndAlso track(slot * spacing).Rate * 180 / Math.PI <= 180 / 8 * 1 Then
                                direction = "2"
                            ElseIf track(slot * spacing).Rate * 180 / Math.PI >= 180 / 8 * 1 AndAlso track(slot * spacing).Rate * 180 / Math.PI <= 180 / 8 * 3 Then
                                direction = "1"
                            ElseIf track(slot * spacing).Rate * 180 / Math.PI >= 180 / 8 * 3 AndAlso track(slot * spacing).Rate * 180 / Math.PI <= 180 / 8 * 5 Then
                                direction = "0"
                            ElseIf track(slot * spacing).Rate * 180 / Math.PI >= 180 / 8 * 5 AndAlso track(slot * spacing).Rate * 180 / Math.PI <= 180 / 8 * 7 Then
                                direction = "7"
                            Else
                                direction = "6"
                            End If
                            ' The sprite is a square with side .Agility, so subtracting that side
                            ' and halving the result centres the sprite in the box.
                            If slot = 0 Then
                                e.DrawImage(Screens.Images.GetImage(.Name & "_" & direction), (picture.Width - .Agility) \ 2, (picture.Height - .Agility) \ 2, New Rectangle(0, 0, .Agility, .Agility), GraphicsUnit.Pixel)

                            Else
                                ' Example: with the lead ship at (500,300) and this ship's trail
                                ' entry at (480,290), the ship is drawn 20 pixels left of and 10
                                ' pixels above the centred position.
                                e.DrawImage(Screens.Images.GetImage(.Name & "_" & direction), (picture.Width - .Agility) \ 2 - (track(0).Amount - track(slot * spacing).Amount), (picture.Height - .Agility) \ 2 - (track(0).Count - track(slot * spacing).Count), New Rectangle(0, 0, .Agility, .Agility), GraphicsUnit.Pixel)
                            End If
                        End If
                    End If
                End With
            Next
        Next
        Return
    End Sub
    ''' <summary>
    ''' Draws one 120x160 status box per ship along y 460, placed by slot at x = 125 + slot * 150
    ''' (slot 0 at 125, slot 5 at 875). Each box shows the ship's .Notes text, three numbers with
    ''' bars, and a cargo icon with its count when .Title is set.
    ''' </summary>
    Private Sub DrawShipInfo(ByRef e As Graphics, ByRef ships As Collection)
        '船情報描画
        Dim infoFont As Font = New Font("MS UI Gothic", 12)
        Dim baseLeft As Integer = 120 + 5
        Dim top As Integer = 460
        Dim value As Integer = 0
        Dim boxLeft As Integer
        For Each ship As PlayerProfile In ships
            With ship
                boxLeft = baseLeft + .Strength * (120 + 30)
                e.DrawImage(Screens.Images.GetImage("船情報3"), boxLeft, top, New Rectangle(0, 0, 120, 160), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(e, .Notes, infoFont, New RectangleF(boxLeft + 2, top + 3, 120 - 4, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                ' The .Gold value is printed and also used directly as the bar width in pixels, so
                ' a value of 40 draws a 40-pixel bar.
                value = .Gold
                Helpers.DrawAlignedText(e, value.ToString(), infoFont, New RectangleF(boxLeft + 15 * 4, top + 24, 15 * 3, 20), Color.White, StringAlignment.Far, StringAlignment.Far, False)
                e.DrawImage(Screens.Images.GetImage("耐久バー"), boxLeft + 10, top + 24 + 15, New Rectangle(0, 0, value, 9), GraphicsUnit.Pixel)
                ' .Armor over .Wisdom as a whole percentage, which is the same ratio the food step
                ' in RunVoyage checks. For example, 35 of 50 shows 70 with a 70-pixel bar.
                value = Fix(.Armor / .Wisdom * 100)
                Helpers.DrawAlignedText(e, value.ToString(), infoFont, New RectangleF(boxLeft + 15 * 4, top + 48, 15 * 3, 20), Color.White, StringAlignment.Far, StringAlignment.Far, False)
                e.DrawImage(Screens.Images.GetImage("耐久バー"), boxLeft + 10, top + 62, New Rectangle(0, 0, value, 9), GraphicsUnit.Pixel)
                ' .Mana over .Health as a whole percentage, the pair that repair, storms and reefs
                ' change in RunVoyage. For example, 45 of 60 shows 75.
                value = Fix(.Mana / .Health * 100)
                Helpers.DrawAlignedText(e, value.ToString(), infoFont, New RectangleF(boxLeft + 15 * 4, top + 71, 15 * 3, 20), Color.White, StringAlignment.Far, StringAlignment.Far, False)
                e.DrawImage(Screens.Images.GetImage("耐久バー"), boxLeft + 10, top + 85, New Rectangle(0, 0, value, 9), GraphicsUnit.Pixel)
                ' A blank .Title means no cargo. The storm and spoilage events blank it when
                ' .Experience, drawn here as the count, reaches zero.
                If .Title <> "" Then
                    e.DrawImage(Screens.Images.GetImage("枠特産品"), boxLeft + 4, top + 100, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    e.DrawImage(Screens.Images.GetImage(.Title), boxLeft + 4 + 4, top + 100 + 4, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                    Helpers.DrawAlignedText(e, .Experience, infoFont, New RectangleF(boxLeft + 75, top + 102, 40, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                End If
            End With
        Next
        infoFont.Dispose()
        Return
    End Sub
    ''' <summary>
    ''' Paints one full frame in fixed layers: sea first so everything else draws over it, and
    ''' messages last so they sit on top. It then refreshes the box and pumps pending window
    ''' messages so the form stays responsive while RunVoyage blocks. The delay sets the pause: the
    ''' default 10 ms paces normal ticks, 500 or 1000 holds an event message on screen, and 0 skips
    ''' sleeping.
    ''' </summary>
    Private Sub Redraw(ByRef e As Graphics, ByRef ships As Collection, ByRef track As Transaction(), Optional delay As Integer = 10)
        '航海描画
        DrawSea(e, track(0))
        DrawShips(e, ships, track)
        DrawShipInfo(e, ships)
        DrawMessages(e)
        picture.Refresh()
        Application.DoEvents()
        If delay > 0 Then
            System.Threading.Thread.Sleep(delay)
        End If
        Return
    End Sub
    ''' <summary>
    ''' Builds a pirate stat block scaled to the stage of the given place (RunVoyage passes its
    ''' destination) and builds a pirate fleet from it. Both are handed to the PirateEncounter
    ''' handler along with the player's fleet. Nothing here resolves the fight; the outcome comes
    ''' back through SetBattleResult.
    ''' </summary>
    Private Sub EncounterPirates(place As Integer, ByRef ships As Collection)
        '海賊遭遇処理
        Dim seeds As Integer()
        Dim pirateFleet As Collection
        Dim pirate As StatBlock
        Dim stage As Integer = Screens.Islands.GetVillageStage(place)
        pirate = New StatBlock("王国見聞録2")
        seeds = Helpers.CreateRandomArray(10, 1, 1000000, Helpers.NextRandom(1, 10000))

        With pirate
            ' The pirate's level is rolled between stage - 3 and stage, then raised to at least 1.
            ' The attack range set below grows with that level: level 1 gives 15 to 25, and level
            ' 4 gives 45 to 115.
            .Stamina = Helpers.NextRandom(stage - 3, stage)
            If .Stamina < 1 Then .Stamina = 1
            .Gold = 2
            .Level = Screens.TradeGoods.RollLevel(.Stamina, 1000, seeds(0))
            .Experience = 1

            '相手の攻撃力
            .Mana = Helpers.NextRandom((.Stamina - 1) * 10 + 15, (.Stamina - 1) * 30 + 25)
        End With

        pirateFleet = Screens.TradeGoods.CreatePirateFleet(pirate)

        RaiseEvent PirateEncounter(ships, pirate, pirateFleet)
    End Sub
    ''' <summary>
    ''' Called by the battle side when a fight ends. It stores battleWon before clearing inBattle,
    ''' because clearing inBattle is what lets RunVoyage's wait loop exit and read battleWon. It
    ''' also restarts the sailing sound.
    ''' </summary>
    Public Sub SetBattleResult(won As Boolean)
        Screens.Sounds.Play("航海")
        battleWon = won
        inBattle = False
        Return
    End Sub

    ''' <summary>
    ''' Sails from the current location to destination in one blocking call, one tick per loop pass.
    ''' Each pass recomputes the heading to the current waypoint and applies that tick's timed
    ''' rules. Food runs every 5th tick, repair every 6th, discontent when tick Mod 3 is 1,
    ''' consumption every 3rd, mutiny every 15th, random events every 10th, and crew growth every
    ''' 16th while below 100. It then shifts the trail and moves the lead ship. The loop ends when
    ''' the last waypoint is passed or every ship is lost.
    ''' </summary>
    Public Sub RunVoyage(destination As Integer)
        '航海処理開始
        RaiseEvent VoyageStarted()
        Dim port As PairRecord = Screens.ShipItems.GetPort(Screens.Game.Location)
        Dim pointCount As Integer = 0
        Dim routePoints As Collection = Screens.ShipItems.GetRoutePoints()
        Dim reverse As Boolean = False 'true=逆走
        Dim stepDir As Integer = 1 '1=下降、-1=上昇 ウェイポイント
        Dim wrecked As Boolean = False
        ' The fleet list is built from the Admiral role value at index 6. The same index is later
        ' passed to ApplyRoleEffects for the fleet-wide level-up report.
        Dim fleet As Collection = Screens.TradeGoods.GetShipInfoList(Screens.Ships.GetRoleValue(6, CrewRole.Admiral, False))
        Dim ship As PlayerProfile
        Dim i As Integer
        Dim j As Integer

        'ウェイポイント読込
        Screens.Sounds.Play("航海")

        ' Route points are matched with the lower place id in .Power and the higher in .Speed. The
        ' pair is therefore ordered here, and reverse records that the matched points must be
        ' walked backwards.
        Dim fromId As Integer = Screens.Game.Location
        Dim toId As Integer = destination
        If fromId > toId Then
            reverse = True
            toId = Screens.Game.Location
            fromId = destination
        End If
        ' This first pass only counts the matching points so the waypoint array can be sized.
        For Each routePoint As Ratings In routePoints
            With routePoint
                If .Power = fromId AndAlso .Speed = toId Then
                    pointCount = pointCount + 1
                End If
            End With
        Next

        '船の方向を決める
        Dim waypoints(pointCount - 1) As Point
        ' When reversed, the second pass fills the array from the last index down, so waypoints
        ' always run from the current location towards destination. With 4 matching points, a
        ' reversed route writes indexes 3, 2, 1 and 0 in that order.
        If reverse = True Then
            pointCount = pointCount - 1
            stepDir = -1
        Else
            pointCount = 0
        End If
        For Each routePoint As Ratings In routePoints
            With routePoint
                If .Power = fromId AndAlso .Speed = toId Then
                    waypoints(pointCount).X = .Magic
                    waypoints(pointCount).Y = .Luck
                    pointCount = pointCount + stepDir
                End If
            End With
        Next
        '船の方向を決める end
        Dim delayPoints As Integer
        ' delayPoints collects extra time from events such as fishing, mutinies, storms, spoilage,
        ' reefs and rats, and feeds the arrival penalty. The Wind event resets it to zero.
        delayPoints = 0
        For i = 0 To messages.Length - 1
            messages(i) = ""
        Next
        ' The per-voyage event counters, the found-item list and the materials tally all start
        ' from zero, so limits such as once per voyage apply to this voyage only.
        For i = 0 To eventCounts.Count - 1
            eventCounts(i).SetValue(0)
        Next
        ' Trail of the lead ship's past positions, newest at index 0. Amount holds X, Count holds
        ' Y, and Rate holds the heading in radians. Slot 5 reads index 40, well inside the 101
        ' entries.
        Dim track(100) As Transaction
        For i = 0 To track.Count - 1
            track(i) = New Transaction
        Next
        Dim tick As Integer
        tick = 0
        Dim found As Collection = New Collection
        materials.SetValue(0)
        '航海画用グラフィックス生成
        Screens.Sounds.Play("航海")
        ' All per-tick drawing goes to a Graphics on the box's bitmap, which Using disposes when
        ' the loop ends.
        Using g As Graphics = System.Drawing.Graphics.FromImage(picture.Image)
            Dim arrived As Boolean = False
            ' target starts at 1 because the ship starts from the port's coordinates and heads
            ' straight for the second waypoint.
            Dim target As Integer = 1
            Dim speed As Integer = Screens.TradeGoods.GetSailSpeed()
            Dim remaining As Integer '航行距離
            Dim dx, dy As Integer 'X,Y
            ' The port record's Width and Height serve as the starting X and Y.
            track(0).Amount = port.Width
            track(0).Count = port.Height
            track(0).Rate = Math.Atan2(waypoints(target).Y - track(0).Count, waypoints(target).X - track(0).Amount)
            AddMessage(port.Title & "を出航しました")
            DrawSea(g, track(0))
            picture.Refresh()
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
            picture.BringToFront()
            picture.Enabled = True
            Do
                ' Distance and heading are measured before this tick's move. The move at the
                ' bottom of the loop compares remaining with speed to decide between stepping and
                ' snapping onto the waypoint.
                dx = Math.Abs(track(0).Amount - waypoints(target).X)
                dy = Math.Abs(track(0).Count - waypoints(target).Y)
                remaining = Math.Sqrt((dx ^ 2) + (dy ^ 2))
                track(0).Rate = Math.Atan2(waypoints(target).Y - track(0).Count, waypoints(target).X - track(0).Amount)
                tick = tick + 1

                '食料消費
                If tick Mod 5 = 0 Then
                    ' Each ship eats .Dexterity * 5. This is cut by .Dexterity \ 2 when the cook
                    ' value exceeds .Dexterity, and by the same amount again if .Stamina beats a 1
                    ' to 50 roll. Example: .Dexterity 10 with a strong cook eats 45 or 40 instead
                    ' of 50.
                    Dim fishing As Boolean = False
                    For Each ship In fleet
                        With ship
                            Dim need As Integer '必要量
                            Dim cookValue As Integer '消費基本量
                            need = .Dexterity * 5
                            cookValue = Screens.Ships.GetRoleValue(.Strength, CrewRole.Cook, True)
                            If cookValue > .Dexterity Then
                                need = need - .Dexterity \ 2
                                If .Stamina > Helpers.NextRandom(1, 50) Then need = need - .Dexterity \ 2
                            End If
                            .ReduceArmor(need)
                            Dim foodRate As Integer '食料残数
                            foodRate = Fix(.Armor / .Wisdom * 100)
                            ' Besides flagging the fleet for fishing, this raises the ship's .Gold
                            ' to twice its value plus 3 and a 2 to 6 roll, capped at 100. For
                            ' example, 20 becomes 45 to 49.
                            If foodRate <= 10 Then '食料残が10%の場合釣りをする
                                fishing = True
                                .Gold = .Gold + (.Gold + 3 + Helpers.NextRandom(2, 6))
                                If .Gold > 100 Then .Gold = 100
                            End If
                        End With
                    Next
                    ' Fishing is decided per ship but paid out to the whole fleet once. Every ship
                    ' gains .Dexterity * 12 plus a roll from .Dexterity to 3 * .Dexterity +
                    ' .Stamina, and the voyage takes 4 delay points.
                    If fishing = True Then
                        delayPoints = delayPoints + 4
                        AddMessage("食料が足りないので釣りをしました")
                        For Each ship In fleet
                            With ship
                                Dim catchAmount As Integer
                                catchAmount = .Dexterity * 12 + Helpers.NextRandom(.Dexterity, .Dexterity * 3 + .Stamina)
                                .AddArmor(catchAmount)
                            End With
                        Next
                        Redraw(g, fleet, track, 500)
                    End If
                End If

                '船体修理
                If (tick Mod 6 = 0) Then
                    ' Only ships whose .Mana is below .Health get repaired, and only when .Health
                    ' is within .Stamina plus a roll of 0.8 to 1.4 times the carpenter value, so
                    ' larger hulls need more skill. The amount is 1 + (.Stamina + carpenter) \ 25,
                    ' capped by the damage and by the game's materials, which it spends. For
                    ' example, .Stamina 10 and carpenter 40 repair 3.
                    Dim repaired As Boolean = False
                    For Each ship In fleet
                        With ship
                            Dim damage As Integer '必要修繕材料
                            If .Health > .Mana Then
                                damage = .Health - .Mana '必要量
                                Dim maxRepair As Integer '最大修繕量
                                Dim repairAmount As Integer
                                maxRepair = Screens.Ships.GetRoleValue(.Strength, CrewRole.Carpenter, True)
                                If .Health <= .Stamina + Helpers.NextRandom(maxRepair * 0.8, maxRepair * 1.4) Then
                                    repairAmount = 1 + (.Stamina + maxRepair) \ 25
                                    If damage < repairAmount Then repairAmount = damage
                                    If repairAmount > Screens.Game.Materials Then repairAmount = Screens.Game.Materials
                                    If repairAmount > 0 Then
                                        repaired = True
                                        .AddMana(repairAmount)
                                        Screens.Game.UseMaterials(repairAmount)
                                        AddMessage(.Notes & "の船体を修理しています")
                                        Redraw(g, fleet, track, 0)
                                    End If
                                End If
                            End If
                        End With
                    Next
                End If

                '乗員不満判定
                If (tick Mod 3 = 1) Then
                    ' Compares the purser value with a randomised crew capacity. A ratio of 2 or
                    ' more adds nothing, and a ratio from 1 to 2 can cancel the 0 to 4 base roll.
                    ' Lower ratios add growing rolls; at 0.5 the gain is the base plus 3 to 9. The
                    ' result, floored at 0, is added to .Gold, the value the mutiny check tests.
                    For Each ship In fleet
                        With ship

                            Dim satisfaction As Integer '満足度ベース
                            Dim penalty As Integer '不満率ペナルティ
                            Dim crewNeeded As Integer '必要人数

                            satisfaction = Screens.Ships.GetRoleValue(.Strength, CrewRole.Purser, True)
                            crewNeeded = GetCrewCapacity(.Spirit, True)
                            penalty = Helpers.NextRandom(0, 4)
                            Dim ratio As Double = satisfaction / crewNeeded
                            If ratio >= 2 Then
                                penalty = 0
                            ElseIf ratio >= 1 Then
                                penalty = penalty - Helpers.NextRandom(0, 4)
                            ElseIf ratio >= 0.8 Then
                                penalty = penalty + Helpers.NextRandom(0, 3)
                            ElseIf ratio >= 0.6 Then
                                penalty = penalty + Helpers.NextRandom(2, 6)
                            ElseIf ratio >= 0.4 Then
                                penalty = penalty + Helpers.NextRandom(3, 9)
                            Else
                                penalty = penalty + Helpers.NextRandom(4, 12)
                            End If
                            If penalty < 0 Then penalty = 0
                            '乗員の不満
                            .AddGold(penalty)

                        End With
                    Next
                End If

                ' Consumption lowers .Gold when the quartermaster value reaches .Luck and also
                ' beats a roll of 0.8 to 1.5 times .Luck. The drop is 1 + (quartermaster - .Luck +
                ' .Stamina) \ 5, at most 5, floored at 0. For example, quartermaster 30, .Luck 20
                ' and .Stamina 5 lower it by 4.
                If (tick Mod 3 = 0) Then

                    '消耗品判定
                    For Each ship In fleet
                        With ship

                            Dim consumed As Integer '消費量
                            Dim supplyValue As Integer '消費耐性
                            If .Gold > 0 Then
                                supplyValue = Screens.Ships.GetRoleValue(.Strength, CrewRole.Quartermaster, True)
                                If supplyValue >= .Luck Then '資材の量が必要量よりも多い
                                    If supplyValue >= Helpers.NextRandom(.Luck * 0.8, .Luck * 1.5) Then
                                        consumed = 1 + (supplyValue - .Luck + .Stamina) \ 5
                                        If consumed > 5 Then consumed = 5
                                        .Gold = .Gold - consumed
                                        If .Gold < 0 Then .Gold = 0
                                    End If

                                End If

                            End If

                        End With

                    Next

                    '反乱判定
                    If tick Mod 15 = 0 Then
                        ' Every 15th tick is also a multiple of 3, so this check always falls
                        ' inside the enclosing block. Slots are walked from 5 down to 0. When a
                        ' ship is removed, the ships above it shift down into slots already
                        ' checked, so no ship is checked twice or skipped.
                        Dim slot As Integer = 5
                        Do
                            Dim mutiny As Boolean = False
                            Dim lostId As Integer = 0
                            Dim bribe As Integer = 0
                            Dim pursers As Integer = 0
                            Dim mutinySupply As Integer = 0
                            Dim crew As Integer = 0
                            For Each ship In fleet
                                With ship
                                    If .Strength = slot Then
                                        ' A mutiny needs .Gold of at least 50 and at least 3 in
                                        ' .Luck. The quartermaster value must also be below .Luck
                                        ' and lose a roll of 0.8 to 1.5 times .Luck.
                                        If .Gold >= 50 AndAlso .Luck >= 3 Then
                                            mutinySupply = Screens.Ships.GetRoleValue(.Strength, CrewRole.Quartermaster, True)
                                            crew = .Luck

                                            If mutinySupply < .Luck AndAlso mutinySupply < Helpers.NextRandom(.Luck * 0.8, .Luck * 1.5) Then
                                                ' Example bribe: .Luck 10 and .Agility 48 give 10 *
                                                ' 1 * 100 = 1000.
                                                bribe = .Luck * (.Agility - 47) * 100
                                                pursers = Screens.Ships.FindRoleCrew(.Strength, CrewRole.Purser)
                                                AddMessage(.Notes & "で乗員の不満が高まっています")
                                                Redraw(g, fleet, track, 500)
                                                ' Outcomes are tried in order. First, pay the bribe
                                                ' if the money covers it, which halves .Gold.
                                                ' Otherwise, with a purser aboard, .Luck at least
                                                ' half of .Dexterity and another failed roll, a
                                                ' fight injures crew\6 to crew\3 plus 1 and halves
                                                ' .Gold. Otherwise, the ship is lost if a 1 to 110
                                                ' roll beats .Gold. If all three fail, nothing
                                                ' happens.
                                                If bribe <= Screens.Game.Money Then
                                                    AddMessage("金貨" & bribe & "枚で落ち着きました")
                                                    Redraw(g, fleet, track, 500)
                                                    Screens.Game.PayMoney(bribe)
                                                    .ReduceGold(.Gold \ 2)
                                                ElseIf pursers > 0 AndAlso .Luck / .Dexterity >= 0.5 AndAlso mutinySupply < Helpers.NextRandom(crew * 0.8, crew * 1.5) Then
                                                    Dim injured As Integer
                                                    injured = Helpers.NextRandom(crew \ 6, crew \ 3) + 1
                                                    If crew < injured Then injured = crew - 2
                                                    .ReduceGold(.Gold \ 2)
                                                    .ReduceLuck(injured)
                                                    AddMessage("反乱が起き、乗員" & injured & "人が怪我をしました")
                                                    delayPoints = delayPoints + 2
                                                    Redraw(g, fleet, track, 500)
                                                ElseIf Helpers.NextRandom(1, 110) > .Gold Then
                                                    '反乱
                                                    AddMessage("反乱が起き、船を奪われました")
                                                    Redraw(g, fleet, track, 1000)
                                                    mutiny = True
                                                    lostId = .Level
                                                End If
                                            End If
                                        End If
                                        ' The search stops at the first ship in this slot, whether
                                        ' or not it rolled a mutiny.
                                        Exit For
                                    End If

                                End With
                            Next

                            ' The lost ship is removed under the key "ID" & .Level. Role
                            ' assignments above its slot are shifted down one slot at a time while
                            ' the next slot exists. Every remaining ship above the slot has
                            ' .Strength and .Deaths lowered by one so the slots stay contiguous.
                            ' Slot 5 is the top slot, so nothing above it needs shifting.
                            If mutiny = True Then
                                fleet.Remove("ID" & lostId)
                                If slot <> 5 Then
                                    For j = slot To 4
                                        If Screens.TradeGoods.HasSlot(j + 1) = False Then Exit For
                                        Screens.Ships.ShiftRoles(j)
                                    Next
                                    For Each ship In fleet
                                        With ship
                                            If .Strength > slot Then
                                                .Strength = .Strength - 1
                                                .Deaths = .Deaths - 1
                                            End If
                                        End With
                                    Next
                                End If
                                ' The ship is also removed from the game's own records, and the
                                ' voyage takes 10 delay points.
                                Screens.TradeGoods.RemoveShip(lostId, True)
                                delayPoints = delayPoints + 10
                            End If

                            slot = slot - 1
                        Loop Until slot < 0
                        ' With no ships left, the loop ends after this tick's move, and wrecked
                        ' selects the washed-ashore ending.
                        If fleet.Count = 0 Then

                            '全滅
                            AddMessage("全ての船を失いました")
                            arrived = True
                            wrecked = True

                        End If
                    End If

                End If


                'ランダムイベントチェック
                If (tick Mod 10 = 0) AndAlso wrecked = False Then

                    ' At most one event happens per check, because each branch requires occurred
                    ' to be False and sets it when it takes effect; earlier branches therefore
                    ' take priority. Most branches also stop once their eventCounts counter
                    ' reaches a per-voyage limit.
                    Dim luckTotal As Integer = 0
                    Dim kind As EventKind
                    Dim occurred As Boolean = False

                    ' luckTotal is the fleet's summed .Stamina + 1, less n * n - n for n ships,
                    ' but never below 2. For example, three ships with .Stamina 4, 5 and 6 give 18
                    ' - 6 = 12. Several events fire only when a roll falls below this value.
                    For Each ship In fleet
                        With ship
                            luckTotal = luckTotal + (.Stamina + 1)
                        End With
                    Next

                    '隻数分引く
                    If fleet.Count > 1 Then
                        luckTotal = luckTotal - ((fleet.Count ^ 2) - fleet.Count)
                        If luckTotal < 2 Then luckTotal = 2
                    End If

                    '不思議な風
                    kind = EventKind.Wind
                    ' Happens once per voyage, after tick 90, and only while there are delay
                    ' points to erase; it sets delayPoints back to 0.
                    If occurred = False AndAlso eventCounts(kind).GetValue() < 1 AndAlso delayPoints > 0 AndAlso tick > 90 AndAlso Helpers.NextRandom(1, 255) < luckTotal AndAlso Helpers.NextRandom(1, 100) Mod 5 = 0 Then
                        AddMessage("不思議な風が吹いています")
                        delayPoints = 0
                        occurred = True
                        eventCounts(kind).AddValue(1)
                    End If

                    '積荷発見
                    kind = EventKind.FoundItem
                    ' Limited to four items per voyage by the size of found. The fleet's summed
                    ' .Stamina and navigator values pick a tier from 1 to 10; for example, a total
                    ' of 60 gives tier 3. The item is kept only if the picked id is above zero.
                    If occurred = False AndAlso found.Count < 4 AndAlso Helpers.NextRandom(1, 255) < luckTotal Then
                        Dim score As Integer = 0
                        For Each ship In fleet
                            With ship
                                score = score + .Stamina
                                score = score + Screens.Ships.GetRoleValue(.Strength, CrewRole.Navigator, True)
                            End With
                        Next
                        Dim tier As Integer
                        tier = 0
                        Select Case score
                            Case Is <= 25
                                tier = 1
                            Case Is <= 50
                                tier = 2
                            Case Is <= 100
                                tier = 3
                            Case Is <= 250
                                tier = 4
                            Case Is <= 500
                                tier = 5
                            Case Is <= 1000
                                tier = 6
                            Case Is <= 1500
                                tier = 7
                            Case Is <= 2000
                                tier = 8
                            Case Is <= 2500
                                tier = 9
                            Case Is > 2500
                                tier = 10
                        End Select
                        Dim item As TripleSettings
                        item = New TripleSettings("王国見聞録2")
                        With item
                            .Counter1 = Screens.Islands.PickRecruitCandidate(tier, 1000, Helpers.NextRandom(1, 1000000), WorldManager.CandidateGroup.Item, DeviceRegisters.RegisterIndex.None)
                            .Counter0 = 1
                            .Counter2 = 1
                        End With

                        If item.Counter1 > 0 Then

                            found.Add(item)

                            AddMessage("アイテムを拾いました")

                            occurred = True

                            eventCounts(kind).AddValue(1)

                        End If

                    End If

                    '恵みの雨
                    kind = EventKind.Rain
                    ' Happens up to three times per voyage from tick 40 and lowers every ship's
                    ' .Gold by 35, floored at 0.
                    If occurred = False AndAlso eventCounts(kind).GetValue() < 3 AndAlso tick >= 40 AndAlso Helpers.NextRandom(1, 255) < luckTotal AndAlso Helpers.NextRandom(1, 100) Mod 4 = 0 Then
                        AddMessage("恵みの雨が降っています")
                        For Each ship In fleet
                            With ship
                                If .Gold > 0 Then
                                    .Gold = .Gold - 35
                                    If .Gold < 0 Then .Gold = 0
                                End If
                            End With
                        Next
                        occurred = True
                        eventCounts(kind).AddValue(1)
                    End If

                    '釣り豊漁
                    kind = EventKind.BigCatch
                    ' Happens up to twice per ship per voyage and adds .Dexterity times 8 to 20 to
                    ' .Armor, capped at .Wisdom.
                    If occurred = False AndAlso eventCounts(kind).GetValue() < fleet.Count * 2 AndAlso Helpers.NextRandom(1, 155) < luckTotal AndAlso Helpers.NextRandom(1, 100) Mod 4 = 0 Then
                        AddMessage("釣りをしたら大漁でした")
                        For Each ship In fleet
                            With ship
                                .AddArmor(.Dexterity * Helpers.NextRandom(8, 20))
                                If .Armor > .Wisdom Then .Armor = .Wisdom
                            End With
                        Next
                        occurred = True
                        eventCounts(kind).AddValue(1)
                    End If

                    '資材發見
                    kind = EventKind.Supplies
                    ' Happens up to once per ship per voyage. It gains 10, plus a roll from 5 to
                    ' the skill total when the summed .Stamina and navigator skill is above 10.
                    ' The gain goes to materials for VoyageEnded.
                    If occurred = False AndAlso eventCounts(kind).GetValue() < fleet.Count AndAlso Helpers.NextRandom(1, 100) < luckTotal AndAlso Helpers.NextRandom(1, 100) Mod 4 = 0 Then

                        Dim skill As Integer = 0

                        For Each ship In fleet
                            With ship
                                skill = skill + .Stamina
                                skill = skill + Screens.Ships.GetRoleValue(.Strength, CrewRole.Navigator, True)
                            End With
                        Next

                        Dim gained As Integer
                        gained = 10
                        If skill > gained Then
                            gained = gained + Helpers.NextRandom(5, skill)
                        End If

                        occurred = True
                        eventCounts(kind).AddValue(1)
                        materials.AddValue(gained)
                        AddMessage("資材" & gained & "を入手しました")
                    End If


                    '海賊遭遇
                    kind = EventKind.Pirates
                    ' Needs more than 120 total distance, a tick above 120 minus 5 per ship, and
                    ' an event count below ships \ 3. A fleet of fewer than three ships therefore
                    ' never meets pirates, and three ships can meet them once after tick 105.
                    If occurred = False AndAlso Screens.Game.TotalDistance > 120 AndAlso tick > 120 - fleet.Count * 5 AndAlso eventCounts(kind).GetValue() < fleet.Count \ 3 AndAlso Helpers.NextRandom(1, 100) Mod 4 = 0 Then

                        AddMessage("海賊に遭遇しました")
                        Screens.Sounds.Play("警報")
                        Redraw(g, fleet, track, 500)
                        eventCounts(kind).AddValue(1)

                        occurred = True
                        inBattle = True
                        EncounterPirates(destination, fleet)

                        ' Blocks the voyage until SetBattleResult clears inBattle, pumping window
                        ' messages so the battle screen can run on the same thread.
                        Do
                            System.Threading.Thread.Sleep(10)
                            System.Windows.Forms.Application.DoEvents()
                        Loop Until inBattle = False

                        Redraw(g, fleet, track, 0)

                        ' A lost battle marks the voyage wrecked. This stops later event and
                        ' crew-growth checks and selects the washed-ashore ending.
                        If battleWon = False Then
                            AddMessage("全滅しました")
                            Redraw(g, fleet, track, 500)
                            wrecked = True
                        End If

                        Screens.Sounds.Play("航海")
                        picture.BringToFront()
                        delayPoints = delayPoints + 10
                    End If


                    '嵐
                    kind = EventKind.Storm
                    ' Happens once per voyage after tick 70 and more than 100 total distance. A 1
                    ' to 100 roll must also exceed luckTotal \ ships, so a luckier fleet sees
                    ' fewer storms.
                    If occurred = False AndAlso tick > 70 AndAlso Screens.Game.TotalDistance > 100 AndAlso eventCounts(kind).GetValue() < 1 AndAlso Helpers.NextRandom(1, 120) Mod 6 = 0 AndAlso Helpers.NextRandom(1, 100) > luckTotal \ fleet.Count Then
                        AddMessage("嵐に巻き込まれています")
                        Redraw(g, fleet, track, 500)
                        '損耗判定
                        Dim cargoLost As Boolean
                        cargoLost = False
                        Dim stormPower As Integer
                        ' Storm power is 5 plus a roll that grows with total distance; at a total
                        ' distance of 300 it is 15 to 55.
                        stormPower = 5
                        If Screens.Game.TotalDistance <= 200 Then
                            stormPower = stormPower + Helpers.NextRandom(5, 20)
                        ElseIf Screens.Game.TotalDistance <= 500 Then
                            stormPower = stormPower + Helpers.NextRandom(10, 50)
                        ElseIf Screens.Game.TotalDistance <= 1000 Then
                            stormPower = stormPower + Helpers.NextRandom(25, 100)
                        Else
                            stormPower = stormPower + Helpers.NextRandom(50, 250)
                        End If
                        For Each ship In fleet
                            With ship
                                Dim roleValue As Integer
                                roleValue = 0
                                '船の資材損耗
                                If .Title <> "" AndAlso .Experience > 0 Then
                                    roleValue = Screens.Ships.GetRoleValue(.Strength, CrewRole.Navigator, True)
                                    '基本値の0.5-2倍をチャレンジ
                                    If Helpers.NextRandom(roleValue \ 2, roleValue * 2) < stormPower Then
                                        ' Cargo is at risk when a roll of half to double the
                                        ' navigator value falls below storm power.
                                        cargoLost = True
                                        Dim lossRate As Integer '残数被害率
                                        lossRate = Helpers.NextRandom(10, 30)
                                        Dim capacity As Integer
                                        capacity = GetCrewCapacity(.Spirit, True)

                                        '人数と掛け合わせる
                                        Dim cargoRatio As Double
                                        ' The loss percent starts at 10 to 30 and moves with
                                        ' navigator value over randomised crew capacity, clamped
                                        ' to 0 to 100. The ship then loses 1 plus the truncated
                                        ' share of .Experience, capped at what it holds. For
                                        ' example, 20 items at 50 percent lose 11.
                                        cargoRatio = roleValue / capacity
                                        If cargoRatio >= 1 Then
                                            lossRate = lossRate - Helpers.NextRandom(10, 20)
                                        ElseIf cargoRatio >= 0.8 Then
                                            lossRate = lossRate + Helpers.NextRandom(10, 20)
                                        ElseIf cargoRatio >= 0.6 Then
                                            lossRate = lossRate + Helpers.NextRandom(20, 40)
                                        ElseIf cargoRatio >= 0.4 Then
                                            lossRate = lossRate + Helpers.NextRandom(30, 60)
                                        Else
                                            lossRate = lossRate + Helpers.NextRandom(40, 80)
                                        End If
                                        If lossRate > 100 Then
                                            lossRate = 100
                                        ElseIf lossRate < 0 Then
                                            lossRate = 0
                                        End If
                                        Dim lost As Integer '資材被害量
                                        lost = 1 + Fix(.Experience * (1 - (100 - lossRate) / 100))
                                        '最大被害量超過
                                        If lost > .Experience Then lost = .Experience

                                        .Experience = .Experience - lost
                                        AddMessage(.Title & "を" & lost & "個失いました")

                                        Redraw(g, fleet, track, 500)

                                        '0になった場合の処理
                                        If .Experience = 0 Then .Title = ""

                                    End If

                                End If

                                '船の船体損耗
                                roleValue = Screens.Ships.GetRoleValue(.Strength, CrewRole.Helmsman, True)

                                ' Every ship takes hull damage from a 30 to 60 percent rate
                                ' adjusted by helmsman value over crew capacity. The rate applies
                                ' to .Health rather than the current .Mana: .Health 80 at 50
                                ' percent removes 40, which can sink an already damaged ship.
                                Dim hullRate As Integer '船体被害率
                                hullRate = Helpers.NextRandom(30, 60)
                                Dim hullRatio As Double
                                hullRatio = roleValue / GetCrewCapacity(.Spirit, True)

                                Select Case hullRatio
                                    Case Is >= 1 '多い
                                        hullRate = hullRate - Helpers.NextRandom(10, 20)
                                    Case Is >= 0.8 '概ね適正
                                        hullRate = hullRate + Helpers.NextRandom(2, 5)
                                    Case Is >= 0.6 '少ない
                                        hullRate = hullRate + Helpers.NextRandom(5, 10)
                                    Case Is >= 0.4 '極めて少ない
                                        hullRate = hullRate + Helpers.NextRandom(8, 15)
                                    Case Else
                                        hullRate = hullRate + Helpers.NextRandom(12, 25)
                                End Select

                                Dim hullDamage As Integer '船体被害量
                                hullDamage = Fix(.Health * (hullRate / 100))
                                .ReduceMana(hullDamage)

                            End With
                        Next
                        '全滅判定
                        Dim sunkMessage As String
                        sunkMessage = ""
                        Dim k As Integer
                        ' Checks for sinking by slot from 5 down, as the mutiny removal does, so
                        ' shifting higher ships down never lands them on an unchecked slot. Only
                        ' the first ship found in each slot is examined. Messages are collected
                        ' first and shown afterwards with a one-second pause each.
                        For k = 5 To 0 Step -1
                            Dim sunk As Boolean = False
                            Dim sunkId As Integer = 0
                            For Each ship In fleet
                                With ship
                                    If .Strength = k Then
                                        If .Mana <= 0 Then
                                            sunkMessage = Helpers.AppendLine(sunkMessage, .Notes & "が沈没しました")
                                            sunkId = .Level
                                            sunk = True
                                            Exit For

                                        Else
                                            '生き残っていた場合飛ばす

                                            Exit For
                                        End If
                                    End If
                                End With
                            Next
                            If sunk = True Then
                                fleet.Remove("ID" & sunkId)
                                If k <> 5 Then
                                    For j = k To 4
                                        If Screens.TradeGoods.HasSlot(j + 1) = True Then
                                            Screens.Ships.ShiftRoles(j)

                                        End If
                                    Next

                                End If
                                For Each ship In fleet
                                    With ship
                                        If .Strength > k Then
                                            .Strength = .Strength - 1
                                            .Deaths = .Deaths - 1
                                        End If
                                    End With
                                Next
                                Screens.TradeGoods.RemoveShip(sunkId, True)

                            End If
                        Next
                        If sunkMessage <> "" Then
                            Dim lines() As String, n As Integer
                            ' The collected text is split by turning CRLF into CR and splitting on
                            ' CR, so each sinking gets its own log entry and pause.
                            lines = sunkMessage.Replace(vbCrLf, vbCr).Split(Chr(13))

                            For n = 0 To lines.Count - 1
                                AddMessage(lines(n))
                                Redraw(g, fleet, track, 1000)
                            Next
                            If fleet.Count = 0 Then

                                '全滅
                                AddMessage("全ての船を失いました")
                                Redraw(g, fleet, track, 1000)
                                arrived = True
                                wrecked = True

                            End If
                        End If

                        delayPoints = delayPoints + 10

                        occurred = True
                        eventCounts(kind).AddValue(1)
                    End If

                    '腐敗
                    kind = EventKind.Spoilage
                    ' Happens up to twice per voyage after tick 60, when a 1 to 150 roll is a
                    ' multiple of 10. Only goods whose record has .Depth 1 or 2 can spoil; any
                    ' other depth leaves spoil at 0.
                    If occurred = False AndAlso tick > 60 AndAlso eventCounts(kind).GetValue() < 2 AndAlso Helpers.NextRandom(1, 150) Mod 10 = 0 Then
                        Dim cookSkill As Integer
                        Dim goodId As Integer
                        Dim spoil As Integer
                        Dim lossCount As Integer
                        Dim spoilRate As Integer '腐敗被害割合

                        cookSkill = 0
                        goodId = 0
                        spoil = 0
                        lossCount = 0
                        spoilRate = 0
                        Dim spoiled As Boolean = False
                        For Each ship In fleet
                            With ship
                                cookSkill = Screens.Ships.GetRoleValue(.Strength, CrewRole.Cook, True)
                                If .Title <> "" AndAlso .Experience > 0 Then
                                    spoil = 0
                                    goodId = Screens.Islands.FindGoodIdByName(.Title)
                                    Dim good As SegmentRecord
                                    good = Screens.ShipItems.GetGood(goodId)
                                    ' The spoil score is 25 (or 33 for .Depth 2) minus the good's
                                    ' .Width, times the count, less a cook roll. For example,
                                    ' .Depth 1, .Width 20 and 10 items give 50 before the roll.
                                    If good.Depth = 1 Then
                                        spoil = (25 - good.Width) * .Experience
                                        spoil = spoil - Helpers.NextRandom(2, 2 + (cookSkill \ 2))

                                    ElseIf good.Depth = 2 Then
                                        spoil = (33 - good.Width) * .Experience
                                        spoil = spoil - Helpers.NextRandom(2, 2 + (cookSkill \ 2))

                                    End If
                                    If spoil > 0 Then

                                        ' The score picks the percent lost, and at least 1 item is
                                        ' always lost. For example, a score of 47 gives 20 to 30
                                        ' percent, and 25 percent of 10 items loses 2.
                                        Select Case spoil
                                            Case Is <= 10
                                                spoilRate = Helpers.NextRandom(10, 20)
                                            Case Is <= 25
                                                spoilRate = Helpers.NextRandom(15, 25)
                                            Case Is <= 50
                                                spoilRate = Helpers.NextRandom(20, 30)
                                            Case Is <= 100
                                                spoilRate = Helpers.NextRandom(25, 40)
                                            Case Else
                                                spoilRate = Helpers.NextRandom(30, 50)
                                        End Select

                                        '被害量
                                        lossCount = Fix(.Experience * (spoilRate / 100))
                                        If lossCount < 1 Then
                                            lossCount = 1
                                        End If
                                        .Experience = .Experience - lossCount
                                        AddMessage(.Notes & "の積荷が腐敗で" & .Title & "を" & lossCount & "個失いました")

                                        Redraw(g, fleet, track, 500)

                                        '0になった場合の処理
                                        If .Experience = 0 Then .Title = ""

                                        spoiled = True

                                    End If
                                End If
                            End With
                        Next
                        If spoiled = True Then

                            occurred = True
                            eventCounts(kind).AddValue(1)
                            delayPoints = delayPoints + 3
                        End If
                    End If



                    '岩礁
                    kind = EventKind.Reef
                    ' Can fire while its count is at most the ship count, so up to ships + 1 times
                    ' per voyage. Avoidance is navigator plus helmsman. Each size band has a base
                    ' damage of 2, 7 or 20. The base is raised when a roll of half to full
                    ' avoidance loses to a threshold roll, cleared when avoidance beats a second
                    ' roll, and otherwise kept.
                    If occurred = False AndAlso eventCounts(kind).GetValue() <= fleet.Count AndAlso Helpers.NextRandom(1, 200) Mod 8 = 0 Then
                        Dim avoid As Integer
                        Dim hit As Boolean
                        Dim reefDamage As Integer
                        avoid = 0
                        hit = False
                        reefDamage = 0 '被害量
                        For Each ship In fleet
                            With ship
                                avoid = Screens.Ships.GetRoleValue(.Strength, CrewRole.Navigator, True) + Screens.Ships.GetRoleValue(.Strength, CrewRole.Helmsman, True)
                                Dim shipSize As Integer
                                shipSize = .Spirit
                                Select Case shipSize
                                    Case Is <= 10
                                        reefDamage = 2
                                        If Helpers.NextRandom(avoid \ 2, avoid) < Helpers.NextRandom(4, 50) Then
                                            reefDamage = reefDamage + Helpers.NextRandom(1, 2)
                                        Else
                                            If avoid >= Helpers.NextRandom(8, 50) Then
                                                reefDamage = 0
                                            End If
                                        End If

                                    Case Is <= 20
                                        reefDamage = 7
                                        If Helpers.NextRandom(avoid \ 2, avoid) < Helpers.NextRandom(25, 100) Then
                                            reefDamage = reefDamage + Helpers.NextRandom(4, 15)
                                        Else
                                            If avoid >= Helpers.NextRandom(50, 150) Then
                                                reefDamage = 0
                                            End If
                                        End If

                                    Case Else
                                        reefDamage = 20
                                        If Helpers.NextRandom(avoid \ 2, avoid) < Helpers.NextRandom(80, 250) Then
                                            reefDamage = reefDamage + Helpers.NextRandom(20, 40)
                                        Else
                                            If avoid >= Helpers.NextRandom(160, 350) Then
                                                reefDamage = 0
                                            End If
                                        End If
                                End Select
                                If reefDamage > 0 Then
                                    .ReduceMana(reefDamage)
                                    AddMessage(.Notes & "が岩礁にぶつかってダメージを受けています")
                                    ' Reef damage leaves at least 1 hull, so a reef never sinks a
                                    ' ship.
                                    If .Mana < 1 Then .Mana = 1
                                    hit = True
                                End If
                            End With
                        Next
                        If hit = True Then
                            occurred = True
                            eventCounts(kind).AddValue(1)
                            delayPoints = delayPoints + 2
                        End If
                    End If

                    '鼠 vs 消費
                    kind = EventKind.Rats
                    ' Can fire while its count is at most three per ship. Each ship rolls between
                    ' .Agility \ 4 + .Spirit and .Agility + 3 * .Spirit. Where that roll exceeds
                    ' the quartermaster value, the ship loses the difference from .Armor, floored
                    ' at 0.
                    If occurred = False AndAlso eventCounts(kind).GetValue() <= fleet.Count * 3 AndAlso Helpers.NextRandom(1, 140) Mod 5 = 0 Then
                        Dim rats As Boolean
                        Dim guard As Integer '消費量
                        Dim eaten As Integer
                        rats = False
                        guard = 0
                        eaten = 0
                        For Each ship In fleet
                            With ship
                                guard = Screens.Ships.GetRoleValue(.Strength, CrewRole.Quartermaster, True)
                                eaten = Helpers.NextRandom(.Agility \ 4 + .Spirit, .Agility + (.Spirit * 3))
                                If eaten > guard Then
                                    rats = True
                                    .ReduceArmor(eaten - guard)
                                    If .Armor < 0 Then .Armor = 0
                                End If

                            End With
                        Next
                        If rats = True Then
                            occurred = True
                            AddMessage("鼠が発生しています")
                            eventCounts(kind).AddValue(1)
                            delayPoints = delayPoints + 1
                        End If
                    End If

                    If occurred = True Then
                        Redraw(g, fleet, track, 500)
                    End If
                End If

                'レベルアップチェック
                If tick Mod 16 = 0 AndAlso tick < 100 AndAlso wrecked = False Then
                    ' Runs at ticks 16, 32, 48, 64, 80 and 96 only, while not wrecked. Each ship's
                    ' slot and .Spirit go to ApplyRoleEffects, followed by index 6 for the
                    ' fleet-wide roles. Any returned text is logged line by line, and one sound
                    ' plays if anything was reported.
                    Dim report As String
                    Dim leveled As Boolean
                    report = ""
                    leveled = False

                    For Each ship In fleet
                        With ship
                            report = Screens.Ships.ApplyRoleEffects(.Strength, .Spirit)

                            If report <> "" Then
                                leveled = True
                                Dim reportLines() As String, m As Integer
                                reportLines = report.Replace(vbCrLf, vbCr).Split(Chr(13))
                                For m = 0 To reportLines.Count - 1
                                    AddMessage(reportLines(m))
                                Next
                                Redraw(g, fleet, track, 0)

                            End If
                        End With
                    Next
                    report = Screens.Ships.ApplyRoleEffects(6, 0)
                    If report <> "" Then

                        Dim fleetLines() As String, fm As Integer
                        fleetLines = report.Replace(vbCrLf, vbCr).Split(Chr(13))

                        For fm = 0 To fleetLines.Count - 1
                            AddMessage(fleetLines(fm))
                        Next

                        leveled = True
                        Redraw(g, fleet, track, 0)

                    End If

                    If leveled = True Then
                        Screens.Sounds.Play("レベルアップ")
                    End If
                End If

                Dim p As Integer
                ' Shifts the trail one step older, working from the end backwards so each entry is
                ' copied before it is overwritten. The oldest position drops off index 100, and
                ' the move below then updates index 0.
                For p = 99 To 0 Step -1
                    With track(p)
                        track(p + 1).Amount = .Amount
                        track(p + 1).Count = .Count
                        track(p + 1).Rate = .Rate
                    End With
                Next
                ' If the waypoint is closer than one step, the ship snaps onto it and aims at the
                ' next one; passing the last waypoint ends the voyage. Otherwise it moves speed
                ' units along the heading: speed 5 at a heading with cosine 0.8 and sine 0.6 moves
                ' 4 right and 3 down.
                If remaining < speed Then
                    With track(0)
                        .Amount = waypoints(target).X
                        .Count = waypoints(target).Y
                        target = target + 1
                        If waypoints.Length <= target Then arrived = True
                    End With
                Else
                    With track(0)
                        .Amount = .Amount + (speed * Math.Cos(.Rate))
                        .Count = .Count + (speed * Math.Sin(.Rate))
                    End With
                End If
                Redraw(g, fleet, track)
            Loop Until arrived = True
        End Using
        ' In both endings, the box is disabled and SailingStopped is raised before the results
        ' event.
        picture.Enabled = False
        RaiseEvent SailingStopped()
        If wrecked = False Then
            '到着処理
            Dim distance As Integer = Screens.Islands.CalcPlaceDistance(Screens.Game.Location, destination) '航海距離
            ' The distance above is taken from the old location, so it must be read before
            ' Location is changed here.
            Screens.Islands.MarkVillageRecruited(destination)
            Screens.Game.Location = destination
            Screens.Islands.IncrementVillageCounter(destination)
            ' The first 80 of ticks plus delay points are free. For example, 95 ticks and 14 delay
            ' points give a penalty of 29.
            Dim penaltyTotal As Integer = delayPoints + tick
            If penaltyTotal >= 80 Then
                penaltyTotal = penaltyTotal - 80
            Else
                penaltyTotal = 0
            End If

            ' Surviving ships' hull and cargo counts are written back by ship id; an empty cargo
            ' name saves a count of 0.
            For Each ship In fleet

                With ship
                    Screens.TradeGoods.SetHull(.Level, .Mana)
                    If .Title <> "" Then
                        Screens.TradeGoods.SetCargo(.Level, .Experience)
                    Else
                        Screens.TradeGoods.SetCargo(.Level, 0)
                    End If
                End With
            Next

            Dim exp As Integer
            ' Experience is 50 plus ((distance - 500) \ 15) raised to the power 1.2, scaled by 10
            ' percent per extra ship. For example, a distance of 800 with three ships gives 50 +
            ' Fix(20 ^ 1.2 * 1.2) = 50 + 43 = 93. Distances of 500 or less give 50.
            exp = 50 + Fix(((Math.Max(0, (distance - 500) \ 15)) ^ 1.2) * (1 + ((fleet.Count - 1) / 10)))
            If exp < 5 Then exp = 5
            ' Total distance grows by the route's waypoint length, not by the place distance used
            ' for experience.
            Screens.Game.AddDistance(CalcRouteDistance(fromId, toId))
            RaiseEvent VoyageEnded(penaltyTotal, found, exp, materials.GetValue(), 20 * fleet.Count, Screens.Islands.GetPlaceName(Screens.Game.Location) & "に到着しました")
        Else
            ' In the wrecked ending, the calendar is reset and the player is placed at the place
            ' nearest the lead ship's last position. Found items are dropped, and VoyageEnded
            ' carries a fixed -10 penalty with zero experience and materials.
            Screens.Calendar.Reset()
            Screens.Game.Location = Screens.Islands.FindNearestPlaceId(track(0).Amount, track(0).Count)
            found.Clear()
            RaiseEvent VoyageEnded(-10, found, 0, 0, 20, Screens.Islands.GetPlaceName(Screens.Game.Location) & "に流されました")

        End If

        Return
    End Sub
    ''' <summary>
    ''' Sums the straight-line lengths between consecutive route points of the place pair, taken in
    ''' stored order, so the direction of travel does not change the result. previous starts at (-1,
    ''' -1) to mark that no point has been seen yet. Each segment is converted to Integer as it is
    ''' added. For example, points (0,0), (3,4) and (6,8) give 10, while one point or none gives 0.
    ''' </summary>
    Private Function CalcRouteDistance(fromId As Integer, toId As Integer) As Integer
        '航海距離集計関数
        Dim total As Integer
        Dim lowId, highId As Integer
        Dim points As Collection
        lowId = fromId
        highId = toId
        If lowId > highId Then
            lowId = toId
            highId = fromId
        End If
        points = Screens.ShipItems.GetRoutePoints()
        total = 0
        Dim previous As Point
        previous = New Point(-1, -1)
        Dim routePoint As Ratings
        For Each routePoint In points
            With routePoint
                If .Power = lowId AndAlso .Speed = highId Then
                    If previous.X >= 0 Then
                        total = total + Math.Sqrt((Math.Abs(previous.X - .Magic) ^ 2) + (Math.Abs(previous.Y - .Luck) ^ 2))
                        previous.X = .Magic
                        previous.Y = .Luck
                    Else
                        previous.X = .Magic
                        previous.Y = .Luck
                    End If
                End If
            End With
        Next
        Return total
    End Function

    ''' <summary>
    ''' Capacity rises by 3 per level up to level 10, by 6 per level up to 20, and by 12 per level
    ''' beyond: level 10 gives 32, 15 gives 70, 20 gives 100 and 25 gives 170. With applyVariance, a
    ''' 1 to 25 percent roll is added or taken off according to an even/odd roll, so 70 at minus 10
    ''' percent becomes 63. Every call in RunVoyage passes True, so each use gets a fresh value.
    ''' </summary>
    Private Function GetCrewCapacity(level As Integer, Optional applyVariance As Boolean = True) As Integer
        '最大定員［積み込み％含む］
        Dim capacity As Integer = 0
        Dim percent As Integer
        Dim size As Integer
        size = level

        If size <= 10 Then
            capacity = 2 + (level * 3)
        ElseIf size <= 20 Then
            capacity = 40 + ((level - 10) * 6)
        Else
            capacity = 110 + ((level - 20) * 12)
        End If
        If applyVariance = True Then
            percent = Helpers.NextRandom(1, 25)
            '% 積み込み補正係数
            If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
                capacity = Fix(capacity * (1 - (percent / 100)))
            Else
                capacity = Fix(capacity * (1 + (percent / 100)))
            End If
        End If
        Return capacity
    End Function
    ''' <summary>
    ''' Places a disabled picture box the size of the owner at its top-left corner, backed by a
    ''' bitmap of the same size, and adds it to the owner's controls. The box stays disabled except
    ''' while RunVoyage is sailing. The constructor also creates the materials cell and one counter
    ''' cell per EventKind, which RunVoyage resets but never creates.
    ''' </summary>
    Public Sub New(ByRef owner As System.Windows.Forms.Form)
        '航海画面オブジェクトを配置する
        picture = New Windows.Forms.PictureBox
        Dim canvas As Bitmap
        canvas = New Bitmap(owner.Width, owner.Height)
        canvas.SetResolution(96.012, 96.012)
        Dim i As Integer
        With picture
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(picture)
        materials = New Cell("王国見聞録2", 0, "")
        For i = 0 To eventCounts.Count - 1
            eventCounts(i) = New Cell("王国見聞録2", 0, "")
        Next
    End Sub

End Class
