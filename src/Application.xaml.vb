Imports System.Windows

Partial Public Class Application

    Public ReadOnly Property Show As Shows.ShowContainer
        Get
            ' Looked up on every read; a resource of another type makes CType throw
            ' InvalidCastException.
            Return CType(My.Application.Resources("ShowFile"), Shows.ShowContainer)
        End Get
    End Property

End Class
