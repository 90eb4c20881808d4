''' <summary>
''' Parses a comma-separated line of nine integer fields into nine read-only properties; field 0
''' goes to Value1 and field 8 to Value9.
''' </summary>
Public Class NineFieldRecord
    Private _value1 As Integer
    Public ReadOnly Property Value1 As Integer
        Get
            Return _value1
        End Get
    End Property
    Private _value2 As Integer
    Public ReadOnly Property Value2 As Integer
        Get
            Return _value2
        End Get
    End Property
    Private _value3 As Integer
    Public ReadOnly Property Value3 As Integer
        Get
            Return _value3
        End Get
    End Property
    Private _value4 As Integer
    Public ReadOnly Property Value4 As Integer
        Get
            Return _value4
        End Get
    End Property
    Private _value5 As Integer
    Public ReadOnly Property Value5 As Integer
        Get
            Return _value5
        End Get
    End Property
    Private _value6 As Integer
    Public ReadOnly Property Value6 As Integer
        Get
            Return _value6
        End Get
    End Property
    Private _value7 As Integer
    Public ReadOnly Property Value7 As Integer
        Get
            Return _value7
        End Get
    End Property
    Private _value8 As Integer
    Public ReadOnly Property Value8 As Integer
        Get
            Return _value8
        End Get
    End Property
    Private _value9 As Integer
    Public ReadOnly Property Value9 As Integer
        Get
            Return _value9
        End Get
    End Property
    Public Sub Parse(e As String)
        ' Needs at least nine fields: extra fields are ignored and fewer throw
        ' IndexOutOfRangeException. Each field goes through CInt, so text such as "abc" throws
        ' InvalidCastException and leaves the earlier fields already assigned.
        Dim parts = e.Split(New Char() {","c})
        _value1 = CInt(parts(0))
        _value2 = CInt(parts(1))
        _value3 = CInt(parts(2))
        _value4 = CInt(parts(3))
        _value5 = CInt(parts(4))
        _value6 = CInt(parts(5))
        _value7 = CInt(parts(6))
        _value8 = CInt(parts(7))
        _value9 = CInt(parts(8))
    End Sub
    ''' <summary>
    ''' The keys are one-based, so NineKey.Value1 = 1 corresponds to parts(0). Nothing in this class
    ''' reads the enum.
    ''' </summary>
    Public Enum NineKey
        Value1 = 1
        Value2 = 2
        Value3 = 3
        Value4 = 4
        Value5 = 5
        Value6 = 6
        Value7 = 7
        Value8 = 8
        Value9 = 9
    End Enum
End Class
