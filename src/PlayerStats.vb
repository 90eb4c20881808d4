''' <summary>
''' PlayerStats keeps every numeric stat, and the active flag, in its own Counter and exposes it as
''' a plain Integer or Boolean property. Name is the one bare String. Serialize and the two-argument
''' constructor form a round trip through a single semicolon-separated line, so the field order in
''' both must stay identical.
''' </summary>
Public Class PlayerStats
    ''' <summary>
    ''' Every Counter here is created in 初期化, so none can be used before a constructor has run.
    ''' _name is not set there and stays Nothing until Name is assigned or the parsing constructor
    ''' reads it.
    ''' </summary>
    Private _strength As Counter, _agility As Counter, _intellect As Counter, _vitality As Counter, _wisdom As Counter, _luck As Counter, _charisma As Counter, _stamina As Counter, _speed As Counter, _defense As Counter, _attack As Counter, _evasion As Counter, _critical As Counter, _name As String, _level As Counter, _experience As Counter, _gold As Counter, _health As Counter, _mana As Counter, _isActive As Counter
    Public Property Strength As Integer
        Get
            ' Each Integer property reads through the Counter's 取得 and writes through 代入. Parsed
            ' values also go through 代入, so whatever the Counter does on 代入 applies to direct sets
            ' and loaded values alike.
            Return _strength.取得
        End Get
        Set(値 As Integer)
            _strength.代入(値)
        End Set
    End Property
    Public Property Agility As Integer
        Get
            Return _agility.取得
        End Get
        Set(値 As Integer)
            _agility.代入(値)
        End Set
    End Property
    Public Property Intellect As Integer
        Get
            Return _intellect.取得
        End Get
        Set(値 As Integer)
            _intellect.代入(値)
        End Set
    End Property
    Public Property Vitality As Integer
        Get
            Return _vitality.取得
        End Get
        Set(値 As Integer)
            _vitality.代入(値)
        End Set
    End Property
    Public Property Wisdom As Integer
        Get
            Return _wisdom.取得
        End Get
        Set(値 As Integer)
            _wisdom.代入(値)
        End Set
    End Property
    Public Property Luck As Integer
        Get
            Return _luck.取得
        End Get
        Set(値 As Integer)
            _luck.代入(値)
        End Set
    End Property
    Public Property Charisma As Integer
        Get
            Return _charisma.取得
        End Get
        Set(値 As Integer)
            _charisma.代入(値)
        End Set
    End Property
    Public Property Stamina As Integer
        Get
            Return _stamina.取得
        End Get
        Set(値 As Integer)
            _stamina.代入(値)
        End Set
    End Property
    Public Property Speed As Integer
        Get
            Return _speed.取得
        End Get
        Set(値 As Integer)
            _speed.代入(値)
        End Set
    End Property
    Public Property Defense As Integer
        Get
            Return _defense.取得
        End Get
        Set(値 As Integer)
            _defense.代入(値)
        End Set
    End Property
    Public Property Attack As Integer
        Get
            Return _attack.取得
        End Get
        Set(値 As Integer)
            _attack.代入(値)
        End Set
    End Property
    Public Property Evasion As Integer
        Get
            Return _evasion.取得
        End Get
        Set(値 As Integer)
            _evasion.代入(値)
        End Set
    End Property
    Public Property Critical As Integer
        Get
            Return _critical.取得
        End Get
        Set(値 As Integer)
            _critical.代入(値)
        End Set
    End Property
    ''' <summary>
    ''' Name bypasses any Counter and stores exactly what it is given, including Nothing or text
    ''' that holds a semicolon.
    ''' </summary>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(値 As String)
            _name = 値
        End Set
    End Property
    Public Property Level As Integer
        Get
            Return _level.取得
        End Get
        Set(値 As Integer)
            _level.代入(値)
        End Set
    End Property
    ''' <summary>
    ''' RaiseLevel and LowerLevel pass a change amount to 加算 or 減算 instead of replacing the level,
    ''' so callers give the difference, not the target level.
    ''' </summary>
    Public Sub RaiseLevel(幅 As Integer)
        _level.加算(幅)
    End Sub
    Public Sub LowerLevel(幅 As Integer)
        _level.減算(幅)
    End Sub
    Public Property Experience As Integer
        Get
            Return _experience.取得
        End Get
        Set(値 As Integer)
            _experience.代入(値)
        End Set
    End Property
    Public Sub LowerExperience(幅 As Integer)
        _experience.減算(幅)
    End Sub
    Public Property Gold As Integer
        Get
            Return _gold.取得
        End Get
        Set(値 As Integer)
            _gold.代入(値)
        End Set
    End Property
    ''' <summary>
    ''' RaiseGold and LowerGold take an amount to add or remove through the Counter, in the same way
    ''' the level methods do.
    ''' </summary>
    Public Sub RaiseGold(額 As Integer)
        _gold.加算(額)
    End Sub
    Public Sub LowerGold(額 As Integer)
        _gold.減算(額)
    End Sub
    Public Property Health As Integer
        Get
            Return _health.取得
        End Get
        Set(値 As Integer)
            _health.代入(値)
        End Set
    End Property
    ''' <summary>
    ''' RaiseHealth and LowerHealth are the delta counterparts of the Health setter, which replaces
    ''' the value outright.
    ''' </summary>
    Public Sub RaiseHealth(幅 As Integer)
        _health.加算(幅)
    End Sub
    Public Sub LowerHealth(幅 As Integer)
        _health.減算(幅)
    End Sub
    Public Property Mana As Integer
        Get
            Return _mana.取得
        End Get
        Set(値 As Integer)
            _mana.代入(値)
        End Set
    End Property
    Public Property IsActive As Boolean
        Get
            ' Only a stored value of exactly 1 reads as True. If a parsed line holds 2 or -1 at
            ' the flag's position, the value is stored as given and IsActive reports False.
            If _isActive.取得 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(値 As Boolean)
            ' The setter writes only 1 or 0, which is the form Serialize emits and the getter
            ' recognises.
            If 値 Then
                _isActive.代入(1)
            Else
                _isActive.代入(0)
            End If
        End Set
    End Property
    ''' <summary>
    ''' 初期化 builds a new Counter for each numeric field, passing every one of them the same 代入元1
    ''' string. Both constructors call it before touching any field, because the fields are Nothing
    ''' until it runs.
    ''' </summary>
    Private Sub 初期化(ByRef 代入元1 As String)
        _strength = New Counter(代入元1, 0, "")
        _agility = New Counter(代入元1, 0, "")
        _intellect = New Counter(代入元1, 0, "")
        _vitality = New Counter(代入元1, 0, "")
        _wisdom = New Counter(代入元1, 0, "")
        _luck = New Counter(代入元1, 0, "")
        _charisma = New Counter(代入元1, 0, "")
        _stamina = New Counter(代入元1, 0, "")
        _speed = New Counter(代入元1, 0, "")
        _defense = New Counter(代入元1, 0, "")
        _attack = New Counter(代入元1, 0, "")
        _evasion = New Counter(代入元1, 0, "")
        _critical = New Counter(代入元1, 0, "")
        _level = New Counter(代入元1, 0, "")
        _experience = New Counter(代入元1, 0, "")
        _gold = New Counter(代入元1, 0, "")
        _health = New Counter(代入元1, 0, "")
        _mana = New Counter(代入元1, 0, "")
        _isActive = New Counter(代入元1, 0, "")
    End Sub
    ''' <summary>
    ''' With only the first argument, all Counters are built and left as 初期化 made them, while Name
    ''' stays Nothing.
    ''' </summary>
    Public Sub New(ByRef 代入元 As String)
        Me.初期化(代入元)
    End Sub
    Public Function Serialize() As String
        ' Declaring the array with upper bound 19 gives indexes 0 to 19, which is twenty pieces.
        ' Each Integer from 取得 is converted to text as it is stored. Name sits at index 13 and
        ' IsActive is last.
        Dim 結合前(19) As String
        結合前(0) = _strength.取得
        結合前(1) = _agility.取得
        結合前(2) = _intellect.取得
        結合前(3) = _vitality.取得
        結合前(4) = _wisdom.取得
        結合前(5) = _luck.取得
        結合前(6) = _charisma.取得
        結合前(7) = _stamina.取得
        結合前(8) = _speed.取得
        結合前(9) = _defense.取得
        結合前(10) = _attack.取得
        結合前(11) = _evasion.取得
        結合前(12) = _critical.取得
        結合前(13) = _name
        結合前(14) = _level.取得
        結合前(15) = _experience.取得
        結合前(16) = _gold.取得
        結合前(17) = _health.取得
        結合前(18) = _mana.取得
        結合前(19) = _isActive.取得
        ' Joining with ";" gives a line shaped like 5;3;0;…;Ann;0;…;1. In that line the fourteenth
        ' piece is the name, and every other piece is a number the parsing constructor reads back
        ' by position.
        Return Join(結合前, ";")
    End Function
    Public Sub New(ByRef 代入元1 As String, 代入元2 As String)
        ' Split runs on 代入元2 with no count check. A line of fewer than 19 pieces throws
        ' IndexOutOfRangeException at the first missing index. A Name containing ";" adds a piece
        ' and shifts every later field one place to the right.
        Dim 分割後() As String = 代入元2.Split(";"c)
        初期化(代入元1)
        ' CInt throws InvalidCastException on an empty or non-numeric piece. It rounds fractional
        ' text, so "3.6" becomes 4.
        _strength.代入(CInt(分割後(0)))
        _agility.代入(CInt(分割後(1)))
        _intellect.代入(CInt(分割後(2)))
        _vitality.代入(CInt(分割後(3)))
        _wisdom.代入(CInt(分割後(4)))
        _luck.代入(CInt(分割後(5)))
        _charisma.代入(CInt(分割後(6)))
        _stamina.代入(CInt(分割後(7)))
        _speed.代入(CInt(分割後(8)))
        _defense.代入(CInt(分割後(9)))
        _attack.代入(CInt(分割後(10)))
        _evasion.代入(CInt(分割後(11)))
        _critical.代入(CInt(分割後(12)))
        ' The name is taken as raw text with no conversion. An empty piece gives an empty string
        ' rather than Nothing.
        _name = 分割後(13)
        _level.代入(CInt(分割後(14)))
        _experience.代入(CInt(分割後(15)))
        _gold.代入(CInt(分割後(16)))
        _health.代入(CInt(分割後(17)))
        _mana.代入(CInt(分割後(18)))
        ' IsActive is optional at the end of the line. A 19-piece line has UBound 18, so _isActive
        ' keeps what 初期化 gave it. With 20 or more pieces, index 19 is read and anything after it
        ' is ignored.
        If UBound(分割後) >= 19 Then
            _isActive.代入(CInt(分割後(19)))
        End If
    End Sub
