' Plays one audio file through an ASIO driver. A looping file reader feeds a volume and pan
' channel, then a 16-bit conversion, then a multiplexer that sends either the file's two channels
' or silence to the driver's two outputs. Play builds this chain on first use or when File
' changes, reuses it when resuming from pause, and seeks to StartTime when starting from stopped.
' Fades run on 100 ms timers that step the channel's gain; a finished fade-out either stops the
' output or, when looping, restores the level. The reader's DoRead reports remaining time and
' starts the fade-out near the end, and the output's stop is relayed as PlaybackStopped.
Imports System.ComponentModel
Imports System.Windows
Imports System.Xml.Serialization
Imports Q2Q.Audio.Devices
Imports Q2Q.Audio.Helpers


Namespace Audio.Players
<Serializable>
Public Class AsioPlayer
    Inherits PlayerBase
    Implements IDisposable

#Region " Properties "

    ''' <summary>
    ''' WithEvents is needed so that AsioOutput_PlaybackStopped receives the output's
    ''' PlaybackStopped event.
    ''' </summary>
    <NonSerialized>
    <XmlIgnore>
    Private WithEvents AsioOutputProperty As NAudio.Wave.AsioOut
    ''' <summary>
    ''' Setting this re-points the WithEvents field, so the stop handler always follows the current
    ''' output, and assigning Nothing detaches it.
    ''' </summary>
    Private Property AsioOutput As NAudio.Wave.AsioOut
        Get
            Return AsioOutputProperty
        End Get
        Set(value As NAudio.Wave.AsioOut)
            AsioOutputProperty = value
            RaisePropertyChanged("AsioOutput")
        End Set
    End Property

    <NonSerialized>
    <XmlIgnore>
    Private SilenceProperty As SilenceWaveProvider
    ''' <summary>
    ''' Holds the multiplexer's input channel 2, built with the 16-bit stream's sample rate and bit
    ''' depth so its format matches the other inputs.
    ''' </summary>
    Private Property Silence As SilenceWaveProvider
        Get
            Return SilenceProperty
        End Get
        Set(value As SilenceWaveProvider)
            SilenceProperty = value
            RaisePropertyChanged("Silence")
        End Set
    End Property

    <NonSerialized>
    <XmlIgnore>
    Private MultiplexProperty As NAudio.Wave.MultiplexingWaveProvider
    ''' <summary>
    ''' Takes the 16-bit stereo stream as input channels 0 and 1 and the silence provider's first
    ''' channel as input 2, and presents exactly two output channels to the driver.
    ''' </summary>
    Private Property Multiplex As NAudio.Wave.MultiplexingWaveProvider
        Get
            Return MultiplexProperty
        End Get
        Set(value As NAudio.Wave.MultiplexingWaveProvider)
            MultiplexProperty = value
            RaisePropertyChanged("Multiplex")
        End Set
    End Property

    <NonSerialized>
    <XmlIgnore>
    Private WaveControllerProperty As NAudio.Wave.WaveChannel32
    ''' <summary>
    ''' Applies the live gain, which is the volume times the master volume or a fading value, and
    ''' the pan. Its CurrentTime is where Play seeks to StartTime.
    ''' </summary>
    Private Property WaveController As NAudio.Wave.WaveChannel32
        Get
            Return WaveControllerProperty
        End Get
        Set(value As NAudio.Wave.WaveChannel32)
            WaveControllerProperty = value
            RaisePropertyChanged("WaveController")
        End Set
    End Property

    <NonSerialized>
    <XmlIgnore>
    Private WithEvents ReaderProperty As LoopingAudioFileReader = Nothing
    ''' <summary>
    ''' WithEvents so Reader_DoRead receives DoRead. Play replaces the reader only when File differs
    ''' from PreviousFile.
    ''' </summary>
    Private Property Reader As LoopingAudioFileReader
        Get
            Return ReaderProperty
        End Get
        Set(value As LoopingAudioFileReader)
            ReaderProperty = value
            RaisePropertyChanged("Reader")
        End Set
    End Property

    ''' <summary>
    ''' The file the current reader was opened on. It is set only after a successful open and
    ''' compared with File to decide whether the chain must be rebuilt.
    ''' </summary>
    <XmlIgnore>
    Private Property PreviousFile As String = ""

