''' <summary>
''' The program's file access: save slots, the data files and the grid's log all go through it.
''' Paths are full paths as the callers build them.
''' </summary>
Public Class DataArchive

    '存在確認
    Public Function FileExists(ByVal path As String) As Boolean
        Return IO.File.Exists(path)
    End Function

    '全体読込
    Public Function ReadFile(ByVal path As String) As Byte()
        Return IO.File.ReadAllBytes(path)
    End Function

    '先頭からcountバイト読込（短いファイルは残りが0）
    Public Function ReadHead(ByVal path As String, ByVal count As Integer) As Byte()
        Using stream As IO.FileStream = IO.File.OpenRead(path)
            Dim head(count - 1) As Byte
            stream.Read(head, 0, count)
            Return head
        End Using
    End Function

    ''' <summary>
    ''' Creates the folder of the path, so that WriteFile can write a file into it.
    ''' </summary>
    Public Sub CreateFolder(ByVal path As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
    End Sub

    '書込（上書き）
    Public Sub WriteFile(ByVal path As String, ByVal data() As Byte)
        IO.File.WriteAllBytes(path, data)
    End Sub

    'ログ追記
    Public Sub AppendLog(ByVal path As String, ByVal text As String)
        IO.File.AppendAllText(path, text & vbCrLf)
    End Sub

End Class
