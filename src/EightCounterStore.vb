''' <summary>
''' Keeps eight integer values, each in its own Counter created from one shared key, and converts
''' them to and from a semicolon-separated string. The properties pass straight through to each
''' Counter's GetValue and SetValue, and only the seventh slot also offers Raise and Lower wrappers.
''' Serialize writes the slots in order from slot01, and the data constructor reads them back in the
''' same order. The trailing number on each property is therefore that value's position in the
''' string. Both constructors go through Initialize, so every slot has a Counter before any value is
''' set.
''' </summary>
Public Class EightCounterStore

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
    Public Property Counter04() As Integer '3
        Get
            Return CInt(slot04.GetValue())
        End Get
        Set(ByVal value As Integer)
            slot04.SetValue(value)
        End Set
    End Property
    Public Property Counter05() As Integer '4
        Get
            Return CInt(slot05.GetValue())
        End Get
        Set(ByVal value As Integer)
            slot05.SetValue(value)
        End Set
    End Property
    Public Property Counter06() As Integer '5
        Get
            Return CInt(slot06.GetValue())
        End Get
        Set(ByVal value As Integer)
            slot06.SetValue(value)
        End Set
    End Property
    Public Property Counter07() As Integer '6
        Get
            Return CInt(slot07.GetValue())
        End Get
        Set(ByVal value As Integer)
            slot07.SetValue(value)
        End Set
    End Property
    Public Sub RaiseCounter07(ByVal amount As Integer)
		slot07.Raise(amount)
	End Sub
	Public Sub LowerCounter07(ByVal amount As Integer)
		slot07.Lower(amount)
	End Sub
	Public Property Counter08() As Integer '7
		Get
			Return CInt(slot08.GetValue())
		End Get
		Set(ByVal value As Integer)
			slot08.SetValue(value)
		End Set
	End Property

    Private slot01 As Counter
    Private slot02 As Counter
    Private slot03 As Counter
    Private slot04 As Counter
    Private slot05 As Counter
    Private slot06 As Counter
    Private slot07 As Counter
    Private slot08 As Counter
    ''' <summary>
    ''' Builds a fresh Counter for every slot from the same key and the same starting arguments.
    ''' Calling it again would replace all eight Counters and drop their values.
    ''' </summary>
    Private Sub Initialize(ByRef key As String)
        Me.slot01 = New Counter(key, 0, "")
        Me.slot02 = New Counter(key, 0, "")
        Me.slot03 = New Counter(key, 0, "")
        Me.slot04 = New Counter(key, 0, "")
        Me.slot05 = New Counter(key, 0, "")
        Me.slot06 = New Counter(key, 0, "")
        Me.slot07 = New Counter(key, 0, "")
        Me.slot08 = New Counter(key, 0, "")
	End Sub
	Public Sub New(ByRef key As String)
		Initialize(key)
	End Sub
	''' <summary>
	''' Joins the eight values with semicolons in slot order, so values 3,0,0,0,0,0,12,1 give
	''' "3;0;0;0;0;0;12;1", which is exactly the shape the data constructor reads.
	''' </summary>
	Public Function Serialize() As String
        Dim values(7) As String
        values(0) = CStr(Me.slot01.GetValue())
        values(1) = CStr(Me.slot02.GetValue())
        values(2) = CStr(Me.slot03.GetValue())
        values(3) = CStr(Me.slot04.GetValue())
        values(4) = CStr(Me.slot05.GetValue())
        values(5) = CStr(Me.slot06.GetValue())
        values(6) = CStr(Me.slot07.GetValue())
        values(7) = CStr(Me.slot08.GetValue())
        Dim result As String = Join(values, ";")
        Return result
	End Function
	''' <summary>
	''' Rebuilds a store from Serialize output by splitting on semicolons and converting the first
	''' eight pieces with CInt, in order. Fewer than eight pieces throws IndexOutOfRangeException, a
	''' non-numeric piece throws InvalidCastException, and any pieces after the eighth are ignored.
	''' </summary>
	Public Sub New(ByRef key As String, ByVal data As String)
        Dim source As String = data
        Dim values() As String = source.Split(";"c)
        ' The slots are Nothing until Initialize runs, so it must come before the SetValue calls.
        Initialize(key)
        Me.slot01.SetValue(CInt(values(0)))
        Me.slot02.SetValue(CInt(values(1)))
        Me.slot03.SetValue(CInt(values(2)))
        Me.slot04.SetValue(CInt(values(3)))
        Me.slot05.SetValue(CInt(values(4)))
        Me.slot06.SetValue(CInt(values(5)))
        Me.slot07.SetValue(CInt(values(6)))
        Me.slot08.SetValue(CInt(values(7)))
    End Sub
End Class
