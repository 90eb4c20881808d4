''' <summary>
''' Holds one row of six comma-separated fields, an id, a name and four integers, and reads the
''' integers back by property or through GetStat. The integer columns are converted on assignment,
''' so a non-numeric value or a short line makes Parse throw.
''' </summary>
Public Class UnitStats
    ''' <summary>カテゴリID   </summary>
    Private _id As Integer
    ''' <summary>カテゴリー名 </summary>
    Private _name As String
    ''' <summary>必要所属数   </summary>
    Private _attack As Integer
    ''' <summary>必要経験     </summary>
    Private _defense As Integer
    ''' <summary>必要統率力   </summary>
    Private _health As Integer
    ''' <summary>必要魅力     </summary>
    Private _speed As Integer

    ''' <summary>
    ''' Columns are read by position, so the line must list id, name and then the four values in
    ''' field order; extra columns are ignored.
    ''' </summary>
    Public Sub Parse(line As String)
        Dim parts() As String

        parts = line.Split(",")
        _id = parts(0)
        _name = parts(1)
        _attack = parts(2)
        _defense = parts(3)
        _health = parts(4)
        _speed = parts(5)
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

    Public ReadOnly Property Attack As Integer
        Get
            Dim result As Integer

            result = _attack
            Return result
        End Get
    End Property

    Public ReadOnly Property Defense As Integer
        Get
            Dim result As Integer

            result = _defense
            Return result
        End Get
    End Property

    Public ReadOnly Property Health As Integer
        Get
            Dim result As Integer

            result = _health
            Return result
        End Get
    End Property

    Public ReadOnly Property Speed As Integer
        Get
            Dim result As Integer

            result = _speed
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Values are 1-based column positions in Parse; 2, the name column, has no member.
    ''' </summary>
    Public Enum UnitStat
        Id = 1
        Attack = 3
        Defense = 4
        Health = 5
        Speed = 6
    End Enum

    ''' <summary>
    ''' Returns 0 for any value that matches no member, including 2.
    ''' </summary>
    Public Function GetStat(stat As UnitStat) As Integer
        Dim result As Integer

        result = 0
        Select Case stat
            Case UnitStat.Id
                result = _id
            Case UnitStat.Attack
                result = _attack
            Case UnitStat.Defense
                result = _defense
            Case UnitStat.Health
                result = _health
            Case UnitStat.Speed
                result = _speed
        End Select
        Return result
    End Function
End Class
