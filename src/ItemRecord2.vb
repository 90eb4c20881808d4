' Stores an item as three text fields (Label, Description, Tag) and seven numbers held in Cell
' objects, which the Integer properties read through GetValue and write through SetValue.
' Serialize writes the ten fields in one fixed order joined by semicolons, and the two-argument
' constructor splits such a line and reads the same positions back. Both constructors call
' InitializeCells with the caller's key first, so the Cell fields exist before any property or
' Serialize call touches them.
Partial Public Class ItemRecord2

    Private _label As String
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property

    Private _description As String
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other Cell-backed properties, Weight converts between Integer and what GetValue
    ''' returns, and it works only once the Cell has been created, which the constructors do first.
    ''' </summary>
    Private _weight As Cell
    Public Property Weight() As Integer
        Get
            Return _weight.GetValue
        End Get
        Set(ByVal value As Integer)
            _weight.SetValue(value)
        End Set
    End Property

    Private _price As Cell
    Public Property Price() As Integer
        Get
            Return _price.GetValue
        End Get
        Set(ByVal value As Integer)
            _price.SetValue(value)
        End Set
    End Property

    Private _durability As Cell
    Public Property Durability() As Integer
        Get
            Return _durability.GetValue
        End Get
        Set(ByVal value As Integer)
            _durability.SetValue(value)
        End Set
    End Property

    Private _tag As String
    Public Property Tag() As String
        Get
            Return _tag
        End Get
        Set(ByVal value As String)
            _tag = value
        End Set
    End Property

    Private _slots As Cell
    Public Property Slots() As Integer
        Get
            Return _slots.GetValue
        End Get
        Set(ByVal value As Integer)
            _slots.SetValue(value)
        End Set
    End Property

    Private _rarity As Cell
    Public Property Rarity() As Integer
        Get
            Return _rarity.GetValue
        End Get
        Set(ByVal value As Integer)
            _rarity.SetValue(value)
        End Set
    End Property

    Private _tier As Cell
    Public Property Tier() As Integer
        Get
            Return _tier.GetValue
        End Get
        Set(ByVal value As Integer)
            _tier.SetValue(value)
        End Set
    End Property

    Private _quantity As Cell
    Public Property Quantity() As Integer
        Get
            Return _quantity.GetValue
        End Get
        Set(ByVal value As Integer)
            _quantity.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Creates the seven numeric cells at 0 with the given key. The text fields stay Nothing.
    ''' </summary>
    Private Sub InitializeCells(ByRef key As String)
        _weight = New Cell(key, 0L, "")
        _price = New Cell(key, 0L, "")
        _durability = New Cell(key, 0L, "")
        _slots = New Cell(key, 0L, "")
        _rarity = New Cell(key, 0L, "")
        _tier = New Cell(key, 0L, "")
        _quantity = New Cell(key, 0L, "")
    End Sub
    Public Sub New(ByRef key As String)
        ' The same key goes to InitializeCells in both constructors.
        InitializeCells(key)
    End Sub
    ''' <summary>
    ''' Field order is label, description, weight, price, durability, tag, slots, rarity, tier,
    ''' quantity, so positions 0 to 9 here must stay matched to the indexes the two-argument
    ''' constructor reads.
    ''' </summary>
    Public Function Serialize() As String
        ' Upper bound 9 gives ten slots, one per field.
        Dim parts(9) As String
        parts(0) = _label
        parts(1) = _description
        parts(2) = _weight.GetValue
        parts(3) = _price.GetValue
        parts(4) = _durability.GetValue
        parts(5) = _tag
        parts(6) = _slots.GetValue
        parts(7) = _rarity.GetValue
        parts(8) = _tier.GetValue
        parts(9) = _quantity.GetValue
        ' Reloading splits on every ';', so the line round-trips only while Label, Description and
        ' Tag contain none.
        Dim line As String = Join(parts, ";")
        Return line
    End Function
    '********************************************************************************
    Public Sub New(ByRef key As String, ByVal data As String)
        ' A line with fewer than ten fields throws IndexOutOfRangeException when the missing index
        ' is read. By then InitializeCells and the earlier assignments have already run. Extra fields
        ' are ignored.
        Dim parts As String() = data.Split(";")
        ' InitializeCells(key) runs before any SetValue call, as in the one-argument constructor.
        InitializeCells(key)
        ' Text fields take the split pieces as they are, so an empty field loads as an empty
        ' string.
        _label = parts(0)
        _description = parts(1)
        ' Numeric fields hand the raw split text to SetValue, whereas the property setters pass an
        ' Integer.
        _weight.SetValue(parts(2))
        _price.SetValue(parts(3))
        _durability.SetValue(parts(4))
        _tag = parts(5)
        _slots.SetValue(parts(6))
        _rarity.SetValue(parts(7))
        _tier.SetValue(parts(8))
        _quantity.SetValue(parts(9))
    End Sub
End Class
