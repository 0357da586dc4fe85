' Code-behind for the main design window of a cue-based show application. It restores and saves
' window geometry through My.Settings, exposes bindable flags such as show mode, full screen,
' mixer, console visibility and remote server, and supplies the CanExecute and Executed handlers
' that routed commands call. Most handlers act on the shared My.Application.Show.ShowFile and its
' CueList, so replacing ShowFile through new, open or recent changes what every later command and
' remote request sees. Loaded starts geometry tracking, the remote server and the exit prompt, and
' Closing confirms the exit, optionally saves, stops all cues and shuts the application down.
' Commands arriving from the remote server are dispatched by name in RemoteServer_SendCommand.
Imports System.ComponentModel
Imports Q2Q.Cues
Imports Q2Q.Collections
Imports Q2Q.Cues.CueBase
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports Q2Q.Server

Namespace UI

''' <summary>
''' Implements INotifyPropertyChanged so XAML bindings on this window pick up changes to the
''' ordinary properties below. None of them is a WPF dependency property, despite the region name.
''' </summary>
Public Class DesignWindow : Inherits Window : Implements INotifyPropertyChanged

#Region "UI stuff"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every setter in this class sends its notifications through here. The string must match the
    ''' property name exactly or bound controls will not refresh.
    ''' </summary>
    Private Sub RaisePropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
#End Region

#Region "Constructor"
    ''' <summary>
    ''' InitializeComponent builds the XAML tree, so named elements such as Cues, TheGrid,
    ''' MixerFaderView and RecentProjects exist only after this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

    ''' <summary>
    ''' Start things up and link together. Fires when the DesignWindow is loaded.
    ''' </summary>
    ''' <param name="sender">DesignWindow</param>
    ''' <param name="e">Loaded Event</param>
    Private Sub DesignWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'Restore UI Position and Sizes
        Me.Left = My.Settings.DesignWindowPosition.X
        Me.Top = My.Settings.DesignWindowPosition.Y
        Me.Width = My.Settings.DesignWindowSize.Width
        Me.Height = My.Settings.DesignWindowSize.Height
        ' State is applied after size and position. DesignWindow_StateChanged only ever stores
        ' Normal or Maximized.
        Me.WindowState = My.Settings.DesignWindowState

        ' The change handlers are attached only after the saved geometry has been applied, so
        ' restoring it does not immediately write the same values back to settings.
        AddHandler Me.LocationChanged, AddressOf DesignWindow_LocationChanged
        AddHandler Me.SizeChanged, AddressOf DesignWindow_SizeChanged
        AddHandler Me.StateChanged, AddressOf DesignWindow_StateChanged

        ' XAML bindings resolve against the ShowFile application resource, and the mixer bindings
        ' set in IsMixer use paths relative to this object.
        Me.DataContext = Application.Current.Resources("ShowFile")

        SetupRecentProjects()

        Try
            ' IsServerRunning starts False and its setter toggles, so assigning True here starts
            ' the server. A failure in StartServer is logged and the window still finishes
            ' loading.
            If My.Settings.EnableRemoteServer Then Me.IsServerRunning = True
        Catch ex As Exception
            My.Application.Show.Console.SendMessage("The remote server could not be started.", ex)
        End Try

        ' Closing is hooked only once the window has loaded, so the exit prompt applies from then
        ' on.
        AddHandler Me.Closing, AddressOf DesignWindow_Closing

        Me.Cues.Cues.Focus()
    End Sub

    ''' <summary>
    ''' Rebuilds the recent-projects menu from scratch. It is called after every save or open so the
    ''' menu follows the stored list.
    ''' </summary>
    Private Sub SetupRecentProjects()
        Try
            Me.RecentProjects.Items.Clear()
            Dim rp As List(Of String) = My.Settings.RecentProjects.Items
            ' Up to four entries are built. When the stored list has fewer, the out-of-range index
            ' throws, the empty Catch ends the loop, and the items already added stay in the menu.
            For i = 0 To 3
                Dim mi As New MenuItem
                ' Long paths are cut from the left so the file name stays visible. For example, a
                ' 50-character path becomes Substring(15), which is its last 35 characters.
                If rp.Item(i).Length > 35 Then
                    mi.Header = rp(i).Substring(rp.Item(i).Length - 35)
                Else
                    mi.Header = rp(i)
                End If
                mi.Command = Commands.OpenRecentProject
                ' The parameter carries the full, untruncated path, and ExecuteOpenRecentProject
                ' loads from it.
                mi.CommandParameter = rp(i)
                Me.RecentProjects.Items.Add(mi)
            Next
        Catch

        End Try
    End Sub

