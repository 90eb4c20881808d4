''' <summary>
''' Holds eight integers that Parse fills from comma-separated text in Left, Top, Right, Bottom,
''' ScaleX, ScaleY, OffsetX, OffsetY order and the read-only properties return. No arithmetic is
''' done on them here, and each reads 0 until Parse runs.
''' </summary>
Public Class Viewport
    Private _left As Integer
    Private _top As Integer
    Private _right As Integer
    Private _bottom As Integer
    Private _scaleX As Integer
    Private _scaleY As Integer
    Private _offsetX As Integer
    Private _offsetY As Integer
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Needs at least eight comma-separated numbers. A shorter text throws IndexOutOfRangeException
    ''' partway, leaving the earlier fields already updated, and extra pieces are ignored.
    ''' </summary>
    Public Sub Parse(ByVal text As String)
        Dim values As String() = text.Split(",")
        _left = values(0)
        _top = values(1)
        _right = values(2)
        _bottom = values(3)
        _scaleX = values(4)
        _scaleY = values(5)
        _offsetX = values(6)
        _offsetY = values(7)
    End Sub
    Public ReadOnly Property Left() As Integer
        Get
            Return _left
        End Get
    End Property
    Public ReadOnly Property Top() As Integer
        Get
            Return _top
        End Get
    End Property
    Public ReadOnly Property Right() As Integer
        Get
            Return _right
        End Get
    End Property
    Public ReadOnly Property Bottom() As Integer
        Get
            Return _bottom
        End Get
    End Property
    Public ReadOnly Property ScaleX() As Integer
        Get
            Return _scaleX
        End Get
    End Property
    Public ReadOnly Property ScaleY() As Integer
        Get
            Return _scaleY
        End Get
    End Property
    Public ReadOnly Property OffsetX() As Integer
        Get
            Return _offsetX
        End Get
    End Property
    Public ReadOnly Property OffsetY() As Integer
        Get
            Return _offsetY
        End Get
    End Property
    ''' <summary>
    ''' Numbered 1 to 8 in Parse's order, so each member is its split index plus one; for example,
    ''' ScaleX = 5 is read from values(4).
    ''' </summary>
    Public Enum ViewportSlot
        Left = 1
        Top = 2
        Right = 3
        Bottom = 4
        ScaleX = 5
        ScaleY = 6
        OffsetX = 7
        OffsetY = 8
    End Enum
End Class
