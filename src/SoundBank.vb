''' <summary>
''' Stand-in for the sound player: there is no sound device here, so it keeps the registered
''' tracks and the two volumes and plays nothing. Every play call is silent, and names that were
''' never registered (no sound data file) are ignored the same way.
''' </summary>
Public Class SoundBank
    Private tracks As New Dictionary(Of String, Byte())
    Public Property BgmVolume As Integer = 50
    Public Property SeVolume As Integer = 50

    ''' <summary>
    ''' Registers a named track. Mode 1 is music and mode 2 an effect; length is the byte count
    ''' of music tracks (0 for effects). Neither is needed while nothing plays.
    ''' </summary>
    Public Sub Register(ByVal name As String, ByVal data() As Byte, ByVal mode As Integer, ByVal length As Integer)
        tracks(name) = data
    End Sub

    '再生（音は出さない）
    Public Sub Play(ByVal name As String)
    End Sub

    Public Sub PlaySound(ByVal name As String)
        Play(name)
    End Sub
    Public Sub ワープ操作(ByVal name As String)
        Play(name)
    End Sub

    '停止
    Public Sub StopAll()
    End Sub
End Class
