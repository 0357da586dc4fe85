Imports System.IO
Imports System.Xml.Serialization
Imports NAudio.Wave
Imports System.Runtime.InteropServices

Namespace Cues
Partial Public Class Audio : Inherits CueBase

    Private Async Sub OnSelected() Handles Me.Selected

        Dim audiopathway As New Microsoft.Win32.OpenFileDialog

        audiopathway.CheckFileExists = True
        audiopathway.CheckPathExists = True
        audiopathway.Filter = "Compatible Audio Files|*.aif;*.aiff;*.mp3;*.wav;*.wma"
        audiopathway.Title = "Select an audio file to add for this cue."
        audiopathway.Multiselect = False
        ' The dialog result is ignored. A cancelled dialog leaves FileName empty.
        audiopathway.ShowDialog()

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

        Await Me.FindTotalTimeAsync()
        My.Application.Show.Console.SendMessage("Cue Audio File Loaded", Nothing, True)

    End Sub

    ''' <summary>
    ''' Reads the file's length into TotalTime off the UI thread.
    ''' </summary>
    Public Async Function FindTotalTimeAsync() As Task
        TotalTimeProperty = Await Task.Run(Function()
                                               Using AudioFileOnDispose As New AudioFileReader(Me.FileName)
                                                   Return AudioFileOnDispose.TotalTime
                                               End Using
                                           End Function)
        RaisePropertyChanged("TotalTime")
    End Function

    ''' <summary>
    ''' Shows the bulk-add dialog and makes one cue a file, each under ParentCueNumber. A cancelled
    ''' dialog gives an empty list.
    ''' </summary>
    Public Shared Async Function LoadMultipleFilesToCues(ByVal ParentCueNumber As String) As Task(Of List(Of Audio))
        Dim AudioList As New List(Of Audio)
        Dim open As New Microsoft.Win32.OpenFileDialog
        open.CheckFileExists = True
        open.CheckPathExists = True
        open.Filter = "Compatible Audio Files|*.aif;*.aiff;*.mp3;*.wav;*.wma"
        open.Title = "Select a group of audio files to add as Audio Cues."
        open.Multiselect = True
        If open.ShowDialog = False Then Return AudioList
        For Each filePath In open.FileNames
            Dim newaudio As New Audio(ParentCueNumber)
            newaudio.FileName = filePath
            Await newaudio.FindTotalTimeAsync()
            AudioList.Add(newaudio)
        Next
        Return AudioList
    End Function

    ''' <summary>
    ''' Moves this cue's pan to Target over Duration seconds.
    ''' </summary>
    Public Sub AutoPan(ByVal Duration As Double, ByVal Target As Single)
        Ramp(Duration, Pan, Target, Sub(value) Pan = value)
    End Sub

    ''' <summary>
    ''' Moves this cue's volume to Target over Duration seconds.
    ''' </summary>
    Public Sub AutoFade(ByVal Duration As Double, ByVal Target As Single)
        Ramp(Duration, Volume, Target, Sub(value) Volume = value)
    End Sub

    ''' <summary>
    ''' Steps from From to Target ten times a second; a zero duration takes one step. The setter
    ''' passes each value on to a playing player.
    ''' </summary>
    Private Async Sub Ramp(ByVal Duration As Double, ByVal From As Single, ByVal Target As Single, ByVal SetValue As Action(Of Single))
        Dim Steps As Integer = Math.Max(1, CInt(Duration * 10))
        For n As Integer = 1 To Steps
            Await Task.Delay(100)
            SetValue(From + (Target - From) * n / Steps)
        Next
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
