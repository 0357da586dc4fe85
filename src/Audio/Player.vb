Imports NAudio.Wave
Imports Q2Q.Audio.Helpers
Imports System.Timers
Imports System.ComponentModel
Imports System.Windows

Namespace Audio
''' <summary>
''' Plays one cue file. LooperStream feeds WaveChannel32 for volume and pan, that stream is mixed
''' with a silence source into eight output channels, and the result plays through WASAPI.
''' Playback-state checks look at WavePlayer first and fall back to WasapiOutput.
''' </summary>
Public Class Player
    Inherits DependencyObject
    Implements INotifyPropertyChanged, IDisposable

    'The centralized player for playing back audio on show cues
    'Relies heavily on the NAudio library

#Region "Player Properties"

#Region "Property Change Notification"

    'Notify classes bound to this one that the value of a property has changed
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Callers pass property names as plain strings, so a renamed property needs its string changed
    ''' too, or bound controls stop refreshing.
    ''' </summary>
    Private Sub RaisePropertyChanged(ByVal PropertyName As String)
        'Raises the event which triggers the WPF binding to the property referenced by PropertyName represents
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub

#End Region

#Region "Cue File Info Properties"

#Region "Playback Devices and Buffers"

    'Wave output device used for playback
    Private WithEvents WavePlayerProperty As NAudio.Wave.WaveOutEvent

    'WASAPI output that plays the final stream through the selected sound card
    Private WithEvents WasapiOutputProperty As NAudio.Wave.WasapiOut

    'Silence provider
    Private SilenceProperty As SilenceWaveProvider

    'Create a MultiplexingWaveProvider to combine the cue audio and the silence into one stream
    Private MultiplexProperty As NAudio.Wave.MultiplexingWaveProvider

    'Handles volume and panning of the WAV data
    Private WaveControllerProperty As WaveChannel32

    'Make sure we can loop playback correctly
    Private WithEvents ReaderProperty As LooperStream = Nothing

#End Region

    'Accessor to the audio file that we played back last
    Private Property PreviousFile As String = ""

    'Easy accessor to the saved show fade in time
    Private FadeInDurationStatic As String = "FadeInDuration"
    'Fade duration variable
    Private FadeInDurationProperty As Double = 0.0

    'Easy accessor to the saved show fade out time
    Private FadeOutDurationStatic As String = "FadeOutDuration"
    'Fade duration variable
    Private FadeOutDurationProperty As Double = 0.0

    'Easy accessor to save the current volume of the cue
    Private VolumeProperty As Single = 0.5
    'Easy accessor to save the volume level to reach if fading in
    Private TargetVolumeProperty As Single = 0.5
    'Easy accessor to save the current pan position of the cue
    Private PanProperty As Single = 0

    'Easy accessor to stock if looping is enabled in the settings, and automatically enable it when we open a cue so we can properly enable/disable looping on a cue-by-cue basis
    Private EnableLoopProperty As Boolean = True
    'Flag to prevent a weird thing where the player will restart playing just before stopping, in the event we disable looping (yeah, a race condition)
    Private PreventLoop As Boolean = False

    'Easy variable to store the channel configuration of the audio device selected in settings
    Private ChannelsListProperty As List(Of Devices.DeviceChannel)

#End Region

#Region "Events"

    'Notify on when playback is stopped
    Event PlaybackStopped(ByVal sender As Object, ByVal e As RoutedEventArgs)

    'Make sure playback time is always up to date
    Event TimeUpdated(ByVal sender As Object, ByVal e As TimeUpdatedEventArgs)

#End Region

#Region "Fade Interval and Fading Bools"

    'This class handles the fade-in and out, so we don't need to use a storyboard
    Private FadeInStep As Double
    ''' <summary>
    ''' Each step is the volume change applied on every 100 ms timer tick, computed once when a fade
    ''' starts.
    ''' </summary>
    Private FadeOutStep As Double

    'Track when fade events are happening
    Private IsFadingIn As Boolean = False
    ''' <summary>
    ''' FadeOut clears IsFadingIn, which stops a running fade-in at its next tick. IsFadingOut keeps
    ''' Reader_DoRead from starting a second fade-out.
    ''' </summary>
    Private IsFadingOut As Boolean = False

#End Region

#Region "Dependency Properties"

    'Dependency property related to File property. Will allow WPFControls to detect file changes and update directly here
    Public Shared ReadOnly FileProperty As DependencyProperty = DependencyProperty.Register(NameOf(File), GetType(String), GetType(Player), New PropertyMetadata(Nothing))

#Region "Playback Flags"

    Public ReadOnly Property IsPlaying As Boolean
        'Tell whether playback has started or not
        Get
            If WavePlayer IsNot Nothing Then
                If WavePlayer IsNot Nothing AndAlso WavePlayer.PlaybackState = PlaybackState.Playing Then
                    Return True
                Else
                    Return False
                End If
            ElseIf WasapiOutput IsNot Nothing Then
                If WasapiOutput IsNot Nothing AndAlso WasapiOutput.PlaybackState = PlaybackState.Playing Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property IsStopped As Boolean
        'Tell whether playback has stopped or not. Primarily used to check to determine if fade in should trigger
        Get
            If WavePlayer IsNot Nothing Then
                If WavePlayer IsNot Nothing AndAlso WavePlayer.PlaybackState = PlaybackState.Stopped Then
                    Return True
                Else
                    Return False
                End If
            ElseIf WasapiOutput IsNot Nothing Then
                If WasapiOutput IsNot Nothing AndAlso WasapiOutput.PlaybackState = PlaybackState.Stopped Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' No output has been created yet, so the player counts as stopped rather than
                ' paused or playing.
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property IsPaused As Boolean
        'Tell whether playback is paused or not
        Get
            If WavePlayer IsNot Nothing Then
                If WavePlayer IsNot Nothing AndAlso WavePlayer.PlaybackState = PlaybackState.Paused Then
                    Return True
                Else
                    Return False
                End If
            ElseIf WasapiOutput IsNot Nothing Then
                If WasapiOutput IsNot Nothing AndAlso WasapiOutput.PlaybackState = PlaybackState.Paused Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#End Region

#End Region

#Region "Player Accessors"

    'Helper method to declare the accessor to be used in the rest of the file
    Private Property WavePlayer As NAudio.Wave.WaveOutEvent
        Get
            Try
                Return WavePlayerProperty
            Catch
                Return Nothing
            End Try
        End Get
        Set(value As NAudio.Wave.WaveOutEvent)
            WavePlayerProperty = value
            RaisePropertyChanged("WavePlayer")
        End Set
    End Property

    'Helper method to declare the accessor to be used in the rest of the file
    Private Property WasapiOutput As WasapiOut
        Get
            Return WasapiOutputProperty
        End Get
        Set(value As WasapiOut)
            WasapiOutputProperty = value
            RaisePropertyChanged("WasapiOutput")
        End Set
    End Property

    Private Property Silence As SilenceWaveProvider
        Get
            Return SilenceProperty
        End Get
        Set(value As SilenceWaveProvider)
            SilenceProperty = value
            RaisePropertyChanged("Silence")
        End Set
    End Property

    Private Property Multiplex As MultiplexingWaveProvider
        Get
            Return MultiplexProperty
        End Get
        Set(value As MultiplexingWaveProvider)
            MultiplexProperty = value
            RaisePropertyChanged("Multiplex")
        End Set
    End Property

    'Handles playing the WAV file
    Private Property WaveController As WaveChannel32
        Get
            Return WaveControllerProperty
        End Get
        Set(value As WaveChannel32)
            WaveControllerProperty = value
            RaisePropertyChanged("WaveController")
        End Set
    End Property

    'Loops the WAV file
    Private Property Reader As LooperStream
        Get
            Return ReaderProperty
        End Get
        Set(value As LooperStream)
            ReaderProperty = value
            RaisePropertyChanged("Reader")
        End Set
    End Property

#Region "Player Variables"

    'Accessor for the path to the media to play as a source
    Public Property File As String
        Get
            Return GetValue(FileProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FileProperty, value)
        End Set
    End Property

    Public Property FadeInDuration As Double
        'Accessor for the length of time to spend fading in
        Get
            Return FadeInDurationProperty
        End Get
        Set(ByVal value As Double)
            FadeInDurationProperty = value
            RaisePropertyChanged(FadeInDurationStatic)
        End Set
    End Property

    Public Property FadeOutDuration As Double
        'Accessor for the length of time to spend fading out
        Get
            Return FadeOutDurationProperty
        End Get
        Set(ByVal value As Double)
            FadeOutDurationProperty = value
            RaisePropertyChanged(FadeOutDurationStatic)
        End Set
    End Property

    Private Property Volume As Single
        'Accessor for the Volume level to play at if the fade-in completes successfully
        Get
            Return VolumeProperty
        End Get
        Set(ByVal value As Single)
            ' Clamped to 0 to 1, so 1.3 becomes 1. The clamped value also goes to a live
            ' WaveController so changes apply during playback.
            If value > 1 Then
                value = 1
            ElseIf value < 0 Then
                value = 0
            End If
            VolumeProperty = value
            RaisePropertyChanged("Volume")
            If WaveController IsNot Nothing Then
                WaveController.Volume = value
            End If
        End Set
    End Property

    Public Property TargetVolume As Single
        'Control from NAudio for how loud playback should be
        Get
            Return TargetVolumeProperty
        End Get
        Set(ByVal value As Single)
            ' The target is stored as given, and the live level is set through Volume, which does
            ' the clamping.
            TargetVolumeProperty = value
            RaisePropertyChanged("TargetVolume")
            Volume = value
        End Set
    End Property

    Public Property Pan As Single
        'Control from NAudio for how far left or right the audio is played
        Get
            Return PanProperty
        End Get
        Set(ByVal value As Single)
            ' Clamped to -1 (full left) through 1 (full right).
            If value > 1 Then
                value = 1
            ElseIf value < -1 Then
                value = -1
            End If
            PanProperty = value
            RaisePropertyChanged("Pan")
            If WaveController IsNot Nothing Then
                WaveController.Pan = value
            End If
        End Set
    End Property

    Public Property EnableLoop As Boolean
        'Control from NAudio for whether or not the cue should repeat indefinitely
        Get
            Return EnableLoopProperty
        End Get
        Set(ByVal value As Boolean)
            ' Applied to an open reader at once. Play also copies it onto each new reader.
            EnableLoopProperty = value
            If Reader IsNot Nothing Then
                Reader.EnableLooping = value
            End If
            RaisePropertyChanged("Loop")
        End Set
    End Property

#End Region

#End Region

#Region "Device Info"

    Public Property ChannelsList As List(Of Devices.DeviceChannel)
        'Control to set the channel list based on the selected sound device
        Get
            Return ChannelsListProperty
        End Get
        Set(ByVal value As List(Of Devices.DeviceChannel))
            ' Only read when Play builds a new chain, so changing it during a cue does not reroute
            ' the audio.
            ChannelsListProperty = value
            RaisePropertyChanged("ChannelsList")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The file is set here so the player is ready for Play without another call.
    ''' </summary>
    Public Sub New(ByVal FileToPlay As String)

        'Set the cue file based on what's passed from when the player is created. Avoids a lot of extra code elsewhere
        File = FileToPlay

    End Sub

