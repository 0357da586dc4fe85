Namespace Controls
Partial Public Class WaveFormControl

End Class
End Namespace
