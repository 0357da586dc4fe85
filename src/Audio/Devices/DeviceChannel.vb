' Describes one channel slot on an audio device: its start channel ID, channel type, default flag,
' enabled flag and display name. Each property setter raises PropertyChanged, so bound views
' follow changes. Equals compares ID, type, default flag and name, but not IsEnabled. Only the
' stereo type maps to channel numbers, as a pair beginning at ChannelID. The event is marked
' NonSerialized, so serializing an instance leaves out its subscribers.
Imports System.ComponentModel
Imports NAudio.CoreAudioApi
Namespace Audio.Devices
<Serializable>
Public Class DeviceChannel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Setters call this with their own property name. It does not compare old and new values, so
    ''' assigning an unchanged value still raises the event.
    ''' </summary>
    Public Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' Leaves every field at its declared default: stereo, ID -1, not default, not enabled, name
    ''' "Audio Channel".
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Assigns through the properties, so each assignment raises PropertyChanged.
    ''' </summary>
    Public Sub New(CID As Integer, Typ As DeviceChannelType, Def As Boolean)
        ChannelID = CID
        ChannelType = Typ
        IsDefault = Def
    End Sub


    ''' <summary>
    ''' Requires the exact DeviceChannel type, so instances of derived types never compare equal.
    ''' IsEnabled is ignored, so two channels that differ only in enabled state are equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj.GetType IsNot GetType(DeviceChannel) Then
            Return False
        End If

        Dim O As DeviceChannel

        O = obj

        If ChannelID = O.ChannelID AndAlso ChannelType = O.ChannelType AndAlso IsDefault = O.IsDefault AndAlso Name = O.Name Then
            Return True
        End If

        Return False
    End Function

    Private ChannelTypeProperty As DeviceChannelType = DeviceChannelType.Stereo
    Public Property ChannelType As DeviceChannelType
        Get
            Return ChannelTypeProperty
        End Get
        Set(value As DeviceChannelType)
            ChannelTypeProperty = value
            RaisePropertyChanged("ChannelType")
        End Set
    End Property

    ''' <summary>
    ''' -1 marks a channel with no assigned ID, and GetChannelNumbers returns Nothing for it.
    ''' </summary>
    Private ChannelIDProperty As Integer = -1
    Public Property ChannelID As Integer
        Get
            Return ChannelIDProperty
        End Get
        Set(value As Integer)
            ChannelIDProperty = value
            RaisePropertyChanged("ChannelID")
        End Set
    End Property

    Private IsDefaultProperty As Boolean = False
    Public Property IsDefault As Boolean
        Get
            Return IsDefaultProperty
        End Get
        Set(value As Boolean)
            IsDefaultProperty = value
            RaisePropertyChanged("IsDefault")
        End Set
    End Property

    Private IsEnabledProperty As Boolean = False
    Public Property IsEnabled As Boolean
        Get
            Return IsEnabledProperty
        End Get
        Set(value As Boolean)
            IsEnabledProperty = value
            RaisePropertyChanged("IsEnabled")
        End Set
    End Property

    Private NameProperty As String = "Audio Channel"
    Public Property Name As String
        Get
            Return NameProperty
        End Get
        Set(value As String)
            NameProperty = value
            RaisePropertyChanged("Name")
        End Set
    End Property

    ''' <summary>
    ''' For a stereo channel with ChannelID 4, this returns {4, 5}. It returns Nothing for an
    ''' unassigned ID or for any non-stereo type.
    ''' </summary>
    Public Function GetChannelNumbers() As Integer()
        If ChannelID = -1 Then
            Return Nothing
        End If

        If ChannelType = DeviceChannelType.Stereo Then
            Dim A As Integer() = New Integer(1) {}
            A(0) = ChannelID
            A(1) = ChannelID + 1

            Return A
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Depends only on the type, so an unassigned stereo channel still reports 2.
    ''' </summary>
    Public Function GetChannelCount() As Integer
        If ChannelType = DeviceChannelType.Stereo Then
            Return 2
        End If

        Return 0
    End Function

    <NonSerialized> Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class


End Namespace
