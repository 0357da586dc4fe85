' Drives the main window for building and running a show. WPF command and click handlers create,
' edit, play and stop the cues of My.Application.Show.ShowFile. The Go button, the space key in
' show mode and the remote server's "Go" command all go through one Go handler. Window size,
' position and state, the twelve grid column widths, the remote-server flag and the default cue
' font size are read from My.Settings and written straight back, and each change raises
' PropertyChanged so bindings refresh. Loaded restores the saved geometry before it attaches the
' geometry handlers, and Closing detaches them again before it shuts the application down. Many
' handlers swallow exceptions, so a failing action ends without any message.
Imports System.Windows.Interop
Imports Q2Q.Cues
Imports Q2Q.Shows
Imports Q2Q.Common
Imports Q2Q.Settings
Imports System.ComponentModel
Imports System.IO
Imports ManagedWasapi
Imports NAudio.CoreAudioApi
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.Xml.Serialization
Imports Q2Q.Server
Imports System.Windows.Controls.Primitives

Partial Public Class DesignWindow
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Bindings refresh only when the name passed here matches the property name exactly.
    ''' </summary>
    Private Sub RaisePropertyChanged(ByVal PropertyName As String)
        'Raise the property changed event
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' Backing field for both IsInShowMode and IsNotInShowMode. The window starts in edit mode
    ''' (False).
    ''' </summary>
    Private IsInShowModeProperty As Boolean = False
    ''' <summary>
    ''' Setting this raises notifications for both IsInShowMode and IsNotInShowMode, so controls
    ''' bound to either name refresh together. CanExecuteAddCue and the space-key handler read this
    ''' value.
    ''' </summary>
    Public Property IsInShowMode As Boolean
        Get
            Return IsInShowModeProperty
        End Get
        Set(value As Boolean)
            IsInShowModeProperty = value
            RaisePropertyChanged("IsInShowMode")
            RaisePropertyChanged("IsNotInShowMode")
        End Set
    End Property
    ''' <summary>
    ''' Inverse view of the same flag. Its setter goes through IsInShowMode, so assigning True here
    ''' stores False and still raises both notifications.
    ''' </summary>
    Public Property IsNotInShowMode As Boolean
        Get
            If IsInShowMode Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value = True Then
                IsInShowMode = False
            Else
                IsInShowMode = True
            End If
        End Set
    End Property

    Private IsServerRunningProperty As Boolean = False
    ''' <summary>
    ''' Setting this toggles the server whatever value is assigned: a running server is stopped and
    ''' a stopped one is started. The field changes only after the stop or start call returns, so an
    ''' exception there leaves the field and the notification untouched.
    ''' </summary>
    Public Property IsServerRunning As Boolean
        Get
            Return IsServerRunningProperty
        End Get
        Set(value As Boolean)
            If IsServerRunning Then

                RemoteServer.StopServer()
                IsServerRunningProperty = False
            Else
                RemoteServer.StartServer()
                IsServerRunningProperty = True
            End If
            RaisePropertyChanged("IsServerRunning")
        End Set
    End Property


    ''' <summary>
    ''' Declared WithEvents so that RunCommand can handle its SendCommand event through a Handles
    ''' clause.
    ''' </summary>
    Private WithEvents RemoteServer As New RemoteServer

    ''' <summary>
    ''' C0 to C11 each map one GridLength setting (Column0Width to Column11Width) for binding. The
    ''' getter reads My.Settings, and the setter stores the value, saves the settings and raises the
    ''' notification. If storing or saving throws, the exception is swallowed and no notification is
    ''' raised, so the binding keeps showing the earlier width.
    ''' </summary>
    Public Property C0 As GridLength
        Get
            Return My.Settings.Column0Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column0Width = value
                My.Settings.Save()
                RaisePropertyChanged("C0")
            Catch
            End Try
        End Set
    End Property

    Public Property C1 As GridLength
        Get
            Return My.Settings.Column1Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column1Width = value
                My.Settings.Save()
                RaisePropertyChanged("C1")
            Catch
            End Try
        End Set
    End Property

    Public Property C2 As GridLength
        Get
            Return My.Settings.Column2Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column2Width = value
                My.Settings.Save()
                RaisePropertyChanged("C2")
            Catch
            End Try
        End Set
    End Property

    Public Property C3 As GridLength
        Get
            Return My.Settings.Column3Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column3Width = value
                My.Settings.Save()
                RaisePropertyChanged("C3")
            Catch
            End Try
        End Set
    End Property

    Public Property C4 As GridLength
        Get
            Return My.Settings.Column4Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column4Width = value
                My.Settings.Save()
                RaisePropertyChanged("C4")
            Catch
            End Try
        End Set
    End Property

    Public Property C5 As GridLength
        Get
            Return My.Settings.Column5Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column5Width = value
                My.Settings.Save()
                RaisePropertyChanged("C5")
            Catch
            End Try
        End Set
    End Property

    Public Property C6 As GridLength
        Get
            Return My.Settings.Column6Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column6Width = value
                My.Settings.Save()
                RaisePropertyChanged("C6")
            Catch
            End Try
        End Set
    End Property

    Public Property C7 As GridLength
        Get
            Return My.Settings.Column7Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column7Width = value
                My.Settings.Save()
                RaisePropertyChanged("C7")
            Catch
            End Try
        End Set
    End Property

    Public Property C8 As GridLength
        Get
            Return My.Settings.Column8Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column8Width = value
                My.Settings.Save()
                RaisePropertyChanged("C8")
            Catch
            End Try
        End Set
    End Property

    Public Property C9 As GridLength
        Get
            Return My.Settings.Column9Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column9Width = value
                My.Settings.Save()
                RaisePropertyChanged("C9")
            Catch
            End Try
        End Set
    End Property

    Public Property C10 As GridLength
        Get
            Return My.Settings.Column10Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column10Width = value
                My.Settings.Save()
                RaisePropertyChanged("C10")
            Catch
            End Try
        End Set
    End Property

    Public Property C11 As GridLength
        Get
            Return My.Settings.Column11Width
        End Get
        Set(value As GridLength)
            Try
                My.Settings.Column11Width = value
                My.Settings.Save()
                RaisePropertyChanged("C11")
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Uses the same read, save and notify pattern as the column widths. Changing this setting does
    ''' not start or stop RemoteServer; only IsServerRunning does that.
    ''' </summary>
    Public Property RemoteEnabled As Boolean
        Get
            Return My.Settings.EnableRemoteServer
        End Get
        Set(value As Boolean)
            Try
                My.Settings.EnableRemoteServer = value
                My.Settings.Save
                RaisePropertyChanged("RemoteEnabled")
            Catch ex as Exception

            end try
        End Set
    End Property

    ''' <summary>
    ''' Uses the same pattern for the font size. ExecuteSettings raises this notification again
    ''' after the settings dialog is accepted.
    ''' </summary>
    Public Property DefaultCueFontSize As Double 
        Get
            Return My.Settings.DefaultCueFontSize
        End Get
        Set(value As Double)
            Try
                My.Settings.DefaultCueFontSize = value
                My.Settings.Save
                RaisePropertyChanged("DefaultCueFontSize")
            Catch ex As Exception
                
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Adds a newly constructed audio cue to the current show file and ignores any failure. The
    ''' routed command is marked handled either way, so it does not bubble further.
    ''' </summary>
    Sub ExecuteAddAudioCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim NewCue As New Cues.Audio
            My.Application.Show.ShowFile.AddCue(NewCue)
        Catch ex As Exception
            'just do nothing
        End Try
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Works like ExecuteAddAudioCue, but for a transport cue.
    ''' </summary>
    Sub ExecuteAddTransportCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim NewCue As New Cues.Transport
            My.Application.Show.ShowFile.AddCue(NewCue)
        Catch ex As Exception
            'just do nothing
        End Try
        e.Handled = True
    End Sub


    'This sub determines if the command can be executed.
    Public Sub CanExecuteAddCue(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Adding cues is refused while IsInShowMode is True, so any command that uses this check
        ' becomes unavailable in show mode.
        If IsInShowMode Then
            e.CanExecute = False
        Else
            e.CanExecute = True
        End If
        e.Handled = True
    End Sub

    'This sub handles loading multiple cues at once.
    Sub ExecuteBulkAddAudioCues(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            ' A Nothing result ends the handler at once. Otherwise each returned cue is added in
            ' list order.
            Dim NewCues As List(Of Cues.Audio) = Q2Q.Cues.Audio.LoadMultipleFilesToCues
            If NewCues Is Nothing Then Exit Sub
            For Each i As Cues.Audio In NewCues
                My.Application.Show.ShowFile.AddCue(i)
            Next
        Catch ex As Exception
            'We're not going to do anything here because then the user will notice every time they cancel.
        End Try
        e.Handled = True
    End Sub

    Sub ExecuteSettings(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            ' Opens the settings window modally. Only an accepted dialog (DialogResult True)
            ' raises the RemoteEnabled and DefaultCueFontSize notifications, which makes bindings
            ' re-read both values from My.Settings.
            Dim SettingsWindow As New Settings
            SettingsWindow.ShowDialog
            if SettingsWindow.DialogResult = True Then
                RaisePropertyChanged("RemoteEnabled")
                RaisePropertyChanged("DefaultCueFontSize")
            End If
            
        Catch ex As Exception
        
        End Try
        e.Handled = True
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub DesignWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Closing passes through gates in order. First comes the exit confirmation. The
        ' Yes/No/Cancel save prompt follows only when the show is unsaved and has at least one
        ' cue: Yes saves, No closes without saving and Cancel keeps the window open. An unsaved
        ' show with zero cues closes with no save prompt.
        If MsgBox("Are you sure you want to exit this application? Any currently playing cues will be terminated.", MsgBoxStyle.YesNo, "Are you sure you want to exit?") = MsgBoxResult.No Then
            e.Cancel = True
            Exit Sub
        End If
        If My.Application.Show.ShowFile.IsSaved = False Then
            If My.Application.Show.ShowFile.CueList.Count > 0 Then
                Dim SaveResult As MsgBoxResult = MsgBox("The current show has changes that haven't been saved. Do you want to save these changes before exiting?", MsgBoxStyle.YesNoCancel)
                If SaveResult = MsgBoxResult.Yes Then
                    My.Application.Show.ShowFile.Save()
                ElseIf SaveResult = MsgBoxResult.Cancel Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        End If
        ' Every cue is stopped and active threads are cleared before shutdown. The geometry
        ' handlers are detached next, so size, position or state events raised while the window
        ' closes do not write to the saved settings.
        StopCues_Click(Me, New RoutedEventArgs)
        RemoveHandler LocationChanged, AddressOf DesignWindow_LocationChanged
        RemoveHandler SizeChanged, AddressOf DesignWindow_SizeChanged
        RemoveHandler StateChanged, AddressOf DesignWindow_StateChanged
        My.Application.Shutdown()
    End Sub

    ''' <summary>
    ''' Shared routed commands bound to Ctrl+Shift+A, Ctrl+Shift+T and Ctrl+Shift+B. The last
    ''' KeyGesture argument is the text displayed for each shortcut.
    ''' </summary>
    Public Shared AddAudioCue As New RoutedUICommand("Add Audio Cue", "AddAudioCue", GetType(DesignWindow), _
        New InputGestureCollection(New KeyGesture(Key.A, ModifierKeys.Control Or ModifierKeys.Shift, "Ctrl + Shift + A")))

    Public Shared AddTransportCue As New RoutedUICommand("Add Transport Cue", "AddTransportCue", GetType(DesignWindow), _
    New InputGestureCollection(New KeyGesture(Key.T, ModifierKeys.Control Or ModifierKeys.Shift, "Ctrl + Shift + T")))

    Public Shared BulkAddAudioCues As New RoutedUICommand("Bulk Add Audio Cues", "BulkAddAudioCues", GetType(DesignWindow), _
    New InputGestureCollection(New KeyGesture(Key.B, ModifierKeys.Control Or ModifierKeys.Shift, "Ctrl + Shift + B")))

    ''' <summary>
    ''' This command has no key gesture attached.
    ''' </summary>
    Public Shared Settings As New RoutedUICommand("Settings", "Settings", GetType(DesignWindow))

    ''' <summary>
    ''' The saved position, size and state are applied before the change handlers are attached, so
    ''' restoring them does not trigger a save for each assignment. The data context becomes the
    ''' "ShowFile" application resource, and the recent-projects menu is built last.
    ''' </summary>
    Private Sub DesignWindow_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.Left = My.Settings.DesignWindowPosition.X
        Me.Top = My.Settings.DesignWindowPosition.Y
        Me.Width = My.Settings.DesignWindowSize.Width
        Me.Height = My.Settings.DesignWindowSize.Height
        Me.WindowState = My.Settings.DesignWindowState
        AddHandler LocationChanged, AddressOf DesignWindow_LocationChanged
        AddHandler SizeChanged, AddressOf DesignWindow_SizeChanged
        AddHandler StateChanged, AddressOf DesignWindow_StateChanged
        Me.DataContext = Application.Current.Resources("ShowFile")
        SetupRecentProjects()
    End Sub


    Private Sub OnExecuteOpenProject(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' A Nothing result keeps the current show. The console message and the menu rebuild run in
        ' both cases.
        Dim temp As ShowFile = ShowFile.Load
        If Not temp Is Nothing Then
            My.Application.Show.ShowFile = temp
        End If
        My.Application.Show.Console.SendMessage("Command: Open Show File Executed", True)
        SetupRecentProjects()
        e.Handled = True
    End Sub

    Private Sub OnExecuteSaveProject(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        My.Application.Show.ShowFile.Save()
        My.Application.Show.Console.SendMessage("Command: Save Show File Executed", True)
        ' Both save commands rebuild the recent-projects menu afterwards, so it is read again from
        ' My.Settings.RecentProjects.
        SetupRecentProjects()
        e.Handled = True
    End Sub

    Private Sub OnExecuteSaveAsProject(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        My.Application.Show.ShowFile.SaveAs()
        My.Application.Show.Console.SendMessage("Command: Save As Executed", True)
        SetupRecentProjects()
        e.Handled = True
    End Sub

    Private Sub OnExecuteExitApplication(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Me.Close()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Rebuilds the Recent Projects submenu from scratch. It detaches Click handlers from the old
    ''' items, clears them, then takes items for slots 1 to 4 from
    ''' My.Settings.RecentProjects.GetMenuItem and wires each to RecentProjects_Click. An exception
    ''' at any point ends the rebuild silently and leaves whatever items were added so far.
    ''' </summary>
    Private Sub SetupRecentProjects()
        Try
            For i As Integer = 0 To RecentProjects.Items.Count - 1
                If RecentProjects.Items(i) IsNot Nothing Then
                    ' The handler is detached before Clear so that the discarded items no longer
                    ' hold a reference to this window's handler.
                    RemoveHandler CType(RecentProjects.Items(i), MenuItem).Click, AddressOf RecentProjects_Click
                End If
            Next
            RecentProjects.Items.Clear()
            For i = 1 To 4
                Dim NewMenuItem As MenuItem = My.Settings.RecentProjects.GetMenuItem(i)
                RecentProjects.Items.Add(NewMenuItem)
                AddHandler NewMenuItem.Click, AddressOf RecentProjects_Click
            Next
        Catch
        End Try
    End Sub

    Private Sub RecentProjects_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The clicked item's Tag is passed to ShowFile.Load. A Nothing result returns before
            ' the console message and the menu rebuild.
            Dim temp As ShowFile = ShowFile.Load(CType(sender, MenuItem).Tag)
            If Not temp Is Nothing Then
                My.Application.Show.ShowFile = temp
            Else : Exit Sub
            End If
            My.Application.Show.Console.SendMessage("Recent Show File Opened", True)
            SetupRecentProjects()
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    Private Sub Go_Button_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Acts as the single Go path for the button, the space key and the remote "Go" command. e
        ' is never read, which is why callers pass Nothing or a new RoutedEventArgs. After Show.Go
        ' the list scrolls to LastActiveCue, and a scroll failure is ignored.
        My.Application.Show.Go()
        'This try catch statement works, but I don't understand why the scroll viewer scrolls everytime. We might have to make it a listview or something.
        Try
            Me.Cues.ScrollIntoView(My.Application.Show.ShowFile.LastActiveCue)
        Catch

        End Try
    End Sub

    Private Sub ResetShow_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The Count check skips the whole reset when the show has no cues. Otherwise every cue
        ' goes to Standby, then the cue returned by CueList.Min becomes Cued.
        If My.Application.Show.ShowFile.CueList.Count > 0 Then
            For Each i As Cues.CueBase In My.Application.Show.ShowFile.CueList
                i.Status = CueStatus.Standby
            Next
            My.Application.Show.ShowFile.CueList.Min.Status = CueStatus.Cued
        End If

    End Sub

    Private Sub StopCues_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' An empty cue list skips both the Stop calls and ClearActiveThreads. Closing calls this
        ' handler as well as the stop button.
        If My.Application.Show.ShowFile.CueList.Count > 0 Then
            For Each i As Cues.CueBase In My.Application.Show.ShowFile.CueList
                i.Stop()
            Next
            My.Application.Show.ClearActiveThreads()
        End If
    End Sub

    ''' <summary>
    ''' Click counterparts of the add-cue commands, without the command's CanExecute check or
    ''' exception handling.
    ''' </summary>
    Private Sub AddNewCue_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim NewCueAudio As New Cues.Audio
        My.Application.Show.ShowFile.AddCue(NewCueAudio)
    End Sub

    Private Sub AddNewTransportCue_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim NewCueTransport As New Cues.Transport
        My.Application.Show.ShowFile.AddCue(NewCueTransport)
    End Sub

    Private Sub BumpCueStatus_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Toggles the selected cue between Standby and Cued and leaves an Active cue alone.
            ' With nothing selected, reading Status throws, and the catch ends the click silently.
            With CType(Me.Cues.SelectedItem, CueBase)

                If .Status = CueStatus.Active Then
                    Exit Sub
                ElseIf .Status = CueStatus.Standby Then
                    .Status = CueStatus.Cued
                ElseIf .Status = CueStatus.Cued Then
                    .Status = CueStatus.Standby
                End If
            End With

        Catch

        End Try
    End Sub

    Private Sub LoadCueFile_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Each row button's DataContext is cast to the Audio cue it acts on. A cast failure or
            ' load error is ignored.
            CType(CType(sender, Button).DataContext, Cues.Audio).LoadFile()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other row handlers, this one reports a play failure on the console: the full
    ''' exception text when DebugVerbose is on, and a generic line otherwise.
    ''' </summary>
    Private Sub CuePlay_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            CType(CType(sender, Button).DataContext, Cues.Audio).Play()
        Catch ex As Exception
            If Not My.Settings.DebugVerbose Then
                My.Application.Show.Console.SendMessage("An unknown problem occurred when attempting to play a cue.", True)
            Else
                My.Application.Show.Console.SendMessage(ex.ToString, True)
            End If
        End Try
    End Sub

    Private Sub CuePause_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            CType(CType(sender, Button).DataContext, Cues.Audio).Pause()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub CueLoop_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim temp As Cues.Audio = CType(CType(sender, Button).DataContext, Cues.Audio)
            ' Flips EnableLooping. The later Nothing assignment only clears the local variable.
            If temp.EnableLooping Then
                temp.EnableLooping = False
            Else
                temp.EnableLooping = True
            End If
            temp = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub CueStop_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
                ' A single click calls Stop(True) on the cue itself, while the double-click
                ' handler below calls Stop(False) on its Player.
                CType(CType(sender, Button).DataContext, Cues.Audio).Stop(True)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub CueStop_DoubleClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            CType(CType(sender, Button).DataContext, Cues.Audio).Player.Stop(False)
        Catch
            'Nothing Here
        End Try
    End Sub

    ''' <summary>
    ''' The dialog is prefilled with the cue's current number.
    ''' </summary>
    Private Sub ChangeCueNumber_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim DialogBox As New ChangeCueNumber
            With DialogBox
                .Number.Value = CType(CType(sender, MenuItem).DataContext, Cues.CueBase).Number
                If DialogBox.ShowDialog = True Then
                    ' A number already in use must be confirmed for overwrite before the cue
                    ' holding it is removed; No abandons the change. The edited cue is then
                    ' removed, renumbered and added back. For example, renumbering cue 5 to 3
                    ' while cue 3 exists: Yes removes cue 3, then cue 5 is removed, set to 3 and
                    ' re-added.
                    If My.Application.Show.ShowFile.Contains(.Number.Value) Then
                        If MsgBox("A cue with this number already exists. Do you want to overwrite this cue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            My.Application.Show.ShowFile.RemoveCue(.Number.Value)
                        Else : Exit Sub
                        End If
                    End If
                    My.Application.Show.ShowFile.RemoveCue(CType(CType(sender, MenuItem).DataContext, Cues.CueBase))
                    CType(CType(sender, MenuItem).DataContext, Cues.CueBase).Number = .Number.Value
                    My.Application.Show.ShowFile.AddCue(CType(CType(sender, MenuItem).DataContext, Cues.CueBase))
                End If
            End With
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DeleteCue_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' The cue is removed only after the user answers Yes.
            If MsgBox("Are you sure you want to delete this cue?", MsgBoxStyle.YesNo, "Are You Sure?") = MsgBoxResult.Yes Then
                My.Application.Show.ShowFile.RemoveCue(CType(CType(sender, MenuItem).DataContext, Cues.CueBase))
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub CueDetails_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Opens the details dialog modally for the cue behind the clicked menu item.
            Dim Details As New CueDetails(CType(CType(sender, MenuItem).DataContext, Cues.CueBase))
            Details.ShowDialog()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Pan_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' Double-clicking the pan slider sets Pan back to 0.
            CType(CType(sender, Slider).DataContext, Cues.Audio).Pan = 0F
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DesignWindow_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Space triggers Go only in show mode. e.Handled is set, so the key does not also reach the
        ' focused control.
        If e.Key = Key.Space AndAlso IsInShowMode Then
            Me.Go_Button_Click(Me, Nothing)
            e.Handled = True
        End If
    End Sub

    Private Sub RunCommand(ByVal command As String, ByVal optionValue As String) Handles RemoteServer.SendCommand

        ' Only "Go" has an effect, and it takes the same path as the Go button. Any other command
        ' text falls into the empty Case Else and is ignored.
        Select Case command
            Case "Go"
                Go_Button_Click(Me, New RoutedEventArgs)
            Case Else
        End Select
    End Sub

    Private Sub Cues_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Cues.MouseLeftButtonUp
        ' Only a click whose original source is the ScrollViewer itself clears the selection.
        ' Clicks on cue rows come from other elements and keep it.
        If e.OriginalSource.GetType Is GetType(ScrollViewer) Then
            Me.Cues.SelectedIndex = -1
        End If
    End Sub
    Private Sub DesignWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Try
            ' Size is saved only in the Normal state, so a maximized size never replaces the
            ' remembered normal size.
            If Me.WindowState = WindowState.Normal Then
                My.Settings.DesignWindowSize = e.NewSize
                My.Settings.Save()
            End If
        Catch

        End Try
    End Sub

    Private Sub DesignWindow_LocationChanged(sender As Object, e As EventArgs)
        Try
            If Me.WindowState = WindowState.Normal Then
                ' Follows the same Normal-state rule as the size. A position where both Left and
                ' Top are negative is not saved, so the previous position is kept.
                If Me.Left < 0 AndAlso Me.Top < 0 Then
                    Exit Sub
                End If
                Dim temp As New Point(Me.Left, Me.Top)
                My.Settings.DesignWindowPosition = temp
                My.Settings.Save()
            End If
        Catch

        End Try
    End Sub

    Private Sub DesignWindow_StateChanged(sender As Object, e As EventArgs)
        Try
            ' Only Maximized or Normal is stored, so Loaded never restores the window minimized.
            If Me.WindowState = WindowState.Maximized OrElse Me.WindowState = WindowState.Normal Then
                My.Settings.DesignWindowState = Me.WindowState
                My.Settings.Save()
            End If
        Catch

        End Try
    End Sub
    Private Sub SetConsole_DefaultSize(sender As Object, e As MouseEventArgs)
        ' Sets row 2 of TheGrid back to a fixed height of 60.
        TheGrid.RowDefinitions(2).Height = New GridLength(60)
    End Sub

End Class
