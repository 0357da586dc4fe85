' Transport operations: stop or start cues, bump status, auto pan, auto fade.
Namespace Cues
Public Enum TransportActions

    StopSpecificCue

    StopAllActiveCues

    StartCue

    BumpCueStatus

    AutoPan

    AutoFade

End Enum
End Namespace
