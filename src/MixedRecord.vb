''' <summary>
''' Parses one comma-separated line of four fields (number, text, number, text) into read-only
''' values, and returns the two numeric ones through GetValue keyed by MixedKey.
''' </summary>
Public Class MixedRecord
    Private _code As Integer
    Public ReadOnly Property Code As Integer
        Get
            Return _code
        End Get
    End Property
    Private _name As String
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property
    Private _level As Integer
    Public ReadOnly Property Level As Integer
        Get
            Return _level
        End Get
    End Property
    Private _tag As String
    Public ReadOnly Property Tag As String
        Get
            Return _tag
        End Get
    End Property
    Public Sub Parse(e As String)
        ' Split neither trims nor honours quotes, so a comma inside a text field shifts every
        ' later field. Fewer than four fields throws IndexOutOfRangeException.
        Dim parts = e.Split(New Char() {","c})
        _code = CInt(parts(0))
        _name = parts(1)
        _level = CInt(parts(2))
        _tag = parts(3)
    End Sub
    Public Enum MixedKey
        Code = 1
        Level = 3
    End Enum
    ''' <summary>
    ''' A key other than Code or Level, such as a value cast from 2, matches no Case and returns 0.
    ''' </summary>
    Public Function GetValue(key As MixedKey) As Integer
        Dim result As Integer = 0
        Select Case key
            Case MixedKey.Code
                result = _code
            Case MixedKey.Level
                result = _level
        End Select
        Return result
    End Function
End Class