End Class
''' <summary>
''' EquipmentState follows the same Counter-per-field pattern with a 17-piece semicolon line.
''' Prefix, Suffix and Icon are the only String fields, and they sit in the middle of that line.
''' </summary>
Public Class EquipmentState
    ''' <summary>
    ''' _prefix, _suffix and _icon are not created in 初期化, so they are Nothing until set or parsed.
    ''' </summary>
    Private _itemId As Counter, _quantity As Counter, _durability As Counter, _rarity As Counter, _slot As Counter, _weight As Counter, _value As Counter, _tier As Counter, _power As Counter, _socket As Counter, _bonus As Counter, _prefix As String, _suffix As String, _icon As String, _requiredLevel As Counter, _stackLimit As Counter, _fleetSlot As Counter
    Public Property ItemId As Integer
        Get
            Return _itemId.取得
        End Get
        Set(値 As Integer)
            _itemId.代入(値)
        End Set
    End Property
    Public Property Quantity As Integer
        Get
            Return _quantity.取得
        End Get
        Set(値 As Integer)
            _quantity.代入(値)
        End Set
    End Property
    Public Property Durability As Integer
        Get
            Return _durability.取得
        End Get
        Set(値 As Integer)
            _durability.代入(値)
        End Set
    End Property
    ''' <summary>
    ''' RaiseDurability and LowerDurability pass a change amount to the Counter rather than a new
    ''' durability.
    ''' </summary>
    Public Sub RaiseDurability(値 As Integer)
        _durability.加算(値)
    End Sub
    Public Sub LowerDurability(値 As Integer)
        _durability.減算(値)
    End Sub
    Public Property Rarity As Integer
        Get
            Return _rarity.取得
        End Get
        Set(値 As Integer)
            _rarity.代入(値)
        End Set
    End Property
    ''' <summary>
    ''' RaiseRarity and LowerRarity adjust rarity by a change amount, as the durability methods do.
    ''' </summary>
    Public Sub RaiseRarity(値 As Integer)
        _rarity.加算(値)
    End Sub
    Public Sub LowerRarity(値 As Integer)
        _rarity.減算(値)
    End Sub
    Public Property Slot As Integer
        Get
            Return _slot.取得
        End Get
        Set(値 As Integer)
            _slot.代入(値)
        End Set
    End Property
    Public Property Weight As Integer
        Get
            Return _weight.取得
        End Get
        Set(値 As Integer)
            _weight.代入(値)
        End Set
    End Property
    Public Property Value As Integer
        Get
            Return _value.取得
        End Get
        Set(値 As Integer)
            _value.代入(値)
        End Set
    End Property
    Public Property Tier As Integer
        Get
            Return _tier.取得
        End Get
        Set(値 As Integer)
            _tier.代入(値)
        End Set
    End Property
    Public Property Power As Integer
        Get
            Return _power.取得
        End Get
        Set(値 As Integer)
            _power.代入(値)
        End Set
    End Property
    Public Property Socket As Integer
        Get
            Return _socket.取得
        End Get
        Set(値 As Integer)
            _socket.代入(値)
        End Set
    End Property
    Public Property Bonus As Integer
        Get
            Return _bonus.取得
        End Get
        Set(値 As Integer)
            _bonus.代入(値)
        End Set
    End Property
    ''' <summary>
    ''' Prefix, Suffix and Icon are written into the line without escaping. They must hold no ";" if
    ''' the parsing constructor is to read the later fields at the right positions.
    ''' </summary>
    Public Property Prefix As String
        Get
            Return _prefix
        End Get
        Set(値 As String)
            _prefix = 値
        End Set
    End Property
    Public Property Suffix As String
        Get
            Return _suffix
        End Get
        Set(値 As String)
            _suffix = 値
        End Set
    End Property
    Public Property Icon As String
        Get
            Return _icon
        End Get
        Set(値 As String)
            _icon = 値
        End Set
    End Property
    Public Property RequiredLevel As Integer
        Get
            Return _requiredLevel.取得
        End Get
        Set(値 As Integer)
            _requiredLevel.代入(値)
        End Set
    End Property

    Public Property StackLimit As Integer
        Get
            Return _stackLimit.取得
        End Get
        Set(値 As Integer)
            _stackLimit.代入(値)
        End Set
    End Property
    Public Property FleetSlot As Integer
        Get
            Return _fleetSlot.取得
        End Get
        Set(値 As Integer)
            _fleetSlot.代入(値)
        End Set
    End Property
    ''' <summary>
    ''' 初期化 creates fourteen Counters, one per numeric field including FleetSlot, and leaves the
    ''' three String fields untouched.
    ''' </summary>
    Private Sub 初期化(ByRef 代入元1 As String)
        _itemId = New Counter(代入元1, 0, "")
        _quantity = New Counter(代入元1, 0, "")
        _durability = New Counter(代入元1, 0, "")
        _rarity = New Counter(代入元1, 0, "")
        _slot = New Counter(代入元1, 0, "")
        _weight = New Counter(代入元1, 0, "")
        _value = New Counter(代入元1, 0, "")
        _tier = New Counter(代入元1, 0, "")
        _power = New Counter(代入元1, 0, "")
        _socket = New Counter(代入元1, 0, "")
        _bonus = New Counter(代入元1, 0, "")
        _requiredLevel = New Counter(代入元1, 0, "")
        _stackLimit = New Counter(代入元1, 0, "")
        _fleetSlot = New Counter(代入元1, 0, "")
    End Sub
    Public Sub New(ByRef 代入元 As String)
        Me.初期化(代入元)
    End Sub
    Public Function Serialize() As String
        ' Upper bound 16 gives seventeen pieces. Indexes 11 to 13 carry the three strings, and
        ' FleetSlot is the last piece at 16.
        Dim 結合前(16) As String
        結合前(0) = _itemId.取得
        結合前(1) = _quantity.取得
        結合前(2) = _durability.取得
        結合前(3) = _rarity.取得
        結合前(4) = _slot.取得
        結合前(5) = _weight.取得
        結合前(6) = _value.取得
        結合前(7) = _tier.取得
        結合前(8) = _power.取得
        結合前(9) = _socket.取得
        結合前(10) = _bonus.取得
        結合前(11) = _prefix
        結合前(12) = _suffix
        結合前(13) = _icon
        結合前(14) = _requiredLevel.取得
        結合前(15) = _stackLimit.取得
        結合前(16) = _fleetSlot.取得
        Return Join(結合前, ";")
    End Function
    Public Sub New(ByRef 代入元1 As String, 代入元2 As String)
        ' At least sixteen pieces, up to index 15, must be present. With fewer, an
        ' IndexOutOfRangeException is thrown before the FleetSlot check is reached.
        Dim 分割後() As String = 代入元2.Split(";"c)
        Me.初期化(代入元1)
        _itemId.代入(CInt(分割後(0)))
        _quantity.代入(CInt(分割後(1)))
        _durability.代入(CInt(分割後(2)))
        _rarity.代入(CInt(分割後(3)))
        _slot.代入(CInt(分割後(4)))
        _weight.代入(CInt(分割後(5)))
        _value.代入(CInt(分割後(6)))
        _tier.代入(CInt(分割後(7)))
        _power.代入(CInt(分割後(8)))
        _socket.代入(CInt(分割後(9)))
        _bonus.代入(CInt(分割後(10)))
        ' The three strings are copied raw, so an empty piece becomes an empty string rather than
        ' Nothing.
        _prefix = 分割後(11)
        _suffix = 分割後(12)
        _icon = 分割後(13)
        _requiredLevel.代入(CInt(分割後(14)))
        _stackLimit.代入(CInt(分割後(15)))
        ' A 16-field line (indexes 0–15) has no FleetSlot, so it takes Bonus's value, the slot the
        ' ship holds now.
        ' With 17 or more fields, index 16 is used and anything after it is ignored.
        If UBound(分割後) >= 16 Then
            _fleetSlot.代入(CInt(分割後(16)))
        Else
            _fleetSlot.代入(_bonus.取得)
        End If
    End Sub
