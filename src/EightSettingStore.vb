''' <summary>
''' Keeps eight values in Counters created from one shared key and saves or restores them as eight
''' semicolon-separated numbers in slot order. Integer properties pass through to GetValue and
''' SetValue. Slots two to five, seven and eight also have Raise and Lower wrappers, and the sixth
''' slot is presented as a Boolean stored as 1 or 0. The data constructor also accepts a seven-piece
''' string, in which case the eighth slot stays as Initialize created it.
''' </summary>
Public Class EightSettingStore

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
    Public Sub RaiseCounter02(ByVal amount As Integer)
		slot02.Raise(amount)
	End Sub
	Public Sub LowerCounter02(ByVal amount As Integer)
		slot02.Lower(amount)
	End Sub
	Public Property Counter03() As Integer '2
		Get
			Return CInt(slot03.GetValue())
		End Get
		Set(ByVal value As Integer)
			slot03.SetValue(value)
		End Set
	End Property
	Public Sub RaiseCounter03(ByVal amount As Integer)
		slot03.Raise(amount)
	End Sub
	Public Sub LowerCounter03(ByVal amount As Integer)
		slot03.Lower(amount)
	End Sub
	Public Property Counter04() As Integer '3
		Get
			Return CInt(slot04.GetValue())
		End Get
		Set(ByVal value As Integer)
			slot04.SetValue(value)
		End Set
	End Property
	Public Sub RaiseCounter04(ByVal amount As Integer)
		slot04.Raise(amount)
	End Sub
	Public Sub LowerCounter04(ByVal amount As Integer)
		slot04.Lower(amount)
	End Sub
	Public Property Counter05() As Integer '4
		Get
			Return CInt(slot05.GetValue())
		End Get
		Set(ByVal value As Integer)
			slot05.SetValue(value)
		End Set
	End Property
	Public Sub RaiseCounter05(ByVal amount As Integer)
		slot05.Raise(amount)
	End Sub
	Public Sub LowerCounter05(ByVal amount As Integer)
		slot05.Lower(amount)
	End Sub
	''' <summary>
	''' Reads True only when the stored value is exactly 1, so a loaded value such as 2 reads False.
	''' The setter writes only 1 or 0.
	''' </summary>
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

    Private slot01 As Counter
    Private slot02 As Counter
    Private slot03 As Counter
    Private slot04 As Counter
    Private slot05 As Counter
    Private slot06 As Counter
    Private slot07 As Counter
    Private slot08 As Counter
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
	''' Writes all eight slots, with the flag as its stored number. Output from this method has
	''' eight pieces even when the store was loaded from a seven-piece string.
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
	''' Split gives one more piece than there are semicolons. The first seven pieces are required
	''' and converted with CInt, so fewer than seven throws IndexOutOfRangeException and a
	''' non-numeric piece throws InvalidCastException.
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
        ' UBound is the last index, so this holds only for eight or more pieces. For example,
        ' "1;2;3;4;5;0;7" has UBound 6, and slot08 keeps the value it got in Initialize.
        If UBound(values) >= 7 Then
            Me.slot08.SetValue(CInt(values(7)))
        End If
    End Sub
End Class
