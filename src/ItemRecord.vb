''' <summary>
''' Holds one item row parsed from a comma-separated line of seven fields: id, name, cost, weight,
''' power, rank and slot. The numeric fields are converted to Integer on assignment, so a
''' non-numeric value or a line with fewer than seven fields makes Parse throw.
''' </summary>
Public Class ItemRecord
    Private _id As Integer
    Private _name As String
    Private _cost As Integer
    Private _weight As Integer
    Private _power As Integer
    Private _rank As Integer
    Private _slot As Integer

    ''' <summary>
    ''' Fields must come in column order, and any fields after the seventh are ignored.
    ''' </summary>
    Public Sub Parse(line As String)
        Dim parts() As String

        parts = line.Split(",")
        _id = parts(0)
        _name = parts(1)
        _cost = parts(2)
        _weight = parts(3)
        _power = parts(4)
        _rank = parts(5)
        _slot = parts(6)
    End Sub

    Public ReadOnly Property Id As Integer
        Get
            Dim result As Integer

            result = _id
            Return result
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Dim result As String

            result = _name
            Return result
        End Get
    End Property

    Public ReadOnly Property Cost As Integer
        Get
            Dim result As Integer

            result = _cost
            Return result
        End Get
    End Property

    Public ReadOnly Property Weight As Integer
        Get
            Dim result As Integer

            result = _weight
            Return result
        End Get
    End Property

    Public ReadOnly Property Power As Integer
        Get
            Dim result As Integer

            result = _power
            Return result
        End Get
    End Property

    Public ReadOnly Property Rank As Integer
        Get
            Dim result As Integer

            result = _rank
            Return result
        End Get
    End Property

    Public ReadOnly Property Slot As Integer
        Get
            Dim result As Integer

            result = _slot
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Each value is the field's 1-based column position in Parse; 2 is skipped because column 2
    ''' holds the name.
    ''' </summary>
    Public Enum ItemField
        Id = 1
        Cost = 3
        Weight = 4
        Power = 5
        Rank = 6
        Slot = 7
    End Enum
End Class
