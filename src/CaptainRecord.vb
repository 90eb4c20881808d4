''' <summary>
''' One row of a GraphicalGridControl list. New CaptainRecord(n) holds columns 0 to n, like ReDim.
''' Each column has a text (GetText/SetText, "" until set), a text colour (GetColor/SetColor, "0"
''' for the grid's default colour, else hex such as "ff0000") and a number (the default property)
''' that picks the frame of an image column or the length of a graph column. CrewRow is the same
''' class under another name (a project-wide import alias); the other names below are the names its
''' callers use for the same few operations.
''' </summary>
Public Class CaptainRecord
    Private texts() As String
    Private colors() As String
    Private numbers() As Integer

    Public Sub New(ByVal lastColumn As Integer)
        ReDim texts(lastColumn)
        ReDim colors(lastColumn)
        ReDim numbers(lastColumn)
        For col As Integer = 0 To lastColumn
            texts(col) = ""
            colors(col) = "0"
        Next
    End Sub

    Public Function GetText(ByVal col As Integer) As String
        Return texts(col)
    End Function
    Public Sub SetText(ByVal col As Integer, ByVal value As String)
        texts(col) = value
    End Sub
    Public Function GetColor(ByVal col As Integer) As String
        Return colors(col)
    End Function
    Public Sub SetColor(ByVal col As Integer, ByVal color As String)
        colors(col) = color
    End Sub
    Default Public Property Item(ByVal col As Integer) As Integer
        Get
            Return numbers(col)
        End Get
        Set(ByVal value As Integer)
            numbers(col) = value
        End Set
    End Property

    ''' <summary>
    ''' Marks a cell whose value carries a bonus: it is drawn in green, or in the given hex colour.
    ''' </summary>
    Public Sub SetMark(ByVal col As Integer, ByVal color As String)
        If color = "" Then color = "00ff00"
        SetColor(col, color)
    End Sub

    Public Property Value(ByVal col As Integer) As String
        Get
            Return GetText(col)
        End Get
        Set(ByVal value As String)
            SetText(col, value)
        End Set
    End Property
    Public Property Field(ByVal col As Integer) As String
        Get
            Return GetText(col)
        End Get
        Set(ByVal value As String)
            SetText(col, value)
        End Set
    End Property
    Public Function Cell(ByVal col As Integer) As String
        Return GetText(col)
    End Function
    Public Function GetValue(ByVal col As Integer) As String
        Return GetText(col)
    End Function
    Public Function GetField(ByVal col As Integer) As String
        Return GetText(col)
    End Function
    Public Function GetItem(ByVal col As Integer) As String
        Return GetText(col)
    End Function
    Public Function GetCell(ByVal col As Integer) As String
        Return GetText(col)
    End Function
    Public Sub SetValue(ByVal col As Integer, ByVal value As String)
        SetText(col, value)
    End Sub
    Public Sub SetItem(ByVal col As Integer, ByVal value As String)
        SetText(col, value)
    End Sub
    Public Sub SetCell(ByVal col As Integer, ByVal value As String)
        SetText(col, value)
    End Sub
    Public Sub lSetValue(ByVal col As Integer, ByVal value As String)
        SetText(col, value)
    End Sub
End Class
