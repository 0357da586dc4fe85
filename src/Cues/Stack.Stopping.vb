Namespace Cues
Partial Public Class Stack : Inherits CueBase

    Private Async Sub StopStackCueAsync(ByVal force As Boolean) Handles Me.StopCueEvent

        ' A stop is no end: the stack stops following its cues before its own list is stopped,
        ' so no auto-follow runs, then the status returns to Standby.
        For Each c In Me.CueList
            RemoveHandler c.PropertyChanged, AddressOf ACueChanged
        Next
        Await Me.CueList.StopAllCues(force)

        Me.Status = CueStatus.Standby

        ' Errors are swallowed so nothing escapes this Async Sub handler.
        Try
            My.Application.Show.Console.SendMessage("Stack Cue: " & Me.FullNumber & " tried to stop.", Nothing, True)
        Catch
        End Try


    End Sub

    ''' <summary>
    ''' Handles clauses are joined in the constructor, which deserialization skips: a loaded or
    ''' pasted cue joins them here.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()>
    Private Sub JoinHandlersOnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        AddHandler Me.StopCueEvent, AddressOf StopStackCueAsync
        AddHandler Me.PropertyChanged, AddressOf CheckCueChanges
    End Sub

End Class
End Namespace
