''' <summary>
''' Keeps four integer values, each in its own Counter built from the same key, and converts them to
''' and from one semicolon-separated string. Both constructors call InitializeCounters first. The
''' second constructor then writes the split parts 0 to 3 into the counters in the same order that
''' Serialize writes them.
''' </summary>
Public Class StatBlock3
    Dim firstCounter As Counter
    Dim secondCounter As Counter
    Dim thirdCounter As Counter
    Dim fourthCounter As Counter
    Public Property FirstValue As Integer
        Get
            Return CInt(firstCounter.GetValue())
        End Get
        Set(value As Integer)
            firstCounter.SetValue(value)
        End Set
    End Property
    Public Property SecondValue As Integer
        Get
            Return CInt(secondCounter.GetValue())
        End Get
        Set(value As Integer)
            secondCounter.SetValue(value)
        End Set
    End Property
    Public Property ThirdValue As Integer
        Get
            Return CInt(thirdCounter.GetValue())
        End Get
        Set(value As Integer)
            thirdCounter.SetValue(value)
        End Set
    End Property
    Public Property FourthValue As Integer
        Get
            Return CInt(fourthCounter.GetValue())
        End Get
        Set(value As Integer)
            fourthCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Every property and Serialize use these fields, so both constructors must call this first.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        firstCounter = New Counter(key, 0L, "")
        secondCounter = New Counter(key, 0L, "")
        thirdCounter = New Counter(key, 0L, "")
        fourthCounter = New Counter(key, 0L, "")
    End Sub
    Sub New(ByRef key As String)
        InitializeCounters(key)
    End Sub
    Public Function Serialize() As String
        Dim parts(3) As String
        parts(0) = CStr(firstCounter.GetValue())
        parts(1) = CStr(secondCounter.GetValue())
        parts(2) = CStr(thirdCounter.GetValue())
        parts(3) = CStr(fourthCounter.GetValue())
        ' Example: values 3, 0, -2 and 7 give "3;0;-2;7", which the second constructor reads back
        ' in that order.
        Dim result As String = Join(parts, ";")
        Return result
    End Function
    Sub New(ByRef key As String, data As String)
        Dim text As String = data
        Dim parts As String()
        ' Fewer than four parts makes a later index throw, and parts beyond the fourth are
        ' ignored. CInt throws on any part that is not a number.
        parts = text.Split(";"c)
        InitializeCounters(key)
        firstCounter.SetValue(CInt(parts(0)))
        secondCounter.SetValue(CInt(parts(1)))
        thirdCounter.SetValue(CInt(parts(2)))
        fourthCounter.SetValue(CInt(parts(3)))
    End Sub
End Class
