' Serializable cue actions: nothing, pause, next, or advance at end.
Namespace Cues
<Serializable>
Public Enum CueActions

    [Nothing]

    Pause

    [Next]

    AdvanceAtEnd

End Enum
End Namespace