End Class
''' <summary>
''' ItemSlot uses plain fields, not Counters, and is filled only by Parse from a comma-separated
''' line. Until Parse runs, SlotIndex is 0 and SlotLabel is Nothing.
''' </summary>
Public Class ItemSlot
    Private _slotIndex As Integer, _slotLabel As String
    Public Enum SlotKind
        Primary = 1
    End Enum
    Public Sub New()
    End Sub
    Public Sub Parse(値 As String)
        Dim 分割後() As String
        Dim 分割対象 As String = 値
        Dim 区切り文字() As Char = {","c}
        分割後 = 分割対象.Split(区切り文字)
        ' A String is assigned to an Integer here, so the code relies on implicit conversion.
        ' Parsing "3,Main" gives SlotIndex 3 and SlotLabel "Main". A non-numeric first piece
        ' throws InvalidCastException, and a line with no comma throws IndexOutOfRangeException on
        ' the next line.
        _slotIndex = 分割後(0)
        ' Pieces after the second are ignored. Calling Parse again overwrites both fields.
        _slotLabel = 分割後(1)
    End Sub
    Public ReadOnly Property SlotIndex As Integer
        Get
            Return _slotIndex
        End Get
    End Property
    Public ReadOnly Property SlotLabel As String
        Get
            Return _slotLabel
        End Get
    End Property
