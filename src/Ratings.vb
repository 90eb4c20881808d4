''' <summary>
''' Holds five integer ratings that Parse fills from comma-separated text in power, speed, guard,
''' magic, luck order, and each reads 0 until then. GetRating returns one of them chosen by a
''' RatingKind, an enum numbered from 1 in that same order.
''' </summary>
Public Class Ratings
    Private _power As Integer
    Private _speed As Integer
    Private _guard As Integer
    Private _magic As Integer
    Private _luck As Integer
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Fewer than five pieces throws IndexOutOfRangeException after the earlier fields have already
    ''' been set, and a non-numeric piece fails the implicit Integer conversion.
    ''' </summary>
    Public Sub Parse(ByVal text As String)
        Dim values As String() = text.Split(",")
        _power = values(0)
        _speed = values(1)
        _guard = values(2)
        _magic = values(3)
        _luck = values(4)
    End Sub
    Public ReadOnly Property Power() As Integer
        Get
            Return _power
        End Get
    End Property
    Public ReadOnly Property Speed() As Integer
        Get
            Return _speed
        End Get
    End Property
    Public ReadOnly Property Guard() As Integer
        Get
            Return _guard
        End Get
    End Property
    Public ReadOnly Property Magic() As Integer
        Get
            Return _magic
        End Get
    End Property
    Public ReadOnly Property Luck() As Integer
        Get
            Return _luck
        End Get
    End Property

    Public Function GetRating(ByVal kind As RatingKind) As Integer
        ' Starts at 0, so a kind outside 1 to 5, such as CType(9, RatingKind), matches no case and
        ' returns 0.
        Dim result As Integer = 0
        Select Case kind
            Case RatingKind.Power
                result = _power
            Case RatingKind.Speed
                result = _speed
            Case RatingKind.Guard
                result = _guard
            Case RatingKind.Magic
                result = _magic
            Case RatingKind.Luck
                result = _luck
        End Select
        Return result
    End Function

    Public Enum RatingKind
        Power = 1
        Speed = 2
        Guard = 3
        Magic = 4
        Luck = 5
    End Enum
End Class
