''' <summary>
''' Holds one player's profile and stats. Level, Experience, Strength and Agility are plain
''' Integers. The other numeric stats live in Cell fields and are read and written here only through
''' GetValue and SetValue.
''' </summary>
Public Class PlayerProfile

    ''' <summary>
    ''' Not created in InitializeCells: this field, _experience, _strength and _agility default to 0
    ''' and are converted straight to and from text in Serialize and the loading constructor.
    ''' </summary>
    Private _level As Integer
    Public Property Level() As Integer
        Get
            Return _level
        End Get
        Set(ByVal value As Integer)
            _level = value
        End Set
    End Property

    ''' <summary>
    ''' Name, Title and Notes stay Nothing after the one-argument constructor until a setter or the
    ''' loading constructor assigns them.
    ''' </summary>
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

    ''' <summary>
    ''' Every Cell-backed property dereferences its field, so it works only after InitializeCells
    ''' has run, which both constructors do first.
    ''' </summary>
    Private _health As Cell
    Public Property Health() As Integer
        Get
            Return _health.GetValue
        End Get
        Set(ByVal value As Integer)
            _health.SetValue(value)
        End Set
    End Property

    Private _mana As Cell
    Public Property Mana() As Integer
        Get
            Return _mana.GetValue
        End Get
        Set(ByVal value As Integer)
            _mana.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Mana, Armor and Gold have an add method, and each one passes the amount to the Cell's Add
    ''' unchanged.
    ''' </summary>
    Public Sub AddMana(ByVal amount As Integer)
        _mana.Add(amount)
    End Sub
    ''' <summary>
    ''' Passes amount to the Cell's Change method as given, with no sign change in this class.
    ''' </summary>
    Public Sub ReduceMana(ByVal amount As Integer)
        _mana.Change(amount)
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

    ''' <summary>
    ''' Stamina starts a run of ten Cell-backed stats that occupy indexes 8 to 17 in the serialized
    ''' line.
    ''' </summary>
    Private _stamina As Cell
    Public Property Stamina() As Integer
        Get
            Return _stamina.GetValue
        End Get
        Set(ByVal value As Integer)
            _stamina.SetValue(value)
        End Set
    End Property

    Private _wisdom As Cell
    Public Property Wisdom() As Integer
        Get
            Return _wisdom.GetValue
        End Get
        Set(ByVal value As Integer)
            _wisdom.SetValue(value)
        End Set
    End Property

    Private _armor As Cell
    Public Property Armor() As Integer
        Get
            Return _armor.GetValue
        End Get
        Set(ByVal value As Integer)
            _armor.SetValue(value)
        End Set
    End Property
    Public Sub AddArmor(ByVal amount As Integer)
        _armor.Add(amount)
    End Sub
    Public Sub ReduceArmor(ByVal amount As Integer)
        _armor.Change(amount)
    End Sub

    Private _dexterity As Cell
    Public Property Dexterity() As Integer
        Get
            Return _dexterity.GetValue
        End Get
        Set(ByVal value As Integer)
            _dexterity.SetValue(value)
        End Set
    End Property

    Private _luck As Cell
    Public Property Luck() As Integer
        Get
            Return _luck.GetValue
        End Get
        Set(ByVal value As Integer)
            _luck.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Luck has a reduce method but, unlike Mana, Armor and Gold, no add method.
    ''' </summary>
    Public Sub ReduceLuck(ByVal amount As Integer)
        _luck.Change(amount)
    End Sub

    Private _charm As Cell
    Public Property Charm() As Integer
        Get
            Return _charm.GetValue
        End Get
        Set(ByVal value As Integer)
            _charm.SetValue(value)
        End Set
    End Property

    Private _speed As Cell
    Public Property Speed() As Integer
        Get
            Return _speed.GetValue
        End Get
        Set(ByVal value As Integer)
            _speed.SetValue(value)
        End Set
    End Property

    Private _focus As Cell
    Public Property Focus() As Integer
        Get
            Return _focus.GetValue
        End Get
        Set(ByVal value As Integer)
            _focus.SetValue(value)
        End Set
    End Property

    Private _defense As Cell
    Public Property Defense() As Integer
        Get
            Return _defense.GetValue
        End Get
        Set(ByVal value As Integer)
            _defense.SetValue(value)
        End Set
    End Property

    Private _spirit As Cell
    Public Property Spirit() As Integer
        Get
            Return _spirit.GetValue
        End Get
        Set(ByVal value As Integer)
            _spirit.SetValue(value)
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
            Return _gold.GetValue
        End Get
        Set(ByVal value As Integer)
            _gold.SetValue(value)
        End Set
    End Property
    Public Sub AddGold(ByVal amount As Integer)
        _gold.Add(amount)
    End Sub
    Public Sub ReduceGold(ByVal amount As Integer)
        _gold.Change(amount)
    End Sub

    ''' <summary>
    ''' Bank is a separate Cell from Gold, and nothing here moves amounts between them.
    ''' </summary>
    Private _bank As Cell
    Public Property Bank() As Integer
        Get
            Return _bank.GetValue
        End Get
        Set(ByVal value As Integer)
            _bank.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Rank, Kills, Deaths and Wins are stored as Cells like the other stats and serialized at
    ''' indexes 21 to 24.
    ''' </summary>
    Private _rank As Cell
    Public Property Rank() As Integer
        Get
            Return _rank.GetValue
        End Get
        Set(ByVal value As Integer)
            _rank.SetValue(value)
        End Set
    End Property

    Private _kills As Cell
    Public Property Kills() As Integer
        Get
            Return _kills.GetValue
        End Get
        Set(ByVal value As Integer)
            _kills.SetValue(value)
        End Set
    End Property

    Private _deaths As Cell
    Public Property Deaths() As Integer
        Get
            Return _deaths.GetValue
        End Get
        Set(ByVal value As Integer)
            _deaths.SetValue(value)
        End Set
    End Property

    Private _wins As Cell
    Public Property Wins() As Integer
        Get
            Return _wins.GetValue
        End Get
        Set(ByVal value As Integer)
            _wins.SetValue(value)
        End Set
    End Property

    '********************************************************************************
    Private Sub InitializeCells(ByRef key As String)
        ' Creates the eighteen Cell fields, each with the same key and an initial 0 passed as an
        ' Integer; the four plain integer fields and the three text fields are left alone.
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
        ' Builds an empty profile: the Cells get the key, and nothing else is set until properties
        ' are assigned.
        InitializeCells(key)
    End Sub
    '********************************************************************************
    Public Function Serialize() As String
        ' Upper bound 24 gives 25 slots. The layout is 0 level, 1 name, 2 title, 3 experience, 4
        ' health, 5 mana, 6 strength, 7 agility, 8 to 17 stamina through spirit, 18 notes, and 19
        ' to 24 gold through wins. The loading constructor reads the same indexes, so a field
        ' added or moved here must change there too, along with this bound.
        Dim parts(24) As String
        ' Plain Integer fields are converted to text implicitly, and Cell values come from
        ' GetValue.
        parts(0) = _level
        parts(1) = _name
        parts(2) = _title
        parts(3) = _experience
        parts(4) = _health.GetValue
        parts(5) = _mana.GetValue
        parts(6) = _strength
        parts(7) = _agility
        parts(8) = _stamina.GetValue
        parts(9) = _wisdom.GetValue
        parts(10) = _armor.GetValue
        parts(11) = _dexterity.GetValue
        parts(12) = _luck.GetValue
        parts(13) = _charm.GetValue
        parts(14) = _speed.GetValue
        parts(15) = _focus.GetValue
        parts(16) = _defense.GetValue
        parts(17) = _spirit.GetValue
        parts(18) = _notes
        parts(19) = _gold.GetValue
        parts(20) = _bank.GetValue
        parts(21) = _rank.GetValue
        parts(22) = _kills.GetValue
        parts(23) = _deaths.GetValue
        parts(24) = _wins.GetValue
        ' Any ';' inside Name, Title or Notes becomes an extra separator, so reloading would shift
        ' every later field by one position.
        Dim line As String = Join(parts, ";")
        Return line
    End Function
    '********************************************************************************
    Public Sub New(ByRef key As String, ByVal data As String)
        ' Splits on every ';'. A line with fewer than 25 pieces throws IndexOutOfRangeException at
        ' the first missing index, and pieces past index 24 are ignored.
        Dim parts As String() = data.Split(";")
        ' Cells are created after the split and before the first SetValue call below, so each loaded
        ' value goes into a freshly built Cell.
        Call InitializeCells(key)
        ' Assigning text to an Integer field converts it implicitly, so a non-numeric piece such
        ' as "abc" throws InvalidCastException, which leaves New, and no profile is produced.
        _level = parts(0)
        ' Text fields take the pieces as they are, so an empty piece loads as an empty string
        ' rather than Nothing.
        _name = parts(1)
        _title = parts(2)
        _experience = parts(3)
        ' Cell-backed stats receive the raw piece text through SetValue, whereas the Health setter
        ' passes an Integer.
        _health.SetValue(parts(4))
        _mana.SetValue(parts(5))
        _strength = parts(6)
        _agility = parts(7)
        _stamina.SetValue(parts(8))
        _wisdom.SetValue(parts(9))
        _armor.SetValue(parts(10))
        _dexterity.SetValue(parts(11))
        _luck.SetValue(parts(12))
        _charm.SetValue(parts(13))
        _speed.SetValue(parts(14))
        _focus.SetValue(parts(15))
        _defense.SetValue(parts(16))
        _spirit.SetValue(parts(17))
        ' Notes sits between spirit and gold at index 18, matching Serialize.
        _notes = parts(18)
        _gold.SetValue(parts(19))
        _bank.SetValue(parts(20))
        _rank.SetValue(parts(21))
        _kills.SetValue(parts(22))
        _deaths.SetValue(parts(23))
        ' Wins at index 24 is the last piece read, the 25th field.
        _wins.SetValue(parts(24))
    End Sub

End Class
