''' <summary>
''' Lets the player save and load game state through a full-window slot list, and also provides a
''' scrolling-text story screen and three plain property holders. SaveLoadMenu draws a background
''' bitmap and places a grid and three image buttons on it. Each Show refills the grid from the
''' first 150 bytes of every slot file, and the command button is enabled only after ListRowSelected
''' accepts a row. CommandClicked then calls Confirm, which blocks by pumping messages until the
''' overlay's Closed event clears dialogOpen, and only after that does WriteSave or ReadSave run. A
''' slot file is a plain profile header padded into 150 bytes, followed by an encoded body of six
''' comma-joined state strings that are read back in the same order. StoryScreen builds tagged text
''' containing the player's name, plays it through a movie control, and raises a finished event
''' after PlayScrollText returns.
''' </summary>
Public Class SaveLoadMenu
    ''' <summary>
    ''' Full-window surface that hosts every child control; its Enabled flag is switched off to
    ''' block input while a confirmation, load or hand-off is in progress.
    ''' </summary>
    Private WithEvents Disp As Windows.Forms.PictureBox
    Private WithEvents cList As GraphicalGridControl
    Private WithEvents cTitle As ImageButton
    Private WithEvents cBack As ImageButton
    Private WithEvents cCmd As ImageButton
    ''' <summary>
    ''' Created anew inside each Confirm call and set back to Nothing afterwards; its Closed event
    ''' is what ends Confirm's wait loop.
    ''' </summary>
    Private WithEvents cMSG As ControlCapture.DialogOverlay

    ''' <summary>
    ''' Set True just before the overlay is shown and cleared only by MessageClosed; Confirm keeps
    ''' looping while it stays True.
    ''' </summary>
    Private dialogOpen As Boolean = False
    Public Event TitleRequested As TitleRequestedHandler
    Public Event BackRequested As BackRequestedHandler
    Public Event LoadCompleted As LoadCompletedHandler
    Public Event ConfirmOpening As ConfirmOpeningHandler
    Public Event ConfirmClosed As ConfirmClosedHandler
    ''' <summary>
    ''' Compared against "title", "load" and "save" by Show, ListRowSelected and CommandClicked to
    ''' choose captions, row rules and the action taken.
    ''' </summary>
    Dim currentMode As String = ""
    ''' <summary>
    ''' One-based slot number, equal to the zero-based grid row plus one; 0 means no usable row is
    ''' selected.
    ''' </summary>
    Private selectedSlot As Integer

    ''' <summary>
    ''' Slot 20 is also the last slot RefreshList lists, so a quick save appears as row 20 and
    ''' overwrites whatever that slot held.
    ''' </summary>
    Public Sub SaveQuickSlot()
        WriteSave(20)
    End Sub
    ''' <summary>
    ''' Skips the 150-byte plain header, decodes the remainder and splits it on commas, then hands
    ''' each of the six parts to its subsystem in the same order WriteSave joined them. If the split
    ''' does not give exactly six parts, for example because a comma appears inside a part, nothing
    ''' is loaded.
    ''' </summary>
    Private Sub ReadSave(ByVal id As Integer)
        Dim filename As String = Application.StartupPath & "\Save\krpe2_" & id & ".sav"
        Dim tmp() As Byte = Screens.Archive.ReadFile(filename)

        ' An upper bound of tmp.Length - 151 gives exactly tmp.Length - 150 elements, so a
        ' 1000-byte file yields an 850-byte body.
        Dim body(tmp.Length - 151) As Byte
        Helpers.MoveMemory(body(0), tmp(150), tmp.Length - 150)
        ' The key must be identical to the one WriteSave encodes with, or the decoded text will
        ' not split into six fields.
        Dim bodydec() As Byte = Helpers.DecodeBytes(body, "王国見聞録2")
        Dim str As String = Text.Encoding.Unicode.GetString(bodydec)
        Dim datall() As String = str.Split(",")
        If UBound(datall) = 5 Then
            Screens.Game.LoadSaveData(datall(0))
            Screens.Calendar.Deserialize(datall(1))
            Screens.Islands.LoadState(datall(2))
            Screens.Ships.Load(datall(3))
            Screens.Crew.Load(datall(4))
            Screens.TradeGoods.DeserializeState(datall(5))
        End If
    End Sub
    ''' <summary>
    ''' Builds the 150-byte header from the profile string and the body from six state strings; the
    ''' order of tmp(0) through tmp(5) must stay in step with the order ReadSave uses.
    ''' </summary>
    Private Sub WriteSave(ByVal id As Integer)
        Dim filename As String = Application.StartupPath & "\Save\krpe2_" & id & ".sav"

        ' This profile string is what RefreshList later splits on backslashes into the eleven
        ' display fields.
        Dim head() As Byte = Text.Encoding.Unicode.GetBytes(Screens.Game.GetProfileData)
        Dim tmp(5) As String
        tmp(0) = Screens.Game.GetSaveData
        tmp(1) = Screens.Calendar.Serialize
        tmp(2) = Screens.Islands.SerializeState
        tmp(3) = Screens.Ships.Save
        tmp(4) = Screens.Crew.Serialize
        tmp(5) = Screens.TradeGoods.SerializeState
        Dim joint As String = String.Join(",", tmp)
        Dim bodynon() As Byte = Text.Encoding.Unicode.GetBytes(joint)
        Dim body() As Byte = Helpers.EncodeBytes(bodynon, "王国見聞録2")
        ' An upper bound of 150 + UBound(body) gives 150 header bytes plus the full body. Header
        ' bytes past head.Length stay zero, so a 120-byte profile is followed by 30 zero bytes
        ' before the body starts.
        Dim datall(150 + UBound(body)) As Byte
        '先頭150バイトは非暗号化データ
        Helpers.MoveMemory(datall(0), head(0), head.Length)
        '暗号化データ
        Helpers.MoveMemory(datall(150), body(0), UBound(body) + 1)

        '書き込み
        Screens.Archive.CreateFolder(filename)
        ' The call above receives the file path, so the save folder exists before this write.
        Screens.Archive.WriteFile(filename, datall)

    End Sub
    ''' <summary>
    ''' Maps play-style indexes 0 to 4 to their display names; any other value returns the
    ''' invalid-data label. It is Shared, so callers do not need a menu instance.
    ''' </summary>
    Public Shared Function GetPlayStyleName(ByVal e As Integer) As String
        Dim resudt As String = ""
        Select Case e
            Case 0
                resudt = "あっさり"
            Case 1
                resudt = "さくさく"
            Case 2
                resudt = "標準"
            Case 3
                resudt = "じっくり"
            Case 4
                resudt = "どっぷり"
            Case Else
                resudt = "無効なデータ"
        End Select

        Return resudt
    End Function
    ''' <summary>
    ''' Builds one row for each slot from 1 to 20, reading only each file's 150-byte header. Column
    ''' 1 holds the slot number. Rows with no file, or whose header does not split into exactly
    ''' eleven fields, get "No DATA" in column 2, and ListRowSelected relies on that text to refuse
    ''' loading those rows.
    ''' </summary>
    Private Sub RefreshList()
        Dim did As Integer
        Dim filename As String

        Dim lmall As New ArrayList
        For did = 1 To 20
            filename = Application.StartupPath & "\Save\krpe2_" & did & ".sav"
            Dim list As New CaptainRecord(11)
            With list
                .SetText(0, 0)
                .SetText(1, did)

                If Screens.Archive.FileExists(filename) Then
                    Dim dettmp() As Byte = Screens.Archive.ReadHead(filename, 150)
                    Dim detstr As String = Text.Encoding.Unicode.GetString(dettmp, 0, dettmp.Length)
                    Dim datall() As String = detstr.Split("\")
                    If UBound(datall) = 10 Then
                        .SetText(2, datall(0))
                        ' The string field is converted implicitly to Integer before the name
                        ' lookup.
                        .SetText(3, GetPlayStyleName(datall(1)))
                        Dim txint As Integer = datall(2)
                        ' Turns are grouped into seasons of 20. A stored value of 45 gives season
                        ' (44 \ 20) + 1 = 3 and turn (44 Mod 20) + 1 = 5, which the next two lines
                        ' render as "3Season05Turn".
                        Dim txint2 As String = ((txint - 1) Mod 20) + 1
                        If txint2.Length = 1 Then txint2 = "0" & txint2
                        .SetText(4, ((txint - 1) \ 20) + 1 & "Season" & txint2 & "Turn")
                        .SetText(5, datall(3))
                        .SetText(6, datall(4) & "人")
                        .SetText(7, datall(5))
                        .SetText(8, datall(6))
                        .SetText(9, datall(7))
                        ' Fields 8 and 9 are shown as formatted time spans.
                        .SetText(10, Helpers.FormatTimeSpan(datall(8), True))
                        .SetText(11, Helpers.FormatTimeSpan(datall(9), True))
                    Else
                        .SetText(2, "No DATA")
                        .SetText(3, "SaveData Error")
                        ' Shows the split's upper bound, one less than the field count found, so a
                        ' malformed header can be told apart from an empty slot.
                        .SetText(4, UBound(datall))
                    End If
                Else
                    'データが無い
                    .SetText(2, "No DATA")
                End If
            End With
            lmall.Add(list)
        Next
        With cList
            .SortOnClick = False
            ' The grid is rebuilt from scratch on every Show and after every save.
            .LoadGrid(Screens.Tables.GetTable("ゲームデータ"), lmall, True)
        End With
    End Sub
    ''' <summary>
    ''' Title mode disables Back and uses the load caption. Load mode and every other mode keep Back
    ''' enabled, with the save caption used for anything other than "load". The list is refreshed
    ''' before Disp is raised to the front and accepts input.
    ''' </summary>
    Public Sub Show(ByVal mode As String)
        currentMode = mode
        If currentMode = "title" Then
            cBack.Enabled = False
            cCmd.Caption = "ロード"
        Else
            cBack.Enabled = True
            If currentMode = "load" Then
                cCmd.Caption = "ロード"
            Else
                cCmd.Caption = "セーブ"
            End If
        End If

        RefreshList()
        ' Enabled is set True again only in ListRowSelected, once a usable row is checked.
        cCmd.Enabled = False


        Disp.Enabled = True
        Disp.Visible = True
        Disp.BringToFront()
    End Sub
    ''' <summary>
    ''' Copies the top-left region of the background image, sized to the owner form, into a new
    ''' bitmap. The buttons and grid are given that same bitmap to draw on, so they render over the
    ''' shared background at fixed positions.
    ''' </summary>
    Public Sub New(ByVal master As Form)
        Disp = New Windows.Forms.PictureBox
        Dim mapBase As New Bitmap(master.Width, master.Height)
        With Graphics.FromImage(mapBase)
            .DrawImage(Screens.Images.GetImage("設定"), 0, 0, New Rectangle(0, 0, mapBase.Width, mapBase.Height), GraphicsUnit.Pixel)
            .Dispose()
        End With
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(master.Width, master.Height)
            .Image = mapBase
            .Enabled = False
            .Visible = True
        End With
        master.Controls.Add(Disp)

        cList = New GraphicalGridControl(New Point(20, 50), Disp.Image, False)
        With cList
            .CheckEnabled = False
            .SortOnClick = False
            ' Twenty-one visible rows is more than the 20 slot rows RefreshList creates.
            .VisibleRows = 21
            .SetScrollBarImage(Screens.Images.GetImage("スクロール"))
        End With
        Disp.Controls.Add(cList)
        cBack = New ImageButton(New Point(850, 550), New Size(150, 25))
        With cBack
            .FontSize = 14
            .DrawOnto(Disp.Image)
            .Caption = "戻る"
        End With
        Disp.Controls.Add(cBack)
        cTitle = New ImageButton(New Point(50, 550), New Size(150, 25))
        With cTitle
            .FontSize = 14
            .DrawOnto(Disp.Image)
            .Caption = "タイトルへ"
        End With
        Disp.Controls.Add(cTitle)
        cCmd = New ImageButton(New Point(425, 550), New Size(200, 25))
        With cCmd
            .FontSize = 14
            .DrawOnto(Disp.Image)
        End With
        Disp.Controls.Add(cCmd)
    End Sub
    ''' <summary>
    ''' Disp is disabled before the event is raised so this menu stops taking input once the owner
    ''' takes over.
    ''' </summary>
    Private Sub BackClicked() Handles cBack.ButtonClick
        Disp.Enabled = False
        RaiseEvent BackRequested()
    End Sub
    ''' <summary>
    ''' Leaving for the title needs a Yes answer; all sounds are stopped before the owner is
    ''' notified.
    ''' </summary>
    Private Sub TitleClicked() Handles cTitle.ButtonClick
        If Confirm("タイトルに戻っていいですか？") Then
            Disp.Enabled = False
            Screens.Sounds.StopAll()
            RaiseEvent TitleRequested()
        End If
    End Sub
    ''' <summary>
    ''' idx is a zero-based row. In load or title mode, a checked row with "No DATA" in column 2
    ''' clears the selection. In save mode, any checked row is accepted, including empty ones.
    ''' Unchecking a row always clears the selection and disables the command button.
    ''' </summary>
    Private Sub ListRowSelected(ByVal idx As Integer, ByVal mdx As Integer) Handles cList.RowSelected
        If cList.IsRowChecked(idx) Then
            If currentMode = "load" OrElse currentMode = "title" Then
                If cList.GetCellValue(idx, 2) <> "No DATA" Then
                    selectedSlot = idx + 1
                    cCmd.Enabled = True
                Else
                    selectedSlot = 0
                    cCmd.Enabled = False
                End If
            Else
                selectedSlot = idx + 1
                cCmd.Enabled = True
            End If
        Else
            selectedSlot = 0
            cCmd.Enabled = False
        End If
    End Sub
    Private Sub ListSoundRequested(ByVal rb As String) Handles cList.SoundRequested

    End Sub
    Private Sub BackNotified(ByVal rb As String) Handles cBack.HoverStarted
    End Sub
    Private Sub TitleNotified(ByVal rb As String) Handles cTitle.HoverStarted

    End Sub

    ''' <summary>
    ''' Clearing this flag is the only thing that lets Confirm's polling loop finish.
    ''' </summary>
    Private Sub MessageClosed() Handles cMSG.Closed
        dialogOpen = False
    End Sub
    ''' <summary>
    ''' Disables Disp, captures it to a bitmap, darkens and frames a centered 480x360 box, and shows
    ''' a Yes/No overlay on the main form. It then polls every 100 ms with DoEvents until the
    ''' overlay closes, and returns IsConfirmed. On a 1120x630 window the box sits at (320, 135).
    ''' Disp is re-enabled before returning, whatever the answer.
    ''' </summary>
    Private Function Confirm(ByVal settitle As String) As Boolean
        Disp.Enabled = False
        RaiseEvent ConfirmOpening()
        Dim mapSize As New Size(480, 360)
        Dim mapLoc As New Point((Disp.Width - mapSize.Width) \ 2, (Disp.Height - mapSize.Height) \ 2)
        Dim mapbase As Bitmap = ControlCapture.CaptureToBitmap(Disp)
        Helpers.OverlayColorRectangle(mapbase, mapLoc, mapSize, Color.Black, 50)
        Helpers.DrawBitmapBorder(mapbase, mapLoc, mapSize, Color.Gold, 1)
        dialogOpen = True

        ' The overlay is hosted on the main form rather than on Disp, which is why Disp is brought
        ' to the front again once the dialog ends.
        cMSG = New ControlCapture.DialogOverlay(Screens.MainForm, mapLoc, mapSize, mapbase, "はい", "いいえ")
        cMSG.ShowMessage(settitle, True, False, 10, "")

        Application.DoEvents()

        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop Until dialogOpen = False
        Application.DoEvents()
        ' The answer is read before the overlay's bitmap is released and the reference is cleared.
        Dim iorn As Boolean = cMSG.IsConfirmed
        mapbase.Dispose()

        Disp.BringToFront()
        cMSG.ReleaseBitmap()
        cMSG = Nothing
        RaiseEvent ConfirmClosed()
        Disp.Enabled = True
        Return iorn

    End Function
    ''' <summary>
    ''' In "save" mode, a confirmed write is followed by RefreshList so the new header appears at
    ''' once. Every other mode takes the load path and raises LoadCompleted after ReadSave. The
    ''' selected slot number is included in the prompt text.
    ''' </summary>
    Private Sub CommandClicked() Handles cCmd.ButtonClick
        Disp.Enabled = False
        If currentMode = "save" Then
            If Confirm(selectedSlot & "番にデータを記録します") Then
                WriteSave(selectedSlot)
                RefreshList()
            End If
            Disp.Enabled = True
        Else
            If Confirm(selectedSlot & "番のデータを読み込みます") Then
                ReadSave(selectedSlot)
                RaiseEvent LoadCompleted()
            Else
                Disp.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' All five events carry no arguments; handlers only learn that the action happened.
    ''' </summary>
    Public Delegate Sub TitleRequestedHandler()
    Public Delegate Sub BackRequestedHandler()
    Public Delegate Sub LoadCompletedHandler()
    Public Delegate Sub ConfirmClosedHandler()
    Public Delegate Sub ConfirmOpeningHandler()
End Class
''' <summary>
''' Plays either the prologue or the ending as scrolling text over a darkened copy of the
''' background.
''' </summary>
Public Class StoryScreen
    Public Event PrologueFinished As PrologueFinishedHandler
    Public Event EndingFinished As EndingFinishedHandler
    Private WithEvents cMovie As GraphicalMovieControl
    Private WithEvents Disp As Windows.Forms.PictureBox
    ''' <summary>
    ''' Concatenates the story text with gold color tags around the player's name for the movie
    ''' control to render. The final line names the region looked up from the calendar's current
    ''' region index, cast to GuildManager.RegionId.
    ''' </summary>
    Private Sub PlayPrologue()
        Dim htm As String = ""

        htm &= "ロンデール王国暦256年" & vbCrLf
        htm &= "ロンデール王国領ローフェ諸島に<color=#ffd700>" & Screens.Game.PlayerName & "</color>は住んでいた" & vbCrLf & vbCrLf
        htm &= "商人戦争と呼ばれたロンデール王国と王国御用達商人に端を発する経済戦争は、" & vbCrLf
        htm &= "世界各国と有力商人を巻き込んだ争いに発展した" & vbCrLf & vbCrLf
        htm &= "国民を味方につけ優勢だったロンデール王国は、国王の死を起点に雪崩のように崩れ、" & vbCrLf
        htm &= "王国御用達商人の逆転勝利に終わった" & vbCrLf & vbCrLf
        htm &= "この結果、商人による政治支配が復活し、ロンデール国民は再び商人に有利な取引を余儀なくされた" & vbCrLf & vbCrLf
        htm &= "ローフェ諸島はロンデール王国領であるが、地理的に距離があり王国御用達商人の支配を免れたが、" & vbCrLf
        htm &= "観光で成り立つようになっていた経済は、商人戦争後の不況と王国御用達商人の復活で危機に直面していた" & vbCrLf & vbCrLf
        htm &= "特に影響を受けたのが、船の値段である" & vbCrLf
        htm &= "５０年前まで、船は足であり、一人一隻持っているのが当たり前だったが、" & vbCrLf
        htm &= "伝説のローフェ諸島への渡航方法が解明されると、優秀な船大工が各国にスカウトされて去り、" & vbCrLf
        htm &= "いつしか大型船の設計図は失われ、船大工の腕も落ち、船の生産速度は加速度的に遅くなっていた" & vbCrLf & vbCrLf
        htm &= "船を失った者は島で生産者となり、船を持つものは商人となった" & vbCrLf
        htm &= "一部の船を持つ者が商人を襲う海賊になると、商人はギルドを作って対抗した" & vbCrLf & vbCrLf & vbCrLf
        htm &= "<color=#ffd700>" & Screens.Game.PlayerName & "</color>には夢があった" & vbCrLf & vbCrLf
        htm &= "ロンデール王国を飛び出し、ローフェ諸島で力を蓄え王国御用達商人に挑んだ" & vbCrLf & "交易王<color=#ffd700>" & Screens.Game.PlayerName & "</color>" & vbCrLf
        htm &= "自分と同じ名前を持つこの王のようにローフェ諸島から世界に挑みたい！" & vbCrLf & vbCrLf
        htm &= "そのためには島の生産物を支配するギルドに入会しなければならない" & vbCrLf
        htm &= "ギルドに入会するには商人にならなければならず、商人になるには船が要る" & vbCrLf
        htm &= "生産者の息子である<color=#ffd700>" & Screens.Game.PlayerName & "</color>には高価な船を手に入れる術はない" & vbCrLf & vbCrLf
        htm &= "ある日、海賊に襲われたのか、いまにも沈没しそうなほどダメージを受けた、" & vbCrLf
        htm &= "無人の小型船が<color=#ffd700>" & Screens.Game.PlayerName & "</color>のいる島に流れ着いた" & vbCrLf & vbCrLf
        htm &= "無人の船は発見者のもの、ローフェ諸島の古来からのルールにより、" & vbCrLf & "船を手に入れた<color=#ffd700>" & Screens.Game.PlayerName & "</color>は、"
        htm &= "５年の歳月をかけて船を修理し、晴れて商人になった" & vbCrLf
        htm &= "<color=#ffd700>" & Screens.Calendar.GetRegionName(CType(Screens.Calendar.GetCurrentRegionIndex(), GuildManager.RegionId)) & "</color>への入会を認められると幼馴染を誘い、海へでた"

        cMovie.Visible = True

        cMovie.PlayScrollText(htm, 125, 5000)

    End Sub
    ''' <summary>
    ''' The ending music is started before the text is built, so it is already playing when the
    ''' scroll begins; a staff roll follows the story.
    ''' </summary>
    Private Sub PlayEnding()
        Dim htm As String = ""
        Screens.Sounds.Play("エンディング")
        htm &= "すべてのギルドでトップを取った<color=#ffd700>" & Screens.Game.PlayerName & "</color>は、ローフェ諸島で最も尊敬を集める存在となった" & vbCrLf
        htm &= "ロンデール王国を支配する王国御用達商人はこれを危険視し、あの手この手の妨害を仕掛けてきた" & vbCrLf
        htm &= "地理的に離れていることも幸いし、散発的な妨害にとどまり、致命傷には到らなかった" & vbCrLf & vbCrLf
        htm &= "しかしローフェ諸島で生産した特産品の売買には、" & vbCrLf
        htm &= "２０％の税金がかけられることがロンデール議会で制定されると、" & vbCrLf
        htm &= "ローフェ諸島で<color=#ffd700>" & Screens.Game.PlayerName & "</color>に反抗してきた勢力も彼を支持し、" & vbCrLf & vbCrLf
        htm &= "ローフェ諸島はロンデール王国から独立を宣言した" & vbCrLf & vbCrLf
        htm &= "独立を認めないロンデール王国は艦隊を差し向けたが、錬度、士気ともに低く、" & vbCrLf
        htm &= "<color=#ffd700>" & Screens.Game.PlayerName & "</color>の寝返り工作などの計略で艦隊は、ローフェ諸島側に吸収された" & vbCrLf
        htm &= "戦力を増したローフェ諸島の艦隊が、ロンデール王国の港に現れ、" & vbCrLf
        htm &= "首都ロンデリアに向け砲撃を開始すると、すぐさまロンデール王国は講和条約を締結、独立を承認した" & vbCrLf & vbCrLf
        htm &= "独立すると、<color=#ffd700>" & Screens.Game.PlayerName & "</color>は特定のギルドを優遇することなく、また生産者にも平等な改革に着手し、" & vbCrLf
        htm &= "ローフェ諸島は５０年前と同じように世界各国と渡り合えるようになり、" & vbCrLf
        htm &= "ローフェの奇跡と呼ばれるようになった" & vbCrLf & vbCrLf & vbCrLf
        htm &= "　スタッフロール" & vbCrLf & vbCrLf
        htm &= "　≪王国見聞録Ⅱ≫" & vbCrLf & vbCrLf
        htm &= "　§製作" & vbCrLf & vbCrLf
        htm &= "　ixrotra" & vbCrLf & vbCrLf
        htm &= "　§企画" & vbCrLf & vbCrLf
        htm &= "　almetia" & vbCrLf & vbCrLf
        htm &= "　§プログラム" & vbCrLf & vbCrLf
        htm &= "　almetia" & vbCrLf & vbCrLf
        htm &= "　§素材提供" & vbCrLf & vbCrLf
        htm &= "　＜グラフィック合成器＞" & vbCrLf & vbCrLf
        htm &= "　SmokingWOLF様" & vbCrLf & vbCrLf
        htm &= "　＜ＢＧＭ＞" & vbCrLf & vbCrLf
        htm &= "　MusMus様" & vbCrLf & vbCrLf
        htm &= "　＜ＳＥ＞" & vbCrLf & vbCrLf
        htm &= "　ザ･マッチメイカァズ2nd様" & vbCrLf & vbCrLf
        cMovie.Visible = True

        cMovie.PlayScrollText(htm, 100, 2000)

    End Sub
    ''' <summary>
    ''' A value of 0 plays the prologue and 1 plays the ending; any other value plays nothing and
    ''' raises no event, but still hides the screen. The finished event is raised before Disp and
    ''' the movie control are hidden, so handlers run while this screen is still visible.
    ''' </summary>
    Public Sub PlayScene(ByVal tme As Integer)
        Disp.Enabled = True
        Disp.Visible = True
        Disp.BringToFront()

        If tme = 0 Then
            ' Pending messages are processed so the newly shown screen can paint before the
            ' prologue starts.
            Application.DoEvents()
            PlayPrologue()
        ElseIf tme = 1 Then
            PlayEnding()
        End If
        Disp.Enabled = False
        If tme = 0 Then
            RaiseEvent PrologueFinished()
        ElseIf tme = 1 Then
            RaiseEvent EndingFinished()
        End If
        Disp.Visible = False
        cMovie.Visible = False
    End Sub
    ''' <summary>
    ''' Builds a fixed 1120x630 bitmap from the top-left of the background image and lays a black
    ''' fill of strength 50 over it. Disp starts hidden and disabled until PlayScene shows it.
    ''' </summary>
    Public Sub New(ByVal master As Form)
        Dim mapTemp As New Bitmap(1120, 630)
        mapTemp.SetResolution(96.012, 96.012)
        Dim mapGraphics As Graphics = Graphics.FromImage(mapTemp)
        With mapGraphics
            .DrawImage(Screens.Images.GetImage("設定"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
            Helpers.FillTransparentRectangle(mapGraphics, New Point(0, 0), mapTemp.Size, Color.Black, 50)
            .Dispose()
        End With

        Disp = New Windows.Forms.PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(1120, 630)
            .Image = mapTemp
            .Visible = False
            .Enabled = False
        End With
        master.Controls.Add(Disp)


        ' The movie control is given Disp's bitmap, so the text scrolls over the darkened
        ' background.
        cMovie = New GraphicalMovieControl(New Point(150, 20), New Size(1000, 600))
        With cMovie
            .FontSize = 12
            .IsBold = True
            .StrokeWidth = 0
            .OutlineWidth = 0
            .LoadImage(Disp.Image)
            .Visible = True
        End With
        Disp.Controls.Add(cMovie)
    End Sub
    ''' <summary>
    ''' A click only pumps pending messages; it does not skip or end the scene.
    ''' </summary>
    Private Sub Disp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Disp.Click
        Application.DoEvents()
    End Sub

    Public Delegate Sub PrologueFinishedHandler()
    Public Delegate Sub EndingFinishedHandler()
End Class

''' <summary>
''' Holds two integers, an enabled flag and an owner id, with no validation or link between them.
''' </summary>
Public Class ProgressState
    Public Property PrimaryValue() As Integer
        Get
            Return mPrimaryValue
        End Get
        Set(ByVal value As Integer)
            mPrimaryValue = value
        End Set
    End Property
    Private mPrimaryValue As Integer
    Public Property SecondaryValue() As Integer
        Get
            Return mSecondaryValue
        End Get
        Set(ByVal value As Integer)
            mSecondaryValue = value
        End Set
    End Property
    Private mSecondaryValue As Integer
    Public Property IsEnabled() As Boolean
        Get
            Return mIsEnabled
        End Get
        Set(ByVal value As Boolean)
            mIsEnabled = value
        End Set
    End Property
    Private mIsEnabled As Boolean
    Public Property OwnerId() As Integer
        Get
            Return mOwnerId
        End Get
        Set(ByVal value As Integer)
            mOwnerId = value
        End Set
    End Property
    Private mOwnerId As Integer
End Class

''' <summary>
''' Stores seven integer stats exactly as they are set, with no range checks.
''' </summary>
Public Class StatBlock2
    Public Property Strength() As Integer
        Get
            Return mStrength
        End Get
        Set(ByVal value As Integer)
            mStrength = value
        End Set
    End Property
    Private mStrength As Integer
    Public Property Agility() As Integer
        Get
            Return mAgility
        End Get
        Set(ByVal value As Integer)
            mAgility = value
        End Set
    End Property
    Private mAgility As Integer
    Public Property Intellect() As Integer
        Get
            Return mIntellect
        End Get
        Set(ByVal value As Integer)
            mIntellect = value
        End Set
    End Property
    Private mIntellect As Integer
    Public Property Vitality() As Integer
        Get
            Return mVitality
        End Get
        Set(ByVal value As Integer)
            mVitality = value
        End Set
    End Property
    Private mVitality As Integer
    Public Property Luck() As Integer
        Get
            Return mLuck
        End Get
        Set(ByVal value As Integer)
            mLuck = value
        End Set
    End Property
    Private mLuck As Integer
    Public Property Charm() As Integer
        Get
            Return mCharm
        End Get
        Set(ByVal value As Integer)
            mCharm = value
        End Set
    End Property
    Private mCharm As Integer
    Public Property Fortune() As Integer
        Get
            Return mFortune
        End Get
        Set(ByVal value As Integer)
            mFortune = value
        End Set
    End Property
    Private mFortune As Integer
End Class
''' <summary>
''' Holds an amount, a count and a rate; nothing here computes any one of them from the others.
''' </summary>
Public Class Transaction
    Public Property Amount() As Integer
        Get
            Return mAmount
        End Get
        Set(ByVal value As Integer)
            mAmount = value
        End Set
    End Property
    Private mAmount As Integer
    Public Property Count() As Integer
        Get
            Return mCount
        End Get
        Set(ByVal value As Integer)
            mCount = value
        End Set
    End Property
    Private mCount As Integer
    Public Property Rate() As Double
        Get
            Return mRate
        End Get
        Set(ByVal value As Double)
            mRate = value
        End Set
    End Property
    Private mRate As Double
End Class
