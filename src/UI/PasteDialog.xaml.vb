' Builds the paste options window, showing only the checkbox group that matches the source cue's
' type.
Imports System.Windows
Namespace UI
''' <summary>
''' Interaction logic for PasteDialog.xaml
''' </summary>
Public Class PasteDialog
    Inherits Window

    Public Sub New(ByVal Type As Types)
        InitializeComponent()
        ' Each group is tested on its own, so a Types value outside these three collapses all
        ' three groups.
        If Type = Types.Audio Then
            AudioSet.Visibility = Visibility.Visible
        Else
            AudioSet.Visibility = Visibility.Collapsed
        End If
        If Type = Types.Transport Then
            TransportSet.Visibility = Visibility.Visible
        Else
            TransportSet.Visibility = Visibility.Collapsed
        End If
        If Type = Types.Stack Then
            StackSet.Visibility = Visibility.Visible
        Else
            StackSet.Visibility = Visibility.Collapsed
        End If
    End Sub

End Class
End Namespace
