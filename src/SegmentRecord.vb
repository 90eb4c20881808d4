''' <summary>
''' Parses a five-field comma-separated line (integer, label, three integers) into read-only
''' properties. GetValue maps ValueKey to the four numeric fields.
''' </summary>
Public Class SegmentRecord
    Private _ordinal As Integer
    Public ReadOnly Property Ordinal As Integer
        Get
            Return _ordinal
        End Get
    End Property
    Private _label As String
    Public ReadOnly Property Label As String
        Get
            Return _label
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
    Private _depth As Integer
    Public ReadOnly Property Depth As Integer
        Get
            Return _depth
        End Get
    End Property
    Public Sub Parse(e As String)
        ' Needs at least five fields; the label at index 1 is kept untrimmed, and the rest go
        ' through CInt.
        Dim parts = e.Split(New Char() {","c})
        _ordinal = CInt(parts(0))
        _label = parts(1)
        _width = CInt(parts(2))
        _height = CInt(parts(3))
        _depth = CInt(parts(4))
    End Sub
    ''' <summary>
    ''' Key values are one-based field positions: Width = 3 is parts(2) and Depth = 5 is parts(4).
    ''' </summary>
    Public Enum ValueKey
        Ordinal = 1
        Width = 3
        Height = 4
        Depth = 5
    End Enum
    Public Function GetValue(key As ValueKey) As Integer
        ' A key value outside the four named ones, such as one cast from 2, matches no Case and
        ' returns 0.
        Dim result As Integer = 0
        Select Case key
            Case ValueKey.Ordinal
                result = _ordinal
            Case ValueKey.Width
                result = _width
            Case ValueKey.Height
                result = _height
            Case ValueKey.Depth
                result = _depth
        End Select
        Return result
    End Function
End Class
