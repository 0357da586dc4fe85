Imports System.Windows.Threading
Imports NAudio.Wave
Namespace Cues

    ''' <summary>
    ''' A cue that holds an ordered list of sub-cues and plays them as a group.
    ''' </summary>
    <Serializable()>
    Partial Public Class Stack
        Inherits CueBase

        Public Overrides Sub Standby()
            Status = CueStatus.Standby
        End Sub

        Public Overrides Sub Start()
            ' While any sub-cue is still Active, starting again does nothing.
            If CueList.Where(Function(c) c.Status = CueStatus.Active).Count > 0 Then
                Exit Sub
            End If

            ' From here until it is stopped, the stack's status follows its cues (once a cue).
            For Each c In CueList
                RemoveHandler c.PropertyChanged, AddressOf ACueChanged
                AddHandler c.PropertyChanged, AddressOf ACueChanged
            Next

            ' Play resumes from the sub-cue already Cued; if none is, the first sub-cue is cued so
            ' playback starts at the top. An empty stack has nothing to play.
            If CueList.Where(Function(c) c.Status = CueStatus.Cued).Count > 0 Then
                CueList.Go()
            ElseIf CueList.Count > 0 Then
                CueList(0).Status = CueStatus.Cued
                CueList.Go()
            End If

            My.Application.Show.Console.SendMessage("Stack Cue: " & FullNumber & " tried to play.", , True)
            ProcessAutoStart(Me, True)
        End Sub

        Public Sub Pause()
            ' Only Audio sub-cues that are Active are paused; all other sub-cues are left as they
            ' are.
            For Each c In CueList.Where(Function(x) x.GetType Is GetType(Audio) AndAlso x.Status = CueStatus.Active)
                DirectCast(c, Audio).Pause()

            Next
            My.Application.Show.Console.SendMessage("Stack Cue: " & FullNumber & " tried to pause.", , True)
        End Sub

        Public Overrides Function ToString() As String
            Return "Stack Cue"
        End Function

        Public Sub New(ByVal ParentCueNumber As String)
            MyBase.New(ParentCueNumber)
        End Sub

        Public Sub New()
            MyBase.New("-1")
        End Sub


        ''' <summary>
        ''' Keeps each sub-cue's ParentCue in step when this stack is renumbered.
        ''' </summary>
        Private Sub CheckCueChanges(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles Me.PropertyChanged
            If e.PropertyName = "Number" Then
                For Each c In CueList
                    c.ParentCue = Number
                Next
            End If

        End Sub

        ''' <summary>
        ''' Passes a sub-cue's property change on under the same name, so listeners on the stack
        ''' refresh. A sub-cue's status change updates the stack's; an Active stack whose cues have
        ''' all ended runs its post action.
        ''' </summary>
        Private Sub ACueChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            RaisePropertyChanged(e.PropertyName)
            If e.PropertyName = "Status" Then
                Dim WasActive As Boolean = IsActive
                UpdateStatus()
                If WasActive AndAlso Status = CueStatus.Standby Then ProcessAutoFollow(Me, True)
            End If
        End Sub

        Private CueListProperty As New Collections.CueList
        Public Property CueList As Collections.CueList
            Get
                Return CueListProperty
            End Get
            Set(ByVal value As Collections.CueList)
                ' Reference comparison: setting the same list again raises no notification.
                If CueListProperty IsNot value Then
                    CueListProperty = value
                    RaisePropertyChanged("CueList")
                End If
            End Set
        End Property

        Public Sub AddCue(ByVal Cue As CueBase)
            Try
                If CueList.Count > 0 Then
                    ' A new sub-cue is numbered one above the last cue's whole part. For example,
                    ' a last cue of 3.5 gives 4, and a last cue of 3 also gives 4. An empty stack
                    ' starts at 1.
                    Cue.Number = Math.Floor(CueList(CueList.Count - 1).Number + 1)
                Else
                    Cue.Number = 1
                End If
                CueList.Add(Cue)
                ' Subscribed here and removed in RemoveCue, so changes are forwarded only for cues
                ' the stack holds.
                AddHandler Cue.PropertyChanged, AddressOf ACueChanged
                RaisePropertyChanged("CueList")

            Catch ex As Exception
                My.Application.Show.Console.SendMessage("There was a problem add a cue to the cue stack.", ex, True)
            End Try
        End Sub

        Public Sub RemoveCue(ByVal CueNumber As Double)
            Try
                ' Matches on an exact Number, and only the first match is removed.
                Dim cueToRemove As CueBase = CueList.Where(Function(c) c.Number = CueNumber)(0)
                Try
                    RemoveHandler cueToRemove.PropertyChanged, AddressOf ACueChanged
                Catch
                End Try
                CueList.Remove(cueToRemove)
                RaisePropertyChanged("CueList")
            Catch ex As Exception
                My.Application.Show.Console.SendMessage("There was a problem removing a cue from the cue stack.", ex, True)
            End Try

        End Sub

        Public Sub ChangeCueNumber(ByVal Cue As CueBase, ByVal Number As Double)
            Cue.Number = Number
            ' Re-sorts after renumbering so the list order follows the new number.
            CueList.Sort()
            RaisePropertyChanged("CueList")
        End Sub

        ''' <summary>
        ''' The checks run in priority order. An Active sub-cue wins first. Next, Standby on any
        ''' sub-cue after the first makes the stack follow CueList.IsActive. Next, Standby on the
        ''' first sub-cue makes the stack Cued. Otherwise, including when the list is empty, the
        ''' stack is Standby.
        ''' </summary>
        Public Sub UpdateStatus()
            If CueList.Where(Function(c) c.Status = CueStatus.Active).Count > 0 Then
                Status = CueStatus.Active
            ElseIf CueList.Where(Function(c) c.Status = CueStatus.Standby AndAlso CueList.IndexOf(c) > 0).Count > 0 Then
                If CueList.IsActive Then
                    Status = CueStatus.Active
                Else
                    Status = CueStatus.Standby
                End If
            ElseIf CueList.Where(Function(c) c.Status = CueStatus.Standby AndAlso CueList.IndexOf(c) = 0).Count > 0 Then
                'top of the stack is a cue at standby and all the rest are standby or complete
                Status = CueStatus.Cued

            Else
                Status = CueStatus.Standby
            End If
        End Sub

        ''' <summary>
        ''' Returns at once: StopStackCueAsync sets Standby only after every sub-cue has stopped.
        ''' </summary>
        Public Overrides Sub [Stop](Optional ByVal UseFade As Boolean = True)
            ' StopStackCueAsync, in the newer half of this class, stops the sub-cues.
            RaiseStopCueEvent(UseFade)
        End Sub
    End Class
End Namespace
