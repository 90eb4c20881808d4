''' <summary>
''' Sorts grid rows (ArrayList.Sort) in the order a RosterState holds.
''' </summary>
Public Class RankComparer
    Implements IComparer
    Private ReadOnly order As RosterState

    Public Sub New(ByVal order As RosterState)
        Me.order = order
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Return order.CompareRows(x, y)
    End Function
End Class
