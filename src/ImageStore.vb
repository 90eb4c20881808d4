''' <summary>
''' The named images every screen draws from. A name is read once from DataFolder\name.png
''' (the Data folder beside the exe) and kept. A name with no file gets the placeholder: one flat
''' grey (not black, which MapPanel takes as outside every area) at the full 1120 x 630 screen
''' size, so every source rectangle the screens copy lies inside it. All such names share the one
''' placeholder, so callers only draw from these images and never draw onto or dispose them.
''' </summary>
Public Class ImageStore
    Private images As New Dictionary(Of String, Bitmap)
    Private placeholder As Bitmap
    Friend DataFolder As String = Application.StartupPath & "\Data"

    Public Function GetImage(ByVal name As String) As Bitmap
        If Not images.ContainsKey(name) Then images(name) = ReadImage(name)
        Return images(name)
    End Function

    Public Function LoadImage(ByVal name As String) As Bitmap
        Return GetImage(name)
    End Function
    Public Function GetPicture(ByVal name As String) As Bitmap
        Return GetImage(name)
    End Function
    Public Function Grp(ByVal name As String) As Bitmap
        Return GetImage(name)
    End Function

    Private Function ReadImage(ByVal name As String) As Bitmap
        Dim path As String = DataFolder & "\" & name & ".png"
        If IO.File.Exists(path) Then
            ' Opened as a stream so the path is mapped like every other file access. The copy
            ' no longer needs the file and has the default resolution, so DrawImage copies it
            ' pixel for pixel.
            Using stream As IO.FileStream = IO.File.OpenRead(path), picture As Image = Image.FromStream(stream)
                Return New Bitmap(picture)
            End Using
        End If
        If placeholder Is Nothing Then
            placeholder = New Bitmap(1120, 630)
            Using g As Graphics = Graphics.FromImage(placeholder)
                g.Clear(Color.Gray)
            End Using
        End If
        Return placeholder
    End Function
End Class
