Namespace Audio.Helpers
Public Class TimeUpdatedEventArgs
    Inherits EventArgs
    'Class to configure the time eventargs that we feed to the Calculate or Position changed events, to tell what the new time is

    Public Property NewTime As String = ""
    ''' <summary>
    ''' Time is the remaining playback time as text, formatted HH:MM:SS by Player.
    ''' </summary>
    Public Sub New(ByVal Time As String)
        NewTime = Time
    End Sub

End Class
End Namespace
