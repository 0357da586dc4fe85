Namespace Cues
''' <summary>
''' Values are implicit, so reordering members changes what serialized data means.
''' </summary>
<Serializable>
Public Enum CueStatus

    ''' <summary>
    ''' Being first, Cued is the zero default of any unset CueStatus.
    ''' </summary>
    Cued

    Active

    Standby

End Enum
End Namespace