End Class
''' <summary>
''' ScoreTriple holds three Integers read by Parse from a comma-separated line. They are available
''' through the properties or by enum position through GetScore.
''' </summary>
Public Class ScoreTriple
    Private _firstScore As Integer, _secondScore As Integer, _thirdScore As Integer
    Public Enum ScoreSlot
        First = 1
        Second = 2
        Third = 3
    End Enum
    Public Sub New()
    End Sub
    Public Sub Parse(値 As String)
        Dim 分割後() As String
        Dim 分割対象 As String = 値
        Dim 区切り文字() As Char = {","c}
        分割後 = 分割対象.Split(区切り文字)
        ' Parsing "10,20,30" sets the three scores to 10, 20 and 30. Fewer than three pieces
        ' throws IndexOutOfRangeException, and non-numeric text throws InvalidCastException.
        _firstScore = 分割後(0)
        _secondScore = 分割後(1)
        _thirdScore = 分割後(2)
    End Sub
    Public ReadOnly Property FirstScore As Integer
        Get
            Return _firstScore
        End Get
    End Property
    Public ReadOnly Property SecondScore As Integer
        Get
            Return _secondScore
        End Get
    End Property
    Public ReadOnly Property ThirdScore As Integer
        Get
            Return _thirdScore
        End Get
    End Property
    ''' <summary>
    ''' GetScore maps First, Second and Third to the matching field. Any other value, such as
    ''' CType(0, ScoreSlot), matches no Case and returns 0, which looks the same as a real score of
    ''' 0.
    ''' </summary>
    Public Function GetScore(値 As ScoreSlot) As Integer
        Dim 返す値 As Integer = 0
        Select Case 値
            Case ScoreSlot.First
                返す値 = _firstScore
            Case ScoreSlot.Second
                返す値 = _secondScore
            Case ScoreSlot.Third
                返す値 = _thirdScore
        End Select
        Return 返す値
    End Function
End Class
''' <summary>
''' MissionState stores six values in Counters and round-trips them through a six-piece semicolon
''' line. It has no optional trailing field, so every parsed line needs all six pieces.
''' </summary>
Public Class MissionState
    Private _score As Counter, _rank As Counter, _isCompleted As Counter, _bonusTime As Counter, _retries As Counter, _streak As Counter
    Public Property Score As Integer
        Get
            Return _score.取得
        End Get
        Set(値 As Integer)
            _score.代入(値)
        End Set
    End Property
    Public Property Rank As Integer
        Get
            Return _rank.取得
        End Get
        Set(値 As Integer)
            _rank.代入(値)
        End Set
    End Property
    Public Property IsCompleted As Boolean
        Get
            ' As with the other flags, only a stored 1 counts as completed.
            If _isCompleted.取得 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(値 As Boolean)
            If 値 Then
                _isCompleted.代入(1)
            Else
                _isCompleted.代入(0)
            End If
        End Set
    End Property
    Public Property BonusTime As Integer
        Get
            Return _bonusTime.取得
        End Get
        Set(値 As Integer)
            _bonusTime.代入(値)
        End Set
    End Property
    Public Property Retries As Integer
        Get
            Return _retries.取得
        End Get
        Set(値 As Integer)
            _retries.代入(値)
        End Set
    End Property
    Public Property Streak As Integer
        Get
            Return _streak.取得
        End Get
        Set(値 As Integer)
            _streak.代入(値)
        End Set
    End Property
    Private Sub 初期化(ByRef 代入元1 As String)
        _score = New Counter(代入元1, 0, "")
        _rank = New Counter(代入元1, 0, "")
        _isCompleted = New Counter(代入元1, 0, "")
        _bonusTime = New Counter(代入元1, 0, "")
        _retries = New Counter(代入元1, 0, "")
        _streak = New Counter(代入元1, 0, "")
    End Sub
    Public Sub New(ByRef 代入元 As String)
        Me.初期化(代入元)
    End Sub
    Public Function Serialize() As String
        ' Upper bound 5 gives pieces 0 to 5. IsCompleted is written at index 2 as the 1 or 0 that
        ' 取得 returns.
        Dim 結合前(5) As String
        結合前(0) = _score.取得
        結合前(1) = _rank.取得
        結合前(2) = _isCompleted.取得
        結合前(3) = _bonusTime.取得
        結合前(4) = _retries.取得
        結合前(5) = _streak.取得
        Return Join(結合前, ";")
    End Function
    Public Sub New(ByRef 代入元1 As String, 代入元2 As String)
        Dim 分割後() As String = 代入元2.Split(";"c)
        Me.初期化(代入元1)
        _score.代入(CInt(分割後(0)))
        _rank.代入(CInt(分割後(1)))
        ' The flag at index 2 is stored as whatever number it holds. A value other than 1 later
        ' reads as not completed.
        _isCompleted.代入(CInt(分割後(2)))
        _bonusTime.代入(CInt(分割後(3)))
        _retries.代入(CInt(分割後(4)))
        _streak.代入(CInt(分割後(5)))
    End Sub
End Class
''' <summary>
''' FlagPair round-trips a count and an enabled flag as a two-piece line such as "4;1", where the
''' flag is 1 or 0.
''' </summary>
Public Class FlagPair
    Private _count As Counter, _isEnabled As Counter
    Public Property Count As Integer
        Get
            Return _count.取得
        End Get
        Set(値 As Integer)
            _count.代入(値)
        End Set
    End Property
    Public Property IsEnabled As Boolean
        Get
            If _isEnabled.取得 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(値 As Boolean)
            If 値 Then
                _isEnabled.代入(1)
            Else
                _isEnabled.代入(0)
            End If
        End Set
    End Property
    Private Sub 初期化(ByRef 代入元1 As String)
        _count = New Counter(代入元1, 0, "")
        _isEnabled = New Counter(代入元1, 0, "")
    End Sub
    Public Sub New(ByRef 代入元 As String)
        Me.初期化(代入元)
    End Sub
    Public Function Serialize() As String
        Dim 結合前(1) As String
        結合前(0) = _count.取得
        結合前(1) = _isEnabled.取得
        Return Join(結合前, ";")
    End Function
    Public Sub New(ByRef 代入元1 As String, 代入元2 As String)
        ' A line without a semicolon has only one piece, so reading index 1 throws
        ' IndexOutOfRangeException.
        Dim 分割後() As String = 代入元2.Split(";"c)
        Me.初期化(代入元1)
        _count.代入(CInt(分割後(0)))
        _isEnabled.代入(CInt(分割後(1)))
    End Sub
End Class
Partial Public Class AttributeSet
    ''' <summary>
    ''' AttributeSet keeps four Counters, serialized in the order width, height, depth, scale.
    ''' </summary>
    Private _width As Counter, _height As Counter, _depth As Counter, _scale As Counter
    Public Property Width As Integer
        Get
            Return _width.取得
        End Get
        Set(値 As Integer)
            _width.代入(値)
        End Set
    End Property
    Public Property Height As Integer
        Get
            Return _height.取得
        End Get
        Set(値 As Integer)
            _height.代入(値)
        End Set
    End Property
    Public Property Depth As Integer
        Get
            Return _depth.取得
        End Get
        Set(値 As Integer)
            _depth.代入(値)
        End Set
    End Property
    Public Property Scale As Integer
        Get
            Return _scale.取得
        End Get
        Set(値 As Integer)
            _scale.代入(値)
        End Set
    End Property
    Private Sub 初期化(ByRef 代入元1 As String)
        _width = New Counter(代入元1, 0, "")
        _height = New Counter(代入元1, 0, "")
        _depth = New Counter(代入元1, 0, "")
        _scale = New Counter(代入元1, 0, "")
    End Sub
    Public Sub New(ByRef 代入元 As String)
        Me.初期化(代入元)
    End Sub
    Public Function Serialize() As String
        Dim 結合前(3) As String
        結合前(0) = _width.取得
        結合前(1) = _height.取得
        結合前(2) = _depth.取得
        結合前(3) = _scale.取得
        Return Join(結合前, ";")
    End Function
    Public Sub New(ByRef 代入元1 As String, 代入元2 As String)
        ' All four pieces must be present and numeric, in the same order Serialize writes them.
        Dim 分割後() As String = 代入元2.Split(";"c)
        Me.初期化(代入元1)
        _width.代入(CInt(分割後(0)))
        _height.代入(CInt(分割後(1)))
        _depth.代入(CInt(分割後(2)))
        _scale.代入(CInt(分割後(3)))
    End Sub
