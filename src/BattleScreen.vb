''' <summary>
''' Runs a turn-based sea battle between the player's fleet and a pirate fleet, drawn onto a
''' PictureBox laid over the owner form. The constructor builds the canvas, four tactic buttons and
''' a confirm button. BeginBattle or BeginEncounter then loads the two fleets and calls
''' ShowTacticMenu, which also picks the pirate's tactic at random. A button click reaches
''' ExecuteTactic, which computes boarding and gunnery power for both sides, applies all damage to
''' the ship records, animates 150 frames, compacts both fleets and then either shows the menu again
''' or calls ShowResult. The fleet collections, shot and position lists, battle log and the two
''' counters are shared state that these methods reset and read in that order; player ships are
''' addressed by Strength slot 0–5 and pirate ships by Bonus slot 1–6.
''' </summary>
Public Class BattleScreen

  Private Enum Tactic
    Frontal = 1
    Flanking = 2
    Encircle = 3
  End Enum

  ''' <summary>
  ''' The single drawing surface: every method paints into Disp.Image, and Disp.Enabled is the gate
  ''' OnTacticSelected checks, so disabling it blocks tactic clicks.
  ''' </summary>
  Private WithEvents Disp As New PictureBox
  ''' <summary>
  ''' Created fresh by each ProposeTruce call and set to Nothing afterwards; its Closed event is
  ''' what ends the truce wait loop.
  ''' </summary>
  Private WithEvents cMSG As ControlCapture.DialogOverlay
  ''' <summary>
  ''' Raised by ShowResult only when showsResult is False, handing back both alive flags, the pirate
  ''' summary and both ship collections so the caller handles the outcome.
  ''' </summary>
  Public Event BattleEnded As BattleEndHandler
  ''' <summary>
  ''' Raised when the confirm button is clicked after the result panel, carrying the playerResult
  ''' saved by ShowResult.
  ''' </summary>
  Public Event PlayerRetreated As RetreatHandler
  Private WithEvents cOKButton As MenuButton
  ''' <summary>
  ''' Set True by ProposeTruce before the dialog appears; ProposeTruce polls it in a sleep/DoEvents
  ''' loop until OnDialogClosed clears it.
  ''' </summary>
  Private isWaiting As Boolean = False

  ''' <summary>
  ''' Upper bound 3 gives four buttons: indexes 0–2 are the tactics and index 3 is the truce button;
  ''' New places them in a cross around the canvas centre.
  ''' </summary>
  Dim tacticButtons(3) As MenuButton

  ''' <summary>
  ''' Pirate fleet summary: Stamina feeds fame and the truce price, Mana the prediction ratio,
  ''' Health and Score the intel reveal, and Gold/Level/Experience the reward entry in ShowResult.
  ''' </summary>
  Dim pirateInfo As StatBlock
  ''' <summary>
  ''' EquipmentState records; Bonus is the active slot 1–6, and UpdatePirateFleet moves a destroyed
  ''' ship to FleetSlot + 10 so every slot loop skips it.
  ''' </summary>
  Dim pirateShips As Microsoft.VisualBasic.Collection
  ''' <summary>
  ''' PlayerProfile records; Strength is the active slot 0–5, Deaths the slot that ShowResult
  ''' restores, and sunk ships sit at Deaths + 10. ShowResult removes entries by the key "ID" &amp;
  ''' Level, so the caller's collection has to be keyed that way.
  ''' </summary>
  Dim playerShips As Microsoft.VisualBasic.Collection
  ''' <summary>
  ''' Shots in flight as StatBlock2: Vitality/Luck is the start point, Charm/Fortune the target,
  ''' Agility the shooter id, Strength the shot id (also its collection key) and Intellect the frame
  ''' count.
  ''' </summary>
  Dim playerShots As New Microsoft.VisualBasic.Collection
  Dim pirateShots As New Microsoft.VisualBasic.Collection
  ''' <summary>
  ''' Latest on-screen position of each ship as ProgressState: OwnerId, x in PrimaryValue, vertical
  ''' centre in SecondaryValue, and IsEnabled True while still moving; the other side's shots aim at
  ''' these.
  ''' </summary>
  Dim playerPositions As New Microsoft.VisualBasic.Collection
  Dim piratePositions As New Microsoft.VisualBasic.Collection

  ''' <summary>
  ''' True when started by BeginEncounter, so ShowResult draws the result panel; False from
  ''' BeginBattle, so ShowResult only raises BattleEnded.
  ''' </summary>
  Dim showsResult As Boolean

  ''' <summary>
  ''' Pirate tactic 0–2, chosen in ShowTacticMenu before the player clicks and read by PredictTactic
  ''' and ExecuteTactic.
  ''' </summary>
  Dim pirateTactic As Counter
  ''' <summary>
  ''' Reset to 0 at battle start and incremented after each animated turn; the truce button appears
  ''' only when it exceeds 1, that is from the menu shown after the second completed turn.
  ''' </summary>
  Dim turnCounter As Counter

  ''' <summary>
  ''' Messages for the current turn only: cleared at battle start and at the top of ExecuteTactic,
  ''' filled by the damage methods, then shown by DrawBattleLog during the animation and by
  ''' DrawFleetInfo on the next menu.
  ''' </summary>
  Dim battleLog As New Microsoft.VisualBasic.Collection
  ''' <summary>
  ''' Player-alive flag from the last ShowResult, kept for the PlayerRetreated event.
  ''' </summary>
  Dim playerResult As Boolean

  Public Delegate Sub BattleEndHandler(ByVal retPlayer As Boolean, ByVal retPirate As Boolean, ByVal pPirate As StatBlock, ByVal pclShip As Microsoft.VisualBasic.Collection, ByVal pclPirate As Microsoft.VisualBasic.Collection)
  Public Delegate Sub RetreatHandler(ByVal retPlayer As Boolean)

  ''' <summary>
  ''' Empty messages are dropped so that the line count used for layout in DrawBattleLog and
  ''' DrawFleetInfo covers only visible lines.
  ''' </summary>
  Private Sub AddLog(ByVal message As String)
    If message = "" Then Exit Sub
    battleLog.Add(message)
  End Sub

  ''' <summary>
  ''' Piecewise linear target: 2 + 3 per level up to 10, 40 + 6 per level above 10 up to 20, and 110
  ''' + 12 per level above 20. Level 15 gives 40 + 5 × 6 = 70; with randomize, a variance from
  ''' NextRandom(1, 25) percent is applied down or up by the parity of a second draw, so a variance
  ''' of 10 going down gives Fix(70 × 0.9) = 63.
  ''' </summary>
  Private Function CalcRequiredSkill(ByVal level As Integer, Optional ByVal randomize As Boolean = True) As Integer
    Dim required As Integer = 0
    Dim variance As Integer
    Dim lv As Integer = level
    If lv <= 10 Then
      required = 2 + level * 3
    ElseIf lv <= 20 Then
      required = 40 + (level - 10) * 6
    Else
      required = 110 + (level - 20) * 12
    End If
    If randomize = True Then
      variance = Helpers.NextRandom(1, 25)
      If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
        required = Fix(required * (1.0# - variance / 100))
      Else
        required = Fix(required * (1.0# + variance / 100))
      End If
    End If
    CalcRequiredSkill = required
  End Function

  ''' <summary>
  ''' Sums one boarding contribution per occupied slot, each being Fix(power × powerRatio × luckRate
  ''' × specialBonus × positionRate × bonus × skillRatio), so truncation happens per ship before
  ''' summing. For example power 20, ratio 1.5, luckRate 1.3, positionRate 1.1, bonus 1.1 and
  ''' skillRatio 1 give 47.19, so 47 is added.
  ''' </summary>
  Private Function CalcPlayerBoarding() As Integer
    Dim total As Integer = 0
    Dim positionRates() As Double
    Dim position As Integer
    Dim skillRatio As Double, luckRate As Double, powerRatio As Double, bonus As Double, specialBonus As Double
    Dim power As Integer, skill As Integer
    Dim message As String

    ' The rate table depends only on how many slots are filled: the front slot gets the largest
    ' rate and the last filled slot always gets 0.8. Indexing by slot number stays in range
    ' because UpdatePlayerFleet keeps slots packed from 0.
    Dim shipCount As Integer = CountPlayerShips()
    ReDim positionRates(shipCount - 1)
    Select Case shipCount
      Case 1
        positionRates = New Double() {0.8}
      Case 2
        positionRates = New Double() {1, 0.8}
      Case 3
        positionRates = New Double() {1.1, 1, 0.8}
      Case 4
        positionRates = New Double() {1.2, 1.1, 1, 0.8}
      Case 5
        positionRates = New Double() {1.3, 1.2, 1.1, 1, 0.8}
      Case 6
        positionRates = New Double() {1.4, 1.3, 1.2, 1.1, 1, 0.8}
    End Select

    ' Slots are visited in order 0–5 and Exit For takes only the first ship found per slot, the
    ' same rule CountPlayerShips uses, so the count and the rates line up.
    For position = 0 To 5
      For Each ship As PlayerProfile In playerShips
        With ship
          If .Strength = position Then
            ' Speed is the base power and skill defaults to 1, so without a crew reference in Rank
            ' the skill never beats power and powerRatio stays 1.
            power = .Speed
            skill = 1
            specialBonus = 1
            ' A positive Rank is handed to Screens.Ships as the crew whose boarding ability and
            ' specialty apply.
            If .Rank > 0 Then
              skill = Screens.Ships.GetAbilityValue(.Rank, DeviceRegisters.RegisterIndex.Boarding, True, True)
              If Screens.Ships.GetSpecialty(.Rank) = CrewManager.Specialty.Boarding Then
                ' Trigger chance is a 1–100 roll against 10 + level × 4, so a level-5 specialist
                ' needs 30 or less.
                If Helpers.NextRandom(1, 100) <= 10 + Screens.Ships.GetLevel(.Rank, True, Helpers.NextRandom(1, 100)) * 4 Then
                  message = Screens.Ships.GetCrewName(.Rank) & "の" & Screens.Ships.GetSkillName(CrewManager.Specialty.Boarding) & "が発動"
                  ' The special bonus grows by level / 20, so level 5 raises it from 1 to 1.25.
                  specialBonus = specialBonus + (Screens.Ships.GetLevel(.Rank, False, 1) / 20.0#)
                  If Screens.Ships.TryRandomLevelUp(.Rank, Helpers.NextRandom(1, 100)) = True Then
                    message = message & " (Lv" & CStr(Screens.Ships.GetLevel(.Rank, False, 1)) & "になった)"
                  End If
                  AddLog(message)
                End If
              End If
            End If
            ' When skill exceeds power the ratio is skill / power, capped at 2: skill 30 over
            ' power 20 gives 1.5. The same ratio also picks the RandomBonus band.
            powerRatio = 1.0#
            If skill > power Then
              powerRatio = skill / power
              If powerRatio > 2.0# Then powerRatio = 2.0#
            End If
            ' Each Luck point adds 0.3 percent, so Luck 100 gives 1.3.
            luckRate = 1.0# + (.Luck * 3) / 1000.0#
            bonus = RandomBonus(powerRatio)
            skillRatio = 1
            ' With a crew reference in Wins, its command ability is divided by CalcRequiredSkill
            ' of the ship's Spirit level and clamped to 0.4–1.25; a ship without one is fixed at
            ' 0.25.
            If .Wins > 0 Then
              skillRatio = Screens.Ships.GetAbilityValue(.Wins, DeviceRegisters.RegisterIndex.Command, True, False) / CalcRequiredSkill(.Spirit, True)
              If skillRatio < 0.4 Then
                skillRatio = 0.4
              ElseIf skillRatio > 1.25 Then
                skillRatio = 1.25
              End If
            Else
              skillRatio = 0.25
            End If
            total = total + Fix(power * powerRatio * luckRate * specialBonus * positionRates(position) * bonus * skillRatio)
            Exit For
          End If
        End With
      Next
    Next position
    CalcPlayerBoarding = total
  End Function

  ''' <summary>
  ''' Mirrors CalcPlayerBoarding for the pirate slots 1–6, so the rate index is position − 1. Weight
  ''' is the base power and Power plays the skill; Durability replaces Luck, and a difficulty rate
  ''' replaces the crew ability and special bonus.
  ''' </summary>
  Private Function CalcPirateBoarding() As Integer
    Dim total As Integer = 0
    Dim positionRates() As Double, difficultyRate As Double, position As Integer
    Dim powerRatio As Double, durabilityRate As Double, bonus As Double
    Dim weight As Integer, power As Integer

    Dim shipCount As Integer = CountPirateShips()
    ReDim positionRates(shipCount - 1)
    Select Case shipCount
      Case 1
        positionRates = New Double() {0.8}
      Case 2
        positionRates = New Double() {1, 0.8}
      Case 3
        positionRates = New Double() {1.1, 1, 0.8}
      Case 4
        positionRates = New Double() {1.2, 1.1, 1, 0.8}
      Case 5
        positionRates = New Double() {1.3, 1.2, 1.1, 1, 0.8}
      Case 6
        positionRates = New Double() {1.4, 1.3, 1.2, 1.1, 1, 0.8}
    End Select
    ' Difficulty 0–4 maps to 0.7–1.5 in steps of 0.2; any other value leaves the rate at 0, which
    ' makes every pirate term 0.
    Select Case Screens.Game.Difficulty
      Case 0
        difficultyRate = 0.7
      Case 1
        difficultyRate = 0.9
      Case 2
        difficultyRate = 1.1
      Case 3
        difficultyRate = 1.3
      Case 4
        difficultyRate = 1.5
    End Select

    For position = 1 To 6
      For Each pirate As EquipmentState In pirateShips
        With pirate
          If .Bonus = position Then
            weight = .Weight
            power = .Power
            powerRatio = 1.0#
            If power > weight Then
              powerRatio = power / weight
              If powerRatio > 2.0# Then powerRatio = 2.0#
            End If
            durabilityRate = 1.0# + (.Durability * 3) / 1000.0#
            bonus = RandomBonus(powerRatio)
            ' Example: weight 30, ratio 1, durability 50 giving 1.15, difficulty 1.1, rate 1 and
            ' bonus 1.1 gives 41.7…, so 41 is added.
            total = total + Fix(weight * powerRatio * durabilityRate * difficultyRate * positionRates(position - 1) * bonus)
            Exit For
          End If
        End With
      Next
    Next position
    CalcPirateBoarding = total
  End Function

  ''' <summary>
  ''' Gunnery uses Focus plus a random extra as power and the crew in Kills for skill, with no
  ''' position rate or luck factor; the command-crew ratio from Wins is applied exactly as in
  ''' boarding.
  ''' </summary>
  Private Function CalcPlayerGunnery() As Integer
    Dim total As Integer = 0
    Dim shipCount As Integer = CountPlayerShips()
    Dim position As Integer = 0
    Dim skillRatio As Double, powerRatio As Double, bonus As Double, specialBonus As Double
    Dim power As Integer, skill As Integer
    Dim message As String

    For position = 0 To 5
      For Each ship As PlayerProfile In playerShips
        With ship
          If .Strength = position Then
            ' The random extra is at most half of Focus, so Focus 20 gives 20 plus NextRandom(0,
            ' 10).
            power = .Focus + Helpers.NextRandom(0, (.Focus \ 2))
            skill = 1
            specialBonus = 1.0#
            If .Kills > 0 Then
              skill = Screens.Ships.GetAbilityValue(.Kills, DeviceRegisters.RegisterIndex.Command, True, True)
              If Screens.Ships.GetSpecialty(.Kills) = CrewManager.Specialty.Gunnery Then
                If Helpers.NextRandom(1, 100) <= 10 + Screens.Ships.GetLevel(.Kills, True, Helpers.NextRandom(1, 100)) * 4 Then
                  message = Screens.Ships.GetCrewName(.Kills) & "の" & Screens.Ships.GetSkillName(CrewManager.Specialty.Gunnery) & "が発動"
                  specialBonus = specialBonus + (Screens.Ships.GetLevel(.Kills, False, 1) / 20.0#)
                  If Screens.Ships.TryRandomLevelUp(.Kills, Helpers.NextRandom(1, 100)) = True Then
                    message = message & " (Lv" & CStr(Screens.Ships.GetLevel(.Kills, False, 1)) & "になった)"
                  End If
                  AddLog(message)
                End If
              End If
            End If
            powerRatio = 1.0#
            If skill > power Then
              powerRatio = skill / power
              If powerRatio > 2.0# Then powerRatio = 2.0#
            End If
            bonus = RandomBonus(powerRatio)
            skillRatio = 1
            If .Wins > 0 Then
              skillRatio = Screens.Ships.GetAbilityValue(.Wins, DeviceRegisters.RegisterIndex.Command, True, False) / CalcRequiredSkill(.Spirit, True)
              If skillRatio < 0.4 Then
                skillRatio = 0.4
              ElseIf skillRatio > 1.25 Then
                skillRatio = 1.25
              End If
            Else
              skillRatio = 0.25
            End If
            ' Each ship is truncated before summing: power 25, ratio 1, special 1.25, bonus 1.1
            ' and skillRatio 1 give 34.375, so 34 is added.
            total = total + Fix(power * powerRatio * specialBonus * bonus * skillRatio)
            Exit For
          End If
        End With
      Next
    Next position
    CalcPlayerGunnery = total
  End Function

  ''' <summary>
  ''' Pirate gunnery: Value plus up to half again is the power, Socket is the skill, and the result
  ''' is scaled only by the difficulty rate and the random bonus.
  ''' </summary>
  Private Function CalcPirateGunnery() As Integer
    Dim total As Integer = 0
    Dim shipCount As Integer = CountPirateShips()
    Dim difficultyRate As Double
    Select Case Screens.Game.Difficulty
      Case 0
        difficultyRate = 0.7
      Case 1
        difficultyRate = 0.9
      Case 2
        difficultyRate = 1.1
      Case 3
        difficultyRate = 1.3
      Case 4
        difficultyRate = 1.5
    End Select

    For position As Integer = 1 To 6
      For Each pirate As EquipmentState In pirateShips
        With pirate
          If .Bonus = position Then
            Dim power As Integer
            Dim skill As Integer
            Dim powerRatio As Double
            ' Value 20 gives 20 plus NextRandom(0, 10), the same spread the player side uses with
            ' Focus.
            power = .Value + Helpers.NextRandom(0, (.Value \ 2))
            skill = .Socket
            powerRatio = 1.0#
            If skill > power Then
              powerRatio = skill / power
              If powerRatio > 2.0# Then powerRatio = 2.0#
            End If
            Dim bonus As Double
            bonus = RandomBonus(powerRatio)
            total = total + Fix(power * powerRatio * difficultyRate * bonus)
            Exit For
          End If
        End With
      Next
    Next
    CalcPirateGunnery = total
  End Function

  ''' <summary>
  ''' Returns 1 + percent / 100, where a higher ratio moves the percent range up: at 2 or more
  ''' percent comes from NextRandom(21, 50), while ratio 1.5 falls in the 1.4 band and uses
  ''' NextRandom(6, 30), so a draw of 6 gives 1.06.
  ''' </summary>
  Private Function RandomBonus(Optional ByVal ratio As Double = 1.0#) As Double
    Dim result As Double
    Dim percent As Integer = 0
    Dim value As Double = ratio
    If value >= 2.0# Then
      percent = Helpers.NextRandom(21, 50)
    ElseIf value >= 1.8 Then
      percent = Helpers.NextRandom(15, 40)
    ElseIf value >= 1.6 Then
      percent = Helpers.NextRandom(10, 35)
    ElseIf value >= 1.4 Then
      percent = Helpers.NextRandom(6, 30)
    ElseIf value >= 1.2 Then
      percent = Helpers.NextRandom(3, 25)
    Else
      percent = Helpers.NextRandom(1, 20)
    End If
    result = 1.0# + (percent / 100.0#)
    RandomBonus = result
  End Function

  ''' <summary>
  ''' Fires at most one shot per shooter at a time: it leaves if HasPlayerShot finds one still in
  ''' flight. Otherwise it lists every pirate position whose distance is over 60 and under 300
  ''' pixels and picks one at random; with no candidate nothing is fired and no sound plays.
  ''' </summary>
  Private Sub FirePlayerShot(ByVal shooterId As Integer, ByVal fromX As Integer, ByVal fromY As Integer)
    If HasPlayerShot(shooterId) = True Then Exit Sub
    Dim distance As Integer = 0
    Dim dx2 As Integer = 0
    Dim targetX As Integer = 0
    Dim dy2 As Integer = 0
    Dim candidates As New Microsoft.VisualBasic.Collection
    Dim index As Integer
    Dim pick As Integer
    Dim shot As StatBlock2
    For Each target As ProgressState In piratePositions
      With target
        ' A pirate still moving is aimed 32 pixels to its left, ahead of it, because pirate ships
        ' travel leftwards.
        If .IsEnabled = True Then
          dx2 = Math.Abs(.PrimaryValue - 32 - fromX) ^ 2
          targetX = .PrimaryValue - 32
        Else
          dx2 = Math.Abs(.PrimaryValue - fromX) ^ 2
          targetX = .PrimaryValue
        End If
        dy2 = Math.Abs(.SecondaryValue - fromY) ^ 2
        ' Example: dx 120 and dy 50 give √16900 = 130, inside the 60–300 band.
        distance = Fix(Math.Sqrt(dx2 + dy2))
        If distance > 60 AndAlso distance < 300 Then
          shot = New StatBlock2()
          shot.Intellect = 0
          shot.Vitality = fromX
          shot.Luck = fromY
          shot.Charm = targetX
          shot.Fortune = .SecondaryValue
          shot.Agility = shooterId
          candidates.Add(shot)
        End If
      End With
    Next target
    If candidates.Count > 0 Then
      index = 0
      ' The pick is an index from 0 to Count − 1, matched by walking the collection with a manual
      ' counter.
      pick = Helpers.NextRandom(0, (candidates.Count - 1))
      For Each shot In candidates
        If index = pick Then
          ' The new id is the lowest free one, and "ID" & id is also the key DrawShots removes it
          ' by.
          shot.Strength = NextPlayerShotId()
          playerShots.Add(shot, "ID" & CStr(shot.Strength))
          Screens.Sounds.Play("発射")
          Exit For
        End If
        index = index + 1
      Next
    End If
  End Sub

  ''' <summary>
  ''' Mirror of FirePlayerShot for pirate shooters, aiming at playerPositions and adding to
  ''' pirateShots.
  ''' </summary>
  Private Sub FirePirateShot(ByVal shooterId As Integer, ByVal fromX As Integer, ByVal fromY As Integer)
    If HasPirateShot(shooterId) = True Then Exit Sub
    Dim distance As Integer = 0
    Dim dx2 As Integer = 0
    Dim targetX As Integer = 0
    Dim dy2 As Integer = 0
    Dim candidates As New Microsoft.VisualBasic.Collection
    Dim index As Integer
    Dim pick As Integer
    Dim shot As StatBlock2
    For Each target As ProgressState In playerPositions
      With target
        ' A player ship still moving is aimed 32 pixels to its right, since player ships travel
        ' rightwards.
        If .IsEnabled = True Then
          dx2 = Math.Abs(.PrimaryValue + 32 - fromX) ^ 2
          targetX = .PrimaryValue + 32
        Else
          dx2 = Math.Abs(.PrimaryValue - fromX) ^ 2
          targetX = .PrimaryValue
        End If
        dy2 = Math.Abs(.SecondaryValue - fromY) ^ 2
        distance = Fix(Math.Sqrt(dx2 + dy2))
        If distance > 60 AndAlso distance < 300 Then
          shot = New StatBlock2()
          shot.Intellect = 0
          shot.Vitality = fromX
          shot.Luck = fromY
          shot.Charm = targetX
          shot.Fortune = .SecondaryValue
          shot.Agility = shooterId
          candidates.Add(shot)
        End If
      End With
    Next target
    If candidates.Count > 0 Then
      index = 0
      pick = Helpers.NextRandom(0, (candidates.Count - 1))
      For Each shot In candidates
        If index = pick Then
          shot.Strength = NextPirateShotId()
          pirateShots.Add(shot, "ID" & CStr(shot.Strength))
          Screens.Sounds.Play("発射")
          Exit For
        End If
        index = index + 1
      Next
    End If
  End Sub

  ''' <summary>
  ''' Upsert by OwnerId: the draw methods call this every frame, so the first frame adds the entry
  ''' and later frames overwrite it; ExecuteTactic clears the list each turn.
  ''' </summary>
  Private Sub UpdatePlayerPosition(ByVal shipId As Integer, ByVal posX As Integer, ByVal posY As Integer, ByVal moving As Boolean)
    Dim found As Boolean = False
    For Each entry As ProgressState In playerPositions
      With entry
        If .OwnerId = shipId Then
          found = True
          .PrimaryValue = posX
          .SecondaryValue = posY
          .IsEnabled = moving
          Exit For
        End If
      End With
    Next entry
    If found = False Then
      Dim newEntry As ProgressState
      newEntry = New ProgressState
      With newEntry
        .OwnerId = shipId
        .PrimaryValue = posX
        .SecondaryValue = posY
        .IsEnabled = moving
      End With
      playerPositions.Add(newEntry)
    End If
  End Sub

  ''' <summary>
  ''' Same upsert for pirate ships, keyed by the pirate slot number that the pirate draw methods
  ''' pass as the id.
  ''' </summary>
  Private Sub UpdatePiratePosition(ByVal shipId As Integer, ByVal posX As Integer, ByVal posY As Integer, ByVal moving As Boolean)
    Dim found As Boolean = False
    For Each entry As ProgressState In piratePositions
      With entry
        If .OwnerId = shipId Then
          found = True
          .PrimaryValue = posX
          .SecondaryValue = posY
          .IsEnabled = moving
          Exit For
        End If
      End With
    Next entry
    If found = False Then
      Dim newEntry As ProgressState
      newEntry = New ProgressState
      With newEntry
        .OwnerId = shipId
        .PrimaryValue = posX
        .SecondaryValue = posY
        .IsEnabled = moving
      End With
      piratePositions.Add(newEntry)
    End If
  End Sub

  ''' <summary>
  ''' A shooter counts as busy while any shot with its id in Agility is still in playerShots;
  ''' DrawShots removes the shot a few frames after it lands.
  ''' </summary>
  Private Function HasPlayerShot(ByVal shooterId As Integer) As Boolean
    Dim found As Boolean = False
    For Each shot As StatBlock2 In playerShots
      With shot
        If .Agility = shooterId Then
          found = True
          Exit For
        End If
      End With
    Next shot
    HasPlayerShot = found
  End Function

  Private Function HasPirateShot(ByVal shooterId As Integer) As Boolean
    Dim found As Boolean = False
    For Each shot As StatBlock2 In pirateShots
      With shot
        If .Agility = shooterId Then
          found = True
          Exit For
        End If
      End With
    Next shot
    HasPirateShot = found
  End Function

  ''' <summary>
  ''' Returns the lowest positive id not used by a shot in flight: with ids 1, 2 and 4 present it
  ''' returns 3. The search stops after 1000 and then returns 0.
  ''' </summary>
  Private Function NextPlayerShotId() As Integer
    Dim result As Integer = 0
    Dim used As Boolean, candidate As Integer
    candidate = 1
    Do
      used = False
      For Each shot As StatBlock2 In playerShots
        With shot
          If .Strength = candidate Then
            used = True
            Exit For
          End If
        End With
      Next shot
      If used = False Then
        result = candidate
        Exit Do
      End If
      candidate = candidate + 1
      If candidate > 1000 Then
        Exit Do
      End If
    Loop
    NextPlayerShotId = result
  End Function

  Private Function NextPirateShotId() As Integer
    Dim result As Integer = 0
    Dim used As Boolean, candidate As Integer
    candidate = 1
    Do
      used = False
      For Each shot As StatBlock2 In pirateShots
        With shot
          If .Strength = candidate Then
            used = True
            Exit For
          End If
        End With
      Next shot
      If used = False Then
        result = candidate
        Exit Do
      End If
      candidate = candidate + 1
      If candidate > 1000 Then
        Exit Do
      End If
    Loop
    NextPirateShotId = result
  End Function

  ''' <summary>
  ''' Each call advances every shot by one frame in Intellect. Frames 1–4 draw the ball a quarter of
  ''' the way further from start to target, after which the ball is hidden but stays listed until
  ''' the count passes 4 plus a fresh NextRandom(2, 4) draw, which also keeps its shooter from
  ''' firing again.
  ''' </summary>
  Private Sub DrawShots(ByRef g As System.Drawing.Graphics)
    Dim steps As Integer = 4
    Dim stepX As Double, stepY As Double, drawX As Integer, drawY As Integer
    If playerShots.Count > 0 Then
      For Each shot As StatBlock2 In playerShots
        With shot
          .Intellect = .Intellect + 1
          If .Intellect <= steps Then
            ' Example: start (100, 200) and target (300, 150) give steps of 50 and 12.5, so at
            ' frame 2 the ball is drawn at (200, 175).
            stepX = Math.Abs(.Vitality - .Charm) / steps
            stepY = Math.Abs(.Luck - .Fortune) / steps
            If .Vitality >= .Charm Then
              drawX = .Vitality - Fix(stepX * .Intellect)
            Else
              drawX = .Vitality + Fix(stepX * .Intellect)
            End If
            If .Luck >= .Fortune Then
              drawY = .Luck - Fix(stepY * .Intellect)
            Else
              drawY = .Luck + Fix(stepY * .Intellect)
            End If
            g.DrawImage(Screens.Images.GetImage("砲弾"), drawX, drawY, New Rectangle(0, 0, 10, 10), Drawing.GraphicsUnit.Pixel)
          End If
          ' The extra delay is redrawn every frame, so the removal frame varies from shot to shot.
          If .Intellect > steps + Helpers.NextRandom(2, 4) Then
            playerShots.Remove("ID" & CStr(.Strength))
          End If
        End With
      Next shot
    End If
    If pirateShots.Count > 0 Then
      For Each shot As StatBlock2 In pirateShots
        With shot
          .Intellect = .Intellect + 1
          If .Intellect <= steps Then
            stepX = Math.Abs(.Vitality - .Charm) / steps
            stepY = Math.Abs(.Luck - .Fortune) / steps
            If .Vitality >= .Charm Then
              drawX = .Vitality - Fix(stepX * .Intellect)
            Else
              drawX = .Vitality + Fix(stepX * .Intellect)
            End If
            If .Luck >= .Fortune Then
              drawY = .Luck - Fix(stepY * .Intellect)
            Else
              drawY = .Luck + Fix(stepY * .Intellect)
            End If
            g.DrawImage(Screens.Images.GetImage("砲弾"), drawX, drawY, New Rectangle(0, 0, 10, 10), Drawing.GraphicsUnit.Pixel)
          End If
          If .Intellect > steps + Helpers.NextRandom(2, 4) Then
            pirateShots.Remove("ID" & CStr(.Strength))
          End If
        End With
      Next shot
    End If
  End Sub

  ''' <summary>
  ''' Decides the contest when both sides choose tactic 2. Each side sums a per-ship value scaled by
  ''' skill over value (capped at 2): player Charm against the navigation ability of the crew in
  ''' Bank, pirate Slot against RequiredLevel; a tie goes to the player.
  ''' </summary>
  Private Function PlayerOutmaneuvers() As Boolean
    Dim result As Boolean = False
    Dim ratio As Double
    Dim pirateTotal As Integer, playerTotal As Integer = 0, pirateSlot As Integer
    pirateTotal = 0
    Dim position As Integer = 0
    Dim skill As Integer
    For position = 0 To 5
      For Each ship As PlayerProfile In playerShips
        With ship
          If .Strength = position Then
            If .Bank > 0 Then
              skill = Screens.Ships.GetAbilityValue(.Bank, DeviceRegisters.RegisterIndex.Navigation, True, True)
            Else
              skill = 1
            End If
            ' Example: Charm 20 and skill 30 give ratio 1.5, adding 30; each addition is converted
            ' back to Integer.
            If .Charm < skill Then
              ratio = skill / .Charm
              If ratio > 2.0# Then ratio = 2.0#
            Else
              ratio = 1.0#
            End If
            playerTotal = playerTotal + .Charm * ratio
            Exit For
          End If
        End With
      Next ship
    Next position
    For pirateSlot = 1 To 6
      For Each pirate As EquipmentState In pirateShips
        With pirate
          If .Bonus = pirateSlot Then
            skill = .RequiredLevel
            If .Slot < skill Then
              ratio = skill / .Slot
              If ratio > 2.0# Then ratio = 2.0#
            Else
              ratio = 1.0#
            End If
            pirateTotal = pirateTotal + .Slot * ratio
            Exit For
          End If
        End With
      Next pirate
    Next pirateSlot
    If playerTotal >= pirateTotal Then result = True
    PlayerOutmaneuvers = result
  End Function

  ''' <summary>
  ''' Player ships enter from the left at 8 pixels per frame, each slot starting 96 pixels behind
  ''' the one before, so slot 1 at frame 50 is at x = 400 − 96 = 304. The vertical centre is 330,
  ''' Agility is the square sprite size, and each frame records the ship as still moving.
  ''' </summary>
  Private Sub DrawPlayerFrontal(ByRef g As System.Drawing.Graphics, ByVal frame As Integer)
    Dim position As Integer
    Dim shipX As Integer, shipY As Integer
    For position = 0 To 5
      For Each ship As PlayerProfile In playerShips
        With ship
          If .Strength = position Then
            ' This x feeds both the sprite and UpdatePlayerPosition, where the y passed is the
            ' sprite's centre.
            shipX = frame * 8 - position * 96
            shipY = 330 - .Agility \ 2

            g.DrawImage(Screens.Images.GetImage(.Name & "_2"), shipX, shipY, New Rectangle(0, 0, .Agility, .Agility), Drawing.GraphicsUnit.Pixel)
            UpdatePlayerPosition(.Level, shipX, shipY + .Agility \ 2, True)
            Exit For
          End If
        End With
      Next ship
    Next position
  End Sub

  ''' <summary>
  ''' Mirror for pirates entering from x = 1120 leftwards around centre 300; slot 1 at frame 50 is
  ''' at 1120 − 400 = 720, and StackLimit is the sprite size.
  ''' </summary>
  Private Sub DrawPirateFrontal(ByRef g As System.Drawing.Graphics, ByVal frame As Integer)
    Dim position As Integer
    For position = 1 To 6
      For Each pirate As EquipmentState In pirateShips
        With pirate
          If .Bonus = position Then
            Dim shipX As Integer, shipY As Integer
            shipX = 1120 - (frame * 8 - (position - 1) * 96)
            shipY = 300 - .StackLimit \ 2

            g.DrawImage(Screens.Images.GetImage(.Prefix & "_6"), shipX, shipY, New Rectangle(0, 0, .StackLimit, .StackLimit), Drawing.GraphicsUnit.Pixel)
            UpdatePiratePosition(position, shipX, shipY + .StackLimit \ 2, True)
            Exit For
          End If
        End With
      Next
    Next
  End Sub

  ''' <summary>
  ''' Same straight run as DrawPlayerFrontal, except that odd slots 1, 3 and 5 later climb 5 pixels
  ''' per frame until their centre reaches 270.
  ''' </summary>
  Private Sub DrawPlayerFlanking(ByRef g As System.Drawing.Graphics, ByVal frame As Integer)
    Dim position As Integer
    Dim shipX As Integer, shipY As Integer
    For position = 0 To 5
      For Each ship As PlayerProfile In playerShips
        With ship
          If .Strength = position Then
            shipX = frame * 8 - position * 96
            shipY = 330 - .Agility \ 2
            If position Mod 2 = 1 Then
              ' For slot 1 the climb starts at frame 54 with an offset of 5 × (54 − 39 − 1 − 12) =
              ' 10, and the clamp stops it 60 pixels above the start.
              If frame - position - 12 > 40 Then
                shipY = shipY - 5 * (frame - 39 - position - 12)
                If shipY < 270 - .Agility \ 2 Then shipY = 270 - .Agility \ 2
              End If
            End If

            g.DrawImage(Screens.Images.GetImage(.Name & "_2"), shipX, shipY, New Rectangle(0, 0, .Agility, .Agility), Drawing.GraphicsUnit.Pixel)
            UpdatePlayerPosition(.Level, shipX, shipY + .Agility \ 2, True)
            Exit For
          End If
        End With
      Next ship
    Next position
  End Sub

  ''' <summary>
  ''' Mirror of DrawPlayerFlanking: even pirate slots 2, 4 and 6 drop 5 pixels per frame until their
  ''' centre reaches 360.
  ''' </summary>
  Private Sub DrawPirateFlanking(ByRef g As System.Drawing.Graphics, ByVal frame As Integer)
    Dim position As Integer
    For position = 1 To 6
      For Each pirate As EquipmentState In pirateShips
        With pirate
          If .Bonus = position Then
            Dim shipX As Integer, shipY As Integer
            shipX = 1120 - (frame * 8 - (position - 1) * 96)
            shipY = 300 - .StackLimit \ 2
            If position Mod 2 = 0 Then
              ' For slot 2 the drop starts at frame 56 with 5 × (56 − 39 − 2 − 12) = 15 pixels.
              If frame - position - 1 - 12 > 40 Then
                shipY = shipY + 5 * (frame - 39 - position - 12)
                If shipY > 360 - .StackLimit \ 2 Then shipY = 360 - .StackLimit \ 2
              End If
            End If

            g.DrawImage(Screens.Images.GetImage(.Prefix & "_6"), shipX, shipY, New Rectangle(0, 0, .StackLimit, .StackLimit), Drawing.GraphicsUnit.Pixel)

            UpdatePiratePosition(position, shipX, shipY + .StackLimit \ 2, True)
            Exit For
          End If
        End With
      Next
    Next
  End Sub

  ''' <summary>
  ''' Counts occupied slots 0–5, one per slot, so ships moved to slot 10 or higher after sinking are
  ''' left out.
  ''' </summary>
  Private Function CountPlayerShips() As Integer
    Dim count As Integer = 0
    Dim position As Integer = 0
    For position = 0 To 5
      For Each ship As PlayerProfile In playerShips
        With ship
          If .Strength = position Then
            count = count + 1
            Exit For
          End If
        End With
      Next ship
    Next position
    CountPlayerShips = count
  End Function

  ''' <summary>
  ''' Player ships run in at 18 pixels per frame toward target points on a circle around the canvas
  ''' centre, 10 pixels above the middle. Radius mode 0, 1 or 2 gives 75, 100 or 200 pixels. Once a
  ''' ship reaches its point it stops, switches to its pose sprite and tries to fire each frame.
  ''' </summary>
  Private Sub DrawPlayerEncircle(ByRef g As System.Drawing.Graphics, ByVal frame As Integer, ByVal radiusMode As Integer)
    Dim shipCount As Integer = CountPlayerShips()
    Dim angles() As Integer, poses() As Integer
    Dim center As Transaction, targets As Transaction(), radius As Integer
    ReDim targets(5)
    radius = 75
    center = New Transaction
    Select Case radiusMode
      Case 0
        radius = 75
      Case 1
        radius = 100
      Case 2
        radius = 200
    End Select

    ' The targets array has six elements from the ReDim above, so all six get objects even if
    ' fewer ships are placed.
    For i As Integer = 0 To targets.Count - 1
      targets(i) = New Transaction
    Next

    With center
      .Amount = Disp.Width \ 2
      .Count = Disp.Height \ 2 - 10
    End With
    ' Angles and poses are set only for three to six ships; with one or two ships no case matches,
    ' so the ReDim'd arrays stay zero and each target sits radius pixels straight below the centre
    ' with pose 0.
    ReDim angles(shipCount - 1)
    ReDim poses(shipCount - 1)
    Select Case shipCount
      Case 3
        angles = New Integer() {90, 210, 330}
        poses = New Integer() {4, 3, 1}
      Case 4
        angles = New Integer() {90, 180, 0, 270}
        poses = New Integer() {4, 2, 2, 4}
      Case 5
        angles = New Integer() {90, 162, 18, 234, 306}
        poses = New Integer() {4, 1, 3, 3, 1}
      Case 6
        angles = New Integer() {90, 150, 30, 210, 330, 270}
        poses = New Integer() {4, 1, 3, 3, 1, 4}
    End Select

    For i As Integer = 0 To shipCount - 1
      With targets(i)
        ' x uses sine and y uses cosine, so angle 90 is radius to the right of the centre and
        ' angle 0 is radius below it; angle 210 with radius 100 gives about 50 left and 86.6
        ' above.
        .Amount = center.Amount + radius * Math.Sin(angles(i) * Math.PI / 180.0#)
        .Count = center.Count + radius * Math.Cos(angles(i) * Math.PI / 180.0#)
      End With
    Next

    Dim shipX As Integer, shipY As Integer, pose As Integer, position As Integer
    For position = 0 To shipCount - 1
      For Each ship As PlayerProfile In playerShips
        With ship
          If .Strength = position Then
            shipX = frame * 18 - position * 96
            shipY = 330 - .Agility \ 2
            pose = 2
            Dim moving As Boolean = True
            ' Eight frames after the slot's start the ship begins moving 5 × (frame − slot) toward
            ' its target height and is clamped to it.
            If frame - position >= 8 Then
              If targets(position).Count > shipY Then
                shipY = shipY + 5 * (frame - position)
                If shipY > targets(position).Count - .Agility \ 2 Then shipY = targets(position).Count - .Agility \ 2
              Else
                shipY = shipY - 5 * (frame - position)
                If shipY < targets(position).Count - .Agility \ 2 Then shipY = targets(position).Count - .Agility \ 2
              End If
              ' Crossing the target x pins the ship there and marks it stopped; from then on it
              ' calls FirePlayerShot from its sprite centre every frame, which fires only when no
              ' earlier shot of its own is still listed.
              If shipX > targets(position).Amount Then
                shipX = targets(position).Amount
                pose = poses(position)
                moving = False
                FirePlayerShot(.Level, shipX + .Agility \ 2, shipY + .Agility \ 2)
              End If
            End If

            g.DrawImage(Screens.Images.GetImage(.Name & "_" & CStr(pose)), shipX, shipY, New Rectangle(0, 0, .Agility, .Agility), Drawing.GraphicsUnit.Pixel)
            UpdatePlayerPosition(.Level, shipX, shipY + .Agility \ 2, moving)
            Exit For
          End If
        End With
      Next ship
    Next position
  End Sub

  Private Function CountPirateShips() As Integer
    Dim count As Integer = 0
    Dim position As Integer
    For position = 1 To 6
      For Each pirate As EquipmentState In pirateShips
        With pirate
          If .Bonus = position Then
            count = count + 1
            Exit For
          End If
        End With
      Next pirate
    Next position
    CountPirateShips = count
  End Function

  ''' <summary>
  ''' Mirror of DrawPlayerEncircle for pirates: they move left from x = 1120, the circle centre is
  ''' fixed at y = 300, they arrive when x drops below the target, and they fire using their slot
  ''' number as shooter id.
  ''' </summary>
  Private Sub DrawPirateEncircle(ByRef g As System.Drawing.Graphics, ByVal frame As Integer, _
                  ByVal radiusMode As Integer, ByVal playerTactic As Integer)
    Dim shipCount As Integer = CountPirateShips()
    Dim angles() As Integer, poses() As Integer
    Dim center As Transaction, targets As Transaction(), radius As Integer
    ReDim targets(5)
    radius = 75
    center = New Transaction
    Select Case radiusMode
      Case 0
        radius = 75
      Case 1
        radius = 100
      Case 2
        radius = 200
    End Select

    For i As Integer = 0 To targets.Count - 1
      targets(i) = New Transaction
    Next

    With center
      .Amount = Disp.Width \ 2
      .Count = 300
    End With
    ReDim angles(shipCount - 1)
    ReDim poses(shipCount - 1)
    Select Case shipCount
      Case 3
        angles = New Integer() {270, 160, 30}
        poses = New Integer() {0, 5, 7}
      Case 4
        angles = New Integer() {270, 180, 0, 90}
        poses = New Integer() {0, 2, 2, 0}
      Case 5
        angles = New Integer() {270, 198, 342, 126, 54}
        poses = New Integer() {0, 7, 5, 5, 7}
      Case 6
        angles = New Integer() {270, 210, 330, 150, 30, 90}
        poses = New Integer() {0, 7, 5, 5, 7, 0}
    End Select

    For i As Integer = 0 To shipCount - 1
      With targets(i)
        .Amount = center.Amount + radius * Math.Sin(angles(i) * Math.PI / 180.0#)
        .Count = center.Count + radius * Math.Cos(angles(i) * Math.PI / 180.0#)
      End With
    Next

    Dim shipX As Integer, position As Integer
    ' Slots run 1 to shipCount, so the array index is position − 1.
    For position = 1 To shipCount
      For Each pirate As EquipmentState In pirateShips
        With pirate
          If .Bonus = position Then
            shipX = 1120 - (frame * 18 - (position - 1) * 96)
            Dim shipY As Integer, pose As Integer
            shipY = 300 - .StackLimit \ 2
            pose = 6
            Dim moving As Boolean = True
            If frame - position >= 8 Then
              If targets(position - 1).Count > shipY Then
                shipY = shipY + 5 * (frame - position)
                If shipY > targets(position - 1).Count - .StackLimit \ 2 Then _
                  shipY = targets(position - 1).Count - .StackLimit \ 2
              Else
                shipY = shipY - 5 * (frame - position)
                If shipY < targets(position - 1).Count - .StackLimit \ 2 Then _
                  shipY = targets(position - 1).Count - .StackLimit \ 2
              End If
              If shipX < targets(position - 1).Amount Then
                shipX = targets(position - 1).Amount
                pose = poses(position - 1)
                moving = False
                FirePirateShot(position, shipX + .StackLimit \ 2, shipY + .StackLimit \ 2)
              End If
            End If

            g.DrawImage(Screens.Images.GetImage(.Prefix & "_" & CStr(pose)), shipX, shipY, New Rectangle(0, 0, .StackLimit, .StackLimit), Drawing.GraphicsUnit.Pixel)
            UpdatePiratePosition(position, shipX, shipY + .StackLimit \ 2, moving)
            Exit For
          End If
        End With
      Next pirate
    Next position
  End Sub

  ''' <summary>
  ''' Applies the pirates' attack to the player fleet, following the pirate tactic passed in: 0 is
  ''' crew losses from boarding only, 1 is half-strength boarding then hull damage from gunnery, and
  ''' 2 is double-strength gunnery with hull and crew losses. Luck is the value the log reports as
  ''' crew and Mana as hull.
  ''' </summary>
  Private Sub DamagePlayerFleet(ByVal tacticValue As Integer, ByVal boardingPower As Integer, ByVal gunneryPower As Integer)
    Dim pirateCount As Integer
    Dim playerCount As Integer = CountPlayerShips()
    pirateCount = CountPirateShips()
    Select Case tacticValue
      Case 0
        ' Each ship's share shrinks 10 percent per slot, so with share 300 slot 1 starts at 270.
        Dim share As Integer = boardingPower \ playerCount
        Dim position As Integer = 0
        For position = 0 To 5
          For Each ship As PlayerProfile In playerShips
            With ship
              If .Strength = position Then
                Dim loss As Integer
                loss = Fix(share * (1.0# - position / 10))
                Dim hullRatio As Double
                hullRatio = .Mana / .Health
                Dim randomRatio As Double
                randomRatio = CDbl(Helpers.NextRandom(.Mana \ 2, .Mana)) / .Health
                ' Integer division binds tighter than +, so this is (loss \ A) + pirateCount +
                ' (loss \ B). With Luck 50 and randomRatio 0.6, A = 31 gives 8; with Speed 20 and
                ' hullRatio 0.8, B = 17 gives 15; with 3 pirates the loss is 26, capped at the
                ' remaining Luck.
                loss = loss \ CLng(Fix(1.0# + .Luck * randomRatio)) + pirateCount + _
                         loss \ CLng(Fix(1.0# + .Speed * hullRatio))
                If loss > .Luck Then loss = .Luck
                .ReduceLuck(loss)
                AddLog(.Notes & "の乗員が" & CStr(loss) & "人減った")
                If .Luck <= 0 Then AddLog(.Notes & "が撃沈しました")
                Exit For
              End If
            End With
          Next ship
        Next position
      Case 1
        ' Here the boarding share is halved by dividing by twice the ship count, and the first
        ' term divides by Luck directly.
        Dim share As Integer = boardingPower \ (playerCount * 2)
        Dim position As Integer
        For position = 0 To 5
          For Each ship As PlayerProfile In playerShips
            With ship
              If .Strength = position Then
                Dim loss As Integer
                loss = Fix(share * (1.0# - position / 10))
                Dim randomRatio As Double
                randomRatio = CDbl(Helpers.NextRandom(.Mana \ 2, .Mana)) / .Health
                loss = loss \ .Luck + pirateCount + loss \ CLng(Fix(1.0# + .Speed * randomRatio))
                If loss > .Luck Then loss = .Luck
                .ReduceLuck(loss)
                AddLog(.Notes & "の乗員が" & CStr(loss) & "人減った")
                If .Luck <= 0 Then AddLog(.Notes & "が撃沈しました")
                Exit For
              End If
            End With
          Next ship
        Next position
        ' Gunnery pass: the share is again halved, and ships already at 0 crew from the boarding
        ' pass are skipped.
        share = gunneryPower \ (playerCount * 2)
        Dim hullPosition As Integer
        For hullPosition = 0 To 5
          For Each ship As PlayerProfile In playerShips
            With ship
              If .Strength = hullPosition AndAlso .Luck > 0 Then
                Dim damage As Integer
                ' Defense \ 2 plus a random part up to Defense \ 2 is the divisor: share 50 and
                ' Defense 10 give a divisor of 5 to 10, so 5 to 10 damage plus the pirate count.
                damage = share \ (.Defense \ 2 + Helpers.NextRandom(0, (.Defense \ 2))) + CountPirateShips()
                If damage > .Mana Then damage = .Mana
                .Mana = .Mana - damage
                AddLog(.Notes & "の耐久が" & CStr(damage) & "減った")
                If .Mana <= 0 Then AddLog(.Notes & "が撃沈しました")
                Exit For
              End If
            End With
          Next ship
        Next hullPosition
      Case 2
        ' Doubled gunnery split over the ships: 200 power over 4 ships gives a share of 100;
        ' Defense 10 yields a divisor of 10–15, so about 8 plus the pirate count.
        Dim share As Integer = (gunneryPower * 2) \ playerCount
        Dim position As Integer = 0
        For position = 0 To 5
          For Each ship As PlayerProfile In playerShips
            With ship
              If .Strength = position Then
                Dim damage As Integer
                damage = share \ (.Defense + Helpers.NextRandom(0, (.Defense \ 2))) + CountPirateShips()
                If damage > .Mana Then damage = .Mana
                Dim evaded As Boolean = False
                Dim evadeLevel As Integer = 0
                ' Evasion needs a crew in Bank whose specialty is evasion, plus a 1–100 roll
                ' strictly below level × 4 + 10; a success takes level × 10 off the damage, down
                ' to 0.
                If .Bank > 0 AndAlso Screens.Ships.GetSpecialty(.Bank) = CrewManager.Specialty.Evasion _
                    AndAlso Helpers.NextRandom(1, 100) < Screens.Ships.GetLevel(.Bank, True, Helpers.NextRandom(1, 100)) * 4 + 10 Then
                  Dim message As String
                  message = Screens.Ships.GetCrewName(.Bank) & "の" & Screens.Ships.GetSkillName(CrewManager.Specialty.Evasion) & "が発動"
                  evaded = True
                  evadeLevel = Screens.Ships.GetLevel(.Bank, True, Helpers.NextRandom(1, 10000))
                  If Screens.Ships.TryRandomLevelUp(.Bank, Helpers.NextRandom(1, 100)) = True Then
                    message = message & " (Lv" & CStr(Screens.Ships.GetLevel(.Bank, False, 1)) & "になった)"
                  End If
                  AddLog(message)
                End If
                If evaded = True Then
                  damage = damage - evadeLevel * 10
                  If damage < 0 Then damage = 0
                End If
                .Mana = .Mana - damage
                If damage > 0 Then
                  Dim crewLoss As Integer
                  ' Crew loss is random between 1 and 1 + damage \ 4, less a random amount up to
                  ' Stamina, never below 0 and capped at the remaining crew.
                  crewLoss = Helpers.NextRandom(1, 1 + damage \ 4)
                  If .Stamina > 0 Then
                    crewLoss = crewLoss - Helpers.NextRandom(0, .Stamina)
                    If crewLoss < 0 Then crewLoss = 0
                  End If
                  If crewLoss > 0 Then
                    If crewLoss > .Luck Then crewLoss = .Luck
                    .Luck = .Luck - crewLoss
                    AddLog(.Notes & "の乗員が" & CStr(crewLoss) & "人減った")
                  End If
                  AddLog(.Notes & "の耐久が" & CStr(damage) & "減った")
                End If
                ' A ship is reported sunk if either hull or crew is gone; UpdatePlayerFleet
                ' applies the same test.
                If .Mana <= 0 OrElse .Luck <= 0 Then
                  AddLog(.Notes & "が撃沈しました")
                End If
                Exit For
              End If
            End With
          Next ship
        Next position
    End Select
  End Sub

  ''' <summary>
  ''' Mirror of DamagePlayerFleet for the player's attack on the pirates, following the player's
  ''' tactic: Icon is the hull, Rarity the full hull, Durability the crew, Weight the boarding stat
  ''' and Tier the armour.
  ''' </summary>
  Private Sub DamagePirateFleet(ByVal tacticValue As Integer, ByVal boardingPower As Integer, ByVal gunneryPower As Integer)
    Dim playerCount As Integer
    Dim pirateCount As Integer = CountPirateShips()
    playerCount = CountPlayerShips()
    Select Case tacticValue
      Case 0
        Dim share As Integer = boardingPower \ pirateCount
        Dim position As Integer = 1
        For position = 1 To 6
          For Each pirate As EquipmentState In pirateShips
            With pirate
              If .Bonus = position Then
                Dim loss As Integer
                ' Slots start at 1 here, so the 10 percent reduction per slot uses position − 1.
                loss = Fix(share * (1.0# - (position - 1) / 10))
                Dim hullRatio As Double
                hullRatio = .Icon / .Rarity
                Dim randomRatio As Double
                randomRatio = CDbl(Helpers.NextRandom(.Icon \ 2, .Icon)) / .Rarity
                ' Same bracketing as the player side: with share 300 at slot 1, Durability 40 and
                ' randomRatio 0.5 give 300 \ 21 = 14, Weight 10 and hullRatio 1 give 300 \ 11 =
                ' 27, so with 2 player ships the loss is 43, capped at Durability.
                loss = loss \ CLng(Fix(1.0# + .Durability * randomRatio)) + playerCount + _
                         loss \ CLng(Fix(1.0# + .Weight * hullRatio))
                If loss > .Durability Then loss = .Durability
                .LowerDurability(loss)
                AddLog(.Suffix & "の乗員が" & CStr(loss) & "人減った")
                If .Durability <= 0 Then AddLog(.Suffix & "を撃破しました")
                Exit For
              End If
            End With
          Next pirate
        Next position
      Case 1
        Dim share As Integer = boardingPower \ (pirateCount * 2)
        Dim position As Integer = 1
        For position = 1 To 6
          For Each pirate As EquipmentState In pirateShips
            With pirate
              If .Bonus = position Then
                Dim loss As Integer
                loss = Fix(share * (1.0# - (position - 1) / 10))
                Dim randomRatio As Double
                randomRatio = CDbl(Helpers.NextRandom(.Icon \ 2, .Icon)) / .Rarity
                loss = loss \ .Durability + playerCount + loss \ CLng(Fix(1.0# + .Weight * randomRatio))
                If loss > .Durability Then loss = .Durability
                .LowerDurability(loss)
                AddLog(.Suffix & "の乗員が" & CStr(loss) & "人減った")
                If .Durability <= 0 Then AddLog(.Suffix & "を撃破しました")
                Exit For
              End If
            End With
          Next pirate
        Next position
        share = gunneryPower \ (pirateCount * 2)
        Dim hullPosition As Integer = 1
        For hullPosition = 1 To 6
          For Each pirate As EquipmentState In pirateShips
            With pirate
              If .Bonus = hullPosition AndAlso .Durability > 0 Then
                Dim damage As Integer
                ' Tier \ 2 plus a random part up to Tier \ 2 divides the share, and the number of
                ' player ships is added on top.
                damage = share \ (.Tier \ 2 + Helpers.NextRandom(0, (.Tier \ 2))) + CountPlayerShips()
                If damage > .Icon Then damage = .Icon
                .Icon = .Icon - damage
                AddLog(.Suffix & "の耐久が" & CStr(damage) & "減った")
                If .Icon <= 0 Then AddLog(.Suffix & "を撃破しました")
                Exit For
              End If
            End With
          Next pirate
        Next hullPosition
      Case 2
        Dim share As Integer = (gunneryPower * 2) \ pirateCount
        Dim position As Integer = 1
        For position = 1 To 6
          For Each pirate As EquipmentState In pirateShips
            With pirate
              If .Bonus = position Then
                Dim damage As Integer
                ' Full Tier plus up to half again divides the doubled share, so heavier armour
                ' cuts this tactic's damage more than the gunnery pass of tactic 1.
                damage = share \ (.Tier + Helpers.NextRandom(0, (.Tier \ 2))) + CountPlayerShips()
                If damage > .Icon Then damage = .Icon
                .Icon = .Icon - damage
                If damage > 0 Then
                  Dim crewLoss As Integer
                  ' Pirate crew loss is random between 1 and 1 + damage \ 6, with no Stamina
                  ' reduction, and is applied only when damage is above 0.
                  crewLoss = Helpers.NextRandom(1, 1 + damage \ 6)
                  If crewLoss > 0 Then
                    If crewLoss > .Durability Then crewLoss = .Durability
                    .Durability = .Durability - crewLoss
                    AddLog(.Suffix & "の乗員が" & CStr(crewLoss) & "人減った")
                  End If
                End If
                AddLog(.Suffix & "の耐久が" & CStr(damage) & "減った")
                If .Icon <= 0 OrElse .Durability <= 0 Then
                  AddLog(.Suffix & "を撃破しました")
                End If
                Exit For
              End If
            End With
          Next pirate
        Next position
    End Select
  End Sub

  ''' <summary>
  ''' Compacts the player fleet after a turn, going from slot 5 down to 0. A ship with no crew or
  ''' hull is moved to Deaths + 10 and every active ship above it moves down one slot, so slots 0,
  ''' 1, 2 with slot 1 sunk become 0, 1. Returns True if any ship survived.
  ''' </summary>
  Private Function UpdatePlayerFleet() As Boolean
    Dim anyAlive As Boolean = False
    Dim removed As Boolean
    Dim position As Integer
    position = 5
    Do
      removed = False
      For Each ship As PlayerProfile In playerShips
        With ship
          If .Strength = position Then
            If .Luck <= 0 OrElse .Mana <= 0 Then
              .Strength = .Deaths + 10
              removed = True
            Else
              anyAlive = True
            End If
            Exit For
          End If
        End With
      Next ship
      If removed = True Then
        For Each other As PlayerProfile In playerShips
          With other
            ' The below-10 test keeps ships already moved out from being shifted back into the
            ' active range.
            If .Strength > position AndAlso .Strength < 10 Then
              .Strength = .Strength - 1
            End If
          End With
        Next other
      End If
      position = position - 1
    Loop While position >= 0
    UpdatePlayerFleet = anyAlive
  End Function

  ''' <summary>
  ''' Same compaction for pirates over slots 6 down to 1, parking destroyed ships at FleetSlot + 10.
  ''' </summary>
  Private Function UpdatePirateFleet() As Boolean
    Dim anyAlive As Boolean = False
    Dim removed As Boolean
    Dim position As Integer
    position = 6
    Do
      removed = False
      For Each pirate As EquipmentState In pirateShips
        With pirate
          If .Bonus = position Then
            If .Durability <= 0 OrElse .Icon <= 0 Then
              .Bonus = .FleetSlot + 10
              removed = True
            Else
              anyAlive = True
            End If
            Exit For
          End If
        End With
      Next pirate
      If removed = True Then
        For Each other As EquipmentState In pirateShips
          With other
            If .Bonus > position AndAlso .Bonus < 10 Then
              .Bonus = .Bonus - 1
            End If
          End With
        Next other
      End If
      position = position - 1
    Loop While position >= 1
    UpdatePirateFleet = anyAlive
  End Function

  ''' <summary>
  ''' Reveals the log one line every 5 frames starting at frame 130 − 5 × count, and grows the block
  ''' upward from a fixed bottom at 630. With 4 lines it starts at frame 110: frame 111 shows 1 line
  ''' and frame 126 shows all 4, with the top at 550.
  ''' </summary>
  Private Sub DrawBattleLog(ByRef g As System.Drawing.Graphics, ByVal frame As Integer)
    ' The font is created and disposed on every frame.
    Dim logFont As New System.Drawing.Font("MS UI Gothic", 14)
    If battleLog.Count > 0 Then
      Dim startFrame As Integer = 150 - battleLog.Count * 5 - 20
      If startFrame < frame Then
        Dim visibleLines As Integer = (frame - startFrame) \ 5
        If (frame - startFrame) Mod 5 <> 0 Then visibleLines = visibleLines + 1
        If visibleLines > battleLog.Count Then visibleLines = battleLog.Count
        Dim line As Integer = 0
        Dim top As Integer = 630 - visibleLines * 20
        For Each entry As String In battleLog
          If line >= visibleLines Then Exit For
          Helpers.DrawAlignedText(g, entry, logFont, New Drawing.RectangleF(20, top + line * 20, 600, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
          line = line + 1
        Next entry
      End If
    End If
    logFont.Dispose()
  End Sub

  ''' <summary>
  ''' Resolves one turn: it hides the buttons, clears the shot, position and log lists, works out
  ''' both sides' powers, applies all damage, and only then plays the animation. The animation is
  ''' therefore only a display of results already stored and of the log already filled.
  ''' </summary>
  Private Sub ExecuteTactic(ByVal tacticValue As Integer)
    Dim radiusMode As Integer
    Dim outmaneuvered As Boolean
    Dim i As Integer
    For i = 0 To tacticButtons.Count - 1
      tacticButtons(i).Visible = False
    Next i

    playerShots.Clear()
    pirateShots.Clear()
    playerPositions.Clear()
    piratePositions.Clear()
    battleLog.Clear()

    ' Outmaneuvering is only tested when both sides choose 2; otherwise outmaneuvered stays False.
    If tacticValue = 2 AndAlso pirateTactic.GetValue() = 2 Then
      outmaneuvered = PlayerOutmaneuvers()
    End If
    Dim playerBoarding As Integer = 0, playerGunnery As Integer = 0
    Dim pirateBoarding As Integer = 0, pirateGunnery As Integer = 0
    ' Each side computes only the power types its tactic uses, and the side whose tactic counters
    ' the other gets × 1.5: 0 beats 2, 2 beats 1 and 1 beats 0, so player 0 against pirate 2
    ' scales player boarding. Same tactics stay even except 2 against 2, which PlayerOutmaneuvers
    ' decides. The scaled values are converted back to Integer with rounding.
    Select Case tacticValue
      Case 0
        '切込みの場合
        playerBoarding = CalcPlayerBoarding()
        Select Case pirateTactic.GetValue()
          Case 0
            pirateBoarding = CalcPirateBoarding()
          Case 1
            pirateBoarding = CalcPirateBoarding() * 1.5
            pirateGunnery = CalcPirateGunnery() * 1.5
          Case 2
            pirateGunnery = CalcPirateGunnery()
            playerBoarding = playerBoarding * 1.5
        End Select
      Case 1
        '挟撃の場合
        playerBoarding = CalcPlayerBoarding()
        playerGunnery = CalcPlayerGunnery()
        Select Case pirateTactic.GetValue()
          Case 0
            pirateBoarding = CalcPirateBoarding()
            playerBoarding = playerBoarding * 1.5
            playerGunnery = playerGunnery * 1.5
          Case 1
            pirateBoarding = CalcPirateBoarding()
            pirateGunnery = CalcPirateGunnery()
          Case 2
            pirateGunnery = CalcPirateGunnery() * 1.5
        End Select
      Case 2
        '包囲の場合
        playerGunnery = CalcPlayerGunnery()
        Select Case pirateTactic.GetValue()
          Case 0
            pirateBoarding = CalcPirateBoarding() * 1.5
          Case 1
            pirateBoarding = CalcPirateBoarding()
            pirateGunnery = CalcPirateGunnery()
            playerGunnery = playerGunnery * 1.5
          Case 2
            pirateGunnery = CalcPirateGunnery()
            If outmaneuvered Then
              playerGunnery = playerGunnery * 1.5
            Else
              pirateGunnery = pirateGunnery * 1.5
            End If
        End Select
    End Select

    ' Damage to the player follows the pirate tactic and damage to the pirates follows the
    ' player's; a power not computed for a tactic stays 0.
    DamagePlayerFleet(CInt(pirateTactic.GetValue()), pirateBoarding, pirateGunnery)
    DamagePirateFleet(tacticValue, playerBoarding, playerGunnery)

    Dim soundStart As Integer = 70

    Using g As System.Drawing.Graphics = Drawing.Graphics.FromImage(Disp.Image)
      ' 150 frames with a 50 ms sleep each make the animation last at least 7.5 seconds; each
      ' frame repaints the background first, then player ships, pirate ships, shots and log.
      For frame As Integer = 1 To 150
        g.DrawImage(Screens.Images.GetImage("海背景2"), 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), Drawing.GraphicsUnit.Pixel)
        Select Case tacticValue
          Case 0
            Call DrawPlayerFrontal(g, frame)
            ' From frame 70, one sound every 6 frames for 6 frames per ship: with 3 ships it plays
            ' at frames 72, 78 and 84.
            If frame >= soundStart AndAlso frame <= soundStart + CountPlayerShips() * 6 AndAlso frame Mod 6 = 0 Then
              Screens.Sounds.Play("白兵")
            End If
          Case 1
            Call DrawPlayerFlanking(g, frame)
            If frame >= soundStart AndAlso frame <= soundStart + CountPlayerShips() * 6 AndAlso frame Mod 12 = 0 Then
              Screens.Sounds.Play("白兵")
            ElseIf frame >= soundStart AndAlso frame <= soundStart + CountPlayerShips() * 6 AndAlso frame Mod 12 = 6 Then
              Screens.Sounds.Play("発射")
            End If
          Case 2
            ' The player ring size follows the pirate tactic; when both encircle, the player gets
            ' radius 200 after outmaneuvering and 100 otherwise.
            Select Case pirateTactic.GetValue()
              Case 0
                radiusMode = 0
              Case 1
                radiusMode = 1
              Case 2
                If outmaneuvered Then
                  radiusMode = 2
                Else
                  radiusMode = 1
                End If
            End Select
            Call DrawPlayerEncircle(g, frame, radiusMode)
        End Select
        Select Case pirateTactic.GetValue()
          Case 0
            Call DrawPirateFrontal(g, frame)
            ' Pirate sounds use offsets 3 and 9 so they fall between the player's cues.
            If frame >= soundStart AndAlso frame <= soundStart + CountPirateShips() * 6 AndAlso frame Mod 6 = 3 Then
              Screens.Sounds.Play("白兵")
            End If
          Case 1
            Call DrawPirateFlanking(g, frame)
            If frame >= soundStart AndAlso frame <= soundStart + CountPirateShips() * 6 AndAlso frame Mod 12 = 3 Then
              Screens.Sounds.Play("白兵")
            ElseIf frame >= soundStart AndAlso frame <= soundStart + CountPirateShips() * 6 AndAlso frame Mod 12 = 9 Then
              Screens.Sounds.Play("発射")
            End If
          Case 2
            ' Reverse of the player's choice: when both encircle, the pirates get radius 100 if
            ' outmaneuvered and 200 otherwise.
            Select Case tacticValue
              Case 0
                radiusMode = 0
              Case 1
                radiusMode = 1
              Case 2
                If outmaneuvered Then
                  radiusMode = 1
                Else
                  radiusMode = 2
                End If
            End Select
            Call DrawPirateEncircle(g, frame, radiusMode, tacticValue)
        End Select

        Call DrawShots(g)
        Call DrawBattleLog(g, frame)

        ' Refresh plus DoEvents keeps the form painting and responsive while this loop runs on the
        ' UI thread.
        Disp.Refresh()
        Application.DoEvents()
        System.Threading.Thread.Sleep(50)
      Next frame
    End Using
    turnCounter.Add(1)

    ' Pirates are compacted first, then the player fleet; both alive flags must be known before
    ' deciding to continue.
    Dim pirateAlive As Boolean = UpdatePirateFleet()
    Dim playerAlive As Boolean = UpdatePlayerFleet()
    ' The battle continues only while both sides have a ship; the next menu also rolls a new
    ' pirate tactic.
    If playerAlive = True AndAlso pirateAlive <> False Then
      ShowTacticMenu(True)
    Else
      ShowResult(playerAlive, pirateAlive)
    End If

  End Sub

  ''' <summary>
  ''' Ends the battle. Without showsResult it only raises BattleEnded with the fleets untouched.
  ''' Otherwise it records the outcome, restores slots, removes sunk player ships, computes fame and
  ''' loot, draws the result panel and shows the confirm button.
  ''' </summary>
  Private Sub ShowResult(ByVal playerAlive As Boolean, ByVal pirateAlive As Boolean)
    If showsResult = False Then RaiseEvent BattleEnded(playerAlive, pirateAlive, pirateInfo, playerShips, pirateShips) : Exit Sub
    ShowTacticMenu(False)

    Dim resultText As String = ""
    Dim lossText As String = ""
    Dim fame As Integer = 0
    Dim materials As Integer = 0
    Dim gold As Integer = 0

    Dim rewards As New Microsoft.VisualBasic.Collection

    ' Four outcomes: player win, player loss, both fleets disabled, and both alive, which only
    ' happens through the accepted truce in ProposeTruce.
    If playerAlive = True AndAlso pirateAlive = False Then
      resultText = "海賊船団を倒した"
      Screens.TradeGoods.RecordVictory()
    ElseIf playerAlive = False AndAlso pirateAlive <> False Then
      resultText = "海賊船団に敗れた"
      Screens.TradeGoods.RecordDefeat()
    ElseIf playerAlive = False AndAlso pirateAlive = False Then
      resultText = "海賊船団とともに戦闘不能になった"
      Screens.TradeGoods.RecordDraw()
    Else
      resultText = "海賊船団と休戦した"
      Screens.TradeGoods.RecordDraw()
    End If
    If pirateAlive = False Then
      Screens.TradeGoods.RecordPirateRank(pirateInfo.Stamina)
    End If

    ' Every ship's slot is reset from Deaths, including ships parked at Deaths + 10, so the
    ' sinking pass works on the pre-battle order.
    For Each ship As PlayerProfile In playerShips
      With ship
        .Strength = .Deaths
      End With
    Next

    ' Slots are processed from 5 down to 0. On a defeat every ship is sunk; otherwise only ships
    ' with no hull sink, and survivors below a third of Dexterity in crew are raised to Dexterity
    ' \ 3 (Dexterity 90 gives at least 30). A ship with hull left but no crew is therefore kept
    ' and refilled here.
    Dim position As Integer = 5
    Do
      Dim sunk As Boolean = False
      Dim sunkId As Integer = 0
      For Each ship As PlayerProfile In playerShips
        With ship
          If .Strength = position Then
            If playerAlive = False AndAlso pirateAlive <> False Then
              sunk = True
            ElseIf .Mana <= 0 Then
              sunk = True
            ElseIf .Luck < .Dexterity \ 3 Then
              .Luck = .Dexterity \ 3
            End If
            If sunk = True Then
              sunkId = .Level
              lossText = Helpers.AppendLine(lossText, .Notes & "が沈没しました")
            End If
            Exit For
          End If
        End With
      Next
      ' The sunk ship is removed by its "ID" & Level key, and each ship above moves down one slot
      ' in both Strength and Deaths while Screens.Ships.ShiftRoles follows slot by slot. The shift
      ' stops at the first slot where TradeGoods has no ship. Going from the top down means
      ' shifted ships always land in slots already checked.
      If sunk = True Then
        playerShips.Remove("ID" & CStr(sunkId))
        If position < 5 Then
          For shiftSlot As Integer = position To 4
            For Each ship As PlayerProfile In playerShips
              With ship
                If .Strength = shiftSlot + 1 Then
                  .Strength = .Strength - 1
                  .Deaths = .Deaths - 1
                End If
              End With
            Next
            If Screens.TradeGoods.HasShip(shiftSlot + 1) = False Then Exit For
            Screens.Ships.ShiftRoles(shiftSlot)
          Next shiftSlot
        End If
        Screens.TradeGoods.RemoveShip(sunkId, True)
      End If
      position = position - 1
    Loop While position >= 0

    If pirateAlive = False Then
      ' Base fame is Stamina² × 20, so Stamina 3 gives 180. Each pirate ship then adds by its
      ' definition's Cost: 40 + Quantity, 100 + 5 × Quantity, or 250 + 15 × Quantity, so Cost 2
      ' with Quantity 4 adds 120.
      fame = CInt(pirateInfo.Stamina ^ 2 * 20)

      For Each pirate As EquipmentState In pirateShips
        Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(pirate.Quantity)
        Select Case definition.Cost
          Case 1
            fame = fame + 40
            fame = fame + pirate.Quantity
          Case 2
            fame = fame + 100
            fame = fame + pirate.Quantity * 5
          Case 3
            fame = fame + 250
            fame = fame + pirate.Quantity * 15
        End Select
      Next

      resultText = Helpers.AppendLine(resultText, "名声" & CStr(fame) & "を獲得")
      Dim leveledUp As Boolean = Screens.Game.AddFame(fame)
      If leveledUp = True Then
        resultText = Helpers.AppendLine(resultText, "レベルアップしました　Lv" & CStr(Screens.Game.Level))
      End If
      resultText = Helpers.AppendLine(resultText, Screens.Game.GetRankMessage())

      ' One reward entry is built from the pirate summary: Counter0 is later read as the reward
      ' kind, Counter1 as the item id and Counter2 as the count.
      Dim reward As New TripleSettings("王国見聞録2")
      With reward
        .Counter0 = pirateInfo.Gold
        .Counter1 = pirateInfo.Level
        .Counter2 = pirateInfo.Experience
      End With
      rewards.Add(reward)

      ' Loot per pirate ship: one with no hull yields definition.Speed \ 10 materials and Class \
      ' 60 gold, one with hull but no crew yields Speed \ 40 and Class \ 40, and a ship with both
      ' left yields nothing. Speed 200 and Class 1200 give 20 and 20, or 5 and 30.
      For Each pirate As EquipmentState In pirateShips
        Dim definition As ShipDefinition = Screens.ShipItems.GetShipDefinition(pirate.Quantity)
        If pirate.Icon <= 0 Then
          materials = materials + definition.Speed \ 10
          gold = gold + definition.[Class] \ 60
        ElseIf pirate.Durability <= 0 Then
          materials = materials + definition.Speed \ 40
          gold = gold + definition.[Class] \ 40
        End If
      Next
    End If

    ' An 800×480 panel centred on the canvas; resultText fills the left half and lossText the
    ' right.
    Dim panelSize As System.Drawing.Size
    panelSize = New System.Drawing.Size(800, 480)
    Dim panelPos As System.Drawing.Point
    panelPos = New System.Drawing.Point((Disp.Width - panelSize.Width) \ 2, (Disp.Height - panelSize.Height) \ 2)
    Dim cellIndex As Integer = 0
    Dim rowY As Integer = 300
    Dim largeFont As New System.Drawing.Font("MS UI Gothic", 14)
    Dim smallFont As New System.Drawing.Font("MS UI Gothic", 12)
    Using g As System.Drawing.Graphics = Drawing.Graphics.FromImage(Disp.Image)
      Helpers.FillTransparentRectangle(g, panelPos, panelSize, Color.Black, 50)
      Helpers.DrawRectangleBorder(g, New Rectangle(panelPos, panelSize), 1, Color.Gold)

      Helpers.DrawAlignedText(g, resultText, largeFont, New RectangleF(panelPos.X + 10, panelPos.Y + 10, 400, 200), Color.White, StringAlignment.Near, StringAlignment.Near, False)
      Helpers.DrawAlignedText(g, lossText, largeFont, New RectangleF(panelPos.X + 410, panelPos.Y + 10, 400, 200), Color.White, StringAlignment.Near, StringAlignment.Near, False)

      ' Gold and material cells use a two-column grid 190 pixels wide and 70 high starting 300
      ' pixels down, with cellIndex choosing the cell.
      If gold > 0 Then
        g.DrawImage(Screens.Images.GetImage("枠システム"), panelPos.X + 20 + (cellIndex Mod 2) * 190, panelPos.Y + rowY + (cellIndex \ 2) * 70, New Rectangle(0, 0, 56, 56), Drawing.GraphicsUnit.Pixel)
        g.DrawImage(Screens.Images.GetImage("金貨"), panelPos.X + 23 + (cellIndex Mod 2) * 190, panelPos.Y + rowY + 3 + (cellIndex \ 2) * 70, New Rectangle(0, 0, 50, 50), Drawing.GraphicsUnit.Pixel)
        Helpers.DrawAlignedText(g, "金貨", largeFont, New RectangleF(panelPos.X + 80 + (cellIndex Mod 2) * 190, panelPos.Y + rowY + (cellIndex \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        Helpers.DrawAlignedText(g, gold.ToString("0,#"), largeFont, New RectangleF(panelPos.X + 80 + (cellIndex Mod 2) * 190, panelPos.Y + rowY + 20 + (cellIndex \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        cellIndex = cellIndex + 1
      End If
      If materials > 0 Then
        g.DrawImage(Screens.Images.GetImage("枠システム"), panelPos.X + 20 + (cellIndex Mod 2) * 190, panelPos.Y + rowY + (cellIndex \ 2) * 70, New Rectangle(0, 0, 56, 56), Drawing.GraphicsUnit.Pixel)
        g.DrawImage(Screens.Images.GetImage("資材"), panelPos.X + 23 + (cellIndex Mod 2) * 190, panelPos.Y + rowY + 3 + (cellIndex \ 2) * 70, New Rectangle(0, 0, 50, 50), Drawing.GraphicsUnit.Pixel)
        Helpers.DrawAlignedText(g, "資材", largeFont, New RectangleF(panelPos.X + 80 + (cellIndex Mod 2) * 190, panelPos.Y + rowY + (cellIndex \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        Helpers.DrawAlignedText(g, materials.ToString("0,#"), largeFont, New RectangleF(panelPos.X + 80 + (cellIndex Mod 2) * 190, panelPos.Y + rowY + 20 + (cellIndex \ 2) * 70, 130, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
      End If

      ' Rewards are drawn in a second grid starting 160 pixels down, and only when there are one
      ' to four of them. A ship-item reward is also granted here, calling AddItem Counter2 times
      ' while it is drawn.
      If rewards.Count > 0 AndAlso rewards.Count <= 4 Then
        Dim rewardIndex As Integer = 0
        For Each entry As TripleSettings In rewards
          Dim kind As CrewManager.Tier
          kind = CType(entry.Counter0, CrewManager.Tier)
          Dim iconName As String = "", frameName As String = "", itemName As String = "", countText As String = ""
          Select Case kind
            Case CrewManager.Tier.ShipItem
              Dim item As ItemRecord = Screens.ShipItems.GetShipItem(entry.Counter1)
              itemName = item.Name
              iconName = Screens.TradeGoods.GetItemImageName(entry.Counter1)
              frameName = "枠船アイテム"
              countText = CStr(entry.Counter2) & "個"
              For n As Integer = 1 To entry.Counter2
                Screens.TradeGoods.AddItem(entry.Counter1)
              Next n
          End Select

          g.DrawImage(Screens.Images.GetImage(frameName), panelPos.X + 20 + (rewardIndex Mod 2) * 190, panelPos.Y + 160 + (rewardIndex \ 2) * 70, New Rectangle(0, 0, 56, 56), Drawing.GraphicsUnit.Pixel)
          g.DrawImage(Screens.Images.GetImage(iconName), panelPos.X + 23 + (rewardIndex Mod 2) * 190, panelPos.Y + 163 + (rewardIndex \ 2) * 70, New Rectangle(0, 0, 50, 50), Drawing.GraphicsUnit.Pixel)
          Helpers.DrawAlignedText(g, itemName, smallFont, New RectangleF(panelPos.X + 80 + (rewardIndex Mod 2) * 190, panelPos.Y + 160 + (rewardIndex \ 2) * 70, 140, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
          Helpers.DrawAlignedText(g, countText, largeFont, New RectangleF(panelPos.X + 80 + (rewardIndex Mod 2) * 190, panelPos.Y + 180 + (rewardIndex \ 2) * 70, 110, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

          rewardIndex = rewardIndex + 1
        Next entry
      End If
    End Using

    largeFont.Dispose()
    smallFont.Dispose()
    ' Gold and materials are credited only after the panel is drawn, and the tactic buttons shown
    ' by the ShowTacticMenu call above are hidden again so only the confirm button accepts input.
    playerResult = playerAlive
    For i As Integer = 0 To tacticButtons.Count - 1
      tacticButtons(i).Visible = False
    Next i
    cOKButton.Visible = True
    Disp.Refresh()
    If gold > 0 Then Screens.Game.AddGold(gold)
    If materials > 0 Then Screens.Game.AddMaterials(materials)

  End Sub

  ''' <summary>
  ''' Counts ships in slots 0–2 without stopping at the first match per slot; ShowTacticMenu shows
  ''' that many tactic buttons, so tactic 2 needs three front ships and a lone ship can only choose
  ''' tactic 0.
  ''' </summary>
  Private Function CountFrontShips() As Integer
    Dim count As Integer = 0
    Dim position As Integer = 0
    For position = 0 To 2
      For Each ship As PlayerProfile In playerShips
        With ship
          If .Strength = position Then count = count + 1
        End With
      Next ship
    Next position
    CountFrontShips = count
  End Function

  ''' <summary>
  ''' Starts a battle whose outcome goes to the caller through BattleEnded. The collections are kept
  ''' as references, so damage and slot changes land on the caller's objects; enabling Disp is what
  ''' lets OnTacticSelected accept clicks.
  ''' </summary>
  Public Sub BeginBattle(ByVal ships As Microsoft.VisualBasic.Collection, ByVal pirate As StatBlock, ByVal pirates As Microsoft.VisualBasic.Collection)
    battleLog.Clear()
    showsResult = False

    playerShips = ships
    pirateInfo = pirate
    pirateShips = pirates

    turnCounter.SetValue(0)
    ShowTacticMenu()
    With Disp
      .Refresh()
      .Enabled = True
      .BringToFront()
    End With
    Screens.Sounds.Play("海戦")
  End Sub

  ''' <summary>
  ''' Same start as BeginBattle, but showsResult is True, so the end is shown in the result panel
  ''' and reported through PlayerRetreated.
  ''' </summary>
  Public Sub BeginEncounter(ByRef ships As Microsoft.VisualBasic.Collection, ByVal pirate As StatBlock, ByVal pirates As Microsoft.VisualBasic.Collection)
    battleLog.Clear()
    showsResult = True

    playerShips = ships
    pirateInfo = pirate
    pirateShips = pirates

    turnCounter.SetValue(0)
    ShowTacticMenu()
    With Disp
      .Refresh()
      .Enabled = True
      .BringToFront()
    End With
    Screens.Sounds.Play("海戦")
  End Sub

  ''' <summary>
  ''' Turns the strategist's intelligence over pirateInfo.Mana into a hint about the tactic already
  ''' chosen. With one pirate ship the single-tactic message is returned. A higher ratio both firms
  ''' up the wording and raises the odds that the named tactic is the real one. For example insight
  ''' 60 against Mana 100 gives 0.6, the third band.
  ''' </summary>
  Private Function PredictTactic(ByVal pirateCount As Integer) As String
    Dim prediction As String = ""
    Dim ratio As Double
    Dim guess As String
    Dim insight As Integer

    insight = Screens.Ships.GetAbilityValue(Screens.Ships.FindRoleCrew(6, CrewManager.CrewRole.Strategist), DeviceRegisters.RegisterIndex.Intelligence, True, False)
    ratio = CDbl(insight) / pirateInfo.Mana
    guess = ""
    If pirateCount = 1 Then
      guess = "切込みをしてきます"
    ElseIf pirateCount = 2 Then
      ' Two ships: up to 0.5 a parity roll decides between naming the true tactic and the other
      ' one; up to 0.75 only a roll divisible by 3 names the wrong one; above that only a roll
      ' divisible by 4 does.
      Select Case ratio
        Case Is <= 0.5
          If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
            If pirateTactic.GetValue() = 0 Then
              guess = "切込みだと思います"
            Else
              guess = "挟撃だと思います"
            End If
          Else
            If pirateTactic.GetValue() = 0 Then
              guess = "挟撃だと思います"
            Else
              guess = "切込みだと思います"
            End If
          End If
        Case Is <= 0.75
          If Helpers.NextRandom(1, 100) Mod 3 = 0 Then
            If pirateTactic.GetValue() = 0 Then
              guess = "挟撃の可能性が大きいです"
            Else
              guess = "切込みの可能性が大きいです"
            End If
          Else
            If pirateTactic.GetValue() = 0 Then
              guess = "切込みの可能性が大きいです"
            Else
              guess = "挟撃の可能性が大きいです"
            End If
          End If
        Case Else
          If Helpers.NextRandom(1, 100) Mod 4 = 0 Then
            If pirateTactic.GetValue() = 0 Then
              guess = "挟撃のはずです"
            Else
              guess = "切込みのはずです"
            End If
          Else
            If pirateTactic.GetValue() = 0 Then
              guess = "切込みのはずです"
            Else
              guess = "挟撃のはずです"
            End If
          End If
      End Select
    Else
      ' Three or more ships: up to 0.25 the true tactic is named only when the first roll is
      ' divisible by 3, otherwise one of the two others; up to 0.5 it is named when the first roll
      ' is even; the higher bands name it unless a roll divisible by 3 or 4 picks one of the other
      ' two.
      Select Case ratio
        Case Is <= 0.25
          If Helpers.NextRandom(1, 100) Mod 3 = 0 Then
            If pirateTactic.GetValue() = 0 Then
              guess = "切込みかも知れません"
            ElseIf pirateTactic.GetValue() = 1 Then
              guess = "挟撃かも知れません"
            Else
              guess = "包囲かも知れません"
            End If
          ElseIf Helpers.NextRandom(1, 100) Mod 2 = 0 Then
            If pirateTactic.GetValue() = 0 Then
              guess = "包囲かも知れません"
            ElseIf pirateTactic.GetValue() = 1 Then
              guess = "切込みかも知れません"
            Else
              guess = "挟撃かも知れません"
            End If
          Else
            If pirateTactic.GetValue() = 0 Then
              guess = "挟撃かも知れません"
            ElseIf pirateTactic.GetValue() = 1 Then
              guess = "包囲かも知れません"
            Else
              guess = "切込みかも知れません"
            End If
          End If
        Case Is <= 0.5
          If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
            If pirateTactic.GetValue() = 0 Then
              guess = "切込みだと思います"
            ElseIf pirateTactic.GetValue() = 1 Then
              guess = "挟撃だと思います"
            Else
              guess = "包囲だと思います"
            End If
          ElseIf Helpers.NextRandom(1, 100) Mod 2 = 0 Then
            If pirateTactic.GetValue() = 0 Then
              guess = "包囲だと思います"
            ElseIf pirateTactic.GetValue() = 1 Then
              guess = "切込みだと思います"
            Else
              guess = "挟撃だと思います"
            End If
          Else
            If pirateTactic.GetValue() = 0 Then
              guess = "挟撃だと思います"
            ElseIf pirateTactic.GetValue() = 1 Then
              guess = "包囲だと思います"
            Else
              guess = "切込みだと思います"
            End If
          End If
        Case Is <= 0.75
          If Helpers.NextRandom(1, 100) Mod 3 = 0 Then
            If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
              If pirateTactic.GetValue() = 0 Then
                guess = "包囲の可能性が大きいです"
              ElseIf pirateTactic.GetValue() = 1 Then
                guess = "切込みの可能性が大きいです"
              Else
                guess = "挟撃の可能性が大きいです"
              End If
            Else
              If pirateTactic.GetValue() = 0 Then
                guess = "挟撃の可能性が大きいです"
              ElseIf pirateTactic.GetValue() = 1 Then
                guess = "包囲の可能性が大きいです"
              Else
                guess = "切込みの可能性が大きいです"
              End If
            End If
          ElseIf pirateTactic.GetValue() = 0 Then
            guess = "切込みの可能性が大きいです"
          ElseIf pirateTactic.GetValue() = 1 Then
            guess = "挟撃の可能性が大きいです"
          Else
            guess = "包囲の可能性が大きいです"
          End If
        Case Else
          If Helpers.NextRandom(1, 100) Mod 4 = 0 Then
            If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
              If pirateTactic.GetValue() = 0 Then
                guess = "包囲のはずです"
              ElseIf pirateTactic.GetValue() = 1 Then
                guess = "切込みのはずです"
              Else
                guess = "挟撃のはずです"
              End If
            Else
              If pirateTactic.GetValue() = 0 Then
                guess = "挟撃のはずです"
              ElseIf pirateTactic.GetValue() = 1 Then
                guess = "包囲のはずです"
              Else
                guess = "切込みのはずです"
              End If
            End If
          ElseIf pirateTactic.GetValue() = 0 Then
            guess = "切込みのはずです"
          ElseIf pirateTactic.GetValue() = 1 Then
            guess = "挟撃のはずです"
          Else
            guess = "包囲のはずです"
          End If
      End Select
    End If
    prediction = guess
    PredictTactic = prediction
  End Function

  ''' <summary>
  ''' Rolls the pirate tactic first, because PredictTactic reads it: one ship always gives 0, two
  ''' give 0 or 1, more give 0–2. It then repaints the sea, fleet panels and optional strategist
  ''' hint, and shows as many tactic buttons as CountFrontShips allows, plus the truce button from
  ''' the third turn on.
  ''' </summary>
  Private Sub ShowTacticMenu(Optional ByVal showPrediction As Boolean = True)
    Dim frontCount As Integer
    Dim pirateCount As Integer = CountPirateShips()
    If pirateCount = 1 Then
      pirateTactic.SetValue(0)
    ElseIf pirateCount = 2 Then
      pirateTactic.SetValue(Helpers.NextRandom(0, 1))
    Else
      pirateTactic.SetValue(Helpers.NextRandom(0, 2))
    End If

    Using g As System.Drawing.Graphics = Drawing.Graphics.FromImage(Disp.Image)
      g.DrawImage(Screens.Images.GetImage("海背景"), 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), Drawing.GraphicsUnit.Pixel)

      Call DrawFleetInfo(g)

      ' The hint is shown only when showPrediction is set and Screens.Ships finds a strategist;
      ' ShowResult passes False to suppress it.
      If showPrediction = True AndAlso Screens.Ships.FindRoleCrew(6, CrewManager.CrewRole.Strategist) > 0 Then
        Dim prediction As String
        prediction = PredictTactic(pirateCount)

        Dim predictionFont As New Drawing.Font("MS UI Gothic", 14)
        Dim textX As Integer = (Disp.Width - 500) \ 2
        Dim textY As Integer = (Disp.Height - 50) \ 2 - 50 - 20

        Helpers.DrawAlignedText(g, "参謀の予想 " & prediction, predictionFont, New RectangleF(textX, textY, 500, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
        predictionFont.Dispose()
      End If
    End Using

    Disp.Refresh()
    Application.DoEvents()

    Dim i As Integer = 0
    For i = 0 To tacticButtons.Count - 1
      tacticButtons(i).Visible = False
    Next i

    ' All buttons are hidden first so that buttons for lost front slots do not stay visible from
    ' the previous turn.
    frontCount = CountFrontShips()
    If frontCount > 0 Then
      For j As Integer = 0 To frontCount - 1
        tacticButtons(j).Visible = True
        tacticButtons(j).Refresh()
      Next j
      If turnCounter.GetValue() > 1 Then
        tacticButtons(3).Visible = True
        tacticButtons(3).Refresh()
      End If
    End If
    Disp.Refresh()
  End Sub

  ''' <summary>
  ''' Draws the player panels along the bottom, 150 pixels apart from x = 10, and the pirate panels
  ''' right-aligned along the top. Pirate crew and hull are shown only with full intel and their
  ''' levels with half intel. The last turn's log is drawn above the player panels.
  ''' </summary>
  Private Sub DrawFleetInfo(ByRef g As System.Drawing.Graphics)
    Dim panelX As Integer
    Dim panelY As Integer = 486
    Dim infoFont As New System.Drawing.Font("MS UI Gothic", 12)
    Dim position As Integer
    If playerShips.Count > 0 Then
      For position = 0 To 5
        panelX = 10 + position * 150
        For Each ship As PlayerProfile In playerShips
          With ship
            If .Strength = position Then
              g.DrawImage(Screens.Images.GetImage("船情報4"), panelX, panelY, New Rectangle(0, 0, 120, 160), Drawing.GraphicsUnit.Pixel)
              Helpers.DrawAlignedText(g, .Notes, infoFont, New RectangleF(panelX + 2, panelY + 3, 116, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
              g.DrawImage(Screens.Images.GetImage(.Name), panelX + 7, panelY + 27, New Rectangle(0, 0, 50, 50), Drawing.GraphicsUnit.Pixel)
              g.DrawImage(Screens.Images.GetImage(CStr(position + 1) & "番艦"), panelX + 4, panelY + 24, New Rectangle(0, 0, 56, 56), Drawing.GraphicsUnit.Pixel)
              Helpers.DrawAlignedText(g, .Luck, infoFont, New RectangleF(panelX + 80, panelY + 24, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Helpers.DrawAlignedText(g, .Mana, infoFont, New RectangleF(panelX + 80, panelY + 42, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)

              Helpers.DrawAlignedText(g, .Defense, infoFont, New RectangleF(panelX + 80, panelY + 60, 40, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Helpers.DrawAlignedText(g, .Speed, infoFont, New RectangleF(panelX + 20, panelY + 80, 40, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Helpers.DrawAlignedText(g, .Focus, infoFont, New RectangleF(panelX + 20, panelY + 98, 40, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Helpers.DrawAlignedText(g, .Charm, infoFont, New RectangleF(panelX + 20, panelY + 115, 40, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

              If .Rank > 0 Then
                Helpers.DrawAlignedText(g, "Lv" & CStr(Screens.Ships.GetAbilityValue(.Rank, DeviceRegisters.RegisterIndex.Boarding, True, False)), infoFont, New RectangleF(panelX + 60, panelY + 80, 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Else
                Helpers.DrawAlignedText(g, "Lv1", infoFont, New RectangleF(panelX + 60, panelY + 80, 45, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              End If

              If .Kills > 0 Then
                Helpers.DrawAlignedText(g, "Lv" & CStr(Screens.Ships.GetAbilityValue(.Kills, DeviceRegisters.RegisterIndex.Command, True, False)), infoFont, New RectangleF(panelX + 60, panelY + 98, 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Else
                Helpers.DrawAlignedText(g, "Lv1", infoFont, New RectangleF(panelX + 60, panelY + 98, 45, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              End If

              If .Bank > 0 Then
                Helpers.DrawAlignedText(g, "Lv" & CStr(Screens.Ships.GetAbilityValue(.Bank, DeviceRegisters.RegisterIndex.Navigation, True, False)), infoFont, New RectangleF(panelX + 60, panelY + 115, 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Else
                Helpers.DrawAlignedText(g, "Lv1", infoFont, New RectangleF(panelX + 60, panelY + 115, 45, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              End If

              Exit For
            End If
          End With
        Next ship
      Next position
    End If

    If pirateShips.Count > 0 Then
      panelY = 10
      Dim pirateCount As Integer = CountPirateShips()
      Dim showLevels As Boolean = False
      Dim showStatus As Boolean = False
      ' Intel is Score divided by the threshold for pirateInfo.Health: 0.5 or more reveals levels
      ' and 1 or more also reveals crew and hull. Health 0 reveals nothing.
      If pirateInfo.Health > 0 Then
        If pirateInfo.Score / Screens.TradeGoods.GetIntelThreshold(pirateInfo.Health) >= 0.5 Then
          showLevels = True
          If pirateInfo.Score / Screens.TradeGoods.GetIntelThreshold(pirateInfo.Health) >= 1.0# Then showStatus = True
        End If
      End If

      For position = 1 To 6
        ' Right alignment: with 3 pirates slot 1 sits at Width − 440 and slot 3 at Width − 140.
        panelX = Disp.Width - ((pirateCount - position + 1) * 150 - 10)
        For Each pirate As EquipmentState In pirateShips
          With pirate
            If .Bonus = position Then
              g.DrawImage(Screens.Images.GetImage("船情報4"), panelX, panelY, New Rectangle(0, 0, 120, 160), Drawing.GraphicsUnit.Pixel)

              Helpers.DrawAlignedText(g, .Suffix, infoFont, New RectangleF(panelX + 2, panelY + 3, 116, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)

              g.DrawImage(Screens.Images.GetImage(.Prefix), panelX + 7, panelY + 27, New Rectangle(0, 0, 50, 50), Drawing.GraphicsUnit.Pixel)
              g.DrawImage(Screens.Images.GetImage(CStr(position) & "番艦"), panelX + 4, panelY + 24, New Rectangle(0, 0, 56, 56), Drawing.GraphicsUnit.Pixel)

              If showStatus = True Then
                Helpers.DrawAlignedText(g, .Durability, infoFont, New RectangleF(panelX + 80, panelY + 24, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Else
                Helpers.DrawAlignedText(g, "?", infoFont, New RectangleF(panelX + 80, panelY + 24, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              End If
              If showStatus = True Then
                Helpers.DrawAlignedText(g, .Icon, infoFont, New RectangleF(panelX + 80, panelY + 42, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Else
                Helpers.DrawAlignedText(g, "?", infoFont, New RectangleF(panelX + 80, panelY + 42, 32, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              End If

              Helpers.DrawAlignedText(g, .Tier, infoFont, New RectangleF(panelX + 80, panelY + 60, 40, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Helpers.DrawAlignedText(g, .Weight, infoFont, New RectangleF(panelX + 20, panelY + 80, 40, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Helpers.DrawAlignedText(g, .Value, infoFont, New RectangleF(panelX + 20, panelY + 98, 40, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Helpers.DrawAlignedText(g, .Slot, infoFont, New RectangleF(panelX + 20, panelY + 115, 40, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

              If showLevels = True Then
                Helpers.DrawAlignedText(g, "Lv" & CStr(.Power), infoFont, New RectangleF(panelX + 60, panelY + 80, 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "Lv" & CStr(.Socket), infoFont, New RectangleF(panelX + 60, panelY + 98, 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "Lv" & CStr(.RequiredLevel), infoFont, New RectangleF(panelX + 60, panelY + 115, 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              Else
                Helpers.DrawAlignedText(g, "Lv ?", infoFont, New RectangleF(panelX + 60, panelY + 80, 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "Lv ?", infoFont, New RectangleF(panelX + 60, panelY + 98, 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Helpers.DrawAlignedText(g, "Lv ?", infoFont, New RectangleF(panelX + 60, panelY + 115, 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
              End If
              Exit For
            End If
          End With
        Next pirate
      Next position
    End If

    ' The log is bottom-aligned: the first line goes at 460 − count × 20 + 20, so 3 lines occupy
    ' rows 420, 440 and 460.
    If battleLog.Count > 0 Then
      Dim logTop As Integer = 460 - battleLog.Count * 20
      Dim line As Integer = 1
      For Each entry As String In battleLog
        Helpers.DrawAlignedText(g, entry, infoFont, New RectangleF(20, logTop + line * 20, 600, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        line = line + 1
      Next entry
    End If

    infoFont.Dispose()
  End Sub

  ''' <summary>
  ''' Builds the canvas bitmap at the owner's size and a PictureBox covering the form, left disabled
  ''' so clicks do nothing until a battle starts. It then creates the four 50×50 buttons in a cross
  ''' around the centre (0 above, 1 left, 2 right, 3 below), the confirm button and both counters.
  ''' </summary>
  Public Sub New(ByRef owner As Form)
    Dim canvas As New System.Drawing.Bitmap(owner.Width, owner.Height)
    canvas.SetResolution(96.012F, 96.012F)
    Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(canvas)
      g.DrawImage(Screens.Images.GetImage("海背景"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), Drawing.GraphicsUnit.Pixel)
    End Using
    With Disp
      .Location = New Point(0, 0)
      .Size = New System.Drawing.Size(owner.Width, owner.Height)
      .Image = canvas
      .Enabled = False
      .Visible = True
    End With
    owner.Controls.Add(Disp)

    Dim tacticValues() As Integer = _
      New Integer() {0, 1, 2, 3}
    Dim captions() As String = _
      New String() {"切込", "挟撃", "包囲", "休戦"}
    Dim index As Integer
    For index = 0 To tacticButtons.Count - 1
      Dim buttonX As Integer, buttonY As Integer
      buttonX = 0 : buttonY = 0
      Select Case index
        Case 0
          buttonX = (Disp.Width - 50) \ 2
          buttonY = (Disp.Height - 50) \ 2 - 50
        Case 1
          buttonX = (Disp.Width - 50) \ 2 - 50
          buttonY = (Disp.Height - 50) \ 2
        Case 2
          buttonX = (Disp.Width - 50) \ 2 + 50
          buttonY = (Disp.Height - 50) \ 2
        Case 3
          buttonX = (Disp.Width - 50) \ 2
          buttonY = (Disp.Height - 50) \ 2 + 50
      End Select
      tacticButtons(index) = New MenuButton(New System.Drawing.Point(buttonX, buttonY), New System.Drawing.Size(50, 50), MenuButton.ButtonStyle.Graphic, 0)
      With tacticButtons(index)
        ' The caption given here is what the Clicked handler receives, so these strings must match
        ' the ones OnTacticSelected selects on.
        .SetImages(Disp.Image, Screens.Images.GetImage("海戦ボタンbase"), Screens.Images.GetImage("海戦ボタンmove"), 50, 50, 0, tacticValues(index), captions(index))
        .Visible = False
        .Enabled = True
        AddHandler tacticButtons(index).Clicked, AddressOf OnTacticSelected
      End With
      Disp.Controls.Add(tacticButtons(index))
    Next index
    cOKButton = New MenuButton(New System.Drawing.Point(780, 520), New System.Drawing.Size(100, 25), MenuButton.ButtonStyle.Graphic, 0)
    With cOKButton
      .SetImages(Disp.Image, Screens.Images.GetImage("確認base"), Screens.Images.GetImage("確認over"), 100, 25, 0, 0, "確認")
      .Visible = False
      .Enabled = True
      .AllowDrop = True
    End With
    Disp.Controls.Add(cOKButton)

    pirateTactic = New Counter("王国見聞録2", 0, "")
    turnCounter = New Counter("王国見聞録2", 0, "")
  End Sub

  ''' <summary>
  ''' Offers a paid truce: the price is pirateInfo.Stamina² × 1000 plus, for each pirate still in
  ''' slots 1–6, Durability × (StackLimit / 48)³ × 100. Stamina 2 and one ship with Durability 30
  ''' and StackLimit 96 give 4000 + 24000 = 28000.
  ''' </summary>
  Private Sub ProposeTruce()
    Dim snapshot As System.Drawing.Bitmap
    Dim canPay As Boolean

    Dim price As Integer
    price = CInt(pirateInfo.Stamina ^ 2 * 1000)
    canPay = True

    For Each pirate As EquipmentState In pirateShips
      With pirate
        If .Bonus <= 6 Then
          price = price + .Durability * ((.StackLimit / 48) ^ 3) * 100
        End If
      End With
    Next pirate

    If Screens.Game.Gold < price Then canPay = False

    ' Disp is disabled for the whole dialog so OnTacticSelected ignores clicks, and a snapshot of
    ' the canvas with the panel drawn on it becomes the dialog's background.
    Disp.Enabled = False
    Dim panelSize As System.Drawing.Size
    panelSize = New System.Drawing.Size(800, 480)
    Dim panelPos As System.Drawing.Point
    panelPos = New System.Drawing.Point((Disp.Width - panelSize.Width) \ 2, (Disp.Height - panelSize.Height) \ 2)

    snapshot = ControlCapture.CaptureToBitmap(Disp)
    Helpers.OverlayColorRectangle(snapshot, panelPos, panelSize, Color.Black, 50)
    Helpers.DrawBitmapBorder(snapshot, panelPos, panelSize, Color.Gold, 1)
    Dim cellIndex As Integer = 0
    Dim rowY As Integer = 100
    Dim textFont As New System.Drawing.Font("MS UI Gothic", 14)
    Using g As System.Drawing.Graphics = Drawing.Graphics.FromImage(snapshot)
      Helpers.DrawAlignedText(g, "海賊船団が停戦条件を出してきました", textFont, New RectangleF(panelPos.X + 10, panelPos.Y + 10, 600, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
      If canPay = False Then
        Helpers.DrawAlignedText(g, "支払う金貨がありません", textFont, New RectangleF(panelPos.X + 10, panelPos.Y + 30, 600, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
      Else
        Helpers.DrawAlignedText(g, "停戦しますか?", textFont, New RectangleF(panelPos.X + 10, panelPos.Y + 30, 600, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
      End If
      g.DrawImage(Screens.Images.GetImage("枠システム"), panelPos.X + 20 + (cellIndex Mod 2) * 190, _
                  panelPos.Y + rowY + (cellIndex \ 2) * 70, _
                  New Rectangle(0, 0, 56, 56), _
                  Drawing.GraphicsUnit.Pixel)
      g.DrawImage(Screens.Images.GetImage("金貨"), panelPos.X + 23 + (cellIndex Mod 2) * 190, _
                  panelPos.Y + rowY + 3 + (cellIndex \ 2) * 70, _
                  New Rectangle(0, 0, 50, 50), _
                  Drawing.GraphicsUnit.Pixel)
      Helpers.DrawAlignedText(g, "金貨", textFont, _
                               New RectangleF(panelPos.X + 80 + (cellIndex Mod 2) * 190, _
                                               panelPos.Y + rowY + (cellIndex \ 2) * 70, _
                                               130, 20), _
                               Color.White, StringAlignment.Near, StringAlignment.Center, False)
      Helpers.DrawAlignedText(g, price.ToString("0,#"), textFont, _
             New RectangleF(panelPos.X + 80 + (cellIndex Mod 2) * 190, _
                             panelPos.Y + rowY + 20 + (cellIndex \ 2) * 70, _
                             130, 20), _
             Color.White, StringAlignment.Near, StringAlignment.Center, False)
      cellIndex = cellIndex + 1
    End Using
    textFont.Dispose()

    isWaiting = True

    cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, panelPos, panelSize, snapshot, "はい", "いいえ")
    cMSG.ShowMessage("", canPay, False, 10, "")

    Application.DoEvents()
    ' A polling wait on the UI thread: DoEvents lets the dialog run and raise Closed, whose
    ' handler clears isWaiting.
    Do
      System.Threading.Thread.Sleep(100)
      Application.DoEvents()
    Loop While isWaiting = True

    Dim accepted As Boolean

    Application.DoEvents()

    ' The answer is read only after the wait loop has ended and the dialog has closed.
    accepted = cMSG.IsConfirmed()
    snapshot.Dispose()

    Disp.BringToFront()
    cMSG.ReleaseBitmap()
    cMSG = Nothing
    Disp.Enabled = True
    ' Gold is paid only if the player both accepted and could afford it; ShowResult(True, True)
    ' then records the truce outcome. Otherwise only the truce button is hidden, and the tactic
    ' buttons stay as they were.
    If accepted = True AndAlso canPay <> False Then
      Screens.Game.PayGold(price)
      ShowResult(True, True)
    Else
      tacticButtons(3).Visible = False
    End If
  End Sub

  ''' <summary>
  ''' Maps a button caption back to 0–2 for a tactic or 3 for the truce; clicks are ignored while
  ''' Disp is hidden or disabled, and a caption not listed leaves the value at 0.
  ''' </summary>
  Private Sub OnTacticSelected(ByVal caption As String)
    Dim tacticValue As Integer

    If Disp.Visible = False Then Exit Sub
    If Disp.Enabled = False Then Exit Sub
    Select Case caption
      Case "切込"
        tacticValue = 0
      Case "挟撃"
        tacticValue = 1
      Case "包囲"
        tacticValue = 2
      Case "休戦"
        tacticValue = 3
    End Select
    If tacticValue < 3 Then
      Call ExecuteTactic(tacticValue)
    Else
      Call ProposeTruce()
    End If
  End Sub

  ''' <summary>
  ''' Releases the wait loop in ProposeTruce.
  ''' </summary>
  Private Sub OnDialogClosed() Handles cMSG.Closed
    isWaiting = False
  End Sub

  ''' <summary>
  ''' Hides itself so the event is raised once per click, passing the player-alive flag stored by
  ''' ShowResult.
  ''' </summary>
  Private Sub OnConfirmClicked(ByVal caption As String) Handles cOKButton.Clicked
    cOKButton.Visible = False
    RaiseEvent PlayerRetreated(playerResult)
  End Sub

End Class
