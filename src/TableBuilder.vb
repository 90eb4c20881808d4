''' <summary>
''' The column layouts of every grid list, by table name (Screens.BuildTables defines them). A table
''' is a Collection of ColumnHeader keyed "header1", "header2" ... in column order, which is what
''' GraphicalGridControl.LoadGrid takes. GetColumns, GetHeaders, GetCollection, GetList, Parse and
''' plDecodeList are the names other callers use for GetTable.
''' </summary>
Public Class TableBuilder
    Private ReadOnly tables As New Dictionary(Of String, Collection)
    Private current As Collection
    Private checkImage As Bitmap
    Private checkWidth As Integer

    ''' <summary>
    ''' Sets the image and width of the check columns that AddCheckColumn adds after this call.
    ''' </summary>
    Public Sub SetCheckImage(ByVal image As Bitmap, ByVal width As Integer)
        checkImage = image
        checkWidth = width
    End Sub

    ''' <summary>
    ''' Starts a new table; the column calls that follow add to it.
    ''' </summary>
    Public Sub BeginTable(ByVal name As String)
        current = New Collection
        tables(name) = current
    End Sub

    Private Sub AddColumn(ByVal caption As String, ByVal width As Integer, ByVal kind As ColumnHeader.ColumnKind, ByVal textAlign As StringAlignment, Optional ByVal image As Bitmap = Nothing, Optional ByVal imageAlign As StringAlignment = StringAlignment.Center, Optional ByVal frames As Integer = 0)
        Dim number As Integer = current.Count + 1
        current.Add(New ColumnHeader(caption, number, width, kind, textAlign, image, imageAlign, frames), "header" & CStr(number))
    End Sub

    '選択チェック列
    Public Sub AddCheckColumn()
        AddColumn("", checkWidth, ColumnHeader.ColumnKind.Check, StringAlignment.Center, checkImage)
    End Sub

    '文字列
    Public Sub AddTextColumn(ByVal caption As String, ByVal width As Integer, ByVal align As StringAlignment)
        AddColumn(caption, width, ColumnHeader.ColumnKind.Text, align)
    End Sub

    '画像列：image は frames コマを縦に並べた画像で、行の値がコマを選ぶ
    Public Sub AddImageColumn(ByVal caption As String, ByVal width As Integer, ByVal image As Bitmap, ByVal imageAlign As StringAlignment, ByVal textAlign As StringAlignment, ByVal frames As Integer)
        AddColumn(caption, width, ColumnHeader.ColumnKind.Image, textAlign, image, imageAlign, frames)
    End Sub

    '表示しないID列
    Public Sub AddMemoColumn(ByVal caption As String)
        AddColumn(caption, 0, ColumnHeader.ColumnKind.Memo, StringAlignment.Near)
    End Sub

    Public Function GetTable(ByVal name As String) As Collection
        Return tables(name)
    End Function

    ''' <summary>
    ''' The drawn width of a table: the sum of its column widths (hidden columns are 0 wide).
    ''' </summary>
    Public Function GetLayoutValue(ByVal name As String) As Integer
        Dim width As Integer = 0
        For Each header As ColumnHeader In tables(name)
            width += header.Width
        Next
        Return width
    End Function

    Public Function GetColumns(ByVal name As String) As Collection
        Return GetTable(name)
    End Function
    Public Function GetHeaders(ByVal name As String) As Collection
        Return GetTable(name)
    End Function
    Public Function GetCollection(ByVal name As String) As Collection
        Return GetTable(name)
    End Function
    Public Function GetList(ByVal name As String) As Collection
        Return GetTable(name)
    End Function
    Public Function Parse(ByVal name As String) As Collection
        Return GetTable(name)
    End Function
    Public Function plDecodeList(ByVal name As String) As Collection
        Return GetTable(name)
    End Function
End Class
