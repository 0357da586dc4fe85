' A window for one cue that records whether the cue is an Audio or a Transport cue in two flags
' and, for Audio cues, shows four channel check boxes. The constructors set the cue and its flag,
' then copy the channel states into the boxes. Save rebuilds the channel list from the boxes,
' while Cancel closes without writing them.
Imports System.Windows
Imports Q2Q.Audio.Devices

Namespace Cues
''' <summary>
''' Interaction logic for CueDetails.xaml
''' </summary>
Partial Public Class CueDetails : Inherits System.Windows.Window
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Bindings on the named property refresh when this event fires.
    ''' </summary>
    Private Sub RaisePropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub
    Public CueProperty As Cues.CueBase
    Public ReadOnly Property Cue As CueBase
        Get
            Return CueProperty
        End Get
    End Property
    Private IsAudioCueProperty As Boolean = False
    Public Property IsAudioCue As Boolean
        Get
            Return IsAudioCueProperty
        End Get
        Set(value As Boolean)
            IsAudioCueProperty = value
            RaisePropertyChanged("IsAudioCue")
            ' Setting one flag True clears the other, so at most one is True. Setting False clears
            ' nothing, so both can be False. The recursion stops because the cleared flag's setter
            ' receives False.
            If value = True Then IsTransportCue = False
        End Set
    End Property
    Private IsTransportCueProperty As Boolean = False
    Public Property IsTransportCue As Boolean
        Get
            Return IsTransportCueProperty
        End Get
        Set(value As Boolean)
            IsTransportCueProperty = value
            RaisePropertyChanged("IsTransportCue")
            If value = True Then IsAudioCue = False
        End Set
    End Property
    Public Sub New()
        InitializeComponent()
        CueProperty = New Audio
        IsAudioCue = True
        ' Cue has no setter, so this call tells bindings that the new cue is in place.
        RaisePropertyChanged("Cue")
    End Sub
    Public Sub New(ByVal Cue As CueBase)
        InitializeComponent()
        Dim CueType As System.Type = Cue.GetType
        CueProperty = Cue
        ' Types are compared exactly, so a subclass of Audio or Transport leaves both flags False.
        If CueType = GetType(Audio) Then
            IsAudioCue = True
        ElseIf CueType = GetType(Transport) Then
            IsTransportCue = True
        End If
        ' Only an Audio cue has channels.
        If IsAudioCue AndAlso CType(Cue, Audio).ChannelsList IsNot Nothing Then
            ' Indexes 0 to 3 require a list of at least four channels, and each box pairs with one
            ' index.
            Channel01IsEnabled.IsChecked = CType(CueProperty, Audio).ChannelsList(0).IsEnabled
            Channel23IsEnabled.IsChecked = CType(CueProperty, Audio).ChannelsList(1).IsEnabled
            Channel45IsEnabled.IsChecked = CType(CueProperty, Audio).ChannelsList(2).IsEnabled
            Channel67IsEnabled.IsChecked = CType(CueProperty, Audio).ChannelsList(3).IsEnabled
        End If
    End Sub
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        If Not IsAudioCue Then
            ' Only an Audio cue has channels to write back.
            Me.Close()
            Exit Sub
        End If
        ' The old list is replaced rather than edited, so any channel beyond the fourth is
        ' dropped. Channels 0 to 3 are each rebuilt as stereo with the matching box's state.
        CType(CueProperty, Audio).ChannelsList = New List(Of DeviceChannel)
        Dim Ch01 As New DeviceChannel(0, DeviceChannelType.Stereo, False)
        Ch01.IsEnabled = Channel01IsEnabled.IsChecked
        CType(CueProperty, Audio).ChannelsList.Add(Ch01)
        Dim Ch23 As New DeviceChannel(1, DeviceChannelType.Stereo, False)
        Ch23.IsEnabled = Channel23IsEnabled.IsChecked
        CType(CueProperty, Audio).ChannelsList.Add(Ch23)
        Dim Ch45 As New DeviceChannel(2, DeviceChannelType.Stereo, False)
        Ch45.IsEnabled = Channel45IsEnabled.IsChecked
        CType(CueProperty, Audio).ChannelsList.Add(Ch45)
        Dim Ch67 As New DeviceChannel(3, DeviceChannelType.Stereo, False)
        Ch67.IsEnabled = Channel67IsEnabled.IsChecked
        CType(CueProperty, Audio).ChannelsList.Add(Ch67)
        Me.Close()
    End Sub
End Class
End Namespace
