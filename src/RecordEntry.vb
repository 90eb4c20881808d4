''' <summary>
''' Holds one entry's data: a title, summary and category as text, plus rank, cost and weight as
''' integers. Each is read and written through a property with no checks or conversion. Nothing in
''' the class links one field to another, so callers set them and decide what they mean.
''' </summary>
Public Class RecordEntry
    Private _title As String
    Private _summary As String
    Private _rank As Integer
    Private _category As String
    Private _cost As Integer
    Private _weight As Integer
    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(value As String)
            _title = value
        End Set
    End Property
    Public Property Summary() As String
        Get
            Return _summary
        End Get
        Set(value As String)
            _summary = value
        End Set
    End Property
    Public Property Rank() As Integer
        Get
            Return _rank
        End Get
        Set(value As Integer)
            _rank = value
        End Set
    End Property
    Public Property Category() As String
        Get
            Return _category
        End Get
        Set(value As String)
            _category = value
        End Set
    End Property
    Public Property Cost() As Integer
        Get
            Return _cost
        End Get
        Set(value As Integer)
            _cost = value
        End Set
    End Property
    Public Property Weight() As Integer
        Get
            Return _weight
        End Get
        Set(value As Integer)
            _weight = value
        End Set
    End Property
End Class
