Option Explicit On
'一般的な機能を持つグリッドユーザーコントロール
Public Class GraphicalGridControl
#Region "変数"
    'グリッド座標用構造体
    Private Structure GridLineStyle
        '座標用
        Dim HeaderLineColorValue As System.Drawing.Color
        ''' <summary>
        ''' Pen width for grid and header lines; at 0 DrawFrame draws nothing, while DrawHeader
        ''' still runs with a zero-width pen.
        ''' </summary>
        Dim LineWidth As Integer    'LineWidth
        ''' <summary>
        ''' Main line color: horizontal row lines, the vertical lines at each column's left edge,
        ''' and the header's top line.
        ''' </summary>
        Dim LineColor As System.Drawing.Color    'LineLight Color
        ''' <summary>
        ''' Shadow color drawn one pixel inside the bottom and right edge of every cell, header
        ''' cells included.
        ''' </summary>
        Dim BorderColorValue As System.Drawing.Color    'LineShadow Color
    End Structure
    '制御系変数
    Private Structure GridState
        '制御系
        Dim LastRowIndex As Integer   '表示行数
        ''' <summary>
        ''' Set to headerItems.Count - 1, which counts every header, including any Memo column and
        ''' those after it that are not displayed.
        ''' </summary>
        Dim LastColumnIndex As Integer   '表示項目数
        Dim ViewFirstRow As Integer   '現在の行
        Dim ViewFirstColumn As Integer   '現在の項目
        ''' <summary>
        ''' Data index of the row under the cursor, worked out in MouseMove as HoverRow +
        ''' ScrollPosition - HeaderRows; 0 while over the header and -1 outside the control. Click,
        ''' MouseDown and the check logic act on it.
        ''' </summary>
        Dim SelectedRow As Integer   '本当に選択されている行
        ''' <summary>
        ''' Zero-based column under the cursor, found from ColumnEdges in MouseMove; the
        ''' header-click sort uses it as the sort key.
        ''' </summary>
        Dim SelectedColumn As Integer   '本当に表示されている項目
        ''' <summary>
        ''' Screen rows actually shown, header rows included; the control height is this times
        ''' RowPixelHeight.
        ''' </summary>
        Dim VisibleRowCount As Integer   '実際に表示している行数
        ''' <summary>
        ''' Index of the last displayed column rather than a count: LoadGrid starts it at -1, so
        ''' three displayed columns leave it at 2, and column loops run 0 To ColumnCount.
        ''' </summary>
        Dim ColumnCount As Integer   '実際に見える項目数
        ''' <summary>
        ''' Data index of the record drawn in the first row under the header; it ranges from 0 to
        ''' LastRowIndex + 1 minus the data rows shown.
        ''' </summary>
        Dim ScrollPosition As Integer   'RowFirst
        ''' <summary>
        ''' Position at the last drag repaint, so the thumb drag calls DrawRows only when the
        ''' position really moves.
        ''' </summary>
        Dim LastScrollPosition As Integer
        ''' <summary>
        ''' Number of header rows, 1 by default; hit testing and drawing have branches for 0 and 1
        ''' only.
        ''' </summary>
        Dim HeaderRows As Integer   '項目部分でチェック
        ''' <summary>
        ''' Rows the host asks for through VisibleRows, header included; LoadGrid shrinks the shown
        ''' count to VisibleRowCount when the data is shorter.
        ''' </summary>
        Dim RequestedRows As Integer   '実際にsetする行数
        Dim RowPixelHeight As Integer   '行幅
        Dim CheckEnabledValue As Boolean
        ''' <summary>
        ''' In single-check mode, the data index of the one record whose check column is "1", or -1
        ''' when none is.
        ''' </summary>
        Dim CheckedRowIndex As Integer     ';e.Index
        Dim CheckColumn As Integer
        Dim HeaderFontSizeValue As Integer   '項目文字フォントサイズ
        Dim ValueFontSizeValue As Integer   '行文字フォントサイズ
        Dim CellBackColorValue As System.Drawing.Color  '文字色
        Dim HeaderTextColorValue As System.Drawing.Color  '項目文字色
        ''' <summary>
        ''' Pixels of thumb travel per row of ScrollPosition, set by DrawScrollBar and used both to
        ''' place the thumb and to turn a dragged thumb top back into a row.
        ''' </summary>
        Dim ScrollRatio As Double   'スクロールの1クリック量
        Dim SpareCounter As Integer  'スクロールドした時の取得量
        ''' <summary>
        ''' Screen row under the cursor: 0 is the header row when there is one, -1 means outside;
        ''' Click and the wheel reuse it.
        ''' </summary>
        Dim HoverRow As Integer
        ''' <summary>
        ''' Sum of the widths of displayed columns, which is also the x where the scroll track
        ''' begins.
        ''' </summary>
        Dim GridWidth As Integer      '横幅
        Dim SpareOffset As Integer
        ''' <summary>
        ''' Data index of the row carrying the aqua outline, or -1; kept as a data index so it can
        ''' be repainted plain after scrolling.
        ''' </summary>
        Dim HighlightedRow As Integer    '色を付加した行の保持
        ''' <summary>
        ''' X from the last MouseMove; Click compares it with GridWidth to ignore clicks over the
        ''' scroll track.
        ''' </summary>
        Dim MouseX As Integer
        Dim SortOnClickValue As Boolean
        ''' <summary>
        ''' True when LoadGrid found a Check column before any Memo column; gates check toggling on
        ''' click.
        ''' </summary>
        Dim HasCheckColumn As Boolean    '行にカーソルがあるかどうか
        ''' <summary>
        ''' Set while the cursor is over the data area left of the scroll track; the wheel handler
        ''' does nothing unless it is true.
        ''' </summary>
        Dim MouseInside As Boolean    'スクロール可能かどうか（マウスがある部分だけスクロールするように
        ''' <summary>
        ''' When false, SetCellValue and TransferValue move the highlight to the changed row; when
        ''' true, MouseDown over a data row raises RowTargeted.
        ''' </summary>
        Dim MultiSelectValue As Boolean   'クリックして選択するかどうか
        ''' <summary>
        ''' Column x edges: element i is the left edge of column i and element i + 1 its right edge;
        ''' widths 100 and 80 give 0, 100, 180.
        ''' </summary>
        Dim ColumnEdges() As Integer
        ''' <summary>
        ''' Source bitmap given to the second constructor; LoadGrid hands it with the control's
        ''' Location and Size to Helpers.OverlayImageWithColorMatrix to build BaseBitmap and
        ''' GraphBitmap.
        ''' </summary>
        Dim BaseImage As System.Drawing.Bitmap
        Dim ScrollBarStyle As ScrollStyle
        Dim ScrollBarState As ScrollBarState
        Dim GridLineStyle As GridLineStyle       'グリッド座標データ用変数
        Dim BaseImageStyle As BaseImageStyle
        Dim GraphStyle As GraphStyle
    End Structure
    'スクロールバー専用変数
    Private Structure ScrollBarState
        Dim ScrollBarPad As Integer
        Dim ScrollBarSpare As Integer
        ''' <summary>
        ''' Y inside the thumb where the drag began, subtracted from the cursor y so the thumb keeps
        ''' the same grab point while moving.
        ''' </summary>
        Dim DragStartY As Integer
        ''' <summary>
        ''' Optional picture for the thumb; DrawScrollBar copies its top-left region, at the thumb's
        ''' size, into a new bitmap.
        ''' </summary>
        Dim ScrollBarImage As System.Drawing.Bitmap    '背景
        Dim ScrollBarBackColor As System.Drawing.Color     '背景色（一応）
        ''' <summary>
        ''' True between thumb MouseDown and MouseUp; drag moves act only while it is set, and the
        ''' wheel is ignored meanwhile.
        ''' </summary>
        Dim Dragging As Boolean                  'クリックして移動しているかどうか
    End Structure
    'スクロール範囲持ち
    Private Structure ScrollStyle
        ''' <summary>
        ''' Inner height of the scroll track, the data area height less the border at both ends;
        ''' together with the thumb height it gives the lowest thumb top.
        ''' </summary>
        Dim TrackHeight As Integer
        Dim ScrollBarWidthValue As Integer
        Dim BorderWidth As Integer
        ''' <summary>
        ''' Rows moved per wheel notch; read on each notch, so a change takes effect at once.
        ''' </summary>
        Dim ScrollStepValue As Integer
        ''' <summary>
        ''' Y of the top of the track inside its border: header height plus border width, 21 with
        ''' the defaults.
        ''' </summary>
        Dim ScrollOffset As Integer
        Dim BorderColor As Color
    End Structure
    'ベース配色保持
    Private Structure BaseImageStyle
        ''' <summary>
        ''' Tinted background with the frame, header and track border drawn on it; DrawRows and the
        ''' check drawing copy from it to erase a band or cell before redrawing.
        ''' </summary>
        Dim BaseBitmap As Bitmap
        ''' <summary>
        ''' Key color and tolerance handed to Helpers.OverlayImageWithColorMatrix when BaseBitmap is
        ''' built.
        ''' </summary>
        Dim BaseKeyColorValue As Color
        Dim BaseToleranceValue As Integer
    End Structure
    'ベース配色保持(グラフ)
    Private Structure GraphStyle
        Dim GraphKeyColorValue As Color
        Dim GraphToleranceValue As Integer
        ''' <summary>
        ''' Background tinted with the graph key color; a Graph cell shows the slice of it that lies
        ''' under the bar.
        ''' </summary>
        Dim GraphBitmap As Bitmap
    End Structure
    'イベント用デリゲート
    Public Delegate Sub RowSelectHandler(ByVal SelectRow As Integer, ByVal DataCols As Integer)
    Public Delegate Sub CellHoverHandler(ByVal MouseRow As Integer, ByVal DataCols As Integer)
    Public Delegate Sub SelectionClearedHandler()
    Public Delegate Sub RowCheckedHandler(ByVal CheckedRow As Integer)
    Public Delegate Sub SoundHandler(ByVal SoundName As String)
    Public Delegate Sub RowClickHandler(ByVal RowSelect As Integer, ByVal Target As PictureBox)
    Public Delegate Sub GiveFeedbackHandler(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs)
    'データ取込記録申請用
    'row:=選択行,DataCols
    Public Event RowSelected As RowSelectHandler
    ''' <summary>
    ''' Raised with the data row and column each time the hovered data row changes and after each
    ''' wheel scroll.
    ''' </summary>
    Public Event CellHovered As CellHoverHandler
    ''' <summary>
    ''' Raised when the cursor leaves the data area or the control while a data row was hovered.
    ''' </summary>
    Public Event SelectionCleared As SelectionClearedHandler
    ''' <summary>
    ''' Raised after a header-click sort with the new index of the checked record in single-check
    ''' mode.
    ''' </summary>
    Public Event RowChecked As RowCheckedHandler
    Public Event SoundRequested As SoundHandler
    ''' <summary>
    ''' Raised on mouse down over a data row when MultiSelect is true, with DisplayBox as the
    ''' target.
    ''' </summary>
    Public Event RowTargeted As RowClickHandler
    ''' <summary>
    ''' Passes DisplayBox's GiveFeedback straight through to the host.
    ''' </summary>
    Public Event FeedbackRequested As GiveFeedbackHandler
    '制御系用
    Private logEnabled As Boolean = False
    Private logPath As String = Application.StartupPath & "\log.txt"
    ''' <summary>
    ''' All control state lives in this one structure field; because it is a field and not a
    ''' property, nested members such as state.ScrollBarStyle.TrackHeight can be assigned in place.
    ''' </summary>
    Private state As GridState
    '外部からくる処理データもろもろ
    Private headerItems As Collection
    ''' <summary>
    ''' One CaptainRecord per data row; a header click sorts this list in place, so row indices
    ''' shift after a sort.
    ''' </summary>
    Private dataRows As ArrayList
    '外部からくる処理データもろもろ
    Private sortState As New RosterState
#End Region
#Region "処理"
    ''' <summary>
    ''' コントロール初期化関数
    ''' </summary>
    Private Sub InitializeDefaults()
        '制御系
        state.RowPixelHeight = 20         '1行の幅を20にする
        ' 21 rows with one header row leave 20 data rows; at 20 px each the control is 420 px tall
        ' once the data overflows.
        state.RequestedRows = 21          '表示行数を21にする
        state.HeaderRows = 1          '項目部分1行にする
        state.CheckEnabledValue = False      '登録はなし
        '文字関連
        state.CellBackColorValue = Color.Gold
        state.HeaderFontSizeValue = 12         '項目文字フォントサイズ12
        state.HeaderTextColorValue = Color.White
        state.ValueFontSizeValue = 12         '行文字フォントサイズ12
        state.SortOnClickValue = True       '色で選択を表現する
        state.MultiSelectValue = False      '初期値でクリックした場合は選択表示にしない
        '外片系
        state.BaseImageStyle.BaseKeyColorValue = Color.Black        'BackSelect
        state.BaseImageStyle.BaseToleranceValue = 50                 'BackSelectAlpha
        'コントロール関連
        state.GridLineStyle.HeaderLineColorValue = Color.Gold         'LineColor
        state.GridLineStyle.LineWidth = 1                  'LineWidth
        state.GridLineStyle.LineColor = Color.White        'LineLightColor
        state.GridLineStyle.BorderColorValue = Color.Black        'LineShadowColor
        state.GraphStyle.GraphKeyColorValue = Color.SeaGreen     'ColorGraph
        state.GraphStyle.GraphToleranceValue = 50                 'ColorGraphAlpha
        state.ScrollBarStyle.ScrollStepValue = 1                  'スクロール1クリック移動量を1にする
        state.ScrollBarStyle.ScrollBarWidthValue = 20                 'スクロールの横幅
        state.ScrollBarStyle.BorderWidth = 1
        state.ScrollBarStyle.BorderColor = Color.Gold         'スクロール枠線色
    End Sub
