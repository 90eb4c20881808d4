''' <summary>
''' Holds primary, secondary, min and max integers in Cells, plus a plain string Tag. Init creates
''' the four Cells and the only constructor calls it. Tag is a plain field, so it is Nothing until
''' it is set. There is no text form, so values are written only through the properties and
''' ForceSecondary.
''' </summary>
Public Class TimedState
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
    ''' This goes through Change, while the Secondary setter uses SetValue.
    ''' </summary>
    Public Sub ForceSecondary(amount As Integer)
        _secondary.Change(amount)
    End Sub
    Private _tag As String
    Public Property Tag As String
        Get
            Return _tag
        End Get
        Set(value As String)
            _tag = value
        End Set
    End Property
    ''' <summary>
    ''' Min and Max are independent Cells; nothing here keeps Min at or below Max.
    ''' </summary>
    Private _min As Cell
    Public Property Min As Integer
        Get
            Return CInt(_min.GetValue())
        End Get
        Set(value As Integer)
            _min.SetValue(value)
        End Set
    End Property
    Private _max As Cell
    Public Property Max As Integer
        Get
            Return CInt(_max.GetValue())
        End Get
        Set(value As Integer)
            _max.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Tag is not touched here, so it stays Nothing after construction.
    ''' </summary>
    Private Sub Init(ByRef owner As String)
        _primary = New Cell(owner, 0L, "")
        _secondary = New Cell(owner, 0L, "")
        _min = New Cell(owner, 0L, "")
        _max = New Cell(owner, 0L, "")
    End Sub
    Public Sub New(ByRef owner As String)
        Init(owner)
    End Sub
End Class
