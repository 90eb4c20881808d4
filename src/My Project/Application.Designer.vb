Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New Global.Game.MainWindow
        End Sub
    End Class
End Namespace