#End Region
#Region "プロパティ"
    ''' <summary>
    ''' Swapping this RosterState changes what the next header-click sort and the next LoadGrid
    ''' reset act on.
    ''' </summary>
    Public Property Sorter() As RosterState
        Get
            Return sortState
        End Get
        Set(ByVal value As RosterState)
            sortState = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a new bitmap, the caller's to dispose, with the grid picture and the thumb drawn
    ''' where they appear on screen.
    ''' </summary>
    Public ReadOnly Property RenderedImage() As Bitmap
        Get
            Dim bmp As New Bitmap(DisplayBox.ClientSize.Width, DisplayBox.ClientSize.Height)    '画像サイズを作る準備と描画先領域
            Dim gp As Graphics = Graphics.FromImage(bmp)

            Try
                ' The source rectangle is the output size, so the grid picture is copied 1:1 from
                ' its top-left corner.
                gp.DrawImage(DisplayBox.Image, 0, 0, New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)         'Point(0,0)がbmp.Top,Leftに当たる
                ' The thumb is a child of DisplayBox, so its Location is already in the same
                ' coordinates as the grid picture.
                If ScrollBarBox.Visible = True AndAlso ScrollBarBox.Image IsNot Nothing Then
                    gp.DrawImage(ScrollBarBox.Image, ScrollBarBox.Location.X, ScrollBarBox.Location.Y, New Rectangle(0, 0, ScrollBarBox.ClientSize.Width, Me.ScrollBarBox.ClientSize.Height), GraphicsUnit.Pixel)
                End If
            Finally
                If Not gp Is Nothing Then
                    gp.Dispose()
                End If
            End Try
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' ボーダーの配色プロパティ（線の色）
    ''' </summary>
    Public Property GridLineColor() As Color
        Get
            Return state.GridLineStyle.LineColor
        End Get
        Set(ByVal Value As Color)
            ' Read by DrawFrame and DrawHeader, which run only inside LoadGrid.
            state.GridLineStyle.LineColor = Value
        End Set
    End Property
    ''' <summary>
    ''' ボーダーの配色プロパティ（線の影の色）
    ''' </summary>
    Public Property GridBorderColor() As Color
        Get
            Return state.GridLineStyle.BorderColorValue
        End Get
        Set(ByVal Value As Color)
            state.GridLineStyle.BorderColorValue = Value
        End Set
    End Property
    ''' <summary>
    ''' スクロールバーの幅(縦)のプロパティ
    ''' </summary>
    Public Property ScrollBarWidth() As Integer
        Get
            Return state.ScrollBarStyle.ScrollBarWidthValue
        End Get
        Set(ByVal Value As Integer)
            ' Adds to the control width and sets the thumb width at the next LoadGrid; the thumb
            ' is this width less twice the border width.
            state.ScrollBarStyle.ScrollBarWidthValue = Value
        End Set
    End Property
    ''' <summary>
    ''' スクロールバーの幅(線)のプロパティ
    ''' </summary>
    Public Property ScrollBorderWidth() As Integer
        Get
            Return state.ScrollBarStyle.BorderWidth
        End Get
        Set(ByVal Value As Integer)
            ' Used for the track border pen, to inset the thumb on each side and to shorten
            ' TrackHeight at both ends.
            state.ScrollBarStyle.BorderWidth = Value
        End Set
    End Property
    ''' <summary>
    ''' スクロールバーの1クリック当たりの移動量
    ''' </summary>
    Public Property ScrollStep() As Integer
        Get
            Return state.ScrollBarStyle.ScrollStepValue
        End Get
        Set(ByVal Value As Integer)
            ' Read on every wheel notch.
            state.ScrollBarStyle.ScrollStepValue = Value
        End Set
    End Property
    Public Property ScrollBorderColor() As Color
        Get
            Return state.ScrollBarStyle.BorderColor
        End Get
        Set(ByVal Value As Color)
            state.ScrollBarStyle.BorderColor = Value
        End Set
    End Property
    ''' <summary>
    ''' 表示する行数
    ''' </summary>
    Public Property VisibleRows() As Integer
        Get
            Return state.RequestedRows
        End Get
        Set(ByVal Value As Integer)
            ' Counts header rows too: 21 gives 20 data rows with one header row.
            state.RequestedRows = Value
        End Set
    End Property
    ''' <summary>
    ''' 1行の高さ量
    ''' </summary>
    Public Property RowHeight() As Integer
        Get
            Return state.RowPixelHeight
        End Get
        Set(ByVal Value As Integer)
            ' Every y position comes from this height, so changing it needs a LoadGrid to redraw
            ' the frame and resize the control.
            state.RowPixelHeight = Value
        End Set
    End Property
    ''' <summary>
    ''' 複数チェックを許可するかどうか
    ''' </summary>
    Public Property CheckEnabled() As Boolean
        Get
            Return state.CheckEnabledValue
        End Get
        Set(ByVal Value As Boolean)
            ' False keeps at most one checked record, tracked by CheckedRowIndex; true lets each
            ' row toggle on its own.
            state.CheckEnabledValue = Value
        End Set
    End Property
    ''' <summary>
    ''' 項目のフォントサイズ
    ''' </summary>
    Public Property HeaderFontSize() As Integer
        Get
            Return state.HeaderFontSizeValue
        End Get
        Set(ByVal Value As Integer)
            ' Used by DrawHeader during LoadGrid.
            state.HeaderFontSizeValue = Value
        End Set
    End Property
    ''' <summary>
    ''' 行のフォントサイズ
    ''' </summary>
    Public Property ValueFontSize() As Integer
        Get
            Return state.ValueFontSizeValue
        End Get
        Set(ByVal Value As Integer)
            ' Read on each DrawCellText call, so the next row repaint uses the new size.
            state.ValueFontSizeValue = Value
        End Set
    End Property
    ''' <summary>
    ''' 項目の色
    ''' </summary>
    Public Property HeaderTextColor() As Color
        Get
            Return state.HeaderTextColorValue
        End Get
        Set(ByVal Value As Color)
            state.HeaderTextColorValue = Value
        End Set
    End Property
    ''' <summary>
    ''' 行の色
    ''' </summary>
    Public Property CellBackColor() As Color
        Get
            Return state.CellBackColorValue
        End Get
        Set(ByVal Value As Color)
            ' Used as the text color of cells whose record color is "0".
            state.CellBackColorValue = Value
        End Set
    End Property
    ''' <summary>
    ''' 行色で選択するかどうか
    ''' </summary>
    Public Property SortOnClick() As Boolean
        Get
            Return state.SortOnClickValue
        End Get
        Set(ByVal Value As Boolean)
            ' When false, clicks on the header row do nothing.
            state.SortOnClickValue = Value
        End Set
    End Property
    ''' <summary>
    ''' スクロールバーの背景色
    ''' </summary>
    Public Property ScrollBarFillColor() As Color
        Get
            Return state.ScrollBarState.ScrollBarBackColor
        End Get
        Set(ByVal Value As Color)
            ' Used only while no thumb image has been set.
            state.ScrollBarState.ScrollBarBackColor = Value
        End Set
    End Property
    ''' <summary>
    ''' スクロールの背景
    ''' </summary>
    ''' <param name="Value"></param>
    Public Sub SetScrollBarImage(ByRef Value As Bitmap)
        ' Only the reference is stored; it is drawn into the thumb at the next DrawScrollBar.
        state.ScrollBarState.ScrollBarImage = Value
    End Sub
    ''' <summary>
    ''' アルファ値のプロパティ
    ''' </summary>
    Public Property BaseTransparency() As Integer
        Get
            Return state.BaseImageStyle.BaseToleranceValue
        End Get
        Set(ByVal Value As Integer)
            ' Passed as the tolerance argument when BaseBitmap is built.
            state.BaseImageStyle.BaseToleranceValue = Value
        End Set
    End Property
    ''' <summary>
    ''' グラフの配色
    ''' </summary>
    Public Property GraphKeyColor() As Color
        Get
            Return state.GraphStyle.GraphKeyColorValue
        End Get
        Set(ByVal Value As Color)
            ' Key color for building GraphBitmap at LoadGrid, with GraphTolerance as its
            ' tolerance.
            state.GraphStyle.GraphKeyColorValue = Value
        End Set
    End Property
    Public Property GraphTolerance() As Integer
        Get
            Return state.GraphStyle.GraphToleranceValue
        End Get
        Set(ByVal Value As Integer)
            state.GraphStyle.GraphToleranceValue = Value
        End Set
    End Property
    ''' <summary>
    ''' 選択色
    ''' </summary>
    Public Property BaseKeyColor() As Color
        Get
            Return state.BaseImageStyle.BaseKeyColorValue
        End Get
        Set(value As Color)
            state.BaseImageStyle.BaseKeyColorValue = value
        End Set
    End Property
    ''' <summary>
    ''' ボーダーの配色プロパティ（線の色）
    ''' </summary>
    Public Property HeaderLineColor() As Color
        Get
            Return state.GridLineStyle.HeaderLineColorValue
        End Get
        Set(value As Color)
            state.GridLineStyle.HeaderLineColorValue = value
        End Set
    End Property
    ''' <summary>
    ''' ボーダーの配色プロパティ（線の太さ）
    ''' </summary>
    Public Property GridLineWidth() As Integer
        Get
            Return state.GridLineStyle.LineWidth
        End Get
        Set(value As Integer)
            ' At 0 DrawFrame draws no lines; HighlightRow also uses this value as the outline's x
            ' and y inset.
            state.GridLineStyle.LineWidth = value
        End Set
    End Property
    ''' <summary>
    ''' クリック時に選択色を表示するかどうか
    ''' </summary>
    Public Property MultiSelect() As Boolean
        Get
            Return state.MultiSelectValue
        End Get
        Set(value As Boolean)
            ' Changes whether edits move the highlight and whether mouse down raises RowTargeted.
            state.MultiSelectValue = value
        End Set
    End Property
