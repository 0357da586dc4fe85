Namespace Audio.Devices
End Namespace
