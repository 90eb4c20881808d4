''' <summary>
''' Holds the program-wide shared objects and the routines that paint the main screen's panels.
''' BuildTables registers every list layout with the shared table builder, using images from Images,
''' so Images must be able to supply those images before it runs. Each Draw routine opens a Graphics
''' on a PictureBox's existing Image, paints background crops from Images, then layers values read
''' from Game, Calendar, Islands, Ships, TradeGoods and Crew, so callers must update that state
''' before redrawing. DrawCrewPanel and DrawShipCard build a dimmed overlay from a capture of
''' another control. SoundTrackLoader cuts one data file into named sounds and hands them to Sounds.
''' </summary>
Module Screens

    Public Const DataFilePrefix As String = "krpe2"  'マスターファイルバージョン
    Public Const GameTitle As String = "王国見聞録2" 'アプリケーション名
    Public MainForm As Form  '表示中フォーム

    '外部参照定数
    Public Const PanelWidth As Integer = 230 '船アイコンウェイポイントを中心としての移動範囲幅
    Public Const PanelHeight As Integer = 210 '船アイコンウェイポイントを中心としての移動範囲高さ

    '共有クラス変数
    Public Archive As New DataArchive '変数関連クラス
    Public Images As New ImageStore '画像管理クラス
    Public Sounds As New SoundBank 'サウンド管理クラス
    Public ShipItems As New GameDataLoader 'データ管理クラス
    Public Tables As New TableBuilder '表示コントロール関連
    Public Settings As New TradeRouteList
    Public Game As New GameState '共有プレイデータ
    ''' <summary>
    ''' In this module Ships supplies crew names, abilities, growth, training, skills, roles,
    ''' equipped items and item quantities, and renders crew portrait cards.
    ''' </summary>
    Public Ships As New CrewManager 'マスターデータ
    ''' <summary>
    ''' Calendar supplies the current region image key, guild points and pending gold drawn in the
    ''' header.
    ''' </summary>
    Public Calendar As New GuildManager '共有時間数値データ
    ''' <summary>
    ''' Islands supplies place names, village data, guild allocation values, promotions and the
    ''' price-efficiency value used for the crash icons.
    ''' </summary>
    Public Islands As New WorldManager 'マップデータ
    ''' <summary>
    ''' TradeGoods supplies the shipyard summary text in the header and the per-ship detail rows
    ''' drawn by DrawFleet.
    ''' </summary>
    Public TradeGoods As New FleetManager '船員データ
    Public Crew As New FleetRegistry '素材データ

    '共有コントロール初期化
    Public Sub BuildTables()
        ' Each BeginTable below is followed by the column calls for that table, in left-to-right
        ' order. Moving a column line past the next BeginTable therefore changes which list it
        ' appears in.
        With Tables
            ' The check image is set before any table is begun, so the AddCheckColumn calls
            ' further down have an image available.
            .SetCheckImage(Images.GetImage("check"), 20)
            ' Crew pick list sorted around the negotiation stat. Text columns take a header, a
            ' pixel width and a horizontal alignment. Far alignment right-aligns the numeric
            ' stats, and Center is used for names and labels.
            .BeginTable("交易")
            .AddTextColumn("航海士", 120, StringAlignment.Center)
            .AddTextColumn("性格", 90, StringAlignment.Center)
            .AddTextColumn("交渉", 60, StringAlignment.Far)
            .AddTextColumn("特技", 140, StringAlignment.Center)
            ' The image column takes its images from the 不満リスト sheet. The same arguments are
            ' repeated in every crew table, so a change to this sheet or its arguments must be
            ' made in each of them.
            .AddImageColumn("不満", 40, Images.GetImage("不満リスト"), StringAlignment.Center, StringAlignment.Center, 5)
            ' The memo column carries the row's ID and has no width argument. Code that handles a
            ' clicked row can read the ID from it.
            .AddMemoColumn("ID")
            .BeginTable("探検")
            .AddTextColumn("航海士", 120, StringAlignment.Center)
            .AddTextColumn("性格", 90, StringAlignment.Center)
            .AddTextColumn("統率", 60, StringAlignment.Far)
            .AddTextColumn("戦闘", 60, StringAlignment.Far)
            .AddTextColumn("特技", 140, StringAlignment.Center)
            .AddImageColumn("不満", 40, Images.GetImage("不満リスト"), StringAlignment.Center, StringAlignment.Center, 5)
            .AddMemoColumn("ID")
            .BeginTable("調査")
            .AddTextColumn("航海士", 120, StringAlignment.Center)
            .AddTextColumn("性格", 90, StringAlignment.Center)
            .AddTextColumn("観察", 60, StringAlignment.Far)
            .AddTextColumn("戦闘", 60, StringAlignment.Far)
            .AddTextColumn("特技", 140, StringAlignment.Center)
            .AddImageColumn("不満", 40, Images.GetImage("不満リスト"), StringAlignment.Center, StringAlignment.Center, 5)
            .AddMemoColumn("ID")
            .BeginTable("発掘")
            .AddTextColumn("航海士", 120, StringAlignment.Center)
            .AddTextColumn("性格", 90, StringAlignment.Center)
            .AddTextColumn("器用", 60, StringAlignment.Far)
            .AddTextColumn("戦闘", 60, StringAlignment.Far)
            .AddTextColumn("特技", 140, StringAlignment.Center)
            .AddImageColumn("不満", 40, Images.GetImage("不満リスト"), StringAlignment.Center, StringAlignment.Center, 5)
            .AddMemoColumn("ID")
            ' Equipment-sale layout. 戻す and 売る are short button-like text columns, and 売却数 shows
            ' the running count chosen for sale.
            .BeginTable("航海士装備売却")
            .AddTextColumn("アイテム名", 150, StringAlignment.Center)
            .AddTextColumn("効果", 180, StringAlignment.Near)
            .AddTextColumn("売値", 80, StringAlignment.Far)
            .AddTextColumn("所持数", 60, StringAlignment.Far)
            .AddTextColumn("戻す", 60, StringAlignment.Center)
            .AddTextColumn("売る", 60, StringAlignment.Center)
            .AddTextColumn("売却数", 60, StringAlignment.Far)
            .AddMemoColumn("ID")
            .BeginTable("計略")
            .AddTextColumn("航海士", 120, StringAlignment.Center)
            .AddTextColumn("性格", 90, StringAlignment.Center)
            .AddTextColumn("知略", 60, StringAlignment.Far)
            .AddTextColumn("特技", 140, StringAlignment.Center)
            .AddImageColumn("不満", 40, Images.GetImage("不満リスト"), StringAlignment.Center, StringAlignment.Center, 5)
            .AddMemoColumn("ID")
            .BeginTable("計略特産品")
            ' A check column comes first in the selection tables (計略特産品, ギルドリスト, 新規造船, 中古船,
            ' ゲームデータ), so their data columns shift one place to the right.
            .AddCheckColumn()
            .AddTextColumn("特産品", 150, StringAlignment.Center)
            .AddTextColumn("計略費用", 80, StringAlignment.Far)
            .AddTextColumn("必要知略", 80, StringAlignment.Far)
            .AddTextColumn("依頼受注", 80, StringAlignment.Center)
            .AddTextColumn("積荷", 40, StringAlignment.Center)
            .AddMemoColumn("ID")
            ' The full crew table shows all six stats. The 航海士情報 table below repeats it and adds a
            ' 行動 column.
            .BeginTable("航海士")
            .AddTextColumn("航海士", 120, StringAlignment.Center)
            .AddTextColumn("性格", 90, StringAlignment.Center)
            .AddTextColumn("統率", 60, StringAlignment.Far)
            .AddTextColumn("戦闘", 60, StringAlignment.Far)
            .AddTextColumn("観察", 60, StringAlignment.Far)
            .AddTextColumn("知略", 60, StringAlignment.Far)
            .AddTextColumn("器用", 60, StringAlignment.Far)
            .AddTextColumn("交渉", 60, StringAlignment.Far)
            .AddTextColumn("特技", 140, StringAlignment.Center)
            .AddImageColumn("不満", 40, Images.GetImage("不満リスト"), StringAlignment.Center, StringAlignment.Center, 5)
            .AddMemoColumn("ID")
            .BeginTable("航海士情報")
            .AddTextColumn("航海士", 120, StringAlignment.Center)
            .AddTextColumn("性格", 90, StringAlignment.Center)
            .AddTextColumn("統率", 60, StringAlignment.Far)
            .AddTextColumn("戦闘", 60, StringAlignment.Far)
            .AddTextColumn("観察", 60, StringAlignment.Far)
            .AddTextColumn("知略", 60, StringAlignment.Far)
            .AddTextColumn("器用", 60, StringAlignment.Far)
            .AddTextColumn("交渉", 60, StringAlignment.Far)
            .AddTextColumn("特技", 140, StringAlignment.Center)
            .AddImageColumn("不満", 40, Images.GetImage("不満リスト"), StringAlignment.Center, StringAlignment.Center, 5)
            .AddTextColumn("行動", 40, StringAlignment.Center)
            .AddMemoColumn("ID")
            ' Two memo columns follow here, GuildItemType and then ID, so rows carry both a kind
            ' and an id. Code reading them must respect this order.
            .BeginTable("GP交換")
            .AddTextColumn("交換品", 200, StringAlignment.Center)
            .AddTextColumn("必要GP", 100, StringAlignment.Far)
            .AddTextColumn("効果", 180, StringAlignment.Center)
            .AddTextColumn("戻す", 60, StringAlignment.Center)
            .AddTextColumn("交換", 60, StringAlignment.Center)
            .AddTextColumn("交換数", 60, StringAlignment.Far)
            .AddMemoColumn("GuildItemType")
            .AddMemoColumn("ID")
            .BeginTable("ギルドリスト")
            .AddCheckColumn()
            .AddTextColumn("ギルド名", 120, StringAlignment.Center)
            .AddTextColumn("本拠地", 120, StringAlignment.Center)
            .AddTextColumn("船団数", 60, StringAlignment.Far)
            .AddTextColumn("勢力", 100, StringAlignment.Far)
            .AddMemoColumn("ID")
            ' This table adds a 回復値 memo column after ID. That gives it two hidden values per row.
            .BeginTable("行動力回復")
            .AddTextColumn("アイテム名", 150, StringAlignment.Center)
            .AddTextColumn("効果", 160, StringAlignment.Center)
            .AddTextColumn("売値", 80, StringAlignment.Far)
            .AddTextColumn("所持数", 60, StringAlignment.Far)
            .AddTextColumn("戻す", 60, StringAlignment.Center)
            .AddTextColumn("消費", 60, StringAlignment.Center)
            .AddTextColumn("消費数", 60, StringAlignment.Far)
            .AddMemoColumn("ID")
            .AddMemoColumn("回復値")
            ' Same two-memo pattern as GP交換, with ExpantionType before ID.
            .BeginTable("AP交換")
            .AddTextColumn("内容", 200, StringAlignment.Center)
            .AddTextColumn("必要AP", 80, StringAlignment.Far)
            .AddTextColumn("戻す", 60, StringAlignment.Center)
            .AddTextColumn("交換", 60, StringAlignment.Center)
            .AddTextColumn("交換数", 60, StringAlignment.Far)
            .AddMemoColumn("ExpantionType")
            .AddMemoColumn("ID")
            .BeginTable("船装備売却")
            .AddTextColumn("アイテム名", 150, StringAlignment.Center)
            .AddTextColumn("効果", 180, StringAlignment.Near)
            .AddTextColumn("売値", 80, StringAlignment.Far)
            .AddTextColumn("所持数", 60, StringAlignment.Far)
            .AddTextColumn("戻す", 60, StringAlignment.Center)
            .AddTextColumn("売る", 60, StringAlignment.Center)
            .AddTextColumn("売却数", 60, StringAlignment.Far)
            .AddMemoColumn("ID")
            .BeginTable("新規造船")
            .AddCheckColumn()
            .AddTextColumn("船", 120, StringAlignment.Center)
            .AddTextColumn("金貨", 80, StringAlignment.Far)
            .AddTextColumn("資材", 60, StringAlignment.Far)
            .AddTextColumn("船速", 40, StringAlignment.Far)
            .AddTextColumn("積荷", 40, StringAlignment.Far)
            .AddTextColumn("乗員", 40, StringAlignment.Far)
            .AddTextColumn("耐久", 40, StringAlignment.Far)
            .AddTextColumn("旋回", 40, StringAlignment.Far)
            .AddTextColumn("白兵", 40, StringAlignment.Far)
            .AddTextColumn("砲撃", 40, StringAlignment.Far)
            .AddTextColumn("防御", 40, StringAlignment.Far)
            .AddTextColumn("装備枠", 60, StringAlignment.Far)
            .AddTextColumn("期間", 40, StringAlignment.Far)
            .AddTextColumn("サイズ", 80, StringAlignment.Center)
            .AddMemoColumn("ID")
            .BeginTable("中古船")
            .AddCheckColumn()
            .AddTextColumn("船", 120, StringAlignment.Center)
            .AddTextColumn("金貨", 60, StringAlignment.Far)
            .AddTextColumn("船速", 40, StringAlignment.Far)
            .AddTextColumn("積荷", 40, StringAlignment.Far)
            .AddTextColumn("乗員", 40, StringAlignment.Far)
            .AddTextColumn("耐久", 40, StringAlignment.Far)
            .AddTextColumn("旋回", 40, StringAlignment.Far)
            .AddTextColumn("白兵", 40, StringAlignment.Far)
            .AddTextColumn("砲撃", 40, StringAlignment.Far)
            .AddTextColumn("防御", 40, StringAlignment.Far)
            .AddTextColumn("装備枠", 60, StringAlignment.Far)
            .AddTextColumn("サイズ", 80, StringAlignment.Center)
            .AddMemoColumn("ID")
            .BeginTable("船アイテム装備")
            .AddTextColumn("アイテム名", 150, StringAlignment.Center)
            .AddTextColumn("効果", 180, StringAlignment.Near)
            .AddTextColumn("所持数", 60, StringAlignment.Far)
            .AddMemoColumn("ID")
            .BeginTable("航海士経験値アイテム")
            .AddTextColumn("アイテム名", 150, StringAlignment.Center)
            .AddTextColumn("所持数", 60, StringAlignment.Far)
            .AddTextColumn("戻す", 60, StringAlignment.Center)
            .AddTextColumn("消費", 60, StringAlignment.Center)
            .AddTextColumn("消費数", 60, StringAlignment.Far)
            .AddMemoColumn("ID")
            .BeginTable("航海士装備")
            .AddTextColumn("アイテム名", 150, StringAlignment.Center)
            .AddTextColumn("効果", 180, StringAlignment.Near)
            .AddTextColumn("売値", 80, StringAlignment.Far)
            .AddTextColumn("所持数", 60, StringAlignment.Far)
            .AddMemoColumn("ID")
            .BeginTable("船情報")
            .AddTextColumn("船名", 120, StringAlignment.Center)
            .AddTextColumn("設計図", 60, StringAlignment.Center)
            .AddTextColumn("船速", 40, StringAlignment.Far)
            .AddTextColumn("積荷", 40, StringAlignment.Far)
            .AddTextColumn("乗員", 40, StringAlignment.Far)
            .AddTextColumn("耐久", 40, StringAlignment.Far)
            .AddTextColumn("旋回", 40, StringAlignment.Far)
            .AddTextColumn("白兵", 40, StringAlignment.Far)
            .AddTextColumn("砲撃", 40, StringAlignment.Far)
            .AddTextColumn("防御", 40, StringAlignment.Far)
            .AddTextColumn("装備枠", 60, StringAlignment.Far)
            .AddTextColumn("必要金貨", 80, StringAlignment.Far)
            .AddTextColumn("必要資材", 80, StringAlignment.Far)
            .AddTextColumn("造船Lv", 80, StringAlignment.Far)
            .AddTextColumn("造船期間", 80, StringAlignment.Far)
            .AddTextColumn("サイズ", 80, StringAlignment.Center)
            .AddMemoColumn("ID")
            .BeginTable("島情報")
            .AddTextColumn("島名", 120, StringAlignment.Center)
            .AddTextColumn("訪問回数", 80, StringAlignment.Far)
            .AddTextColumn("投資Lv", 80, StringAlignment.Far)
            .AddTextColumn("海賊ランク", 100, StringAlignment.Far)
            .AddTextColumn("危険度", 60, StringAlignment.Far)
            .AddTextColumn("おごり回数", 100, StringAlignment.Far)
            .AddTextColumn("航海士", 80, StringAlignment.Far)
            .AddMemoColumn("ID")
            .BeginTable("強化設計図情報")
            .AddTextColumn("船名", 120, StringAlignment.Center)
            .AddTextColumn("船速", 40, StringAlignment.Center)
            .AddTextColumn("積荷", 40, StringAlignment.Center)
            .AddTextColumn("耐久", 40, StringAlignment.Center)
            .AddTextColumn("旋回", 40, StringAlignment.Center)
            .AddTextColumn("白兵", 40, StringAlignment.Center)
            .AddTextColumn("砲撃", 40, StringAlignment.Center)
            .AddTextColumn("防御", 40, StringAlignment.Center)
            .AddTextColumn("装備枠", 60, StringAlignment.Center)
            .AddTextColumn("必要金貨", 80, StringAlignment.Center)
            .AddMemoColumn("ID")
            .BeginTable("船装備情報")
            .AddTextColumn("アイテム名", 150, StringAlignment.Center)
            .AddTextColumn("効果", 180, StringAlignment.Near)
            .AddTextColumn("売値", 80, StringAlignment.Far)
            .AddTextColumn("所持数", 60, StringAlignment.Far)
            .AddMemoColumn("ID")
            .BeginTable("特産品情報")
            .AddTextColumn("特産品名", 150, StringAlignment.Center)
            .AddTextColumn("島名", 120, StringAlignment.Center)
            .AddTextColumn("取扱", 40, StringAlignment.Center)
            .AddTextColumn("値段", 60, StringAlignment.Far)
            .AddTextColumn("生産量", 60, StringAlignment.Far)
            .AddTextColumn("安売り", 60, StringAlignment.Center)
            .AddTextColumn("流行", 60, StringAlignment.Center)
            .AddTextColumn("種類", 80, StringAlignment.Center)
            .AddTextColumn("購入数", 80, StringAlignment.Far)
            .AddTextColumn("売却数", 80, StringAlignment.Far)
            .AddTextColumn("合計売却額", 100, StringAlignment.Far)
            .AddTextColumn("平均売却額", 100, StringAlignment.Far)
            .AddMemoColumn("ID")
            .BeginTable("遺跡情報")
            .AddTextColumn("遺跡名", 150, StringAlignment.Center)
            .AddTextColumn("島名", 120, StringAlignment.Center)
            .AddTextColumn("エリア名", 160, StringAlignment.Center)
            .AddTextColumn("調査", 120, StringAlignment.Center)
            .AddTextColumn("発掘", 120, StringAlignment.Center)
            .AddTextColumn("宝箱", 150, StringAlignment.Center)
            .AddMemoColumn("ID")
            .BeginTable("ギルド情報")
            .AddTextColumn("ギルド名", 120, StringAlignment.Center)
            .AddTextColumn("船団数", 60, StringAlignment.Far)
            .AddTextColumn("所持GP", 80, StringAlignment.Far)
            .AddTextColumn("獲得GP", 80, StringAlignment.Far)
            .AddTextColumn("最高順位", 80, StringAlignment.Far)
            .AddTextColumn("シーズンベスト", 120, StringAlignment.Far)
            .AddTextColumn("シーズン勢力", 120, StringAlignment.Far)
            .AddTextColumn("前シーズン勢力", 120, StringAlignment.Far)
            .AddTextColumn("依頼成功", 80, StringAlignment.Far)
            .AddTextColumn("依頼失敗", 80, StringAlignment.Far)
            .AddTextColumn("依頼キャンセル", 120, StringAlignment.Far)
            .AddMemoColumn("ID")
            .BeginTable("ライバル情報")
            .AddTextColumn("船団名", 160, StringAlignment.Center)
            .AddTextColumn("所属ギルド", 120, StringAlignment.Center)
            .AddTextColumn("停留島", 120, StringAlignment.Center)
            .AddTextColumn("獲得GP", 80, StringAlignment.Far)
            .AddTextColumn("投資Lv", 60, StringAlignment.Far)
            .AddMemoColumn("ID")
            .BeginTable("航海士アイテム情報")
            .AddTextColumn("アイテム名", 150, StringAlignment.Center)
            .AddTextColumn("効果", 180, StringAlignment.Near)
            .AddTextColumn("売値", 80, StringAlignment.Far)
            .AddTextColumn("所持数", 60, StringAlignment.Far)
            .AddMemoColumn("ID")
            ' The first text column has an empty header and a 25-pixel width. Unlike most tables,
            ' this one adds no ID memo column.
            .BeginTable("ゲームデータ")
            .AddCheckColumn()
            .AddTextColumn("", 25, StringAlignment.Far)
            .AddTextColumn("プレイヤー名", 120, StringAlignment.Center)
            .AddTextColumn("プレイ方針", 100, StringAlignment.Center)
            .AddTextColumn("Turn", 150, StringAlignment.Far)
            .AddTextColumn("Lv", 40, StringAlignment.Far)
            .AddTextColumn("航海士数", 80, StringAlignment.Far)
            .AddTextColumn("金貨", 80, StringAlignment.Far)
            .AddTextColumn("資材", 80, StringAlignment.Far)
            .AddTextColumn("所属ギルド", 100, StringAlignment.Center)
            .AddTextColumn("プレイ時間", 120, StringAlignment.Far)
            .AddTextColumn("セーブ日時", 180, StringAlignment.Center)
            .BeginTable("積荷情報")
            .AddTextColumn("積荷", 150, StringAlignment.Center)
            .AddTextColumn("種類", 80, StringAlignment.Center)
            .AddTextColumn("数量", 80, StringAlignment.Far)
            .AddTextColumn("船団名", 160, StringAlignment.Center)
            .AddTextColumn("停留島", 120, StringAlignment.Center)
            .AddMemoColumn("ID")
            .BeginTable("暴落情報")
            .AddTextColumn("島名", 120, StringAlignment.Center)
            .AddTextColumn("特産品名", 150, StringAlignment.Center)
            .AddTextColumn("種類", 80, StringAlignment.Center)
            .AddTextColumn("値下り率", 80, StringAlignment.Far)
            .AddTextColumn("残り期間", 80, StringAlignment.Far)
            .AddMemoColumn("ID")
            .BeginTable("イベント情報")
            .AddTextColumn("シーズン", 100, StringAlignment.Far)
            .AddTextColumn("イベント", 120, StringAlignment.Center)
            .AddTextColumn("獲得Pt", 100, StringAlignment.Far)
            .AddMemoColumn("ID")
            ' The last table, for material sale, also has no memo column. All of its five columns
            ' are text columns.
            .BeginTable("資材売却")
            .AddTextColumn("資材売却数", 120, StringAlignment.Far)
            .AddTextColumn("売値", 100, StringAlignment.Far)
            .AddTextColumn("戻す", 60, StringAlignment.Center)
            .AddTextColumn("売却", 60, StringAlignment.Center)
            .AddTextColumn("売却数", 60, StringAlignment.Center)
        End With
    End Sub

    '共有関数

    'ヘッダー画像を表示する
    Public Sub DrawHeader(ByRef target As PictureBox, Optional background As String = "")
        ' Fonts are created on every call and disposed at the end, so nothing is cached between
        ' redraws.
        Dim largeFont As New Font("MS UI Gothic", 14)
        Dim smallFont As New Font("MS UI Gothic", 12)
        ' Used as the source crop for both header images. Only the top-left 1120×72 pixels of each
        ' image are copied, to the destination origin.
        Dim headerRect As New Rectangle(0, 0, 1120, 72)
        Dim imageName As String = ""
        ' An empty background argument falls back to the 埠頭 image. Any other value must be a key
        ' Images can resolve.
        If background = "" Then
            imageName = "埠頭"
        Else
            imageName = background
        End If
        ' Graphics.FromImage needs target.Image to already hold a bitmap. A PictureBox with no
        ' Image, or with an indexed-pixel image, will throw here.
        Using g As Graphics = Graphics.FromImage(target.Image)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' The background is drawn first and the 'プレイヤー情報' frame second, so the frame sits on
            ' top. Swapping these lines would hide the frame.
            g.DrawImage(Images.GetImage(imageName), 0, 0, headerRect, GraphicsUnit.Pixel)
            g.DrawImage(Images.GetImage("プレイヤー情報"), 0, 0, headerRect, GraphicsUnit.Pixel)
            ' VoyageCount is split into groups of 20 shown as two numbers. For example, 45 gives
            ' (44)\20+1 = 3 and 44 Mod 20+1 = 5. A count of 20 gives 1 and 20, and 21 gives 2 and
            ' 1.
            Helpers.DrawAlignedText(g, (Game.VoyageCount - 1) \ 20 + 1, largeFont, New RectangleF(36, 0, 36, 35), Color.White, StringAlignment.Center, StringAlignment.Far)
            Helpers.DrawAlignedText(g, (Game.VoyageCount - 1) Mod 20 + 1, largeFont, New RectangleF(140, 0, 30, 35), Color.White, StringAlignment.Far, StringAlignment.Far)
            ' Gold, supplies and renown use the "#,0" format, so 1234567 shows as 1,234,567.
            Helpers.DrawAlignedText(g, Game.Gold.ToString("#,0"), largeFont, New RectangleF(250, 0, 110, 35), Color.White, StringAlignment.Near, StringAlignment.Far)
            Helpers.DrawAlignedText(g, Game.Supplies.ToString("#,0"), largeFont, New RectangleF(390, 0, 110, 35), Color.White, StringAlignment.Near, StringAlignment.Far)
            Helpers.DrawAlignedText(g, Game.Renown.ToString("#,0"), largeFont, New RectangleF(530, 0, 110, 35), Color.White, StringAlignment.Near, StringAlignment.Far)
            ' The region image is chosen by the name Calendar returns, so that name must match an
            ' Images key.
            g.DrawImage(Images.GetImage(Calendar.GetCurrentRegionName), 652, 0, New Rectangle(0, 0, 64, 36), GraphicsUnit.Pixel)
            Helpers.DrawAlignedText(g, Calendar.GetCurrentGuildPoints.ToString("#,0"), largeFont, New RectangleF(750, 0, 80, 35), Color.White, StringAlignment.Near, StringAlignment.Far)
            Helpers.DrawAlignedText(g, Crew.CountInGuildAbove, largeFont, New RectangleF(952, 0, 32, 35), Color.White, StringAlignment.Far, StringAlignment.Far)
            Helpers.DrawAlignedText(g, Calendar.GetCurrentPendingGold.ToString("#,0"), largeFont, New RectangleF(1040, 0, 70, 35), Color.White, StringAlignment.Near, StringAlignment.Far)
            Helpers.DrawAlignedText(g, Game.PlayerName & "船団", largeFont, New RectangleF(0, 36, 220, 36), Color.White, StringAlignment.Center, StringAlignment.Center)
            Helpers.DrawAlignedText(g, Game.Level, largeFont, New RectangleF(245, 36, 60, 35), Color.White, StringAlignment.Near, StringAlignment.Far)
            Helpers.DrawAlignedText(g, Game.ActionPoints, largeFont, New RectangleF(366, 36, 36, 35), Color.White, StringAlignment.Far, StringAlignment.Far)
            Helpers.DrawAlignedText(g, Game.GetMaxActionPoints, largeFont, New RectangleF(414, 36, 38, 35), Color.White, StringAlignment.Near, StringAlignment.Far)
            Helpers.DrawAlignedText(g, Ships.CountJoined, largeFont, New RectangleF(510, 36, 30, 35), Color.White, StringAlignment.Far, StringAlignment.Far)
            ' Only this line uses the smaller font, giving the longer shipyard summary text a
            ' 490-pixel box.
            Helpers.DrawAlignedText(g, TradeGoods.GetShipyardSummary, smallFont, New RectangleF(630, 36, 490, 35), Color.White, StringAlignment.Near, StringAlignment.Far)
        End Using
        largeFont.Dispose()
        smallFont.Dispose()
        ' Drawing into the Image does not repaint the control by itself. Refresh forces the new
        ' header onto the screen.
        target.Refresh()
    End Sub

    '島情報を表示する
    Public Sub DrawIsland(ByRef target As PictureBox, Optional placeId As Integer = 0)
        ' Paints the island panel into the left column (x 0–307, y 80 onward). Unlike DrawHeader
        ' it does not refresh the control, so the caller must do so.
        Dim largeFont As New Font("MS UI Gothic", 14)
        Dim titleFont As New Font("MS UI Gothic", 20)
        Dim panelRect As New Rectangle(0, 0, 307, 318)

        Dim place As Integer
        ' A placeId of 0 means 'use Game.ShipCount', so callers can omit the argument to show the
        ' default place.
        If placeId = 0 Then
            place = Game.ShipCount
        Else
            place = placeId
        End If

        Using g As Graphics = Graphics.FromImage(target.Image)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' The 埠頭 strip behind the panel is redrawn first, from the same coordinates. This
            ' erases the previous contents before the semi-opaque panel is layered on.
            g.DrawImage(Images.GetImage("埠頭"), 0, 80, New Rectangle(0, 80, 307, 318), GraphicsUnit.Pixel)
            g.DrawImage(Images.GetImage("島情報"), 0, 80, panelRect, GraphicsUnit.Pixel)
            Helpers.DrawAlignedText(g, Islands.GetPlaceName(place), titleFont, New RectangleF(65, 83, 150, 32), Color.White, StringAlignment.Center, StringAlignment.Center)
            Helpers.DrawAlignedText(g, Islands.GetVillageLevel(place), titleFont, New RectangleF(265, 83, 40, 32), Color.White, StringAlignment.Near, StringAlignment.Center)
            Dim offers As Collection = Islands.GetVillageOffers(place)
            Dim index As Integer = 0
            ' Each offer is cast to TimedState. Tag names the icon, Secondary is the caption, and
            ' Primary is the id checked for promotions. Icons step 60 pixels right per offer from
            ' x=11 with no upper limit, so many offers would run past the panel.
            For Each offer As TimedState In offers
                With offer
                    g.DrawImage(Images.GetImage(.Tag), 11 + index * 60, 117, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                    Helpers.DrawAlignedText(g, .Secondary, largeFont, New RectangleF(11 + index * 60, 165, 60, 18), Color.White, StringAlignment.Center, StringAlignment.Far)
                    ' The two promotion badges share a row at y=118. 流行 sits at the icon's left
                    ' edge and 安売り 28 pixels to the right, so both can show at once.
                    If Islands.HasPromotion(WorldManager.PromotionKind.流行, .Primary) = True Then
                        g.DrawImage(Images.GetImage("流行"), 11 + index * 60, 118, New Rectangle(0, 0, 17, 11), GraphicsUnit.Pixel)
                    End If
                    If Islands.HasPromotion(WorldManager.PromotionKind.安売り, .Primary) = True Then
                        g.DrawImage(Images.GetImage("安売り"), 11 + index * 60 + 28, 118, New Rectangle(0, 0, 17, 11), GraphicsUnit.Pixel)
                    End If
                End With
                index += 1
            Next

            ' Five guild rows, 37 pixels apart, starting at y=198 for the bar and y=180 for the
            ' amount text.
            For index = 0 To 4
                Dim share As Integer = Islands.GetAllocationTarget(place, index) 'ギルド影響率
                ' Converts a share percentage to a bar up to 200 pixels wide. For example, 45
                ' gives Fix(45/100*200) = 90 pixels, and 100 gives the full 200.
                Dim barWidth As Integer = Fix(share / 100 * 200)
                g.DrawImage(Images.GetImage("ギルド影響力バー"), 70, 198 + index * 37, New Rectangle(0, 0, barWidth, 18), GraphicsUnit.Pixel)
                Helpers.DrawAlignedText(g, share, largeFont, New RectangleF(268, 198 + index * 37, 28, 18), Color.White, StringAlignment.Far, StringAlignment.Far)
                Helpers.DrawAlignedText(g, Islands.GetAllocationCurrent(place, index).ToString("#,0"), largeFont, New RectangleF(90, 180 + index * 37, 200, 18), Color.White, StringAlignment.Near, StringAlignment.Center)
            Next

            Helpers.DrawAlignedText(g, Islands.GetVillageValue(place), largeFont, New RectangleF(245, 370, 28, 26), Color.White, StringAlignment.Center, StringAlignment.Center)
            ' One 15-pixel star is drawn per stage from x=40. Stages 1–4 are bronze, 5–8 silver
            ' and 9 onward gold. For example, stage 10 draws 4 bronze, 4 silver and 2 gold stars,
            ' ending at x=175.
            Dim stage As Integer = Islands.GetVillageStage(place)
            For index = 1 To stage
                If index <= 4 Then
                    g.DrawImage(Images.GetImage("星Bronze15"), 40 + (index - 1) * 15, 370, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                ElseIf index <= 8 Then
                    g.DrawImage(Images.GetImage("星Silver15"), 40 + (index - 1) * 15, 370, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                Else
                    g.DrawImage(Images.GetImage("星Gold15"), 40 + (index - 1) * 15, 370, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                End If
            Next
        End Using
        largeFont.Dispose()
        titleFont.Dispose()
    End Sub

    '船団の各船の情報を表示する
    Public Sub DrawFleet(ByRef target As PictureBox, Optional placeId As Integer = 0)
        ' Paints one column per fleet ship across the bottom strip. Each column starts at x = 125
        ' + index×150, so the third ship (index 2) starts at x=425.
        Dim largeFont As New Font("MS UI Gothic", 14)
        Dim smallFont As New Font("MS UI Gothic", 12)


        Using g As Graphics = Graphics.FromImage(target.Image)
            ' Clears the whole bottom strip (y 460–630) with the matching background crop before
            ' redrawing.
            g.DrawImage(Images.GetImage("埠頭"), 0, 460, New Rectangle(0, 460, 1120, 170), GraphicsUnit.Pixel)

            '船データ取得
            Dim rows As Collection
            ' TradeGoods builds the rows for placeId as given. A 0 is passed through unchanged
            ' here; it is resolved to Game.ShipCount only later, for the crash check.
            rows = TradeGoods.GetShipDetailsList(placeId)

            ' The number of empty frames comes from the 積荷 upgrade level, not from the row count.
            ' This allows frames to appear with no ship data in them.
            For slot As Integer = 0 To Game.GetUpgradeLevel(GameState.UpgradeKind.積荷) - 1
                g.DrawImage(Images.GetImage("船情報"), 125 + slot * 150, 460, New Rectangle(0, 0, 120, 160), GraphicsUnit.Pixel)
            Next

            Dim index As Integer = 0
            ' Each row is a CaptainRecord addressed by index. 0 is the name, 1 the flag image key,
            ' 2 the goods image key, 3 the price, 4 the goods name, 5 the cargo count, 6 the
            ' durability and 11 the goods id.
            For Each row As CaptainRecord In rows
                With row
                    Dim text As String

                    ' 航海士名
                    text = .GetText(0)
                    ' Each text field is read, drawn, then written back unchanged with SetText.
                    ' The same pattern repeats for fields 5, 6, 4 and 3.
                    Helpers.DrawAlignedText(g, text, smallFont, New RectangleF(125 + index * 150 + 2, 463, 116, 20), Color.White, StringAlignment.Center, StringAlignment.Center)
                    .SetText(0, text)

                    '国籍マーク
                    g.DrawImage(Images.GetImage(.GetText(1)), 125 + index * 150 + 7, 487, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)

                    ' 積荷数
                    text = .GetText(5)
                    Helpers.DrawAlignedText(g, text, largeFont, New RectangleF(125 + index * 150 + 80, 489, 30, 18), Color.White, StringAlignment.Near, StringAlignment.Center)
                    .SetText(5, text)

                    ' 耐久値
                    text = .GetText(6)
                    Helpers.DrawAlignedText(g, text, largeFont, New RectangleF(125 + index * 150 + 65, 525, 40, 18), Color.White, StringAlignment.Far, StringAlignment.Center)
                    .SetText(6, text)

                    '耐久バー
                    g.DrawImage(Images.GetImage("耐久バー"), 125 + index * 150 + 10, 542, New Rectangle(0, 0, .GetText(6), 9), GraphicsUnit.Pixel)

                    ' Field 6 is also used directly as the durability bar's pixel width a few
                    ' lines below, so it must be numeric text.
                    Dim goodsId As Integer

                    ' An empty goods image key means the ship carries no specialty goods. The
                    ' goods icon, name, price, promotion badges and crash icon are all skipped for
                    ' it.
                    If .GetText(2) <> "" Then
                        ' 特産品マーク
                        g.DrawImage(Images.GetImage("枠特産品"), 125 + index * 150 + 4, 560, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        g.DrawImage(Images.GetImage(.GetText(2)), 125 + index * 150 + 8, 564, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)

                        ' 特産品名
                        text = .GetText(4)
                        Helpers.DrawAlignedText(g, text, smallFont, New RectangleF(125 + index * 150 + 75, 565, 40, 18), Color.White, StringAlignment.Near, StringAlignment.Center)
                        .SetText(4, text)

                        ' 購入価格
                        text = .GetText(3)
                        Helpers.DrawAlignedText(g, text, smallFont, New RectangleF(125 + index * 150 + 75, 591, 40, 18), Color.White, StringAlignment.Near, StringAlignment.Center)
                        .SetText(3, text)

                        ' Assigning the text of field 11 to an Integer relies on implicit
                        ' conversion. Non-numeric text would throw an InvalidCastException here.
                        goodsId = .GetText(11)
                        If Islands.HasPromotion(WorldManager.PromotionKind.流行, goodsId) = True Then
                            g.DrawImage(Images.GetImage("流行"), 125 + index * 150 + 4, 563, New Rectangle(0, 0, 17, 11), GraphicsUnit.Pixel)
                        End If
                        If Islands.HasPromotion(WorldManager.PromotionKind.安売り, goodsId) = True Then
                            g.DrawImage(Images.GetImage("安売り"), 125 + index * 150 + 4 + 32, 563, New Rectangle(0, 0, 17, 11), GraphicsUnit.Pixel)
                        End If

                        '暴落状況を取得
                        Dim efficiency As Integer
                        ' placeId is overwritten the first time a ship with goods is reached.
                        ' Later rows then reuse the resolved place instead of re-checking for 0.
                        If placeId = 0 Then
                            placeId = Game.ShipCount
                        End If
                        efficiency = Islands.CalcVoyageEfficiency(placeId, goodsId)
                        ' Only an efficiency below 100 shows a crash icon. The suffix grows in
                        ' steps of 16. For example, 30 gives 暴落中1, 40 gives 暴落中2, 70 gives 暴落中4
                        ' and 90 gives 暴落中5.
                        If efficiency < 100 Then
                            Dim crashIcon As String = "暴落中"
                            Select Case efficiency
                                Case Is <= 36
                                    crashIcon = crashIcon & "1"
                                Case Is <= 52
                                    crashIcon = crashIcon & "2"
                                Case Is <= 68
                                    crashIcon = crashIcon & "3"
                                Case Is <= 84
                                    crashIcon = crashIcon & "4"
                                Case Else
                                    crashIcon = crashIcon & "5"
                            End Select
                            g.DrawImage(Images.GetImage(crashIcon), 125 + index * 150 + 7, 563, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        End If
                    End If

                    ' The 'n番艦' badge is drawn last so it covers the flag drawn at nearly the same
                    ' spot. Index 0 uses the key 1番艦.
                    g.DrawImage(Images.GetImage(index + 1 & "番艦"), 125 + index * 150 + 4, 484, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                End With
                index += 1
            Next
        End Using
        largeFont.Dispose()
        smallFont.Dispose()

    End Sub

    '航海士リストを表示する
    Public Sub DrawCrewPanel(ByRef source As PictureBox, ByRef overlay As PictureBox, kind As GameState.UpgradeKind, fleetId As Integer)
        ' Builds a pseudo-transparent overlay listing up to six crew for one fleet and kind. The
        ' content is redrawn from scratch on each call.
        Dim largeFont As New Font("MS UI Gothic", 14)
        Dim smallFont As New Font("MS UI Gothic", 12)

        ' The overlay stays hidden while it is redrawn and is shown again only at the end of the
        ' routine.
        overlay.Visible = False

        Dim captured As Bitmap = ControlCapture.CaptureToBitmap(source)

        Using g As Graphics = Graphics.FromImage(overlay.Image)
            g.DrawImage(captured, 0, 0, New Rectangle(overlay.Left, overlay.Top, overlay.Width, overlay.Height), GraphicsUnit.Pixel)
            ' A black fill is laid over the copied backdrop and a gold border is drawn, so the
            ' text below stays readable.
            Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(overlay.Width, overlay.Height), Color.Black, 50)
            Helpers.DrawBorder(g, overlay.Width, overlay.Height, 1, Color.Gold)
            captured.Dispose()

            For slot As Integer = 0 To 5
                ' Slots whose link value is 0 or less are skipped but still keep their grid
                ' position, so gaps stay visible.
                Dim crewId As Integer = Ships.GetFleetLinkValue(kind, fleetId, slot)
                If crewId > 0 Then
                    Dim card = Ships.RenderCrewCard(crewId)
                    ' A two-column grid with 60-pixel rows. For example, slot 3 sits at left =
                    ' half the overlay width and top = 60, and slot 4 at left 0, top 120.
                    Dim left = (overlay.Width \ 2) * (slot Mod 2)
                    Dim top = 60 * (slot \ 2)

                    '航海士アイコン
                    g.DrawImage(card, left, top, New Rectangle(0, 0, card.Width, card.Height), GraphicsUnit.Pixel)
                    '航海士名
                    Helpers.DrawAlignedText(g, Ships.GetCrewName(crewId), smallFont, New RectangleF(left + 60, top + 2, 60, 40), Color.White, StringAlignment.Near, StringAlignment.Center)
                    '行動済
                    If kind < 6 Then
                        ' The acted or not-yet-acted label appears only when kind is below 6. A
                        ' flagged crew member shows a red 行動済; all others show a white 未行動.
                        If Ships.IsMoodFlagged(crewId) = True Then
                            Helpers.DrawAlignedText(g, "行動済", smallFont, New RectangleF(left + 60, top + 42, 60, 20), Color.Red, StringAlignment.Near, StringAlignment.Center)
                        Else
                            Helpers.DrawAlignedText(g, "未行動", smallFont, New RectangleF(left + 60, top + 42, 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center)
                        End If
                    End If
                    ' RenderCrewCard returns a new bitmap each time, and it is disposed once
                    ' drawn.
                    card.Dispose()
                End If

            Next
        End Using

        largeFont.Dispose()
        smallFont.Dispose()
        ' Refresh, BringToFront and Visible are set last, so the finished image appears on top in
        ' one step.
        overlay.Refresh()
        overlay.BringToFront()
        overlay.Visible = True

    End Sub

    '航海士情報を表示する
    Public Sub DrawShipCard(ByRef source As PictureBox, ByRef overlay As PictureBox, crewId As Integer)
        ' Shows one crew member's detail card over a captured backdrop. A crewId of 0 or less only
        ' hides the overlay.
        Dim largeFont As New Font("MS UI Gothic", 14)
        Dim smallFont As New Font("MS UI Gothic", 12)

        overlay.Visible = False

        If crewId > 0 Then
            Dim captured As Bitmap = ControlCapture.CaptureToBitmap(source)

            Using g As Graphics = Graphics.FromImage(overlay.Image)
                ' The capture is disposed right after it is copied. From here on only the
                ' overlay's own image is used.
                g.DrawImage(captured, 0, 0, New Rectangle(overlay.Left, overlay.Top, overlay.Width, overlay.Height), GraphicsUnit.Pixel)
                captured.Dispose()
                Helpers.FillTransparentRectangle(g, New Point(0, 0), New Size(overlay.Width, overlay.Height), Color.Black, 50)
                Helpers.DrawBorder(g, overlay.Width, overlay.Height, 1, Color.Gold)

                '航海士名
                Helpers.DrawAlignedText(g, Ships.GetCrewName(crewId), largeFont, New RectangleF(65, 2, 110, 20), Color.White, StringAlignment.Near, StringAlignment.Center)
                '航海士アイコン
                Dim card = Ships.RenderCrewCard(crewId)
                g.DrawImage(card, 2, 2, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                card.Dispose()

                '能力値と成長度
                For ability As Integer = 0 To 5
                    ' Six abilities laid out in a 2×3 grid 30 pixels apart. For example, ability 3
                    ' is column 1, row 1, so its text starts at x=117, y=90. The growth icon is
                    ' keyed by 成長 plus the rate value.
                    Helpers.DrawAlignedText(g, Ships.GetAbilityName(ability) & " " & Ships.GetAbilityValue(crewId, ability, True, False), largeFont, New RectangleF(2 + (ability Mod 2) * 115, 60 + (ability \ 2) * 30, 110, 20), Color.White, StringAlignment.Near, StringAlignment.Center)
                    g.DrawImage(Images.GetImage("成長" & Ships.GetAbilityRate(crewId, ability)), (ability Mod 2) * 110 + 82, (ability \ 2) * 30 + 60, New Rectangle(0, 0, 17, 20), GraphicsUnit.Pixel)

                    ' The training percent becomes the pixel width of the bar, drawn over a
                    ' 100-pixel base. 50 fills half of it.
                    Dim percent As Integer = Ships.GetTrainingPercent(crewId, ability)
                    '耐久力バーbase
                    g.DrawImage(Images.GetImage("耐久バーbase"), 10 + (ability Mod 2) * 115, 80 + (ability \ 2) * 30, New Rectangle(0, 0, 100, 9), GraphicsUnit.Pixel)
                    '耐久力バー
                    g.DrawImage(Images.GetImage("耐久バー"), 10 + (ability Mod 2) * 115, 80 + (ability \ 2) * 30, New Rectangle(0, 0, percent, 9), GraphicsUnit.Pixel)
                Next

                ' The specialty line is drawn only for a positive id, and the role line below
                ' follows the same rule. A 0 leaves that line blank.
                Dim specialty As Integer = Ships.GetSpecialty(crewId)
                If specialty > 0 Then
                    '特技
                    Helpers.DrawAlignedText(g, Ships.GetSkillName(specialty) & " Lv" & Ships.GetLevel(crewId, False, 1), smallFont, New RectangleF(65, 26, 160, 20), Color.White, StringAlignment.Near, StringAlignment.Near)
                End If

                '役職
                Dim role As Integer = Ships.GetRoleOfCrew(crewId)
                If role > 0 Then
                    '役職
                    Helpers.DrawAlignedText(g, Ships.GetRoleName(role), smallFont, New RectangleF(65, 45, 160, 20), Color.White, StringAlignment.Near, StringAlignment.Near)
                End If

                '航海士アイテム
                Dim itemId As Integer = Ships.GetPort(crewId) '装備中の航海士アイテム
                ' The item frame is drawn in both branches. Only an equipped item (id above 0)
                ' adds its icon, name and an effect text built from the item's Attack and Defense
                ' values.
                If itemId > 0 Then
                    '航海士アイテム情報
                    Dim stats As UnitStats = ShipItems.GetStage(itemId)

                    '航海士アイテム装備枠
                    g.DrawImage(Images.GetImage("枠航海士アイテム"), 2, 152, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    '航海士アイテムアイコン
                    g.DrawImage(Images.GetImage(Ships.GetIconKey(itemId)), 5, 155, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)

                    '航海士アイテム名
                    Helpers.DrawAlignedText(g, stats.Name, largeFont, New RectangleF(60, 152, 170, 20), Color.White, StringAlignment.Near, StringAlignment.Center)
                    '航海士アイテム効果説明
                    Helpers.DrawAlignedText(g, Ships.FormatEffect(stats.Attack, stats.Defense), smallFont, New RectangleF(60, 172, 170, 20), Color.White, StringAlignment.Near, StringAlignment.Center)
                Else
                    '航海士アイテム装備枠
                    g.DrawImage(Images.GetImage("枠航海士アイテム"), 2, 152, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                End If
            End Using

            ' Fonts are disposed in both branches, since the early-hide path also created them.
            overlay.Refresh()
            overlay.Visible = True
            overlay.BringToFront()
            largeFont.Dispose()
            smallFont.Dispose()
        Else
            overlay.Visible = False
            largeFont.Dispose()
            smallFont.Dispose()
        End If
    End Sub

    '行動力回復アイテムを表示する
    Public Sub DrawActionPoints(ByRef icons() As PictureBox)
        ' Ten recovery items are checked, with ids 160–169. Slot n uses the icon 行動力回復(n+1)×10;
        ' for example, slot 2 reads item 162 and uses 行動力回復30.
        Dim quantity As Integer
        For slot As Integer = 0 To 9
            quantity = Ships.GetItemQuantity(160 + slot)
            ' Slots with no items are hidden rather than cleared. A slot that later gains items is
            ' redrawn over its old image.
            If quantity > 0 Then
                Dim frameName As String 'アイコン背景
                Dim iconName As String = "行動力回復" & (slot + 1) * 10
                frameName = ""
                ' The frame is chosen by quantity and capped at 5. For example, 3 gives ES3, and 7
                ' or more gives ES5.
                Select Case quantity
                    Case 1
                        frameName = "ES1"
                    Case 2
                        frameName = "ES2"
                    Case 3
                        frameName = "ES3"
                    Case 4
                        frameName = "ES4"
                    Case Else
                        frameName = "ES5"
                End Select
                Using g As Graphics = Graphics.FromImage(icons(slot).Image)
                    g.DrawImage(Images.GetImage(frameName), 0, 0, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
                    g.DrawImage(Images.GetImage(iconName), 0, 0, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
                End Using
                With icons(slot)
                    .Refresh()
                    .Visible = True
                End With
            Else
                icons(slot).Visible = False
            End If
        Next
    End Sub

    '共有クラス

    Public Class EmptyHolder

    End Class

    ''' <summary>
    ''' Loads the game's sound tracks from a single packed data file into the shared Sounds bank.
    ''' </summary>
    Public Class SoundTrackLoader

        ''' <summary>
        ''' Returns False and registers no sound when Archive.FileExists returns False for the file.
        ''' </summary>
        Public Function LoadSoundTracks() As Boolean
            Dim loaded As Boolean = False

            ' The file is looked up at a fixed path under the application's startup folder, in the
            ' Data subfolder.
            Dim path As String = Application.StartupPath & "\Data\krpe2soundtrial.yrt"
            loaded = Archive.FileExists(path)
            If loaded = True Then
                ' The whole file is read into memory once, and each sound is cut from it by a
                ' start and end offset.
                Dim data = Archive.ReadFile(path)
                ' The offset ranges run back to back, each starting one past the previous end.
                ' Changing one bound means shifting the next start to match.
                Sounds.Register("島", Helpers.TransformByteRange(data, 0, 1530171), 1, 1530172)
                Sounds.Register("航海", Helpers.TransformByteRange(data, 1530172, 3238763), 1, 1708592)
                Sounds.Register("海戦", Helpers.TransformByteRange(data, 3238764, 4431667), 1, 1192904)
                Sounds.Register("お金", Helpers.TransformByteRange(data, 4431668, 4551571), 2, 0)
                Sounds.Register("レベルアップ", Helpers.TransformByteRange(data, 4551572, 4618889), 2, 0)
                Sounds.Register("警報", Helpers.TransformByteRange(data, 4618890, 4661399), 2, 0)
                Sounds.Register("白兵", Helpers.TransformByteRange(data, 4661400, 4692631), 2, 0)
                Sounds.Register("発射", Helpers.TransformByteRange(data, 4692632, 4748557), 2, 0)
            End If
            ' Returns True only when the file exists and all eight sounds were registered.
            Return loaded
        End Function

    End Class


End Module