#End Region

#Region " Playback Status Flags "

    ''' <summary>
    ''' Before any output exists, the player reports not playing and not paused, and IsStopped
    ''' reports True.
    ''' </summary>
    Public Overrides ReadOnly Property IsPlaying As Boolean
        Get
            If AsioOutput IsNot Nothing Then
                Return AsioOutput IsNot Nothing AndAlso AsioOutput.PlaybackState = NAudio.Wave.PlaybackState.Playing
            End If

            Return False

        End Get
    End Property

    Public Overrides ReadOnly Property IsStopped As Boolean
        Get
            If AsioOutput IsNot Nothing Then
                Return AsioOutput IsNot Nothing AndAlso AsioOutput.PlaybackState = NAudio.Wave.PlaybackState.Stopped
            End If

            ' With no output, the player counts as stopped, so Stop does nothing before the first
            ' Play.
            Return True

        End Get
    End Property

    Public Overrides ReadOnly Property IsPaused As Boolean
        Get
            If AsioOutput IsNot Nothing Then
                Return AsioOutput IsNot Nothing AndAlso AsioOutput.PlaybackState = NAudio.Wave.PlaybackState.Paused
            End If

            Return False

        End Get
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' The main window must be a DesignWindow, or the cast throws. Dispose removes this handler
    ''' again.
    ''' </summary>
    Public Sub New(ByVal FileToPlay As String)

        AddHandler CType(My.Application.MainWindow, Q2Q.UI.DesignWindow).MasterVolumeChanged, AddressOf ProcessVolumeChange

        Me.File = FileToPlay
 
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' Runs whenever the driver stops, whether from Stop, the end of a fade-out or an error.
    ''' Clearing PreventLoop lets a later play loop again, and e.Exception, which may be Nothing, is
    ''' passed to the console.
    ''' </summary>
    Private Sub AsioOutput_PlaybackStopped(sender As Object, e As NAudio.Wave.StoppedEventArgs) Handles AsioOutputProperty.PlaybackStopped

        PreventLoop = False

        RaisePropertyChanged("IsPlaying")
        RaisePropertyChanged("IsStopped")

        RaisePlaybackStopped()

        My.Application.Show.Console.SendMessage("Audio cue playback was stopped.", e.Exception, True)

    End Sub

    ''' <summary>
    ''' Remaining time is total minus current. For example, a total of 3:00 and a current position
    ''' of 2:55 leave 5 s; with FadeOutDuration 5 the fade-out starts and 00:00:05 is reported.
    ''' IsFadingOut keeps repeated reads from starting a second fade.
    ''' </summary>
    Private Sub Reader_DoRead(sender As Object, e As EventArgs) Handles ReaderProperty.DoRead

        Dim RemainingTime As TimeSpan = (Me.Reader.TotalTime - Me.Reader.CurrentTime)

        If RemainingTime.TotalSeconds <= FadeOutDuration _
        AndAlso IsFadingOut = False Then
            FadeOut()
        End If

        ' Formatted as two-digit hours, minutes and seconds; whole days are not shown.
        RaiseTimeUpdated(RemainingTime.Hours.ToString("D2") + ":" + RemainingTime.Minutes.ToString("D2") + ":" + RemainingTime.Seconds.ToString("D2"))

    End Sub

    ''' <summary>
    ''' Resets the live gain from TargetVolume and the new master volume; does nothing before a
    ''' chain exists.
    ''' </summary>
    Private Sub ProcessVolumeChange(sender As Object, e As EventArgs)

        If WaveController IsNot Nothing Then
            WaveController.Volume = TargetVolume * My.Settings.MasterVolume
        End If

    End Sub

#End Region

