Namespace Cues
Public Enum TransportActions

    ''' <summary>
    ''' Order matches the Transport Action combo items, because the settings store the selected
    ''' index.
    ''' </summary>
    StopSpecificCue

    StopAllActiveCues

End Enum
End Namespace