#Region "Dependency Properties"
    ''' <summary>
    ''' Raised when the MasterVolume changes
    ''' </summary>
    ''' <param name="sender">Object</param>
    ''' <param name="e">EventArgs</param>
    Public Event MasterVolumeChanged(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Is the Window in fullscreen mode?
    ''' </summary>
    Dim IsFullScreenProperty As Boolean = False

    ''' <summary>
    ''' Is the Window in fullscreen mode?
    ''' </summary>
    Public Property IsFullScreen As Boolean
        Get
            Return IsFullScreenProperty
        End Get
        Set(ByVal value As Boolean)
            ' Notifies only on a real change, so assigning the same value again raises nothing.
            If IsFullScreenProperty <> value Then
                IsFullScreenProperty = value
                RaisePropertyChanged("IsFullScreen")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Is the show currently in show mode?
    ''' </summary>
    Dim IsInShowModeProperty As Boolean = False

    ''' <summary>
    ''' Is the show currently in show mode?
    ''' </summary>
    Public Property IsInShowMode As Boolean
        Get
            Return IsInShowModeProperty
        End Get
        Set(ByVal value As Boolean)
            If IsInShowModeProperty <> value Then
                IsInShowModeProperty = value
                RaisePropertyChanged("IsInShowMode")
                ' IsNotInShowMode has no field of its own, so its listeners must be told here
                ' whenever show mode flips.
                RaisePropertyChanged("IsNotInShowMode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Is the show NOT in show mode?
    ''' </summary>
    Public Property IsNotInShowMode As Boolean
        Get
            If Me.IsInShowMode Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Writes go through IsInShowMode, which raises both notifications. Assigning the
            ' current value does nothing.
            If Me.IsNotInShowMode <> value Then
                If value = True Then
                    Me.IsInShowMode = False
                Else
                    Me.IsInShowMode = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Is the remote server running?
    ''' </summary>
    Dim IsServerRunningProperty As Boolean = False

    ''' <summary>
    ''' Is the remote server running?
    ''' </summary>
    Public Property IsServerRunning As Boolean
        Get
            Return IsServerRunningProperty
        End Get
        Set(ByVal value As Boolean)
            ' The incoming value is not consulted: a running server is stopped, otherwise one is
            ' started. Assigning True twice in a row therefore starts the server and then stops
            ' it.
            If Me.IsServerRunning = True Then
                Me.RemoteServer.StopServer()
                IsServerRunningProperty = False
            Else
                Me.RemoteServer.StartServer()
                IsServerRunningProperty = True
            End If
            ' If StartServer or StopServer throws, the flag keeps its old value and no
            ' notification is raised.
            RaisePropertyChanged("IsServerRunning")
        End Set
    End Property

    ''' <summary>
    ''' Remote server
    ''' </summary>
    Private WithEvents RemoteServer As New RemoteServer

    ''' <summary>
    ''' Are in-window mixer controls showing?
    ''' </summary>
    Dim IsMixerProperty As Boolean = False

    ''' <summary>
    ''' Are in-window mixer controls showing?
    ''' </summary>
    Public Property IsMixer As Boolean
        Get
            Return IsMixerProperty
        End Get
        Set(ByVal value As Boolean)
            If IsMixerProperty <> value Then
                IsMixerProperty = value
                RaisePropertyChanged("IsMixer")
                ' Showing the mixer binds the fader list one-way to ShowFile.ActiveCues, so the
                ' faders follow that collection.
                If IsMixerProperty = True Then
                    Dim ob As New Data.Binding("ShowFile.ActiveCues")
                    ob.Mode = Data.BindingMode.OneWay
                    Me.MixerFaderView.SetBinding(ItemsControl.ItemsSourceProperty, ob)

                Else
                    ' Hiding the mixer rebinds the cue list control to ShowFile.CueList and clears
                    ' the fader source, so no fader items are kept while the mixer is hidden.
                    Dim ob As New Data.Binding("ShowFile.CueList")
                    ob.Mode = Data.BindingMode.OneWay
                    Me.Cues.SetBinding(Q2Q.Controls.CueList.CueListingProperty, ob)

                    Me.MixerFaderView.ItemsSource = Nothing
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Master Volume Level
    ''' </summary>
    ''' <remarks>A float value representing the master volume.</remarks>
    Public Property MasterVolume As Single
        Get
            Return My.Settings.MasterVolume
        End Get
        Set(ByVal value As Single)
            Try
                ' The value lives only in My.Settings, and unlike the setters below this one does
                ' not call Save. Any exception is swallowed, which leaves the old volume in place
                ' and raises no event.
                If My.Settings.MasterVolume <> value Then
                    My.Settings.MasterVolume = value
                    RaisePropertyChanged("MasterVolume")
                    ' Raised after PropertyChanged, for subscribers that do not use bindings.
                    RaiseEvent MasterVolumeChanged(Me, New EventArgs)
                End If
            Catch ex As Exception

            End Try

        End Set
    End Property

    ''' <summary>
    ''' Status of the remote server
    ''' </summary>
    ''' <remarks>On = True/Off = False</remarks>
    Public Property RemoteEnabled As Boolean
        Get
            Return My.Settings.EnableRemoteServer
        End Get
        Set(ByVal value As Boolean)
            Try
                ' This only records the preference; it neither starts nor stops the running
                ' server. Loaded reads it on the next start.
                My.Settings.EnableRemoteServer = value
                My.Settings.Save()
                RaisePropertyChanged("RemoteEnabled")
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Default font size for the cues
    ''' </summary>
    Public Property DefaultCueFontSize As Double
        Get
            Return My.Settings.DefaultCueFontSize
        End Get
        Set(ByVal value As Double)
            Try
                ' Saved at once. ExecuteSettings raises this property again after the settings
                ' dialog closes with OK.
                My.Settings.DefaultCueFontSize = value
                My.Settings.Save()
                RaisePropertyChanged("DefaultCueFontSize")
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Value specifying console visibility
    ''' </summary>
    Public Property ShowConsole As Boolean
        Get
            Return My.Settings.ShowConsole
        End Get
        Set(ByVal value As Boolean)
            Try
                My.Settings.ShowConsole = value
                My.Settings.Save()
                RaisePropertyChanged("ShowConsole")
                If value = True Then
                    ' Row 2 of TheGrid holds the console: 60 pixels when shown, 0 to collapse it.
                    ' The height changes only here, so UpdateSettingProperties alone does not
                    ' resize the row.
                    Me.TheGrid.RowDefinitions(2).Height = New GridLength(60, GridUnitType.Pixel)
                Else
                    Me.TheGrid.RowDefinitions(2).Height = New GridLength(0, GridUnitType.Pixel)
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Value indicating whether the Go button and Master Volume slider are shown or not.
    ''' </summary>
    Public Property ShowGoAndVolume As Boolean
        Get
            Return My.Settings.ShowGoAndVolume
        End Get
        Set(ByVal value As Boolean)
            Try
                My.Settings.ShowGoAndVolume = value
                My.Settings.Save()
                RaisePropertyChanged("ShowGoAndVolume")
            Catch ex As Exception

            End Try
        End Set
    End Property
