' Holds one integer x,y pair parsed from a comma-separated line, and returns either coordinate
' through a property or an axis selector.
Option Explicit On
Option Strict On


Public Class GridPosition
    Private positionX As Integer
    Private positionY As Integer

    Public Sub Parse(ByVal line As String)
        Dim text As String = line
        Dim parts() As String
        parts = text.Split(","c)
        ' Conversion throws if the text is not a number. parts(1) throws when the line has no
        ' comma. Fields after the second are ignored.
        positionX = CType(parts(0), Integer)
        positionY = CType(parts(1), Integer)
    End Sub

    Public ReadOnly Property X() As Integer
        Get
            Dim value As Integer = positionX
            Return value
        End Get
    End Property
    Public ReadOnly Property Y() As Integer
        Get
            Dim value As Integer = positionY
            Return value
        End Get
    End Property

    Public Function GetValue(ByVal axis As PositionAxis) As Integer
        ' Starts at 0, so an axis value other than 1 or 2 returns 0.
        Dim result As Integer = 0
        Select Case axis
            Case PositionAxis.X
                result = positionX
            Case PositionAxis.Y
                result = positionY
        End Select
        Return result
    End Function

    Enum PositionAxis
        X = 1
        Y = 2
    End Enum
End Class