#Region " Methods "

    Public Overrides Sub Play(Optional ByVal UseFade As Boolean = True)

        ' A missing or empty File only logs a message; no state changes.
        If File Is Nothing OrElse File = "" Then
            My.Application.Show.Console.SendMessage("A Cue Attempted to Play with an Invalid File or URL", Nothing, True)
            Return
        End If

        ' Without an output the state counts as stopped, so the first call builds the chain.
        Dim PlaybackStateEnumeration As NAudio.Wave.PlaybackState = NAudio.Wave.PlaybackState.Stopped

        If AsioOutput IsNot Nothing Then
            PlaybackStateEnumeration = AsioOutput.PlaybackState
        End If

        ' When paused, the existing chain is reused and only the Play below runs.
        If PlaybackStateEnumeration <> NAudio.Wave.PlaybackState.Paused Then
            ' A different file from the one the reader was built on forces a new reader. The old
            ' output, which holds the driver, and the old channel are released with it; the output
            ' is let go first, so its stop is not reported as the end of the new chain. A reader
            ' that failed to open, or a disposed player, leaves nothing to release.
            If PreviousFile IsNot Nothing AndAlso PreviousFile <> "" AndAlso PreviousFile <> File Then
                Dim OldOutput As NAudio.Wave.AsioOut = AsioOutput
                AsioOutput = Nothing
                If OldOutput IsNot Nothing Then OldOutput.Dispose()
                If WaveController IsNot Nothing Then WaveController.Dispose()
                If Reader IsNot Nothing Then Reader.Dispose()
                Reader = Nothing
            End If

            If Reader Is Nothing Then
                Try
                    ' On failure the error is logged, PlaybackStopped is raised, and Reader stays
                    ' Nothing, so the next Play tries to open the file again.
                    Reader = New LoopingAudioFileReader(File)
                Catch ex As Exception
                    My.Application.Show.Console.SendMessage("There was an error prepping an audio cue for playback!", ex, True)

                    RaisePlaybackStopped()

                    Return

                End Try

                PreviousFile = File

                If EnableLoop = True Then
                    Reader.EnableLooping = True
                End If

                ' The channel starts at TargetVolume without the master factor; the Try block
                ' below sets the real starting level before the output plays.
                WaveController = New NAudio.Wave.WaveChannel32(Reader, TargetVolume, Pan)
                RaisePropertyChanged("ActualVolume")

                ' Without padding, the stream ends when the file's data ends instead of returning
                ' zeros forever.
                WaveController.PadWithZeroes = False

                ' The 32-bit float channel output is converted to 16-bit before it reaches the
                ' multiplexer.
                Dim SixteenBitStream As New NAudio.Wave.Wave32To16Stream(WaveController)
                Silence = New SilenceWaveProvider(SixteenBitStream.WaveFormat.SampleRate, SixteenBitStream.WaveFormat.BitsPerSample)
                ' Opens the driver the settings chose, by its index among the installed ASIO drivers.
                AsioOutput = New NAudio.Wave.AsioOut(NAudio.Wave.AsioOut.GetDriverNames()(My.Settings.AsioDriverIndex))

                Multiplex = New NAudio.Wave.MultiplexingWaveProvider(New NAudio.Wave.IWaveProvider() _
                                         {SixteenBitStream, Silence}, 2)

                ' The file reaches outputs 0 and 1 only when the cue's ChannelID 0 entry is
                ' enabled and the show's first channel is enabled; otherwise input 2 feeds both
                ' outputs. If no entry has ChannelID 0, nothing is connected here and the
                ' multiplexer keeps its default mapping.
                If ChannelsList IsNot Nothing Then
                    For Each ChannelItem As DeviceChannel In ChannelsList
                        If ChannelItem.ChannelID = 0 Then
                            If ChannelItem.IsEnabled = True Then
                                If My.Application.Show.ShowFile.Channel01Settings.IsEnabled = True Then
                                    Multiplex.ConnectInputToOutput(0, 0)
                                    Multiplex.ConnectInputToOutput(1, 1)
                                Else
                                    Multiplex.ConnectInputToOutput(2, 0)
                                    Multiplex.ConnectInputToOutput(2, 1)
                                End If
                            Else
                                Multiplex.ConnectInputToOutput(2, 0)
                                Multiplex.ConnectInputToOutput(2, 1)
                            End If
                        End If
                    Next
                Else
                    ' With no cue list, the show's first channel must be both enabled and the
                    ' default to carry the file.
                    With My.Application.Show.ShowFile
                        If .Channel01Settings.IsEnabled = True _
                        AndAlso .Channel01Settings.IsDefault = True Then
                            Multiplex.ConnectInputToOutput(0, 0)
                            Multiplex.ConnectInputToOutput(1, 1)
                        Else
                            Multiplex.ConnectInputToOutput(2, 0)
                            Multiplex.ConnectInputToOutput(2, 1)
                        End If
                    End With
                End If

                Try

                    ' With a fade-in, the gain starts at 0 and the timer raises it after Init. For
                    ' example, TargetVolume 0.5, master 1 and FadeInDuration 2 give steps of 0.025
                    ' every 100 ms, reaching 0.5 after 20 ticks.
                    If FadeInDuration > 0 AndAlso UseFade = True Then

                        WaveController.Volume = 0
                        RaisePropertyChanged("ActualVolume")

                        AsioOutput.Init(Multiplex)

                        FadeIn()

                    Else

                        WaveController.Volume = TargetVolume * My.Settings.MasterVolume

                        AsioOutput.Init(Multiplex)

                    End If

                Catch ex As Exception

                    ' The error is logged and reported as stopped; the chain built so far stays in
                    ' place until Dispose or a file change.
                    My.Application.Show.Console.SendMessage("There was a problem initializing audio playback!", ex, True)

                    RaisePlaybackStopped()

                    Return

                End Try

            ElseIf PlaybackStateEnumeration = NAudio.Wave.PlaybackState.Stopped Then

                ' A kept chain may have been faded to zero by a stop, so it starts again at the
                ' level, or with the fade-in, that a new chain gets.
                WaveController.Volume = If(FadeInDuration > 0 AndAlso UseFade, 0, TargetVolume * My.Settings.MasterVolume)
                RaisePropertyChanged("ActualVolume")
                If FadeInDuration > 0 AndAlso UseFade Then FadeIn()

            End If

        End If

        ' Seeks to StartTime on a play from stopped. A paused or playing cue carries on from where
        ' it is.
        If AsioOutput.PlaybackState = NAudio.Wave.PlaybackState.Stopped Then
            WaveController.CurrentTime = StartTime
        End If

        ' The status properties are raised after this call, so bindings read the new state.
        AsioOutput.Play()

        RaisePropertyChanged("IsPlaying")
        RaisePropertyChanged("IsStopped")
        RaisePropertyChanged("IsPaused")

        My.Application.Show.Console.SendMessage("Audio cue playback was started.", Nothing, True)

    End Sub

    Public Overrides Sub [Stop](Optional ByVal UseFade As Boolean = True)

        ' PreventLoop is set first, so a fade-out that reaches zero stops the output even when
        ' looping is on. With a fade, Stop returns at once and DoFadeOutStep stops the output
        ' later.
        If Not IsStopped Then
            PreventLoop = True

            If AsioOutput IsNot Nothing Then

                If FadeOutDuration > 0 Then
                    If UseFade = True Then
                        FadeOut()
                        Return
                    End If
                End If

                AsioOutput.Stop()

                RaisePropertyChanged("IsPlaying")
                RaisePropertyChanged("IsStopped")
                RaisePropertyChanged("IsPaused")
            End If
        End If

    End Sub

    Public Overrides Sub Mute()

        ' Only the live gain drops to 0; Volume and TargetVolume keep their values, so the next
        ' volume or master change restores the level.
        WaveController.Volume = 0

    End Sub

    Public Overrides Sub Pause()

        If AsioOutput IsNot Nothing Then
            ' The chain is kept, so the next Play sees Paused and resumes without seeking.
            AsioOutput.Pause()

            RaisePropertyChanged("IsPlaying")
            RaisePropertyChanged("IsStopped")
            RaisePropertyChanged("IsPaused")
        End If

    End Sub

