''' <summary>
''' Keeps three integers that Parse fills from comma-separated text in X, Y, Z order and the
''' read-only properties return; each reads 0 until Parse runs, and each Axis number is one above
''' its split position.
''' </summary>
Public Class Coordinates
    Private _x As Integer
    Private _y As Integer
    Private _z As Integer
    Public Sub New()
    End Sub
    Public Sub Parse(ByVal text As String)
        Dim values As String() = text.Split(",")
        _x = values(0)
        _y = values(1)
        _z = values(2)
    End Sub
    Public ReadOnly Property X() As Integer
        Get
            Return _x
        End Get
    End Property
    Public ReadOnly Property Y() As Integer
        Get
            Return _y
        End Get
    End Property
    Public ReadOnly Property Z() As Integer
        Get
            Return _z
        End Get
    End Property
    Public Enum Axis
        X = 1
        Y = 2
        Z = 3
    End Enum
End Class
