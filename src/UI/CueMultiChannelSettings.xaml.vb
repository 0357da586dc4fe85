' A window with four checkboxes that choose which channels of an audio cue are enabled. The
' parameterless constructor creates a fresh Audio cue; the other constructor takes an existing cue
' and marks it as audio or transport. Checkboxes are filled from the cue's ChannelsList when it
' holds at least four entries; otherwise they come from the show file's channel settings that are
' both enabled and default. Save rebuilds ChannelsList from the checkboxes, while Cancel closes
' without touching the cue.
Imports System.ComponentModel
Imports System.Windows

Namespace UI
Public Class CueMultiChannelSettings
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ' Properties
    Public CueProperty As Cues.CueBase
    Public ReadOnly Property Cue() As Cues.CueBase
        Get
            Return CueProperty
        End Get
    End Property

    Private IsAudioCueProperty As Boolean = False
    ''' <summary>
    ''' IsAudioCue and IsTransportCue exclude each other. Setting one to True sets the other to
    ''' False, and the chain stops there because setting False clears nothing.
    ''' </summary>
    Public Property IsAudioCue() As Boolean
        Get
            Return IsAudioCueProperty
        End Get
        Set(e As Boolean)
            IsAudioCueProperty = e
            RaisePropertyChanged("IsAudioCue")
            If e Then IsTransportCue = False
        End Set
    End Property

    Private IsTransportCueProperty As Boolean = False
    Public Property IsTransportCue() As Boolean
        Get
            Return IsTransportCueProperty
        End Get
        Set(e As Boolean)
            IsTransportCueProperty = e
            RaisePropertyChanged("IsTransportCue")
            If e Then IsAudioCue = False
        End Set
    End Property

    ' New Cue
    Public Sub New()

        ' Actions
        InitializeComponent()

        ' Data
        ' A new cue gets a fresh Audio cue, while IsAudioCue stays False.
        CueProperty = New Cues.Audio
        RaisePropertyChanged("Cue")

    End Sub

    ' Decide, if there is an Audio Cue or a Transport Cue
    Public Sub New(Cue As Cues.CueBase)

        ' Actions
        InitializeComponent()

        ' Data
        Select Case Cue.GetType
            ' Select Case compares exact types, so a cue of any other type, including a subclass,
            ' leaves CueProperty as Nothing and both flags False. Save then closes without
            ' changes.
            Case GetType(Cues.Audio)
                CueProperty = Cue
                IsAudioCue = True
            Case GetType(Cues.Transport)
                CueProperty = Cue
                IsTransportCue = True
        End Select

        ' Set Checkboxes
        If IsAudioCue AndAlso CType(Cue, Cues.Audio).ChannelsList IsNot Nothing AndAlso CType(Cue, Cues.Audio).ChannelsList.Count >= 4 Then
            ' Entries 0 to 3 match the checkboxes in the same order that Save uses to rebuild the
            ' list.
            ce_01.IsChecked = CType(CueProperty, Cues.Audio).ChannelsList(0).IsEnabled
            ce_23.IsChecked = CType(CueProperty, Cues.Audio).ChannelsList(1).IsEnabled
            ce_45.IsChecked = CType(CueProperty, Cues.Audio).ChannelsList(2).IsEnabled
            ce_67.IsChecked = CType(CueProperty, Cues.Audio).ChannelsList(3).IsEnabled

        Else
            ' This branch runs for transport cues, audio cues with no list, and audio cues with
            ' fewer than four entries. A checkbox whose show-file setting is not both enabled and
            ' default keeps its markup state.
            If My.Application.Show.ShowFile.Channel01Settings.IsEnabled AndAlso My.Application.Show.ShowFile.Channel01Settings.IsDefault Then ce_01.IsChecked = True
            If My.Application.Show.ShowFile.Channel23Settings.IsEnabled AndAlso My.Application.Show.ShowFile.Channel23Settings.IsDefault Then ce_23.IsChecked = True
            If My.Application.Show.ShowFile.Channel45Settings.IsEnabled AndAlso My.Application.Show.ShowFile.Channel45Settings.IsDefault Then ce_45.IsChecked = True
            If My.Application.Show.ShowFile.Channel67Settings.IsEnabled AndAlso My.Application.Show.ShowFile.Channel67Settings.IsDefault Then ce_67.IsChecked = True
        End If

    End Sub

    ''' <summary>
    ''' Edits reach the cue only in Save, so closing here discards them.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click

        Me.Close()

    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click

        ' Only an audio cue has channels; any other cue is closed unchanged.
        If Not TypeOf CueProperty Is Cues.Audio Then
            Me.Close()
            Exit Sub
        End If

        ' A new list replaces the old one rather than changing it in place, so exactly four
        ' entries result.
        CType(CueProperty, Cues.Audio).ChannelsList = new List(of Audio.Devices.DeviceChannel)

        Dim Channel0 As New Audio.Devices.DeviceChannel(0, Audio.Devices.DeviceChannelType.Stereo, False)
        Channel0.IsEnabled = ce_01.IsChecked
        CType(CueProperty, Cues.Audio).ChannelsList.Add(Channel0)

        Dim Channel1 As New Audio.Devices.DeviceChannel(1, Audio.Devices.DeviceChannelType.Stereo, False)
        Channel1.IsEnabled = ce_23.IsChecked
        CType(CueProperty, Cues.Audio).ChannelsList.Add(Channel1)

        Dim Channel2 As New Audio.Devices.DeviceChannel(2, Audio.Devices.DeviceChannelType.Stereo, False)
        Channel2.IsEnabled = ce_45.IsChecked
        CType(CueProperty, Cues.Audio).ChannelsList.Add(Channel2)

        Dim Channel3 As New Audio.Devices.DeviceChannel(3, Audio.Devices.DeviceChannelType.Stereo, False)
        Channel3.IsEnabled = ce_67.IsChecked
        CType(CueProperty, Cues.Audio).ChannelsList.Add(Channel3)

        ' When nothing is checked the list is stored as Nothing. Reopening that cue then falls
        ' back to the show-file defaults instead of four unchecked boxes.
        If Not Channel0.IsEnabled AndAlso Not Channel1.IsEnabled AndAlso Not Channel2.IsEnabled AndAlso Not Channel3.IsEnabled Then _
            CType(CueProperty, Cues.Audio).ChannelsList = Nothing

        Me.Close()

    End Sub

End Class
End Namespace
