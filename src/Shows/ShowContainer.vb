' Runs a show's cue list. Go walks the cues in order and hands each one to CueStart, which starts
' a Cued cue and then uses its AfterAction to decide whether the next cue is only cued, started at
' once, or started later on a delay thread. Delay threads are kept in ThreadList under a lock, so
' StopAllCues and ClearActiveThreads can abort them. The property setters raise PropertyChanged so
' bound UI refreshes.
Imports Q2Q.Cues
Imports Q2Q.Console

Namespace Shows
    Partial Public Class ShowContainer
        Implements ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        ' Raise event to inform UI of change.
        Private Sub RaisePropertyChanged(PropertyName As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(PropertyName))
        End Sub

        ' Condition flags.
        Private ShowFileStatic As String = "ShowFile"
        ' Private variables.
        Private ShowFileProperty As New ShowFile
        Private WithEvents ConsoleProperty As New ConsoleFeed

        ' Public Properties with event handlers.
        Public Property ShowFile As ShowFile
            Get
                Return ShowFileProperty
            End Get
            Set(value As ShowFile)
                ' ClosePack runs while the old show file is still held, before the new value
                ' replaces it and the change is announced.
                ClosePack()
                ShowFileProperty = value
                RaisePropertyChanged(ShowFileStatic)
            End Set
        End Property

        Public Property Console As ConsoleFeed
            Get
                Return ConsoleProperty
            End Get
            Set(value As ConsoleFeed)
                ConsoleProperty = value
                RaisePropertyChanged("Console")
            End Set
        End Property

        ' Delay threads.
        Private ThreadList As New List(Of Threading.Thread)

        'Called by pressing 'Go' button, this starts all cues that are ready to start.
        Public Sub Go(Optional GoCue As Cues.CueBase = Nothing)
            ' Block is True right after CueStart cued a following cue that must wait, so the loop
            ' skips exactly that one cue and then resets. Example: cue 1 (Nothing) starts and cues
            ' 2, so 2 is skipped, and cue 3 starts only if it was already Cued.
            Dim Block As Boolean = False

            If GoCue Is Nothing Then

                For Each Cue As Cues.CueBase In ShowFile.CueList

                    If Block = True Then
                        Block = False
                    Else
                        Block = CueStart(Cue)
                    End If
                Next
            Else
                ' The view starts at GoCue itself, so GoCue is the first cue considered.
                For Each Cue As Cues.CueBase In ShowFile.CueList.GetViewBetween(GoCue, ShowFile.CueList.Max)
                    If Block = True Then
                        Block = False
                    Else
                        Block = CueStart(Cue)
                    End If
                Next
            End If
        End Sub

        'Starts cues that are ready.
        Private Function CueStart(cue As Cues.CueBase, Optional Automatic As Boolean = True) As Boolean

            ' Only a Cued cue acts, and temp(1) is the cue that follows it. For Next the function
            ' returns False, so Go reaches the newly cued cue and starts it; with Automatic False
            ' it is started here instead, and that chains through further Next cues. For Nothing
            ' and Pause it returns True so Go skips the next cue, which waits for another Go or
            ' for the delay. With no following cue, every branch returns False.
            If cue.Status = Cues.CueStatus.Cued Then
                cue.Start()
                ' Sets next item to Cued, with no delay.
                If cue.AfterAction = Cues.CueActions.Next Then
                    Dim temp = ShowFile.CueList.GetViewBetween(cue, ShowFile.CueList.Max)
                    If temp.Count > 1 Then
                        If Automatic = True Then
                            temp(1).Status = Cues.CueStatus.Cued
                        Else
                            temp(1).Status = Cues.CueStatus.Cued
                            CueStart(temp(1), False)
                        End If
                    End If
                    Return False
                ElseIf cue.AfterAction = Cues.CueActions.Nothing Then
                    Dim temp = ShowFile.CueList.GetViewBetween(cue, ShowFile.CueList.Max)
                    If temp.Count > 1 Then
                        temp(1).Status = Cues.CueStatus.Cued
                        Return True
                    End If
                ElseIf cue.AfterAction = Cues.CueActions.Pause Then
                    ' Set next item to Cued, with delay and prevent other cues from starting.
                    Dim temp = ShowFile.CueList.GetViewBetween(cue, ShowFile.CueList.Max)
                    If temp.Count > 1 Then
                        temp(1).Status = Cues.CueStatus.Cued
                        Dim items(1) As Object
                        items(0) = cue.ActionDelay
                        items(1) = temp(1)
                        Dim DelayThread As New System.Threading.Thread(AddressOf DelayedStart)
                        SyncLock ThreadList
                            ThreadList.Add(DelayThread)
                        End SyncLock
                        ' The apartment state has to be set before Start is called.
                        DelayThread.SetApartmentState(Threading.ApartmentState.STA)
                        DelayThread.Start(items)
                        Return True
                    End If
                End If
            End If

            Return False
        End Function

        ' Starts a cue after a delay.
        Private Sub DelayedStart(ObjectList As Object())
            ' Sleep for the requested duration.
            Threading.Thread.Sleep(CInt(TimeSpan.FromSeconds(CDbl(ObjectList(0))).TotalMilliseconds))
            ' Then continue with running the cue.
            Try
                ' The sleep has already used ObjectList(0) as seconds (1.5 gives 1500 ms). The cue
                ' is started through the application dispatcher, with Automatic False, so a Next
                ' action chains straight on.
                My.Application.Dispatcher.Invoke(Sub()
                                                     CueStart(ObjectList(1), False)
                                                 End Sub)
                ' The thread drops itself from the list only after the cue has run. Any exception
                ' ends the thread quietly.
                SyncLock ThreadList
                    ThreadList.Remove(Threading.Thread.CurrentThread)
                End SyncLock
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' The list is cleared as well, because aborted threads never reach their own Remove.
        ''' </summary>
        Public Sub ClearActiveThreads()
            Try
                ' Delay threads remove themselves from the list, so it is held while it is walked.
                SyncLock ThreadList
                    For Each Thread As Threading.Thread In ThreadList
                        Thread.Abort()
                    Next
                    ThreadList.Clear()
                End SyncLock
            Catch

            End Try
        End Sub

        ' Stops all cues.
        Public Sub StopAllCues()
            ' On an empty cue list nothing happens, not even the thread cleanup. Otherwise delay
            ' threads are aborted after the cues stop, so paused chains do not start again.
            If ShowFile.CueList.Count > 0 Then
                For Each Cue As Cues.CueBase In ShowFile.CueList
                    Cue.Stop(False)
                Next
                ClearActiveThreads()
            End If
        End Sub

        ' Stops cue whos number matches.
        Public Sub StopCueByNumber(Number As Double)
            ' Every cue with an equal number is stopped, so duplicate numbers all stop.
            For i = 0 To ShowFile.CueList.Count - 1
                If ShowFile.CueList(i).Number = Number Then ShowFile.CueList(i).Stop(True)
            Next
        End Sub
    End Class
End Namespace
