Namespace Cues

    ''' <summary>
    ''' Audio is 0, so an unassigned Types value reads as Audio.
    ''' </summary>
    Public Enum Types
        Audio   'a cue that plays an AudioSource 
        Transport 'a cue that controls other cues
        Stack 'a cue that contains other cues, and triggers them 
    End Enum

End Namespace
