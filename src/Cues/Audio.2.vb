Imports System.IO
Imports System.Xml.Serialization
Imports NAudio.Wave
Imports System.Runtime.InteropServices

Namespace Cues
Partial Public Class Audio : Inherits CueBase

    Private Async Sub OnSelected() Handles Me.Selected

        Dim audiopathway As New Microsoft.Win32.OpenFileDialog
        Dim pathway As String

        audiopathway.CheckFileExists = True
        audiopathway.CheckPathExists = True
        audiopathway.Filter = "Compatible Audio Files|*.aif;*.aiff;*.mp3;*.wav;*.wma"
        audiopathway.Title = "Select an audio file to add for this cue."
        audiopathway.Multiselect = False
        ' The dialog result is ignored. A cancelled dialog leaves FileName empty.
        audiopathway.ShowDialog()

        pathway = audiopathway.FileName

        ' An empty selection keeps any file the cue already had instead of clearing it.
        If audiopathway.FileName IsNot Nothing AndAlso audiopathway.FileName <> "" Then
            Me.FileName = audiopathway.FileName
        End If

        ' Warns only when the cue still has no file, and returns before the total time is
        ' computed.
        If Me.FileName Is Nothing OrElse Me.FileName = "" Then
            MsgBox("You must add a valid audio file.", MsgBoxStyle.Exclamation)
            My.Application.Show.Console.SendMessage("Audio Cue File Not Loaded Properly.", Nothing, True)
            Exit Sub
        End If

        pathway = Nothing

        Await Me.FindTotalTimeAsync()
        My.Application.Show.Console.SendMessage("Cue Audio File Loaded", Nothing, True)

    End Sub

    ''' <summary>
    ''' Handles clauses are joined in the constructor, which deserialization skips: a loaded or
    ''' pasted cue joins them here.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()>
    Private Sub JoinHandlersOnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        AddHandler Me.Selected, AddressOf OnSelected
    End Sub

End Class
End Namespace
