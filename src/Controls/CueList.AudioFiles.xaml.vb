Imports System.Windows.Input

Namespace Controls
Partial Public Class CueList

  ''' <summary>
  ''' Bulk-adds audio cues to the list the command parameter names: a Stack's cue list, another
  ''' CueList control's listing, or, for any other or missing parameter, this control's own listing.
  ''' </summary>
  Private Async Sub LoadAudioFiles(sender As Object, e As ExecutedRoutedEventArgs)
    e.Handled = True
    ' The exact type is compared, so a subclass of Stack or CueList falls through to the last
    ' branch.
    If e.Parameter IsNot Nothing AndAlso e.Parameter.GetType Is GetType(Q2Q.Cues.Stack) Then
      For Each cue In Await Q2Q.Cues.Audio.LoadMultipleFilesToCues(CType(e.Parameter, Q2Q.Cues.Stack).FullNumber)
        CType(e.Parameter, Q2Q.Cues.Stack).CueList.AddCue(cue)
      Next
    ElseIf e.Parameter IsNot Nothing AndAlso e.Parameter.GetType Is GetType(CueList) Then
      For Each cue In Await Q2Q.Cues.Audio.LoadMultipleFilesToCues(CStr(CType(e.Parameter, CueList).ParentCueNumber))
        CType(e.Parameter, CueList).CueListing.AddCue(cue)
      Next
    Else
      For Each cue In Await Q2Q.Cues.Audio.LoadMultipleFilesToCues(CStr(ParentCueNumber))
        CueListing.AddCue(cue)
      Next
    End If
  End Sub

End Class
End Namespace
