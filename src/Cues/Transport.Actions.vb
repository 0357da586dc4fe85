' Runs a transport cue when it starts: the cue marks itself Active, then, by its Action, either
' stops every cue of the show or stops, starts, bumps, pans or fades one target cue. The target is
' looked up by TargetCue in the list that FindCuesList returns for this cue's FullNumber. Each
' single-target branch logs its attempt to the show console and swallows any exception. A finished
' action sets the cue back to Standby and passes it to ProcessAutoStart.
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports Q2Q.Collections

Namespace Cues
''' <summary>
''' Transport Cue, controls another cue by a range of commands.
''' </summary>
Partial Public Class Transport : Inherits CueBase

    ''' <summary>
    ''' Being an Async Sub, the raiser of StartCueEvent does not wait for it. The Stop All branch
    ''' resumes after its await, and an exception escaping the body is not returned to the raiser.
    ''' </summary>
    Private Async Sub StartTransportCueAsync() Handles Me.StartCueEvent

        Me.Status = CueStatus.Active

        If Me.Action = TransportActions.StopAllActiveCues Then
            My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " is trying to stop all active cues.", Nothing, True)
            ' Passes force True, the same flag the single-cue stop uses on its target.
            Await My.Application.Show.ShowFile.CueList.StopAllCues(True)
        ElseIf Me.Action = TransportActions.StopSpecificCue Then
            ' A TargetCue of zero or less skips the action, and the cue still drops to Standby
            ' below. The same check guards every single-target branch.
            If Me.TargetCue > 0 Then
                Try
                    My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " is trying to stop the Cue #" & Me.TargetCue, Nothing, True)
                    ' If either lookup returns Nothing, the NullReferenceException is caught below.
                    My.Application.Show.ShowFile.CueList.FindCuesList(Me.FullNumber).FindCueByNumber(Me.TargetCue).Stop(True)
                    My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " stopped the Cue #" & Me.TargetCue, Nothing, True)
                Catch ex As Exception
                    My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " could not stop the cue #" & Me.TargetCue, ex, True)
                End Try
            End If
        ElseIf Me.Action = TransportActions.StartCue Then
            If Me.TargetCue > 0 Then
                Try
                    My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " is attempting to start the Cue #" & Me.TargetCue, Nothing, True)
                    ' Only this branch checks the list for Nothing instead of leaving it to the
                    ' catch. The FindCueByNumber result goes to StartCue unchecked.
                    Dim ownList As CueList = My.Application.Show.ShowFile.CueList.FindCuesList(Me.FullNumber)
                    If ownList IsNot Nothing Then
                        ownList.StartCue(ownList.FindCueByNumber(Me.TargetCue))
                    End If
                Catch ex As Exception
                    My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " could not start the cue #" & Me.TargetCue, ex, True)
                End Try
            End If
        ElseIf Me.Action = TransportActions.BumpCueStatus Then ' Bump the Status of a Cue.
            If Me.TargetCue > 0 Then
                Try
                    My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " is attempting to bump the status of Cue #" & Me.TargetCue, Nothing, True)
                    My.Application.Show.ShowFile.CueList.FindCuesList(Me.FullNumber).FindCueByNumber(Me.TargetCue).BumpStatus()
                Catch ex As Exception
                    My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " could not bumpt the status of cue #" & Me.TargetCue, ex, True)
                End Try
            End If
        ElseIf Me.Action = TransportActions.AutoPan Then
            If Me.TargetCue > 0 Then
                Try
                    My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " is attempting an AutoPan action on cue #" & Me.TargetCue, Nothing, True)
                    Dim panTargetCue As CueBase = My.Application.Show.ShowFile.CueList.FindCuesList(Me.FullNumber).FindCueByNumber(Me.TargetCue)

                    ' Missing targets and those that are not Audio cues are ignored without any log
                    ' entry.
                    If TypeOf panTargetCue Is Audio Then
                        ' The condition reads as (Player Is Nothing) = False. AndAlso keeps
                        ' IsPlaying from being read on a missing player.
                        If CType(panTargetCue, Audio).Player Is Nothing = False AndAlso CType(panTargetCue, Audio).Player.IsPlaying = True Then
                            ' AutoPan starts an Async Sub ramp and returns at once, so Standby and
                            ' ProcessAutoStart run while the pan is still moving. For example, a
                            ' PanDuration of 2 gives 20 steps of 100 ms each.
                            CType(panTargetCue, Audio).AutoPan(Me.PanDuration, Me.TargetPan)
                        Else
                            ' An Audio target with no playing player makes this cue stop itself
                            ' with force True.
                            Me.Stop(True)
                            Exit Sub
                        End If
                    End If

                Catch ex As Exception
                    ' The catch is guarded on My.Application. It logs without the exception
                    ' object, unlike the stop, start and bump branches.
                    If My.Application IsNot Nothing Then
                        My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " failed attempting an AutoPan action on cue #" & Me.TargetCue, Nothing, True)
                    End If
                End Try
            End If
        ElseIf Me.Action = TransportActions.AutoFade Then
            If Me.TargetCue > 0 Then
                Try
                    My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " is attempting an AutoFade action on cue #" & Me.TargetCue, Nothing, True)
                    Dim fadeTargetCue As CueBase = My.Application.Show.ShowFile.CueList.FindCuesList(Me.FullNumber).FindCueByNumber(Me.TargetCue)

                    If TypeOf fadeTargetCue Is Audio Then
                        If CType(fadeTargetCue, Audio).Player Is Nothing = False AndAlso CType(fadeTargetCue, Audio).Player.IsPlaying = True Then
                            ' Like AutoPan, AutoFade returns before its ramp ends. A FadeDuration
                            ' of 0 still gives one step, after 100 ms.
                            CType(fadeTargetCue, Audio).AutoFade(Me.FadeDuration, Me.TargetFade)
                        Else
                            Me.Stop(True)
                            Exit Sub
                        End If
                    End If

                Catch ex As Exception
                    My.Application.Show.Console.SendMessage("Transport Cue #" & Me.Number & " failed attempting an AutoFade action on cue #" & Me.TargetCue, Nothing, True)
                End Try
            End If
        End If

        ' Reached only when no branch exited early. Idle pan and fade targets bypass these two
        ' steps.
        Me.Status = CueStatus.Standby
        ' This runs only after the status is back to Standby, so ProcessAutoStart sees the cue in
        ' Standby.
        Me.ProcessAutoStart(Me, False)
    End Sub

    ''' <summary>
    ''' Handles clauses are joined in the constructor, which deserialization skips: a loaded or
    ''' pasted cue joins them here.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()>
    Private Sub JoinHandlersOnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        AddHandler Me.StartCueEvent, AddressOf StartTransportCueAsync
    End Sub

End Class
End Namespace
