Option Explicit On
Option Strict On

Imports Q2Q.Cues
Imports System.Collections.ObjectModel

Namespace Collections
''' <summary>
''' Cue List, a type structure to store a deck of cues.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Partial Public Class CueList : Inherits ObservableCollection(Of CueBase)

    ''' <summary>
    ''' Call a Solo State for all cues in the deck.
    ''' </summary>
    ''' <param name="soloState">The state of the solo, on or off.</param>
    ''' <remarks></remarks>
    Public Async Function ActivateMasterSolo(ByVal soloState As Boolean) As Task

        '' For each cue in the deck call a Solo State.
        If soloState = True Then
            For Each cue As CueBase In Me
                If cue.SoloState = False Then
                    cue.Standby()
                End If
            Next
        End If


    End Function

    ''' <summary>
    ''' Stops every cue, puts each one in standby, then marks the first cue Cued so the list
    ''' restarts from the top.
    ''' </summary>
    Public Async Function Reset() As Task

        Try

            My.Application.Show.Console.SendMessage("Attempting to reset the show.", Nothing, True)

            Await Me.StopAllCues(False)

            ' Standby runs only after StopAllCues has completed.
            For Each cue As CueBase In Me
                cue.Standby()
            Next

            System.Threading.Thread.Sleep(0)
            Me.Item(0).Status = CueStatus.Cued

        Catch ex As Exception

            My.Application.Show.Console.SendMessage("The Cue List couldn't be reset.", ex, True)

        End Try

        ' Marking the first cue Cued again here keeps that state even if a step inside the Try
        ' threw.
        System.Threading.Thread.Sleep(0)
        ' On an empty list Item(0) throws here, outside the Try, so the returned Task faults.
        If Not Me.Item(0).Status = CueStatus.Cued Then
            Me.Item(0).Status = CueStatus.Cued
        End If

    End Function

End Class
End Namespace
