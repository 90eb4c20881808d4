''' <summary>
''' Creates a PictureBox inside the given container and draws onto its bitmap in layers: the base
''' map, one area's full-size highlight image, a marker icon for each marked area, and a count label
''' for each area that has a total. Hover detection reads the pixel under the mouse from a separate
''' colour map, formats it as six hex digits and compares it with each entry's ColorCode. MouseMove
''' sets HoverArea and redraws it; Click turns the hovered area into CurrentArea when it is enabled;
''' MouseLeave redraws only the selection. Areas must be registered with AddEntry, and given counts
''' with UpdateEntry, before hover or labels can find them.
''' </summary>
Public Class MapPanel

    'エリアイベント
    Public Event AreaFound As AreaFoundHandler
    Public Event AreaChanged As AreaChangedHandler
    Public Event Cleared As ClearedHandler
    Public Event AreaClicked As AreaClickedHandler

    ''' <summary>
    ''' Entries are kept in insertion order and keyed by their Key string, so adding a duplicate key
    ''' throws and Item with an absent key throws.
    ''' </summary>
    Private AreaCollection As New Collection '正解エリアのコレクション
    Private WithEvents Disp As PictureBox 'DisplayPicturebox（イベント付き)

    ''' <summary>
    ''' Name of the base map image, looked up again with GetPicture on every redraw.
    ''' </summary>
    Private History_Image As String  '画像変更履歴
    Private ColorMapFileName As String '検出用カラーマップ
    ''' <summary>
    ''' Hex colour last handled by MouseMove; it is empty while the pointer is on black or has left
    ''' the control, and Click does nothing while it is empty.
    ''' </summary>
    Private History_Color As String
    ''' <summary>
    ''' -1 means nothing is selected; AreaChange(-1) then highlights no area unless an entry uses -1
    ''' as its id.
    ''' </summary>
    Private CurrentArea As Integer '直前のエリア
    Private HoverArea As Integer '現在カーソル位置にあるエリア

    'メソッド

    'エリア選択解除
    Public Sub ClearSelection()

        ' Resetting CurrentArea first keeps later MouseLeave and black-pixel redraws from bringing
        ' the old highlight back.
        CurrentArea = -1
        AreaChange(-1)

    End Sub

    'DotDraw
    Private Sub DotDraw(ByRef G As Graphics)

        ' Bottom layer for AreaChange: the base map, cropped to the control's size and drawn at
        ' the origin, then a marker for each marked entry.
        Dim Pict_K As Bitmap = Screens.Images.GetPicture(History_Image)
        Dim X1 As Integer = 0
        Dim Y1 As Integer = 0
        Dim A As AreaEntry

        'カラー地図を表示
        G.DrawImage(Pict_K, X1, Y1, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)

        'ダンジョンの描画
        For Each A In AreaCollection

            'エリアに変数があれば描画する。
            With A

                If .IsMarked = True Then

                    ' The marker is a fixed 28x28 crop drawn with its top-left corner at IconX,
                    ' IconY.
                    G.DrawImage(Screens.Images.GetPicture("遺跡"), .IconX, .IconY, New Rectangle(0, 0, 28, 28), GraphicsUnit.Pixel)

                End If

            End With

        Next

    End Sub

    'AreaChange(0～n) 変更前の回収
    Private Sub AreaChange(AreaID As Integer)

        ' Rebuilds the whole bitmap, so the only highlight left is the one for AreaID. Labels are
        ' drawn in a separate second loop, so none of them can be covered by the highlight overlay
        ' or by a marker.
        Dim A As AreaEntry

        'カラー
        Dim F As New Font("MS UI Gothic", 12)
        ' Drawing goes into the bitmap made in the constructor, and Using disposes the Graphics
        ' once all layers are done.
        Using G = Graphics.FromImage(Disp.Image)

            'カラー地図を表示
            DotDraw(G)

            'エリア色のエリアを描画する。
            For Each A In AreaCollection

                With A


                    If AreaID = .AreaId Then

                        G.DrawImage(Screens.Images.GetPicture(.IconImagePath), 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)

                    End If

                    'エリアに変数があれば描画する。
                    If .IsMarked = True Then

                        G.DrawImage(Screens.Images.GetPicture("遺跡"), .IconX, .IconY, New Rectangle(0, 0, 28, 28), GraphicsUnit.Pixel)

                    End If

                End With

            Next

            '変数が０より上の場合にint/MaxIntを描画する。
            For Each A In AreaCollection

                With A

                    ' Entries with TotalCount 0, which is the value before UpdateEntry is called,
                    ' get no label. For example, VisitCount 3 and TotalCount 5 draw "3/5" in a
                    ' 160x20 box at LabelX, LabelY, aqua for AreaID and white for the others.
                    If .TotalCount > 0 Then

                        If .AreaId = AreaID Then

                            Helpers.DrawAlignedText(G, .VisitCount & "/" & .TotalCount, F, New RectangleF(.LabelX, .LabelY, 160, 20), Color.Aqua, CType(.Alignment, StringAlignment), StringAlignment.Center, True)

                        Else

                            Helpers.DrawAlignedText(G, .VisitCount & "/" & .TotalCount, F, New RectangleF(.LabelX, .LabelY, 160, 20), Color.White, CType(.Alignment, StringAlignment), StringAlignment.Center, True)

                        End If

                    End If

                End With

            Next

        End Using

        ' Drawing into Image does not repaint the control by itself, so Refresh shows the result
        ' at once.
        Disp.Refresh()

        F.Dispose()

    End Sub

    'Display公開
    Public Function GetPicture() As PictureBox

        Return Disp

    End Function

    Public Sub Refresh()

        Disp.Refresh()

    End Sub

    'Constracter
    Public Sub New(ByRef MyFream As PictureBox, Ploc As Point, Psize As Size, CMapFile As String, ColMapFile As String)

        'ディスプレイ作成
        Disp = New PictureBox

        ' The drawing surface is exactly the panel's size, which is why the base map is cropped to
        ' Disp.Width by Disp.Height.
        Dim P As Bitmap = New Bitmap(Psize.Width, Psize.Height)

        With Disp

            .Location = Ploc
            .Size = Psize
            .Image = P
            .Visible = True
            .Enabled = True

        End With

        ' The control shows, and raises mouse events, only after it is added to the container.
        MyFream.Controls.Add(Disp)

        History_Image = CMapFile
        ColorMapFileName = ColMapFile

    End Sub

    '新エリア(KR)
    Public Sub AddEntry(ID As Integer, KR As String, Kana As String, Picture As String, Land As Boolean, AX As Integer, AY As Integer, TX As Integer, TY As Integer, D As StringAlignment)

        ' Kana becomes ColorCode and has to be six uppercase hex digits, such as "FF8000", to
        ' match what MouseMove builds. The counts start at 0 and IsEnabled starts False, so the
        ' area has no label and cannot be clicked until UpdateEntry is called.
        Dim T2 As New AreaEntry
        With T2

            .AreaId = ID
            .Key = KR
            .ColorCode = Kana
            .IconImagePath = Picture
            .LabelX = TX
            .LabelY = TY
            .Alignment = D
            .IsMarked = Land
            .IconX = AX
            .IconY = AY

        End With

        'エリアを追加
        AreaCollection.Add(T2, KR)

    End Sub

    '変数
    Public Sub UpdateEntry(ID As Integer, Interval As Integer, MaxInt As Integer, View As Boolean)

        ' Only the first entry with this id is updated. No redraw happens here, so new counts
        ' appear on the next AreaChange.
        For Each A As AreaEntry In AreaCollection

            With A

                If .AreaId = ID Then

                    .VisitCount = Interval
                    .TotalCount = MaxInt
                    .IsEnabled = View

                    Exit For

                End If

            End With

        Next

        CurrentArea = -1

    End Sub


    'エリアがそこにあるか？(ID)
    Public Property area(ID As Integer) As Boolean
        Get

            ' The getter returns the IsMarked value of the last entry with this id, or False if
            ' none has it. The setter changes every match. Neither one redraws.
            Dim re As Boolean = False
            Dim A As AreaEntry

            For Each A In AreaCollection

                With A

                    If .AreaId = ID Then re = .IsMarked

                End With

            Next

            area = re

        End Get
        Set(value As Boolean)

            Dim A As AreaEntry
            For Each A In AreaCollection

                With A

                    If .AreaId = ID Then .IsMarked = value

                End With

            Next

        End Set
    End Property

    'エリアがそこにあるか？(Name)
    Public Property Area_KR(KR As String) As Boolean
        Get

            ' Looks up by key instead of id. A missing key makes the getter return False and makes
            ' the setter do nothing, because the Catch blocks swallow the exception.
            Area_KR = False

            Try

                Dim A1 As AreaEntry = AreaCollection.Item(KR)

                Area_KR = A1.IsMarked

            Catch ex As Exception


            End Try

        End Get
        Set(value As Boolean)

            Try

                Dim A1 As AreaEntry = AreaCollection.Item(KR)

                A1.IsMarked = value

            Catch ex As Exception


            End Try

        End Set
    End Property

    Private Sub Disp_Click(sender As Object, e As System.EventArgs) Handles Disp.Click

        ' S takes the IsEnabled value of the last entry whose id equals HoverArea. It stays False
        ' when no entry matches.
        Dim S As Boolean = False

        Dim A As AreaEntry

        For Each A In AreaCollection

            With A

                If .AreaId = HoverArea Then

                    S = .IsEnabled

                End If

            End With

        Next

        If History_Color <> "" Then

            If S = True Then

                CurrentArea = HoverArea

                RaiseEvent AreaClicked(CurrentArea)

            End If

        End If


    End Sub

    Private Sub Disp_MouseLeave(sender As Object, e As System.EventArgs) Handles Disp.MouseLeave

        ' Redraws with only the selected area highlighted, then clears the hover state so the next
        ' MouseMove treats any colour as new.
        AreaChange(CurrentArea)

        HoverArea = -1
        History_Color = ""

        RaiseEvent Cleared()

    End Sub

    'MouseMove / Click
    Private Sub Disp_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Disp.MouseMove

        'カラーマップから色を検索する。
        Dim bc As Bitmap = Screens.Images.GetPicture(ColorMapFileName)
        ' The colour map can be smaller than the control, so positions outside it are ignored
        ' before GetPixel is called.
        If e.X < 0 OrElse e.Y < 0 OrElse e.X >= bc.Width OrElse e.Y >= bc.Height Then Exit Sub
        Dim pixel As Color = bc.GetPixel(e.X, e.Y)
        Dim H As String
        Dim mapColor As Color
        Dim A As AreaEntry

        ' A pure black pixel on the colour map is treated as being outside every area.
        If pixel.R = 0 AndAlso pixel.G = 0 AndAlso pixel.B = 0 Then

            '前回とエリアが異なる場合書き直す
            If History_Color <> "" Then

                ' Clearing it before the redraw makes the next coloured pixel count as a change,
                ' even if it is the same area as before.
                History_Color = ""
                AreaChange(CurrentArea)

            End If

            RaiseEvent Cleared()

        Else

            mapColor = Screens.Images.GetPicture(ColorMapFileName).GetPixel(e.X, e.Y)
            ' For example, R=255, G=128, B=0 gives "FF8000". X2 already produces uppercase digits,
            ' so UCase leaves H as it is.
            H = String.Format("{0:X2}{1:X2}{2:X2}", mapColor.R, mapColor.G, mapColor.B)

            ' The entries are searched and redrawn only when the colour changes, not on every
            ' mouse move inside the same area.
            If History_Color <> H Then

                '色の検索
                For Each A In AreaCollection

                    With A

                        If .ColorCode = UCase(H) Then

                            HoverArea = .AreaId

                            RaiseEvent AreaFound(.AreaId)

                            Exit For

                        End If

                    End With

                Next

                ' Highlights the hovered area. It runs even when no entry matched, and in that
                ' case HoverArea keeps its earlier value.
                AreaChange(HoverArea)
                Disp.Refresh()

                ' The colour is stored even when nothing matched, so the same colour is not
                ' searched again until the pointer moves to a different one.
                History_Color = H

            End If

        End If

    End Sub

    ''' <summary>
    ''' AreaID carries the matching entry's AreaId to handlers of AreaFound and AreaClicked.
    ''' </summary>
    Public Delegate Sub AreaFoundHandler(AreaID As Integer)
    Public Delegate Sub AreaChangedHandler(AreaID As Integer)
    Public Delegate Sub ClearedHandler()
    Public Delegate Sub AreaClickedHandler(AreaID As Integer)

End Class
