''' <summary>
''' One saved whole number. The key given at construction masks the value while it is held in
''' memory; GetValue always returns the plain number. No value, set or added, goes past MaxValue.
''' Cell is the same class under another name (a project-wide import alias), and the other names
''' below are the names its callers use for the same few operations.
''' </summary>
Public Class Counter
    Private ReadOnly mask As Long
    Private masked As Long
    Public Property MaxValue As Long = Long.MaxValue
    Public Property Name As String

    Public Sub New(ByRef key As String, ByVal initialValue As Long, ByVal name As String)
        If key IsNot Nothing Then mask = key.GetHashCode()
        Me.Name = name
        SetValue(initialValue)
    End Sub

    Public Function GetValue() As Long
        Return masked Xor mask
    End Function

    Public Sub SetValue(ByVal value As Long)
        masked = Math.Min(value, MaxValue) Xor mask
    End Sub

    Public Sub Add(ByVal amount As Long)
        SetValue(GetValue() + amount)
    End Sub

    Public Sub Change(ByVal amount As Long)
        SetValue(GetValue() - amount)
    End Sub

    Public Property Value As Long
        Get
            Return GetValue()
        End Get
        Set(ByVal value As Long)
            SetValue(value)
        End Set
    End Property

    Public Property 最大値 As Long
        Get
            Return MaxValue
        End Get
        Set(ByVal value As Long)
            MaxValue = value
        End Set
    End Property

    Public Function 取得() As Long
        Return GetValue()
    End Function
    Public Sub 代入(ByVal value As Long)
        SetValue(value)
    End Sub
    Public Sub Increase(ByVal amount As Long)
        Add(amount)
    End Sub
    Public Sub Raise(ByVal amount As Long)
        Add(amount)
    End Sub
    Public Sub AddValue(ByVal amount As Long)
        Add(amount)
    End Sub
    Public Sub 加算(ByVal amount As Long)
        Add(amount)
    End Sub
    Public Sub Decrease(ByVal amount As Long)
        Change(amount)
    End Sub
    Public Sub Lower(ByVal amount As Long)
        Change(amount)
    End Sub
    Public Sub Subtract(ByVal amount As Long)
        Change(amount)
    End Sub
    Public Sub 減算(ByVal amount As Long)
        Change(amount)
    End Sub
End Class
