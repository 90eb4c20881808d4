''' <summary>
''' A RosterState under the name the guild request board uses.
''' </summary>
Public Class CrewIdList
    Inherits RosterState
End Class
