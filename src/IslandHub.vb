''' <summary>
''' IslandHub creates one instance of each game screen on a shared Form and acts as the switchboard
''' between them and the host. Port menu choices open the matching screen, and most screens' back or
''' exit events return to the port through ShowTurn. The voyage path runs from SailingMap's chosen
''' island into SeaMapView, then into BattleScreen for encounters, and ends on HarborScreen's result
''' view. Screen dialogs are reported upward as RefreshRaised before and ChangedRaised after, while
''' save, load and system commands leave as CommandRaised strings. BuildPanels must run before
''' anything else, because every handler and Shutdown dereferences fields that stay Nothing until
''' then.
''' </summary>
Public Class IslandHub
#Region "画面"
	''' <summary>
	''' Declaring these WithEvents makes each Handles clause below attach automatically when
	''' BuildPanels assigns a field, and detach from the old instance if the field is assigned
	''' again.
	''' </summary>
	Private WithEvents cPort As IslandScreen
	Private WithEvents cTrade As PortShopForm
	Private WithEvents cAdventure As ExplorationPanel
	Private WithEvents cResearch As SurveyScreen
	Private WithEvents cDig As ExcavationPanel
	Private WithEvents cTrick As VoyagePanel
	Private WithEvents cTraining As ExpeditionScreen
	Private WithEvents cGuild As GuildPanel
	Private WithEvents cEnergy As TownMenu
	Private WithEvents cAP As ExchangeScreen
	Private WithEvents cPub As BartenderPanel
	Private WithEvents cDoc As ShipyardScreen
	Private WithEvents cFormation As PortScreen
	Private WithEvents cVoyage As SailingMap
	Private WithEvents cJourney As SeaMapView
	Private WithEvents cResult As HarborScreen
	Private WithEvents cSubjugate As SortieScreen
	Private WithEvents cInfomation As PortMapPanel
	Private WithEvents cBattle As BattleScreen
	Private WithEvents cEstablish As SettingsMenu
#End Region


	''' <summary>
	''' Creates no panels. Calling Shutdown, or any path that reaches a field, before BuildPanels
	''' would raise a NullReferenceException.
	''' </summary>
	Public Sub New()
	End Sub

	''' <summary>
	''' Builds every panel against the same Form. Before each of the first fourteen constructions,
	''' it raises MessageRaised with a label so the host can report progress. The seven panels from
	''' SailingMap onward are all built under the single "出航" message. Calling this again replaces
	''' every panel, and WithEvents rewires the handlers to the new instances.
	''' </summary>
	Public Sub BuildPanels(ByRef e As Form)
		RaiseEvent MessageRaised("港")
		cPort = New IslandScreen(e)
		RaiseEvent MessageRaised("商店街")
		cTrade = New PortShopForm(e)
		RaiseEvent MessageRaised("探検")
		cAdventure = New ExplorationPanel(e)
		RaiseEvent MessageRaised("調査")
		cResearch = New SurveyScreen(e)
		RaiseEvent MessageRaised("発掘")
		cDig = New ExcavationPanel(e)
		RaiseEvent MessageRaised("計略")
		cTrick = New VoyagePanel(e)
		RaiseEvent MessageRaised("訓練")
		cTraining = New ExpeditionScreen(e)
		RaiseEvent MessageRaised("ギルド")
		cGuild = New GuildPanel(e)
		RaiseEvent MessageRaised("行動力回復")
		cEnergy = New TownMenu(e)
		RaiseEvent MessageRaised("AP交換")
		cAP = New ExchangeScreen(e)
		RaiseEvent MessageRaised("酒場")
		cPub = New BartenderPanel(e)
		RaiseEvent MessageRaised("造船所")
		cDoc = New ShipyardScreen(e)
		RaiseEvent MessageRaised("編成")
		cFormation = New PortScreen(e)
		RaiseEvent MessageRaised("出航")
		cVoyage = New SailingMap(e)
		cJourney = New SeaMapView(e)
		cResult = New HarborScreen(e)
		cSubjugate = New SortieScreen(e)
		cInfomation = New PortMapPanel(e)
		cBattle = New BattleScreen(e)
		cEstablish = New SettingsMenu(e)
	End Sub

	''' <summary>
	''' Plays the "島" warp sound unless the caller passes False, then shows the port turn. The same
	''' two steps run when the result screen raises Proceeded.
	''' </summary>
	Public Sub Shutdown(Optional ByVal アニメーション As Boolean = True)
		If アニメーション = True Then Screens.Sounds.ワープ操作("島")
		cPort.ShowTurn()
	End Sub

	Private Sub cTrade_ScreenClosed() Handles cTrade.ScreenClosed
		cPort.ShowTurn()
	End Sub

	''' <summary>
	''' Trade sale and action events map to RefreshRaised and ChangedRaised. The other screens
	''' follow the same pairing below.
	''' </summary>
	Private Sub cTrade_SaleCompleted() Handles cTrade.SaleCompleted
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cTrade_ActionDone() Handles cTrade.ActionDone
		RaiseEvent ChangedRaised()
	End Sub

	''' <summary>
	''' 港→他の画面
	''' </summary>
	''' <param name="s"></param>
	''' <remarks></remarks>
	Private Sub cPort_ShopSelected(ByVal s As String) Handles cPort.ShopSelected
		' Dispatches on the exact menu string. A string matching no case does nothing. "交易" opens
		' the trade screen, even though its build message used a different label. SeaMapView,
		' HarborScreen and BattleScreen have no menu entry and are reached only through voyage and
		' battle events.
		Select Case s
			Case "交易"
				cTrade.ShowTradeHome()
			Case "探検"
				cAdventure.RefreshAreas()
			Case "調査"
				cResearch.RefreshMap()
			Case "発掘"
				cDig.RefreshSlots()
			Case "計略"
				cTrick.StartSale()
			Case "訓練"
				cTraining.Begin()
			Case "ギルド"
				cGuild.ShowRequests()
			Case "行動力回復"
				cEnergy.ShowMenu()
			Case "AP交換"
				cAP.ResetScreen()
			Case "酒場"
				cPub.RefreshSlots()
			Case "造船所"
				cDoc.OpenRepair()
			Case "編成"
				cFormation.BeginRoleChange()
			Case "出航"
				cVoyage.ShowMap()
			Case "討伐"
				cSubjugate.ShowMap()
			Case "情報"
				cInfomation.ShowProfilePage()
			Case "セーブ"
				' Save and load are not handled here. They are turned into the lowercase commands
				' "save" and "load" for the host.
				RaiseEvent CommandRaised("save")
			Case "ロード"
				RaiseEvent CommandRaised("load")
			Case "システム"
				cEstablish.LoadSettings()
		End Select
	End Sub

	''' <summary>
	''' Every screen's exit or back event, whatever its name, returns to the port turn. The handlers
	''' that follow repeat this for each panel.
	''' </summary>
	Private Sub cAdventure_ExitRequested() Handles cAdventure.ExitRequested
		cPort.ShowTurn()
	End Sub

	''' <summary>
	''' The opening and closing pair is forwarded so the host receives RefreshRaised before and
	''' ChangedRaised after each panel dialog. The same mapping repeats for every screen below.
	''' </summary>
	Private Sub cAdventure_DialogOpening() Handles cAdventure.DialogOpening
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cAdventure_DialogClosed() Handles cAdventure.DialogClosed
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cResearch_ExitRequested() Handles cResearch.ExitRequested
		cPort.ShowTurn()
	End Sub

	Private Sub cResearch_DialogOpening() Handles cResearch.DialogOpening
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cResearch_DialogClosed() Handles cResearch.DialogClosed
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cDig_ExitRequested() Handles cDig.ExitRequested
		cPort.ShowTurn()
	End Sub

	Private Sub cDig_DialogOpening() Handles cDig.DialogOpening
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cDig_DialogClosed() Handles cDig.DialogClosed
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cTrick_BackRequested() Handles cTrick.BackRequested
		cPort.ShowTurn()
	End Sub

	Private Sub cTrick_ActionStarting() Handles cTrick.ActionStarting
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cTrick_ActionFinished() Handles cTrick.ActionFinished
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cTraining_ReturnToPortRequested() Handles cTraining.ReturnToPortRequested
		cPort.ShowTurn()
	End Sub

	Private Sub cTraining_ResultShowing() Handles cTraining.ResultShowing
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cTraining_ResultClosed() Handles cTraining.ResultClosed
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cGuild_ReturnRequested() Handles cGuild.ReturnRequested
		cPort.ShowTurn()
	End Sub

	Private Sub cGuild_DialogOpening() Handles cGuild.DialogOpening
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cGuild_DialogClosed() Handles cGuild.DialogClosed
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cEnergy_ReturnRequested() Handles cEnergy.ReturnRequested
		cPort.ShowTurn()
	End Sub

	Private Sub cEnergy_DialogOpening() Handles cEnergy.DialogOpening
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cEnergy_DialogClosed() Handles cEnergy.DialogClosed
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cAP_BackRequested() Handles cAP.BackRequested
		cPort.ShowTurn()
	End Sub

	Private Sub cAP_BeforeDialog() Handles cAP.BeforeDialog
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cAP_AfterDialog() Handles cAP.AfterDialog
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cPub_ReturnRequested() Handles cPub.ReturnRequested
		cPort.ShowTurn()
	End Sub

	Private Sub cPub_DialogOpening() Handles cPub.DialogOpening
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cPub_DialogClosed() Handles cPub.DialogClosed
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cDoc_ReturnToPort() Handles cDoc.ReturnToPort
		cPort.ShowTurn()
	End Sub

	Private Sub cDoc_BeforeDialog() Handles cDoc.BeforeDialog
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cDoc_AfterDialog() Handles cDoc.AfterDialog
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cFormation_ExitRequested() Handles cFormation.ExitRequested
		cPort.ShowTurn()
	End Sub

	Private Sub cFormation_ConfirmStarted() Handles cFormation.ConfirmStarted
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cFormation_ConfirmFinished() Handles cFormation.ConfirmFinished
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cVoyage_SailStarted() Handles cVoyage.SailStarted
		cPort.ShowTurn()
	End Sub

	''' <summary>
	''' The destination index goes unchanged to SeaMapView.RunVoyage. This is the only place a
	''' voyage is started.
	''' </summary>
	Private Sub cVoyage_IslandChosen(ByVal 行き先 As Integer) Handles cVoyage.IslandChosen
		cJourney.RunVoyage(行き先)
	End Sub

	Private Sub cVoyage_DialogOpening() Handles cVoyage.DialogOpening
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cVoyage_Ready() Handles cVoyage.Ready
		' Opens the result screen with no voyage data: action 0, an empty collection, three zero
		' tokens, a stay message and False. This separates staying put from the True call after a
		' real voyage.
		cResult.ShowRewardResult(0, New Collection(), 0, 0, 0, "この島に滞在しました", False)
	End Sub

	Private Sub cVoyage_DialogClosed() Handles cVoyage.DialogClosed
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cJourney_PirateEncounter(ByRef 部隊 As Collection, ByVal 陣営 As StatBlock, ByVal 敵部隊 As Collection) Handles cJourney.PirateEncounter
		' Pirate encounters start through BeginEncounter without raising RefreshRaised, unlike a
		' sortie. The party collection arrives ByRef and is passed on as it is.
		cBattle.BeginEncounter(部隊, 陣営, 敵部隊)
	End Sub

	Private Sub cJourney_VoyageEnded(ByVal 次に起こす行動 As Integer, ByVal 遠隔部隊一覧 As Collection, ByVal 証一枚目 As Integer, ByVal 証二枚目 As Integer, ByVal 証三枚目 As Integer, ByVal 帰港時文書 As String) Handles cJourney.VoyageEnded
		' Passes every voyage-end value through unchanged and adds True to mark a completed
		' voyage.
		cResult.ShowRewardResult(次に起こす行動, 遠隔部隊一覧, 証一枚目, 証二枚目, 証三枚目, 帰港時文書, True)
	End Sub

	Private Sub cJourney_VoyageStarted() Handles cJourney.VoyageStarted
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cJourney_SailingStopped() Handles cJourney.SailingStopped
		RaiseEvent ChangedRaised()
	End Sub

	''' <summary>
	''' The result screen's outcomes map to host events this way: AutoSaved becomes SavedRaised,
	''' Returned becomes SignalRaised and Reset becomes LoadedRaised. Proceeded instead warps back
	''' to the port locally.
	''' </summary>
	Private Sub cResult_AutoSaved() Handles cResult.AutoSaved
		RaiseEvent SavedRaised()
	End Sub

	Private Sub cResult_Returned() Handles cResult.Returned
		RaiseEvent SignalRaised()
	End Sub

	Private Sub cResult_Proceeded() Handles cResult.Proceeded
		Screens.Sounds.ワープ操作("島")
		cPort.ShowTurn()
	End Sub

	Private Sub cResult_Reset() Handles cResult.Reset
		RaiseEvent LoadedRaised()
	End Sub

	Private Sub cResult_Opening() Handles cResult.Opening
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cResult_Closing() Handles cResult.Closing
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cSubjugate_Confirmed() Handles cSubjugate.Confirmed
		cPort.ShowTurn()
	End Sub

	Private Sub cSubjugate_DialogOpening() Handles cSubjugate.DialogOpening
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cSubjugate_Sortie(ByVal 部隊 As Collection, ByVal 陣営 As StatBlock, ByVal 敵部隊 As Collection) Handles cSubjugate.Sortie
		' RefreshRaised is raised before the battle begins, matching the dialog-opening pattern of
		' the other screens.
		RaiseEvent RefreshRaised()
		cBattle.BeginBattle(部隊, 陣営, 敵部隊)
	End Sub

	Private Sub cSubjugate_DialogClosed() Handles cSubjugate.DialogClosed
		RaiseEvent ChangedRaised()
	End Sub

	Private Sub cInfomation_ReturnToPort() Handles cInfomation.ReturnToPort
		cPort.ShowTurn()
	End Sub

	Private Sub cBattle_PlayerRetreated(ByVal 勝率正 As Boolean) Handles cBattle.PlayerRetreated
		' A retreat reports its flag back to SeaMapView rather than to the result screen. This
		' happens even when the battle came from a sortie.
		cJourney.SetBattleResult(勝率正)
	End Sub

	Private Sub cBattle_BattleEnded(ByVal 討伐結果 As Boolean, ByVal 勝率正 As Boolean, ByVal 勝利陣営 As StatBlock, ByVal 生存者 As Collection, ByVal 死亡者 As Collection) Handles cBattle.BattleEnded
		' ChangedRaised fires before FinishBattle, so the host is notified before the result
		' screen processes the outcome. Battles from both an encounter and a sortie end here.
		RaiseEvent ChangedRaised()
		cResult.FinishBattle(討伐結果, 勝率正, 勝利陣営, 生存者, 死亡者)
	End Sub

	Private Sub cPort_SystemCommandSelected(ByVal cmd As String) Handles cPort.SystemCommandSelected
		' System commands reuse the same CommandRaised event as save and load, passing the string
		' on unchanged.
		RaiseEvent CommandRaised(cmd)
	End Sub

	Private Sub cEstablish_ReturnRequested() Handles cEstablish.ReturnRequested
		cPort.ShowTurn()
	End Sub

	Private Sub cPort_TurnEnded() Handles cPort.TurnEnded
		' Ending a turn raises the same LoadedRaised event as the result screen's Reset.
		RaiseEvent LoadedRaised()
	End Sub

	Private Sub cPort_DialogOpening() Handles cPort.DialogOpening
		RaiseEvent RefreshRaised()
	End Sub

	Private Sub cPort_DialogClosed() Handles cPort.DialogClosed
		RaiseEvent ChangedRaised()
	End Sub

#Region "構造定義"
	''' <summary>
	''' The host subscribes to these events. MessageRaised carries only the build-progress labels
	''' from BuildPanels, and CommandRaised carries command strings.
	''' </summary>
	Public Event SignalRaised As SignalHandler
	''' <summary>
	''' セーブ・ロード要求
	''' </summary>
	''' <remarks></remarks>
	Public Event CommandRaised As CommandHandler
	Public Event MessageRaised As MessageHandler
	Public Event RefreshRaised As RefreshHandler
	Public Event ChangedRaised As ChangedHandler
	Public Event SavedRaised As SavedHandler
	Public Event LoadedRaised As LoadedHandler

	Public Delegate Sub SignalHandler()
	Public Delegate Sub CommandHandler(ByVal cmd As String)
	Public Delegate Sub MessageHandler(ByVal cmd As String)
	Public Delegate Sub ChangedHandler()
	Public Delegate Sub SavedHandler()
	Public Delegate Sub RefreshHandler()
	Public Delegate Sub LoadedHandler()
#End Region
End Class
