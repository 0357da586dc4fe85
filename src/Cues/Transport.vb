Namespace Cues
<Serializable()> _
Public Class Transport : Inherits CueBase

    Private ActionProperty As TransportActions = My.Settings.DefaultTransportCueAction

    ''' <summary>
    ''' This cue's action
    ''' </summary>
    ''' <value>This cue's action</value>
    ''' <returns>This cue's action</returns>
    ''' <remarks></remarks>
    Public Property Action As TransportActions
        Get
            Return ActionProperty
        End Get
        Set(ByVal value As TransportActions)
            ActionProperty = value
            RaisePropertyChanged("Action")
        End Set
    End Property

    ''' <summary>
    ''' The value is stored without any check on its range.
    ''' </summary>
    Private TargetCueProperty As Double = 0 ' Not initialized as Integer = -1 so that No selected = 0.0 So that the Target Cue Item dropdown shows up blank when it hasn't been selected yet. 
    ''' <summary>
    ''' This cue's target cue
    ''' </summary>
    ''' <value>The number of the cue- can be changed by some browser.</value>
    ''' <returns>This cue't target cue, as a double.</returns>
    ''' <remarks> Usually this is a number, but can be zero or non-critical floating point. Cant be less than zero.</remarks>
    Public Property TargetCue As Double
        Get
            Return TargetCueProperty
        End Get
        Set(ByVal value As Double)
            TargetCueProperty = value
            RaisePropertyChanged("TargetCue")
        End Set
    End Property

    Private AfterActionProperty As CueActions = My.Settings.DefaultTransportCueAfterAction
    ''' <summary>
    ''' Shadows, not Overrides. Code that holds a CueBase reference reads and writes the base
    ''' AfterAction, with its own separate default.
    ''' </summary>
    Public Shadows Property AfterAction As CueActions
        Get
            Return AfterActionProperty
        End Get
        Set(value As CueActions)
            AfterActionProperty = value
            RaisePropertyChanged("AfterAction")
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return "Transport Cue"
    End Function

    Public Overrides Sub Start()

        If Action = TransportActions.StopAllActiveCues Then
            My.Application.Show.Console.SendMessage("Transport Cue #" & Number & " is trying to stop all active cues.")
            My.Application.Show.StopAllCues()
        ElseIf Action = TransportActions.StopSpecificCue AndAlso TargetCue > 0 Then
            Try
                My.Application.Show.Console.SendMessage("Transport Cue #" & Number & " is trying to stop the Cue #" & TargetCue)
                My.Application.Show.StopCueByNumber(TargetCue)
                ' This logs success whenever StopCueByNumber returns without throwing.
                My.Application.Show.Console.SendMessage("Transport Cue #" & Number & " stopped the Cue #" & TargetCue)
            Catch
                My.Application.Show.Console.SendMessage("Transport Cue #" & Number & " could not stop the cue #" & TargetCue)
            End Try
        End If
        ' A transport cue acts instantly, so it always returns to Standby after running.
        Status = CueStatus.Standby
    End Sub

    Public Overrides Sub Standby()
        Status = CueStatus.Standby
    End Sub

    ''' <summary>
    ''' There is nothing to stop, so the fade flag is ignored.
    ''' </summary>
    Public Overrides Sub [Stop](Optional Bool As Boolean = True)
        Status = CueStatus.Standby
    End Sub
End Class
End Namespace
