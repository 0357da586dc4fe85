' Shows one settings panel in the paste dialog, chosen by the cue type given to the constructor,
' and closes with a true or false result depending on whether OK or Cancel is clicked.
Imports System.Windows
Imports System.Windows.Controls

Namespace UI
Public Class PasteDialog

    Public Sub New(CueType As Cues.Types)
        ' This call is required by the designer.
        Me.InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Select Case CueType
            Case Cues.Types.Audio
                Me.AudioSettings.Visibility = Visibility.Visible
            Case Cues.Types.Transport
                Me.TransportSettings.Visibility = Visibility.Visible
            Case Cues.Types.Stack
                Me.StackSettings.Visibility = Visibility.Visible
        End Select
    End Sub

    Public Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' DialogResult becomes the value that ShowDialog returns to the caller.
        Me.DialogResult = False
        Me.Close()
    End Sub

    Public Sub OK_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
End Namespace
