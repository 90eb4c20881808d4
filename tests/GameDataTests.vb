Imports Xunit

''' <summary>
''' LoadGameData reads the fixed path StartupPath\Data\krpe2gamedatatrial.yrt, so each test puts
''' its file there (under the test runner's folder) and removes it afterwards.
''' </summary>
Public Class GameDataTests
    Private Shared ReadOnly Shipped As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "krpe2gamedatatrial.yrt")

    Private Shared Function Load(data As GameDataLoader, encoded As Byte(), ByRef messageShown As Boolean) As Boolean
        Dim folder As String = IO.Path.Combine(Application.StartupPath, "Data")
        Dim target As String = IO.Path.Combine(folder, "krpe2gamedatatrial.yrt")
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllBytes(target, encoded)
        ' A refused file shows a modal message; the timer runs inside its loop and closes it.
        Dim shown As Boolean = False
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    ' The message is the newest form; forms other tests left open come before it.
                                    If Application.OpenForms.Count > 0 Then
                                        shown = True
                                        Application.OpenForms(Application.OpenForms.Count - 1).Close()
                                    End If
                                End Sub
        closer.Start()
        Try
            Return data.LoadGameData(Screens.GameTitle)
        Finally
            closer.Dispose()
            IO.File.Delete(target)
            messageShown = shown
        End Try
    End Function

    <Fact>
    Public Sub ShippedFileLoadsAndServesEveryTableUnderTheNamesTheGameCalls()
        Dim data As New GameDataLoader
        Dim shown As Boolean
        Assert.True(Load(data, IO.File.ReadAllBytes(Shipped), shown))
        Assert.False(shown)
        Assert.Equal(3, data.GetShipDefinition(30).Cost)                              ' ships 1-30, size class 1-3
        Assert.Equal(27, data.GetBonusTable().Count)                     ' 3 sizes x 9 bonus kinds
        Assert.Equal("金貨", data.GetBonusSlot(9).SlotLabel)
        Assert.Equal("小型砲", data.GetItemCategory(data.GetShipItem(3).Cost).Label)
        Assert.Equal("顔1", data.GetCrewInfo(1).Tag)
        Assert.Equal(50, data.GetCrewList().Count)                       ' crew, 50 sets of values
        Assert.Equal(200, data.GetFleetRecords().Count)                              ' rival fleets, guilds of 20 to 60
        For Each ruin As ShortRecord In data.GetRuinRecords()                       ' a ruin's treasure is item 150 + stars
            Assert.Equal(19, data.GetItem(150 + data.GetRuinRecord(ruin.Code).Length).Attack)
        Next
        Assert.Equal(180, data.GetRuinRecords().Count)                              ' ruins, one of each star on every island
        Assert.Equal(20, data.GetIslands().Count)                               ' islands, ids 1-20
        Assert.Equal("行動力+", data.GetEffect(data.GetGoods(160).Attack).Name)
        Assert.Equal(20, data.GetGrowthTable(20).Value1)
        Assert.Equal(100, data.GetGoodRecords().Count)                              ' goods, 20 per tier
        Assert.NotEmpty(data.GetUpgradeTable())
        Assert.Equal(8000, data.GetExchangeRate(8).Z)
        Assert.Equal(5, data.GetRewardTable().Count)
        Assert.True(data.GetGridPosition(1).Y > 0 AndAlso data.GetGridPosition(2).Y > 0 AndAlso data.GetGridPosition(3).Y > 1)
    End Sub

    <Fact>
    Public Sub EveryIslandPairHasARouteOfTwoPointsAndEveryIslandItsOwnChartColour()
        Dim data As New GameDataLoader
        Load(data, IO.File.ReadAllBytes(Shipped), False)
        Dim colours As New HashSet(Of String)
        For Each island As PairRecord In data.GetIslandKeys()
            Assert.Matches("^[0-9A-F]{6}$", island.Path)
            Assert.True(colours.Add(island.Path))
        Next
        ' RunVoyage sails from the port toward route point 2, so every pair needs at least two.
        For a As Integer = 1 To 20
            For b As Integer = a + 1 To 20
                Dim count As Integer = 0
                For Each point As Ratings In data.GetRoutePoints()
                    If point.Power = a AndAlso point.Speed = b Then count += 1
                Next
                Assert.True(count >= 2, a & "-" & b)
            Next
        Next
    End Sub

    <Fact>
    Public Sub AFileThatDoesNotSplitIntoEighteenSectionsIsRefusedWithAMessage()
        Dim decoded As String = System.Text.Encoding.Unicode.GetString(Helpers.DecodeBytes(IO.File.ReadAllBytes(Shipped), Screens.GameTitle))
        ' One trailing separator gives 19 parts.
        Dim plain() As Byte = System.Text.Encoding.Unicode.GetBytes(decoded & ";")
        Dim data As New GameDataLoader
        Dim shown As Boolean
        Assert.False(Load(data, Helpers.EncodeBytes(plain, Screens.GameTitle), shown))
        Assert.Equal(0, data.GetShipDefinitions().Count)
    End Sub
End Class
