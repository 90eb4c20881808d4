Imports Xunit

Public Class FormationTests

    ' What the formation's 確定 does after a crew member was dragged from ship 1's captain slot to
    ' ship 2's gunner slot; the fleet cards read the roles back with FindRoleCrew after a load.
    <Fact>
    Public Sub CrewMovedToAnotherShipsRoleIsKeptAfterSaveAndLoad()
        Dim crew As New CrewManager
        crew.CreateInitialState(1)
        crew.SetRoleCrew(0, CrewManager.CrewRole.Captain, 7)
        crew.SetRoleCrew(0, CrewManager.CrewRole.Captain, 0)
        crew.SetRoleCrew(1, CrewManager.CrewRole.Gunner, 7)
        Dim loaded As New CrewManager
        loaded.Load(crew.Save())
        Assert.Equal(0, loaded.FindRoleCrew(0, CrewManager.CrewRole.Captain))
        Assert.Equal(7, loaded.FindRoleCrew(1, CrewManager.CrewRole.Gunner))
        Assert.Equal(CrewManager.CrewRole.Gunner, loaded.GetRoleOfCrew(7))
    End Sub

End Class
