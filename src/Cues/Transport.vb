Namespace Cues
<Serializable()> _
Partial Public Class Transport : Inherits CueBase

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
    ''' Reads and writes the base AfterAction, the one code that holds a CueBase reference uses. The
    ''' field above only holds the transport default, which the constructor stores there.
    ''' </summary>
    Public Shadows Property AfterAction As CueActions
        Get
            Return MyBase.AfterAction
        End Get
        Set(value As CueActions)
            MyBase.AfterAction = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return "Transport Cue"
    End Function

    Public Sub New(ByVal ParentCueNumber As String)
        MyBase.New(ParentCueNumber)
        MyBase.AfterAction = AfterActionProperty
    End Sub

    Private PanDurationProperty As Double = My.Settings.DefaultTransportAutoPanDuration
    ''' <summary>
    ''' Seconds an AutoPan action takes to move the target cue's pan to TargetPan.
    ''' </summary>
    Public Property PanDuration As Double
        Get
            Return PanDurationProperty
        End Get
        Set(ByVal value As Double)
            PanDurationProperty = value
            RaisePropertyChanged("PanDuration")
        End Set
    End Property

    Private TargetPanProperty As Single = 0
    ''' <summary>
    ''' The pan, from -1 to 1, that an AutoPan action moves the target cue to.
    ''' </summary>
    Public Property TargetPan As Single
        Get
            Return TargetPanProperty
        End Get
        Set(ByVal value As Single)
            TargetPanProperty = value
            RaisePropertyChanged("TargetPan")
        End Set
    End Property

    Private FadeDurationProperty As Double = My.Settings.DefaultTransportAutoFadeDuration
    ''' <summary>
    ''' Seconds an AutoFade action takes to move the target cue's volume to TargetFade.
    ''' </summary>
    Public Property FadeDuration As Double
        Get
            Return FadeDurationProperty
        End Get
        Set(ByVal value As Double)
            FadeDurationProperty = value
            RaisePropertyChanged("FadeDuration")
        End Set
    End Property

    Private TargetFadeProperty As Single = 0
    ''' <summary>
    ''' The volume that an AutoFade action moves the target cue to.
    ''' </summary>
    Public Property TargetFade As Single
        Get
            Return TargetFadeProperty
        End Get
        Set(ByVal value As Single)
            TargetFadeProperty = value
            RaisePropertyChanged("TargetFade")
        End Set
    End Property

    Public Overrides Sub Start()
        ' The action runs in StartTransportCueAsync, in the newer half of this class.
        RaiseStartCueEvent()
    End Sub

    Public Overrides Sub Standby()
        Status = CueStatus.Standby
    End Sub

    ''' <summary>
    ''' There is nothing to stop, so the fade flag is ignored.
    ''' </summary>
    Public Overrides Sub [Stop](Optional UseFade As Boolean = True)
        Status = CueStatus.Standby
    End Sub
End Class
End Namespace