#Region "Playback Controls"

    ''' <summary>
    ''' While paused, Play resumes in place. While stopped on the same file, it reuses the existing
    ''' chain. A different file rebuilds everything. An empty File only logs a message and returns.
    ''' </summary>
    Public Sub Play(Optional ByVal UseFade As Boolean = True)
        'Plays back the audio behind the cue. Manages flag setting and the playback status flags

        If File Is Nothing OrElse File = "" Then
            My.Application.Show.Console.SendMessage("A Cue Attempted to Play with an Invalid File or URL", True)
            Exit Sub
        End If

        ' This stays Stopped when no output exists, which sends the first call down the build
        ' path.
        Dim CurrentPlaybackState As PlaybackState = PlaybackState.Stopped

        If WavePlayer IsNot Nothing Then
            'Check if the sound is playing already
            CurrentPlaybackState = WavePlayer.PlaybackState
        ElseIf WasapiOutput IsNot Nothing Then
            'Check if the sound is playing already
            CurrentPlaybackState = WasapiOutput.PlaybackState
        End If

        ' Resuming from pause must skip the rebuild so playback continues from the paused
        ' position.
        If CurrentPlaybackState <> PlaybackState.Paused Then

            'If there's a previous file, fully release it since we're playing a different one
            If PreviousFile IsNot Nothing AndAlso PreviousFile <> "" AndAlso PreviousFile <> File Then
                ' Only a change of file drops the output and the reader. Replaying the same file
                ' keeps the reader and the chain built around it. The old output is taken off its
                ' handler before it stops, so its stop is not reported for the new file.
                If WasapiOutput IsNot Nothing Then
                    Dim OldOutput As WasapiOut = WasapiOutput
                    WasapiOutput = Nothing
                    OldOutput.Dispose()
                End If
                ' A file that failed to open, or a disposed player, leaves no reader.
                If Reader IsNot Nothing Then
                    Reader.Dispose()
                End If
                Reader = Nothing
            End If

            If Reader Is Nothing Then
                'Prepare the playback codec
                Try
                    'Use the MediaFoundationReader reader for MP3 and WMA support
                    ' If the file cannot be opened, Play ends here and raises PlaybackStopped so
                    ' listeners treat the cue as finished.
                    Reader = New LooperStream(File)
                Catch
                    My.Application.Show.Console.SendMessage("There was an error prepping an audio cue for playback!", True)
                    RaiseEvent PlaybackStopped(Me, New RoutedEventArgs())
                    Exit Sub
                End Try

                'Update the to-be-played file
                PreviousFile = File

                'Initial property set. The binding will mention changing the property again later.
                'Also, setting it now syncs up the property with the value assigned in GUI
                If EnableLoop = True Then
                    ' Looping is only switched on here. When EnableLoop is False, the reader's own
                    ' setting is left untouched.
                    Reader.EnableLooping = True
                End If

                'Process the codec to it's a format we can understand
                WaveController = New WaveChannel32(Reader, TargetVolume, Pan)
                ' Without padding, WaveChannel32 stops returning data at the end of the file
                ' instead of producing endless silence.
                WaveController.PadWithZeroes = False

                ' Mono 32-bit silence at the cue's sample rate, so it matches the WaveChannel32
                ' stream inside the multiplexer.
                Silence = New SilenceWaveProvider(Reader.WaveFormat.SampleRate)

                'Setup our multiplexer to hold the audio (2 channels) and the SilenceWaveProvider, on 8 output channels
                Multiplex = New NAudio.Wave.MultiplexingWaveProvider(New IWaveProvider() {WaveController, Silence}, 8)

                'Connect the processed and streaming audio to the actual device
                If ChannelsList IsNot Nothing Then
                    ' Inputs 0 and 1 are the cue's left and right, and input 2 is the silence.
                    ' Device channel IDs 0 to 3 select output pairs 0/1, 2/3, 4/5 and 6/7, and
                    ' other IDs are ignored. A pair carries the cue only when both the device
                    ' channel and the show's matching pair setting are enabled; otherwise both
                    ' outputs get silence.
                    For Each channel As Audio.Devices.DeviceChannel In ChannelsList
                        'Check if we even need to bother with this channel pair
                        If channel.ChannelID = 0 Then
                            'If the current selected channel is the one we're targeting
                            If channel.IsEnabled = True Then
                                If My.Application.Show.ShowFile.Channel01Settings.IsEnabled = True Then
                                    Multiplex.ConnectInputToOutput(0, 0)
                                    Multiplex.ConnectInputToOutput(1, 1)
                                Else
                                    'Move the audio around if not
                                    Multiplex.ConnectInputToOutput(2, 0)
                                    Multiplex.ConnectInputToOutput(2, 1)
                                End If
                            Else
                                'Move the audio around if not
                                Multiplex.ConnectInputToOutput(2, 0)
                                Multiplex.ConnectInputToOutput(2, 1)
                            End If
                        ElseIf channel.ChannelID = 1 Then
                            'If the current selected channel is the one we're targeting
                            If channel.IsEnabled = True Then
                                If My.Application.Show.ShowFile.Channel23Settings.IsEnabled = True Then
                                    Multiplex.ConnectInputToOutput(0, 2)
                                    Multiplex.ConnectInputToOutput(1, 3)
                                Else
                                    'Move the audio around if not
                                    Multiplex.ConnectInputToOutput(2, 2)
                                    Multiplex.ConnectInputToOutput(2, 3)
                                End If
                            Else
                                'Move the audio around if not
                                Multiplex.ConnectInputToOutput(2, 2)
                                Multiplex.ConnectInputToOutput(2, 3)
                            End If
                        ElseIf channel.ChannelID = 2 Then
                            'If the current selected channel is the one we're targeting
                            If channel.IsEnabled = True Then
                                If My.Application.Show.ShowFile.Channel45Settings.IsEnabled = True Then
                                    Multiplex.ConnectInputToOutput(0, 4)
                                    Multiplex.ConnectInputToOutput(1, 5)
                                Else
                                    'Move the audio around if not
                                    Multiplex.ConnectInputToOutput(2, 4)
                                    Multiplex.ConnectInputToOutput(2, 5)
                                End If
                            Else
                                'Move the audio around if not
                                Multiplex.ConnectInputToOutput(2, 4)
                                Multiplex.ConnectInputToOutput(2, 5)
                            End If
                        ElseIf channel.ChannelID = 3 Then
                            'If the current selected channel is the one we're targeting
                            If channel.IsEnabled = True Then
                                If My.Application.Show.ShowFile.Channel67Settings.IsEnabled = True Then
                                    Multiplex.ConnectInputToOutput(0, 6)
                                    Multiplex.ConnectInputToOutput(1, 7)
                                Else
                                    'Move the audio around if not
                                    Multiplex.ConnectInputToOutput(2, 6)
                                    Multiplex.ConnectInputToOutput(2, 7)
                                End If
                            Else
                                'Move the audio around if not
                                Multiplex.ConnectInputToOutput(2, 6)
                                Multiplex.ConnectInputToOutput(2, 7)
                            End If
                        End If
                    Next
                Else
                    'Connect the selected channel(s) if there's no sound device currently selected (will play on Default interface)
                    With My.Application.Show.ShowFile
                        ' Without a device channel list, a pair is connected only when its show
                        ' setting is both enabled and marked default. Pairs skipped here keep the
                        ' multiplexer's initial mapping.
                        If .Channel01Settings.IsEnabled = True Then
                            If .Channel01Settings.IsDefault = True Then
                                Multiplex.ConnectInputToOutput(0, 0)
                                Multiplex.ConnectInputToOutput(1, 1)
                            End If
                        End If
                        If .Channel23Settings.IsEnabled = True Then
                            If .Channel23Settings.IsDefault = True Then
                                Multiplex.ConnectInputToOutput(0, 2)
                                Multiplex.ConnectInputToOutput(1, 3)
                            End If
                        End If
                        If .Channel45Settings.IsEnabled = True Then
                            If .Channel45Settings.IsDefault = True Then
                                Multiplex.ConnectInputToOutput(0, 4)
                                Multiplex.ConnectInputToOutput(1, 5)
                            End If
                        End If
                        If .Channel67Settings.IsEnabled = True Then
                            If .Channel67Settings.IsDefault = True Then
                                Multiplex.ConnectInputToOutput(0, 6)
                                Multiplex.ConnectInputToOutput(1, 7)
                            End If
                        End If
                    End With
                End If

                'Initialize the playback engine
                WasapiOutput = New NAudio.Wave.WasapiOut(NAudio.CoreAudioApi.AudioClientShareMode.Shared, 250)

                Try
                    ' With no fade-in time, or with UseFade False, the cue starts straight at
                    ' TargetVolume, which WaveChannel32 received at construction.
                    If FadeInDuration > 0 Then
                        If UseFade = True Then
                            'Prepare a silent lead-in before enabling sound if we're going to fade in
                            WaveController.Volume = 0
                            ' Volume is zeroed before Init so the first buffers the device pulls
                            ' are already silent and the fade starts from nothing.
                            WasapiOutput.Init(Multiplex)
                            FadeIn()
                        Else
                            'Enable Sound!
                            WasapiOutput.Init(Multiplex)
                        End If
                    Else
                        'Enable Sound!
                        WasapiOutput.Init(Multiplex)
                    End If
                Catch
                    My.Application.Show.Console.SendMessage("There was a problem initializing audio playback!", True)
                    ' The reader is dropped so the next Play builds the chain again.
                    Reader.Dispose()
                    Reader = Nothing
                    RaiseEvent PlaybackStopped(Me, New RoutedEventArgs())
                    Exit Sub
                End Try
            End If

        End If

        ' Every path reaches this point: resume from pause, replay of an existing chain, or a
        ' freshly built chain.
        WasapiOutput.Play()

        'Update the status flags in GUI binding
        RaisePropertyChanged("IsPlaying")
        RaisePropertyChanged("IsStopped")
        RaisePropertyChanged("IsPaused")

        My.Application.Show.Console.SendMessage("Audio cue playback was started.", True)

    End Sub

    ''' <summary>
    ''' With a fade-out time and UseFade, the cue fades to silence before stopping; otherwise it
    ''' stops at once.
    ''' </summary>
    Public Sub [Stop](Optional UseFade As Boolean = True)
        'Stop audio playback. If the cue was set to fade out, it will. Manages the playback status flags

        'Prevent cue looping from throwing us into an Out of Memory exception (rare race condition, since we manipulate Position via LooperStream)
        PreventLoop = True

        'Fade Out and/or gracefully stop playback
        If WavePlayer IsNot Nothing Then
            ' PreventLoop, set above, makes the end of this fade stop the cue instead of fading
            ' back in for another loop.
            If FadeOutDuration > 0 AndAlso UseFade <> False Then
                FadeOut()
            Else
                WavePlayer.Stop()
                RaisePropertyChanged("IsPlaying")
                RaisePropertyChanged("IsStopped")
                RaisePropertyChanged("IsPaused")
            End If
        ElseIf WasapiOutput IsNot Nothing Then

            If FadeOutDuration > 0 AndAlso UseFade <> False Then
                FadeOut()
            Else
                FakeStop()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The silence source and the output device are both stopped, so the cue input no longer
    ''' plays. PlaybackStopped is raised at once rather than waiting for the device. PreventLoop is
    ''' only reset by the output's own PlaybackStopped handlers.
    ''' </summary>
    Public Sub FakeStop()
        'Stop playback by stopping the playback of silence. Hooks into events fired on stopping playback in other code

        'Stop the silence provider
        Silence.Stop()

        'Stop the output, which still reads the cue input
        WasapiOutput.Stop()

        'Triggering the event to formally state we're done playing through the active player codec
        RaiseEvent PlaybackStopped(Me, New RoutedEventArgs())

    End Sub

    ''' <summary>
    ''' The whole chain is kept, so the next Play sees the Paused state and resumes instead of
    ''' rebuilding.
    ''' </summary>
    Public Sub Pause()
        'Pause playback of a cue with currently active audio

        If WavePlayer IsNot Nothing Then

            WavePlayer.Pause()

            'Update the status flags in GUI binding
            RaisePropertyChanged("IsPlaying")
            RaisePropertyChanged("IsStopped")
            RaisePropertyChanged("IsPaused")

        ElseIf WasapiOutput IsNot Nothing Then

            WasapiOutput.Pause()

            'Update the status flags in GUI binding
            RaisePropertyChanged("IsPlaying")
            RaisePropertyChanged("IsStopped")
            RaisePropertyChanged("IsPaused")

        End If
    End Sub

#End Region

#Region "Clean-up Code"

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Only managed cleanup is done, so nothing runs when disposing is False. WaveController is
    ''' released before the Reader it reads from.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not WaveController Is Nothing Then
                WaveController.Dispose()
                WaveController = Nothing
            End If

            If Not WavePlayer Is Nothing Then
                WavePlayer.Dispose()
                RaisePropertyChanged("IsPlaying")
                RaisePropertyChanged("IsStopped")
                RaisePropertyChanged("IsPaused")
                WavePlayer = Nothing
            End If

            If Not WasapiOutput Is Nothing Then
                WasapiOutput.Dispose()
                WasapiOutput = Nothing
                Silence = Nothing
                Multiplex = Nothing
                RaisePropertyChanged("IsPlaying")
                RaisePropertyChanged("IsStopped")
                RaisePropertyChanged("IsPaused")
            End If

            If Not Reader Is Nothing Then
                Reader.Dispose()
                Reader = Nothing
            End If

        End If
    End Sub

