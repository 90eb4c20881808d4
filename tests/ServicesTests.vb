Imports Xunit

Public Class ServicesTests

    ' A save slot is written as SaveLoadMenu does (CreateFolder, then WriteFile) into a folder that
    ' does not exist yet, and read back whole with ReadFile and as its header with ReadHead.
    <Fact>
    Public Sub WrittenFileReadsBackWholeAndAsHeader()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "svc" & Guid.NewGuid().ToString("N"))
        Dim path As String = folder & "\Save\krpe2_1.sav"
        Dim data() As Byte = {1, 2, 3, 4, 5, 6}
        Dim archive As New DataArchive
        archive.CreateFolder(path)
        archive.WriteFile(path, data)
        Assert.True(archive.FileExists(path))
        Assert.Equal(data, archive.ReadFile(path))
        Assert.Equal(New Byte() {1, 2, 3}, archive.ReadHead(path, 3))
        IO.Directory.Delete(folder, True)
    End Sub

    ' A name with no file gives the flat, non-black placeholder that covers the full screen.
    <Fact>
    Public Sub MissingImageGivesFullScreenPlaceholder()
        Dim store As New ImageStore
        Dim picture As Bitmap = store.GetImage("無い画像")
        Assert.True(picture.Width >= 1120 AndAlso picture.Height >= 630)
        Assert.Equal(Color.Gray.ToArgb(), picture.GetPixel(1119, 629).ToArgb())
        Assert.Same(picture, store.GetImage("無い画像"))
    End Sub

    ' The shipped hit-test images give their own pixels: island 1 of the game data (Path FF000A
    ' at 800,500, chart pixel 60,40) on the sea chart, and area 0 (ColorCode 007F00, marker centre
    ' 149,164) on the area mask.
    <Fact>
    Public Sub ShippedImagesGiveTheirPixels()
        Dim store As New ImageStore
        store.DataFolder = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
        Dim chart As Bitmap = store.GetImage("海図判定用")
        Assert.Equal(New Size(500, 300), chart.Size)
        Assert.Equal("FF000A", Hex6(chart.GetPixel(60, 40)))
        Assert.Equal("000000", Hex6(chart.GetPixel(0, 0)))
        Assert.Equal("007F00", Hex6(store.GetPicture("島周辺マスク").GetPixel(149, 164)))
    End Sub

    Private Function Hex6(ByVal c As Color) As String
        Return String.Format("{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B)
    End Function

    ' A value written through the keyed access is there for the next instance (the next start).
    <Fact>
    Public Sub SettingWrittenSurvivesNewInstance()
        Dim settings As New TradeRouteList()
        Dim before As Integer = CInt(settings!se)
        settings!se = before Mod 100 + 1
        Assert.Equal(before Mod 100 + 1, CInt((New TradeRouteList())!se))
        settings!se = before
    End Sub

    ' The play time saved and loaded again keeps its total.
    <Fact>
    Public Sub PlayTimeSurvivesSaveAndLoad()
        Dim counter As New PlayTimeCounter
        counter.AddElapsedSeconds(3725)
        Dim loaded As New PlayTimeCounter
        loaded.LoadSaveString(counter.ToSaveString())
        Assert.Equal("1:2:5", loaded.AddElapsedSeconds(0))
    End Sub

End Class
