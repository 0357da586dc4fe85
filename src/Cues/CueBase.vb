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
    Public MustOverride Sub [Stop](Optional Bool As Boolean = True)


    ''' <summary>
    ''' Compares objects that aren't sortable by their number, like those with -1 as their number.
    ''' </summary>
    ''' <param name="x"> One of the objects being compared.</param>
    ''' <param name="y">One of the objects being compared.</param>
    ''' <returns></returns>
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        If (TryCast(x, CueBase)).Number >= 0 Then
            Return -(If(Object.Equals((DirectCast(x, CueBase)).Number, (DirectCast(y, CueBase)).Number), 1, 0))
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
    ''' The default comes from settings when the cue is constructed. Transport shadows this property
    ''' with its own default.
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


End Class
End Namespace
