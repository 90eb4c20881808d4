Imports System.Reflection
Imports Xunit

Public Class SaveDataTests
    ''' <summary>
    ''' The same key is given to every store constructor and to both encoding calls.
    ''' </summary>
    Private Const Key As String = "王国見聞録2"

    ''' <summary>
    ''' Gives every settable Integer, Boolean and String property of a new store its own value,
    ''' writes the line, loads it with the (key, line) constructor and returns the differences:
    ''' a property that reads back otherwise, or a line that is not written again unchanged.
    ''' </summary>
    Private Shared Function RoundTripFaults(t As Type) As List(Of String)
        Dim faults As New List(Of String)
        ' Each listed type must have a (key) and a (key, line) constructor, or CreateInstance
        ' throws and the test fails.
        Dim original As Object = Activator.CreateInstance(t, New Object() {Key})
        ' Indexed properties are skipped because SetValue without index arguments cannot set them.
        Dim props = t.GetProperties().Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0).ToList()
        ' n rises for every property, including those of other types, so each Integer and String
        ' gets a different value; for example, the third property gets 3 as an Integer or "t3" as
        ' a String. Booleans all get True, which differs from the default False.
        Dim n As Integer = 1
        For Each p In props
            If p.PropertyType Is GetType(Integer) Then
                p.SetValue(original, n)
            ElseIf p.PropertyType Is GetType(Boolean) Then
                p.SetValue(original, True)
            ElseIf p.PropertyType Is GetType(String) Then
                p.SetValue(original, "t" & n)
            End If
            n += 1
        Next
        ' If takes Serialize when the type has it and otherwise ToSaveString.
        Dim write As MethodInfo = If(t.GetMethod("Serialize"), t.GetMethod("ToSaveString"))
        Dim line As String = CStr(write.Invoke(original, Nothing))
        Dim loaded As Object = Activator.CreateInstance(t, New Object() {Key, line})
        For Each p In props
            ' The shared Equals compares boxed Integers, Booleans and Strings by value, not by
            ' reference.
            If Not Equals(p.GetValue(original), p.GetValue(loaded)) Then faults.Add(t.Name & "." & p.Name)
        Next
        ' Writing the loaded store again must give the same line.
        If CStr(write.Invoke(loaded, Nothing)) <> line Then faults.Add(t.Name & " line")
        Return faults
    End Function

    <Fact>
    Public Sub NumberStoresReadBackWhatSerializeWrote()
        Dim stores() As Type = {GetType(FullSettings), GetType(ShortSettings), GetType(MediumSettings),
            GetType(ExtendedSettings), GetType(TripleSettings), GetType(QuadSettings), GetType(MixedSettings),
            GetType(QuadBlock), GetType(TripleBlock), GetType(DualBlock), GetType(Garrison), GetType(Nation),
            GetType(SixteenCounterStore), GetType(EightSettingStore), GetType(EightCounterStore),
            GetType(StatBlock), GetType(StatBlock3), GetType(QuadStore), GetType(StockEntry),
            GetType(ThreeCounterStore), GetType(MissionState), GetType(FlagPair), GetType(AttributeSet),
            GetType(PairState)}
        ' SelectMany joins the faults of all types, so one failure lists every Type.Property that
        ' differs.
        Assert.Empty(stores.SelectMany(Function(t) RoundTripFaults(t)))
    End Sub

    <Fact>
    Public Sub StoresWithTextFieldsReadBackWhatSerializeWrote()
        Dim stores() As Type = {GetType(ItemRecord2), GetType(PlayerProfile), GetType(PlayerStats), GetType(EquipmentState)}
        Assert.Empty(stores.SelectMany(Function(t) RoundTripFaults(t)))
    End Sub

    <Fact>
    Public Sub DecodeBytesReversesEncodeBytesWithAndWithoutKey()
        ' UTF-16 bytes include both the Japanese text and the separator characters.
        Dim data() As Byte = Text.Encoding.Unicode.GetBytes("1;2;名前,3;4")
        Assert.Equal(data, Helpers.DecodeBytes(Helpers.EncodeBytes(data, Key), Key))
        ' An empty key must round-trip as well.
        Assert.Equal(data, Helpers.DecodeBytes(Helpers.EncodeBytes(data, ""), ""))
    End Sub

    <Fact>
    Public Sub MessagesJoinOnNewLinesWithoutLeadingBlankLine()
        ' Appending to an empty message gives "a" with no leading line break; later appends join
        ' with vbCrLf.
        Dim message As String = Helpers.AppendLine("", "a")
        Assert.Equal("a" & vbCrLf & "b", Helpers.AppendLine(message, "b"))
    End Sub
End Class
