Imports System.Reflection
Imports Xunit

Public Class VoyageTests
    Private Shared Sub Send(ByVal c As Control, ByVal name As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ' Clicks the shown drawn button with this caption on the form's screens, as the player would.
    Private Shared Sub Click(ByVal form As Form, ByVal caption As String)
        For Each screen As Control In form.Controls
            For Each c As Control In screen.Controls
                Dim b As MenuButton = TryCast(c, MenuButton)
                If b IsNot Nothing AndAlso b.Visible AndAlso b.Caption = caption Then
                    Send(b, "OnClick", EventArgs.Empty)
                    Return
                End If
            Next
        Next
        Throw New InvalidOperationException(caption & " is not shown")
    End Sub

    ' A new game as the title screen starts it, with the player at guild 0's home island.
    Private Shared Sub NewGame()
        LoadData()
        Screens.Game.StartNewGame(777)
        Screens.Game.Location = Screens.Calendar.GetBaseItemId(0)
        Screens.Islands.GenerateWorld(777)
        Screens.TradeGoods.InitializeMap(777)
        Screens.Ships.CreateInitialState(777)
        Screens.Crew.Generate(777, 0)
        Screens.Calendar.StartNewGame(777, 0)
    End Sub

    <Fact>
    Public Sub ChartButtonsStayOnTheIslandOrGoBackToPort()
        NewGame()
        Dim form As New Form With {.Size = New Size(1120, 630)}
        form.Show()
        Dim chart As New SailingMap(form)
        Dim got As New List(Of String)
        AddHandler chart.Ready, Sub() got.Add("stay")
        AddHandler chart.SailStarted, Sub() got.Add("port")
        AddHandler chart.IslandChosen, Sub(i) got.Add("sail " & i)

        chart.ShowMap()
        ' A drag that leaves the chart goes on sending moves past its edge.
        Send(DirectCast(Member(chart, "pbMap"), Control), "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 520, 150, 0))
        Click(form, "確定")
        chart.ShowMap()
        Click(form, "港に戻る")

        Assert.Equal({"stay", "port"}, got)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub ConfirmingAChosenPirateFleetSortiesAgainstItsShips()
        NewGame()
        Screens.TradeGoods.CreatePirates(12345, 0)
        Screens.Game.GainExperience(100000)
        Screens.Game.AddActionPoints(100)
        Dim points As Integer = Screens.Game.ActionPoints
        Dim id As Integer = Enumerable.Range(1, 8).First(Function(i) Screens.TradeGoods.HasPirate(i))
        Dim form As New Form With {.Size = New Size(1120, 630)}
        form.Show()
        Dim sortie As New SortieScreen(form)
        Dim target As StatBlock = Nothing
        Dim pirateShips As Collection = Nothing
        AddHandler sortie.Sortie, Sub(ships, pirate, enemies)
                                      target = pirate
                                      pirateShips = enemies
                                  End Sub

        sortie.ShowMap()
        Dim icon As Control = sortie.MainPicture.Controls.Cast(Of Control)().SelectMany(Function(p) p.Controls.Cast(Of Control)()).First(Function(c) TypeOf c Is PictureBox AndAlso CInt(c.Tag) = id - 1)
        Send(icon, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
        Click(form, "確定")

        Assert.Equal(id, target.Health)
        Assert.Equal(Screens.TradeGoods.GetPirateShips(id).Count, pirateShips.Count)
        Assert.True(pirateShips.Count > 0)
        Assert.Equal(points - Screens.Game.GetCapacityLevel(GameState.CapacityKind.Sortie), Screens.Game.ActionPoints)
        form.Dispose()
    End Sub
End Class
