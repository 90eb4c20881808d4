''' <summary>
''' The program's one window. It loads the game data and the sounds, builds every screen on itself
''' and runs the title (new game or load), the prologue, saving and loading, and the ending.
''' </summary>
Public Class MainWindow
    Inherits Form
    Private WithEvents hub As IslandHub
    Private WithEvents saveMenu As SaveLoadMenu
    Private WithEvents story As StoryScreen
    Private WithEvents title As PictureBox
    Private WithEvents cNew As ImageButton
    Private WithEvents cLoad As ImageButton
    Private WithEvents cMSG As ControlCapture.DialogOverlay
    Private waiting As Boolean

    Public Sub New()
        Text = Screens.GameTitle
        ClientSize = New Size(1120, 630)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        Screens.MainForm = Me
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        ' The key is the one the save code uses. LoadGameData itself tells the user when the file
        ' does not decode.
        If Not Screens.ShipItems.LoadGameData("王国見聞録2") Then
            Close()
            Return
        End If
        ' Without the sound file the game goes on silently.
        Call New Screens.SoundTrackLoader().LoadSoundTracks()
        Screens.BuildTables()
        With Screens.Tables
            .BeginTable("プレイ方針")
            .AddCheckColumn()
            .AddTextColumn("プレイ方針", 200, StringAlignment.Center)
            .AddMemoColumn("ID")
        End With
        hub = New IslandHub
        hub.BuildPanels(Me)
        Text = Screens.GameTitle
        saveMenu = New SaveLoadMenu(Me)
        story = New StoryScreen(Me)

        title = New PictureBox With {.Location = New Point(0, 0), .Size = ClientSize, .Image = New Bitmap(Screens.Images.GetImage("設定"))}
        Using g As Graphics = Graphics.FromImage(title.Image), font As New Font("MS UI Gothic", 40, FontStyle.Bold)
            Helpers.DrawAlignedText(g, Screens.GameTitle, font, New RectangleF(0, 150, ClientSize.Width, 100), Color.White, StringAlignment.Center, StringAlignment.Center, False)
        End Using
        Controls.Add(title)
        cNew = New ImageButton(New Point(485, 380), New Size(150, 25))
        cLoad = New ImageButton(New Point(485, 430), New Size(150, 25))
        For Each button As ImageButton In {cNew, cLoad}
            button.FontSize = 14
            button.DrawOnto(title.Image)
            title.Controls.Add(button)
        Next
        cNew.Caption = "ニューゲーム"
        cLoad.Caption = "ロード"
        ShowTitle()
    End Sub

    Private Sub ShowTitle()
        title.Visible = True
        title.Enabled = True
        title.BringToFront()
    End Sub

    Private Sub ShowPort()
        title.Visible = False
        hub.Shutdown(False)
    End Sub

    ''' <summary>
    ''' Shows the project's own dialog over the title and waits for it; "" when it is cancelled.
    ''' </summary>
    Private Function Ask(ByVal show As Action(Of ControlCapture.DialogOverlay)) As String
        Dim size As New Size(640, 480)
        Dim pos As New Point((ClientSize.Width - size.Width) \ 2, (ClientSize.Height - size.Height) \ 2)
        Dim image As Bitmap = ControlCapture.CaptureToBitmap(title)
        Helpers.OverlayColorRectangle(image, pos, size, Color.Black, 50)
        Helpers.DrawBitmapBorder(image, pos, size, Color.Gold, 1)
        title.Enabled = False
        cMSG = New ControlCapture.DialogOverlay(Me, pos, size, image)
        waiting = True
        show(cMSG)
        Do
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        Loop While waiting
        Dim result As String = If(cMSG.IsConfirmed(), cMSG.GetResultText(), "")
        cMSG.ReleaseBitmap()
        cMSG = Nothing
        title.Enabled = True
        title.BringToFront()
        Return result
    End Function

    Private Sub cMSG_Closed() Handles cMSG.Closed
        waiting = False
    End Sub

    Private Sub NewGameClicked(ByVal caption As String) Handles cNew.ButtonClick
        Dim name As String = Ask(Sub(d) d.ShowMessage("名前を入力してください", True, True, 10, ""))
        If name = "" Then Return
        Dim styles As New ArrayList
        For i As Integer = 0 To 4
            Dim row As New CaptainRecord(2)
            row.SetText(0, 0)
            row.SetText(1, SaveLoadMenu.GetPlayStyleName(i))
            row.SetText(2, i)
            styles.Add(row)
        Next
        Dim style As String = Ask(Sub(d) d.ShowList("プレイ方針を選んでください", styles, "プレイ方針", "ID", False, True, 6))
        If style = "" Then Return

        SetUpNewGame(name, CInt(style), Helpers.NextRandom(1, 10000000))
        title.Visible = False
        story.PlayScene(0)
    End Sub

    ''' <summary>
    ''' The new-game set-up of the player's state and of every manager. The player joins one of
    ''' the five guilds and starts at its home island.
    ''' </summary>
    Friend Shared Sub SetUpNewGame(ByVal name As String, ByVal style As Integer, ByVal seed As Integer)
        Dim region As Integer = seed Mod 5
        With Screens.Game
            .StartNewGame(seed)
            .PlayerName = name
            .Stage = style
            .Location = Screens.Calendar.GetBaseItemId(region)
        End With
        Screens.Islands.GenerateWorld(seed)
        Screens.TradeGoods.InitializeMap(seed)
        ' The small ship of the prologue, found wrecked and repaired.
        Dim ship As PlayerStats = Screens.TradeGoods.CreateRecruit(1, seed)
        ship.Name = Screens.ShipItems.GetShipDefinition(1).Name
        Screens.TradeGoods.AddShip(ship)
        Screens.Ships.CreateInitialState(seed)
        Screens.Crew.Generate(seed, region)
        Screens.Calendar.StartNewGame(seed, region)
    End Sub

    Private Sub LoadClicked(ByVal caption As String) Handles cLoad.ButtonClick
        saveMenu.Show("title")
    End Sub

    Private Sub story_PrologueFinished() Handles story.PrologueFinished
        ShowPort()
    End Sub

    Private Sub story_EndingFinished() Handles story.EndingFinished
        ShowTitle()
    End Sub

    Private Sub hub_MessageRaised(ByVal screenName As String) Handles hub.MessageRaised
        Text = Screens.GameTitle & " - " & screenName
    End Sub

    Private Sub hub_CommandRaised(ByVal cmd As String) Handles hub.CommandRaised
        saveMenu.Show(cmd)
    End Sub

    Private Sub hub_SavedRaised() Handles hub.SavedRaised
        saveMenu.SaveQuickSlot()
    End Sub

    Private Sub hub_SignalRaised() Handles hub.SignalRaised
        ShowPort()
    End Sub

    ''' <summary>
    ''' The port raises this once the voyages the game allows are used up: the ending when every
    ''' guild is won, otherwise back to the title.
    ''' </summary>
    Private Sub hub_LoadedRaised() Handles hub.LoadedRaised
        If Screens.Calendar.AllTerritoriesRankedFirst() Then
            story.PlayScene(1)
        Else
            ShowTitle()
        End If
    End Sub

    Private Sub saveMenu_LoadCompleted() Handles saveMenu.LoadCompleted
        ShowPort()
    End Sub

    Private Sub saveMenu_BackRequested() Handles saveMenu.BackRequested
        ShowPort()
    End Sub

    Private Sub saveMenu_TitleRequested() Handles saveMenu.TitleRequested
        ShowTitle()
    End Sub
End Class
