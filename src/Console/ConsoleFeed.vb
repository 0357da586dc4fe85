' Keeps a running console log as one string, with the newest message first, and raises
' PropertyChanged on each change so a bound view refreshes. Callers go through SendMessage. The
' exception overload may append the exception text, then passes the message to the timestamp
' overload. That overload adds the prefix and line break and assigns the result to Contents, whose
' setter stores it.
Imports System.ComponentModel

Namespace Console
Public Class ConsoleFeed : Implements INotifyPropertyChanged

    'The Event
    Public Event PropertyChanged As PropertyChangedEventHandler _
      Implements INotifyPropertyChanged.PropertyChanged

    Private ContentsProperty As New System.Text.StringBuilder

    'Raiser
    Friend Overridable Sub RaisePropertyChanged( _
      ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, _
          New PropertyChangedEventArgs(PropertyName))
    End Sub

    'Properties
    Public Property Contents As String
        Get
            Return ContentsProperty.ToString
        End Get
        Set(value As String)
            ' Assigning to Contents prepends rather than replaces, so reading Contents and
            ' assigning it back would duplicate the whole log.
            ContentsProperty.Insert(0, value)
            RaisePropertyChanged("Contents")
        End Set
    End Property

    'Actions
    Public Sub SendMessage(message As String, Timestamp As Boolean)
        If Timestamp = True Then
            ' With Timestamp on, "Cue #2 is stopped." becomes the short date, a space, the short
            ' time, then " >>> Cue #2 is stopped.", and the line break follows.
            message = message.Insert(0, Now.ToShortDateString & " " & Now.ToShortTimeString & " >>> ")
            message &= vbCrLf
            Contents = message
        Else
            message &= vbCrLf
            Contents = message

        End If
    End Sub

    ''' <summary>
    ''' The exception's text is added only when verbose debugging is on.
    ''' </summary>
    Public Sub SendMessage(message As String, Optional ex As Exception = Nothing, Optional Timestamp As Boolean = True)
        If ex IsNot Nothing AndAlso My.Settings.DebugVerbose Then
            message &= vbCrLf & vbTab & ex.ToString
        End If
        SendMessage(message, Timestamp)
    End Sub
End Class
End Namespace
