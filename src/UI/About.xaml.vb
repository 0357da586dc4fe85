Namespace UI
Public Class About

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub About_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Copyright.Text = My.Application.Info.Copyright
        Dim ver As FileVersionInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe")
        Version.Text = CStr(ver.FileMajorPart) & "." & CStr(ver.FileMinorPart)
        ' Taking focus here lets the focus-loss handlers below close the window when the user
        ' clicks elsewhere.
        Focus()
    End Sub

    Private Sub About_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
        ' Any exception from Close is swallowed.
        Try
            Close()
        Catch
        End Try
    End Sub

    Private Sub About_LostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.LostKeyboardFocus
        Try
            Close()
        Catch
        End Try
    End Sub

    Private Sub About_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        Try
            Close()
        Catch
        End Try
    End Sub

End Class
End Namespace
