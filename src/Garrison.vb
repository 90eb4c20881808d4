''' <summary>
''' Keeps five unit counts in Cell objects that all share one key, and turns them to and from a
''' semicolon-separated string. Each count is read and written through an Integer property. Some
''' counts also have Grow or Shrink methods that forward to the cell's Add or Subtract. Both
''' constructors must call Initialize first, because every cell field is Nothing until then.
''' Serialize and the string constructor rely on the same field order.
''' </summary>
Public Class Garrison
    Private _infantry As Cell
    Private _cavalry As Cell
    Private _archers As Cell
    Private _siege As Cell
    Private _navy As Cell
    Public Property Infantry() As Integer
        Get
            Return _infantry.GetValue()
        End Get
        Set(value As Integer)
            _infantry.SetValue(value)
        End Set
    End Property
    Public Property Cavalry() As Integer
        Get
            Return _cavalry.GetValue()
        End Get
        Set(value As Integer)
            _cavalry.SetValue(value)
        End Set
    End Property
    Public Sub GrowCavalry(ByVal amount As Integer)
        _cavalry.Add(amount)
    End Sub
    Public Sub ShrinkCavalry(ByVal amount As Integer)
        _cavalry.Subtract(amount)
    End Sub
    Public Property Archers() As Integer
        Get
            Return _archers.GetValue()
        End Get
        Set(value As Integer)
            _archers.SetValue(value)
        End Set
    End Property
    Public Sub GrowArchers(ByVal amount As Integer)
        _archers.Add(amount)
    End Sub
    ''' <summary>
    ''' Archers holds the shipyard's progress towards its next level, so progress is added there.
    ''' </summary>
    Public Sub AddProgress(ByVal amount As Integer)
        GrowArchers(amount)
    End Sub
    Public Sub ShrinkArchers(ByVal amount As Integer)
        _archers.Subtract(amount)
    End Sub
    Public Property Siege() As Integer
        Get
            Return _siege.GetValue()
        End Get
        Set(value As Integer)
            _siege.SetValue(value)
        End Set
    End Property
    Public Sub ShrinkSiege(ByVal amount As Integer)
        _siege.Subtract(amount)
    End Sub
    Public Property Navy() As Integer
        Get
            Return _navy.GetValue()
        End Get
        Set(value As Integer)
            _navy.SetValue(value)
        End Set
    End Property
    Public Sub GrowNavy(ByVal amount As Integer)
        _navy.Add(amount)
    End Sub
    Public Sub ShrinkNavy(ByVal amount As Integer)
        _navy.Subtract(amount)
    End Sub
    ''' <summary>
    ''' Creates every cell with the same key and the same starting arguments, so it has to run
    ''' before any property or method touches a cell.
    ''' </summary>
    Private Sub Initialize(ByRef key As String)
        _infantry = New Cell(key, 0, "")
        _cavalry = New Cell(key, 0, "")
        _archers = New Cell(key, 0, "")
        _siege = New Cell(key, 0, "")
        _navy = New Cell(key, 0, "")
    End Sub
    Public Sub New(ByRef key As String)
        Initialize(key)
        ' A new garrison starts with cavalry and siege set to 1, not the 0 that every cell is
        ' created with.
        _cavalry.SetValue(1)
        _siege.SetValue(1)
    End Sub
    Public Function Serialize() As String
        ' The slot order infantry, cavalry, archers, siege, navy must match the indexes the string
        ' constructor reads. Each Integer is turned into text implicitly.
        Dim parts(4) As String
        parts(0) = _infantry.GetValue()
        parts(1) = _cavalry.GetValue()
        parts(2) = _archers.GetValue()
        parts(3) = _siege.GetValue()
        parts(4) = _navy.GetValue()
        Return Join(parts, ";")
    End Function
    Public Sub New(ByRef key As String, ByVal data As String)
        Dim text As String = data
        ' Fewer than five fields raises IndexOutOfRangeException and a non-numeric field makes
        ' CInt throw, both before all five values are set. Any extra fields are ignored.
        Dim values() As String = text.Split(";")
        Initialize(key)
        _infantry.SetValue(CInt(values(0)))
        _cavalry.SetValue(CInt(values(1)))
        _archers.SetValue(CInt(values(2)))
        _siege.SetValue(CInt(values(3)))
        _navy.SetValue(CInt(values(4)))
    End Sub
End Class
