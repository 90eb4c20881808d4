''' <summary>
''' Parses a five-field comma-separated line (integer, two strings, two integers) into read-only
''' properties.
''' </summary>
Public Class PairRecord
    Private _id As Integer
    Public ReadOnly Property Id As Integer
        Get
            Return _id
        End Get
    End Property
    Private _title As String
    Public ReadOnly Property Title As String
        Get
            Return _title
        End Get
    End Property
    Private _path As String
    Public ReadOnly Property Path As String
        Get
            Return _path
        End Get
    End Property
    Private _width As Integer
    Public ReadOnly Property Width As Integer
        Get
            Return _width
        End Get
    End Property
    Private _height As Integer
    Public ReadOnly Property Height As Integer
        Get
            Return _height
        End Get
    End Property
    Public Sub Parse(e As String)
        ' Fields 1 and 2 are kept as raw, untrimmed text, so spaces after commas stay in Title and
        ' Path. Fields 0, 3 and 4 go through CInt.
        Dim parts = e.Split(New Char() {","c})
        _id = CInt(parts(0))
        _title = parts(1)
        _path = parts(2)
        _width = CInt(parts(3))
        _height = CInt(parts(4))
    End Sub
    ''' <summary>
    ''' Key values are one-based field positions: Width = 4 is parts(3) and Height = 5 is parts(4).
    ''' </summary>
    Public Enum PairKey
        Id = 1
        Width = 4
        Height = 5
    End Enum
End Class
