Imports System.Windows

Public Class Application

    Public ReadOnly Property Show As Shows.ShowContainer
        Get
            Return CType(My.Application.Resources("ShowFile"), Shows.ShowContainer)
        End Get
    End Property

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Dim container As New Shows.ShowContainer()
        My.Application.Resources.Add("ShowFile", container)

        My.Application.Show.Console.SendMessage("Application Started", True)

        If e.Args.Length > 0 Then
            Try
                ' Any load error is caught and ignored, so the empty show created above stays in
                ' place.
                If FileIO.FileSystem.FileExists(e.Args(0)) Then
                    My.Application.Show.ShowFile = Shows.ShowFile.Load(e.Args(0))
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
