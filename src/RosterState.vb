''' <summary>
''' The sort order of a grid list: the columns to sort on, the last one chosen first. Choosing the
''' column that is already first turns its order round, so AddSortColumn(2) twice sorts column 2
''' from the highest value down. ClearSortColumns forgets every column. CrewIdList is the same class
''' under another name; AddSortKey and AddPriority are the names other callers use for AddSortColumn.
''' </summary>
Public Class RosterState
    Private ReadOnly columns As New List(Of Integer)
    Private ReadOnly descending As New List(Of Boolean)

    Public Sub AddSortColumn(ByVal col As Integer)
        If columns.Count > 0 AndAlso columns(0) = col Then
            descending(0) = Not descending(0)
            Exit Sub
        End If
        Dim index As Integer = columns.IndexOf(col)
        If index >= 0 Then
            columns.RemoveAt(index)
            descending.RemoveAt(index)
        End If
        columns.Insert(0, col)
        descending.Insert(0, False)
    End Sub

    Public Sub ClearSortColumns()
        columns.Clear()
        descending.Clear()
    End Sub

    ''' <summary>
    ''' Orders two rows by the sort columns in turn: numbers by value, other text as text, and
    ''' equal text by the column's number (the frame of an image column).
    ''' </summary>
    Public Function CompareRows(ByVal x As CaptainRecord, ByVal y As CaptainRecord) As Integer
        For index As Integer = 0 To columns.Count - 1
            Dim col As Integer = columns(index)
            Dim a As String = x.GetText(col)
            Dim b As String = y.GetText(col)
            Dim result As Integer
            If IsNumeric(a) AndAlso IsNumeric(b) Then
                result = CDbl(a).CompareTo(CDbl(b))
            Else
                result = String.Compare(a, b)
            End If
            If result = 0 Then result = x(col).CompareTo(y(col))
            If result <> 0 Then
                If descending(index) Then Return -result
                Return result
            End If
        Next
        Return 0
    End Function

    Public Sub AddSortKey(ByVal col As Integer)
        AddSortColumn(col)
    End Sub
    Public Sub AddPriority(ByVal col As Integer)
        AddSortColumn(col)
    End Sub
End Class
