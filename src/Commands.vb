' Declares the application's routed UI commands as shared RoutedUICommand fields owned by the
' Commands type, so bindings and key gestures can refer to one instance of each. The class holds
' no handlers. Each command carries only its display text, its name and, for a few, a default key
' gesture.
Imports System.Windows.Input

Public Class Commands

    ''' <summary>
    ''' Each constructor takes the display text first and the command name second. For several
    ''' commands, this one included, the two differ, so code that looks up a command by name must
    ''' use the second argument.
    ''' </summary>
    Public Shared BumpStatus As New RoutedUICommand("Toggle the cue status", "BumpStatus", GetType(Commands))
    Public Shared ChangeCueNumber As New RoutedUICommand("Change Q Number", "Change Q Number", GetType(Commands))
    Public Shared MultiChannelSettings As New RoutedUICommand("Multi-Channel settings", "Multi Channel Settings", GetType(Commands))

    Public Shared AddAudioCue As New RoutedUICommand("Add Audio Cue", "Add Audio Cue", GetType(Commands))
    Public Shared BulkAddAudioCues As New RoutedUICommand("Bulk Add Audio Cues", "Bulk Add Audio Cues", GetType(Commands))
    Public Shared AddTransportCue As New RoutedUICommand("Add Transport Cue", "Add Transport Cue", GetType(Commands))
    Public Shared AddStackCue As New RoutedUICommand("Add Stack Cue", "Add Stack Cue", GetType(Commands))
    ''' <summary>
    ''' Escape is bound to Hard Stop by default. Together with F11 on full screen, F10 on Settings
    ''' and Space on Go, these four are the only commands here that carry their own key gestures.
    ''' </summary>
    Public Shared HardStop As New RoutedUICommand("Hard Stop", "Hard Stop", GetType(Commands), New InputGestureCollection From {New KeyGesture(Key.Escape)})
    Public Shared LoopCue As New RoutedUICommand("Toggle Play Loop", "Toggle Play Loop", GetType(Commands))
    Public Shared CenterPan As New RoutedUICommand("Center pan", "Center pan", GetType(Commands))
    Public Shared ToggleStackCueList As New RoutedUICommand("toggle the view of the stack cue list", "Toggle Stack View", GetType(Commands))
    Public Shared LoadAudioFile As New RoutedUICommand("Load this audio file and start the first free audio player", "Load Audio File", GetType(Commands))

    Public Shared ToggleFullScreen As New RoutedUICommand("Toggle Full Screen", "Toggle Full Screen", GetType(Commands), New InputGestureCollection From {New KeyGesture(Key.F11)})

    Public Shared Settings As New RoutedUICommand("Settings", "Settings", GetType(Commands), New InputGestureCollection From {New KeyGesture(Key.F10)})
    Public Shared About As New RoutedUICommand("About", "About", GetType(Commands))
    Public Shared CreateArchive As New RoutedUICommand("Save Project Archive", "Save Project Archive", GetType(Commands))
    Public Shared StopAllCues As New RoutedUICommand("Stop All Cues", "Stop All Cues", GetType(Commands))
    Public Shared ResetShow As New RoutedUICommand("Reset Show", "Reset Show", GetType(Commands))
    Public Shared Go As New RoutedUICommand("Go", "Go", GetType(Commands), New InputGestureCollection From {New KeyGesture(Key.Space)})
    Public Shared OpenRecentProject As New RoutedUICommand("Open Recent Project", "Open Recent Project", GetType(Commands))

    Public Shared DeleteCue As New RoutedUICommand("Delete this cue", "Delete Cue", GetType(Commands))

    ''' <summary>
    ''' The private constructor blocks instantiation, so the commands are reached only through the
    ''' shared fields.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
