' Copies the settings the user chooses from one source cue onto every cue in a target list. The
' source cue's exact type picks which option group PasteDialog shows, and the dialog opens modally
' over the main window. If the result is False, the method returns before any cue is touched.
' Otherwise, each target gets the checked shared fields (description, post action, delay). Fields
' that belong to one cue type are copied only when the target's exact type matches the source's.
' Any exception is caught and reported to the show console.
Imports System.Windows
Imports Q2Q.UI

Namespace Cues.Helpers
    Public Class Paste

        ''' <summary>
        ''' The list may hold any mix of cue types, and it may include the source cue itself, which
        ''' then just gets its own values back. A source whose exact type is not Audio, Transport or
        ''' Stack opens no dialog and changes nothing.
        ''' </summary>
        Public Shared Sub PasteCueData(ByVal cue As CueBase, ByVal list As List(Of CueBase))
            Try
                Dim dialog As PasteDialog
                ' GetType equality matches the exact runtime type, so a subclass of Audio would
                ' fall through every branch.
                If cue.GetType = GetType(Audio) Then
                    dialog = New PasteDialog(Types.Audio)
                    ' Window.GetWindow on the main window returns that window, so the dialog is
                    ' owned by it and stays in front of it while it is modal.
                    dialog.Owner = Window.GetWindow(My.Application.MainWindow)
                    dialog.ShowDialog()
                    ' Nothing is checked before this point, so cancelling leaves every target
                    ' exactly as it was.
                    If dialog.DialogResult = False Then
                        Exit Sub
                    End If
                    ' Targets are changed in list order. A failure partway leaves earlier targets
                    ' changed, because the catch below does not undo them.
                    For Each c In list
                        If c.GetType = GetType(Audio) Then
                            Dim ca As Audio = c
                            ' Each field has its own checkbox, so any subset can be copied. With
                            ' every box unchecked, the loop runs but writes nothing.
                            If dialog.AudioNotes.IsChecked Then
                                c.Description = cue.Description
                            End If
                            If dialog.AudioPostAction.IsChecked Then
                                c.TransportAction = cue.TransportAction
                            End If
                            If dialog.AudioDelay.IsChecked Then
                                c.ActionDelay = cue.ActionDelay
                            End If
                            If dialog.FadeIn.IsChecked Then
                                ' The DirectCast on the source cannot fail here, because the outer
                                ' branch already proved the source is exactly an Audio.
                                ca.FadeInDuration = DirectCast(cue, Audio).FadeInDuration
                            End If
                            If dialog.FadeOut.IsChecked Then
                                ca.FadeOutDuration = DirectCast(cue, Audio).FadeOutDuration
                            End If
                            If dialog.Volume.IsChecked Then
                                ca.Volume = DirectCast(cue, Audio).Volume
                            End If
                            If dialog.Pan.IsChecked Then
                                ca.Pan = DirectCast(cue, Audio).Pan
                            End If

                        ElseIf c.GetType = GetType(Transport) Then
                            ' A Transport target has no fade, volume or pan, so only the three
                            ' shared Audio-group options apply to it.
                            If dialog.AudioNotes.IsChecked Then
                                c.Description = cue.Description
                            End If
                            If dialog.AudioPostAction.IsChecked Then
                                c.TransportAction = cue.TransportAction
                            End If
                            If dialog.AudioDelay.IsChecked Then
                                c.ActionDelay = cue.ActionDelay
                            End If

                        ElseIf c.GetType = GetType(Stack) Then
                            ' Stack targets also use the Audio group's checkboxes.
                            If dialog.AudioNotes.IsChecked Then
                                c.Description = cue.Description
                            End If
                            If dialog.AudioPostAction.IsChecked Then
                                c.TransportAction = cue.TransportAction
                            End If
                            If dialog.AudioDelay.IsChecked Then
                                c.ActionDelay = cue.ActionDelay
                            End If
                        End If
                    Next
                ElseIf cue.GetType = GetType(Transport) Then
                    dialog = New PasteDialog(Types.Transport)
                    dialog.Owner = Window.GetWindow(My.Application.MainWindow)
                    dialog.ShowDialog()
                    If dialog.DialogResult = False Then
                        Exit Sub
                    End If
                    For Each c In list
                        ' An Audio target reads the Transport group's shared checkboxes, and the
                        ' Transport-only action and target fields are skipped for it.
                        If c.GetType = GetType(Audio) Then
                            If dialog.TransportNotes.IsChecked Then
                                c.Description = cue.Description
                            End If
                            If dialog.TransportPostAction.IsChecked Then
                                c.TransportAction = cue.TransportAction
                            End If
                            If dialog.TransportDelay.IsChecked Then
                                c.ActionDelay = cue.ActionDelay
                            End If

                        ElseIf c.GetType = GetType(Transport) Then
                            Dim ct As Transport = c
                            If dialog.TransportNotes.IsChecked Then
                                c.Description = cue.Description
                            End If
                            If dialog.TransportPostAction.IsChecked Then
                                c.TransportAction = cue.TransportAction
                            End If
                            If dialog.TransportDelay.IsChecked Then
                                c.ActionDelay = cue.ActionDelay
                            End If
                            ' Action and TargetCue are copied only between two Transport cues,
                            ' since both casts depend on the exact type checks above.
                            If dialog.CueAction.IsChecked Then
                                ct.Action = DirectCast(cue, Transport).Action
                            End If
                            If dialog.TargetCue.IsChecked Then
                                ct.TargetCue = DirectCast(cue, Transport).TargetCue
                            End If

                        ElseIf c.GetType = GetType(Stack) Then
                            ' Only the Transport group is shown, so Stack targets use it too.
                            If dialog.TransportNotes.IsChecked Then
                                c.Description = cue.Description
                            End If
                            If dialog.TransportPostAction.IsChecked Then
                                c.TransportAction = cue.TransportAction
                            End If
                            If dialog.TransportDelay.IsChecked Then
                                c.ActionDelay = cue.ActionDelay
                            End If
                        End If
                    Next

                ElseIf cue.GetType = GetType(Stack) Then
                    dialog = New PasteDialog(Types.Stack)
                    dialog.Owner = Window.GetWindow(My.Application.MainWindow)
                    dialog.ShowDialog()
                    If dialog.DialogResult = False Then
                        Exit Sub
                    End If
                    ' Only Stack targets take the cue list.
                    For Each c In list
                        ' In the Stack branch, every target gets the shared fields whatever its
                        ' type, so this loop has no per-type split like the other two branches.
                        If dialog.StackNotes.IsChecked Then
                            c.Description = cue.Description
                        End If
                        If dialog.StackPostAction.IsChecked Then
                            c.TransportAction = cue.TransportAction
                        End If
                        If dialog.StackDelay.IsChecked Then
                            c.ActionDelay = cue.ActionDelay
                        End If
                        ' The type check keeps the cast below from failing when a non-Stack target
                        ' is in the list.
                        If dialog.CueList.IsChecked AndAlso c.GetType = GetType(Stack) Then
                            DirectCast(c, Stack).CueList = DirectCast(cue, Stack).CueList
                        End If
                    Next

                End If
            Catch ex As Exception
                ' The exception is passed along with the message. Whatever was already assigned
                ' before the failure stays in place.
                My.Application.Show.Console.SendMessage("There was a problem pasting data.", ex, True)
            End Try
        End Sub

    End Class
End Namespace
