''' <summary>
''' Holds one map area's settings and state: the key and colour code used to find it, its id, marker
''' and label positions, label alignment, highlight image name, visit and total counts, and whether
''' clicks select it.
''' </summary>
Public Class AreaEntry

    Public Property Key As String
    Public Property AreaId As Integer
    Public Property ColorCode As String
    Public Property IsMarked As Boolean
    Public Property IconX As Integer
    Public Property IconY As Integer
    Public Property LabelX As Integer
    Public Property LabelY As Integer
    Public Property Alignment As Integer
    Public Property IconImagePath As String
    Public Property VisitCount As Integer
    Public Property TotalCount As Integer
    Public Property IsEnabled As Boolean

End Class
