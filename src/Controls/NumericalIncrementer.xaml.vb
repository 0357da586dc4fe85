Namespace Controls
Partial Public Class NumericalIncrementer
End Class
End Namespace
