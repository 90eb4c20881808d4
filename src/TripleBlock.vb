' Holds three integer values in Cells and round-trips them through a three-field
' semicolon-separated string. InitializeCells creates the Cells and both constructors call it. The
' text constructor then writes fields 0 to 2 by position, matching Serialize's order. The class is
' declared Partial, so other declarations of it may add members.
Partial Public Class TripleBlock
    Private _first As Cell
    Public Property First As Integer
        Get
            Return CInt(_first.GetValue())
        End Get
        Set(value As Integer)
            _first.SetValue(value)
        End Set
    End Property
    Private _second As Cell
    Public Property Second As Integer
        Get
            Return CInt(_second.GetValue())
        End Get
        Set(value As Integer)
            _second.SetValue(value)
        End Set
    End Property
    Private _third As Cell
    Public Property Third As Integer
        Get
            Return CInt(_third.GetValue())
        End Get
        Set(value As Integer)
            _third.SetValue(value)
        End Set
    End Property
    Private Sub InitializeCells(ByRef owner As String)
        _first = New Cell(owner, 0L, "")
        _second = New Cell(owner, 0L, "")
        _third = New Cell(owner, 0L, "")
    End Sub
    Public Sub New(ByRef owner As String)
        ' InitializeCells must have created _first to _third before any property is read.
        InitializeCells(owner)
    End Sub
    ''' <summary>
    ''' Produces exactly three fields; for example, 7, 0 and 12 give "7;0;12", which the text
    ''' constructor reads back field by field.
    ''' </summary>
    Public Function Serialize() As String
        Dim parts(2) As String
        parts(0) = CStr(_first.GetValue())
        parts(1) = CStr(_second.GetValue())
        parts(2) = CStr(_third.GetValue())
        Dim result As String = Join(parts, ";")
        Return result
    End Function
    ''' <summary>
    ''' Needs at least three numeric fields in Serialize order. InitializeCells runs before the writes
    ''' so that the cells exist.
    ''' </summary>
    Public Sub New(ByRef owner As String, data As String)
        ' Fewer than three fields throws IndexOutOfRangeException, and any fields after index 2
        ' are ignored.
        Dim parts = data.Split(New Char() {";"c})
        InitializeCells(owner)
        _first.SetValue(CInt(parts(0)))
        _second.SetValue(CInt(parts(1)))
        _third.SetValue(CInt(parts(2)))
    End Sub
End Class
