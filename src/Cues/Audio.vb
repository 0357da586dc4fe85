Imports NAudio.Wave
Imports Q2Q.Audio.Devices
Imports Q2Q.Audio.Helpers
Imports System.ComponentModel
Imports System.IO
Imports System.Timers
Imports Q2Q.Cues

Namespace Cues
''' <summary>
''' Player, CurrentTime and StopTimer are not serialized. A restored cue has no player and builds
''' one in Play, while the cached TotalTimeProperty is kept.
''' </summary>
<Serializable()> _
Partial Public Class Audio : Inherits CueBase

    <NonSerialized()>
    Public WithEvents Player As Global.Q2Q.Audio.Players.PlayerBase = Nothing

    Private FileNameProperty As String
    ''' <summary>
    ''' The location of this cue's file
    ''' </summary>
    ''' <value>This cue's audio file</value>
    ''' <returns>This cue's audio file</returns>
    ''' <remarks>The new path is handed to the player the next time Play is called.</remarks>
    Public Property FileName() As String
        Get
            Return FileNameProperty
        End Get
        Set(ByVal value As String)
            ' An equal value returns early, so no change notifications are raised.
            If FileNameProperty = value Then
                Exit Property
            Else
                FileNameProperty = value
                ' The cached length was the old file's.
                TotalTimeProperty = Nothing
                RaisePropertyChanged("FileName")
                RaisePropertyChanged("ShortFileName")
                RaisePropertyChanged("TextDisplay")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fallback order is Description, then file name, then "Audio Cue", the same as ToString. With
    ''' no file, ShortFileName gives "No File Selected", so that text is shown.
    ''' </summary>
    Public ReadOnly Property TextDisplay As String
        Get
            If Not Me.Description Is Nothing AndAlso Not Me.Description = "" Then
                Return Me.Description
            ElseIf Not Me.ShortFileName Is Nothing AndAlso Not Me.ShortFileName = "" Then
                Return ShortFileName
            Else
                Return "Audio Cue"
            End If
        End Get
    End Property

    Public ReadOnly Property ShortFileName() As String
        Get
            If Me.FileName Is Nothing OrElse Me.FileName = "" Then
                Return "No File Selected"
            Else
                Return FileIO.FileSystem.GetName(Me.FileName)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Set from settings when the cue is constructed. Unlike Pan, volume is not clamped here.
    ''' </summary>
    Private VolumeProperty As Single = My.Settings.DefaultVolume
    ''' <summary>
    '''This is this cue's current volume. Use this at your leisure.
    ''' </summary>
    ''' <value>This cue's current volume.</value>
    ''' <returns>This cue's current volume.</returns>
    ''' <remarks>If this cue has a player object, setting this value will pass it to that object so you can change the volume on the fly. This is the primary way that adjusting volume is intended to work.</remarks>
    Public Property Volume() As Single
        Get
            Return VolumeProperty
        End Get
        Set(ByVal value As Single)
            VolumeProperty = value
            RaisePropertyChanged("Volume")
            If Not Player Is Nothing Then
                Player.TargetVolume = value
            End If
        End Set
    End Property

    Private PanProperty As Single = 0
    ''' <summary>
    '''This is this cue's Pan. Use this at your leisure.
    ''' </summary>
    ''' <value>This cue's current pan.</value>
    ''' <returns>This cue's current pan.</returns>
    ''' <remarks>Pan must be set between -1 and 1. If this cue has a player object, setting this value will pass it to that object so you can change the pan on the fly.</remarks>
    Public Property Pan() As Single
        Get
            Return PanProperty
        End Get
        Set(ByVal value As Single)
            ' Clamped to the range -1 to 1. For example, 1.5 is stored as 1 and -3 as -1.
            If value > 1 Then value = 1
            If value < -1 Then value = -1
            PanProperty = value
            RaisePropertyChanged("Pan")
            If Not Player Is Nothing Then
                Player.Pan = value
            End If
        End Set
    End Property

    Dim FadeInDurationStatic As String = "FadeInDuration"
    Private FadeInDurationProperty As Double = My.Settings.DefaultFadeIn
    ''' <summary>
    ''' The time it should take to fade in when playback first starts.
    ''' </summary>
    ''' <value>A length of time, in seconds, to fade in.</value>
    ''' <returns>A length of time, in seconds, to fade in.</returns>
    ''' <remarks>The value is limited so that both fades fit within the file's length. If this cue has a player object, the value is passed on to it.</remarks>
    Public Property FadeInDuration() As Double
        Get
            Return FadeInDurationProperty
        End Get
        Set(ByVal value As Double)
            ' Both fades must fit in the file. For a 10 s file with a 3 s fade-out, a 9 s fade-in
            ' is stored as 7. When the length is 0, the set is ignored and the old value stays.
            If value + FadeOutDuration > TotalTime.TotalSeconds Then
                If TotalTime.TotalSeconds = 0 Then
                    Exit Property
                Else
                    value = TotalTime.TotalSeconds - FadeOutDuration
                End If
            End If
            FadeInDurationProperty = value
            RaisePropertyChanged(FadeInDurationStatic)
            If Not Player Is Nothing Then
                ' This passes the stored, already-limited value, not the raw input.
                Player.FadeInDuration() = FadeInDuration
            End If
        End Set
    End Property

    Dim FadeOutDurationStatic As String = "FadeOutDuration"
    Private FadeOutDurationProperty As Double = My.Settings.DefaultFadeOut
    ''' <summary>
    ''' The time it should take to fade out.
    ''' </summary>
    ''' <value>A length of time, in seconds, to fade out.</value>
    ''' <returns>A length of time, in seconds, to fade out.</returns>
    ''' <remarks>The value is limited so that both fades fit within the file's length. If this cue has a player object, the value is passed on to it.</remarks>
    Public Property FadeOutDuration() As Double
        Get
            Return FadeOutDurationProperty
        End Get
        Set(value As Double)
            ' This mirrors FadeInDuration. For a 10 s file with a 4 s fade-in, an 8 s fade-out
            ' becomes 6.
            If value + FadeInDuration > TotalTime.TotalSeconds Then
                If TotalTime.TotalSeconds = 0 Then
                    Exit Property
                Else
                    value = TotalTime.TotalSeconds - FadeInDuration
                End If
            End If
            FadeOutDurationProperty = value
            RaisePropertyChanged(FadeOutDurationStatic)
            If Not Player Is Nothing Then
                Player.FadeOutDuration = value
            End If
        End Set
    End Property

    Private EnableLoopingProperty As Boolean = False
    ''' <summary>
    ''' Determines whether this cue, when playback ends, will start playing again or stop.
    ''' </summary>
    ''' <value>True or False</value>
    ''' <returns>True or False</returns>
    ''' <remarks>When set, this not only sets its settings, but, if currently playing on a player object, that player object will change its settings to reflect. This is primarily how this setting is intended to be used. This cue will always use the last setting used in its player object.</remarks>
    Public Property EnableLooping() As Boolean
        Get
            Return EnableLoopingProperty
        End Get
        Set(ByVal value As Boolean)
            EnableLoopingProperty = value
            RaisePropertyChanged("EnableLooping")
            If Not Player Is Nothing Then
                Player.EnableLoop = value
            End If
        End Set
    End Property

    <NonSerialized()>
    Private CurrentTimeProperty As String = ""
    ''' <summary>
    ''' Updates the time displayed for this cue. Set by a playback. When 00:00:00, tries to stop its player to halt all playback.
    ''' </summary>
    ''' <value>A time displayed as a string, usually in 00:00:00 format</value>
    ''' <returns>A time displayed as a string.</returns>
    ''' <remarks></remarks>
    Public Property CurrentTime As String
        Get
            Return CurrentTimeProperty
        End Get
        Set(value As String)
            CurrentTimeProperty = value
            RaisePropertyChanged("CurrentTime")
            ' "00:00:00" is taken as end of playback. A looping player keeps running, and
            ' otherwise the stop is deferred through DelayStop.
            If value = "00:00:00" AndAlso Not Player Is Nothing Then
                If Player.EnableLoop = True Then
                    'Dont bother
                Else
                    DelayStop()
                End If

            End If
        End Set
    End Property

    Private TotalTimeProperty As TimeSpan = Nothing
    ''' <summary>
    ''' Informs this cue of a known length of time that its file contains
    ''' </summary>
    ''' <value>a TimeSpan of how long this cue's file is.</value>
    ''' <returns>How long this cue's file is.</returns>
    ''' <remarks>If this value wasn't possibly set yet and you wish to know how long this file is, call this value with TotalTime.TotalSeconds.</remarks>
    Public ReadOnly Property TotalTime As TimeSpan
        Get
            ' A TimeSpan compared with Nothing is compared with zero, so a zero length is never
            ' cached. A missing file returns zero and is checked again on the next read.
            If TotalTimeProperty = Nothing Then
                If FileIO.FileSystem.FileExists(FileName) Then
                    ' The reader is opened only to read the length and is disposed straight after.
                    ' A format it cannot read throws from this getter.
                    Dim TotalTimeTemp As New MediaFoundationReader(FileName)
                    TotalTimeProperty = TotalTimeTemp.TotalTime
                    TotalTimeTemp.Dispose()
                    Return TotalTimeProperty
                Else
                    Return New TimeSpan(0)
                End If

            End If
            Return TotalTimeProperty
        End Get
    End Property

    Private ChannelsListProperty As List(Of DeviceChannel)
    Public Property ChannelsList As List(Of DeviceChannel)
        Get
            Return ChannelsListProperty
        End Get
        Set(value As List(Of DeviceChannel))
            ChannelsListProperty = value
            RaisePropertyChanged("ChannelsList")
        End Set
    End Property

    ''' <summary>
    ''' The player is released here. The next Play builds a new one and reapplies every stored
    ''' setting.
    ''' </summary>
    Private Sub Player_PlaybackStopped() Handles Player.PlaybackStopped
        Player.Dispose()
        Player = Nothing
        Status = CueStatus.Standby
        My.Application.Show.Console.SendMessage("Cue #" & Number & " is stopped.")
        ' The cue ended when its remaining time ran out, rather than being stopped.
        ProcessAutoFollow(Me, CurrentTime = "00:00:00")
    End Sub

    Private Sub Player_TimeUpdated(sender As Object, e As TimeUpdatedEventArgs) Handles Player.TimeUpdated
        CurrentTime = e.NewTime
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(ByVal ParentCueNumber As String)
        MyBase.New(ParentCueNumber)
    End Sub

    ''' <summary>
    ''' Sets the cue to a ready state.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReadyCue()
        Status = CueStatus.Cued
        My.Application.Show.Console.SendMessage("Cue #" & Number & " Is Cued")
    End Sub

    ''' <summary>
    ''' Tells this cue to start playback.
    ''' </summary>
    ''' <remarks>Oftentimes this cue will not have any settings and will wait on it until it actually begins playback. This function will initialize a Player object and pass it any preset settings, including channels already assigned to this cue. This is the primary way of starting playback.</remarks>
    Public Sub Play()
        'A variety of tasks to accomplish
        'Checks to see if the file of this cue exists. If not, inform the user.
        If FileIO.FileSystem.FileExists(Me.FileName) Then
        Else
            My.Application.Show.Console.SendMessage("A cue attempted to play a non-existant file. This cue may not have had a file selected yet.")
            Exit Sub
        End If
        'Check if this cue ever played before
        If Player Is Nothing Then
            ' A new player gets all stored settings. An existing one only gets the path below,
            ' because the property setters already pushed every other change to it.
            Select Case My.Settings.PlayerType
                Case Global.Q2Q.Audio.Players.PlayerTypes.Wasapi
                    Player = New Global.Q2Q.Audio.Players.WasapiPlayer(Me.FileName)
                Case Global.Q2Q.Audio.Players.PlayerTypes.Asio
                    Player = New Global.Q2Q.Audio.Players.AsioPlayer(Me.FileName)
                Case Else
                    Player = New Global.Q2Q.Audio.Players.WavePlayer(Me.FileName)
            End Select
            Player.FadeInDuration = Me.FadeInDuration
            Player.FadeOutDuration = Me.FadeOutDuration
            Player.TargetVolume = Volume
            Player.Pan = Pan
            Player.EnableLoop = EnableLooping
            My.Application.Show.Console.SendMessage("Cue #" & Number & " asked to play.")
            'If not, initialize this new object with settings already provided in this object
        Else
            Player.File = FileName
        End If

        'Channels Stuff
        Player.ChannelsList = ChannelsList

        Player.Play(True)

        'Update this cue's status that it's now playing
        Status = CueStatus.Active
        ProcessAutoStart(Me, True)

    End Sub

    ''' <summary>
    ''' Pauses playback of this cue.
    ''' </summary>
    Public Sub Pause()
        If Player Is Nothing Then
            My.Application.Show.Console.SendMessage("A cue attempted to pause itself when it wasn't playing.")
            Exit Sub
        Else
        End If
        My.Application.Show.Console.SendMessage("Cue #" & Number & " asked to pause.")
        Player.Pause()
    End Sub

    Public Overrides Sub Start()
        Play()
    End Sub

    ''' <summary>
    ''' Tells the cue to stop playback
    ''' </summary>
    ''' <param name="UseFade">True if the cue should fade, False if the cue should stop immediately.</param>
    ''' <remarks></remarks>
    Public Overrides Sub [Stop](Optional UseFade As Boolean = True)
        ' Exceptions from the player are swallowed, so Stop never throws to its caller.
        Try
            If Player Is Nothing Then
                My.Application.Show.Console.SendMessage("A cue attempted to stop itself when it wasn't playing.")
                Exit Sub
            Else
            End If
            My.Application.Show.Console.SendMessage("Cue #" & Number & " asked to stop")
            Player.Stop(UseFade)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Uses a one-shot 1500 ms timer. The guard keeps repeated "00:00:00" updates from starting a
    ''' second timer while one is pending.
    ''' </summary>
    Private Sub DelayStop()
        If StopTimer Is Nothing Then
            StopTimer = New Timer
            StopTimer.Interval = 1500
            StopTimer.AutoReset = False
            StopTimer.Start()
        End If
    End Sub

    <NonSerialized()>
    Private WithEvents StopTimer As Timer
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread. The timer is cleared first so a
    ''' later end of playback can arm it again.
    ''' </summary>
    Private Sub StopTimerElapsed(sender As Object, e As EventArgs) Handles StopTimer.Elapsed
        StopTimer.Dispose()
        StopTimer = Nothing
        Try
            ' Player may already be Nothing if PlaybackStopped ran during the delay.
            If Not Player Is Nothing Then
                Player.Stop(False)
            End If
        Catch
        End Try
    End Sub

    Public Overrides Sub Standby()
        Status = CueStatus.Standby
    End Sub

    ''' <summary>
    ''' Keep in step with TextDisplay so lists and templates show the same name.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Not Me.Description Is Nothing AndAlso Not Me.Description = "" Then
            Return Me.Description
        ElseIf Not Me.ShortFileName Is Nothing AndAlso Not Me.ShortFileName = "" Then
            Return ShortFileName
        Else
            Return "Audio Cue"
        End If
    End Function

    ''' <summary>
    ''' A cancelled dialog leaves FileName unchanged. The length is cached into TotalTimeProperty so
    ''' fade limits use the chosen file.
    ''' </summary>
    Public Sub LoadFile()
        ' OnSelected, in the newer half of this class, shows the dialog and reads the file's length.
        RaiseSelected()
    End Sub

    ''' <summary>
    ''' Cancel returns Nothing, not an empty list. An unreadable file throws out of the loop, and
    ''' none of the list is returned.
    ''' </summary>
    Public Shared Function LoadMultipleFilesToCues() As List(Of Audio)
        Dim AudioList As New List(Of Audio)
        Dim open As New Microsoft.Win32.OpenFileDialog
        open.CheckFileExists = True
        open.CheckPathExists = True
        open.Filter = "All Audio Files|*.mp3;*.wav;*.aif;*.aiff;*.ogg;*.bwav;*.wma"
        open.Title = "Select a group of audio files to add as Audio Cues."
        open.Multiselect = True
        If open.ShowDialog = False Then Return Nothing
        For Each filePath In open.FileNames
            ' Empty entries are skipped, so no cue is created without a file.
            If filePath = "" Then Continue For
            Dim newaudio As New Audio
            newaudio.FileName = filePath
            Dim AudioFileOnDispose As New MediaFoundationReader(filePath)
            newaudio.TotalTimeProperty = AudioFileOnDispose.TotalTime
            AudioFileOnDispose.Dispose()
            AudioList.Add(newaudio)
        Next

        Return AudioList

    End Function

End Class
End Namespace
