Public Class StatBlock
    ''' <summary>
    ''' Each stat lives in its own Cell, all built by CreateCells from the same string passed to the
    ''' constructor, with 0 and an empty string; the properties read Value and write through
    ''' SetValue.
    ''' </summary>
    Private healthCell As Cell
    Private manaCell As Cell
    Private staminaCell As Cell
    Private goldCell As Cell
    Private levelCell As Cell
    Private experienceCell As Cell
    Private enabledCell As Cell
    Private scoreCell As Cell


    Public Property Health() As Integer
        Get
            Return healthCell.Value
        End Get
        Set(ByVal value As Integer)
            healthCell.SetValue(value)
        End Set
    End Property

    Public Property Mana() As Integer
        Get
            Return manaCell.Value
        End Get
        Set(ByVal value As Integer)
            manaCell.SetValue(value)
        End Set
    End Property
    Public Property Stamina() As Integer
        Get
            Return staminaCell.Value
        End Get
        Set(ByVal value As Integer)
            staminaCell.SetValue(value)
        End Set
    End Property
    Public Property Gold() As Integer
        Get
            Return goldCell.Value
        End Get
        Set(ByVal value As Integer)
            goldCell.SetValue(value)
        End Set
    End Property
    Public Property Level() As Integer
        Get
            Return levelCell.Value
        End Get
        Set(ByVal value As Integer)
            levelCell.SetValue(value)
        End Set
    End Property
    Public Property Experience() As Integer
        Get
            Return experienceCell.Value
        End Get
        Set(ByVal value As Integer)
            experienceCell.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' The flag is stored as an integer, where only 1 reads as True and any other stored value
    ''' reads as False.
    ''' </summary>
    Public Property IsEnabled() As Boolean
        Get
            If enabledCell.Value = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' True is written as 1 and False as 0, so the seventh field of the save string holds 1
            ' or 0 after any set through this property.
            If value = True Then
                enabledCell.SetValue(1)
            Else
                enabledCell.SetValue(0)
            End If
        End Set
    End Property
    Public Property Score() As Integer
        Get
            Return scoreCell.Value
        End Get
        Set(ByVal value As Integer)
            scoreCell.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' The amount goes straight to the score cell's Add rather than through the Score setter.
    ''' </summary>
    Public Sub AddScore(ByVal e As Integer)
        scoreCell.Add(e)
    End Sub

    ''' <summary>
    ''' Both constructors call this before touching any cell, so no property or SetValue call meets
    ''' a Nothing field.
    ''' </summary>
    Private Sub CreateCells(ByRef e As String)
        healthCell = New Cell(e, 0, "")
        manaCell = New Cell(e, 0, "")
        staminaCell = New Cell(e, 0, "")
        goldCell = New Cell(e, 0, "")
        levelCell = New Cell(e, 0, "")
        experienceCell = New Cell(e, 0, "")
        enabledCell = New Cell(e, 0, "")
        scoreCell = New Cell(e, 0, "")
    End Sub

    Public Sub New(ByRef e As String)
        CreateCells(e)
    End Sub


    ''' <summary>
    ''' The eight values are joined with semicolons in a fixed order: health, mana, stamina, gold,
    ''' level, experience, enabled and score, e.g. "100;50;30;0;1;0;1;250".
    ''' </summary>
    Public Function ToSaveString() As String
        ' Bounds 0 to 7 give eight slots, and each integer Value becomes text on assignment.
        Dim s(7) As String
        s(0) = healthCell.Value
        s(1) = manaCell.Value
        s(2) = staminaCell.Value
        s(3) = goldCell.Value
        s(4) = levelCell.Value
        s(5) = experienceCell.Value
        s(6) = enabledCell.Value
        s(7) = scoreCell.Value
        Dim j As String
        j = Join(s, ";")
        Return j
    End Function
    ''' <summary>
    ''' Parses ToSaveString output by position, so the index order here must match that method.
    ''' Fewer than eight parts raises IndexOutOfRangeException, a non-numeric part makes CInt throw,
    ''' and extra parts are ignored.
    ''' </summary>
    Public Sub New(ByRef e As String, ByVal j As String)
        Dim str As String = j
        Dim ss() As String = str.Split(";"c)
        CreateCells(e)
        healthCell.SetValue(CInt(ss(0)))
        manaCell.SetValue(CInt(ss(1)))
        staminaCell.SetValue(CInt(ss(2)))
        goldCell.SetValue(CInt(ss(3)))
        levelCell.SetValue(CInt(ss(4)))
        experienceCell.SetValue(CInt(ss(5)))
        enabledCell.SetValue(CInt(ss(6)))
        scoreCell.SetValue(CInt(ss(7)))
    End Sub
End Class
