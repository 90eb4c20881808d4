''' <summary>
''' Three Cell-backed integers. Serialize writes "id;quantity;weight", and the data constructor
''' reads that same order.
''' </summary>
Public Class StockEntry
    Private _entryId As Cell
    Private _quantity As Cell
    Private _weight As Cell
    Public Property EntryId() As Integer
        Get
            Return _entryId.GetValue()
        End Get
        Set(value As Integer)
            _entryId.SetValue(value)
        End Set
    End Property
    Public Property Quantity() As Integer
        Get
            Return _quantity.GetValue()
        End Get
        Set(value As Integer)
            _quantity.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' AddQuantity and RemoveQuantity change the quantity cell in place, while the Quantity setter
    ''' replaces it; neither checks the sign of amount.
    ''' </summary>
    Public Sub AddQuantity(ByVal amount As Integer)
        _quantity.Add(amount)
    End Sub
    Public Sub RemoveQuantity(ByVal amount As Integer)
        _quantity.Subtract(amount)
    End Sub
    Public Property Weight() As Integer
        Get
            Return _weight.GetValue()
        End Get
        Set(value As Integer)
            _weight.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Each field gets its own Cell starting at 0 with the shared key; both constructors call this
    ''' before any value is touched.
    ''' </summary>
    Private Sub Initialize(ByRef key As String)
        _entryId = New Cell(key, 0, "")
        _quantity = New Cell(key, 0, "")
        _weight = New Cell(key, 0, "")
    End Sub
    Public Sub New(ByRef key As String)
        Initialize(key)
    End Sub
    Public Function Serialize() As String
        Dim parts(2) As String
        parts(0) = _entryId.GetValue()
        parts(1) = _quantity.GetValue()
        parts(2) = _weight.GetValue()
        ' Join puts separators only between entries, so id 4, quantity 10 and weight 2 give
        ' "4;10;2".
        Return Join(parts, ";")
    End Function
    ''' <summary>
    ''' Needs at least three numeric fields. Fewer fields or non-numeric text throw, just as for
    ''' Nation.
    ''' </summary>
    Public Sub New(ByRef key As String, ByVal data As String)
        Dim text As String = data
        Dim values() As String = text.Split(";")
        Initialize(key)
        ' With data "4;10", id and quantity are set to 4 and 10, then values(2) throws before
        ' weight is read.
        _entryId.SetValue(CInt(values(0)))
        _quantity.SetValue(CInt(values(1)))
        _weight.SetValue(CInt(values(2)))
    End Sub
End Class