End Class
''' <summary>
''' PairState holds two Counters. Only the second has change-amount methods and a 最大値 setting.
''' </summary>
Public Class PairState
    Private _first As Counter, _second As Counter 'ステータス変数
    Public Property First As Integer
        Get
            Return _first.取得
        End Get
        Set(値 As Integer)
            _first.代入(値)
        End Set
    End Property
    Public Property Second As Integer
        Get
            Return _second.取得
        End Get
        Set(値 As Integer)
            _second.代入(値)
        End Set
    End Property
    ''' <summary>
    ''' RaiseSecond and LowerSecond pass a change amount to the second Counter rather than replacing
    ''' its value.
    ''' </summary>
    Public Sub RaiseSecond(値 As Integer)
        _second.加算(値)
    End Sub
    Public Sub LowerSecond(値 As Integer)
        _second.減算(値)
    End Sub
    Private Sub 初期化(ByRef 代入元1 As String)
        _first = New Counter(代入元1, 0, "")
        _second = New Counter(代入元1, 0, "")
        ' 最大値 is set inside 初期化, so both constructors apply it, and it is in place before the
        ' parsing constructor's 代入 on the second value. _first receives no such setting.
        _second.最大値 = 99
    End Sub
    Public Sub New(ByRef 代入元 As String)
        Me.初期化(代入元)
    End Sub
    Public Function Serialize() As String
        Dim 結合前(1) As String
        結合前(0) = _first.取得
        結合前(1) = _second.取得
        Return Join(結合前, ";")
    End Function
    Public Sub New(ByRef 代入元1 As String, 代入元2 As String)
        Dim 分割後() As String = 代入元2.Split(";"c)
        Me.初期化(代入元1)
        _first.代入(CInt(分割後(0)))
        _second.代入(CInt(分割後(1)))
    End Sub
End Class
''' <summary>
''' RangeRecord is filled by Parse from a three-piece comma-separated line of an integer, a label
''' and another integer.
''' </summary>
Public Class RangeRecord
    Private _id As Integer, _label As String, _level As Integer
    ''' <summary>
    ''' The enum values follow each piece's 1-based position in the parsed line: Id is first and
    ''' Level is third. Label, the second piece, has no member because GetField returns only
    ''' Integers.
    ''' </summary>
    Public Enum RecordField
        Id = 1
        Level = 3
    End Enum
    Public Sub New()
    End Sub
    Public Sub Parse(値 As String)
        Dim 分割後() As String
        Dim 分割対象 As String = 値
        Dim 区切り文字() As Char = {","c}
        分割後 = 分割対象.Split(区切り文字)
        ' Parsing "7,Cave,12" gives Id 7, Label "Cave" and Level 12. Non-numeric text at either
        ' number position throws InvalidCastException.
        _id = 分割後(0)
        _label = 分割後(1)
        _level = 分割後(2)
    End Sub
    Public ReadOnly Property Id As Integer
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property Label() As String
        Get
            Return _label
        End Get
    End Property
    Public ReadOnly Property Level As Integer
        Get
            Return _level
        End Get
    End Property
    ''' <summary>
    ''' Only Id and Level are matched. Any other value, such as CType(2, RecordField), falls through
    ''' and returns 0.
    ''' </summary>
    Public Function GetField(値 As RecordField) As Integer
        Dim 返す値 As Integer = 0
        Select Case 値
            Case RecordField.Id
                返す値 = _id
            Case RecordField.Level
                返す値 = _level
        End Select
        Return 返す値
    End Function
End Class
