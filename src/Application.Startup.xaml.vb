Imports System.Windows

Partial Class Application

    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        If My.Settings.Theme = "Dark" Then
            Dim darkDict As New ResourceDictionary()
            darkDict.Source = New Uri("/Styles/Theme.Dark.xaml", UriKind.Relative)
            ' Inserting at index 1 pushes the dictionary that was there to index 2, so removing
            ' index 2 swaps it for the dark theme.
            My.Application.Resources.MergedDictionaries.Insert(1, darkDict)
            My.Application.Resources.MergedDictionaries.RemoveAt(2)
        End If

        My.Application.Resources.Add("ShowFile", New Shows.ShowContainer)
        My.Application.Show.Console.SendMessage("Application Started", Nothing, True)

        If e.Args.Length > 0 Then

            Try
                ' Only the first argument is read. A missing file is skipped, and a failed load
                ' (Load reports it and returns Nothing) keeps the empty show.
                If FileIO.FileSystem.FileExists(e.Args(0)) Then
                    Dim loaded = Await Shows.ShowFile.Load(e.Args(0))
                    If loaded IsNot Nothing Then My.Application.Show.ShowFile = loaded
                End If

            Catch ex As Exception

            End Try

        End If

    End Sub

End Class
