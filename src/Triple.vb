''' <summary>
''' Holds three integers parsed from a comma-separated line and exposes them as X, Y and Z, or
''' through GetComponent by Axis.
''' </summary>
Public Class Triple
    Private _x As Integer
    Private _y As Integer
    Private _z As Integer

    Public Sub Parse(line As String)
        Dim parts() As String

        parts = line.Split(",")
        _x = parts(0)
        _y = parts(1)
        _z = parts(2)
    End Sub

    Public ReadOnly Property X As Integer
        Get
            Dim result As Integer

            result = _x
            Return result
        End Get
    End Property

    Public ReadOnly Property Y As Integer
        Get
            Dim result As Integer

            result = _y
            Return result
        End Get
    End Property

    Public ReadOnly Property Z As Integer
        Get
            Dim result As Integer

            result = _z
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Values match the column positions in Parse, 1 to 3.
    ''' </summary>
    Public Enum Axis
        X = 1
        Y = 2
        Z = 3
    End Enum

    ''' <summary>
    ''' Any value outside the three Axis members returns 0.
    ''' </summary>
    Public Function GetComponent(which As Axis) As Integer
        Dim result As Integer

        result = 0
        Select Case which
            Case Axis.X
                result = _x
            Case Axis.Y
                result = _y
            Case Axis.Z
                result = _z
        End Select
        Return result
    End Function
End Class