#End Region
#Region "コンストラクタ"
    ''' <summary>
    ''' This constructor applies InitializeDefaults and leaves BaseImage as Nothing until it is
    ''' assigned.
    ''' </summary>
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
        ' ScrollBarBox becomes a child of DisplayBox, so its Location is in DisplayBox
        ' coordinates, the same ones DrawScrollBar computes and RenderedImage draws with.
        Me.DisplayBox.Controls.Add(ScrollBarBox) 'スクロール用パネルを親paneに
        Call InitializeDefaults()      '初期化処理

    End Sub
    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="Location"></param>
    Public Sub New(ByVal Location As Point, ByRef Target As Bitmap, Optional ByVal LogUse As Boolean = False)
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        logEnabled = LogUse
        If logEnabled Then
            ' Writes a timestamped start line, then one line per setup step.
            Screens.Archive.AppendLog(logPath, Now.ToString("yyyy\/MM\/dd HH\:mm\:ss") & " LoggingStart")
            Screens.Archive.AppendLog(logPath, "New")
        End If
        ' Set before LoadGrid, which passes Location on to Helpers.OverlayImageWithColorMatrix
        ' with the base image.
        Me.Location = Location
        ' Only the reference is kept; LoadGrid reads the base image each time it runs.
        state.BaseImage = Target             'ここでベース画像を持つ
        Me.DisplayBox.Controls.Add(ScrollBarBox) 'スクロール用パネルを親paneに
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "Init")
        End If
        Call InitializeDefaults()      '初期化処理
        ' Lets DisplayBox accept drops.
        DisplayBox.AllowDrop = True
    End Sub
