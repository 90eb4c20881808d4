''' <summary>
''' The play time of one game in whole seconds.
''' </summary>
Public Class PlayTimeCounter
    Private totalSeconds As Long

    Public Sub Reset()
        totalSeconds = 0
    End Sub

    ''' <summary>
    ''' Adds the seconds and returns the total as hours:minutes:seconds, for example 3725 gives
    ''' "1:2:5", the form Helpers.FormatTimeSpan reads.
    ''' </summary>
    Public Function AddElapsedSeconds(ByVal seconds As Long) As String
        totalSeconds += seconds
        Return totalSeconds \ 3600 & ":" & (totalSeconds \ 60) Mod 60 & ":" & totalSeconds Mod 60
    End Function

    ''' <summary>
    ''' The total seconds as digits only, so the text holds none of the save separators.
    ''' </summary>
    Public Function ToSaveString() As String
        Return CStr(totalSeconds)
    End Function

    Public Sub LoadSaveString(ByVal text As String)
        totalSeconds = CLng(text)
    End Sub
End Class
