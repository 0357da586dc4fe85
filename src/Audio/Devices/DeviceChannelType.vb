' Names the layout of a device channel; Stereo is its only member.
Namespace Audio.Devices
<Serializable>
Public Enum DeviceChannelType

    Stereo

End Enum

End Namespace