#End Region

#Region "Can Executes"
    Public Sub CanExecute_Save(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Saving is blocked in show mode or while any cue is active; otherwise it needs at least
        ' one cue. Handled is set on every path so bindings higher up the tree are not consulted.
        If Me.IsInShowMode OrElse My.Application.Show.ShowFile.CueList.IsActive Then
            e.CanExecute = False
            e.Handled = True
            Exit Sub
        End If
        If My.Application.Show.ShowFile.CueList.Count > 0 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
        e.Handled = True
    End Sub
    Public Sub CanExecute_HasActiveCues(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Enabled only while the cue list reports activity. Handled is set only in the disabled
        ' branch.
        If My.Application.Show.ShowFile.CueList.IsActive Then
            e.CanExecute = True
        Else
            e.CanExecute = False
            e.Handled = True
            Exit Sub
        End If
    End Sub
    Public Sub CanExecute_HasMinOneCue(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Show mode disables this command regardless of how many cues exist.
        If Me.IsInShowMode Then
            e.CanExecute = False
            Exit Sub
        Else
            If My.Application.Show.ShowFile.CueList.Count > 0 Then
                e.CanExecute = True
                Exit Sub
            Else
                e.CanExecute = False
                Exit Sub
            End If
        End If
    End Sub
    Public Sub CanExecute_HasMinOneCueSelected(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Me.IsInShowMode Then
            e.CanExecute = False
            Exit Sub
        End If
        ' Counts the selection in the cue list control, not in the CueList data.
        If Me.Cues.SelectedItems.Count > 0 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
    Public Sub CanExecute_NotInShowMode(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Me.IsInShowMode Then
            e.CanExecute = False
        Else
            e.CanExecute = True
        End If
    End Sub

    Public Sub CanExecute_IsInShowMode(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Me.IsInShowMode Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Public Sub CanExecute_Copy(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Copy needs exactly one selected cue, because ExecuteCopy places a single cue on the
        ' clipboard. With two cues selected, it is disabled.
        If My.Application.Show.ShowFile.CueList.GetSelectedCueCount = 1 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
        e.Handled = True
    End Sub

    Public Sub CanExecute_Paste(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Paste accepts any non-empty selection. ExecutePaste passes the clipboard cue together
        ' with all selected cues to PasteCueData.
        If My.Application.Show.ShowFile.CueList.GetSelectedCueCount > 0 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
        e.Handled = True
    End Sub
#End Region

#Region "ButtonCommandBindings"
    Public Sub AddAudioCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' These four handlers forward to the cue list control and mark the event handled so the
        ' command does not bubble further.
        Cues.ExecuteAddAudioCue(sender, e)
        e.Handled = True
    End Sub
    Public Sub AddAudioCues(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Cues.ExecuteBulkAddAudioCues(sender, e)
        e.Handled = True
    End Sub
    Public Sub AddTransportCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Cues.ExecuteAddTransportCue(sender, e)
        e.Handled = True
    End Sub
    Public Sub AddStackCue(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Cues.ExecuteAddStackCue(sender, e)
        e.Handled = True
    End Sub
    Public Sub ExecuteCopy(sender As Object, e As ExecutedRoutedEventArgs)
        ' If no cue is selected, the clipboard is left unchanged.
        Dim cue As CueBase = My.Application.Show.ShowFile.CueList.GetSelectedCue()
        If Not cue Is Nothing Then
            ' The custom format name must match the one ExecutePaste checks for. Data stored under
            ' any other name is never pasted.
            My.Computer.Clipboard.SetData("Q2CueCopyCueData", cue)
        End If
        e.Handled = True
    End Sub
    Public Sub ExecutePaste(sender As Object, e As ExecutedRoutedEventArgs)
        ' Nothing happens when the clipboard lacks this format, for example after copying plain
        ' text.
        If My.Computer.Clipboard.ContainsData("Q2CueCopyCueData") Then
            Helpers.Paste.PasteCueData(CType(My.Computer.Clipboard.GetData("Q2CueCopyCueData"), CueBase), My.Application.Show.ShowFile.CueList.GetSelectedCues)
        End If
    End Sub
    Public Sub ExecuteCreateArchive(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            ' The dialog is modal and owned by this window, so it blocks the design window until
            ' closed. Failures are logged to the show console.
            Dim archiveDialog As New UI.Windows.ArchiveWindow
            archiveDialog.Owner = Me
            archiveDialog.ShowDialog()
        Catch ex As Exception
            My.Application.Show.Console.SendMessage("Error Encountered. Use VerboseDebugging to view more detail.", ex)
        End Try
        e.Handled = True
    End Sub
    Public Sub ExecuteFullScreen(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' Entering full screen drops to Normal before removing the border and then maximizes, so
        ' maximizing happens on a window that already has no border.
        If IsFullScreen = False Then
            Me.IsFullScreen = True
            Me.WindowState = WindowState.Normal
            Me.WindowStyle = WindowStyle.None
            Me.WindowState = WindowState.Maximized
        Else
            ' Leaving full screen restores the border but keeps the window maximized instead of
            ' returning to its earlier size.
            Me.WindowStyle = WindowStyle.SingleBorderWindow
            Me.WindowState = WindowState.Maximized
            IsFullScreen = False
        End If
        e.Handled = True
    End Sub
    Public Sub ExecuteSettings(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim settings As New ApplicationSettings()
            settings.Owner = Me
            settings.ShowDialog()
            ' Only an OK result refreshes these bindings, because the dialog can write
            ' RemoteEnabled and DefaultCueFontSize into settings without going through these
            ' properties.
            If settings.DialogResult = True Then
                RaisePropertyChanged("RemoteEnabled")
                RaisePropertyChanged("DefaultCueFontSize")
            End If
        Catch ex As Exception

        End Try
        e.Handled = True
    End Sub
    Public Sub ExecuteHelp(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            ' The help file is looked for beside the executable, and any failure to open it is
            ' ignored.
            Dim fullHelpPath As String = My.Application.Info.DirectoryPath + "\Q2Cue Help.chm"
            System.Windows.Forms.Help.ShowHelp(Nothing, fullHelpPath)
        Catch ex As Exception
        End Try
        e.Handled = True
    End Sub
    Public Sub ExecuteAbout(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            ' Shown modeless and without an owner, so each invocation opens another About window.
            Dim aw As New About()
            aw.Show()
        Catch ex As Exception

        End Try
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Executed when the button to go to the next cue in the show is clicked.
    ''' </summary>
    ''' <param name="sender">DesignWindow</param>
    ''' <param name="e">Go Button Clicked</param>
    Public Sub ExecuteGo(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' Outside show mode, a Go whose source is the window itself is ignored, so a window-level
        ' gesture cannot fire cues while editing. Go from other sources still runs.
        If Me.IsNotInShowMode AndAlso e.OriginalSource.GetType Is GetType(DesignWindow) Then
            e.Handled = True
            Exit Sub
        End If

        ' Presses within 500 ms of the last Go are dropped. With the last Go at t=0, a press at
        ' t=300 ms sees 500 > 300 and is ignored, while a press at t=600 ms runs.
        If My.Settings.LastGoTime.AddMilliseconds(500) > Date.Now Then
            e.Handled = True
            Exit Sub
        End If

        My.Application.Show.ShowFile.CueList.Go()
        ' Scrolls only when the list is visible. A failure to bring the last active cue into view
        ' is ignored, so the Go still counts.
        If Me.Cues.Visibility = System.Windows.Visibility.Visible Then
            Try
                Me.Cues.ScrollIntoView(My.Application.Show.ShowFile.LastActiveCue)
            Catch

            End Try
        End If
        ' The timestamp is written only after a Go that actually ran, so ignored presses do not
        ' extend the 500 ms window.
        My.Settings.LastGoTime = Now()
        e.Handled = True
    End Sub
#End Region

#Region "CommandBindings"
    Private Sub OnExecuteSaveProject(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)

        ' Archive shows are consolidated instead of being saved in place.
        If My.Application.Show.ShowFile.IsArchive = True Then
            My.Application.Show.ShowFile.Consolidate()
        Else
            My.Application.Show.ShowFile.Save()
        End If

        My.Application.Show.Console.SendMessage("Command: Save Show File Executed")
        ' Rebuilds the recent menu so it reflects My.Settings.RecentProjects after the save.
        SetupRecentProjects()
        e.Handled = True
    End Sub
    Private Sub OnExecuteSaveAsProject(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)

        My.Application.Show.ShowFile.SaveAs()
        My.Application.Show.Console.SendMessage("Command: Save As Executed")
        SetupRecentProjects()
        e.Handled = True
    End Sub
    Private Sub OnExecuteExitApplication(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' Close raises Closing, so the exit prompt and cue shutdown in DesignWindow_Closing still
        ' apply.
        Me.Close()
        e.Handled = True
    End Sub
#End Region

    ''' <summary>
    ''' Record size changed and store
    ''' </summary>
    ''' <param name="sender">DesignWindow</param>
    ''' <param name="e">SizeChanged Event</param>
    Private Sub DesignWindow_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        Try
            ' Only the Normal size is stored, so maximizing does not overwrite the size restored
            ' on the next start.
            If Me.WindowState = WindowState.Normal Then
                My.Settings.DesignWindowSize = e.NewSize
                My.Settings.Save()
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' LocationChanged has fired. Let's record that and save!
    ''' </summary>
    ''' <param name="sender">Source: DesignWindow</param>
    ''' <param name="e">Arguments for the event</param>
    Private Sub DesignWindow_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Me.WindowState = WindowState.Normal Then
                ' Only the case where both coordinates are negative is treated as invalid. A
                ' window off just one edge is still recorded.
                If Me.Left < 0 AndAlso Me.Top < 0 Then
                    Exit Sub 'Value is invalid
                End If
                My.Settings.DesignWindowPosition = New Point(Me.Left, Me.Top)
                My.Settings.Save()
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Record a change in window state. 
    ''' </summary>
    ''' <param name="sender">DesignWindow</param>
    ''' <param name="e">StateChanged Event</param>
    Private Sub DesignWindow_StateChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Minimized is never stored, so the window is never restored minimized.
            If Me.WindowState = WindowState.Maximized OrElse Me.WindowState = WindowState.Normal Then
                My.Settings.DesignWindowState = Me.WindowState
                My.Settings.Save()
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Update Setting Properties to reflect Application's current status.
    ''' </summary>
    ''' <remarks>Prevents inconsistencies in the state of the application.</remarks>
    Public Sub UpdateSettingProperties()
        ' Only ShowConsole is announced again, so bindings re-read it. The console row height set
        ' in its setter is not touched.
        Me.RaisePropertyChanged("ShowConsole")
    End Sub

    Private Sub Menu_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Menu.MouseEnter

    End Sub

#Region "Shutdown procedure"
    Private Async Sub DesignWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        ' e.Cancel must be set before the first Await. An Async Sub returns to WPF at its first
        ' Await, and the close decision is read then.
        If MsgBox("Are you sure you want to exit this application? Any currently playing cues will be terminated.", MsgBoxStyle.YesNo, "Are you sure you want to exit?") = MsgBoxResult.No Then
            e.Cancel = True
            Exit Sub
        Else
            ' The save prompt appears only for an unsaved show with at least one cue. An empty
            ' unsaved show exits without asking.
            If My.Application.Show.ShowFile.IsSaved = False AndAlso My.Application.Show.ShowFile.CueList.Count > 0 Then
                Dim savePrompt As MsgBoxResult = MsgBox("The current show has changes that haven't been saved. Do you want to save these changes before exiting?", MsgBoxStyle.YesNoCancel)
                If savePrompt = MsgBoxResult.Yes Then
                    My.Application.Show.ShowFile.Save()
                ElseIf savePrompt = MsgBoxResult.Cancel Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If

            ' Past this point the close can no longer be cancelled. Cues are stopped, geometry
            ' tracking is unhooked so the closing window does not overwrite the saved geometry,
            ' and the application shuts down.
            Await My.Application.Show.ShowFile.CueList.StopAllCues()

            RemoveHandler Me.LocationChanged, AddressOf DesignWindow_LocationChanged
            RemoveHandler Me.SizeChanged, AddressOf DesignWindow_SizeChanged
            RemoveHandler Me.StateChanged, AddressOf DesignWindow_StateChanged

            My.Application.Shutdown()
        End If
    End Sub

    Public Async Sub ExecuteStopAllCues(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Await My.Application.Show.ShowFile.CueList.StopAllCues()

        e.Handled = True
    End Sub
    Public Async Sub ExecuteResetShow(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Await My.Application.Show.ShowFile.CueList.Reset()
    End Sub
#End Region

    Public Async Sub ExecuteOpenRecentProject(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' The parameter is the full path stored by SetupRecentProjects. A Nothing result keeps the
        ' current show, leaves the menu unchanged and leaves the event unhandled.
        Dim show As Q2Q.Shows.ShowFile = Await Q2Q.Shows.ShowFile.Load(CStr(e.Parameter))

        If show IsNot Nothing Then
            My.Application.Show.ShowFile = show
            My.Application.Show.Console.SendMessage("Recent Show File Opened")
            Me.SetupRecentProjects()
            e.Handled = True
        End If
    End Sub

#Region "MenuItem Executions"
    Private Async Sub OnExecuteNewProject(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' Cancel abandons creating the new show, and No discards the unsaved changes.
        If My.Application.Show.ShowFile.IsSaved = False AndAlso My.Application.Show.ShowFile.CueList.Count > 0 Then
            Dim ans As MsgBoxResult = MsgBox("The current show has had changes made since it was last saved. Do you wish to save it before creating a new show?", MsgBoxStyle.YesNoCancel, "Save Current Show?")
            If ans = MsgBoxResult.Yes Then
                My.Application.Show.ShowFile.Save()
            ElseIf ans = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If

        'It's possible that user wants to save current before these
        'reset and clear events create new lists of cues. Nothing will run, though.

        Await My.Application.Show.ShowFile.CueList.StopAllCues()

        ' Detaching ACueIsChanged from each old cue stops those cues from reporting changes into
        ' the show file being replaced.
        For Each cue In My.Application.Show.ShowFile.CueList
            RemoveHandler cue.PropertyChanged, AddressOf My.Application.Show.ShowFile.ACueIsChanged
        Next

        ' Replacing the shared ShowFile changes what every later command and every remote request
        ' act on.
        My.Application.Show.ShowFile = New Shows.ShowFile

        My.Application.Show.Console.SendMessage("Command: New Show File Executed")
        e.Handled = True
    End Sub
    Private Async Sub OnExecuteOpenProject(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' When Load returns Nothing the current show stays, but the console message and menu
        ' refresh still happen.
        Dim show = Await Shows.ShowFile.Load()

        If show IsNot Nothing Then
            My.Application.Show.ShowFile = show
        End If

        My.Application.Show.Console.SendMessage("Command: Open Show File Executed")
        Me.SetupRecentProjects()
        e.Handled = True
    End Sub
#End Region

#Region "Remote Server Code"
    Private Async Sub RemoteServer_SendCommand(ByVal command As String, ByVal optionValue As String) Handles RemoteServer.SendCommand
        Try
            ' Commands are matched by exact name, and any other name is ignored without error.
            Select Case command
                Case "Go"
                    ' A remote Go skips ExecuteGo's show-mode check and 500 ms debounce, and it
                    ' does not update LastGoTime.
                    My.Application.Show.ShowFile.CueList.Go()
                    If Me.Cues.Visibility = System.Windows.Visibility.Visible Then
                        Try
                            Me.Cues.ScrollIntoView(My.Application.Show.ShowFile.LastActiveCue)
                        Catch

                        End Try
                    End If
                Case "BumpCueStatus"
                    ' optionValue must be a cue number, and the first matching cue is used. A
                    ' non-numeric value makes CInt throw, and a number with no matching cue yields
                    ' Nothing, so BumpStatus throws. Both errors land in the outer Catch and are
                    ' logged.
                    Dim lcue = (From cue In My.Application.Show.ShowFile.CueList Where cue.Number = CInt(optionValue)).ElementAtOrDefault(0)
                    lcue.BumpStatus()
                Case "StopAllCues"
                    Await My.Application.Show.ShowFile.CueList.StopAllCues()
                Case "ClearCues"
                    ' Every cue currently Cued is returned to Standby. Cues in other states are
                    ' untouched.
                    For Each lcue In (From cue In My.Application.Show.ShowFile.CueList Where cue.Status = CueStatus.Cued)
                        lcue.Status = CueStatus.Standby
                    Next
            End Select
        Catch ex As Exception
            ' All failures, including those from the awaited StopAllCues, are reported to the show
            ' console rather than back to the remote device.
            My.Application.Show.Console.SendMessage("There was a problem executing a command from a remote device location.", ex)
        End Try
    End Sub
#End Region
End Class
End Namespace
