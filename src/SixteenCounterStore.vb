''' <summary>
''' Keeps sixteen values, each in its own Counter created from one shared key, and saves or restores
''' them as sixteen semicolon-separated numbers in slot order. Integer properties pass straight
''' through to GetValue and SetValue. Slots 5, 6 and 10 are presented as Booleans stored as 1 or 0.
''' Slots 1, 7, 8, 12 and 13 have both Raise and Lower wrappers, and slot 14 has Lower only. Only
''' the first slot gets a MaxValue, set inside Initialize, so it is in place before either
''' constructor writes any value.
''' </summary>
Public Class SixteenCounterStore

    Public Property Counter01() As Integer '0
        Get
            Return CInt(slot01.GetValue())
        End Get
        Set(ByVal value As Integer)
            slot01.SetValue(value)
        End Set
    End Property
    Public Sub RaiseCounter01(ByVal amount As Integer)
		slot01.Raise(amount)
	End Sub
	Public Sub LowerCounter01(ByVal amount As Integer)
		slot01.Lower(amount)
	End Sub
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
    ''' <summary>
    ''' Reads True only for a stored 1, so any other number loaded from data, such as 2, reads
    ''' False. The setter writes only 1 or 0.
    ''' </summary>
    Public Property Flag05() As Boolean '4
        Get
            If slot05.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                slot05.SetValue(1)
            Else
                slot05.SetValue(0)
            End If
        End Set
    End Property
    Public Property Flag06() As Boolean '5
        Get
            If slot06.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                slot06.SetValue(1)
            Else
                slot06.SetValue(0)
            End If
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
    Public Sub RaiseCounter08(ByVal amount As Integer)
		slot08.Raise(amount)
	End Sub
	Public Sub LowerCounter08(ByVal amount As Integer)
		slot08.Lower(amount)
	End Sub
	Public Property Counter09() As Integer '8
		Get
			Return CInt(slot09.GetValue())
		End Get
		Set(ByVal value As Integer)
            slot09.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Follows the same 1-or-0 rule as Flag05. Its value is the tenth piece of the serialized
    ''' string, at index 9.
    ''' </summary>
    Public Property Flag10() As Boolean '9
		Get
			If slot10.GetValue() = 1 Then
				Return True
			Else
				Return False
			End If
		End Get
		Set(ByVal value As Boolean)
			If value = True Then
				slot10.SetValue(1)
			Else
				slot10.SetValue(0)
			End If
		End Set
	End Property
	Public Property Counter11() As Integer '10
		Get
			Return CInt(slot11.GetValue())
		End Get
		Set(ByVal value As Integer)
			slot11.SetValue(value)
		End Set
	End Property
	Public Property Counter12() As Integer '11
		Get
			Return CInt(slot12.GetValue())
		End Get
		Set(ByVal value As Integer)
            slot12.SetValue(value)
        End Set
    End Property
    Public Sub RaiseCounter12(ByVal amount As Integer)
		slot12.Raise(amount)
	End Sub
	Public Sub LowerCounter12(ByVal amount As Integer)
		slot12.Lower(amount)
	End Sub
	Public Property Counter13() As Integer '12
		Get
			Return CInt(slot13.GetValue())
		End Get
		Set(ByVal value As Integer)
            slot13.SetValue(value)
        End Set
    End Property
    Public Sub RaiseCounter13(ByVal amount As Integer)
		slot13.Raise(amount)
	End Sub
	Public Sub LowerCounter13(ByVal amount As Integer)
		slot13.Lower(amount)
	End Sub
	Public Property Counter14() As Integer '13
		Get
			Return CInt(slot14.GetValue())
		End Get
		Set(ByVal value As Integer)
            slot14.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Slot 14 can be lowered through this wrapper, but it has no matching Raise wrapper, so
    ''' increasing it goes through the Counter14 setter.
    ''' </summary>
    Public Sub LowerCounter14(ByVal amount As Integer)
        slot14.Lower(amount)
    End Sub
    Public Property Counter15() As Integer '14
        Get
            Return CInt(slot15.GetValue())
        End Get
        Set(ByVal value As Integer)
            slot15.SetValue(value)
        End Set
    End Property
    Public Property Counter16() As Integer '15
        Get
            Return CInt(slot16.GetValue())
        End Get
        Set(ByVal value As Integer)
            slot16.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Holds one Counter per slot. The number in each name matches its property and is one more
    ''' than that value's position in the serialized string.
    ''' </summary>
    Private slot01 As Counter
    Private slot02 As Counter
    Private slot03 As Counter
    Private slot04 As Counter
    Private slot05 As Counter
    Private slot06 As Counter
    Private slot07 As Counter
    Private slot08 As Counter
    Private slot09 As Counter
    Private slot10 As Counter
    Private slot11 As Counter
    Private slot12 As Counter
    Private slot13 As Counter
    Private slot14 As Counter
    Private slot15 As Counter
    Private slot16 As Counter
    ''' <summary>
    ''' Gives every slot its own Counter from the same key. Both constructors call this first, so
    ''' the slots are not Nothing when a property or Serialize runs.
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
        Me.slot09 = New Counter(key, 0, "")
        Me.slot10 = New Counter(key, 0, "")
        Me.slot11 = New Counter(key, 0, "")
        Me.slot12 = New Counter(key, 0, "")
        Me.slot13 = New Counter(key, 0, "")
        Me.slot14 = New Counter(key, 0, "")
        Me.slot15 = New Counter(key, 0, "")
        Me.slot16 = New Counter(key, 0, "")

        ' MaxValue is set on slot01 only, after its Counter is built. The data constructor runs
        ' Initialize before its SetValue calls, so MaxValue is already set when slot01's saved
        ' value is written.
        Me.slot01.MaxValue = 999999
	End Sub
	''' <summary>
	''' Creates the sixteen Counters with the starting arguments Initialize gives them, so Serialize
	''' can be called straight away.
	''' </summary>
	Public Sub New(ByRef key As String)
		Initialize(key)
	End Sub
	''' <summary>
	''' Writes the sixteen values in slot order, so the piece at index N comes from the property
	''' whose trailing comment is N. For example, Flag10 is written at index 9 as its stored number.
	''' </summary>
	Public Function Serialize() As String
        Dim values(15) As String
        values(0) = CStr(Me.slot01.GetValue())
        values(1) = CStr(Me.slot02.GetValue())
        values(2) = CStr(Me.slot03.GetValue())
        values(3) = CStr(Me.slot04.GetValue())
        values(4) = CStr(Me.slot05.GetValue())
        values(5) = CStr(Me.slot06.GetValue())
        values(6) = CStr(Me.slot07.GetValue())
        values(7) = CStr(Me.slot08.GetValue())
        values(8) = CStr(Me.slot09.GetValue())
        values(9) = CStr(Me.slot10.GetValue())
        values(10) = CStr(Me.slot11.GetValue())
        values(11) = CStr(Me.slot12.GetValue())
        values(12) = CStr(Me.slot13.GetValue())
        values(13) = CStr(Me.slot14.GetValue())
        values(14) = CStr(Me.slot15.GetValue())
        values(15) = CStr(Me.slot16.GetValue())
        Dim result As String = Join(values, ";")
        Return result
	End Function
	''' <summary>
	''' Needs at least sixteen semicolon-separated pieces, read from index 0 to 15 with CInt. A
	''' shorter string throws IndexOutOfRangeException, a non-numeric piece throws
	''' InvalidCastException, and extra pieces are ignored.
	''' </summary>
	Public Sub New(ByRef key As String, ByVal data As String)
        Dim source As String = data
        Dim values() As String = source.Split(";"c)
        Initialize(key)
        Me.slot01.SetValue(CInt(values(0)))
        Me.slot02.SetValue(CInt(values(1)))
        Me.slot03.SetValue(CInt(values(2)))
        Me.slot04.SetValue(CInt(values(3)))
        Me.slot05.SetValue(CInt(values(4)))
        Me.slot06.SetValue(CInt(values(5)))
        Me.slot07.SetValue(CInt(values(6)))
        Me.slot08.SetValue(CInt(values(7)))
        Me.slot09.SetValue(CInt(values(8)))
        Me.slot10.SetValue(CInt(values(9)))
        Me.slot11.SetValue(CInt(values(10)))
        Me.slot12.SetValue(CInt(values(11)))
        Me.slot13.SetValue(CInt(values(12)))
        Me.slot14.SetValue(CInt(values(13)))
        Me.slot15.SetValue(CInt(values(14)))
        Me.slot16.SetValue(CInt(values(15)))
    End Sub

End Class
