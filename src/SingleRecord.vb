''' <summary>
''' Parses a comma-separated line whose first field is an integer id and whose second is a name; any
''' later fields are ignored.
''' </summary>
Public Class SingleRecord
    Private _id As Integer
    Public ReadOnly Property Id As Integer
        Get
            Return _id
        End Get
    End Property
    Private _name As String
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property
    Public Sub Parse(e As String)
        ' A line without a comma throws IndexOutOfRangeException at parts(1).
        Dim parts = e.Split(New Char() {","c})
        _id = CInt(parts(0))
        _name = parts(1)
    End Sub
    Public Enum SingleKey
        Id = 1
    End Enum
End Class
