''' <summary>
''' Checks that raising counter 01 or loading it from a sixteen-field semicolon string stops at
''' 999999, while lowering it can go below zero (999999 − 1000000 = −1).
''' </summary>
Public Class CounterTests
    <Fact>
    Public Sub NoValueGoesPastTheCapAndSubtractingIsNotCapped()
        Dim store As New SixteenCounterStore("key")
        store.RaiseCounter01(999990)
        store.RaiseCounter01(20)
        Assert.Equal(999999, store.Counter01)
        store.LowerCounter01(1000000)
        Assert.Equal(-1, store.Counter01)
        Dim loaded As New SixteenCounterStore("key", "1234567" & New String(";"c, 15).Replace(";", ";0"))
        Assert.Equal(999999, loaded.Counter01)
    End Sub
End Class
