Imports System.Timers
Imports System.Media
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports System.IO
Imports System.Xml.Serialization
Imports NAudio.Wave
Imports NAudio.MediaFoundation
Imports Q2Q.Audio.Helpers
Imports Q2Q.UI

Namespace Audio.Players

    ''' <summary>
    ''' Uses NAudio to Play a file.
    ''' </summary>
    <Serializable()>
    Partial Public Class WavePlayer
        Inherits PlayerBase
        Implements IDisposable


        ''' <summary>
        ''' WithEvents wires WavePlayer_PlaybackStopped to whichever instance is assigned to this
        ''' field.
        ''' </summary>
        <XmlIgnore()> _
        <NonSerialized()> _
        Private WithEvents WavePlayerProperty As WaveOutEvent

        Private Property WavePlayer As WaveOutEvent
            Get
                Try
                    Return WavePlayerProperty
                Catch
                    Return Nothing
                End Try
            End Get
            Set(value As WaveOutEvent)
                WavePlayerProperty = value
                RaisePropertyChanged("WavePlayer")
            End Set
        End Property

        <XmlIgnore()> _
        <NonSerialized()> _
        Private WaveControllerProperty As WaveChannel32


        Private Property WaveController As WaveChannel32
            Get
                Return WaveControllerProperty
            End Get
            Set(value As WaveChannel32)
                WaveControllerProperty = value
                RaisePropertyChanged("WaveController")
            End Set
        End Property

        ''' <summary>
        ''' WithEvents wires Reader_DoRead to whichever reader is assigned to this field.
        ''' </summary>
        <XmlIgnore()> _
        <NonSerialized()> _
        Private WithEvents ReaderProperty As LoopingAudioFileReader = Nothing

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
        ''' With no device created, the player counts as stopped, not playing or paused.
        ''' </summary>
        Public Overrides ReadOnly Property IsPlaying As Boolean
            Get
                If WavePlayer IsNot Nothing Then
                    Return WavePlayer IsNot Nothing AndAlso WavePlayer.PlaybackState = PlaybackState.Playing
                Else
                    Return False
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property IsStopped As Boolean
            Get
                If WavePlayer IsNot Nothing Then
                    Return WavePlayer IsNot Nothing AndAlso WavePlayer.PlaybackState = PlaybackState.Stopped
                Else
                    Return True
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property IsPaused As Boolean
            Get
                If WavePlayer IsNot Nothing Then
                    Return WavePlayer IsNot Nothing AndAlso WavePlayer.PlaybackState = PlaybackState.Paused
                Else
                    Return False
                End If
            End Get
        End Property

        Private _PreviousFile As String = ""
        Private Property PreviousFile As String
            Get
                Return _PreviousFile
            End Get
            Set(value As String)
                _PreviousFile = value
            End Set
        End Property
        Private VolumeProperty As Single = 0.5
        ''' <summary>
        ''' Represents the Volume of the player.
        ''' </summary>
        ''' <value>Single</value>
        ''' <returns>Single</returns>
        ''' <remarks>Expects a value of between 0.0f and 1.0f</remarks>
        Public Overrides Property Volume As Single
            Get
                Return VolumeProperty
            End Get
            Set(value As Single)
                ' Out-of-range values are clamped to 0.0–1.0, not rejected.
                If value > 1.0F Then
                    value = 1.0F
                ElseIf value < 0.0F Then
                    value = 0.0F
                End If
                VolumeProperty = value
                RaisePropertyChanged("Volume")
                If WaveController IsNot Nothing Then
                    ' The device volume is the cue volume scaled by the master volume. For
                    ' example, 0.5 × 0.8 gives 0.4. The Volume property keeps the unscaled value.
                    WaveController.Volume = value * My.Settings.MasterVolume
                    RaisePropertyChanged("ActualVolume")
                End If
            End Set
        End Property

        Public ReadOnly Property ActualVolume As Single
            Get
                If WaveController IsNot Nothing Then
                    Return WaveController.Volume
                Else
                    Return 0.0F
                End If
            End Get
        End Property

        Private PanProperty As Single = 0.0F
        ''' <summary>
        ''' Represents the Audio Pan of the player
        ''' </summary>
        ''' <value>Single</value>
        ''' <returns>Single</returns>
        ''' <remarks>Expects a value between -1.0 and 1.0. A value of 0.0 represents no pan (center)</remarks>
        Public Overrides Property Pan As Single
            Get
                Return PanProperty
            End Get
            Set(value As Single)
                ' Out-of-range values are clamped to -1.0–1.0, not rejected.
                If value > 1.0F Then
                    value = 1.0F
                ElseIf value < -1.0F Then
                    value = -1.0F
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
                EnableLoopProperty = value
                If Reader IsNot Nothing Then
                    Reader.EnableLooping = value
                End If

                RaisePropertyChanged("Loop")
            End Set
        End Property

        ''' <summary>
        ''' Set by Stop and cleared when the device reports that it stopped. While set, a finished
        ''' fade-out stops the device instead of fading back in.
        ''' </summary>
        Private PreventLoop As Boolean = False


        Private Sub WavePlayer_PlaybackStopped(sender As Object, e As NAudio.Wave.StoppedEventArgs) Handles WavePlayerProperty.PlaybackStopped
            PreventLoop = False
            RaisePropertyChanged("IsPlaying")
            RaisePropertyChanged("IsStopped")
            ' e.Exception carries any device error and is passed to the console.
            RaisePlaybackStopped()
            My.Application.Show.Console.SendMessage("Audio cue playback was stopped.", e.Exception, True)
        End Sub

        Private Sub Reader_DoRead(sender As Object, e As EventArgs) Handles ReaderProperty.DoRead
            Dim RemainingTime As TimeSpan = Reader.TotalTime - Reader.CurrentTime
            ' This runs once per buffer read by the device, not on a fixed clock. A non-looping
            ' cue starts its own fade-out when the remaining time drops to FadeOutDuration.
            ' IsFadingOut keeps later reads from restarting it.
            If RemainingTime.TotalSeconds <= FadeOutDuration AndAlso EnableLoop = False AndAlso IsFadingOut = False Then
                'Begin Fade
                FadeOut()
            End If
            ' Reports the time remaining, not the time elapsed. TimeSpan.Hours wraps at 24, so any
            ' whole days are dropped from the text.
            RaiseTimeUpdated(RemainingTime.Hours.ToString("D2") & ":" & RemainingTime.Minutes.ToString("D2") & ":" & RemainingTime.Seconds.ToString("D2"))
        End Sub

        Private Sub ProcessVolumeChange(sender As Object, e As EventArgs)
            If WaveController IsNot Nothing Then
                ' This rescales the current output whenever the master volume changes. During a
                ' fade it sets a new level, and the next tick continues from there.
                WaveController.Volume = Me.TargetVolume * My.Settings.MasterVolume
            End If
        End Sub

        ''' <summary>
        '''  Returns a new instance of the WavePlayer Class
        ''' </summary>
        ''' <param name="FileToPlay">The path and file name to play.</param>
        ''' <remarks>No validation is performed on input. Call will throw an exception if FileToPlay is invalid. 
        ''' Supported File Types:
        ''' <para>MP3 (below Version 3, unless patent restrictions have expired or you have a license)</para> 
        ''' <para>WAV (PCM/ADPCM) - 8 and 16 bit</para>
        ''' <para>AIFF</para>
        ''' <para>WMA (if you have the Windows Media Format 9+ SDK installed)</para></remarks>
        Public Sub New(FileToPlay As String)
            MyBase.New()
            Try
                Me.File = FileToPlay


                ' If MainWindow is not a DesignWindow, the cast throws and the Catch swallows it.
                ' The player then works without following the master volume.
                AddHandler DirectCast(My.Application.MainWindow, DesignWindow).MasterVolumeChanged, AddressOf ProcessVolumeChange
            Catch

            End Try

        End Sub

        ''' <summary>
        ''' Pauses Audio Playback if an AudioCue is currently playing. Has no effect if the AudioCue is already Paused.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Pause()
            If WavePlayer IsNot Nothing Then
                If IsPlaying Then
                    WavePlayer.Pause()
                    RaisePropertyChanged("IsPlaying")
                    RaisePropertyChanged("IsStopped")
                    RaisePropertyChanged("IsPaused")
                    ' This stops the active fade timer so the volume does not change while the
                    ' audio is paused.
                    If IsFadingIn AndAlso FadeInTimer IsNot Nothing Then
                        FadeInTimer.Stop()
                    ElseIf IsFadingOut AndAlso FadeOutTimer IsNot Nothing Then
                        FadeOutTimer.Stop()
                    End If
                End If
            End If
        End Sub
        'Fade Properties
        Private FadeInStep As Double
        Private FadeOutStep As Double

        ''' <summary>
        ''' Elapsed runs on a thread-pool thread, not the UI thread.
        ''' </summary>
        Private FadeInTimer As Timer
        Private IsFadingIn As Boolean = False
        Private IsFadingOut As Boolean = False
        Private FadeOutTimer As Timer

        ''' <summary>
        ''' Starts Audio Playback. Has no effect if the audio cue is already playing. 
        ''' </summary>
        ''' <param name="UseFade">True if fade-in enabled, False to ignore fade.</param>
        ''' <remarks></remarks>
        Public Overrides Sub Play(Optional UseFade As Boolean = True)
            If File Is Nothing OrElse File = "" Then
                My.Application.Show.Console.SendMessage("A Cue Attempted to Play with an Invalid File or URL", Nothing, True)
                Exit Sub
            End If
            If WavePlayer Is Nothing Then
                WavePlayer = New WaveOutEvent()
                WavePlayer.DesiredLatency = My.Settings.PlayerLatency
            End If
            ' A paused device only resumes, so the reader and the WaveChannel32 are kept and not
            ' rebuilt or re-initialised.
            If WavePlayer.PlaybackState <> PlaybackState.Paused Then
                ' A new File disposes the old reader, so the block below opens the new file. The
                ' same file keeps the existing reader and device setup. A reader that failed to
                ' open, or was disposed, leaves nothing to dispose.
                If PreviousFile IsNot Nothing AndAlso PreviousFile <> "" AndAlso PreviousFile <> File Then
                    If Reader IsNot Nothing Then Reader.Dispose()
                    Reader = Nothing
                End If
                ' Setup runs only when there is no reader, which is the first play or after a file
                ' change. Later plays reuse the initialised chain.
                If Reader Is Nothing Then
                    Try
                        Reader = New LoopingAudioFileReader(File)
                    Catch ex1 As Exception
                        ' PlaybackStopped is raised even though nothing started, so subscribers
                        ' still learn that the cue ended.
                        My.Application.Show.Console.SendMessage("There was an error prepping an audio cue for playback!", ex1, True)
                        RaisePlaybackStopped()
                        Exit Sub
                    End Try
                    PreviousFile = File
                    If EnableLoop Then
                        Reader.EnableLooping = True
                    End If

                    WaveController = New WaveChannel32(Reader, Volume:=TargetVolume, Pan:=Pan)
                    RaisePropertyChanged("ActualVolume")
                    ' Without zero padding, WaveChannel32 returns 0 bytes at the end of the
                    ' reader. WaveOutEvent then stops and raises PlaybackStopped. With padding on,
                    ' a non-looping cue would play silence forever.
                    WaveController.PadWithZeroes = False

                    Try
                        If FadeInDuration > 0 AndAlso UseFade Then
                            ' Volume is zeroed before Init, so the first buffer the device pulls
                            ' is already silent when the fade-in starts.
                            WaveController.Volume = 0
                            RaisePropertyChanged("ActualVolume")
                            WavePlayer.Init(WaveController)

                            FadeIn()
                        Else
                            ' This applies the master volume that the constructor value above
                            ' leaves out.
                            WaveController.Volume = TargetVolume * My.Settings.MasterVolume
                            RaisePropertyChanged("ActualVolume")
                            WavePlayer.Init(WaveController)
                        End If
                    Catch ex As Exception
                        My.Application.Show.Console.SendMessage("There was a problem initializing audio playback!", ex, True)
                        RaisePlaybackStopped()
                        Exit Sub
                    End Try
                ElseIf WavePlayer.PlaybackState = PlaybackState.Stopped Then
                    ' A kept chain may have been faded to zero by a stop, so it starts again at the
                    ' level, or with the fade-in, that a new chain gets.
                    WaveController.Volume = If(FadeInDuration > 0 AndAlso UseFade, 0, TargetVolume * My.Settings.MasterVolume)
                    RaisePropertyChanged("ActualVolume")
                    If FadeInDuration > 0 AndAlso UseFade Then FadeIn()
                End If
            End If
            ' The position is set on a play from stopped, and it rewinds a reader kept from an
            ' earlier run. A paused or playing cue carries on from where it is.
            If WavePlayer.PlaybackState = PlaybackState.Stopped Then
                WaveController.CurrentTime = StartTime
            End If
            Try
                WavePlayer.Play()
                ' This restarts a fade timer that Pause stopped, so the fade continues from the
                ' volume it had reached.
                If IsFadingIn AndAlso FadeInTimer IsNot Nothing Then
                    FadeInTimer.Start()
                ElseIf IsFadingOut AndAlso FadeOutTimer IsNot Nothing Then
                    FadeOutTimer.Start()
                End If
            Catch exPlay As Exception
                My.Application.Show.Console.SendMessage("There was a problem starting the audio playback.", exPlay, True)
                ' PlaybackStopped is raised only when the device reports Stopped after the failed
                ' Play call.
                If IsStopped Then
                    RaisePlaybackStopped()
                End If
                Exit Sub
            End Try
            RaisePropertyChanged("IsPlaying")
            RaisePropertyChanged("IsStopped")
            RaisePropertyChanged("IsPaused")
            My.Application.Show.Console.SendMessage("Audio cue playback was started.", Nothing, True)
        End Sub

        ''' <summary>
        ''' Stops Audio Playback and moves to the beginning of the AudioFile. Has no effect if the AudioCue is currently stopped.
        ''' </summary>
        ''' <param name="UseFade">True if Fade Out Enabled, false to ignore fade.</param>
        ''' <remarks></remarks>
        Public Overrides Sub [Stop](Optional UseFade As Boolean = True)

            If IsStopped Then
                Exit Sub
            End If
            ' This is set before the fade starts, so the zero-volume step stops the device instead
            ' of fading back in on a looping cue. The device's PlaybackStopped handler clears it
            ' again.
            PreventLoop = True
            If WavePlayer Is Nothing Then
                Exit Sub
            End If
            ' With a fade, Stop returns at once. The device is stopped later by DoFadeOutStep once
            ' the volume reaches zero.
            If FadeOutDuration > 0 AndAlso UseFade Then
                FadeOut()
            Else
                WavePlayer.Stop()
                RaisePropertyChanged("IsPlaying")
                RaisePropertyChanged("IsStopped")
                RaisePropertyChanged("IsPaused")
            End If
        End Sub

        ''' <summary>
        ''' Sets the volume to 0. Has no effect if the audio cue is already muted or if the file is unable to be read.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Mute()
            If WaveController IsNot Nothing Then
                WaveController.Volume = 0
            End If
        End Sub

        ''' <summary>
        ''' Disposes any objects used by the audio player.
        ''' </summary>
        ''' <remarks>Removes the subscription to the master volume</remarks>
        Public Overrides Sub Dispose() Implements IDisposable.Dispose

            ' Do not change this code.  Put clean-up code in the protected Dispose( disposing As Boolean)
            ' procedure
            Dispose(True)
            GC.SuppressFinalize(Me)

        End Sub

        Protected Overridable Overloads Sub Dispose(disposing As Boolean)

            ' When disposing is true, dispose of all managed resources you're holding
            ' (release event subscriptions, contained objects, etc...)
            ' When disposing is false, only dispose of the native resources
            ' (release COM references, free shared memory blocks, etc...)
            'Remove subscription to the MasterVolumeChanged event
            ' As in the constructor, a main window that is not a DesignWindow is passed over.
            Try
                RemoveHandler DirectCast(My.Application.MainWindow, DesignWindow).MasterVolumeChanged, AddressOf ProcessVolumeChange
            Catch

            End Try

            ' After resources are released, set their references to Nothing
            If disposing Then
                ' The wrapper is released first, then the device, then the reader it reads from.
                If WaveController IsNot Nothing Then
                    Try
                        WaveController.Dispose()
                    Catch ex As Exception
                        My.Application.Show.Console.SendMessage("There was a problem releasing an audio cue's resources. This may cause memory problems.", ex, True)
                    End Try
                    WaveController = Nothing
                End If
                If WavePlayer IsNot Nothing Then
                    WavePlayer.Dispose()
                    RaisePropertyChanged("IsPlaying")
                    RaisePropertyChanged("IsStopped")
                    RaisePropertyChanged("IsPaused")
                    WavePlayer = Nothing
                End If
                If Reader IsNot Nothing Then
                    Reader.Dispose()
                    Reader = Nothing
                End If

            End If

        End Sub

        Private Sub FadeIn()
            If IsFadingIn = False Then
                ' The timer fires every 100 ms, so one second of fade is ten steps. For example, a
                ' target of 0.8, a master of 1.0 and a 2-second fade give 0.04 per step, which
                ' reaches 0.8 after 20 ticks.
                FadeInStep = (TargetVolume * My.Settings.MasterVolume) / FadeInDuration / 10
                FadeInTimer = New Timer(100)
                AddHandler FadeInTimer.Elapsed, AddressOf DoFadeInStep
                IsFadingIn = True
                FadeInTimer.Start()
            End If
        End Sub
        Private Sub DoFadeInStep(sender As Object, e As ElapsedEventArgs)
            If WaveController IsNot Nothing Then
                ' The fade-in was cancelled by FadeOut, so the timer removes itself without
                ' changing the volume.
                If IsFadingIn = False Then
                    DirectCast(sender, Timer).Stop()
                    RemoveHandler DirectCast(sender, Timer).Elapsed, AddressOf DoFadeInStep
                    Exit Sub
                End If

                WaveController.Volume += FadeInStep

                RaisePropertyChanged("ActualVolume")


                ' The fade-in ends at the target volume scaled by the master, matching the level
                ' the step was computed from.
                If WaveController.Volume >= (TargetVolume * My.Settings.MasterVolume) Then
                    DirectCast(sender, Timer).Stop()
                    RemoveHandler DirectCast(sender, Timer).Elapsed, AddressOf DoFadeInStep
                    FadeInTimer = Nothing
                    IsFadingIn = False
                End If
            End If
        End Sub

        Private Sub FadeOut()
            If IsFadingOut = False Then
                Dim RemainingTime As Integer = 0
                ' A looping reader can report a position past the end of one pass, so the modulo
                ' maps it back into the file. For example, a total of 60 s and a current time of
                ' 150 s leave 60 - 30 = 30 s.
                If WaveController.CurrentTime > WaveController.TotalTime Then
                    RemainingTime = CInt(WaveController.TotalTime.TotalSeconds - (WaveController.CurrentTime.TotalSeconds Mod WaveController.TotalTime.TotalSeconds))
                Else
                    RemainingTime = CInt((WaveController.TotalTime - WaveController.CurrentTime).TotalSeconds)
                End If
                ' The fade is squeezed into the time left when the file ends sooner than
                ' FadeOutDuration. For example, volume 0.6 with a 3-second fade and 10 s left
                ' gives 0.02 per step, which is silent after 30 ticks.
                If FadeOutDuration < RemainingTime Then
                    FadeOutStep = (WaveController.Volume / FadeOutDuration) / 10
                Else
                    FadeOutStep = (WaveController.Volume / RemainingTime) / 10
                End If

                FadeOutTimer = New Timer(100)
                AddHandler FadeOutTimer.Elapsed, AddressOf DoFadeOutStep
                ' Clearing IsFadingIn makes a running fade-in timer stop itself on its next tick,
                ' so the two fades never step the volume at the same time.
                IsFadingIn = False
                IsFadingOut = True
                FadeOutTimer.Start()


            End If
        End Sub
        Private Sub DoFadeOutStep(sender As Object, e As ElapsedEventArgs)
            If WaveController IsNot Nothing Then
                ' This stops the timer when the device has already stopped or the fade was
                ' cancelled.
                If IsStopped OrElse IsFadingOut = False Then
                    IsFadingOut = False
                    DirectCast(sender, Timer).Stop()
                    RemoveHandler DirectCast(sender, Timer).Elapsed, AddressOf DoFadeOutStep
                    FadeOutTimer = Nothing
                    Exit Sub
                End If
                Try

                    WaveController.Volume -= FadeOutStep


                    RaisePropertyChanged("ActualVolume")


                    If WaveController.Volume <= 0 Then
                        IsFadingOut = False
                        DirectCast(sender, Timer).Stop()
                        RemoveHandler DirectCast(sender, Timer).Elapsed, AddressOf DoFadeOutStep
                        FadeOutTimer = Nothing
                        ' Reaching silence ends playback unless looping is on and Stop was not
                        ' requested. In that case the cue fades back in and keeps playing.
                        If Reader.EnableLooping AndAlso PreventLoop = False Then
                            If FadeInDuration > 0 Then
                                FadeIn()
                            Else
                                WaveController.Volume = TargetVolume * My.Settings.MasterVolume
                                RaisePropertyChanged("ActualVolume")
                            End If
                        Else
                            If WavePlayer IsNot Nothing Then
                                WavePlayer.Stop()
                                RaisePropertyChanged("IsPlaying")
                                RaisePropertyChanged("IsStopped")
                                RaisePropertyChanged("IsPaused")
                            End If
                        End If
                    End If
                Catch

                End Try
            End If
        End Sub

    End Class

End Namespace

Namespace Audio

    ''' <summary>
    ''' A MediaFoundationReader that can rewind to StartTime at the end of the stream and raises
    ''' DoRead after each Read.
    ''' </summary>
    Public Class LoopingMediaFoundationReader

        Inherits MediaFoundationReader
        Public Property FileStream As Stream
        ''' <summary>
        ''' Initializes a new instance of the LoopingMediaFoundationReader() class
        ''' </summary>
        ''' <param name="File">The path to the media file</param>
        ''' <remarks></remarks>
        Public Sub New(File As String, Optional FileStream As Stream = Nothing)
            MyBase.New(File)
            If File Is Nothing Then
                Me.FileStream = FileStream
                CreateReader(New MediaFoundationReaderSettings)

            End If
        End Sub
        Public Sub New(File As String, Settings As MediaFoundationReaderSettings)
            MyBase.New(File, Settings)
        End Sub


        Private EnableLoopingProperty As Boolean = False

        ''' <summary>
        ''' Specifies if playback should loop back to the start after it reaches the end of a file.
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>Boolean</returns>
        ''' <remarks>By default, this property is set to False</remarks>
        Public Property EnableLooping As Boolean
            Get
                Return EnableLoopingProperty
            End Get
            Set(value As Boolean)
                EnableLoopingProperty = value
            End Set
        End Property

        Private StartTimeProperty As TimeSpan = New TimeSpan(0)
        Public Property StartTime As TimeSpan
            Get
                Return StartTimeProperty
            End Get
            Set(value As TimeSpan)
                ' Changing StartTime also moves the read position to it.
                If StartTimeProperty <> value Then
                    StartTimeProperty = value
                    Me.CurrentTime = StartTime
                End If
            End Set
        End Property

        ''' <summary>
        ''' <para>Reads bytes from looping audio file reader.</para>
        ''' <para>NOTE: Buffer  must be large enough to hold count worth of bytes.</para>
        ''' </summary>
        ''' <param name="buffer"></param>
        ''' <param name="offset"></param>
        ''' <param name="count"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            ' The loop keeps reading until count bytes are filled. Returning fewer than count
            ' tells the caller that the stream has ended.
            Dim totalBytesRead As Integer = 0
            While totalBytesRead < count
                Dim bytesRead As Integer
                Try
                    bytesRead = MyBase.Read(buffer, offset + totalBytesRead, count - totalBytesRead)
                    If bytesRead = 0 Then
                        ' Zero bytes at position 0 means nothing can be read at all. Exiting here
                        ' keeps the loop from seeking forever.
                        If Me.Position = 0 OrElse Not Me.EnableLooping Then
                            ' something wrong with the source stream
                            Exit While
                        End If
                        ' loop
                        Me.CurrentTime = Me.StartTime
                    End If
                    totalBytesRead += bytesRead
                Catch
                    ' A failed read is raised to the output, not retried forever.
                    Throw
                End Try

            End While
            ' DoRead is raised once per Read call, on the thread that called Read, after the
            ' buffer is filled.
            RaiseEvent DoRead(Me, New EventArgs)
            Return totalBytesRead
        End Function

        Public Event DoRead(sender As Object, e As EventArgs)

        ''' <summary>
        ''' When a FileStream is set, the source reader is built from that stream instead of the
        ''' file path. Any failure returns Nothing.
        ''' </summary>
        Protected Overrides Function CreateReader(settings As MediaFoundationReaderSettings) As IMFSourceReader
            Try
                If Me.FileStream IsNot Nothing Then
                    Dim pReader As IMFSourceReader = Nothing
                    MediaFoundationInterop.MFCreateSourceReaderFromByteStream(Me.FileStream, Nothing, pReader)
                    ' deselect all streams, except first audio
                    pReader.SetStreamSelection(MediaFoundationInterop.MF_SOURCE_READER_ALL_STREAMS, False)
                    pReader.SetStreamSelection(MediaFoundationInterop.MF_SOURCE_READER_FIRST_AUDIO_STREAM, True)
                    ' Only the major type and subtype are given, so Media Foundation chooses a
                    ' decoder that outputs PCM or float as settings request.
                    Dim partialMediaType As New MediaType()
                    partialMediaType.MajorType = MediaTypes.MFMediaType_Audio
                    partialMediaType.SubType = If(settings.RequestFloatOutput, AudioSubtypes.MFAudioFormat_Float, AudioSubtypes.MFAudioFormat_PCM)
                    pReader.SetCurrentMediaType(MediaFoundationInterop.MF_SOURCE_READER_FIRST_AUDIO_STREAM, IntPtr.Zero, partialMediaType.MediaFoundationObject)
                    Return pReader
                Else
                    Return MyBase.CreateReader(settings)
                End If
            Catch
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