#Region " Disposal "

    Overrides Sub Dispose() Implements System.IDisposable.Dispose

        Dispose(True)
        ' The finalizer is suppressed because Dispose(True) has already released the chain.
        GC.SuppressFinalize(Me)

    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

        ' The handler is removed on every call, whatever disposing is.
        RemoveHandler CType(My.Application.MainWindow, Q2Q.UI.DesignWindow).MasterVolumeChanged, AddressOf ProcessVolumeChange

        If disposing Then
            ' Dispose managed resources.

            If WaveController IsNot Nothing Then
                Try
                    ' A failure here is only logged, so the output and the reader are still
                    ' released.
                    WaveController.Dispose()
                Catch ex As Exception
                    My.Application.Show.Console.SendMessage("There was a problem releasing an audio cue's resources. This may cause memory problems.", ex, True)
                End Try

                WaveController = Nothing
            End If

            If AsioOutput IsNot Nothing Then
                AsioOutput.Dispose()
                ' Assigning Nothing also detaches the WithEvents stop handler.
                AsioOutput = Nothing
                Silence = Nothing
                Multiplex = Nothing
                RaisePropertyChanged("IsPlaying")
                RaisePropertyChanged("IsStopped")
                RaisePropertyChanged("IsPaused")
            End If

            If Reader IsNot Nothing Then
                Reader.Dispose()
                Reader = Nothing
            End If

        End If

    End Sub

