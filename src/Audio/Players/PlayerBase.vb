' Defines the common surface that every audio player shares. It holds the settings (file, fade
' durations, target volume and start time), the abstract transport and status members, and the
' events that cues listen to. Derived players raise PlaybackStopped and TimeUpdated through the
' protected helpers and report property changes through RaisePropertyChanged. Because the class is
' a DependencyObject, File is a WPF dependency property, while the other settings are plain fields
' announced through INotifyPropertyChanged.
Imports System.ComponentModel
Imports System.Windows
Imports Q2Q.Audio.Devices

Namespace Audio.Players
<Serializable>
Public MustInherit Class PlayerBase
    Inherits DependencyObject
    Implements INotifyPropertyChanged

#Region " Constructors "

    ''' <summary>
    ''' The file argument is not stored here; derived constructors assign File themselves.
    ''' </summary>
    Public Sub New(ByVal FileToPlay As String)

    End Sub

    Public Sub New()

    End Sub

#End Region

#Region " Property Changed "
    <NonSerialized>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Friend Overloads Sub RaisePropertyChanged(ByVal PropertyName As String)

        ' Raised synchronously on the caller's thread, which during a fade is a timer thread.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))

    End Sub
#End Region

#Region " Events "
    ''' <summary>
    ''' Declared once here, so a cue handles them on whichever player it holds. A derived player
    ''' cannot raise a base class event itself; the subs below raise them for it.
    ''' </summary>
    <NonSerialized>
    Public Event PlaybackStopped(ByVal sender As Object, ByVal e As RoutedEventArgs)
    <NonSerialized>
    Public Event TimeUpdated(ByVal sender As Object, ByVal e As Helpers.TimeUpdatedEventArgs)

    Protected Sub RaisePlaybackStopped()
        RaiseEvent PlaybackStopped(Me, New RoutedEventArgs())
    End Sub

    Protected Sub RaiseTimeUpdated(ByVal NewTime As String)
        RaiseEvent TimeUpdated(Me, New Helpers.TimeUpdatedEventArgs(NewTime))
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' As a dependency property, File can be read or set only on the thread that created the
    ''' player.
    ''' </summary>
    Public Shared ReadOnly FileProperty As DependencyProperty = DependencyProperty.Register("File", GetType(String), GetType(PlayerBase), New PropertyMetadata(Nothing))
    Public Property File() As String
        Get
            Return GetValue(FileProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FileProperty, value)
        End Set
    End Property

    Private FadeInDurationStatic As String = "FadeInDuration"
    Private FadeInDurationProperty As Double = 0
    ''' <summary>
    ''' In seconds; in the ASIO player, 0 means playback starts at full level without a fade-in.
    ''' </summary>
    Public Property FadeInDuration As Double
        Get
            Return FadeInDurationProperty
        End Get
        Set(value As Double)
            FadeInDurationProperty = value
            RaisePropertyChanged(FadeInDurationStatic)
        End Set
    End Property

    Private FadeOutDurationStatic As String = "FadeOutDuration"
    Private FadeOutDurationProperty As Double = 0
    ''' <summary>
    ''' In seconds; the ASIO player starts its fade-out when this much time remains in the file.
    ''' </summary>
    Public Property FadeOutDuration As Double
        Get
            Return FadeOutDurationProperty
        End Get
        Set(value As Double)
            FadeOutDurationProperty = value
            RaisePropertyChanged(FadeOutDurationStatic)
        End Set
    End Property

    Private TargetVolumeProperty As Single = 0.5
    ''' <summary>
    ''' The value is not clamped here. Setting it also sets Volume, so the derived player's clamping
    ''' and live gain update apply.
    ''' </summary>
    Public Property TargetVolume As Single
        Get
            Return TargetVolumeProperty
        End Get
        Set(value As Single)
            TargetVolumeProperty = value
            RaisePropertyChanged("TargetVolume")
            Volume = value
        End Set
    End Property

    Private StartTimeProperty As TimeSpan = New TimeSpan(0)
    Public Property StartTime As TimeSpan
        Get
            Return StartTimeProperty
        End Get
        Set(value As TimeSpan)
            ' A notification is raised only for an actual change. Play seeks to this position when
            ' starting from stopped.
            If StartTimeProperty <> value Then
                StartTimeProperty = value

                RaisePropertyChanged("StartTime")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The cue's channel pairs. Only the WASAPI and ASIO players route channels; Wave output
    ''' ignores it.
    ''' </summary>
    Public Overridable Property ChannelsList As List(Of DeviceChannel)
#End Region

#Region " Playback Status Flags "

    Public MustOverride ReadOnly Property IsPlaying As Boolean
    Public MustOverride ReadOnly Property IsPaused As Boolean
    Public MustOverride ReadOnly Property IsStopped As Boolean

#End Region

#Region " Volume and Pan "
    Public MustOverride Property Volume As Single
    Public MustOverride Property Pan As Single
    Public MustOverride Property EnableLoop As Boolean


#End Region

#Region " Playback Transport "
    ''' <summary>
    ''' Private, so derived players cannot see this flag; AsioPlayer declares its own.
    ''' </summary>
    Private PreventLoop As Boolean = False


    Public MustOverride Sub Play(Optional ByVal UseFade As Boolean = True)
    Public MustOverride Sub [Stop](Optional ByVal UseFade As Boolean = True)
    Public MustOverride Sub Mute()
    Public MustOverride Sub Pause()

#Region " Disposal "

    ''' <summary>
    ''' Empty here; AsioPlayer overrides it to release its chain and its master-volume handler.
    ''' </summary>
    Public Overridable Overloads Sub Dispose()

    End Sub

#End Region

#End Region

End Class
End Namespace
