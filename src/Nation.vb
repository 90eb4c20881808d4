''' <summary>
''' Holds thirty-three Cell-backed integers for one nation. Serialize and the data constructor use
''' the same fixed field order. A field that is added, removed or moved must change both together,
''' or saved text will load into the wrong fields.
''' </summary>
Public Class Nation
    ''' <summary>
    ''' Every value lives in its own Cell and is read and written only through GetValue, SetValue
    ''' and, for Harvest, Subtract, never as a plain Integer field. Wealth is entry 0 of the
    ''' serialized text.
    ''' </summary>
    Private _wealth As Cell
    Private _nationId As Cell
    ''' <summary>
    ''' Prestige, Population, Soldiers, Morale and Food are slots 1 to 5 of GetPrimaryStat; slot 6
    ''' of that method is Rations, declared much further down.
    ''' </summary>
    Private _prestige As Cell
    Private _population As Cell
    Private _soldiers As Cell
    Private _morale As Cell
    Private _food As Cell
    ''' <summary>
    ''' Timber through Ships are the item ids of slots 1 to 5, serialized at entries 7 to 11; the
    ''' slot 6 id is Fortification at entry 29.
    ''' </summary>
    Private _timber As Cell
    Private _stone As Cell
    Private _iron As Cell
    Private _horses As Cell
    Private _ships As Cell
    ''' <summary>
    ''' Gems through Merchants are the amounts of slots 1 to 5, at entries 12 to 16; the slot 6
    ''' amount is Taxes at entry 30.
    ''' </summary>
    Private _gems As Cell
    Private _spies As Cell
    Private _scouts As Cell
    Private _engineers As Cell
    Private _merchants As Cell
    ''' <summary>
    ''' Priests through Miners are the GetQuaternaryStat limits for slots 1 to 5, at entries 17 to
    ''' 21; the slot 6 limit is Alliances at entry 31.
    ''' </summary>
    Private _priests As Cell
    Private _scholars As Cell
    Private _nobles As Cell
    Private _farmers As Cell
    Private _miners As Cell
    ''' <summary>
    ''' Province, Harvest, Defenders, Tactics, Cooldown and Scouting (entries 22 to 27) are used by
    ''' no slot method; outside Serialize and the data constructor they are reached only through
    ''' their own properties, plus ReduceHarvest for Harvest.
    ''' </summary>
    Private _province As Cell
    Private _harvest As Cell
    Private _defenders As Cell
    Private _tactics As Cell
    Private _cooldown As Cell
    Private _scouting As Cell
    ''' <summary>
    ''' Rations sits between Scouting and Fortification, so it is entry 28, yet GetPrimaryStat
    ''' treats it as slot 6 next to Food.
    ''' </summary>
    Private _rations As Cell
    Private _fortification As Cell
    Private _taxes As Cell
    Private _alliances As Cell
    ''' <summary>
    ''' Rebels is the last entry, index 32, which is why both parts(32) and values(32) exist.
    ''' </summary>
    Private _rebels As Cell
    ''' <summary>
    ''' Each property below only forwards to its cell, with no range check of its own, so any
    ''' Integer passes straight to SetValue.
    ''' </summary>
    Public Property Wealth() As Integer
        Get
            Return _wealth.GetValue()
        End Get
        Set(value As Integer)
            _wealth.SetValue(value)
        End Set
    End Property
    Public Property NationId() As Integer
        Get
            Return _nationId.GetValue()
        End Get
        Set(value As Integer)
            _nationId.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Prestige is GetPrimaryStat slot 1; setting it here changes what that method returns for slot
    ''' 1.
    ''' </summary>
    Public Property Prestige() As Integer
        Get
            Return _prestige.GetValue()
        End Get
        Set(value As Integer)
            _prestige.SetValue(value)
        End Set
    End Property
    Public Property Population() As Integer
        Get
            Return _population.GetValue()
        End Get
        Set(value As Integer)
            _population.SetValue(value)
        End Set
    End Property
    Public Property Soldiers() As Integer
        Get
            Return _soldiers.GetValue()
        End Get
        Set(value As Integer)
            _soldiers.SetValue(value)
        End Set
    End Property
    Public Property Morale() As Integer
        Get
            Return _morale.GetValue()
        End Get
        Set(value As Integer)
            _morale.SetValue(value)
        End Set
    End Property
    Public Property Food() As Integer
        Get
            Return _food.GetValue()
        End Get
        Set(value As Integer)
            _food.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Timber, Stone, Iron, Horses, Ships and Fortification also hold the item ids of slots 1 to 6.
    ''' Gems, Spies, Scouts, Engineers, Merchants and Taxes hold the matching amounts. Setting one
    ''' of these properties changes that slot.
    ''' </summary>
    Public Property Timber() As Integer
        Get
            Return _timber.GetValue()
        End Get
        Set(value As Integer)
            _timber.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Stone is the slot 2 item id; its amount is Spies.
    ''' </summary>
    Public Property Stone() As Integer
        Get
            Return _stone.GetValue()
        End Get
        Set(value As Integer)
            _stone.SetValue(value)
        End Set
    End Property
    Public Property Iron() As Integer
        Get
            Return _iron.GetValue()
        End Get
        Set(value As Integer)
            _iron.SetValue(value)
        End Set
    End Property
    Public Property Horses() As Integer
        Get
            Return _horses.GetValue()
        End Get
        Set(value As Integer)
            _horses.SetValue(value)
        End Set
    End Property
    Public Property Ships() As Integer
        Get
            Return _ships.GetValue()
        End Get
        Set(value As Integer)
            _ships.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Gems is the slot 1 amount; writing it alone keeps Timber, so a slot's id and amount can
    ''' drift apart when SetPair is not used.
    ''' </summary>
    Public Property Gems() As Integer
        Get
            Return _gems.GetValue()
        End Get
        Set(value As Integer)
            _gems.SetValue(value)
        End Set
    End Property
    Public Property Spies() As Integer
        Get
            Return _spies.GetValue()
        End Get
        Set(value As Integer)
            _spies.SetValue(value)
        End Set
    End Property
    Public Property Scouts() As Integer
        Get
            Return _scouts.GetValue()
        End Get
        Set(value As Integer)
            _scouts.SetValue(value)
        End Set
    End Property
    Public Property Engineers() As Integer
        Get
            Return _engineers.GetValue()
        End Get
        Set(value As Integer)
            _engineers.SetValue(value)
        End Set
    End Property
    Public Property Merchants() As Integer
        Get
            Return _merchants.GetValue()
        End Get
        Set(value As Integer)
            _merchants.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Priests is the slot 1 limit of GetQuaternaryStat; the following four properties are slots 2
    ''' to 5 in order.
    ''' </summary>
    Public Property Priests() As Integer
        Get
            Return _priests.GetValue()
        End Get
        Set(value As Integer)
            _priests.SetValue(value)
        End Set
    End Property
    Public Property Scholars() As Integer
        Get
            Return _scholars.GetValue()
        End Get
        Set(value As Integer)
            _scholars.SetValue(value)
        End Set
    End Property
    Public Property Nobles() As Integer
        Get
            Return _nobles.GetValue()
        End Get
        Set(value As Integer)
            _nobles.SetValue(value)
        End Set
    End Property
    Public Property Farmers() As Integer
        Get
            Return _farmers.GetValue()
        End Get
        Set(value As Integer)
            _farmers.SetValue(value)
        End Set
    End Property
    Public Property Miners() As Integer
        Get
            Return _miners.GetValue()
        End Get
        Set(value As Integer)
            _miners.SetValue(value)
        End Set
    End Property
    Public Property Province() As Integer
        Get
            Return _province.GetValue()
        End Get
        Set(value As Integer)
            _province.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' The setter replaces the stored value, while ReduceHarvest works on the same cell in place,
    ''' so both paths change one number.
    ''' </summary>
    Public Property Harvest() As Integer
        Get
            Return _harvest.GetValue()
        End Get
        Set(value As Integer)
            _harvest.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Subtracts from the same cell that Harvest reads. The turn routine adds found-item rewards to
    ''' Harvest.
    ''' </summary>
    Public Sub ReduceHarvest(ByVal amount As Integer)
        ' Neither the sign of amount nor the current value is checked here; amount goes to the
        ' cell as given.
        _harvest.Subtract(amount)
    End Sub
    Public Property Defenders() As Integer
        Get
            Return _defenders.GetValue()
        End Get
        Set(value As Integer)
            _defenders.SetValue(value)
        End Set
    End Property
    Public Property Tactics() As Integer
        Get
            Return _tactics.GetValue()
        End Get
        Set(value As Integer)
            _tactics.SetValue(value)
        End Set
    End Property
    Public Property Cooldown() As Integer
        Get
            Return _cooldown.GetValue()
        End Get
        Set(value As Integer)
            _cooldown.SetValue(value)
        End Set
    End Property
    Public Property Scouting() As Integer
        Get
            Return _scouting.GetValue()
        End Get
        Set(value As Integer)
            _scouting.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Rations is slot 6 of GetPrimaryStat.
    ''' </summary>
    Public Property Rations() As Integer
        Get
            Return _rations.GetValue()
        End Get
        Set(value As Integer)
            _rations.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Setting Fortification rewrites the slot 6 item id alone and leaves Taxes, the slot 6 amount,
    ''' as it was; SetPair changes both together.
    ''' </summary>
    Public Property Fortification() As Integer
        Get
            Return _fortification.GetValue()
        End Get
        Set(value As Integer)
            _fortification.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Taxes is the slot 6 amount, serialized at entry 30 right after the slot 6 id.
    ''' </summary>
    Public Property Taxes() As Integer
        Get
            Return _taxes.GetValue()
        End Get
        Set(value As Integer)
            _taxes.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Alliances is the slot 6 limit of GetQuaternaryStat; SetPair and ClearPair never change it.
    ''' </summary>
    Public Property Alliances() As Integer
        Get
            Return _alliances.GetValue()
        End Get
        Set(value As Integer)
            _alliances.SetValue(value)
        End Set
    End Property
    Public Property Rebels() As Integer
        Get
            Return _rebels.GetValue()
        End Get
        Set(value As Integer)
            _rebels.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Every cell starts at 0 and gets the same key. Both constructors call this first, because the
    ''' fields are Nothing until it runs.
    ''' </summary>
    Private Sub Initialize(ByRef key As String)
        ' Each line makes a separate Cell, so no two properties share storage; the slot methods
        ' work only by choosing which of these distinct cells to touch.
        _wealth = New Cell(key, 0, "")
        _nationId = New Cell(key, 0, "")
        _prestige = New Cell(key, 0, "")
        _population = New Cell(key, 0, "")
        _soldiers = New Cell(key, 0, "")
        _morale = New Cell(key, 0, "")
        _food = New Cell(key, 0, "")
        _timber = New Cell(key, 0, "")
        _stone = New Cell(key, 0, "")
        _iron = New Cell(key, 0, "")
        _horses = New Cell(key, 0, "")
        _ships = New Cell(key, 0, "")
        _gems = New Cell(key, 0, "")
        _spies = New Cell(key, 0, "")
        _scouts = New Cell(key, 0, "")
        _engineers = New Cell(key, 0, "")
        _merchants = New Cell(key, 0, "")
        _priests = New Cell(key, 0, "")
        _scholars = New Cell(key, 0, "")
        _nobles = New Cell(key, 0, "")
        _farmers = New Cell(key, 0, "")
        _miners = New Cell(key, 0, "")
        _province = New Cell(key, 0, "")
        _harvest = New Cell(key, 0, "")
        _defenders = New Cell(key, 0, "")
        _tactics = New Cell(key, 0, "")
        _cooldown = New Cell(key, 0, "")
        _scouting = New Cell(key, 0, "")
        _rations = New Cell(key, 0, "")
        _fortification = New Cell(key, 0, "")
        _taxes = New Cell(key, 0, "")
        _alliances = New Cell(key, 0, "")
        _rebels = New Cell(key, 0, "")
    End Sub
    ''' <summary>
    ''' A nation made here has every value at 0, so GetSecondaryStat reads all six slots as empty
    ''' and Serialize returns 33 zeros joined by semicolons.
    ''' </summary>
    Public Sub New(ByRef key As String)
        Initialize(key)
    End Sub
    Public Function Serialize() As String
        ' An upper bound of 32 gives 33 entries, one per field. Integers become text by implicit
        ' conversion, so Wealth 120 and NationId 3 begin the result as "120;3;".
        Dim parts(32) As String
        parts(0) = _wealth.GetValue()
        parts(1) = _nationId.GetValue()
        parts(2) = _prestige.GetValue()
        parts(3) = _population.GetValue()
        parts(4) = _soldiers.GetValue()
        parts(5) = _morale.GetValue()
        parts(6) = _food.GetValue()
        ' Entries 7 to 11 are the slot 1 to 5 item ids and 12 to 16 their amounts.
        parts(7) = _timber.GetValue()
        parts(8) = _stone.GetValue()
        parts(9) = _iron.GetValue()
        parts(10) = _horses.GetValue()
        parts(11) = _ships.GetValue()
        parts(12) = _gems.GetValue()
        parts(13) = _spies.GetValue()
        parts(14) = _scouts.GetValue()
        parts(15) = _engineers.GetValue()
        parts(16) = _merchants.GetValue()
        parts(17) = _priests.GetValue()
        parts(18) = _scholars.GetValue()
        parts(19) = _nobles.GetValue()
        parts(20) = _farmers.GetValue()
        parts(21) = _miners.GetValue()
        parts(22) = _province.GetValue()
        ' Harvest is entry 23, so any change made by ReduceHarvest before saving is kept in the
        ' text.
        parts(23) = _harvest.GetValue()
        parts(24) = _defenders.GetValue()
        parts(25) = _tactics.GetValue()
        parts(26) = _cooldown.GetValue()
        parts(27) = _scouting.GetValue()
        parts(28) = _rations.GetValue()
        ' Slot 6's id and amount land at 29 and 30, apart from the other slot entries, so the data
        ' constructor must read them from the same indices.
        parts(29) = _fortification.GetValue()
        parts(30) = _taxes.GetValue()
        parts(31) = _alliances.GetValue()
        parts(32) = _rebels.GetValue()

        ' Join puts a separator only between entries, so 33 values give 32 semicolons and no
        ' trailing one, and Split in the data constructor gives back exactly 33 pieces.
        Return Join(parts, ";")
    End Function
    ''' <summary>
    ''' Expects at least 33 semicolon-separated integers in Serialize order. Fewer fields throw
    ''' IndexOutOfRangeException, and a non-numeric field makes CInt throw InvalidCastException.
    ''' Fields after the 33rd are ignored.
    ''' </summary>
    Public Sub New(ByRef key As String, ByVal data As String)
        Dim text As String = data
        ' Split breaks on every semicolon; a string with 33 values yields indices 0 to 32,
        ' matching the reads below.
        Dim values() As String = text.Split(";")
        ' The cells must exist before the SetValue calls below.
        Initialize(key)
        ' Each CInt runs before its SetValue, so fields are filled in order until one fails. With
        ' data "5;2;7", Wealth, NationId and Prestige are set to 5, 2 and 7, then values(3) throws
        ' and construction stops.
        _wealth.SetValue(CInt(values(0)))
        _nationId.SetValue(CInt(values(1)))
        _prestige.SetValue(CInt(values(2)))
        _population.SetValue(CInt(values(3)))
        _soldiers.SetValue(CInt(values(4)))
        _morale.SetValue(CInt(values(5)))
        _food.SetValue(CInt(values(6)))
        _timber.SetValue(CInt(values(7)))
        _stone.SetValue(CInt(values(8)))
        _iron.SetValue(CInt(values(9)))
        _horses.SetValue(CInt(values(10)))
        _ships.SetValue(CInt(values(11)))
        _gems.SetValue(CInt(values(12)))
        _spies.SetValue(CInt(values(13)))
        _scouts.SetValue(CInt(values(14)))
        _engineers.SetValue(CInt(values(15)))
        _merchants.SetValue(CInt(values(16)))
        _priests.SetValue(CInt(values(17)))
        _scholars.SetValue(CInt(values(18)))
        _nobles.SetValue(CInt(values(19)))
        _farmers.SetValue(CInt(values(20)))
        _miners.SetValue(CInt(values(21)))
        _province.SetValue(CInt(values(22)))
        _harvest.SetValue(CInt(values(23)))
        _defenders.SetValue(CInt(values(24)))
        _tactics.SetValue(CInt(values(25)))
        _cooldown.SetValue(CInt(values(26)))
        _scouting.SetValue(CInt(values(27)))
        _rations.SetValue(CInt(values(28)))
        ' Entries 29 and 30 restore the slot 6 item id and amount, matching parts(29) and
        ' parts(30) in Serialize.
        _fortification.SetValue(CInt(values(29)))
        _taxes.SetValue(CInt(values(30)))
        _alliances.SetValue(CInt(values(31)))
        _rebels.SetValue(CInt(values(32)))
    End Sub
    ''' <summary>
    ''' Slots 1 to 6; any other slot returns 0.
    ''' </summary>
    Public Function GetPrimaryStat(ByVal slot As Integer) As Integer
        ' There is no Case Else, so a slot such as 0 or 7 leaves result at its starting 0.
        Dim result As Integer = 0
        Select Case slot
            Case 1
                result = _prestige.GetValue()
            Case 2
                result = _population.GetValue()
            Case 3
                result = _soldiers.GetValue()
            Case 4
                result = _morale.GetValue()
            Case 5
                result = _food.GetValue()
            Case 6
                ' Slot 6 reads Rations rather than a field next to Food in declaration order.
                result = _rations.GetValue()
        End Select

        Return result
    End Function
    ''' <summary>
    ''' Returns the item id held in a slot, as written by SetPair. 0 means the slot is empty, which
    ''' is how the turn routine picks slots to refill. Slots outside 1 to 6 return 0.
    ''' </summary>
    Public Function GetSecondaryStat(ByVal slot As Integer) As Integer
        ' An out-of-range slot and an empty slot both give 0 here, so a caller looping over slots
        ' must keep its own bounds of 1 to 6.
        Dim result As Integer = 0
        Select Case slot
            Case 1
                result = _timber.GetValue()
            Case 2
                result = _stone.GetValue()
            Case 3
                result = _iron.GetValue()
            Case 4
                result = _horses.GetValue()
            Case 5
                result = _ships.GetValue()
            Case 6
                result = _fortification.GetValue()
        End Select

        Return result
    End Function
    ''' <summary>
    ''' Returns the amount held in a slot, the second half of the SetPair pair. Slots outside 1 to 6
    ''' return 0.
    ''' </summary>
    Public Function GetTertiaryStat(ByVal slot As Integer) As Integer
        ' The cases match GetSecondaryStat one for one: after SetPair(2, 14, 5),
        ' GetSecondaryStat(2) returns 14 and this returns 5.
        Dim result As Integer = 0
        Select Case slot
            Case 1
                result = _gems.GetValue()
            Case 2
                result = _spies.GetValue()
            Case 3
                result = _scouts.GetValue()
            Case 4
                result = _engineers.GetValue()
            Case 5
                result = _merchants.GetValue()
            Case 6
                result = _taxes.GetValue()
        End Select

        Return result
    End Function
    ''' <summary>
    ''' Returns the per-slot limit the turn routine uses to cap how much stock a slot takes. Slots
    ''' outside 1 to 6 return 0.
    ''' </summary>
    Public Function GetQuaternaryStat(ByVal slot As Integer) As Integer
        ' These limits are set only through the Priests, Scholars, Nobles, Farmers, Miners and
        ' Alliances properties; emptying a slot with ClearPair keeps its limit.
        Dim result As Integer = 0
        Select Case slot
            Case 1
                result = _priests.GetValue()
            Case 2
                result = _scholars.GetValue()
            Case 3
                result = _nobles.GetValue()
            Case 4
                result = _farmers.GetValue()
            Case 5
                result = _miners.GetValue()
            Case 6
                result = _alliances.GetValue()
        End Select

        Return result
    End Function
    ''' <summary>
    ''' Zeroes both the item id and the amount of one slot, so the slot reads as empty. Slots
    ''' outside 1 to 6 are ignored.
    ''' </summary>
    Public Sub ClearPair(ByVal slot As Integer)
        ' Only the id and amount cells are zeroed; the slot's primary stat and limit stay. For
        ' example, ClearPair(6) sets Fortification and Taxes to 0 and leaves Rations and Alliances
        ' unchanged.
        Select Case slot
            Case 1
                _timber.SetValue(0)
                _gems.SetValue(0)
            Case 2
                _stone.SetValue(0)
                _spies.SetValue(0)
            Case 3
                _iron.SetValue(0)
                _scouts.SetValue(0)
            Case 4
                _horses.SetValue(0)
                _engineers.SetValue(0)
            Case 5
                _ships.SetValue(0)
                _merchants.SetValue(0)
            Case 6
                _fortification.SetValue(0)
                _taxes.SetValue(0)
        End Select

    End Sub
    ''' <summary>
    ''' Writes the item id and amount for one slot, into the cells that GetSecondaryStat and
    ''' GetTertiaryStat read. Example: SetPair(2, 14, 5) sets Stone to 14 and Spies to 5. Slots
    ''' outside 1 to 6 change nothing.
    ''' </summary>
    Public Sub SetPair(ByVal slot As Integer, ByVal itemId As Integer, ByVal amount As Integer)
        ' Both values overwrite the slot rather than adding to it, and neither is checked.
        ' SetPair(3, 0, 8) leaves Iron at 0, so GetSecondaryStat(3) still reports an empty slot
        ' while Scouts holds 8.
        Select Case slot
            Case 1
                _timber.SetValue(itemId)
                _gems.SetValue(amount)
            Case 2
                _stone.SetValue(itemId)
                _spies.SetValue(amount)
            Case 3
                _iron.SetValue(itemId)
                _scouts.SetValue(amount)
            Case 4
                _horses.SetValue(itemId)
                _engineers.SetValue(amount)
            Case 5
                _ships.SetValue(itemId)
                _merchants.SetValue(amount)
            Case 6
                _fortification.SetValue(itemId)
                _taxes.SetValue(amount)
        End Select

    End Sub
End Class
