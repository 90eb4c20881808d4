''' <summary>
''' Keeps three integer values in Counters created from one shared key and converts them to and from
''' a semicolon-separated string such as "4;0;9". Properties pass straight through to each Counter's
''' GetValue and SetValue. Serialize writes the slots in order. The data constructor splits the
''' string, calls Initialize, then loads the first three pieces with CInt. It throws if there are
''' fewer than three pieces or a piece is not numeric, and it ignores any pieces after the third.
''' </summary>
Public Class ThreeCounterStore

    Public Property Counter01() As Integer '0
        Get
            Return CInt(slot01.GetValue())
        End Get
        Set(ByVal value As Integer)
            slot01.SetValue(value)
        End Set
    End Property
    Public Property Counter02() As Integer '1
        Get
            Return CInt(slot02.GetValue())
        End Get
        Set(ByVal value As Integer)
            slot02.SetValue(value)
        End Set
    End Property
    Public Property Counter03() As Integer '2
        Get
            Return CInt(slot03.GetValue())
        End Get
        Set(ByVal value As Integer)
            slot03.SetValue(value)
        End Set
    End Property

    Private slot01 As Counter
    Private slot02 As Counter
    Private slot03 As Counter
    Private Sub Initialize(ByRef key As String)
        Me.slot01 = New Counter(key, 0, "")
        Me.slot02 = New Counter(key, 0, "")
        Me.slot03 = New Counter(key, 0, "")
	End Sub
	Public Sub New(ByRef key As String)
		Initialize(key)
	End Sub
	Public Function Serialize() As String
        Dim values(2) As String
        values(0) = CStr(Me.slot01.GetValue())
        values(1) = CStr(Me.slot02.GetValue())
        values(2) = CStr(Me.slot03.GetValue())
        Dim result As String = Join(values, ";")
        Return result
	End Function
	Public Sub New(ByRef key As String, ByVal data As String)
        Dim source As String = data
        Dim values() As String = source.Split(";"c)
        Initialize(key)
        Me.slot01.SetValue(CInt(values(0)))
        Me.slot02.SetValue(CInt(values(1)))
        Me.slot03.SetValue(CInt(values(2)))
    End Sub
End Class
