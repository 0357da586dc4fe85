Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace Shows
Partial Public Class ShowContainer : Implements INotifyPropertyChanged

    ''' <summary>
    ''' Delegates to the current show file's cue list, so ShowFile and its CueList must be set.
    ''' </summary>
    Public Async Function Reset() As Task

        Await Me.ShowFile.CueList.Reset

    End Function

End Class
End Namespace