#End Region

#Region " Fading "

    ''' <summary>
    ''' Gain change per 100 ms tick, computed from the level at the moment a fade starts.
    ''' </summary>
    Private FadeInStep As Double
    Private FadeOutStep As Double

    ''' <summary>
    ''' Each fade start is ignored while a fade of its kind is running. A fade-out clears
    ''' IsFadingIn, so a running fade-in timer stops on its next tick.
    ''' </summary>
    Private IsFadingIn As Boolean = False
    Private IsFadingout As Boolean = False

    Private Sub FadeIn()

        If IsFadingIn = False Then

            ' The target is split into ten steps per second; for example, 0.4 over 4 s gives 0.01
            ' per tick.
            FadeInStep = (TargetVolume * My.Settings.MasterVolume) / FadeInDuration / 10

            ' A System.Timers.Timer raises Elapsed on a thread-pool thread, so fade volume changes
            ' and notifications come from that thread.
            Dim FadeTimer As New Timers.Timer(100)

            AddHandler FadeTimer.Elapsed, AddressOf DoFadeInStep

            IsFadingIn = True

            FadeTimer.Start()

        End If

    End Sub

    Private Sub DoFadeInStep(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        If WaveController IsNot Nothing Then

            ' Stops this timer when a fade-out has taken over.
            If IsFadingIn = False Then
                DirectCast(sender, Timers.Timer).Stop()
                RemoveHandler DirectCast(sender, Timers.Timer).Elapsed, AddressOf DoFadeInStep
                Exit Sub
            End If

            WaveController.Volume += FadeInStep
            RaisePropertyChanged("ActualVolume")

            ' The end point is computed on each tick, so a master-volume change during the fade
            ' moves it.
            If WaveController.Volume >= TargetVolume * My.Settings.MasterVolume Then

                DirectCast(sender, Timers.Timer).Stop()
                RemoveHandler DirectCast(sender, Timers.Timer).Elapsed, AddressOf DoFadeInStep
                IsFadingIn = False

            End If

        End If

    End Sub

    Private Sub FadeOut()

        If IsFadingOut = False Then

            ' The fade spans FadeOutDuration seconds, or the rounded time left if that is shorter.
            ' For example, gain 0.5, master 1, 3 s left and FadeOutDuration 5 give 0.5 / 3 / 10,
            ' about 0.0167 per tick.
            Dim SecondsRemaining As Integer = Math.Round((WaveController.TotalTime - WaveController.CurrentTime).TotalSeconds)

            If FadeOutDuration < SecondsRemaining Then
                FadeOutStep = (WaveController.Volume * My.Settings.MasterVolume) / FadeOutDuration / 10
            Else
                FadeOutStep = (WaveController.Volume * My.Settings.MasterVolume) / SecondsRemaining / 10
            End If

            Dim FadeTimer As New Timers.Timer(100)

            AddHandler FadeTimer.Elapsed, AddressOf DoFadeOutStep

            ' Cancels any running fade-in; its timer stops on its next tick.
            IsFadingIn = False
            IsFadingOut = True

            FadeTimer.Start()

        End If

    End Sub

    Private Sub DoFadeOutStep(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        If WaveController IsNot Nothing Then

            ' A stop made elsewhere ends the fade early and clears the flag.
            If IsStopped Then
                DirectCast(sender, Timers.Timer).Stop()
                RemoveHandler DirectCast(sender, Timers.Timer).Elapsed, AddressOf DoFadeOutStep
                IsFadingOut = False
                Exit Sub
            End If

            WaveController.Volume -= FadeOutStep
            RaisePropertyChanged("ActualVolume")

            ' At zero the cue either comes back up, when the reader loops and no Stop asked for
            ' the fade, or the output is stopped.
            If WaveController.Volume <= 0 Then

                DirectCast(sender, Timers.Timer).Stop()
                RemoveHandler DirectCast(sender, Timers.Timer).Elapsed, AddressOf DoFadeOutStep
                IsFadingOut = False

                If Reader.EnableLooping = True _
                AndAlso PreventLoop = False Then
                    If FadeInDuration > 0 Then
                        Me.FadeIn()
                    Else
                        WaveController.Volume = TargetVolume * My.Settings.MasterVolume
                        RaisePropertyChanged("ActualVolume")
                    End If
                Else
                    AsioOutput.Stop()

                    RaisePropertyChanged("IsPlaying")
                    RaisePropertyChanged("IsStopped")
                    RaisePropertyChanged("IsPaused")
                End If

            End If

        End If

    End Sub

#End Region

#End Region

#Region " Volume and Pan "
    ''' <summary>
    ''' The default level of 0.5 matches TargetVolume's default.
    ''' </summary>
    Private VolumeProperty As Single = 0.5
    Public Overrides Property Volume As Single
        Get
            Return VolumeProperty
        End Get
        Set(value As Single)

            ' Clamped to 0..1, e.g. 1.3 becomes 1. The live channel gain is scaled by the master
            ' volume, as in Play.
            If value > 1 Then
                value = 1
            ElseIf value < 0 Then
                value = 0
            End If

            VolumeProperty = value
            RaisePropertyChanged("Volume")

            If WaveController IsNot Nothing Then
                WaveController.Volume = value * My.Settings.MasterVolume
                RaisePropertyChanged("ActualVolume")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The gain actually applied, including the master volume and any fade in progress; 0 before a
    ''' chain exists.
    ''' </summary>
    Public ReadOnly Property ActualVolume As Single
        Get
            If WaveController IsNot Nothing Then
                Return WaveController.Volume
            End If

            Return 0

        End Get
    End Property

    Private PanProperty As Single = 0
    Public Overrides Property Pan As Single
        Get
            Return PanProperty
        End Get
        Set(value As Single)

            ' Clamped to the range -1 to 1, so -1.5 becomes -1, and applied to the live channel at
            ' once.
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

    Private EnableLoopProperty As Boolean = True
    Public Overrides Property EnableLoop As Boolean
        Get
            Return EnableLoopProperty
        End Get
        Set(value As Boolean)
            ' The value is also pushed to a live reader, so the change takes effect during
            ' playback.
            EnableLoopProperty = value

            If Reader IsNot Nothing Then
                Reader.EnableLooping = value
            End If

            RaisePropertyChanged("Loop")
        End Set
    End Property

    ''' <summary>
    ''' Set by Stop and cleared when the output stops. While it is set, a fade-out that reaches zero
    ''' stops the output instead of looping.
    ''' </summary>
    Private PreventLoop As Boolean = False

#End Region

#Region " Channels List "

    Private ChannelsListProperty As List(Of DeviceChannel) = Nothing
    ''' <summary>
    ''' Read only when Play builds a chain, so a new list takes effect with the next new chain.
    ''' </summary>
    Public Overrides Property ChannelsList As List(Of DeviceChannel)
        Get
            Return ChannelsListProperty
        End Get
        Set(value As List(Of DeviceChannel))
            ChannelsListProperty = value

            RaisePropertyChanged("ChannelsList")
        End Set
    End Property

#End Region

End Class
End Namespace
