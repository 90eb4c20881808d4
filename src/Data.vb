''' <summary>
''' Keeps several fixed groups of numeric settings, with each value held in a Counter except the
''' plain integers of MixedSettings and Totals. Each settings class builds its Counters in a private
''' setup method that passes every one the same SaveData string by reference. Both constructors run
''' that setup first, which fills the fields before any property or Serialize call can touch them.
''' Properties convert between the Counter values and Integer, or Boolean for flags stored as 1 or
''' 0. Serialize writes the values in field order joined by semicolons, and the two-argument
''' constructor reads such a string back by position, so both sides must keep the same order.
''' </summary>
Public Class FullSettings
    ''' <summary>
    ''' Every field here is a Counter, including the two flags, so each is created in SetA with the
    ''' same arguments and is Nothing until a constructor has called SetA.
    ''' </summary>
    Private rCounter0 As Counter
    Private rCounter1 As Counter
    Private rCounter2 As Counter
    Private rCounter3 As Counter
    ''' <summary>
    ''' rFlag4 and rFlag5 hold 1 or 0 when written through their properties, but the import
    ''' constructor stores whatever integer its text contains.
    ''' </summary>
    Private rFlag4 As Counter
    Private rFlag5 As Counter
    Private rCounter6 As Counter
    Private rCounter7 As Counter
    Private rCounter8 As Counter
    Private rCounter9 As Counter

    ''' <summary>
    ''' Each get calls GetValue anew and each set calls SetValue, so the property holds no copy of
    ''' its own and reports whatever rCounter0 holds at that moment.
    ''' </summary>
    Public Property Counter0 As Integer
        Get
            Return CInt(rCounter0.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter0.SetValue(Value)
        End Set
    End Property

    Public Property Counter1 As Integer
        Get
            Return CInt(rCounter1.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter1.SetValue(Value)
        End Set
    End Property

    Public Property Counter2 As Integer
        Get
            Return CInt(rCounter2.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter2.SetValue(Value)
        End Set
    End Property

    Public Property Counter3 As Integer
        Get
            Return CInt(rCounter3.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter3.SetValue(Value)
        End Set
    End Property

    ''' <summary>
    ''' Forwards Value unchanged to rCounter3.Add; nothing here checks its sign or range.
    ''' </summary>
    Public Sub AddToCounter3(ByVal Value As Integer)
        rCounter3.Add(Value)
    End Sub

    ''' <summary>
    ''' Passes Value unchanged to rCounter3.Change rather than to Add and does not negate it; how
    ''' the stored number moves is decided by Change itself.
    ''' </summary>
    Public Sub SubtractFromCounter3(ByVal Value As Integer)
        rCounter3.Change(Value)
    End Sub

    Public Property Flag4 As Boolean
        Get
            ' Only a stored value equal to 1 reads as True; 0, 2 or -1 all read as False, so a
            ' flag imported as 2 reads False here while Serialize still writes 2.
            If rFlag4.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Writing stores exactly 1 or 0, never any other integer, which keeps the serialized
            ' flag to a single digit.
            If Value = True Then
                rFlag4.SetValue(1)
            Else
                rFlag4.SetValue(0)
            End If
        End Set
    End Property

    Public Property Flag5 As Boolean
        Get
            If rFlag5.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                rFlag5.SetValue(1)
            Else
                rFlag5.SetValue(0)
            End If
        End Set
    End Property

    Public Property Counter6 As Integer
        Get
            Return CInt(rCounter6.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter6.SetValue(Value)
        End Set
    End Property

    ''' <summary>
    ''' Like SubtractFromCounter3, this hands Value to Change untouched, so a caller must not negate
    ''' it first expecting a second sign flip here.
    ''' </summary>
    Public Sub SubtractFromCounter6(ByVal Value As Integer)
        rCounter6.Change(Value)
    End Sub

    Public Sub AddToCounter6(ByVal Value As Integer)
        rCounter6.Add(Value)
    End Sub

    Public Property Counter7 As Integer
        Get
            Return CInt(rCounter7.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter7.SetValue(Value)
        End Set
    End Property

    Public Sub AddToCounter7(ByVal Value As Integer)
        rCounter7.Add(Value)
    End Sub

    Public Sub SubtractFromCounter7(ByVal Value As Integer)
        rCounter7.Change(Value)
    End Sub

    Public Property Counter8 As Integer
        Get
            Return CInt(rCounter8.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter8.SetValue(Value)
        End Set
    End Property

    Public Sub AddToCounter8(ByVal Value As Integer)
        rCounter8.Add(Value)
    End Sub

    Public Sub SubtractFromCounter8(ByVal Value As Integer)
        rCounter8.Change(Value)
    End Sub

    Public Property Counter9 As Integer
        Get
            Return CInt(rCounter9.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter9.SetValue(Value)
        End Set
    End Property

    Public Sub AddToCounter9(ByVal Value As Integer)
        rCounter9.Add(Value)
    End Sub

    Public Sub SubtractFromCounter9(ByVal Value As Integer)
        rCounter9.Change(Value)
    End Sub

    ''' <summary>
    ''' 保存データへ値の設定を行います。
    ''' </summary>
    Private Sub SetA(ByRef SaveData As String)
        ' Each Counter receives the caller's SaveData variable by reference, plus 0 and an empty
        ' string. A constructor that edits SaveData therefore changes it for every later call in
        ' this list, and reordering these lines can change what each Counter receives.
        rCounter0 = New Counter(SaveData, 0, "")
        rCounter1 = New Counter(SaveData, 0, "")
        rCounter2 = New Counter(SaveData, 0, "")
        rCounter3 = New Counter(SaveData, 0, "")
        rFlag4 = New Counter(SaveData, 0, "")
        rFlag5 = New Counter(SaveData, 0, "")
        rCounter6 = New Counter(SaveData, 0, "")
        rCounter7 = New Counter(SaveData, 0, "")
        rCounter8 = New Counter(SaveData, 0, "")
        rCounter9 = New Counter(SaveData, 0, "")
    End Sub

    ''' <summary>
    ''' セーブデータでインスタンス化します。
    ''' </summary>
    Public Sub New(ByRef SaveData As String)
        ' Only builds the Counters through SetA and sets nothing else, so every value starts as
        ' the Counter constructor leaves it.
        SetA(SaveData)
    End Sub

    ''' <summary>
    ''' 保存データを出力します。
    ''' </summary>
    ''' <returns>保存データ</returns>
    Public Function Serialize() As String
        ' StringBuf(9) declares ten slots, 0 through 9, one per field. Each GetValue result is
        ' converted to text on assignment. For example, Counter0 = 5, Flag4 True and all else 0
        ' gives "5;0;0;0;1;0;0;0;0;0".
        Dim StringBuf(9) As String
        StringBuf(0) = rCounter0.GetValue()
        StringBuf(1) = rCounter1.GetValue()
        StringBuf(2) = rCounter2.GetValue()
        StringBuf(3) = rCounter3.GetValue()
        StringBuf(4) = rFlag4.GetValue()
        StringBuf(5) = rFlag5.GetValue()
        StringBuf(6) = rCounter6.GetValue()
        StringBuf(7) = rCounter7.GetValue()
        StringBuf(8) = rCounter8.GetValue()
        StringBuf(9) = rCounter9.GetValue()
        ' Join places a semicolon only between slots, so ten values always produce nine semicolons
        ' and no leading or trailing one.
        Return Join(StringBuf, ";")
    End Function

    ''' <summary>
    ''' ImportSaveData is expected in the Serialize format. SaveData goes to the Counters exactly as
    ''' in the one-argument constructor, and the imported numbers then overwrite the starting
    ''' values.
    ''' </summary>
    Public Sub New(ByRef SaveData As String, ByVal ImportSaveData As String)
        ' Split keeps empty entries, so "1;;3" yields an empty middle field that CInt rejects with
        ' InvalidCastException. A Nothing ImportSaveData throws NullReferenceException before any
        ' Counter exists.
        Dim SaveDataA() As String = ImportSaveData.Split(New Char() {";"c})
        ' SetA must run before the SetValue calls below, because until then every field is
        ' Nothing.
        SetA(SaveData)
        ' Fields are read by position and parsed with CInt, which rounds "2.5" to 2 and "3.5" to 4
        ' and throws for non-numeric text. Fewer than nine fields raises IndexOutOfRangeException
        ' after SetA has already run with SaveData.
        rCounter0.SetValue(CInt(SaveDataA(0)))
        rCounter1.SetValue(CInt(SaveDataA(1)))
        rCounter2.SetValue(CInt(SaveDataA(2)))
        rCounter3.SetValue(CInt(SaveDataA(3)))
        ' The flag receives the parsed integer without being reduced to 0 or 1, so Flag4 reads
        ' True only when this field parses to exactly 1.
        rFlag4.SetValue(CInt(SaveDataA(4)))
        rFlag5.SetValue(CInt(SaveDataA(5)))
        rCounter6.SetValue(CInt(SaveDataA(6)))
        rCounter7.SetValue(CInt(SaveDataA(7)))
        rCounter8.SetValue(CInt(SaveDataA(8)))
        ' UBound is the last index, so this branch needs ten or more fields. A nine-field string
        ' such as "1;2;3;4;1;0;5;6;7" has UBound 8 and sets Counter9 to 0, and any fields past
        ' index 9 are ignored.
        If UBound(SaveDataA) >= 9 Then
            rCounter9.SetValue(CInt(SaveDataA(9)))
        Else
            rCounter9.SetValue(0)
        End If
    End Sub

End Class

''' <summary>
''' Follows the same pattern with four Counters; only Counter2 has the Add and Change helpers, and
''' its import has no fallback for a short string.
''' </summary>
Public Class ShortSettings
    Private rCounter0 As Counter
    Private rCounter1 As Counter
    Private rCounter2 As Counter
    Private rCounter3 As Counter

    Public Property Counter0 As Integer
        Get
            Return CInt(rCounter0.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter0.SetValue(Value)
        End Set
    End Property

    Public Property Counter1 As Integer
        Get
            Return CInt(rCounter1.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter1.SetValue(Value)
        End Set
    End Property

    Public Property Counter2 As Integer
        Get
            Return CInt(rCounter2.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter2.SetValue(Value)
        End Set
    End Property

    Public Sub AddToCounter2(ByVal Value As Integer)
        rCounter2.Add(Value)
    End Sub

    Public Sub SubtractFromCounter2(ByVal Value As Integer)
        rCounter2.Change(Value)
    End Sub

    Public Property Counter3 As Integer
        Get
            Return CInt(rCounter3.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter3.SetValue(Value)
        End Set
    End Property

    ''' <summary>
    ''' 保存データへの設定を行います。
    ''' </summary>
    Private Sub SetData(ByRef SaveData As String)
        ' The four constructors run in field order and share the caller's SaveData variable by
        ' reference, as in SetA above.
        rCounter0 = New Counter(SaveData, 0, "")
        rCounter1 = New Counter(SaveData, 0, "")
        rCounter2 = New Counter(SaveData, 0, "")
        rCounter3 = New Counter(SaveData, 0, "")
    End Sub

    ''' <summary>
    ''' 保存データでインスタンス化します。
    ''' </summary>
    ''' <param name="SaveData">生成する保存データ(参照渡し)</param>
    Public Sub New(ByRef SaveData As String)
        ' Builds the Counters and nothing more; no value is read from SaveData here beyond what
        ' the Counter constructor does with it.
        SetData(SaveData)
    End Sub

    ''' <summary>
    ''' 保存データの出力を行います。
    ''' </summary>
    ''' <returns>保存データ</returns>
    Public Function Serialize() As String
        ' Four slots give three semicolons; for example, counters 1, 2, 30 and 4 produce
        ' "1;2;30;4".
        Dim OutputData(3) As String
        OutputData(0) = rCounter0.GetValue()
        OutputData(1) = rCounter1.GetValue()
        OutputData(2) = rCounter2.GetValue()
        OutputData(3) = rCounter3.GetValue()
        Return Join(OutputData, ";")
    End Function

    Public Sub New(ByRef SaveData As String, ByVal ImportSaveData As String)
        ' There is no length check, so all four indices below must exist. Trailing fields beyond
        ' index 3 are read by no line and are dropped.
        Dim SaveDataA() As String = ImportSaveData.Split(New Char() {";"c})
        SetData(SaveData)
        rCounter0.SetValue(CInt(SaveDataA(0)))
        rCounter1.SetValue(CInt(SaveDataA(1)))
        rCounter2.SetValue(CInt(SaveDataA(2)))
        rCounter3.SetValue(CInt(SaveDataA(3)))
    End Sub

End Class

''' <summary>
''' Holds six values with the last being a 1/0 flag kept in a Counter; Counter2 and Counter3 carry
''' the Add and Change helpers.
''' </summary>
Public Class MediumSettings
    Private rCounter0 As Counter
    Private rCounter1 As Counter
    Private rCounter2 As Counter
    Private rCounter3 As Counter
    Private rCounter4 As Counter
    Private rFlag5 As Counter

    Public Property Counter0 As Integer
        Get
            Return CInt(rCounter0.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter0.SetValue(Value)
        End Set
    End Property

    Public Property Counter1 As Integer
        Get
            Return CInt(rCounter1.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter1.SetValue(Value)
        End Set
    End Property

    Public Property Counter2 As Integer
        Get
            Return CInt(rCounter2.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter2.SetValue(Value)
        End Set
    End Property

    Public Sub AddToCounter2(ByVal Value As Integer)
        rCounter2.Add(Value)
    End Sub

    Public Sub SubtractFromCounter2(ByVal Value As Integer)
        rCounter2.Change(Value)
    End Sub

    Public Property Counter3 As Integer
        Get
            Return CInt(rCounter3.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter3.SetValue(Value)
        End Set
    End Property

    Public Sub AddToCounter3(ByVal Value As Integer)
        rCounter3.Add(Value)
    End Sub

    Public Sub SubtractFromCounter3(ByVal Value As Integer)
        rCounter3.Change(Value)
    End Sub

    Public Property Counter4 As Integer
        Get
            Return CInt(rCounter4.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter4.SetValue(Value)
        End Set
    End Property

    Public Property Flag5 As Boolean
        Get
            ' Reads True only for exactly 1, the same test used by the flag properties of
            ' FullSettings.
            If rFlag5.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                rFlag5.SetValue(1)
            Else
                rFlag5.SetValue(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' 保存データへの設定を行います。
    ''' </summary>
    ''' <param name="SaveData">設定する保存データ(参照渡し)</param>
    Private Sub SetC(ByRef SaveData As String)
        ' Fields are created in serialized order, and rFlag5 is a Counter like the rest, so it
        ' receives SaveData last.
        rCounter0 = New Counter(SaveData, 0, "")
        rCounter1 = New Counter(SaveData, 0, "")
        rCounter2 = New Counter(SaveData, 0, "")
        rCounter3 = New Counter(SaveData, 0, "")
        rCounter4 = New Counter(SaveData, 0, "")
        rFlag5 = New Counter(SaveData, 0, "")
    End Sub

    ''' <summary>
    ''' 保存データとインスタンスを生成します。
    ''' </summary>
    ''' <param name="SaveData">生成する保存データ</param>
    Public Sub New(ByRef SaveData As String)
        SetC(SaveData)
    End Sub

    ''' <summary>
    ''' 保存データを出力します。
    ''' </summary>
    ''' <returns>保存データ</returns>
    Public Function Serialize() As String
        ' Index 5 holds the flag's stored number, so a group with only the flag set serializes as
        ' "0;0;0;0;0;1".
        Dim OutputData(5) As String
        OutputData(0) = rCounter0.GetValue()
        OutputData(1) = rCounter1.GetValue()
        OutputData(2) = rCounter2.GetValue()
        OutputData(3) = rCounter3.GetValue()
        OutputData(4) = rCounter4.GetValue()
        OutputData(5) = rFlag5.GetValue()
        Return Join(OutputData, ";")
    End Function

    ''' <summary>
    ''' 保存データでインスタンスを生成します。
    ''' </summary>
    ''' <param name="SaveData">生成する保存データ(参照渡し)</param>
    ''' <param name="ImportSaveData">生成インポートする保存データ</param>
    Public Sub New(ByRef SaveData As String, ByVal ImportSaveData As String)
        ' Needs at least six fields because index 5 feeds the flag. A five-field string therefore
        ' fails with IndexOutOfRangeException rather than defaulting the flag to 0.
        Dim SaveDataA() As String = ImportSaveData.Split(New Char() {";"c})
        SetC(SaveData)
        rCounter0.SetValue(CInt(SaveDataA(0)))
        rCounter1.SetValue(CInt(SaveDataA(1)))
        rCounter2.SetValue(CInt(SaveDataA(2)))
        rCounter3.SetValue(CInt(SaveDataA(3)))
        rCounter4.SetValue(CInt(SaveDataA(4)))
        ' The flag value is stored as parsed, so text ending in ";2" leaves Flag5 reading False
        ' while Serialize emits 2 again.
        rFlag5.SetValue(CInt(SaveDataA(5)))
    End Sub
End Class

''' <summary>
''' Holds eleven values, indices 0 to 10, with the flag at index 5 as in MediumSettings. Unlike
''' FullSettings, its import requires every field and has no default for the last one.
''' </summary>
Public Class ExtendedSettings
    Private rCounter0 As Counter
    Private rCounter1 As Counter
    Private rCounter2 As Counter
    Private rCounter3 As Counter
    Private rCounter4 As Counter
    Private rFlag5 As Counter
    Private rCounter6 As Counter
    Private rCounter7 As Counter
    Private rCounter8 As Counter
    Private rCounter9 As Counter
    Private rCounter10 As Counter

    Public Property Counter0 As Integer
        Get
            Return CInt(rCounter0.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter0.SetValue(Value)
        End Set
    End Property

    Public Property Counter1 As Integer
        Get
            Return CInt(rCounter1.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter1.SetValue(Value)
        End Set
    End Property

    ''' <summary>
    ''' Counter1 is the first field here with helpers; Add receives Value as given and Change
    ''' likewise.
    ''' </summary>
    Public Sub AddToCounter1(ByVal Value As Integer)
        rCounter1.Add(Value)
    End Sub

    Public Sub SubtractFromCounter1(ByVal Value As Integer)
        rCounter1.Change(Value)
    End Sub

    Public Property Counter2 As Integer
        Get
            Return CInt(rCounter2.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter2.SetValue(Value)
        End Set
    End Property

    Public Property Counter3 As Integer
        Get
            Return CInt(rCounter3.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter3.SetValue(Value)
        End Set
    End Property

    Public Property Counter4 As Integer
        Get
            Return CInt(rCounter4.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter4.SetValue(Value)
        End Set
    End Property

    Public Property Flag5 As Boolean
        Get
            If rFlag5.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                rFlag5.SetValue(1)
            Else
                rFlag5.SetValue(0)
            End If
        End Set
    End Property

    Public Property Counter6 As Integer
        Get
            Return CInt(rCounter6.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter6.SetValue(Value)
        End Set
    End Property

    Public Sub AddToCounter6(ByVal Value As Integer)
        rCounter6.Add(Value)
    End Sub

    Public Sub SubtractFromCounter6(ByVal Value As Integer)
        rCounter6.Change(Value)
    End Sub

    Public Property Counter7 As Integer
        Get
            Return CInt(rCounter7.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter7.SetValue(Value)
        End Set
    End Property

    Public Sub AddToCounter7(ByVal Value As Integer)
        rCounter7.Add(Value)
    End Sub

    Public Sub SubtractFromCounter7(ByVal Value As Integer)
        rCounter7.Change(Value)
    End Sub

    Public Property Counter8 As Integer
        Get
            Return CInt(rCounter8.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter8.SetValue(Value)
        End Set
    End Property

    Public Sub AddToCounter8(ByVal Value As Integer)
        rCounter8.Add(Value)
    End Sub

    Public Sub SubtractFromCounter8(ByVal Value As Integer)
        rCounter8.Change(Value)
    End Sub

    Public Property Counter9 As Integer
        Get
            Return CInt(rCounter9.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter9.SetValue(Value)
        End Set
    End Property

    Public Property Counter10 As Integer
        Get
            Return CInt(rCounter10.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter10.SetValue(Value)
        End Set
    End Property

    ''' <summary>
    ''' 保存データへの設定を行います。
    ''' </summary>
    Private Sub SetData(ByRef SaveData As String)
        ' Eleven Counters are built in the same order as the Serialize slots, each sharing the
        ' caller's SaveData variable.
        rCounter0 = New Counter(SaveData, 0, "")
        rCounter1 = New Counter(SaveData, 0, "")
        rCounter2 = New Counter(SaveData, 0, "")
        rCounter3 = New Counter(SaveData, 0, "")
        rCounter4 = New Counter(SaveData, 0, "")
        rFlag5 = New Counter(SaveData, 0, "")
        rCounter6 = New Counter(SaveData, 0, "")
        rCounter7 = New Counter(SaveData, 0, "")
        rCounter8 = New Counter(SaveData, 0, "")
        rCounter9 = New Counter(SaveData, 0, "")
        rCounter10 = New Counter(SaveData, 0, "")
    End Sub

    ''' <summary>
    ''' 保存データとインスタンスを生成します。
    ''' </summary>
    Public Sub New(ByRef SaveData As String)
        SetData(SaveData)
    End Sub

    ''' <summary>
    ''' 保存データを出力します。
    ''' </summary>
    ''' <returns>保存データ</returns>
    Public Function Serialize() As String
        ' OutputData(10) gives eleven slots. Adding or removing a field means changing this array,
        ' SetData and the import constructor together, or the positions stop matching.
        Dim OutputData(10) As String
        OutputData(0) = rCounter0.GetValue()
        OutputData(1) = rCounter1.GetValue()
        OutputData(2) = rCounter2.GetValue()
        OutputData(3) = rCounter3.GetValue()
        OutputData(4) = rCounter4.GetValue()
        OutputData(5) = rFlag5.GetValue()
        OutputData(6) = rCounter6.GetValue()
        OutputData(7) = rCounter7.GetValue()
        OutputData(8) = rCounter8.GetValue()
        OutputData(9) = rCounter9.GetValue()
        OutputData(10) = rCounter10.GetValue()
        Return Join(OutputData, ";")
    End Function

    Public Sub New(ByRef SaveData As String, ByVal ImportSaveData As String)
        ' A string produced by FullSettings.Serialize has only ten fields, so importing it here
        ' fails at index 10 with IndexOutOfRangeException.
        Dim SaveDataA() As String = ImportSaveData.Split(New Char() {";"c})
        SetData(SaveData)
        rCounter0.SetValue(CInt(SaveDataA(0)))
        rCounter1.SetValue(CInt(SaveDataA(1)))
        rCounter2.SetValue(CInt(SaveDataA(2)))
        rCounter3.SetValue(CInt(SaveDataA(3)))
        rCounter4.SetValue(CInt(SaveDataA(4)))
        rFlag5.SetValue(CInt(SaveDataA(5)))
        rCounter6.SetValue(CInt(SaveDataA(6)))
        rCounter7.SetValue(CInt(SaveDataA(7)))
        rCounter8.SetValue(CInt(SaveDataA(8)))
        rCounter9.SetValue(CInt(SaveDataA(9)))
        rCounter10.SetValue(CInt(SaveDataA(10)))
    End Sub
End Class

Partial Public Class TripleSettings
    ''' <summary>
    ''' Holds three Counters with no helpers and no flag, so it serializes as three numbers
    ''' separated by two semicolons.
    ''' </summary>
    Private rCounter0 As Counter
    Private rCounter1 As Counter
    Private rCounter2 As Counter

    Public Property Counter0 As Integer
        Get
            Return CInt(rCounter0.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter0.SetValue(Value)
        End Set
    End Property

    Public Property Counter1 As Integer
        Get
            Return CInt(rCounter1.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter1.SetValue(Value)
        End Set
    End Property

    Public Property Counter2 As Integer
        Get
            Return CInt(rCounter2.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter2.SetValue(Value)
        End Set
    End Property

    ''' <summary>
    ''' 保存データへの設定を行います。
    ''' </summary>
    Private Sub SetData(ByRef SaveData As String)
        ' Creates the three Counters in index order; the properties and Serialize depend on all
        ' three being set here.
        rCounter0 = New Counter(SaveData, 0, "")
        rCounter1 = New Counter(SaveData, 0, "")
        rCounter2 = New Counter(SaveData, 0, "")
    End Sub

    ''' <summary>
    ''' 保存データからのインスタンス化を行います。
    ''' </summary>
    Public Sub New(ByRef SaveData As String)
        SetData(SaveData)
    End Sub

    ''' <summary>
    ''' 保存データへの変換を行います。
    ''' </summary>
    ''' <returns>保存データ</returns>
    Public Function Serialize() As String
        ' Values 4, 0 and 12 become "4;0;12".
        Dim OutputData(2) As String
        OutputData(0) = rCounter0.GetValue()
        OutputData(1) = rCounter1.GetValue()
        OutputData(2) = rCounter2.GetValue()
        Return Join(OutputData, ";")
    End Function

    ''' <summary>
    ''' 保存データからのインスタンス化を行います。
    ''' </summary>
    ''' <param name="SaveData">元となる保存データ</param>
    Public Sub New(ByRef SaveData As String, ByVal ImportSaveData As String)
        ' SaveData is only handed to SetData; the values themselves come from positions 0 to 2 of
        ' ImportSaveData, and any later fields are ignored.
        Dim SaveDataA() As String = ImportSaveData.Split(New Char() {";"c})
        SetData(SaveData)
        rCounter0.SetValue(CInt(SaveDataA(0)))
        rCounter1.SetValue(CInt(SaveDataA(1)))
        rCounter2.SetValue(CInt(SaveDataA(2)))
    End Sub

End Class

''' <summary>
''' Holds four Counters like ShortSettings but without Add or Change helpers, so this class changes
''' each value only through its property setter or the import constructor.
''' </summary>
Public Class QuadSettings
    Private rCounter0 As Counter
    Private rCounter1 As Counter
    Private rCounter2 As Counter
    Private rCounter3 As Counter

    Public Property Counter0 As Integer
        Get
            Return CInt(rCounter0.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter0.SetValue(Value)
        End Set
    End Property

    Public Property Counter1 As Integer
        Get
            Return CInt(rCounter1.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter1.SetValue(Value)
        End Set
    End Property

    Public Property Counter2 As Integer
        Get
            Return CInt(rCounter2.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter2.SetValue(Value)
        End Set
    End Property

    Public Property Counter3 As Integer
        Get
            Return CInt(rCounter3.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter3.SetValue(Value)
        End Set
    End Property

    ''' <summary>
    ''' 保存データへの設定を行います。
    ''' </summary>
    Private Sub SetE(ByRef SaveData As String)
        rCounter0 = New Counter(SaveData, 0, "")
        rCounter1 = New Counter(SaveData, 0, "")
        rCounter2 = New Counter(SaveData, 0, "")
        rCounter3 = New Counter(SaveData, 0, "")
    End Sub

    ''' <summary>
    ''' 保存データでインスタンスを生成します。
    ''' </summary>
    ''' <param name="SaveData">生成する保存データ</param>
    Public Sub New(ByRef SaveData As String)
        SetE(SaveData)
    End Sub

    ''' <summary>
    ''' 保存データの出力を行います。
    ''' </summary>
    ''' <returns>保存データ</returns>
    Public Function Serialize() As String
        ' Same four-slot layout as ShortSettings, so both classes produce strings of identical
        ' shape.
        Dim OutputData(3) As String
        OutputData(0) = rCounter0.GetValue()
        OutputData(1) = rCounter1.GetValue()
        OutputData(2) = rCounter2.GetValue()
        OutputData(3) = rCounter3.GetValue()
        Return Join(OutputData, ";")
    End Function

    ''' <summary>
    ''' 保存データでインスタンスを生成します。
    ''' </summary>
    ''' <param name="SaveData">生成する保存データ</param>
    Public Sub New(ByRef SaveData As String, ByVal ImportSaveData As String)
        ' Nothing in the text marks which class wrote it, so a four-field ShortSettings string is
        ' accepted here too and mapped by position.
        Dim SaveDataA() As String = ImportSaveData.Split(New Char() {";"c})
        SetE(SaveData)
        rCounter0.SetValue(CInt(SaveDataA(0)))
        rCounter1.SetValue(CInt(SaveDataA(1)))
        rCounter2.SetValue(CInt(SaveDataA(2)))
        rCounter3.SetValue(CInt(SaveDataA(3)))
    End Sub
End Class

''' <summary>
''' Combines four Counters with one plain Integer at position 3. The Integer is not created in SetF,
''' receives no SaveData and starts at 0.
''' </summary>
Public Class MixedSettings
    Private rCounter0 As Counter
    Private rCounter1 As Counter
    Private rCounter2 As Counter
    ''' <summary>
    ''' rRawValue3 lives only in this object and changes only through RawValue3 and the import
    ''' constructor.
    ''' </summary>
    Private rRawValue3 As Integer
    Private rCounter4 As Counter

    Public Property Counter0 As Integer
        Get
            Return CInt(rCounter0.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter0.SetValue(Value)
        End Set
    End Property

    Public Property Counter1 As Integer
        Get
            Return CInt(rCounter1.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter1.SetValue(Value)
        End Set
    End Property

    Public Property Counter2 As Integer
        Get
            Return CInt(rCounter2.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter2.SetValue(Value)
        End Set
    End Property

    ''' <summary>
    ''' This is the only helper in the class, and it goes to Change; Counter2 has no Add counterpart
    ''' here.
    ''' </summary>
    Public Sub SubtractFromCounter2(ByVal Value As Integer)
        rCounter2.Change(Value)
    End Sub

    ''' <summary>
    ''' Plain field access with no Counter behind it, so any Integer is stored as is.
    ''' </summary>
    Public Property RawValue3 As Integer
        Get
            Return rRawValue3
        End Get
        Set(ByVal Value As Integer)
            rRawValue3 = Value
        End Set
    End Property

    Public Property Counter4 As Integer
        Get
            Return CInt(rCounter4.GetValue())
        End Get
        Set(ByVal Value As Integer)
            rCounter4.SetValue(Value)
        End Set
    End Property

    ''' <summary>
    ''' 保存データへの設定を行います。
    ''' </summary>
    ''' <param name="SaveData">設定する保存データ(参照渡し)</param>
    Private Sub SetF(ByRef SaveData As String)
        ' rRawValue3 is skipped because it is an Integer rather than a Counter, so four Counters
        ' receive SaveData in the order 0, 1, 2, 4.
        rCounter0 = New Counter(SaveData, 0, "")
        rCounter1 = New Counter(SaveData, 0, "")
        rCounter2 = New Counter(SaveData, 0, "")
        rCounter4 = New Counter(SaveData, 0, "")
    End Sub

    ''' <summary>
    ''' セーブデータでインスタンス化します。
    ''' </summary>
    ''' <param name="SaveData">生成するセーブデータ</param>
    Public Sub New(ByRef SaveData As String)
        SetF(SaveData)
    End Sub

    ''' <summary>
    ''' 保存データを出力します。
    ''' </summary>
    ''' <returns>保存データ</returns>
    Public Function Serialize() As String
        ' Index 3 comes from the integer field rather than a Counter, so the output still has five
        ' slots in field order, for example "1;2;3;99;5".
        Dim OutputData(4) As String
        OutputData(0) = rCounter0.GetValue()
        OutputData(1) = rCounter1.GetValue()
        OutputData(2) = rCounter2.GetValue()
        ' The Integer is converted to text on assignment, so -5 is written as "-5".
        OutputData(3) = rRawValue3
        OutputData(4) = rCounter4.GetValue()
        Return Join(OutputData, ";")
    End Function

    ''' <summary>
    ''' 保存データでインスタンスを生成します。
    ''' </summary>
    ''' <param name="SaveData">生成する保存データ(参照渡し)</param>
    ''' <param name="ImportSaveData">生成インポートする保存データ</param>
    Public Sub New(ByRef SaveData As String, ByVal ImportSaveData As String)
        Dim SaveDataA() As String = ImportSaveData.Split(New Char() {";"c})
        SetF(SaveData)
        rCounter0.SetValue(CInt(SaveDataA(0)))
        rCounter1.SetValue(CInt(SaveDataA(1)))
        rCounter2.SetValue(CInt(SaveDataA(2)))
        ' The raw value is parsed like the others but assigned directly to the field. A five-field
        ' string is needed, and index 4 goes to rCounter4.
        rRawValue3 = CInt(SaveDataA(3))
        rCounter4.SetValue(CInt(SaveDataA(4)))
    End Sub
End Class

''' <summary>
''' Holds three independent integers with no Counter, no SaveData and no Serialize, so its values
''' exist only in memory and all start at 0.
''' </summary>
Public Class Totals
    Private rFirstTotal As Integer
    Private rSecondTotal As Integer
    Private rThirdTotal As Integer

    ''' <summary>
    ''' Plain field access with no range check, so negative or zero totals are accepted and returned
    ''' unchanged.
    ''' </summary>
    Public Property FirstTotal() As Integer
        Get
            Return rFirstTotal
        End Get
        Set(ByVal Value As Integer)
            rFirstTotal = Value
        End Set
    End Property

    Public Property SecondTotal() As Integer
        Get
            Return rSecondTotal
        End Get
        Set(ByVal Value As Integer)
            rSecondTotal = Value
        End Set
    End Property

    Public Property ThirdTotal() As Integer
        Get
            Return rThirdTotal
        End Get
        Set(ByVal Value As Integer)
            rThirdTotal = Value
        End Set
    End Property

End Class