#End Region
#Region "メソッド"
    ''' <summary>
    ''' Inner rectangle of a data cell, 1 px inside its grid lines. Row is a screen row counted from
    ''' below the header, not a data index, so callers subtract ScrollPosition first. Example:
    ''' RowPixelHeight 20, one header row, Row 2, column edge 100 and width 80 give (101, 61, 78,
    ''' 18).
    ''' </summary>
    Private Function GetCellRect(ByVal Row As Integer, ByVal Col As Integer) As Rectangle
        Dim rect As Rectangle
        Dim header As ColumnHeader
        rect = New Rectangle
        rect.Location = New Point(state.ColumnEdges(Col) + 1, (Row + state.HeaderRows) * state.RowPixelHeight + 1)
        header = headerItems.Item("header" & CStr(Col + 1))
        rect.Size = New Size(header.Width - 2, state.RowPixelHeight - 2)
        Return (rect)
    End Function
    ''' <summary>
    ''' Lays out and redraws the whole grid for a new header collection and data list, which are
    ''' kept by reference rather than copied. Scroll, hover, highlight and check state are reset,
    ''' and ResetRow false keeps the current sort columns. Call it again after changing layout
    ''' properties or when the data length changes.
    ''' </summary>
    Public Sub LoadGrid(ByRef Item As Collection, ByRef Data As ArrayList, Optional ByVal ResetRow As Boolean = True)
        Dim G As Graphics
        'コレクションに登録されている表幅の総和の分だけ横幅作成
        '項目数は行ごとに一致していると思われるので、Collectionエントリー数分で作成
        headerItems = Item
        dataRows = Data
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "GridInit")
        End If
        '情報を得る
        state.LastRowIndex = dataRows.Count - 1                   '(表示対象)行数
        state.LastColumnIndex = headerItems.Count - 1                   '項目数
        state.ViewFirstRow = 0
        state.ViewFirstColumn = 0
        state.CheckedRowIndex = -1                           '選択しているデフォルトの行
        state.HoverRow = -1
        state.ScrollPosition = 0
        state.LastScrollPosition = 0
        state.HighlightedRow = -1
        state.HasCheckColumn = False
        If Me.Visible = False Then
            Me.Visible = True
        End If
        ' Shown rows are the requested count, or header plus all records when that is fewer. With
        ' 21 requested and one header row, 10 records give 11 rows and no scrollbar, exactly 20
        ' give 21 rows and no scrollbar, and 30 give 21 rows and a scrollbar.
        If state.RequestedRows > state.LastRowIndex + state.HeaderRows + 1 Then            '表示行が規定行以下
            state.VisibleRowCount = state.LastRowIndex + state.HeaderRows + 1                '真の表示行数=先頭の行+全データ
            ScrollBarBox.Visible = False                          'スクロールはなし
        Else
            state.VisibleRowCount = state.RequestedRows                         '真の表示行数規定
            If state.VisibleRowCount < state.LastRowIndex + state.HeaderRows + 1 Then
                ScrollBarBox.Visible = True                          'スクロールを動かしてあげる
            Else
                ScrollBarBox.Visible = False                          'スクロールバーなし
            End If
        End If
        '幅の計算
        state.ColumnCount = -1                 '先頭列から計算するため - 一つから始める
        state.GridWidth = 0
        ' Sized for every header, so ColumnEdges(col) is valid even when a Memo column stops the
        ' loop early.
        ReDim state.ColumnEdges(0 To state.LastColumnIndex + 1)
        state.ColumnEdges(0) = 0
        'データの横幅を計算
        For col As Integer = 1 To headerItems.Count
            Dim header As ColumnHeader
            header = headerItems.Item("header" & CStr(col))
            If header.Kind = ColumnHeader.ColumnKind.Memo Then            'メモ欄はID検索するので表示しない
                Exit For
            End If
            state.ColumnCount += 1      '使用列数を計算する
            state.GridWidth += header.Width      '横幅を加算する
            state.ColumnEdges(col) = state.GridWidth
            ' If more than one Check column is displayed, the last one becomes CheckColumn.
            If header.Kind = ColumnHeader.ColumnKind.Check Then
                state.HasCheckColumn = True
                state.CheckColumn = state.ColumnCount
            End If
        Next
        'コントロールの大きさ設定（項目行分の高さプラス
        If ScrollBarBox.Visible = True Then
            Me.Size = New Size(state.GridWidth + state.ScrollBarStyle.ScrollBarWidthValue, state.VisibleRowCount * state.RowPixelHeight)      'スクロールがあるときのサイズ
        Else
            Me.Size = New Size(state.GridWidth, state.VisibleRowCount * state.RowPixelHeight)                   'スクロールがないときのサイズ
        End If
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "SizeInit")          'ログ
        End If
        ' The old picture is disposed only after DisplayBox holds the new one.
        Dim oldDisplay As Image = DisplayBox.Image
        DisplayBox.Image = New Bitmap(Me.Size.Width, Me.Size.Height)                                                   '大きさに依拠した枠
        If oldDisplay IsNot Nothing Then
            oldDisplay.Dispose()
        End If
        If state.BaseImageStyle.BaseBitmap IsNot Nothing Then
            state.BaseImageStyle.BaseBitmap.Dispose()
        End If
        ' Both tinted bitmaps are rebuilt at the control's current size, so a resize changes their
        ' size too.
        state.BaseImageStyle.BaseBitmap = New Bitmap(Me.Width, Me.Height)
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "BaseTruns")          'ログ
        End If
        Call Helpers.OverlayImageWithColorMatrix(state.BaseImage, state.BaseImageStyle.BaseBitmap, Me.Location, Me.Size, state.BaseImageStyle.BaseKeyColorValue, state.BaseImageStyle.BaseToleranceValue)        'ベース画像をセット
        '選択色用ベース画像を取得
        If state.GraphStyle.GraphBitmap IsNot Nothing Then
            state.GraphStyle.GraphBitmap.Dispose()
        End If
        state.GraphStyle.GraphBitmap = New Bitmap(Me.Width, Me.Height)
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "GraphTruns")          'ログ
        End If
        Call Helpers.OverlayImageWithColorMatrix(state.BaseImage, state.GraphStyle.GraphBitmap, Me.Location, Me.Size, state.GraphStyle.GraphKeyColorValue, state.GraphStyle.GraphToleranceValue)        'ベース画像をセット
        '１行目が選択にある場合すること
        If state.CheckEnabledValue = False AndAlso state.HasCheckColumn Then
            Dim index As Integer = 0
            For Each rowItem As CaptainRecord In dataRows
                If rowItem.GetText(state.CheckColumn) = "1" Then
                    state.CheckedRowIndex = index
                    Exit For
                End If
                index = index + 1
            Next
        End If
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "SortInit")
        End If
        'データのソートを行う（先頭行のみ変化がないため
        If ResetRow Then
            sortState.ClearSortColumns()
        End If
        '枠の描画
        G = Graphics.FromImage(state.BaseImageStyle.BaseBitmap)   '描画元をdataImageに設置
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "DrawFrame")
        End If
        Call DrawFrame(G)     '枠を描く
        'ヘッダー作る
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "DrawHeader")
        End If
        Call DrawHeader(G)                 '項目作る
        'スクロールバーの初期設定
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "DrawScroll")
        End If
        Call DrawScrollBar(G)
        '使用したら破棄をすること　ちらつきのため
        G.Dispose()
        'Dispへの描画
        Dim G2 As Graphics = Graphics.FromImage(DisplayBox.Image)
        ' The whole prepared background is copied 1:1 onto the display before rows are drawn.
        G2.DrawImage(state.BaseImageStyle.BaseBitmap, 0, 0, New Rectangle(0, 0, Me.Width, Me.Height), GraphicsUnit.Pixel)
        G2.Dispose()
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "DrawGrid")
        End If
        ' Paints from the first screen row under the header, starting at record 0; with one header
        ' row the second argument, VisibleRowCount - 1, is the last screen row.
        Call DrawRows(state.HeaderRows, state.VisibleRowCount - state.HeaderRows, 0)            'ここでボーダー色追加
        '最後に実行する
        Me.Visible = True
    End Sub
    ''' <summary>
    ''' 文字列描画処理
    ''' </summary>
    ''' <param name="G"></param>
    ''' <param name="areaF"></param>
    ''' <param name="Drow"></param>
    ''' <param name="color"></param>
    ''' <param name="Align"></param>
    Private Sub DrawCellText(ByRef G As Graphics, ByRef areaF As RectangleF, ByVal Drow As String, ByVal color As Color, ByRef Align As StringAlignment)
        ' Cell text size is taken from ValueFontSizeValue. DrawHeader uses HeaderFontSizeValue for
        ' the header.
        Dim FT As New Font(Me.Font.Name, CSng(state.ValueFontSizeValue))
        Dim brash As New SolidBrush(color)
        Dim SF As New StringFormat()
        SF.Alignment = Align
        ' Text is centered vertically in the cell; horizontal placement comes from the caller's
        ' alignment.
        SF.LineAlignment = StringAlignment.Center
        G.DrawString(Drow, FT, brash, areaF, SF)
        FT.Dispose()
        brash.Dispose()
        SF.Dispose()
    End Sub
    ''' <summary>
    ''' 対象列をチェック状態で描く
    ''' </summary>
    Private Sub DrawCheckOn(ByRef G As Graphics, ByRef pImage As Bitmap, ByRef drawRect As Rectangle)
        ' The check picture is a vertical strip of two states, the top half for unchecked and the
        ' bottom half for checked. It is centered in the cell at half the picture height: a 16x32
        ' picture in cell (101, 61, 78, 18) lands at (132, 62) with size 16x16.
        Dim rect As Rectangle
        Dim rxxt As Rectangle
        'calcimage
        rect = New Rectangle(drawRect.Left + Fix((drawRect.Width - pImage.Width) / 2), drawRect.Top + Fix(((drawRect.Height - pImage.Height \ 2) / 2)), pImage.Width, pImage.Height \ 2)
        '非選択時
        G.DrawImage(state.BaseImageStyle.BaseBitmap, rect.Left, rect.Top, rect, GraphicsUnit.Pixel)
        ' Source rectangle for the lower, checked half of the strip.
        rxxt = New Rectangle(0, Fix(pImage.Height / 2), pImage.Width, Fix(pImage.Height / 2))
        '選択時
        G.DrawImage(pImage, rect.Left, rect.Top, rxxt, GraphicsUnit.Pixel)
    End Sub
    ''' <summary>
    ''' 対象列を非チェック状態で描く
    ''' </summary>
    ''' <param name="G"></param>
    ''' <param name="pImage"></param>
    ''' <param name="drawRect"></param>
    Private Sub DrawCheckOff(ByRef G As Graphics, ByRef pImage As Bitmap, ByRef drawRect As Rectangle)
        Dim rect As Rectangle
        Dim rxxt As Rectangle
        'calcrect
        rect = New Rectangle(drawRect.Left + Fix((drawRect.Width - pImage.Width) / 2), drawRect.Top + Fix(((drawRect.Height - pImage.Height \ 2) / 2)), pImage.Width, Fix(pImage.Height / 2))
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "RectLeft=" & CStr(rect.Left) & " RectTop=" & CStr(rect.Top) & " RectWidth=" & CStr(rect.Width) & " RectHeight=" & CStr(rect.Height))
            Screens.Archive.AppendLog(logPath, "BaseImage=" & CStr(IsNothing(state.BaseImageStyle.BaseBitmap)))
        End If
        G.DrawImage(state.BaseImageStyle.BaseBitmap, rect.Left, rect.Top, rect, GraphicsUnit.Pixel)
        rxxt = New Rectangle(0, 0, pImage.Width, pImage.Height \ 2)
        If logEnabled Then
            Screens.Archive.AppendLog(logPath, "ImageRectLeft=" & CStr(rxxt.Left) & " ImageRectTop=" & CStr(rxxt.Top) & " ImageRectWidth=" & CStr(rxxt.Width) & " ImageRectHeight=" & CStr(rxxt.Height))
            Screens.Archive.AppendLog(logPath, "pImage=" & CStr(IsNothing(pImage)))
        End If
        G.DrawImage(pImage, rect.Left, rect.Top, rxxt, GraphicsUnit.Pixel)
    End Sub
    ''' <summary>
    ''' Repaints screen rows starting at NextRowHigh with records starting at data index Rows.
    ''' NextRowLow - NextRowHigh + 1 rows are drawn, so single-row callers pass the same screen row
    ''' twice, and a full repaint passes the header count and VisibleRowCount - HeaderRows. The band
    ''' is first restored from BaseBitmap, which wipes old text, bars and the highlight outline,
    ''' then each column is drawn by kind.
    ''' </summary>
    Private Sub DrawRows(ByVal NextRowHigh As Integer, ByVal NextRowLow As Integer, ByVal Rows As Integer)
        '指定範囲を差し替える
        '   1.ベースの色を敷く
        '   2.1行ごとに描画
        Dim G As Graphics = Graphics.FromImage(Me.DisplayBox.Image)             '表示対象に作成
        Dim basePrint As Rectangle
        ' A start row above the top, as when a highlighted row has scrolled off, or an end past
        ' the last shown row, returns without drawing.
        If NextRowHigh < 0 Then
            G.Dispose()
            Exit Sub
        End If
        If NextRowLow > state.VisibleRowCount Then
            G.Dispose()
            Exit Sub
        End If
        ' The band height covers the same rows the loop will draw; for a full repaint with 21 rows
        ' of 20 px and one header row it is 400 px, starting at y 20.
        Dim Source As Rectangle = New Rectangle(0, NextRowHigh * state.RowPixelHeight, state.GridWidth, (NextRowLow - NextRowHigh + 1) * state.RowPixelHeight)
        G.DrawImage(state.BaseImageStyle.BaseBitmap, 0, NextRowHigh * state.RowPixelHeight, Source, GraphicsUnit.Pixel)
        Dim range As Rectangle
        Dim rangeX As Rectangle
        Dim barWidth As Integer
        Dim ImageBase As Integer = 0
        Dim header As ColumnHeader
        Dim R1 As Integer = 0
        ' Records before index Rows are skipped by counting ImageBase; R1 counts rows drawn, and
        ' the loop exits once the band is full. Example: Rows 5 for a 20-row band skips records 0
        ' to 4 and draws 5 to 24 on screen rows 1 to 20.
        For Each record As CaptainRecord In dataRows           '登録行数回
            '1行ごとに作成
            If ImageBase >= Rows AndAlso R1 <= NextRowLow - NextRowHigh Then            '指定値がイメージになるまで前に回す
                For col As Integer = 0 To state.ColumnCount
                    header = headerItems("header" & CStr(col + 1))        'Typeはこれに依存
                    ' Screen row for GetCellRect, which adds the header rows back.
                    basePrint = GetCellRect(NextRowHigh + R1 - state.HeaderRows, col)
                    Select Case header.Kind
                        '各列ごと
                        Case ColumnHeader.ColumnKind.Check            'チェック
                            If logEnabled Then
                                Screens.Archive.AppendLog(logPath, "GridCheck")
                            End If
                            ' Only the text "0" draws unchecked; any other text, empty included,
                            ' draws checked.
                            If record.GetText(col) = "0" Then
                                Call DrawCheckOff(G, header.GetPicture(), basePrint)
                            Else
                                Call DrawCheckOn(G, header.GetPicture(), basePrint)
                            End If
                        Case ColumnHeader.ColumnKind.Image  '画像
                            If logEnabled Then
                                Screens.Archive.AppendLog(logPath, "GridImage")
                            End If
                            Dim Sizefix As Integer
                            Dim pointFix As Point
                            Dim loo As Size
                            Dim xx As Integer
                            Dim posX As Integer
                            ' The column image is a vertical strip of Frames equal frames, and the
                            ' cell value picks the frame. Example: a 160 px strip with Frames 10
                            ' gives 16 px frames, so value 3 starts at y 48.
                            Sizefix = header.GetPicture().Height / header.Frames
                            pointFix = New Point(0, Sizefix * record(col))
                            range.Location = pointFix
                            loo = New Size(header.GetPicture().Width, Sizefix)
                            range.Size = loo
                            ' The frame is centered vertically, and a frame taller than the cell
                            ' is drawn from the cell top instead; a 16 px frame in an 18 px cell
                            ' gets offset 1.
                            xx = (basePrint.Height - Sizefix) / 2           '指定高さより出ている場合はそのまま
                            If xx < 0 Then xx = 0
                            '位置設定
                            If header.ImageAlign = StringAlignment.Near Then
                                posX = basePrint.Left
                            ElseIf header.ImageAlign = StringAlignment.Center Then
                                posX = basePrint.Left + (basePrint.Width - header.GetPicture().Width) / 2
                                If posX < basePrint.Left Then
                                    posX = basePrint.Left
                                End If
                            Else
                                posX = basePrint.Left + basePrint.Width - header.GetPicture().Width
                            End If
                            G.DrawImage(header.GetPicture(), posX, basePrint.Top + xx, range, GraphicsUnit.Pixel)
                        Case ColumnHeader.ColumnKind.Graph      'ゲージ
                            If logEnabled Then
                                Screens.Archive.AppendLog(logPath, "GridGraph")
                            End If
                            '位置情報
                            rangeX.Location = basePrint.Location
                            '幅は全長に対する%
                            barWidth = basePrint.Width * record(col) / (header.Frames - header.GaugeMin)
                            If barWidth > basePrint.Width Then
                                barWidth = basePrint.Width
                            ElseIf barWidth < 0 Then
                                barWidth = 0
                            End If
                            '高さ合わせ
                            rangeX.Size = New Size(barWidth, basePrint.Height)
                            ' The bar is the GraphBitmap slice at the cell's own position, so it
                            ' shows the tinted version of the background behind it.
                            G.DrawImage(state.GraphStyle.GraphBitmap, rangeX.Left, rangeX.Top, rangeX, GraphicsUnit.Pixel)
                    End Select

                    ' The second pass draws text: over the whole cell for Text and Graph columns,
                    ' so a gauge gets its label on top of the bar, and beside the picture for
                    ' Image columns.
                    Select Case header.Kind
                        Case ColumnHeader.ColumnKind.Text, ColumnHeader.ColumnKind.Graph
                            If logEnabled Then
                                Screens.Archive.AppendLog(logPath, "GridText=" & record.GetText(col))
                            End If
                            ' An empty text skips only this column; Continue For moves on to the
                            ' next column.
                            If record.GetText(col) = "" Then Continue For
                            'テキストを入れる時は文字列の位置に依存
                            'カラーの設定
                            Dim IM As RectangleF = basePrint
                            Dim calc As Color
                            ' Color "0" means the default cell text color; anything else is read
                            ' as hex digits behind "#", so "FF0000" gives red.
                            If record.GetColor(col) = "0" Then
                                calc = state.CellBackColorValue
                            Else
                                If logEnabled Then
                                    Screens.Archive.AppendLog(logPath, "ColorTranslator=" & record.GetColor(col))
                                End If
                                calc = ColorTranslator.FromHtml("#" & record.GetColor(col))
                            End If
                            DrawCellText(G, IM, record.GetText(col), calc, header.TextAlign)
                        Case ColumnHeader.ColumnKind.Image
                            If record.GetText(col) <> "" Then
                                Dim IM As RectangleF
                                '位置の移設
                                If header.ImageAlign = StringAlignment.Center Then
                                    IM = basePrint
                                ElseIf header.ImageAlign = StringAlignment.Near Then        '左
                                    Dim PP As New Point(basePrint.Left + range.Width, basePrint.Top)
                                    Dim SS As New Size(basePrint.Width - range.Width, basePrint.Height)
                                    IM.Location = PP
                                    IM.Size = SS
                                ElseIf header.ImageAlign = StringAlignment.Far Then
                                    Dim PP As New Point(basePrint.Left, basePrint.Top)
                                    Dim SS As New Size(basePrint.Width - range.Width, basePrint.Height)
                                    IM.Location = PP
                                    IM.Size = SS

                                End If
                                Dim calc As Color
                                If record.GetColor(col) = "0" Then
                                    calc = state.CellBackColorValue
                                Else
                                    calc = ColorTranslator.FromHtml("#" & record.GetColor(col))
                                End If
                                DrawCellText(G, IM, record.GetText(col), calc, header.TextAlign)
                            End If
                    End Select

                Next
                R1 += 1
            ElseIf R1 > NextRowLow - NextRowHigh Then
                Exit For
            End If
            ImageBase += 1
        Next
        ' Changing the bitmap's pixels does not update the PictureBox by itself, so it is
        ' refreshed here.
        DisplayBox.Refresh()
        G.Dispose()
    End Sub
    ''' <summary>
    ''' Draws the track border into G, sizes and places the thumb, and sets ScrollRatio, TrackHeight
    ''' and ScrollOffset, which the wheel and drag handlers rely on. While the thumb is hidden it
    ''' returns at once and leaves those values as they were.
    ''' </summary>
    Private Sub DrawScrollBar(ByRef G As Graphics)
        Dim Base As Pen
        Dim Rect As Rectangle
        If ScrollBarBox.Visible = False Then
            Exit Sub           '見せない場合は表示しない
        End If
        Base = New Pen(state.ScrollBarStyle.BorderColor, CSng(state.ScrollBarStyle.BorderWidth))
        ' Track rectangle right of the grid, from the header bottom down through the data rows,
        ' one pixel smaller in each direction so DrawRectangle stays inside.
        Rect = New Rectangle(state.GridWidth, state.HeaderRows * state.RowPixelHeight, state.ScrollBarStyle.ScrollBarWidthValue - 1, (state.VisibleRowCount - state.HeaderRows) * state.RowPixelHeight - 1)
        G.DrawRectangle(Base, Rect)
        Base.Dispose()
        'スクロールの長さが全体の行数に対する割合(h) * 全体の行数 = 実際の高さ
        'スクロールの初期位置は先頭行に対応している（１行目の描画に依拠）
        Dim rat As Single
        ' Share of records visible: 20 data rows of 80 records give 0.25.
        rat = (state.VisibleRowCount - state.HeaderRows) / (state.LastRowIndex + 1)     '全体に対する比
        With ScrollBarBox
            ' The thumb sits inside the border on the left and top.
            .Location = New Point(state.GridWidth + state.ScrollBarStyle.BorderWidth, state.HeaderRows * state.RowPixelHeight + state.ScrollBarStyle.BorderWidth) 'スクロールの回りに線を描く
            ' Thumb length is the track height times that share, at least 10 px. With a 399 px
            ' track and 0.25 the thumb is 100 px and ScrollRatio is (399 - 100) / (80 - 20 + 1),
            ' about 4.9 px per row. With 1000 records the length would be under 8 px, so it
            ' becomes 10 and the ratio is 389 / 997.
            If Rect.Height * rat < 10 Then
                ScrollBarBox.Size = New Size(state.ScrollBarStyle.ScrollBarWidthValue - state.ScrollBarStyle.BorderWidth * 2, 10)          'バーの長さの幅を長くする
                '動かせるバーが10以下なので少なくともクリックでスクロールができるだけのバーを出しておく
                state.ScrollRatio = (Rect.Height - ScrollBarBox.Height) / (state.LastRowIndex - 2)     'rowをひとつでも表示範囲に入れたい
            Else
                ScrollBarBox.Size = New Size(state.ScrollBarStyle.ScrollBarWidthValue - state.ScrollBarStyle.BorderWidth * 2, Rect.Height * rat)
                state.ScrollRatio = (Rect.Height - ScrollBarBox.Height) / ((state.LastRowIndex + 1) - (state.VisibleRowCount - state.HeaderRows) + 1)    'rowをひとつでも表示範囲に入れたい
            End If
        End With
        'バックグラウンドは調整をして画像サイズに置き換える
        If state.ScrollBarState.ScrollBarImage Is Nothing Then
            ScrollBarBox.BackColor = state.ScrollBarState.ScrollBarBackColor
        Else
            Dim bmp As New Bitmap(ScrollBarBox.Width, ScrollBarBox.Height)    '画像サイズを作る準備
            Dim oldThumb As Image = ScrollBarBox.Image
            ScrollBarBox.Image = bmp                                 '画像をセット
            If oldThumb IsNot Nothing Then
                oldThumb.Dispose()
            End If
            Dim G2 As Graphics = Graphics.FromImage(ScrollBarBox.Image)
            Dim range As New Rectangle(0, 0, ScrollBarBox.Width, ScrollBarBox.Height)
            G2.DrawImage(state.ScrollBarState.ScrollBarImage, 0, 0, range, GraphicsUnit.Pixel)
            G2.Dispose()
        End If

        'ポイントの設定
        state.ScrollBarStyle.TrackHeight = (state.VisibleRowCount - state.HeaderRows) * state.RowPixelHeight - state.ScrollBarStyle.BorderWidth * 2
        state.ScrollBarStyle.ScrollOffset = (state.HeaderRows * state.RowPixelHeight) + state.ScrollBarStyle.BorderWidth
        ScrollBarBox.Refresh()
    End Sub
    ''' <summary>
    ''' Draws the header row into G, one centered caption per displayed column, using the line pens
    ''' and header font settings; nothing when there are no header rows.
    ''' </summary>
    Private Sub DrawHeader(ByRef G As Graphics)
        Dim GPen As Pen
        Dim BPen As Pen
        Dim alBrush As SolidBrush
        Dim itFT As Font
        Dim rang As RectangleF
        Dim FF As StringFormat
        If state.HeaderRows = 0 Then                                'ここでヘッダー項目を追加するかどうかのフラグ
            Exit Sub
        End If
        GPen = New Pen(state.GridLineStyle.LineColor, CSng(state.GridLineStyle.LineWidth))
        BPen = New Pen(state.GridLineStyle.BorderColorValue, CSng(state.GridLineStyle.LineWidth))
        itFT = New Font(Me.Font.Name, CSng(state.HeaderFontSizeValue))
        alBrush = New SolidBrush(state.HeaderTextColorValue)
        FF = New StringFormat
        FF.Alignment = StringAlignment.Center
        FF.LineAlignment = StringAlignment.Center
        'ヘッダーは先頭行に設置
        '横線は0%に設置
        G.DrawLine(GPen, 0, 0, state.GridWidth - 1, 0)
        For zx As Integer = 0 To state.ColumnCount
            G.DrawLine(GPen, state.ColumnEdges(zx), 0, state.ColumnEdges(zx), state.RowPixelHeight)
        Next
        For zs As Integer = 0 To state.ColumnCount
            Dim header As ColumnHeader
            header = headerItems.Item("header" & CStr(zs + 1))
            '影付き枠境
            G.DrawLine(BPen, state.ColumnEdges(zs) + 1, state.RowPixelHeight - 1, state.ColumnEdges(zs) + header.Width - 1, state.RowPixelHeight - 1)
            G.DrawLine(BPen, state.ColumnEdges(zs) + header.Width - 1, 0, state.ColumnEdges(zs) + header.Width - 1, state.RowPixelHeight - 1)
            '文字列描画
            rang.Location = New Point(state.ColumnEdges(zs) + 1, 1)              'X/Y
            rang.Size = New Size(header.Width - 1, state.RowPixelHeight - 1)           'W/H
            'センタリングが一方向にしかできないため描画可能範囲をその列にして文字列は中央にくるようにする
            G.DrawString(header.Caption, itFT, alBrush, rang, FF)
        Next
        'ペンの破棄が必要
        itFT.Dispose()              'Font
        alBrush.Dispose()           'Brush
        FF.Dispose()                '文字位置修正用フォーマット
        GPen.Dispose()              '線描画
        BPen.Dispose()              '影描画
    End Sub
    ''' <summary>
    ''' Draws row lines, column lines and cell shadows for the data area into G; skipped when the
    ''' line width is 0.
    ''' </summary>
    Private Sub DrawFrame(ByRef G As Graphics)
        Dim GPen As Pen
        Dim BPen As Pen
        If state.GridLineStyle.LineWidth = 0 Then
            Exit Sub
        End If
        'LineColor
        GPen = New Pen(state.GridLineStyle.LineColor, CSng(state.GridLineStyle.LineWidth))
        BPen = New Pen(state.GridLineStyle.BorderColorValue, CSng(state.GridLineStyle.LineWidth))
        ' Horizontal lines from the bottom of the header down to the bottom edge of the last shown
        ' row.
        For x As Integer = state.HeaderRows To state.VisibleRowCount
            G.DrawLine(GPen, 0, state.RowPixelHeight * x, state.GridWidth, state.RowPixelHeight * x)
        Next
        '列を読むカラム数分線を引く
        For xx As Integer = 0 To state.ColumnCount
            G.DrawLine(GPen, state.ColumnEdges(xx), 0, state.ColumnEdges(xx), state.RowPixelHeight * state.VisibleRowCount)
        Next
        ' Each data cell gets a shadow inside its bottom and right edges.
        For zs As Integer = state.HeaderRows To state.VisibleRowCount
            For zs2 As Integer = 0 To state.ColumnCount
                Dim header As ColumnHeader
                header = headerItems.Item("header" & CStr(zs2 + 1))
                G.DrawLine(BPen, state.ColumnEdges(zs2) + 1, (zs + 1) * state.RowPixelHeight - 1, state.ColumnEdges(zs2) + header.Width - 1, (zs + 1) * state.RowPixelHeight - 1)
                G.DrawLine(BPen, state.ColumnEdges(zs2) + header.Width - 1, zs * state.RowPixelHeight, state.ColumnEdges(zs2) + header.Width - 1, (zs + 1) * state.RowPixelHeight - 1)
            Next
        Next
        GPen.Dispose()
        BPen.Dispose()
    End Sub
    Public ReadOnly Property CheckedRow() As Integer
        Get
            Return (state.CheckedRowIndex)                 '現在選択されている項目行
        End Get
    End Property
    ''' <summary>
    ''' -1 when the data list is empty.
    ''' </summary>
    Public ReadOnly Property LastRow() As Integer
        Get
            Return (state.LastRowIndex)                 '最終行のインデックス
        End Get
    End Property
    ''' <summary>
    ''' 指定行の列colに値を加算し、列pntから減算する
    ''' </summary>
    ''' <param name="row"></param>
    ''' <param name="col"></param>
    ''' <param name="pnt"></param>
    Default Public WriteOnly Property TransferValue(ByVal row As Integer, ByVal col As Integer, ByVal pnt As Integer) As Object
        Set(value As Object)
            ' Adds value to column col and subtracts it from column pnt of the same record, both
            ' read as integers; col "10", pnt "5" and value 3 become "13" and "2". Any exception,
            ' such as a bad row or non-numeric text, is swallowed; if it comes from pnt, col has
            ' already been changed.
            Try
                Dim record As CaptainRecord
                record = dataRows(row)
                With record
                    .SetText(col, CStr(CInt(.GetText(col)) + value))
                    .SetText(pnt, CStr(CInt(.GetText(pnt)) - value))
                End With
                ' Repaints only when the row lies within ScrollPosition to ScrollPosition plus the
                ' data rows shown; with position 10 and 20 data rows that is 10 through 30.
                If row < state.ScrollPosition OrElse row > state.ScrollPosition + (state.VisibleRowCount - state.HeaderRows) Then
                    Exit Property
                End If
                ' The screen row is row - ScrollPosition + HeaderRows: row 12 at position 10 with
                ' one header row is screen row 3.
                DrawRows(row - state.ScrollPosition + state.HeaderRows, row - state.ScrollPosition + state.HeaderRows, row)
                ' The repaint removes any outline on that row, and with MultiSelect false the
                ' highlight moves to it.
                If state.MultiSelectValue = False Then
                    HighlightRow(row - state.ScrollPosition + state.HeaderRows)
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' データ代入
    ''' </summary>
    ''' <param name="row"></param>
    ''' <param name="col"></param>
    ''' <param name="Datas"></param>
    Public Sub SetCellValue(ByVal row As Integer, ByVal col As Integer, ByVal Datas As String)
        ' Stores the text for one cell and repaints its row if it is on screen, with the same
        ' visibility rule and highlight move as TransferValue; errors are swallowed.
        Try
            Dim record As CaptainRecord
            record = dataRows(row)
            record.SetText(col, Datas)
            If row < state.ScrollPosition OrElse row > state.ScrollPosition + (state.VisibleRowCount - state.HeaderRows) Then
                Exit Sub
            End If
            DrawRows(row - state.ScrollPosition + state.HeaderRows, row - state.ScrollPosition + state.HeaderRows, row)
            If state.MultiSelectValue = False Then
                HighlightRow(row - state.ScrollPosition + state.HeaderRows)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' 代入値を取得するための関数
    ''' </summary>
    ''' <param name="row"></param>
    ''' <param name="col"></param>
    Public Function GetCellValue(ByVal row As Integer, ByVal col As Integer) As String
        ' An out-of-range row, or any other failure, gives an empty string.
        Try
            Dim record As CaptainRecord
            record = dataRows(row)
            Return (record.GetText(col))
        Catch ex As Exception
            Return ("")
        End Try
    End Function
    Public Function GetCellValueByHeader(ByVal row As Integer, ByVal pnt As String) As String
        Dim xx As Integer
        Dim header As ColumnHeader
        ' Headers are searched in collection order, and the first matching caption wins.
        For Each header In headerItems
            If header.Caption = pnt Then
                ' Number is 1-based, so it is turned into a 0-based column. If no header text
                ' matches, xx stays 0 and the first column's value is returned.
                xx = header.Number - 1
                Exit For
            End If
        Next
        Try
            Dim record As CaptainRecord
            record = dataRows(row)
            Return (record.GetText(xx))
        Catch ex As Exception
            Return ("")
        End Try
    End Function
    ''' <summary>
    ''' Negative rows and failed lookups give False; otherwise any check text except "0" counts as
    ''' checked.
    ''' </summary>
    Public Function IsRowChecked(ByVal row As Integer) As Boolean
        Dim St As Boolean = False
        If row >= 0 Then
            Try
                Dim record As CaptainRecord
                record = dataRows(row)
                If record.GetText(state.CheckColumn) = "0" Then
                    Return (False)
                Else
                    Return (True)
                End If
            Catch ex As Exception
                Return (False)
            End Try
        End If
        Return (St)
    End Function
    ''' <summary>
    ''' Sets a check by data index, updating the record and the visible cell. In single-check mode
    ''' the previous check is cleared first and the call toggles: naming the row already checked
    ''' unchecks it, any other row becomes the checked one, and value only chooses which picture is
    ''' drawn. In checkbox mode value is written as "1" or "0". A bad row index is not caught here.
    ''' </summary>
    Public Sub SetRowChecked(ByVal row As Integer, ByVal value As Boolean)
        'チェックボックスのチェックをセットする場合
        Dim record As CaptainRecord
        record = dataRows(row)
        Dim g As Graphics = Graphics.FromImage(Me.DisplayBox.Image)
        Dim header As ColumnHeader
        header = headerItems("header" & CStr(state.CheckColumn + 1))
        If state.CheckEnabledValue = False Then          '一つだけ選択する場合
            '先頭にチェックがある場合はそれを外してあげる
            If state.CheckedRowIndex <> -1 Then
                SetCheckValue(state.CheckedRowIndex, False)
            End If
            ' The old checked cell is redrawn unchecked only when that row is on screen.
            If state.CheckedRowIndex >= state.ScrollPosition AndAlso state.CheckedRowIndex <= state.ScrollPosition + (state.VisibleRowCount - state.HeaderRows) Then
                Dim bp As Rectangle = GetCellRect(state.CheckedRowIndex - state.ScrollPosition, state.CheckColumn)        'fixされたデータの位置に移動して表示
                DrawCheckOff(g, header.GetPicture(), bp)
            End If
            ' Naming the same row again clears CheckedRowIndex, which turns the call into an
            ' uncheck.
            If state.CheckedRowIndex = row Then
                state.CheckedRowIndex = -1
            Else
                record.SetText(state.CheckColumn, "1")
                state.CheckedRowIndex = row
            End If
        Else                                'チェックボックス形式の場合
            If value = True Then
                record.SetText(state.CheckColumn, "1")
            Else
                record.SetText(state.CheckColumn, "0")
            End If
        End If
        ' The new state is drawn only when row falls within the shown data rows.
        If row >= state.ScrollPosition AndAlso row <= state.ScrollPosition + (state.VisibleRowCount - state.HeaderRows - 1) Then   '最下位行と一致する形である
            Dim bp As Rectangle = GetCellRect(row - state.ScrollPosition + state.HeaderRows - 1, state.CheckColumn)  'データのセット
            If value = False Then               '選択解除する場合
                DrawCheckOff(g, header.GetPicture(), bp)
            Else
                DrawCheckOn(g, header.GetPicture(), bp)
            End If
        End If
        g.Dispose()
        DisplayBox.Refresh()
    End Sub
    ''' <summary>
    ''' Writes "1" or "0" into the check column of a record; an invalid row is ignored.
    ''' </summary>
    Private Sub SetCheckValue(ByRef row As Integer, ByVal value As Boolean)
        Dim Con As Integer = 0
        If value = True Then
            Con = 1
        Else
            Con = 0
        End If
        Try
            Dim record As CaptainRecord
            record = dataRows(row)
            record.SetText(state.CheckColumn, CStr(Con))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads a record's check state the same way as IsRowChecked, without the negative-row test;
    ''' failures give False.
    ''' </summary>
    Private Function GetCheckValue(ByRef row As Integer) As Boolean
        Dim Con As Integer = 0
        Try
            Dim record As CaptainRecord
            record = dataRows(row)
            If record.GetText(state.CheckColumn) = "0" Then
                Return (False)
            Else
                Return (True)
            End If
        Catch ex As Exception
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Moves the aqua outline to screen row ByRow. The previous highlighted row is repainted plain
    ''' first when its index is not below the shown range, then a 2 px rectangle spanning the grid
    ''' width is drawn. Example: line width 1, ByRow 3 and row height 20 give a rectangle at y 61
    ''' that is 18 px high.
    ''' </summary>
    Private Sub HighlightRow(ByVal ByRow As Integer)
        ' A highlight above the shown range yields a negative screen row, which DrawRows refuses
        ' by itself.
        If state.HighlightedRow <> -1 AndAlso state.HighlightedRow <= state.ScrollPosition + (state.VisibleRowCount - state.HeaderRows) Then
            DrawRows(state.HighlightedRow - state.ScrollPosition + state.HeaderRows, state.HighlightedRow - state.ScrollPosition + state.HeaderRows, state.HighlightedRow)
        End If
        Dim g As Graphics = Graphics.FromImage(Me.DisplayBox.Image)
        Dim pen As Pen = New Pen(Brushes.Aqua, 2)
        g.DrawRectangle(pen, state.GridLineStyle.LineWidth, ByRow * state.RowPixelHeight + state.GridLineStyle.LineWidth, state.GridWidth - 2, state.RowPixelHeight - 2)
        pen.Dispose()
        g.Dispose()
        ' HighlightedRow is stored as a data index from ByRow, so it can be
        ' mapped back to the screen after scrolling. Example: ByRow 3, ScrollPosition 10 and 1
        ' header row give 12.
        state.HighlightedRow = ByRow + state.ScrollPosition - state.HeaderRows
        DisplayBox.Refresh()
    End Sub
    ''' <summary>
    ''' クリック時の動作
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub DisplayBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.Click
        ' Acts on what the last MouseMove stored rather than on the click point. A click on the
        ' header row sorts by the column under the cursor; a click on a data row left of the track
        ' toggles the check when there is a check column, and raises RowSelected.
        Dim xx As Integer = 0
        ' Static across calls: set while a sort is in progress so that a second header click
        ' returns at once, and cleared before DoEvents.
        Static Flg As Boolean = False
        If state.HoverRow = 0 AndAlso state.HeaderRows = 1 Then
            'かつ項目行が存在する場合にはすること
            If state.MouseX < state.GridWidth Then
                If state.SortOnClickValue = False Then
                    Exit Sub
                End If
                If Flg = True Then
                    Exit Sub
                End If
                Flg = True
                ' The column is added to sortState and the list is sorted in place by a
                ' RankComparer built from it; the shown rows are then repainted at the current
                ' scroll position.
                sortState.AddSortColumn(state.SelectedColumn)              'sortはマウスのタップによる変更の場合(項目列アクティヴ時)にのみ行う
                Dim Srt As RankComparer
                Srt = New RankComparer(sortState)
                dataRows.Sort(Srt)
                DrawRows(state.HeaderRows, state.VisibleRowCount - state.HeaderRows, state.ScrollPosition)                'ただし先頭行に色があった場合にはそれだけ再設定する
                '先頭列の判定と再設定
                If state.HasCheckColumn AndAlso state.CheckEnabledValue = False Then   'チェックボックスでデータ入力を行う場合は処理断
                    If state.CheckedRowIndex <> -1 Then
                        xx = 0
                        For Each record As CaptainRecord In dataRows
                            If record.GetText(state.CheckColumn) = "1" Then
                                '先頭列の色をおく
                                RaiseEvent RowChecked(xx)
                                state.CheckedRowIndex = xx
                                Exit For
                            End If
                            xx += 1
                        Next
                    End If
                End If
                Flg = False
                Application.DoEvents()              '完了しない場合はスルー
            Else
                Exit Sub
            End If
        Else
            ' With a check column, a click anywhere on the row, not just in the check cell,
            ' toggles that row's check.
            If state.HasCheckColumn AndAlso state.MouseX < state.GridWidth Then   '項目行をクリックした
                Dim G As Graphics = Graphics.FromImage(Me.DisplayBox.Image)
                Dim header As ColumnHeader
                header = headerItems("header" & CStr(state.CheckColumn + 1))
                Dim bp As Rectangle
                ' Single-check mode: clear the old check in the record and on screen, then check
                ' the clicked row unless it was the one already checked.
                If state.CheckEnabledValue = False Then          '一つだけ選択する場合
                    '先頭にチェックがある場合はそれを外してあげる
                    If state.CheckedRowIndex <> -1 Then
                        SetCheckValue(state.CheckedRowIndex, False)
                    End If
                    If state.CheckedRowIndex >= state.ScrollPosition AndAlso state.CheckedRowIndex <= state.ScrollPosition + (state.VisibleRowCount - state.HeaderRows) Then
                        bp = GetCellRect(state.CheckedRowIndex - state.ScrollPosition, state.CheckColumn)        'fixされたデータの位置に移動して表示
                        DrawCheckOff(G, header.GetPicture(), bp)
                    End If
                    If state.CheckedRowIndex = state.SelectedRow Then
                        state.CheckedRowIndex = -1
                    Else
                        SetCheckValue(state.SelectedRow, True)
                        ' HoverRow - HeaderRows is the screen row GetCellRect expects; hover row 4
                        ' gives a cell top of 81 with 20 px rows.
                        bp = GetCellRect(state.HoverRow - state.HeaderRows, state.CheckColumn)        'データのセット
                        DrawCheckOn(G, header.GetPicture(), bp)
                        state.CheckedRowIndex = state.SelectedRow
                    End If
                Else                                'チェックボックス形式の場合
                    bp = GetCellRect(state.HoverRow - state.HeaderRows, state.CheckColumn)        'データのセット
                    ' Checkbox mode flips the clicked row's state and its picture.
                    If GetCheckValue(state.SelectedRow) = False Then
                        SetCheckValue(state.SelectedRow, True)
                        DrawCheckOn(G, header.GetPicture(), bp)
                    Else
                        SetCheckValue(state.SelectedRow, False)
                        DrawCheckOff(G, header.GetPicture(), bp)
                    End If
                End If
                G.Dispose()
                DisplayBox.Refresh()

                'イベント用（チェックを追加した場合チェックを外した場合の処理）
                RaiseEvent RowSelected(state.SelectedRow, state.SelectedColumn)
            Else
                ' Without a check column, a click left of the track only raises RowSelected.
                If state.MouseX < state.GridWidth Then             'スクロールバーはない場合
                    RaiseEvent RowSelected(state.SelectedRow, state.SelectedColumn)         '選択イベントの追加
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Forwards drag feedback from DisplayBox to FeedbackRequested unchanged.
    ''' </summary>
    Private Sub DisplayBox_GiveFeedback(sender As Object, e As GiveFeedbackEventArgs) Handles DisplayBox.GiveFeedback
        RaiseEvent FeedbackRequested(sender, e)
    End Sub
    ''' <summary>
    ''' Raises RowTargeted with the hovered data row and DisplayBox itself when MultiSelect is on
    ''' and the cursor is over a data row.
    ''' </summary>
    Private Sub DisplayBox_MouseDown(sender As Object, e As MouseEventArgs) Handles DisplayBox.MouseDown
        '自身の押下をする
        If state.MultiSelectValue = True AndAlso state.HoverRow > 0 Then
            RaiseEvent RowTargeted(state.SelectedRow, DisplayBox)
        End If
    End Sub
    ''' <summary>
    ''' マウスが外れた時の動作
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub DisplayBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.MouseLeave
        ' Leaving the picture repaints the highlighted row plain, raises SelectionCleared when a
        ' data row was hovered, and resets hover, highlight and the wheel flag.
        If state.HighlightedRow >= 0 Then
            DrawRows(state.HighlightedRow - state.ScrollPosition + state.HeaderRows, state.HighlightedRow - state.ScrollPosition + state.HeaderRows, state.HighlightedRow)
        End If
        If state.HoverRow > 0 Then
            RaiseEvent SelectionCleared()
        End If
        state.HoverRow = -1
        state.HighlightedRow = -1
        state.MouseInside = False
    End Sub
    ''' <summary>
    ''' マウス移動時の選択行を取得する
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub DisplayBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseMove
        ' Tracks the cursor: sets MouseInside, SelectedColumn and MouseX, and when the screen row
        ' under the cursor changes it moves the highlight, updates SelectedRow and raises
        ' CellHovered. Leaving the data area clears highlight and hover state the same way
        ' MouseLeave does.
        Dim X As Integer
        ' The data area is left of the track and below the header.
        If e.X >= 0 AndAlso e.X < state.GridWidth AndAlso e.Y >= state.HeaderRows * state.RowPixelHeight AndAlso e.Y < Me.Height Then                 'スクロール部分を除いたバーに存在する場合
            state.MouseInside = True               'スクロールすることが可能
        Else
            'リセットする必要がある
            If state.HighlightedRow <> -1 AndAlso state.HighlightedRow <= state.ScrollPosition + (state.VisibleRowCount - state.HeaderRows) Then
                DrawRows(state.HighlightedRow - state.ScrollPosition + state.HeaderRows, state.HighlightedRow - state.ScrollPosition + state.HeaderRows, state.HighlightedRow)
            End If
            If state.HoverRow > 0 Then
                RaiseEvent SelectionCleared()            '初期化
            End If
            state.HoverRow = -1                     '項目列上以外はクリックしたことにしないように
            state.HighlightedRow = -1
            state.MouseInside = False
        End If
        If Me.Visible = True Then
            ' DisplayBox takes focus on every move while visible, so mouse wheel messages reach
            ' it.
            DisplayBox.Focus()
        End If
        state.MouseX = e.X
        'カーソル位置の列を求める
        If state.ColumnCount > 0 Then
            For col As Integer = 1 To state.ColumnCount
                If e.X < state.ColumnEdges(col) Then
                    state.SelectedColumn = col - 1
                    Exit For
                Else
                    If col = state.ColumnCount Then
                        state.SelectedColumn = col
                    End If
                End If
            Next
        Else
            state.SelectedColumn = 0
        End If
        ' Screen row from y: y 65 with 20 px rows is row 3.
        X = Fix(e.Y \ state.RowPixelHeight)                                   'カーソル位置の行
        ' Over the header both HoverRow and SelectedRow become 0; Click treats HoverRow 0 as a
        ' header click.
        If X = 0 AndAlso state.HeaderRows = 1 Then                        '項目行にカーソルがある
            state.HoverRow = X                                          'カーソル位置の行を保持する
            state.SelectedRow = state.HoverRow                                     '真の選択行
        ElseIf e.X < 0 OrElse e.X > Me.Width Then        'コントロールの横幅を超える場合
            state.HoverRow = -1
            state.SelectedRow = -1
        ElseIf e.X > state.GridWidth AndAlso e.Y > state.GridWidth + state.ScrollBarStyle.ScrollBarWidthValue Then
            state.HoverRow = -1
            state.SelectedRow = -1
        ElseIf e.Y < 0 OrElse e.Y >= Me.Height Then       'コントロールの高さを超える場合
            state.HoverRow = -1
            state.SelectedRow = -1
        Else
            ' No work is done while the cursor stays in the same screen row.
            If X = state.HoverRow Then
                Exit Sub
            Else
                ' With one header row the data index is screen row + ScrollPosition - 1, so screen
                ' row 3 at position 10 is record 12; without a header the screen row is added
                ' straight to ScrollPosition.
                If state.HeaderRows = 1 AndAlso X <> -1 AndAlso e.X < state.GridWidth Then
                    state.HoverRow = X
                    HighlightRow(state.HoverRow)
                    state.SelectedRow = state.HoverRow + state.ScrollPosition - state.HeaderRows
                    RaiseEvent CellHovered(state.SelectedRow, state.SelectedColumn)
                ElseIf state.HeaderRows = 0 AndAlso X <> -1 AndAlso e.X < state.GridWidth Then
                    state.HoverRow = X
                    HighlightRow(state.HoverRow)
                    state.SelectedRow = state.HoverRow + state.ScrollPosition
                    RaiseEvent CellHovered(state.SelectedRow, state.SelectedColumn)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' マウスホイールを回転させた場合</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub DisplayBox_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseWheel
        ' Scrolls only while the cursor is over the data area, no thumb drag is running and the
        ' track is shown.
        If state.MouseInside = True Then                      '領域判定用のフラグ
            If state.ScrollBarState.Dragging = True Then   '移動中の場合はすることができないようにする
                Exit Sub
            End If
            If ScrollBarBox.Visible = False Then                      'scroll_barを表示していれば
                Exit Sub                                   'いらない
            End If
            ' A negative Delta scrolls toward later records. The last position is the record count
            ' minus the shown data rows, 60 for 80 records and 20 rows.
            If e.Delta < 0 Then
                If state.ScrollPosition = state.LastRowIndex + 1 - (state.VisibleRowCount - state.HeaderRows) Then  '最下部に達している場合反映されることがないように
                    Exit Sub             '処理をしない
                End If
                '最下段に達していない場合はスクロール移動させる
                If state.LastRowIndex + 1 <= state.VisibleRowCount - state.HeaderRows + state.ScrollPosition + state.ScrollBarStyle.ScrollStepValue Then   '表示数値分スクロールする場合最後まで行っている場合
                    state.ScrollPosition = state.LastRowIndex + 1 - (state.VisibleRowCount - state.HeaderRows)         '最後まで降下させる
                    ScrollBarBox.Location = New Point(ScrollBarBox.Left, state.ScrollBarStyle.TrackHeight - ScrollBarBox.Height + state.ScrollBarStyle.ScrollOffset)        '最下段に移設
                Else
                    state.ScrollPosition += state.ScrollBarStyle.ScrollStepValue
                    ScrollBarBox.Location = New Point(ScrollBarBox.Left, state.ScrollBarStyle.ScrollOffset + Fix(state.ScrollRatio * state.ScrollPosition))
                End If
            Else
                'スクロールバー上昇
                If state.ScrollPosition = 0 Then                               '先頭行にいる場合
                    Exit Sub
                End If
                '先頭行にいる場合
                If state.ScrollPosition - state.ScrollBarStyle.ScrollStepValue <= 0 Then
                    state.ScrollPosition = 0
                    ScrollBarBox.Location = New Point(ScrollBarBox.Left, state.ScrollBarStyle.ScrollOffset)
                Else
                    state.ScrollPosition -= state.ScrollBarStyle.ScrollStepValue
                    ScrollBarBox.Location = New Point(ScrollBarBox.Left, state.ScrollBarStyle.ScrollOffset + Fix(state.ScrollRatio * state.ScrollPosition))
                End If
            End If
            ' After the full repaint the cursor is over a different record at the same screen row,
            ' so the highlight, CellHovered and SelectedRow are all recomputed for it.
            Call DrawRows(state.HeaderRows, state.VisibleRowCount - state.HeaderRows, state.ScrollPosition)                'ただし先頭行に色があった場合にはそれだけ再設定する
            ' HighlightedRow is set to the new record first, so HighlightRow's plain repaint
            ' targets the row about to be outlined rather than an index from before the scroll.
            state.HighlightedRow = state.HoverRow + state.ScrollPosition - state.HeaderRows                                       '選択処理を取得
            HighlightRow(state.HoverRow)
            RaiseEvent CellHovered(state.ScrollPosition + state.HoverRow - state.HeaderRows, state.SelectedColumn)
            state.SelectedRow = state.ScrollPosition + state.HoverRow - state.HeaderRows                                       '選択処理を取得
        End If
    End Sub
    ''' <summary>
    ''' スクロールバーをクリックした場合</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ScrollBarBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBarBox.MouseDown
        ' Starts a thumb drag, keeping the grab point inside the thumb.
        state.ScrollBarState.Dragging = True             '移動可能フラグ
        state.ScrollBarState.DragStartY = e.Y                        'バーを捕まえている位置
    End Sub
    ''' <summary>
    ''' マウスが離された時の動作
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ScrollBarBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBarBox.MouseUp
        ' Ends the drag; the thumb is snapped to the exact top or bottom of the track when the
        ' position is at either end, because drag placement does not reach them exactly.
        state.ScrollBarState.Dragging = False         '移動完了フラグ
        '端まで移動した場合はバーを端に合わせる
        If state.ScrollPosition = 0 Then
            ScrollBarBox.Location = New Point(ScrollBarBox.Left, state.ScrollBarStyle.ScrollOffset)
        ElseIf state.ScrollPosition = state.LastRowIndex + 1 - (state.VisibleRowCount - state.HeaderRows) Then
            ScrollBarBox.Location = New Point(ScrollBarBox.Left, state.ScrollBarStyle.TrackHeight - ScrollBarBox.Height + state.ScrollBarStyle.ScrollOffset)
        End If
    End Sub
    ''' <summary>
    ''' マウス移動時の動作（スクロールバーのドラッグ）
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ScrollBarBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBarBox.MouseMove
        ' Drag moves act only between thumb MouseDown and MouseUp.
        If state.ScrollBarState.Dragging = False Then  'バーの移動中でない場合することができないように
            Exit Sub
        End If
        Dim pnt As Point
        ' The cursor is taken in DisplayBox coordinates, where the thumb's Location lives, since
        ' coordinates inside the thumb would shift as it moves.
        pnt = DisplayBox.PointToClient(Cursor.Position)                'Windowsクライアント上の位置を取得する
        '移動中の場合は移動させて、位置が可動範囲にあればセットする
        If pnt.Y - state.ScrollBarState.DragStartY > state.ScrollBarStyle.ScrollOffset AndAlso pnt.Y - state.ScrollBarState.DragStartY <= Me.Height - ScrollBarBox.Height - state.ScrollBarStyle.BorderWidth Then
            'バーの移動可能範囲の幅に存在
            'MoveするのはMouseの押し下げた位置と現在位置の差分
            ScrollBarBox.Location = New Point(ScrollBarBox.Left, pnt.Y - state.ScrollBarState.DragStartY)
            ' The thumb top turns back into a row: top 70, offset 21 and 4.9 px per row give
            ' Fix(10) = 10, and a result past the last position is clamped to it.
            state.ScrollPosition = Fix((ScrollBarBox.Top - state.ScrollBarStyle.ScrollOffset) / state.ScrollRatio)
            If state.LastRowIndex + 1 < state.ScrollPosition + (state.VisibleRowCount - state.HeaderRows) Then
                state.ScrollPosition = state.LastRowIndex + 1 - (state.VisibleRowCount - state.HeaderRows)
            End If
            'ここで移動単位に動かす

            If state.ScrollPosition <> state.LastScrollPosition Then
                Call DrawRows(state.HeaderRows, state.VisibleRowCount - state.HeaderRows, state.ScrollPosition)
                state.LastScrollPosition = state.ScrollPosition
            End If
        End If
    End Sub
#End Region
End Class
