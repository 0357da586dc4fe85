Imports Q2Q.Cues, Q2Q.Shows
Imports Q2Q.Collections
Imports System.ComponentModel
Imports System.Windows.Input
Namespace UI
Partial Public Class DesignWindow
  Implements INotifyPropertyChanged


  ''' <summary>
  ''' Awaits StopAllCues on the current show's cue list with False, then marks the command handled.
  ''' </summary>
  Private Async Sub Stop_All(sender As Object, e As ExecutedRoutedEventArgs)
    Await My.Application.Show.ShowFile.CueList.StopAllCues(False)
    e.Handled = True
  End Sub

  ''' <summary>
  ''' Awaits a reset of the current show's cue list; unlike the other handlers here, it leaves
  ''' e.Handled unset.
  ''' </summary>
  Private Async Sub ResetAllCues(sender As Object, e As ExecutedRoutedEventArgs)
    Await My.Application.Show.ShowFile.CueList.Reset()
  End Sub


  ''' <summary>
  ''' The command parameter goes straight to ShowFile.Load; when that yields Nothing, the current
  ''' show stays and nothing is logged, refreshed or handled.
  ''' </summary>
  Private Async Sub OpenRecentProject(sender As Object, e As ExecutedRoutedEventArgs)
    Dim s As ShowFile = Await ShowFile.Load(e.Parameter)

    If s IsNot Nothing Then
      My.Application.Show.ShowFile = s
      My.Application.Show.Console.SendMessage("Recent Show File Opened",, True)
      SetupRecentProjects()
      e.Handled = True
    End If

  End Sub

  Private Async Sub OpenShowFileCMD(sender As Object, e As ExecutedRoutedEventArgs)

    ' Calls Load with no argument and swaps in the result only when it is not Nothing.
    Dim s As ShowFile = Await ShowFile.Load()
    If s IsNot Nothing Then
      My.Application.Show.ShowFile = s

    End If


    ' Logs, rebuilds the recent list and marks the command handled even when no show was loaded.
    My.Application.Show.Console.SendMessage("Command: Open Show File Executed",, True)
    SetupRecentProjects()
    e.Handled = True

  End Sub



End Class
End Namespace