#End Region

#Region "Playback Events and Sub Routines"

    ''' <summary>
    ''' e.Exception is set when the device stopped because of an error. Clearing PreventLoop lets
    ''' the next playback loop and fade normally.
    ''' </summary>
    Private Sub WavePlayer_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles WavePlayerProperty.PlaybackStopped
        'Trigger when playback is stopped (gracefully or not)

        'Send the exception message from NAudio
        If e.Exception IsNot Nothing Then
            My.Application.Show.Console.SendMessage(e.Exception.Message, True)
        End If

        'Stop preventing cue looping to avoid breaking fade out/stop functionality
        PreventLoop = False

        'Triggering the event to formally state we're done playing through the active player codec
        RaisePropertyChanged("IsPlaying")
        RaisePropertyChanged("IsStopped")
        RaiseEvent PlaybackStopped(Me, New RoutedEventArgs())

        My.Application.Show.Console.SendMessage("Audio cue playback was stopped.", True)
    End Sub

    ''' <summary>
    ''' e.Exception is set when the device stopped because of an error. Clearing PreventLoop lets
    ''' the next playback loop and fade normally.
    ''' </summary>
    Private Sub WasapiOutput_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles WasapiOutputProperty.PlaybackStopped
        'Trigger when playback is stopped (gracefully or not)

        'Send the exception message from NAudio
        If e.Exception IsNot Nothing Then
            My.Application.Show.Console.SendMessage(e.Exception.Message, True)
        End If

        'Stop preventing cue looping to avoid breaking fade out/stop functionality
        PreventLoop = False

        'Triggering the event to formally state we're done playing through the active player codec
        RaisePropertyChanged("IsPlaying")
        RaisePropertyChanged("IsStopped")
        RaiseEvent PlaybackStopped(Me, New RoutedEventArgs())

        My.Application.Show.Console.SendMessage("Audio cue playback was stopped.", True)
    End Sub

    ''' <summary>
    ''' Raised by LooperStream as audio is read, so TimeUpdated fires at the read rate rather than
    ''' on a fixed clock. A 60 s file with a 3 s FadeOutDuration starts fading at 57 s; with a zero
    ''' duration the fade triggers only once nothing is left. Hours leaves out whole days, so 25
    ''' hours shows as 01.
    ''' </summary>
    Private Sub Reader_DoRead(sender As Object, e As EventArgs) Handles ReaderProperty.DoRead
        'Fires when it's processing the audio stream from the file to an actual audio stream

        Dim TimeLeft As TimeSpan = Reader.TotalTime - Reader.CurrentTime

        'Perform the simulated fade-out and/or loop if near the end, provided enough fade time is available
        If TimeLeft.TotalSeconds <= FadeOutDuration AndAlso IsFadingOut = False Then
            FadeOut()
        End If

        'Update the scrubber
        RaiseEvent TimeUpdated(Me, New TimeUpdatedEventArgs(TimeLeft.Hours.ToString("D2") & ":" & TimeLeft.Minutes.ToString("D2") & ":" & TimeLeft.Seconds.ToString("D2")))

    End Sub

