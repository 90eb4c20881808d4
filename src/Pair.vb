''' <summary>
''' Parses a comma-separated line into an integer index and a text label, which are exposed
''' read-only. Until ParseLine runs they stay 0 and Nothing.
''' </summary>
Public Class Pair
    Public Enum PairKind As Integer
        Standard = 1
    End Enum
    Private _index As Integer
    Private _label As String
    Public Sub ParseLine(ByVal line As String)
        Dim text As String = line
        Dim fields() As String = text.Split(",")
        ' A non-numeric first field fails the implicit conversion to Integer.
        _index = fields(0)
        _label = fields(1)
    End Sub
    Public ReadOnly Property Index() As Integer
        Get
            Return _index
        End Get
    End Property
    Public ReadOnly Property Label() As String
        Get
            Return _label
        End Get
    End Property
End Class
