''' <summary>
''' Parses a seventeen-field comma-separated line. Only the second field, the name, stays text, and
''' every other field must be numeric.
''' </summary>
Public Class ShipDefinition
    ''' <summary>
    ''' Every numeric field stays 0 and _name stays Nothing until Parse runs, so reading the
    ''' properties on a fresh instance gives zeros rather than an error.
    ''' </summary>
    Private _id As Integer
    Private _name As String
    Private _class As Integer
    Private _speed As Integer
    Private _armor As Integer
    Private _firepower As Integer
    Private _torpedo As Integer
    Private _antiAir As Integer
    Private _evasion As Integer
    Private _accuracy As Integer
    Private _range As Integer
    Private _ammo As Integer
    Private _fuel As Integer
    Private _cost As Integer
    Private _build As Integer
    Private _rarity As Integer
    Private _level As Integer

    ''' <summary>
    ''' Each call overwrites the fields in order from parts(0) to parts(16). If a conversion throws
    ''' partway through, the fields already assigned keep the new line's values and the rest keep
    ''' whatever they held before. Fields after the seventeenth are ignored.
    ''' </summary>
    Public Sub Parse(line As String)
        Dim parts() As String

        ' Fewer than seventeen fields throw IndexOutOfRangeException. Non-numeric text throws
        ' InvalidCastException during the implicit conversion.
        parts = line.Split(",")
        ' An empty line splits into a single empty string, so this first conversion throws
        ' InvalidCastException before any index runs out. Numeric text with a fraction is rounded
        ' to even rather than rejected, so "2.5" stores 2 and "3.5" stores 4.
        _id = parts(0)
        ' The name is stored exactly as split, with any surrounding spaces kept. A comma inside a
        ' name adds a field and shifts every later value one place to the right.
        _name = parts(1)
        _class = parts(2)
        _speed = parts(3)
        ' FleetRegistry.Generate takes the lowest Armor of a fleet's ships as its Defenders value.
        _armor = parts(4)
        ' FleetRegistry.Generate copies Firepower into a per-slot fleet value for each ship it
        ' assigns.
        _firepower = parts(5)
        _torpedo = parts(6)
        _antiAir = parts(7)
        _evasion = parts(8)
        _accuracy = parts(9)
        _range = parts(10)
        _ammo = parts(11)
        _fuel = parts(12)
        _cost = parts(13)
        _build = parts(14)
        _rarity = parts(15)
        _level = parts(16)
    End Sub

    ''' <summary>
    ''' Each property returns its backing field as Parse stored it, with no range check or
    ''' recalculation.
    ''' </summary>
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

    ''' <summary>
    ''' The brackets let the Visual Basic keyword Class serve as a member name, and callers can
    ''' still write ship.Class.
    ''' </summary>
    Public ReadOnly Property [Class] As Integer
        Get
            Dim result As Integer

            result = _class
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

    Public ReadOnly Property Armor As Integer
        Get
            Dim result As Integer

            result = _armor
            Return result
        End Get
    End Property

    Public ReadOnly Property Firepower As Integer
        Get
            Dim result As Integer

            result = _firepower
            Return result
        End Get
    End Property

    Public ReadOnly Property Torpedo As Integer
        Get
            Dim result As Integer

            result = _torpedo
            Return result
        End Get
    End Property

    Public ReadOnly Property AntiAir As Integer
        Get
            Dim result As Integer

            result = _antiAir
            Return result
        End Get
    End Property

    Public ReadOnly Property Evasion As Integer
        Get
            Dim result As Integer

            result = _evasion
            Return result
        End Get
    End Property

    Public ReadOnly Property Accuracy As Integer
        Get
            Dim result As Integer

            result = _accuracy
            Return result
        End Get
    End Property

    Public ReadOnly Property Range As Integer
        Get
            Dim result As Integer

            result = _range
            Return result
        End Get
    End Property

    Public ReadOnly Property Ammo As Integer
        Get
            Dim result As Integer

            result = _ammo
            Return result
        End Get
    End Property

    Public ReadOnly Property Fuel As Integer
        Get
            Dim result As Integer

            result = _fuel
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

    Public ReadOnly Property Build As Integer
        Get
            Dim result As Integer

            result = _build
            Return result
        End Get
    End Property

    Public ReadOnly Property Rarity As Integer
        Get
            Dim result As Integer

            result = _rarity
            Return result
        End Get
    End Property

    Public ReadOnly Property Level As Integer
        Get
            Dim result As Integer

            result = _level
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Values are 1-based field positions in the parsed line. 2 is skipped because that field is
    ''' the text name.
    ''' </summary>
    Public Enum ShipField
        ''' <summary>
        ''' Subtracting one from a member's value gives its index in the split array, so Armor = 5
        ''' matches parts(4).
        ''' </summary>
        Id = 1
        [Class] = 3
        Speed = 4
        Armor = 5
        Firepower = 6
        Torpedo = 7
        AntiAir = 8
        Evasion = 9
        Accuracy = 10
        Range = 11
        Ammo = 12
        Fuel = 13
        Cost = 14
        Build = 15
        Rarity = 16
        ''' <summary>
        ''' Level = 17 is the highest position and matches the seventeen fields that Parse requires.
        ''' </summary>
        Level = 17
    End Enum
End Class
