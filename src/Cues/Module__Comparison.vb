Namespace Cues
End Namespace
