Imports System.Reflection
Imports Xunit

Public Class GridTests
    ' Sends a mouse move and a click to the grid's picture box, as the user's pointer would.
    Private Shared Sub ClickAt(grid As GraphicalGridControl, x As Integer, y As Integer)
        ' OnMouseMove and OnClick are protected members of Control, so they are reached through
        ' reflection with NonPublic and Instance. The click's EventArgs carry no position, so the
        ' move must come first to give the grid the pointer's coordinates.
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        GetType(Control).GetMethod("OnMouseMove", flags).Invoke(grid.DisplayBox, {New MouseEventArgs(MouseButtons.None, 0, x, y, 0)})
        GetType(Control).GetMethod("OnClick", flags).Invoke(grid.DisplayBox, {EventArgs.Empty})
    End Sub

    Private Shared Function GuildRow(name As String, fleets As String, id As String) As CaptainRecord
        ' Cells 0 to 5 are filled to match the table's six columns, the last being the hidden ID.
        Dim row As New CaptainRecord(5)
        row.SetText(0, "0")
        row.SetText(1, name)
        row.SetText(2, "島")
        row.SetText(3, fleets)
        row.SetText(4, "100")
        row.SetText(5, id)
        Return row
    End Function

    <Fact>
    Public Sub GuildListShowsRowsSortsOnAHeaderClickAndKeepsTheCheckedRow()
        Screens.BuildTables()
        Dim rows As New ArrayList From {GuildRow("A", "5", "1"), GuildRow("B", "12", "2"), GuildRow("C", "3", "3")}
        Dim grid As New GraphicalGridControl(New Point(0, 0), New Bitmap(800, 600))
        ' ギルドリスト: check 20, ギルド名 120, 本拠地 120, 船団数 60, 勢力 100, then the hidden ID.
        grid.LoadGrid(Screens.Tables.GetTable("ギルドリスト"), rows)
        ' Width 20 + 120 + 120 + 60 + 100 = 420, with the hidden ID taking none; height is the
        ' header plus three rows of 20.
        Assert.Equal(New Size(420, 4 * 20), grid.Size)
        ' Row 1 is "B", whose ID cell is "2".
        Assert.Equal("2", grid.GetCellValueByHeader(1, "ID"))

        ' y 50 lies in 40 to 59, the second 20-pixel band below the header, so row index 1 is
        ' checked.
        ClickAt(grid, 100, 50)                  ' second data row
        Assert.Equal(1, grid.CheckedRow)

        ' x 280 lies in 260 to 319, the 船団数 column after 20 + 120 + 120 pixels; y 5 is in the
        ' header.
        ClickAt(grid, 280, 5)                   ' 船団数 header: numbers ascending
        Dim names = Function() String.Join(",", Enumerable.Range(0, 3).Select(Function(r) grid.GetCellValue(r, 1)))
        ' Fleets 5, 12, 3 sorted as numbers give 3, 5, 12, so C,A,B; a text sort would have given
        ' B,C,A.
        Assert.Equal("C,A,B", names())
        ' The check follows row B from index 1 to index 2 instead of staying on the index.
        Assert.Equal(2, grid.CheckedRow)
        Assert.True(grid.IsRowChecked(2))

        ClickAt(grid, 280, 5)                   ' same header again: descending
        Assert.Equal("B,A,C", names())
        ' Descending puts B first, so the checked row moves to index 0.
        Assert.Equal(0, grid.CheckedRow)
    End Sub

    <Fact>
    Public Sub ALongListIsCapturedWithItsScrollbarUnderADialog()
        Screens.BuildTables()
        Dim rows As New ArrayList
        For i As Integer = 1 To 30
            rows.Add(GuildRow("G" & i, CStr(i), CStr(i)))
        Next
        Dim screen As New PictureBox With {.Size = New Size(800, 600), .Image = New Bitmap(800, 600)}
        Dim grid As New GraphicalGridControl(New Point(0, 0), screen.Image)
        ' The grid is a child of the picture box, so capturing the picture box includes the grid
        ' and its scrollbar.
        screen.Controls.Add(grid)
        grid.LoadGrid(Screens.Tables.GetTable("ギルドリスト"), rows)
        ' 420 + 20 for the scrollbar is 440 wide; 21 × 20 tall fits a header and 20 of the 30
        ' rows.
        Assert.Equal(New Size(440, 21 * 20), grid.Size)
        ' The test passes if capturing does not throw; the bitmap is disposed at once.
        ControlCapture.CaptureToBitmap(screen).Dispose()
    End Sub
End Class