#End Region

#Region "Fade Effect Logic"

    ''' <summary>
    ''' FadeInDuration is in seconds and the timer ticks every 100 ms, hence the division by 10.
    ''' TargetVolume 0.5 over 2 s gives 0.025 per tick for 20 ticks. Every caller checks
    ''' FadeInDuration above zero first. IsFadingIn is cleared when the fade completes, or by
    ''' FadeOut.
    ''' </summary>
    Private Sub FadeIn()
        'Slightly change the volume over time until it's at a certain level
        If IsFadingIn = False Then
            'Set how much the volume should increment within a set interval
            FadeInStep = TargetVolume / FadeInDuration / 10

            'Create a new timer with a tenth-second interval
            Dim FadeTimer As New System.Timers.Timer(100)

            'Run the DoFade sub at each tick of FadeTimer
            AddHandler FadeTimer.Elapsed, AddressOf DoFadeInStep

            'Set the fading in flag
            IsFadingIn = True

            'Start fading the volume in
            FadeTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread when no SynchronizingObject is
    ''' set. A cleared IsFadingIn stops the timer without changing the volume.
    ''' </summary>
    Private Sub DoFadeInStep(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        'Runs the actual fade step
        If IsFadingIn = False Then
            'Stop the invisible timer
            DirectCast(sender, Timer).Stop()

            'Remove the fade event from the timer
            RemoveHandler DirectCast(sender, Timer).Elapsed, AddressOf DoFadeInStep
        Else
            WaveController.Volume += FadeInStep
            If WaveController.Volume >= TargetVolume Then
                'Stop the invisible timer
                DirectCast(sender, Timer).Stop()

                'Remove the fade event from the timer
                RemoveHandler DirectCast(sender, Timer).Elapsed, AddressOf DoFadeInStep

                'Update the fade flag, so the next cue can fade in
                IsFadingIn = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' When less time remains than FadeOutDuration, the fade is shortened so volume reaches zero
    ''' about when the file ends. Volume 0.5, a 4 s fade and 10 s left gives 0.0125 per tick over 40
    ''' ticks; with only 2 s left it gives 0.025 per tick over 20.
    ''' </summary>
    Private Sub FadeOut()
        'Slightly change the volume over time. Actually stop playback if it's reached 0

        If IsFadingOut = False Then

            'Figure out how long is left to play
            Dim TimeLeft As TimeSpan = WaveController.TotalTime - WaveController.CurrentTime
            ' CInt rounds to the nearest whole second, with halves going to the even number.
            Dim SecondsLeft = CInt(TimeLeft.TotalSeconds)

            'Set how much the volume should decrement within a set interval
            'Fade steps should end based on how much time is left of the file, if not the entire duration of the File
            If FadeOutDuration < SecondsLeft Then
                FadeOutStep = WaveController.Volume / FadeOutDuration / 10
            Else
                FadeOutStep = WaveController.Volume / SecondsLeft / 10
            End If

            'Create a new timer with a tenth-second interval
            Dim FadeTimer As New System.Timers.Timer(100)

            'Run the DoFade sub at each tick of FadeTimer
            AddHandler FadeTimer.Elapsed, AddressOf DoFadeOutStep

            'Set the fading in/out flags
            IsFadingIn = False
            ' Clearing IsFadingIn stops any running fade-in timer at its next tick, so the two
            ' fades do not fight over the volume.
            IsFadingOut = True

            'Start fading the volume out
            FadeTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' IsStopped covers a device that stopped by other means, in which case the timer is halted.
    ''' </summary>
    Private Sub DoFadeOutStep(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        'Runs the actual fade step
        If IsStopped = True Then
            'Stop the invisible timer
            DirectCast(sender, Timer).Stop()

            'Remove the fade event from the timer
            RemoveHandler DirectCast(sender, Timer).Elapsed, AddressOf DoFadeOutStep

            'Update the fade flag
            IsFadingOut = False
        End If

        WaveController.Volume -= FadeOutStep
        If WaveController.Volume <= 0 Then
            'Stop the invisible timer
            DirectCast(sender, Timer).Stop()

            'Remove the fade event from the timer
            RemoveHandler DirectCast(sender, Timer).Elapsed, AddressOf DoFadeOutStep

            'Restart playback if looping is enabled and we haven't forcbily disabled it yet (generates Out of Memory exceptions if not)
            If Reader.EnableLooping = True AndAlso PreventLoop <> True Then
                'Restart playback if looping is enabled

                If FadeInDuration > 0 Then
                    ' The stream is not restarted here; only the volume comes back, either by
                    ' fade-in or at once below.
                    FadeIn()
                Else
                    WaveController.Volume = TargetVolume
                End If

            Else
                'Stop playback if looping is disabled
                If WavePlayer IsNot Nothing Then
                    WavePlayer.Stop()
                    RaisePropertyChanged("IsPlaying")
                    RaisePropertyChanged("IsStopped")
                    RaisePropertyChanged("IsPaused")
                Else
                    ' For WASAPI, the stop goes through the silence source and the output, and
                    ' raises PlaybackStopped.
                    FakeStop()
                End If

            End If

            'Update the fade flag, so the next loop or Stop can fade out again
            IsFadingOut = False
        End If
    End Sub

#End Region


End Class
End Namespace
