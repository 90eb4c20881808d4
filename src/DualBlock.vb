''' <summary>
''' Keeps two integer values in Cells and round-trips them through a two-field semicolon-separated
''' string. Init creates both Cells and gives the secondary one a MaxValue of 99. Both constructors
''' call Init, and the text constructor does so before writing the parsed fields.
''' </summary>
Public Class DualBlock
    Private _primary As Cell
    Public Property Primary As Integer
        Get
            Return CInt(_primary.GetValue())
        End Get
        Set(value As Integer)
            _primary.SetValue(value)
        End Set
    End Property
    Private _secondary As Cell
    Public Property Secondary As Integer
        Get
            Return CInt(_secondary.GetValue())
        End Get
        Set(value As Integer)
            _secondary.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' PresetSecondary uses Add and ForceSecondary uses Change. Neither goes through the setter's
    ''' SetValue.
    ''' </summary>
    Public Sub PresetSecondary(amount As Integer)
        _secondary.Add(amount)
    End Sub
    Public Sub ForceSecondary(amount As Integer)
        _secondary.Change(amount)
    End Sub
    Private Sub Init(ByRef owner As String)
        _primary = New Cell(owner, 0L, "")
        _secondary = New Cell(owner, 0L, "")
        ' Because this is set inside Init, it is already in place when the text constructor writes
        ' _secondary.
        _secondary.MaxValue = 99L
    End Sub
    Public Sub New(ByRef owner As String)
        Init(owner)
    End Sub
    Public Function Serialize() As String
        Dim parts(1) As String
        parts(0) = CStr(_primary.GetValue())
        parts(1) = CStr(_secondary.GetValue())
        Dim result As String = Join(parts, ";")
        Return result
    End Function
    Public Sub New(ByRef owner As String, data As String)
        ' Needs at least two fields: a shorter string throws IndexOutOfRangeException at parts(1),
        ' and extra fields are ignored.
        Dim parts = data.Split(New Char() {";"c})
        Init(owner)
        _primary.SetValue(CInt(parts(0)))
        _secondary.SetValue(CInt(parts(1)))
    End Sub
End Class
