''' <summary>
''' Holds one player's profile and stats. Level, Experience, Strength and Agility are plain
''' Integers. The other numeric stats live in Cell fields and are read and written here only through
''' aha and ahb.
''' </summary>
Public Class PlayerProfile

    Private _level As Integer
    Public Property Level() As Integer
        Get
            Return _level
        End Get
        Set(ByVal value As Integer)
            _level = value
        End Set
    End Property

    Private _name As String
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Private _title As String
    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property

    Private _experience As Integer
    Public Property Experience() As Integer
        Get
            Return _experience
        End Get
        Set(ByVal value As Integer)
            _experience = value
        End Set
    End Property

    Private _health As Cell
    Public Property Health() As Integer
        Get
            Return _health.aha
        End Get
        Set(ByVal value As Integer)
            _health.ahb(value)
        End Set
    End Property

    Private _mana As Cell
    Public Property Mana() As Integer
        Get
            Return _mana.aha
        End Get
        Set(ByVal value As Integer)
            _mana.ahb(value)
        End Set
    End Property
    Public Sub AddMana(ByVal amount As Integer)
        _mana.agy(amount)
    End Sub
    Public Sub ReduceMana(ByVal amount As Integer)
        _mana.agz(amount)
    End Sub

    Private _strength As Integer
    Public Property Strength() As Integer
        Get
            Return _strength
        End Get
        Set(ByVal value As Integer)
            _strength = value
        End Set
    End Property

    Private _agility As Integer
    Public Property Agility() As Integer
        Get
            Return _agility
        End Get
        Set(ByVal value As Integer)
            _agility = value
        End Set
    End Property

    Private _stamina As Cell
    Public Property Stamina() As Integer
        Get
            Return _stamina.aha
        End Get
        Set(ByVal value As Integer)
            _stamina.ahb(value)
        End Set
    End Property

    Private _wisdom As Cell
    Public Property Wisdom() As Integer
        Get
            Return _wisdom.aha
        End Get
        Set(ByVal value As Integer)
            _wisdom.ahb(value)
        End Set
    End Property

    Private _armor As Cell
    Public Property Armor() As Integer
        Get
            Return _armor.aha
        End Get
        Set(ByVal value As Integer)
            _armor.ahb(value)
        End Set
    End Property
    Public Sub AddArmor(ByVal amount As Integer)
        _armor.agy(amount)
    End Sub
    Public Sub ReduceArmor(ByVal amount As Integer)
        _armor.agz(amount)
    End Sub

    Private _dexterity As Cell
    Public Property Dexterity() As Integer
        Get
            Return _dexterity.aha
        End Get
        Set(ByVal value As Integer)
            _dexterity.ahb(value)
        End Set
    End Property

    Private _luck As Cell
    Public Property Luck() As Integer
        Get
            Return _luck.aha
        End Get
        Set(ByVal value As Integer)
            _luck.ahb(value)
        End Set
    End Property
    Public Sub ReduceLuck(ByVal amount As Integer)
        _luck.agz(amount)
    End Sub

    Private _charm As Cell
    Public Property Charm() As Integer
        Get
            Return _charm.aha
        End Get
        Set(ByVal value As Integer)
            _charm.ahb(value)
        End Set
    End Property

    Private _speed As Cell
    Public Property Speed() As Integer
        Get
            Return _speed.aha
        End Get
        Set(ByVal value As Integer)
            _speed.ahb(value)
        End Set
    End Property

    Private _focus As Cell
    Public Property Focus() As Integer
        Get
            Return _focus.aha
        End Get
        Set(ByVal value As Integer)
            _focus.ahb(value)
        End Set
    End Property

    Private _defense As Cell
    Public Property Defense() As Integer
        Get
            Return _defense.aha
        End Get
        Set(ByVal value As Integer)
            _defense.ahb(value)
        End Set
    End Property

    Private _spirit As Cell
    Public Property Spirit() As Integer
        Get
            Return _spirit.aha
        End Get
        Set(ByVal value As Integer)
            _spirit.ahb(value)
        End Set
    End Property

    Private _notes As String
    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            _notes = value
        End Set
    End Property

    Private _gold As Cell
    Public Property Gold() As Integer
        Get
            Return _gold.aha
        End Get
        Set(ByVal value As Integer)
            _gold.ahb(value)
        End Set
    End Property
    Public Sub AddGold(ByVal amount As Integer)
        _gold.agy(amount)
    End Sub
    Public Sub ReduceGold(ByVal amount As Integer)
        _gold.agz(amount)
    End Sub

    Private _bank As Cell
    Public Property Bank() As Integer
        Get
            Return _bank.aha
        End Get
        Set(ByVal value As Integer)
            _bank.ahb(value)
        End Set
    End Property

    Private _rank As Cell
    Public Property Rank() As Integer
        Get
            Return _rank.aha
        End Get
        Set(ByVal value As Integer)
            _rank.ahb(value)
        End Set
    End Property

    Private _kills As Cell
    Public Property Kills() As Integer
        Get
            Return _kills.aha
        End Get
        Set(ByVal value As Integer)
            _kills.ahb(value)
        End Set
    End Property

    Private _deaths As Cell
    Public Property Deaths() As Integer
        Get
            Return _deaths.aha
        End Get
        Set(ByVal value As Integer)
            _deaths.ahb(value)
        End Set
    End Property

    Private _wins As Cell
    Public Property Wins() As Integer
        Get
            Return _wins.aha
        End Get
        Set(ByVal value As Integer)
            _wins.ahb(value)
        End Set
    End Property

    '********************************************************************************
    Private Sub InitializeCells(ByRef key As String)
        ' Every Cell gets the same key and the same 0 and "" arguments. This must run before any
        ' property, Add or Reduce method, or the loader touches a Cell field.
        _health = New Cell(key, 0, "")
        _mana = New Cell(key, 0, "")
        _stamina = New Cell(key, 0, "")
        _wisdom = New Cell(key, 0, "")
        _armor = New Cell(key, 0, "")
        _dexterity = New Cell(key, 0, "")
        _luck = New Cell(key, 0, "")
        _charm = New Cell(key, 0, "")
        _speed = New Cell(key, 0, "")
        _focus = New Cell(key, 0, "")
        _defense = New Cell(key, 0, "")
        _spirit = New Cell(key, 0, "")
        _gold = New Cell(key, 0, "")
        _bank = New Cell(key, 0, "")
        _rank = New Cell(key, 0, "")
        _kills = New Cell(key, 0, "")
        _deaths = New Cell(key, 0, "")
        _wins = New Cell(key, 0, "")
    End Sub
    '********************************************************************************
    Public Sub New(ByRef key As String)
        ' Only the Cells are set up here. Level, Experience, Strength and Agility stay 0, and
        ' Name, Title and Notes stay Nothing until assigned.
        InitializeCells(key)
    End Sub
    '********************************************************************************
    Public Function Serialize() As String
        ' parts(24) declares 25 slots, indices 0 to 24. Each index here is the save format, and
        ' the loading constructor reads the same indices, so adding, removing or reordering a
        ' field must change both together.
        Dim parts(24) As String
        ' Integer values become text through implicit conversion.
        parts(0) = _level
        ' Name, Title and Notes are written as they are, so none may contain a semicolon. One
        ' would split into an extra field on load and shift every later value.
        parts(1) = _name
        parts(2) = _title
        parts(3) = _experience
        parts(4) = _health.aha
        parts(5) = _mana.aha
        parts(6) = _strength
        parts(7) = _agility
        parts(8) = _stamina.aha
        parts(9) = _wisdom.aha
        parts(10) = _armor.aha
        parts(11) = _dexterity.aha
        parts(12) = _luck.aha
        parts(13) = _charm.aha
        parts(14) = _speed.aha
        parts(15) = _focus.aha
        parts(16) = _defense.aha
        parts(17) = _spirit.aha
        parts(18) = _notes
        parts(19) = _gold.aha
        parts(20) = _bank.aha
        parts(21) = _rank.aha
        parts(22) = _kills.aha
        parts(23) = _deaths.aha
        parts(24) = _wins.aha
        ' Join writes a Nothing string as empty, so a Name of Nothing reloads as "". For example,
        ' level 3, name Hero, an empty title and 120 experience start the line as "3;Hero;;120;".
        Dim line As String = Join(parts, ";")
        Return line
    End Function
    '********************************************************************************
    Public Sub New(ByRef key As String, ByVal data As String)
        ' Split keeps empty fields, so ";;" still counts as a field. A line with fewer than 25
        ' fields throws IndexOutOfRangeException partway through, and fields past index 24 are
        ' ignored.
        Dim parts As String() = data.Split(";")
        ' Cells are created after the split and before the first ahb call below, so each loaded
        ' value goes into a freshly built Cell.
        Call InitializeCells(key)
        ' Integer fields convert from text implicitly, and non-numeric text throws
        ' InvalidCastException.
        _level = parts(0)
        _name = parts(1)
        _title = parts(2)
        _experience = parts(3)
        _health.ahb(parts(4))
        _mana.ahb(parts(5))
        _strength = parts(6)
        _agility = parts(7)
        _stamina.ahb(parts(8))
        _wisdom.ahb(parts(9))
        _armor.ahb(parts(10))
        _dexterity.ahb(parts(11))
        _luck.ahb(parts(12))
        _charm.ahb(parts(13))
        _speed.ahb(parts(14))
        _focus.ahb(parts(15))
        _defense.ahb(parts(16))
        _spirit.ahb(parts(17))
        _notes = parts(18)
        _gold.ahb(parts(19))
        _bank.ahb(parts(20))
        _rank.ahb(parts(21))
        _kills.ahb(parts(22))
        _deaths.ahb(parts(23))
        _wins.ahb(parts(24))
    End Sub

End Class
