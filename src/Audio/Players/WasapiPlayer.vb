Imports System.Windows
Imports System.Timers
Imports System.Xml.Serialization
Imports Q2Q.Audio.Helpers
Imports Q2Q.Audio.Devices
Imports Q2Q.Shows
Imports NAudio.Wave
Imports NAudio.CoreAudioApi

Namespace Audio.Players
    ''' <summary>
    ''' Runtime audio objects are NonSerialized and XmlIgnore, so only the cue settings are saved.
    ''' The playback chain is rebuilt on Play.
    ''' </summary>
    <Serializable()>
    Public Class WasapiPlayer
        Inherits PlayerBase
        Implements IDisposable

        'Controls

        <NonSerialized>
        <XmlIgnore()>
        Private WithEvents WasapiOutputProperty As WasapiOut

        <XmlIgnore()>
        Private Property WasapiOutput As WasapiOut
            Set(value As WasapiOut)
                WasapiOutputProperty = value
                RaisePropertyChanged("WasapiOutput")
            End Set
            Get
                Return WasapiOutputProperty
            End Get
        End Property

        <NonSerialized>
        <XmlIgnore()>
        Private SilenceProperty As SilenceWaveProvider

        <XmlIgnore()>
        Private Property Silence As SilenceWaveProvider
            Set(value As SilenceWaveProvider)
                SilenceProperty = value
                RaisePropertyChanged("Silence")
            End Set
            Get
                Return SilenceProperty
            End Get
        End Property

        <NonSerialized>
        <XmlIgnore()>
        Private MultiplexProperty As MultiplexingWaveProvider

        <XmlIgnore()>
        Private Property Multiplex As MultiplexingWaveProvider
            Set(value As MultiplexingWaveProvider)
                MultiplexProperty = value
                RaisePropertyChanged("Multiplex")
            End Set
            Get
                Return MultiplexProperty
            End Get
        End Property

        <NonSerialized>
        <XmlIgnore()>
        Private WaveControllerProperty As WaveChannel32

        'WaveChannel32 is a stream for volume and pan control
        Private Property WaveController As WaveChannel32
            Set(value As WaveChannel32)
                WaveControllerProperty = value
                RaisePropertyChanged("WaveController")
                RaisePropertyChanged("ActualVolume")
            End Set
            Get
                Return WaveControllerProperty
            End Get
        End Property

        'Expose the actual volume of the waveController for parsing to other functions,
        'such as the VU in the Audio Settings.
        Public ReadOnly Property ActualVolume As Single
            Get
                ' With no controller there is nothing audible, so zero is reported.
                If WaveController IsNot Nothing Then
                    Return WaveController.Volume
                Else
                    Return 0
                End If
            End Get
        End Property

        'Stream for looping playback
        <NonSerialized>
        <XmlIgnore()>
        Private WithEvents ReaderProperty As LoopingAudioFileReader = Nothing

        'Stream for playback
        Private Property Reader As LoopingAudioFileReader
            Set(value As LoopingAudioFileReader)
                ReaderProperty = value
                RaisePropertyChanged("Reader")
            End Set
            Get
                Return ReaderProperty
            End Get
        End Property

        Private _PreviousFile As String = ""

        Public Overrides ReadOnly Property IsPlaying As Boolean
            Get
                'If Wasapi Output isn't Nothing, and the playback state is Playing, return
                'True, otherwise, return false.
                If WasapiOutput IsNot Nothing Then
                    If WasapiOutput IsNot Nothing AndAlso WasapiOutput.PlaybackState = NAudio.Wave.PlaybackState.Playing Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End Get
        End Property
        Public Overrides ReadOnly Property IsStopped As Boolean
            Get
                'If Wasapi Output isn't Nothing, and the playback state is Stopped, return
                'True, otherwise, return false.
                If WasapiOutput IsNot Nothing Then
                    If WasapiOutput IsNot Nothing AndAlso WasapiOutput.PlaybackState = PlaybackState.Stopped Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' With no output, a cue that was never played or has been disposed counts as
                    ' stopped. Stop relies on this to do nothing.
                    Return True
                End If
            End Get
        End Property
        Public Overrides ReadOnly Property IsPaused As Boolean
            Get
                'If Wasapi Output isn't Nothing, and the playback state is Paused, return
                'True, otherwise, return false.
                If WasapiOutput IsNot Nothing Then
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

        'File location on the local system or a network.
        Private Property PreviousFile As String
            Set(value As String)
                _PreviousFile = value
            End Set
            Get
                Return _PreviousFile
            End Get
        End Property

        Private VolumeProperty As Single = 0.5
        Public Overrides Property Volume As Single
            Set(value As Single)
                'Ensures value is between 0 and 1.
                If value > 1 Then
                    value = 1
                ElseIf value < 0 Then
                    value = 0
                End If

                VolumeProperty = value
                RaisePropertyChanged("Volume")

                If WaveController IsNot Nothing Then
                    'Sets WaveController volume and range, and raises property changed for ActualVolume.
                    WaveController.Volume = value * My.Settings.MasterVolume
                    RaisePropertyChanged("ActualVolume")
                End If
            End Set
            Get
                Return VolumeProperty
            End Get
        End Property

        Private PanProperty As Single = 0
        Public Overrides Property Pan As Single
            Set(value As Single)
                'Ensures value is between -1 and 1.
                If value > 1 Then
                    value = 1
                ElseIf value < -1 Then
                    value = -1
                End If

                PanProperty = value
                RaisePropertyChanged("Pan")

                'If WaveController isn't Nothing, set WaveController to the value.
                If WaveController IsNot Nothing Then
                    WaveController.Pan = value
                End If
            End Set
            Get
                Return PanProperty
            End Get
        End Property

        Private EnableLoopProperty As Boolean = True
        Public Overrides Property EnableLoop As Boolean
            Set(value As Boolean)
                EnableLoopProperty = value

                'If Reader isn't nothing, sets Reader.EnableLooping to the value.
                If Reader IsNot Nothing Then
                    Reader.EnableLooping = value
                End If

                RaisePropertyChanged("Loop")
            End Set
            Get
                Return EnableLoopProperty
            End Get
        End Property

        'Prevents the Fadeout function from engaging the loop while stopping.
        Private PreventLoop As Boolean = False

        ''' <summary>
        ''' Nothing means routing comes from the show file's channel settings instead of a per-cue
        ''' list.
        ''' </summary>
        Private ChannelsListProperty As List(Of DeviceChannel) = Nothing
        Public Overrides Property ChannelsList As List(Of DeviceChannel)
            Set(value As List(Of DeviceChannel))
                ChannelsListProperty = value

                RaisePropertyChanged("ChannelsList")
            End Set
            Get
                Return ChannelsListProperty
            End Get
        End Property


        Private Sub WasapiOutput_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles WasapiOutputProperty.PlaybackStopped
            'Reset the loop prevention flag now that playback has stopped.
            PreventLoop = False

            'Update state variables to relay info to the user.
            RaisePropertyChanged("IsPlaying")
            RaisePropertyChanged("IsStopped")

            'Raise the playback stopped event
            RaisePlaybackStopped()

            'Notify the user through the console that playback was stopped.
            If My.Application IsNot Nothing Then
                ' On a normal stop the exception argument is Nothing. The message is sent for
                ' every stop, including reaching the end of the file.
                My.Application.Show.Console.SendMessage("Audio cue playback was stopped.", e.Exception, True)
            End If
        End Sub

        Private Sub Reader_DoRead(sender As Object, e As EventArgs) Handles ReaderProperty.DoRead
            'Get time left
            Dim RemainingTime As TimeSpan = Reader.TotalTime - Reader.CurrentTime

            'Starts fading out if the time is remaining is less than fade
            If RemainingTime.TotalSeconds <= FadeOutDuration AndAlso Not EnableLoop AndAlso Not IsFadingOut Then
                FadeOut()
            End If

            'Raise timeupdated event
            RaiseTimeUpdated(RemainingTime.Hours.ToString("D2") & ":" & RemainingTime.Minutes.ToString("D2") & ":" & RemainingTime.Seconds.ToString("D2"))
        End Sub

        Private Sub ProcessVolumeChange(sender As Object, e As EventArgs)
            'Sets the wave controller volume to the new master volume.
            If WaveController IsNot Nothing Then
                ' A running fade keeps stepping from this new level.
                WaveController.Volume = TargetVolume * My.Settings.MasterVolume
            End If
        End Sub

        Public Sub New(FileToPlay As String)
            'Set location of cueFile
            Try
                File = FileToPlay

                ' The cast fails if the main window is not a DesignWindow. The empty Catch then
                ' leaves the cue without master-volume updates. If setting File throws, the
                ' handler is not attached at all.
                AddHandler CType(My.Application.MainWindow, Q2Q.UI.DesignWindow).MasterVolumeChanged, AddressOf ProcessVolumeChange
            Catch

            End Try
        End Sub

        Public Overrides Sub Play(Optional UseFade As Boolean = True)
            'Prevents playback if the device specified is null
            If File Is Nothing OrElse File = "" Then
                My.Application.Show.Console.SendMessage("A Cue Attempted to Play with an Invalid File or URL", Nothing, True)
                Return
            End If

            'Get the current playback state of the device. Is it playing, stopped or paused?
            Dim CurrentState As PlaybackState
            ' A paused cue keeps its reader, position, routing and output. Only a cue that is not
            ' paused goes through the preparation below.
            If WasapiOutput IsNot Nothing Then
                CurrentState = WasapiOutput.PlaybackState
            Else
                CurrentState = PlaybackState.Stopped
            End If

            'If the file isn't paused, prepare it for playback.
            If CurrentState <> PlaybackState.Paused Then

                'If the previous file was not blank or equal to the filename to be played,
                'set the file to be played to the file to be played and close the previous
                'reader stream.
                If PreviousFile IsNot Nothing AndAlso PreviousFile <> "" AndAlso
                    PreviousFile <> File Then


                    ' The old output, controller and reader are released here, the output first so
                    ' that it stops reading. The output is let go before it is disposed, so its stop
                    ' is not reported as the end of the new chain built below. A reader that failed
                    ' to open, or a disposed player, leaves nothing to release.
                    Dim OldOutput As WasapiOut = WasapiOutput
                    WasapiOutput = Nothing
                    If OldOutput IsNot Nothing Then OldOutput.Dispose()
                    If WaveController IsNot Nothing Then WaveController.Dispose()
                    If Reader IsNot Nothing Then Reader.Dispose()
                    Reader = Nothing
                End If

                'If there is no reader stream,
                If Reader Is Nothing Then

                    'Attempt to assign a reader stream to the file to be played, else
                    'notify the user through the console that an error occurred and the
                    'audio cue could not be played.
                    Try
                        ' The chain is built only when a new reader is made. Playing the same file
                        ' again reuses the existing output and routing, so changes to channels or
                        ' show settings take effect only after the reader is replaced.
                        Reader = New LoopingAudioFileReader(File)
                    Catch ex As Exception
                        My.Application.Show.Console.SendMessage("There was an error prepping an audio cue for playback!", ex, True)

                        'Raise the playback stopped event
                        RaisePlaybackStopped()

                        Exit Sub
                    End Try

                    'Set previous file to the current file.
                    PreviousFile = File

                    If EnableLoop Then
                        'Enable looping on the reader
                        Reader.EnableLooping = True
                    End If

                    'Initialize a wavecontroller to handle playback and add to multiplexer
                    WaveController = New WaveChannel32(Reader, TargetVolume, Pan)
                    RaisePropertyChanged("ActualVolume")
                    ' Without padding, the controller returns only the file's data once the reader
                    ' ends, instead of endless zeros.
                    WaveController.PadWithZeroes = False
                    ' The silence provider takes the controller's format because the multiplexer
                    ' requires every input to share sample rate and bit depth. It also has the
                    ' same channel count, which keeps the index layout above.
                    Silence = New SilenceWaveProvider(WaveController.WaveFormat)
                    ' Shared mode with event sync off. The latency setting is passed in
                    ' milliseconds.
                    WasapiOutput = New WasapiOut(AudioClientShareMode.Shared, False, My.Settings.PlayerLatency)

                    ' Input channels are numbered across both inputs in order: the cue's channels
                    ' come first, then the silence provider's. A stereo cue is therefore inputs 0
                    ' and 1, and silence starts at 2. A mono cue is input 0, and silence starts at
                    ' 1.
                    Multiplex = New MultiplexingWaveProvider(New IWaveProvider() {WaveController, Silence}, 8)


                    ' These defaults are the stereo layout. Any channel count other than 1 or 2
                    ' keeps them.
                    Dim LeftIn As Integer = 0
                    Dim RightIn As Integer = 1
                    Dim SilenceIn As Integer = 2

                    If WaveController.WaveFormat.Channels = 1 Then
                        LeftIn = 0
                        RightIn = 0
                        SilenceIn = 1
                    ElseIf WaveController.WaveFormat.Channels = 2 Then
                        LeftIn = 0
                        RightIn = 1
                        SilenceIn = 2
                    End If

                    ' Any output not connected below keeps the multiplexer's default input mapping
                    ' rather than being set to silence.
                    If ChannelsList IsNot Nothing Then
                        For Each channel As DeviceChannel In ChannelsList
                            ' Channel IDs 0 to 3 map to output pairs 0-1, 2-3, 4-5 and 6-7. Both
                            ' the cue's own channel and the show-wide pair must be enabled for the
                            ' cue to reach a pair. Other IDs are ignored.
                            If channel.ChannelID = 0 Then

                                If channel.IsEnabled Then
                                    If My.Application.Show.ShowFile.Channel01Settings.IsEnabled Then

                                        'Connect the input channel lefts to the 0th output
                                        Multiplex.ConnectInputToOutput(LeftIn, 0)

                                        'Connect the input channel rights to the 1st output
                                        Multiplex.ConnectInputToOutput(RightIn, 1)
                                    Else
                                        'Connect silence to the 0th output
                                        Multiplex.ConnectInputToOutput(SilenceIn, 0)

                                        'Connect silence to the 1st output
                                        Multiplex.ConnectInputToOutput(SilenceIn, 1)
                                    End If
                                Else
                                    'Connect silence to the 0th output
                                    Multiplex.ConnectInputToOutput(SilenceIn, 0)

                                    'Connect silence to the 1st output
                                    Multiplex.ConnectInputToOutput(SilenceIn, 1)
                                End If

                            ElseIf channel.ChannelID = 1 Then
                                If channel.IsEnabled Then
                                    If My.Application.Show.ShowFile.Channel23Settings.IsEnabled Then

                                        'Connect the input channel lefts to the 2nd output
                                        Multiplex.ConnectInputToOutput(LeftIn, 2)

                                        'Connect the input channel rights to the 3rd output
                                        Multiplex.ConnectInputToOutput(RightIn, 3)
                                    Else
                                        'Connect silence to the 2nd output
                                        Multiplex.ConnectInputToOutput(SilenceIn, 2)

                                        'Connect silence to the 3rd output
                                        Multiplex.ConnectInputToOutput(SilenceIn, 3)
                                    End If
                                Else
                                    'Connect silence to the 2nd output
                                    Multiplex.ConnectInputToOutput(SilenceIn, 2)

                                    'Connect silence to the 3rd output
                                    Multiplex.ConnectInputToOutput(SilenceIn, 3)
                                End If
                            ElseIf channel.ChannelID = 2 Then
                                If channel.IsEnabled Then
                                    If My.Application.Show.ShowFile.Channel45Settings.IsEnabled Then

                                        'Connect the input channel lefts to the 4th output
                                        Multiplex.ConnectInputToOutput(LeftIn, 4)

                                        'Connect the input channel rights to the 5th output
                                        Multiplex.ConnectInputToOutput(RightIn, 5)
                                    Else
                                        'Connect silence to the 4th output
                                        Multiplex.ConnectInputToOutput(SilenceIn, 4)

                                        'Connect silence to the 5th output
                                        Multiplex.ConnectInputToOutput(SilenceIn, 5)
                                    End If
                                Else
                                    'Connect silence to the 4th output
                                    Multiplex.ConnectInputToOutput(SilenceIn, 4)

                                    'Connect silence to the 5th output
                                    Multiplex.ConnectInputToOutput(SilenceIn, 5)
                                End If
                            ElseIf channel.ChannelID = 3 Then
                                If channel.IsEnabled Then
                                    If My.Application.Show.ShowFile.Channel67Settings.IsEnabled Then

                                        'Connect the input channel lefts to the 6th output
                                        Multiplex.ConnectInputToOutput(LeftIn, 6)

                                        'Connect the input channel rights to the 7th output
                                        Multiplex.ConnectInputToOutput(RightIn, 7)
                                    Else
                                        'Connect silence to the 6th output
                                        Multiplex.ConnectInputToOutput(SilenceIn, 6)

                                        'Connect silence to the 7th output
                                        Multiplex.ConnectInputToOutput(SilenceIn, 7)
                                    End If
                                Else
                                    'Connect silence to the 6th output
                                    Multiplex.ConnectInputToOutput(SilenceIn, 6)

                                    'Connect silence to the 7th output
                                    Multiplex.ConnectInputToOutput(SilenceIn, 7)
                                End If
                            End If
                        Next channel

                    Else


                        ' With no per-cue channel list, the show file decides routing. An enabled
                        ' default pair gets the cue, an enabled non-default pair gets silence, and
                        ' a disabled pair is left unconnected.
                        Dim useShowFile As ShowFile = My.Application.Show.ShowFile


                        If useShowFile.Channel01Settings.IsEnabled AndAlso useShowFile.Channel01Settings.IsDefault Then

                            'Connect the input channel lefts to the 0th output
                            Multiplex.ConnectInputToOutput(LeftIn, 0)

                            'Connect the input channel rights to the 1st output
                            Multiplex.ConnectInputToOutput(RightIn, 1)
                        ElseIf useShowFile.Channel01Settings.IsEnabled Then
                            'Connect silence to the 0th output
                            Multiplex.ConnectInputToOutput(SilenceIn, 0)

                            'Connect silence to the 1st output
                            Multiplex.ConnectInputToOutput(SilenceIn, 1)
                        End If


                        If useShowFile.Channel23Settings.IsEnabled AndAlso useShowFile.Channel23Settings.IsDefault Then


                            'Connect the input channel lefts to the 2nd output
                            Multiplex.ConnectInputToOutput(LeftIn, 2)

                            'Connect the input channel rights to the 3rd output
                            Multiplex.ConnectInputToOutput(RightIn, 3)
                        ElseIf useShowFile.Channel23Settings.IsEnabled Then
                            'Connect silence to the 2nd output
                            Multiplex.ConnectInputToOutput(SilenceIn, 2)

                            'Connect silence to the 3rd output
                            Multiplex.ConnectInputToOutput(SilenceIn, 3)
                        End If


                        If useShowFile.Channel45Settings.IsEnabled AndAlso useShowFile.Channel45Settings.IsDefault Then


                            'Connect the input channel lefts to the 4th output
                            Multiplex.ConnectInputToOutput(LeftIn, 4)

                            'Connect the input channel rights to the 5th output
                            Multiplex.ConnectInputToOutput(RightIn, 5)
                        ElseIf useShowFile.Channel45Settings.IsEnabled Then
                            'Connect silence to the 4th output
                            Multiplex.ConnectInputToOutput(SilenceIn, 4)

                            'Connect silence to the 5th output
                            Multiplex.ConnectInputToOutput(SilenceIn, 5)
                        End If


                        If useShowFile.Channel67Settings.IsEnabled AndAlso useShowFile.Channel67Settings.IsDefault Then


                            'Connect the input channel lefts to the 6th output
                            Multiplex.ConnectInputToOutput(LeftIn, 6)

                            'Connect the input channel rights to the 7th output
                            Multiplex.ConnectInputToOutput(RightIn, 7)
                        ElseIf useShowFile.Channel67Settings.IsEnabled Then
                            'Connect silence to the 6th output
                            Multiplex.ConnectInputToOutput(SilenceIn, 6)

                            'Connect silence to the 7th output
                            Multiplex.ConnectInputToOutput(SilenceIn, 7)
                        End If


                    End If

                    ' A failed Init is only logged. Play still goes on to WasapiOutput.Play below,
                    ' where a failure is caught again.
                    Try

                        'Connect the MultiplexingWaveProvider to the arrangement of silence, an
                        'audio file buffer, and raw audio output.
                        If FadeInDuration > 0 AndAlso UseFade <> False Then
                            ' The controller starts at zero so the first buffers are silent before
                            ' FadeIn begins raising the level.
                            WaveController.Volume = 0
                            RaisePropertyChanged("ActualVolume")
                            WasapiOutput.Init(Multiplex)
                            FadeIn()
                        Else
                            WaveController.Volume = TargetVolume * My.Settings.MasterVolume
                            WasapiOutput.Init(Multiplex)
                        End If

                    Catch ex As Exception
                        My.Application.Show.Console.SendMessage("There was a problem initializing audio playback!", ex, True)
                    End Try

                ElseIf CurrentState = PlaybackState.Stopped Then
                    ' A kept chain is rewound, and may have been faded to zero by a stop, so it
                    ' starts again at the level, or with the fade-in, that a new chain gets.
                    WaveController.CurrentTime = StartTime
                    WaveController.Volume = If(FadeInDuration > 0 AndAlso UseFade, 0, TargetVolume * My.Settings.MasterVolume)
                    RaisePropertyChanged("ActualVolume")
                    If FadeInDuration > 0 AndAlso UseFade Then FadeIn()
                End If

            End If

            'Set the stream current time to the set start time.
            Reader.StartTime = StartTime

            Try
                WasapiOutput.Play()
                ' This resumes a fade whose timer Pause stopped, so a resumed cue finishes its
                ' fade.
                If IsFadingIn AndAlso FadeInTimer IsNot Nothing Then
                    FadeInTimer.Start()
                ElseIf IsFadingOut AndAlso FadeOutTimer IsNot Nothing Then
                    FadeOutTimer.Start()
                End If
            Catch ex As Exception
                My.Application.Show.Console.SendMessage("There was a problem starting the audio file.", ex, True)
                ' PlaybackStopped is raised only if the output reports stopped. A failed resume of
                ' a paused cue leaves its state as it was.
                If IsStopped Then
                    'Raise the playback stopped event
                    RaisePlaybackStopped()
                End If

                Return
            End Try

            'Update state variables
            RaisePropertyChanged("IsPlaying")
            RaisePropertyChanged("IsStopped")
            RaisePropertyChanged("IsPaused")

            'Notify the user through the console that playback was started.
            My.Application.Show.Console.SendMessage("Audio cue playback was started.", Nothing, True)
        End Sub

        Public Overrides Sub [Stop](Optional UseFade As Boolean = True)

            ' Stop has no effect on a cue that is already stopped. PreventLoop is set before any
            ' fade so that the fade ends playback instead of looping.
            If Not IsStopped Then
                PreventLoop = True

                'If there is an output device,
                If WasapiOutput IsNot Nothing Then

                    'Fade out the playback if there is a fadeout.
                    If FadeOutDuration > 0 AndAlso UseFade Then
                        ' With a fade, the output is stopped later by DoFadeOutStep once the
                        ' volume reaches zero.
                        FadeOut()
                    Else

                        'Stop the playback stream.
                        WasapiOutput.Stop()

                        'Raise playstate notifications
                        RaisePropertyChanged("IsPlaying")
                        RaisePropertyChanged("IsStopped")
                        RaisePropertyChanged("IsPaused")

                    End If
                End If
            End If
        End Sub

        Public Overrides Sub Mute()
            If WaveController IsNot Nothing Then
                ' Only the controller is zeroed. The Volume property keeps its value, so the next
                ' Volume set or master change brings the sound back.
                WaveController.Volume = 0
            End If
        End Sub

        Public Overrides Sub Pause()
            'If an audio file is playing,
            If WasapiOutput IsNot Nothing Then

                'Pause the playback stream
                WasapiOutput.Pause()

                'Raise play state notifications
                RaisePropertyChanged("IsPlaying")
                RaisePropertyChanged("IsStopped")
                RaisePropertyChanged("IsPaused")

                'Pause any running fade
                If IsFadingIn AndAlso FadeInTimer IsNot Nothing Then
                    FadeInTimer.Stop()
                ElseIf IsFadingOut AndAlso FadeOutTimer IsNot Nothing Then
                    FadeOutTimer.Stop()
                End If
            End If
        End Sub

        ''' <summary>
        ''' The finalizer is suppressed because everything is released in Dispose(True).
        ''' </summary>
        Public Overrides Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Protected Overridable Overloads Sub Dispose(disposing As Boolean)
            ' Removing the handler drops the main window's reference to this player. While the
            ' handler is attached, the window's event keeps the player alive. As in the
            ' constructor, a main window that is not a DesignWindow is passed over.
            Try
                RemoveHandler CType(My.Application.MainWindow, Q2Q.UI.DesignWindow).MasterVolumeChanged, AddressOf ProcessVolumeChange
            Catch

            End Try
            If disposing Then

                If WaveController IsNot Nothing Then
                    'Release Unmanaged Resources
                    Try
                        WaveController.Dispose()
                    Catch ex As Exception
                        My.Application.Show.Console.SendMessage("There was a problem releasing an audio cue's resources. This may cause memory problems.", ex, True)
                    End Try
                    WaveController = Nothing
                End If

                If WasapiOutput IsNot Nothing Then
                    WasapiOutput.Dispose()
                    WasapiOutput = Nothing
                    Silence = Nothing
                    Multiplex = Nothing

                    'Update state variables
                    RaisePropertyChanged("IsPlaying")
                    RaisePropertyChanged("IsStopped")
                    RaisePropertyChanged("IsPaused")
                End If

                If Reader IsNot Nothing Then
                    'Release managed resources
                    Reader.Dispose()
                    Reader = Nothing
                End If
            End If
        End Sub

        'This property holds the step amount for a fade-in. each
        'step is triggered every tenth of a second after the fade
        'has started and will end as soon as the audio fade finishes.
        Private FadeInStep As Double

        'Fade note: Uses values from 0-1 instead of 0-100.

        Private Sub FadeIn()

            If Not IsFadingIn Then
                ' The timer ticks every 100 ms, which is ten steps per second. Example:
                ' TargetVolume 0.8, master 0.5, FadeInDuration 2 gives 0.4 / 2 / 10 = 0.02 per
                ' tick, so the level is reached in 20 ticks, about 2 s.
                FadeInStep = TargetVolume * My.Settings.MasterVolume / FadeInDuration / 10

                'Start Timer
                FadeInTimer = New Timer(100)
                ' System.Timers.Timer raises Elapsed on a thread pool thread. The fade steps and
                ' their property-changed notifications therefore run off the UI thread.
                AddHandler FadeInTimer.Elapsed, AddressOf DoFadeInStep

                'Set Fade Flag
                IsFadingIn = True

                FadeInTimer.Start()

            End If
        End Sub

        Private FadeInTimer As Timer

        Private IsFadingIn As Boolean = False

        Private Sub DoFadeInStep(sender As Object, e As Timers.ElapsedEventArgs)
            If WaveController IsNot Nothing Then
                'Step Fade In
                If IsFadingIn Then
                    Try

                        WaveController.Volume += FadeInStep
                        RaisePropertyChanged("ActualVolume")

                        'End the fade in if the volume is at the target volume.
                        If WaveController.Volume >= TargetVolume * My.Settings.MasterVolume Then

                            'Stop Timer That Calls This
                            CType(sender, Timer).Stop()
                            RemoveHandler CType(sender, Timer).Elapsed, AddressOf DoFadeInStep
                            ' The finished fade clears its flag, so a later Play can fade in again.
                            FadeInTimer = Nothing
                            IsFadingIn = False
                        End If

                    Catch
                    End Try
                Else
                    'Stop Timer That Calls This
                    CType(sender, Timer).Stop()
                    RemoveHandler CType(sender, Timer).Elapsed, AddressOf DoFadeInStep


                End If
            End If
        End Sub

        Private FadeOutStep As Double

        Private Sub FadeOut()
            If Not IsFadingOut Then

                Dim SecondsRemaining As Integer = 0

                If WaveController.CurrentTime > WaveController.TotalTime Then
                    ' Mod binds tighter than subtraction, so this is Total - (Current Mod Total).
                    ' Example: total 60 s and current 130 s gives 60 - 10 = 50 s.
                    SecondsRemaining = CInt(WaveController.TotalTime.TotalSeconds - WaveController.CurrentTime.TotalSeconds Mod WaveController.TotalTime.TotalSeconds)
                Else
                    ' The Double seconds value is converted to Integer with banker's rounding, so
                    ' 2.5 s becomes 2 and 3.5 s becomes 4.
                    SecondsRemaining = (WaveController.TotalTime - WaveController.CurrentTime).TotalSeconds
                End If

                ' The step uses the shorter of the configured fade and the time left, so the
                ' volume reaches zero by the end of the file. Example: volume 0.4, FadeOutDuration
                ' 3, 2 s left gives 0.4 / 2 / 10 = 0.02 per tick, which is 20 ticks.
                If FadeOutDuration < SecondsRemaining Then
                    ' The step is taken from the current level, so a fade-out that starts
                    ' mid-fade-in still ends at zero in the chosen time.
                    FadeOutStep = WaveController.Volume / FadeOutDuration / 10
                Else
                    FadeOutStep = WaveController.Volume / SecondsRemaining / 10
                End If


                'Start Timer
                FadeOutTimer = New Timer(100)
                AddHandler FadeOutTimer.Elapsed, AddressOf DoFadeOutStep

                'Set Fade Flag
                IsFadingIn = False
                IsFadingOut = True
                FadeOutTimer.Start()
            End If
        End Sub

        Private FadeOutTimer As Timer

        Private IsFadingOut As Boolean = False
        Private Sub DoFadeOutStep(sender As Object, e As Timers.ElapsedEventArgs)
            If WaveController IsNot Nothing Then
                'Step Fade Out
                If IsStopped OrElse Not IsFadingOut Then
                    'Stop Timer That Calls This
                    CType(sender, Timer).Stop()
                    RemoveHandler CType(sender, Timer).Elapsed, AddressOf DoFadeOutStep
                    IsFadingOut = False
                    FadeOutTimer = Nothing
                Else
                    Try
                        WaveController.Volume -= FadeOutStep
                        RaisePropertyChanged("ActualVolume")

                        'End the fade out if the volume has reached zero.
                        If WaveController.Volume <= 0 Then

                            'Stop Timer That Calls This
                            IsFadingOut = False

                            CType(sender, Timer).Stop()
                            RemoveHandler CType(sender, Timer).Elapsed, AddressOf DoFadeOutStep
                            FadeOutTimer = Nothing

                            ' Stop sets PreventLoop, so a fade started by Stop always ends by
                            ' stopping the output. Otherwise a looping reader gets its level back
                            ' and keeps playing.
                            If Reader.EnableLooping AndAlso Not PreventLoop Then

                                If FadeInDuration > 0 Then
                                    FadeIn()
                                Else
                                    WaveController.Volume = TargetVolume * My.Settings.MasterVolume
                                    RaisePropertyChanged("ActualVolume")
                                End If

                            ElseIf WasapiOutput IsNot Nothing Then
                                WasapiOutput.Stop()

                                'Raise play state notifications
                                RaisePropertyChanged("IsPlaying")
                                RaisePropertyChanged("IsStopped")
                                RaisePropertyChanged("IsPaused")
                            End If
                        End If

                    Catch

                    End Try
                    'End of step
                End If
            End If

        End Sub

    End Class
End Namespace
