''' <summary>
''' Holds a fixed set of integer registers, each kept in its own Cell, and exposes them through
''' typed properties, slot-indexed accessors and a semicolon-joined text form. Scalar registers use
''' one Cell each, while three parallel six-element arrays are addressed by RegisterIndex. Both
''' constructors size the arrays and then call Init, which creates the Cells; the text constructor
''' then overwrites them from the fields Serialize wrote, in the same order. Several registers have
''' more than one write path (SetValue through a setter, Add, Change), and all paths for a register
''' land on the same Cell.
''' </summary>
Public Class DeviceRegisters
    Private _offset As Cell
    Private _scale As Cell
    Private _limit As Cell
    Private _mode As Cell
    Private _speed As Cell
    Private _range As Cell
    Private _enabled As Cell
    Private _timeout As Cell
    Private _retries As Cell
    Private _delay As Cell
    ''' <summary>
    ''' _values, _primary and _secondary are parallel: index i in each belongs to the same
    ''' RegisterIndex slot, and the constructors size all three to six elements (0 to 5).
    ''' </summary>
    Private _values() As Cell
    Private _primary() As Cell
    Private _secondary() As Cell
    Private _active As Cell
    Private _threshold As Cell
    Private _marker As Cell
    Public Property Offset As Integer
        Get
            ' The Integer getters convert the Cell value with CInt, which throws OverflowException
            ' if the value lies outside Integer range.
            Return CInt(_offset.GetValue())
        End Get
        Set(value As Integer)
            _offset.SetValue(value)
        End Set
    End Property
    Public Property Scale As Integer
        Get
            Return CInt(_scale.GetValue())
        End Get
        Set(value As Integer)
            _scale.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Limit has no setter; it changes only through PreloadLimit, ForceLimit and the text
    ''' constructor.
    ''' </summary>
    Public ReadOnly Property Limit As Integer
        Get
            Return CInt(_limit.GetValue())
        End Get
    End Property
    Public Property Mode As Integer
        Get
            Return CInt(_mode.GetValue())
        End Get
        Set(value As Integer)
            _mode.SetValue(value)
        End Set
    End Property
    Public Property Speed As Integer
        Get
            Return CInt(_speed.GetValue())
        End Get
        Set(value As Integer)
            _speed.SetValue(value)
        End Set
    End Property
    Public Property Range As Integer
        Get
            Return CInt(_range.GetValue())
        End Get
        Set(value As Integer)
            _range.SetValue(value)
        End Set
    End Property
    Public Property Enabled As Boolean
        Get
            ' Only a stored value of exactly 1 reads as True; 0, 2 or -1 all read as False, so a
            ' value loaded as 2 from text shows as disabled.
            If _enabled.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' The setter stores only 1 or 0, so values written here always satisfy the getter's
            ' exact test.
            If value Then
                _enabled.SetValue(1L)
            Else
                _enabled.SetValue(0L)
            End If
        End Set
    End Property
    Public Property Active As Boolean
        Get
            ' Same rule as Enabled: any stored value other than 1 reads as False.
            If _active.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                _active.SetValue(1L)
            Else
                _active.SetValue(0L)
            End If
        End Set
    End Property
    Public Property Threshold As Integer
        Get
            Return CInt(_threshold.GetValue())
        End Get
        Set(value As Integer)
            _threshold.SetValue(value)
        End Set
    End Property
    Public Property Timeout As Integer
        Get
            Return CInt(_timeout.GetValue())
        End Get
        Set(value As Integer)
            _timeout.SetValue(value)
        End Set
    End Property
    Public Property Retries As Integer
        Get
            Return CInt(_retries.GetValue())
        End Get
        Set(value As Integer)
            _retries.SetValue(value)
        End Set
    End Property
    Public Property Delay As Integer
        Get
            Return CInt(_delay.GetValue())
        End Get
        Set(value As Integer)
            _delay.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Default property, so callers can write regs(RegisterIndex.Slot2). The enum value is used
    ''' directly as the array index, so None (-1), or any value above 5, throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Default Public Property Item(index As RegisterIndex) As Integer
        Get
            Return CInt(_values(index).GetValue())
        End Get
        Set(value As Integer)
            _values(index).SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Pulse writes _primary through Add, while LoadSlots and the text constructor write the same
    ''' cells through SetValue.
    ''' </summary>
    Public Sub Pulse(index As RegisterIndex)
        _primary(index).Add(1L)
    End Sub
    Public Function ReadPrimary(index As RegisterIndex) As Integer
        Return CInt(_primary(index).GetValue())
    End Function
    Public Sub WriteSecondary(index As RegisterIndex, value As Integer)
        _secondary(index).SetValue(value)
    End Sub
    Public Function ReadSecondary(index As RegisterIndex) As Integer
        Return CInt(_secondary(index).GetValue())
    End Function
    Public Property Marker As Integer
        Get
            Return CInt(_marker.GetValue())
        End Get
        Set(value As Integer)
            _marker.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Marker has three write paths on one Cell: the setter (SetValue), ForceMarker (Change) and
    ''' AddMarker (Add).
    ''' </summary>
    Public Sub ForceMarker(amount As Integer)
        _marker.Change(amount)
    End Sub
    Public Sub AddMarker(amount As Integer)
        _marker.Add(amount)
    End Sub
    ''' <summary>
    ''' PreloadLimit (Add) and ForceLimit (Change) both act on the Cell whose MaxValue Init sets to
    ''' 100.
    ''' </summary>
    Public Sub PreloadLimit(amount As Integer)
        _limit.Add(amount)
    End Sub
    Public Sub ForceLimit(amount As Integer)
        _limit.Change(amount)
    End Sub
    ''' <summary>
    ''' Creates the Cells with the caller's owner. Init writes into the three arrays, so they must
    ''' already be sized; both constructors do this with ReDim first.
    ''' </summary>
    Private Sub Init(ByRef owner As String)
        _offset = New Cell(owner, 0L, "")
        _scale = New Cell(owner, 0L, "")
        _limit = New Cell(owner, 0L, "")
        _mode = New Cell(owner, 0L, "")
        _speed = New Cell(owner, 0L, "")
        _range = New Cell(owner, 0L, "")
        _enabled = New Cell(owner, 0L, "")
        _timeout = New Cell(owner, 0L, "")
        _retries = New Cell(owner, 0L, "")
        _delay = New Cell(owner, 0L, "")
        _active = New Cell(owner, 0L, "")
        _threshold = New Cell(owner, 0L, "")
        Dim i As Integer = 0

        ' i runs from 0 to 5, matching the six elements that ReDim (5) creates.
        Do While i <= 5

            _primary(i) = New Cell(owner, 0L, "")
            _secondary(i) = New Cell(owner, 0L, "")
            _values(i) = New Cell(owner, 0L, "")

            i = i + 1
        Loop
        _marker = New Cell(owner, 0L, "")
        ' MaxValue is assigned after the Cell is built; in the text constructor this line runs
        ' before _limit receives its loaded value.
        _limit.MaxValue = 100L
    End Sub
    Public Sub New(ByRef owner As String)
        ' Without these ReDims the arrays would be Nothing, and Init would throw
        ' NullReferenceException on its first element write.
        ReDim _values(5)
        ReDim _primary(5)
        ReDim _secondary(5)
        Init(owner)
    End Sub
    Public Function Serialize() As String
        ' parts(31) has 32 elements but only 0 to 30 are filled, so Join yields 32 fields ending
        ' in an empty one, which the text constructor never reads.
        Dim parts(31) As String
        parts(0) = CStr(_offset.GetValue())
        parts(1) = CStr(_scale.GetValue())
        parts(2) = CStr(_limit.GetValue())
        parts(3) = CStr(_mode.GetValue())
        parts(4) = CStr(_speed.GetValue())
        parts(5) = CStr(_range.GetValue())
        parts(6) = CStr(_enabled.GetValue())
        parts(7) = CStr(_timeout.GetValue())
        parts(8) = CStr(_retries.GetValue())
        parts(9) = CStr(_delay.GetValue())
        Dim i As Integer = 0
        ' Slot i takes three consecutive fields starting at 10 + 3i: primary, secondary, values.
        ' Slot 2 uses fields 16, 17 and 18; slot 5 ends at 27, leaving 28 to 30 for the last three
        ' scalars.
        Do While i <= 5
            parts(10 + i * 3) = CStr(_primary(i).GetValue())
            parts(11 + i * 3) = CStr(_secondary(i).GetValue())
            parts(12 + i * 3) = CStr(_values(i).GetValue())
            i += 1
        Loop
        parts(28) = CStr(_active.GetValue())
        parts(29) = CStr(_threshold.GetValue())
        parts(30) = CStr(_marker.GetValue())
        Dim result As String = Join(parts, ";")
        Return result
    End Function
    ''' <summary>
    ''' Needs at least 31 fields, or it throws IndexOutOfRangeException. CInt throws on non-numeric
    ''' text.
    ''' </summary>
    Public Sub New(ByRef owner As String, data As String)
        ReDim _values(5)
        ReDim _primary(5)
        ReDim _secondary(5)
        ' Split runs before Init, but its fields are used only after Init has created the cells
        ' that receive them.
        Dim parts = data.Split(New Char() {";"c})
        Init(owner)
        _offset.SetValue(CInt(parts(0)))
        _scale.SetValue(CInt(parts(1)))
        _limit.SetValue(CInt(parts(2)))
        _mode.SetValue(CInt(parts(3)))
        _speed.SetValue(CInt(parts(4)))
        _range.SetValue(CInt(parts(5)))
        ' Enabled is restored as the raw number, not through the Boolean setter, so a stored value
        ' other than 0 or 1 comes back unchanged.
        _enabled.SetValue(CInt(parts(6)))
        _timeout.SetValue(CInt(parts(7)))
        _retries.SetValue(CInt(parts(8)))
        _delay.SetValue(CInt(parts(9)))
        Dim i As Integer = 0
        ' Reads the same 10 + 3i layout that Serialize writes. Changing one without the other
        ' shifts every field after index 9.
        Do While i <= 5
            _primary(i).SetValue(CInt(parts(10 + i * 3)))
            _secondary(i).SetValue(CInt(parts(11 + i * 3)))
            _values(i).SetValue(CInt(parts(12 + i * 3)))
            i += 1
        Loop
        _active.SetValue(CInt(parts(28)))
        _threshold.SetValue(CInt(parts(29)))
        _marker.SetValue(CInt(parts(30)))
    End Sub
    ''' <summary>
    ''' Writes only the six _primary cells through SetValue; _secondary and _values keep their
    ''' values.
    ''' </summary>
    Public Sub LoadSlots(value0 As Integer, value1 As Integer, value2 As Integer, value3 As Integer, value4 As Integer, value5 As Integer)
        _primary(0).SetValue(value0)
        _primary(1).SetValue(value1)
        _primary(2).SetValue(value2)
        _primary(3).SetValue(value3)
        _primary(4).SetValue(value4)
        _primary(5).SetValue(value5)
    End Sub
    ''' <summary>
    ''' Each slot has several alias names. For example, Leadership and Command both equal Slot0, and
    ''' Combat, Fight and Boarding all equal Slot1, so aliases of a slot index the same cells. None
    ''' is -1 and lies outside the arrays.
    ''' </summary>
    Public Enum RegisterIndex
        None = -1
        Slot0 = 0
        Slot1 = 1
        Slot2 = 2
        Slot3 = 3
        Slot4 = 4
        Slot5 = 5
        なし = None
        統率 = Slot0
        Leadership = Slot0
        Command = Slot0
        I統率 = Slot0
        戦闘 = Slot1
        Combat = Slot1
        Fight = Slot1
        戦闘センス = Slot1
        Boarding = Slot1
        I生命 = Slot1
        観察 = Slot2
        Sight = Slot2
        I知恵 = Slot2
        知略 = Slot3
        Intellect = Slot3
        Intelligence = Slot3
        器用 = Slot4
        発掘センス = Slot4
        Navigation = Slot4
        I気品 = Slot4
        交渉 = Slot5
        操作 = Slot5
    End Enum
End Class
