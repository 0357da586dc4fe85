' Code-behind for the archive window, which binds a new ArchiveModel as its DataContext and hands
' the button clicks to it. Browse picks the target file with a save dialog and writes the chosen
' name and folder into the model. Archive then runs the model's create-or-update, which writes to
' the model's FullPath. Location opens Explorer on the archive file or its folder, and Closure
' closes the window.
Imports System.Windows.Controls

Namespace UI.Windows
Partial Public Class ArchiveWindow

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = New Windows.ViewModels.ArchiveModel

    End Sub

    Private Sub Archive_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Archive.Click

        CType(DataContext, Windows.ViewModels.ArchiveModel).CreateOrUpdateArchive()

    End Sub

    Private Sub Browse_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Browse.Click

        With CType(DataContext, Windows.ViewModels.ArchiveModel)
            Dim fDialog As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog
            fDialog.DefaultExt = ".q2qx"
            fDialog.Filter = "Cue2Q Projects (.q2qx)|*.q2qx"
            fDialog.AddExtension = True
            fDialog.CheckPathExists = True

            ' With no folder set yet, the dialog starts in My Documents.
            If .FilePath = "" Then
                fDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            Else
                fDialog.InitialDirectory = .FilePath
            End If
            fDialog.Title = "Create an Archive File"

            If fDialog.ShowDialog = True Then
                .FileName = fDialog.SafeFileName
                ' SafeFileName holds only the name and extension, so the folder is taken from the
                ' dialog's full path and stored with a trailing backslash.
                .FilePath = New System.IO.FileInfo(fDialog.FileName).DirectoryName & "\"
            Else
                My.Application.Show.Console.SendMessage("The user canceled out of selecting an archive location.", Nothing, True)
                Exit Sub
            End If
        End With

    End Sub

    Private Sub Closure_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Closure.Click

        Me.Close()

    End Sub

    Private Sub Location_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Location.Click

        Try
            With DirectCast(DataContext, ViewModels.ArchiveModel)

                ' Explorer selects the archive file when it exists, otherwise opens its folder; if
                ' neither exists nothing happens, and any launch error is ignored.
                If FileIO.FileSystem.FileExists(.FullPath) Then
                    System.Diagnostics.Process.Start("explorer.exe", "/select," & .FullPath)
                ElseIf FileIO.FileSystem.DirectoryExists(.FilePath) Then
                    System.Diagnostics.Process.Start("explorer.exe", "/open," & .FilePath)
                End If

            End With
        Catch
        End Try

    End Sub

End Class
End Namespace
