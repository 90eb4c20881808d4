''' <summary>
''' Parses a four-field comma-separated line (integer, name, two integers) into read-only
''' properties. GetValue returns the numeric fields keyed by ShortKey.
''' </summary>
Public Class ShortRecord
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
    Private _start As Integer
    Public ReadOnly Property Start As Integer
        Get
            Return _start
        End Get
    End Property
    Private _length As Integer
    Public ReadOnly Property Length As Integer
        Get
            Return _length
        End Get
    End Property
    Public Sub Parse(e As String)
        ' Fewer than four fields throws IndexOutOfRangeException; the name at index 1 keeps any
        ' surrounding spaces.
        Dim parts = e.Split(New Char() {","c})
        _code = CInt(parts(0))
        _name = parts(1)
        _start = CInt(parts(2))
        _length = CInt(parts(3))
    End Sub
    Public Enum ShortKey
        Code = 1
        Start = 3
        Length = 4
    End Enum
    Public Function GetValue(key As ShortKey) As Integer
        ' ShortKey values are one-based field positions; any other key, for example 2, matches no
        ' Case and yields 0.
        Dim result As Integer = 0
        Select Case key
            Case ShortKey.Code
                result = _code
            Case ShortKey.Start
                result = _start
            Case ShortKey.Length
                result = _length
        End Select
        Return result
    End Function
End Class
