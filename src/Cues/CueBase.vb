Imports System.Collections
Imports System.ComponentModel

Namespace Cues
''' <summary>
''' After deserialization StatusProperty holds the enum's zero value, because field initializers do
''' not run and the field is not serialized. PropertyChanged handlers are not serialized either.
''' </summary>
<Serializable()> _
Public MustInherit Class CueBase : Implements INotifyPropertyChanged, IComparer, IComparable

    ''' <summary>
    ''' The event
    ''' </summary>
    <NonSerialized()> _
    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the property changed.
    ''' </summary>
    ''' <param name="sProp">The s property.</param>
    Friend Overridable Sub RaisePropertyChanged(ByVal sProp As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(sProp))
    End Sub

    Public MustOverride Overrides Function ToString() As String
    Public MustOverride Sub Standby()
    Public MustOverride Sub Start()
    Public MustOverride Sub [Stop](Optional UseFade As Boolean = True)


    ''' <summary>
    ''' Compares objects that aren't sortable by their number, like those with -1 as their number.
    ''' </summary>
    ''' <param name="x"> One of the objects being compared.</param>
    ''' <param name="y">One of the objects being compared.</param>
    ''' <returns></returns>
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        If (TryCast(x, CueBase)).Number >= 0 Then
            Return (DirectCast(x, CueBase)).Number.CompareTo((DirectCast(y, CueBase)).Number)
        Else
            ' Cues with a negative number are ordered by display text, ignoring case.
            Dim c As New CaseInsensitiveComparer()
            Return c.Compare(x.ToString(), y.ToString())
        End If

    End Function

    ''' <summary>
    ''' Orders by Number, ascending. obj must be a CueBase. A NaN number compares equal to
    ''' everything, because both tests are False.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim theirs As CueBase = CType(obj, CueBase)
        If Me.Number > theirs.Number Then
            Return 1
        ElseIf Me.Number < theirs.Number Then
            Return -1
        Else
            Return 0
        End If
    End Function

    Private NumberProperty As Double
    ''' <summary>
    '''This number that a Cue is.
    ''' </summary>
    ''' <value>This cue's number.</value>
    ''' <returns>This cue's number.</returns>
    ''' <remarks></remarks>
    Public Property Number As Double
        Get
            Return NumberProperty
        End Get
        Set(ByVal value As Double)
            ' Notification fires only when the number actually changes.
            If value <> NumberProperty Then
                NumberProperty = value
                RaisePropertyChanged("Number")
            End If
        End Set
    End Property

    Private DescriptionProperty As String = ""
    ''' <summary>
    '''When generated with a number entry, it is this cue's assigned title, if one exists.
    ''' </summary>
    ''' <value>A string for this title.</value>
    ''' <returns>This cue's title as a string, if one exists</returns>
    ''' <remarks></remarks>
    Public Property Description As String
        Get
            Return DescriptionProperty
        End Get
        Set(ByVal value As String)
            DescriptionProperty = value
            RaisePropertyChanged("Description")
        End Set
    End Property

    <NonSerialized()> Private StatusProperty As CueStatus = CueStatus.Standby
    ''' <summary>
    '''This is the cue's status: Playing, Ready, or just Waiting.
    ''' </summary>
    ''' <value>This cue's status.</value>
    ''' <returns>This cue's status.</returns>
    ''' <remarks></remarks>
    Public Property Status As CueStatus
        Get
            Return StatusProperty
        End Get
        Set(ByVal value As CueStatus)
            StatusProperty = value
            RaisePropertyChanged("Status")
        End Set
    End Property

    ''' <summary>
    ''' The default comes from settings when the cue is constructed. Transport's constructor puts its
    ''' own default here.
    ''' </summary>
    Private AfterActionProperty As CueActions = My.Settings.DefaultAfterAction
    ''' <summary>
    '''This is an action that occurs at the end of the cue's life. Fade out and stop, or just stops.
    ''' </summary>
    ''' <value>This cue's after action</value>
    ''' <returns>This cue's after action.</returns>
    ''' <remarks></remarks>
    Public Property AfterAction As CueActions
        Get
            Return AfterActionProperty
        End Get
        Set(ByVal value As CueActions)
            AfterActionProperty = value
            RaisePropertyChanged("AfterAction")
        End Set
    End Property

    ''' <summary>
    ''' The default comes from settings when the cue is constructed, and the value is not
    ''' range-checked.
    ''' </summary>
    Private ActionDelayProperty As Double = My.Settings.DefaultDelay
    ''' <summary>
    '''After the after action is scheduled to occur, this is length of time, in seconds, to delay doing the action. Has no effect when unset or set to zero.
    ''' </summary>
    ''' <value>This cue's delay preceding the afteraction, if any is assigned.</value>
    ''' <returns>This cue's delay for its action, if any.</returns>
    ''' <remarks>Allows you to create cues that play successively one after another, or overlapping on a delay, or allows you to create cues that stop other overlapping cues. Delays that occur with an after action do not stop the user from necessitating an affirmative GO to start the next cue (thus Manual Start AfterActions)</remarks>
    Public Property ActionDelay As Double
        Get
            Return ActionDelayProperty
        End Get
        Set(ByVal value As Double)
            ActionDelayProperty = value
            RaisePropertyChanged("ActionDelay")
        End Set
    End Property


    Public Sub New()
        Me.New("-1")
    End Sub

    ''' <summary>
    ''' ParentCueNumber is the FullNumber of the stack that holds the cue; "-1" or "0" for a cue of
    ''' the show's own list.
    ''' </summary>
    Public Sub New(ByVal ParentCueNumber As String)
        ParentCueProperty = ParentCueNumber
    End Sub

    Private ParentCueProperty As String = "-1"
    Public Property ParentCue As String
        Get
            Return ParentCueProperty
        End Get
        Set(ByVal value As String)
            ParentCueProperty = value
            RaisePropertyChanged("ParentCue")
            RaisePropertyChanged("FullNumber")
        End Set
    End Property

    ''' <summary>
    ''' The cue's number within its parents, such as "2/1.5" for cue 1.5 in stack 2, so that cues of
    ''' nested stacks stay apart. A top-level cue is known by its own number.
    ''' </summary>
    Public ReadOnly Property FullNumber As String
        Get
            If ParentCue Is Nothing OrElse ParentCue = "" OrElse ParentCue = "-1" OrElse ParentCue = "0" Then
                Return Number.ToString
            End If
            Return ParentCue & "/" & Number.ToString
        End Get
    End Property

    <NonSerialized()> Private IsSelectedProperty As Boolean = False
    ''' <summary>
    ''' Whether the cue is selected in its cue list view.
    ''' </summary>
    Public Property IsSelected As Boolean
        Get
            Return IsSelectedProperty
        End Get
        Set(ByVal value As Boolean)
            IsSelectedProperty = value
            RaisePropertyChanged("IsSelected")
        End Set
    End Property

    Public ReadOnly Property IsActive As Boolean
        Get
            Return Status = CueStatus.Active
        End Get
    End Property

    Private SoloStateProperty As Boolean = False
    Public Property SoloState As Boolean
        Get
            Return SoloStateProperty
        End Get
        Set(ByVal value As Boolean)
            SoloStateProperty = value
            RaisePropertyChanged("SoloState")
        End Set
    End Property

    ''' <summary>
    ''' The post action that CueList.StartCue chains the next cue by. It is the cue's AfterAction
    ''' under the name the newer code uses.
    ''' </summary>
    Public Property TransportAction As CueActions
        Get
            Return AfterActionProperty
        End Get
        Set(ByVal value As CueActions)
            AfterActionProperty = value
            RaisePropertyChanged("TransportAction")
            RaisePropertyChanged("AfterAction")
        End Set
    End Property

    ''' <summary>
    ''' Raised when the next cue may start: at the end of a cue set to AdvanceAtEnd, and ActionDelay
    ''' seconds after a cue set to Pause has started.
    ''' </summary>
    <NonSerialized()> Public Event StartTransportAction()
    <NonSerialized()> Public Event Selected()
    <NonSerialized()> Public Event StartCueEvent()
    <NonSerialized()> Public Event StopCueEvent(ByVal force As Boolean)

    ''' <summary>
    ''' A derived cue cannot raise the base class events itself; these raise them for it.
    ''' </summary>
    Protected Sub RaiseSelected()
        RaiseEvent Selected()
    End Sub

    Protected Sub RaiseStartCueEvent()
        RaiseEvent StartCueEvent()
    End Sub

    Protected Sub RaiseStopCueEvent(ByVal force As Boolean)
        RaiseEvent StopCueEvent(force)
    End Sub

    Private Sub RaiseStartTransportAction()
        RaiseEvent StartTransportAction()
    End Sub

    ''' <summary>
    ''' Runs the post action of a cue that has started. A Pause cue raises StartTransportAction
    ''' ActionDelay seconds later. A cue that is no longer running (a transport cue acts at once)
    ''' has ended too, so its end is processed.
    ''' </summary>
    Protected Sub ProcessAutoStart(ByVal cue As CueBase, ByVal IsRunning As Boolean)
        If cue.TransportAction = CueActions.Pause Then
            Task.Delay(TimeSpan.FromSeconds(cue.ActionDelay)).ContinueWith(Sub(t) cue.RaiseStartTransportAction())
        ElseIf Not IsRunning Then
            ProcessAutoFollow(cue, True)
        End If
    End Sub

    ''' <summary>
    ''' Runs the post action of a cue that has stopped: when it ended, a cue set to AdvanceAtEnd
    ''' raises StartTransportAction.
    ''' </summary>
    Protected Sub ProcessAutoFollow(ByVal cue As CueBase, ByVal Ended As Boolean)
        If Ended AndAlso cue.TransportAction = CueActions.AdvanceAtEnd Then
            cue.RaiseStartTransportAction()
        End If
    End Sub

    ''' <summary>
    ''' Swaps Standby and Cued. An Active cue is left alone.
    ''' </summary>
    Public Sub BumpStatus()
        If Status = CueStatus.Standby Then
            Status = CueStatus.Cued
        ElseIf Status = CueStatus.Cued Then
            Status = CueStatus.Standby
        End If
    End Sub

    Public Shared Operator >(ByVal x As CueBase, ByVal y As CueBase) As Boolean
        Return x.Number > y.Number
    End Operator

    Public Shared Operator <(ByVal x As CueBase, ByVal y As CueBase) As Boolean
        Return x.Number < y.Number
    End Operator

End Class
End Namespace
