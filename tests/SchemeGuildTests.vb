Imports Xunit

Public Class SchemeGuildTests

    ' A request taken from the guild's offers (確定) leaves the offers and is on the board of taken
    ' requests (納品); dropping it as the 破棄 button does removes it and counts one cancel.
    <Fact>
    Public Sub TakenRequestIsOnBoardAndDroppingItCountsACancel()
        TestGame.NewGame(5)
        Dim guild As New GuildManager
        guild.StartNewGame(1, 0)
        Dim offers As Integer = guild.GetOfferedRequests().Count
        Dim offer As EightCounterStore = CType(guild.GetOfferedRequests()(1), EightCounterStore)
        guild.ActivateOffer(offer.Counter01)
        Assert.Equal(offers - 1, guild.GetOfferedRequests().Count)
        Dim taken As EightCounterStore = CType(guild.GetActiveRequests()(1), EightCounterStore)
        Assert.Same(offer, taken)
        guild.RemoveActiveRequest(taken.Counter01)
        guild.HandleDroppedRequest()
        Assert.Equal(0, guild.GetActiveRequestCount())
        Assert.Equal(1, guild.SumFirstBonus())
    End Sub
End Class
