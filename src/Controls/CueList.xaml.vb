' Shows a Q2Q.Collections.CueList through an inner list named Cues and answers routed commands
' against it. Dependency properties carry the listing, the parent cue number, the editing flag and
' the font size, so XAML can bind to them. Execute handlers add, delete, renumber, copy, paste,
' play and stop cues. CanExecute handlers gate those commands on the selection, the clipboard
' format, the editing flag or the player type. The settings event is subscribed in the constructor
' and dropped on Unloaded. In show mode the Space key fires Go on the show's main cue list, with a
' debounce kept in a stored timestamp.
Imports System.Configuration
Imports Q2Q.Audio.Players
Imports Q2Q.Cues
Imports System.Windows.Threading
Imports NAudio.Wave
Imports Q2Q.Collections
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Controls
Partial Public Class CueList
    Inherits UserControl

#Region "Configuration"

    ''' <summary>
    ''' Catches settings changed events, specifically the default cue font size. Doesn't fire for cue tree flyout size changes.
    ''' </summary>
    Private Sub SettingsChanged(ByVal sender As System.Object, ByVal e As System.Configuration.SettingChangingEventArgs)
        ' SettingChanging is raised before the value is stored, so the font size is taken from
        ' e.NewValue rather than read back from My.Settings.
        If e.SettingName = "DefaultCueFontSize" Then
            ' e.NewValue is an Object and is converted implicitly to Double on assignment.
            DefaultCueFontSize = e.NewValue
        Else
            ' Matching is by substring, so any setting with "Column" anywhere in its name is saved
            ' here; other settings are not saved by this handler.
            If e.SettingName.Contains("Column") Then
                ' Saved once the new width is stored, which happens after this event.
                Dispatcher.BeginInvoke(Sub() My.Settings.Save())
            End If
        End If
    End Sub

#End Region 'Configuration

    ''' <summary>
    ''' Subscribes to the settings event, which is shared by the whole application; the handler
    ''' stays attached until CueList_Unloaded removes it.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler My.Settings.SettingChanging, AddressOf SettingsChanged

    End Sub

    Private Sub CueList_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        ' Clicking the bare ScrollViewer, rather than an item, clears the selection.
        If e.OriginalSource.GetType Is GetType(ScrollViewer) Then
            ' An index of -1 means no selection and empties SelectedItems, so every CanExecute
            ' handler that depends on the selection reports false.
            Me.Cues.SelectedIndex = -1
        End If
    End Sub

    Private Sub CueList_Unloaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' My.Settings lives longer than the control, so leaving the handler attached would keep
        ' this control reachable and keep updating its font size.
        RemoveHandler My.Settings.SettingChanging, AddressOf SettingsChanged
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Get the settings class.
    ''' </summary>
    Public Property SettingsAccess As Object
        Get
            ' Exposes the settings object so XAML can bind to it; the setter discards whatever
            ' value it is given.
            Return My.Settings
        End Get
        Set(value As Object)
        End Set
    End Property

    ''' <summary>
    ''' Listing of cues.
    ''' </summary>
    Public Property CueListing As Q2Q.Collections.CueList
        Get
            Return CType(GetValue(CueListingProperty), Q2Q.Collections.CueList)
        End Get
        Set(value As Q2Q.Collections.CueList)
            SetValue(CueListingProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The default CueList is created once, at registration, so every control that never sets
    ''' CueListing shares that one collection.
    ''' </summary>
    Public Shared ReadOnly CueListingProperty As DependencyProperty = DependencyProperty.Register("CueListing", GetType(Q2Q.Collections.CueList), _
                                                                        GetType(CueList), New PropertyMetadata(New Q2Q.Collections.CueList))

    Public Sub AddCueToList(Cue As CueBase)
        ' Adds to whatever collection CueListing currently holds, which may be the shared default.
        CueListing.AddCue(Cue)
    End Sub

    ''' <summary>
    ''' The number of the cue the list belongs to
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ParentCueNumber As Double
        Get
            Return GetValue(ParentCueNumberProperty)
        End Get
        Set(value As Double)
            SetValue(ParentCueNumberProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The default of 0.0 is the number that new top-level cues receive when a command carries no
    ''' usable parameter.
    ''' </summary>
    Public Shared ReadOnly ParentCueNumberProperty As DependencyProperty = DependencyProperty.Register("ParentCueNumber", GetType(Double), _
                            GetType(CueList), New PropertyMetadata(0.0))

    ''' <summary>
    ''' Enable editing of the control.
    ''' </summary>
    Public Property IsEditingEnabled As Boolean
        Get
            Return GetValue(IsEditingEnabledProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsEditingEnabledProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True; CanExecuteEditing reads this flag.
    ''' </summary>
    Public Shared ReadOnly IsEditingEnabledProperty As DependencyProperty = DependencyProperty.Register("IsEditingEnabled", GetType(Boolean), _
                            GetType(CueList), New PropertyMetadata(True))

    ''' <summary>
    ''' Access the selected items from the underlying listview.
    ''' </summary>
    Public ReadOnly Property SelectedItems As System.Collections.IList
        Get
            ' Passes the inner list's live collection straight through, so callers see selection
            ' changes as they happen.
            Return Me.Cues.SelectedItems
        End Get
    End Property

    Public ReadOnly Property SelectedItem As Object
        Get
            Return Me.Cues.SelectedItem
        End Get
    End Property

    Public Property SelectedIndex As Integer
        Get
            Return Me.Cues.SelectedIndex
        End Get
        Set(value As Integer)
            Me.Cues.SelectedIndex = value
        End Set
    End Property

    Public Sub ScrollIntoView(item As Object)
        Me.Cues.ScrollIntoView(item)
    End Sub

    ''' <summary>
    ''' Default font size for the cues in the cue list.
    ''' </summary>
    Public Property DefaultCueFontSize As Double
        Get
            Return GetValue(DefaultCueFontSizeProperty)
        End Get
        Set(value As Double)
            SetValue(DefaultCueFontSizeProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The default is read from My.Settings once, at registration; later changes reach each
    ''' instance through SettingsChanged, which sets the value locally.
    ''' </summary>
    Public Shared ReadOnly DefaultCueFontSizeProperty As DependencyProperty = DependencyProperty.Register("DefaultCueFontSize", GetType(Double), _
                        GetType(CueList), New PropertyMetadata(My.Settings.DefaultCueFontSize))

#End Region 'Properties

#Region "Command Bindings"

    Public Sub CanExecuteWithAtLeastOneSelected(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Try
            If Me.Cues.SelectedItems.Count > 0 Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
        Catch ex As Exception ' Catch anyways in case the binding has not yet been instantiated
            e.CanExecute = False
        End Try
        ' Marking the event handled stops the query from routing on to outer cue lists, so the
        ' innermost list that answers decides.
        e.Handled = True
    End Sub

    Public Sub CanExecuteWithAtLeastOneSelectedPaste(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Both conditions must hold, and the format name must match the one ExecuteCopyCue writes,
        ' or paste stays disabled.
        If Me.Cues.SelectedItems.Count > 0 AndAlso My.Computer.Clipboard.ContainsData("Q2CueCopyCueData") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
        e.Handled = True
    End Sub

    Public Sub CanExecuteWithOnlyOneSelected(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Zero selected cues and several selected cues both disable the command.
        If Me.Cues.SelectedItems.Count = 1 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
        e.Handled = True
    End Sub

    Public Sub CanExecuteEditing(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        If IsEditingEnabled Then e.CanExecute = True Else e.CanExecute = False
        e.Handled = True
    End Sub

    Public Sub ExecuteDeleteCue(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If MsgBox("Are you sure you want to delete the selected cues? This action cannot be undone.", MsgBoxStyle.YesNo) = vbNo Then Exit Sub
        ' Numbers are collected first because removing cues while enumerating SelectedItems would
        ' change that collection in the middle of the loop.
        Dim ItemsToDelete As New List(Of Double)
        For Each Cue As CueBase In Me.Cues.SelectedItems
            ItemsToDelete.Add(Cue.Number)
        Next
        For Each CueNumber In ItemsToDelete
            ' Removal is by number, which relies on numbers being unique within the list;
            ' ExecuteChangeCueNumber keeps them unique.
            CueListing.Remove(CueNumber)
        Next
        e.Handled = True
    End Sub

    Public Sub ExecuteCopyCue(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Only SelectedItem, the first selected cue, is placed on the clipboard, even when several
        ' cues are selected.
        My.Computer.Clipboard.SetData("Q2CueCopyCueData", Me.Cues.SelectedItem)
        e.Handled = True
    End Sub

    Public Sub ExecutePasteCue(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If My.Computer.Clipboard.ContainsData("Q2CueCopyCueData") Then
            ' The paste targets come from the show's main cue list through GetSelectedCues, not
            ' from this control's own selection.
            Q2Q.Cues.Helpers.Paste.PasteCueData(CType(My.Computer.Clipboard.GetData("Q2CueCopyCueData"), CueBase), My.Application.Show.ShowFile.CueList.GetSelectedCues)
        End If
        e.Handled = True
    End Sub

    Public Sub ExecuteChangeCueNumber(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            Dim changeCueNumberWindow As New UI.ChangeCueNumber
            changeCueNumberWindow.Owner = Window.GetWindow(Me)
            ' The dialog opens showing the current number of the cue passed as the command
            ' parameter.
            changeCueNumberWindow.Number.Value = CType(e.Parameter, CueBase).Number
            ' ShowDialog returns a nullable Boolean; a result of Nothing or False skips the
            ' renumber, so only an explicit True goes ahead.
            If changeCueNumberWindow.ShowDialog Then
                ' Any other cue already holding the target number is removed before the renumber, so
                ' the list never holds two cues with the same number.
                If Not CueListing.FindCueByNumber(changeCueNumberWindow.Number.Value) Is Nothing AndAlso Not changeCueNumberWindow.Number.Value = CType(e.Parameter, CueBase).Number Then
                    ' Example: moving cue 3 to 5 while cue 5 exists asks first; Yes removes the
                    ' old cue 5 and No leaves both cues unchanged. Entering 3 again skips this
                    ' check entirely.
                    If MsgBox("A cue with this number already exists. Do you want to overwrite this cue?", MsgBoxStyle.YesNo) = vbYes Then
                        CueListing.Remove(changeCueNumberWindow.Number.Value)
                    Else
                        e.Handled = True
                        Exit Sub
                    End If
                End If
                ' The cue is looked up again by its old number in CueListing, so it must belong to
                ' this list; if the lookup finds nothing, the exception falls into the Catch.
                CueListing.FindCueByNumber(CType(e.Parameter, CueBase).Number).Number = changeCueNumberWindow.Number.Value
                ' Sorting after the change keeps the list ordered by the new number.
                CueListing.Sort()
            End If
        Catch ex As Exception
            e.Handled = True
        End Try
        e.Handled = True
    End Sub

    Public Sub ExecuteMultiChannelSettings(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' The Catch also absorbs a parameter that is not a CueBase.
            Dim MultiChannelSettingsWindow As New UI.CueMultiChannelSettings(CType(e.Parameter, CueBase))
            MultiChannelSettingsWindow.Owner = Window.GetWindow(Me)
            MultiChannelSettingsWindow.ShowDialog()
        Catch ex As Exception

        End Try
        e.Handled = True
    End Sub

    Public Sub CanExecuteMultiChannelSettings(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Multi-channel settings are offered only when the player type is Wasapi.
        If My.Settings.PlayerType = PlayerTypes.Wasapi Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
        e.Handled = True
    End Sub

    Public Sub ExecuteBumpStatus(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' OfType skips any selected item that is not a CueBase instead of throwing.
        For Each Cue In Me.Cues.SelectedItems.OfType(Of CueBase)()
            Cue.BumpStatus()
        Next
        e.Handled = True
    End Sub

    Public Sub ExecuteAddAudioCue(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' A Stack parameter adds the cue to that stack's own list, numbered under its FullNumber;
        ' a CueList control parameter adds it to that control under its ParentCueNumber. Anything
        ' else, Nothing included, adds it to this control. GetType Is compares exact types, so a
        ' subclass falls through to the last branch.
        If Not e.Parameter Is Nothing AndAlso e.Parameter.GetType() Is GetType(Q2Q.Cues.Stack) Then
            CType(e.Parameter, Q2Q.Cues.Stack).CueList.AddCue(New Q2Q.Cues.Audio(CType(e.Parameter, Q2Q.Cues.Stack).FullNumber))
        ElseIf Not e.Parameter Is Nothing AndAlso e.Parameter.GetType() Is GetType(CueList) Then
            CType(e.Parameter, CueList).CueListing.AddCue(New Q2Q.Cues.Audio(CType(e.Parameter, CueList).ParentCueNumber))
        Else
            CueListing.AddCue(New Q2Q.Cues.Audio(ParentCueNumber))
        End If
        e.Handled = True
    End Sub

    Public Async Sub ExecuteBulkAddAudioCues(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Set before the first Await, so the command stops here and reaches no parent cue list.
        e.Handled = True
        If Not e.Parameter Is Nothing AndAlso e.Parameter.GetType() Is GetType(Q2Q.Cues.Stack) Then
            ' Await resumes on the dispatcher context, so the loaded cues are added on the UI
            ' thread once loading finishes, and the UI stays responsive while it runs.
            For Each Cue As CueBase In Await Q2Q.Cues.Audio.LoadMultipleFilesToCues(CType(e.Parameter, Q2Q.Cues.Stack).FullNumber)
                CType(e.Parameter, Q2Q.Cues.Stack).CueList.AddCue(Cue)
            Next
        ElseIf Not e.Parameter Is Nothing AndAlso e.Parameter.GetType() Is GetType(CueList) Then
            For Each Cue As CueBase In Await Q2Q.Cues.Audio.LoadMultipleFilesToCues(CType(e.Parameter, CueList).ParentCueNumber)
                CType(e.Parameter, CueList).CueListing.AddCue(Cue)
            Next
        Else
            For Each Cue As CueBase In Await Q2Q.Cues.Audio.LoadMultipleFilesToCues(ParentCueNumber)
                CueListing.AddCue(Cue)
            Next
        End If
    End Sub

    Public Sub ExecuteAddTransportCue(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If Not e.Parameter Is Nothing AndAlso e.Parameter.GetType() Is GetType(Q2Q.Cues.Stack) Then
            ' Uses the same parameter routing as ExecuteAddAudioCue, but creates a Transport cue.
            CType(e.Parameter, Q2Q.Cues.Stack).CueList.AddCue(New Q2Q.Cues.Transport(CType(e.Parameter, Q2Q.Cues.Stack).FullNumber))
        ElseIf Not e.Parameter Is Nothing AndAlso e.Parameter.GetType() Is GetType(CueList) Then
            CType(e.Parameter, CueList).CueListing.AddCue(New Q2Q.Cues.Transport(CType(e.Parameter, CueList).ParentCueNumber))
        Else
            CueListing.AddCue(New Q2Q.Cues.Transport(ParentCueNumber))
        End If
        e.Handled = True
    End Sub

    Public Sub ExecuteAddStackCue(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If Not e.Parameter Is Nothing AndAlso e.Parameter.GetType() Is GetType(Q2Q.Cues.Stack) Then
            ' The new Stack is numbered under its parent, so stacks can nest inside stacks.
            CType(e.Parameter, Q2Q.Cues.Stack).CueList.AddCue(New Q2Q.Cues.Stack(CType(e.Parameter, Q2Q.Cues.Stack).FullNumber))
        ElseIf Not e.Parameter Is Nothing AndAlso e.Parameter.GetType() Is GetType(CueList) Then
            CType(e.Parameter, CueList).CueListing.AddCue(New Q2Q.Cues.Stack(CType(e.Parameter, CueList).ParentCueNumber))
        Else
            CueListing.AddCue(New Q2Q.Cues.Stack(ParentCueNumber))
        End If
        e.Handled = True
    End Sub

    Public Sub ExecutePlay(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' A parameter of Nothing throws on GetType and is reported to the console; any other
            ' cue type is ignored.
            If e.Parameter.GetType() Is GetType(Q2Q.Cues.Audio) Then
                CType(e.Parameter, Q2Q.Cues.Audio).Play()
            ElseIf e.Parameter.GetType() Is GetType(Q2Q.Cues.Stack) Then
                CType(e.Parameter, Q2Q.Cues.Stack).Start()
            End If
        Catch ex As Exception
            My.Application.Show.Console.SendMessage("There was a problem playing a cue in the cue list.", ex, True)
        End Try
        e.Handled = True
    End Sub

    Public Sub ExecutePause(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            If e.Parameter.GetType() Is GetType(Q2Q.Cues.Audio) Then
                ' Failures here are ignored silently, unlike in ExecutePlay, which reports them.
                CType(e.Parameter, Q2Q.Cues.Audio).Pause()
            ElseIf e.Parameter.GetType() Is GetType(Q2Q.Cues.Stack) Then
                CType(e.Parameter, Q2Q.Cues.Stack).Pause()
            End If
        Catch ex As Exception

        End Try
        e.Handled = True
    End Sub

    Public Sub ExecuteStop(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' Compared with ExecuteHardStop, this passes True instead of False and accepts any
            ' CueBase, not only Audio or Stack.
            CType(e.Parameter, CueBase).Stop(True)
        Catch ex As Exception

        End Try
        e.Handled = True
    End Sub

    Public Sub ExecuteHardStop(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            If e.Parameter.GetType() Is GetType(Q2Q.Cues.Audio) Then
                CType(e.Parameter, Q2Q.Cues.Audio).Stop(False)
            ElseIf e.Parameter.GetType() Is GetType(Q2Q.Cues.Stack) Then
                CType(e.Parameter, Q2Q.Cues.Stack).Stop(False)
            End If
            ' Handled is set inside the Try, so when the parameter is Nothing or the call throws,
            ' the event stays unhandled and keeps routing.
            e.Handled = True
        Catch ex As Exception

        End Try
    End Sub

    Public Sub ExecuteLoopCue(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            If e.Parameter.GetType Is GetType(Q2Q.Cues.Audio) Then
                ' Flips looping on Audio cues only; any other parameter leaves everything
                ' unchanged.
                If CType(e.Parameter, Q2Q.Cues.Audio).EnableLooping Then
                    CType(e.Parameter, Q2Q.Cues.Audio).EnableLooping = False
                Else
                    CType(e.Parameter, Q2Q.Cues.Audio).EnableLooping = True
                End If
            End If
        Catch ex As Exception

        End Try
        e.Handled = True
    End Sub

    Public Sub ExecuteCenterPan(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' A pan of 0.0 is the centre position.
            CType(e.Parameter, Q2Q.Cues.Audio).Pan = 0.0F
        Catch ex As Exception
        End Try
        e.Handled = True
    End Sub

    Public Sub ExecuteLoadAudioFile(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' Errors from loading the file are swallowed, and the cue keeps its previous state.
            CType(e.Parameter, Q2Q.Cues.Audio).LoadFile()
        Catch ex As Exception
        End Try
        e.Handled = True
    End Sub

    Public Sub ExecuteToggleStackCueList(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' Walks from the button that raised the command to its parent Grid, then finds
            ' CueListStack in that Grid's name scope; any other layout throws and is swallowed.
            Dim stackCueList As CueList = CType(CType(e.OriginalSource, Button).Parent, Grid).FindName("CueListStack") ' find the cuelist in the stack
            ' Collapsed rather than Hidden gives up the nested list's layout space, and the button
            ' label changes to match the new state.
            If stackCueList.Visibility = Windows.Visibility.Visible Then
                stackCueList.Visibility = Windows.Visibility.Collapsed
                CType(e.OriginalSource, Button).Content = "Show Cue List"
            Else
                stackCueList.Visibility = Windows.Visibility.Visible
                CType(e.OriginalSource, Button).Content = "Hide Cue List"
            End If
        Catch ex As Exception

        End Try
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Force cues in a cue list to update certain visual bindings.
    ''' </summary>
    ''' <param name="CueList"></param>
    ''' <remarks></remarks>
    Public Shared Sub ForceVisualUpdate(CueList As Q2Q.Collections.CueList)
        For Each Cue In CueList
            ' Raising "Status" makes bindings re-read it; recursing into each Stack's list
            ' refreshes nested cues at every depth.
            Cue.RaisePropertyChanged("Status")
            If Cue.GetType Is GetType(Q2Q.Cues.Stack) Then ForceVisualUpdate(CType(Cue, Q2Q.Cues.Stack).CueList) ' Recursively probe stack cues
        Next
    End Sub

    ''' <summary>
    ''' Preview key down for the window.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub DesignWindow_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Acts only in show mode; the cast assumes the main window is a DesignWindow and throws if
        ' it is not.
        If CType(My.Application.MainWindow, Q2Q.UI.DesignWindow).IsInShowMode Then
            If e.Key = Key.Space Then
                ' Debounce: after a Go at time t, a Space press at t+300 ms is swallowed and one
                ' at t+600 ms fires. LastGoTime lives in settings, so every CueList control shares
                ' this window.
                If My.Settings.LastGoTime.AddMilliseconds(500) > Date.Now() Then
                    e.Handled = True
                    Exit Sub
                Else
                    ' PreviewKeyDown tunnels from the outside in, so the outermost CueList runs Go
                    ' on the main list and marks the event handled; nested lists then skip it.
                    My.Application.Show.ShowFile.CueList.Go()
                    If Cues.Visibility = Windows.Visibility.Visible Then
                        Try
                            ' The scroll runs only while the inner list is visible, and any error
                            ' from it is ignored.
                            Cues.ScrollIntoView(My.Application.Show.ShowFile.LastActiveCue)
                        Catch
                        End Try
                    End If
                    ' The time is stored after Go, so the next 500 ms window is measured from this
                    ' press.
                    My.Settings.LastGoTime = Now
                    ' Marking the key handled keeps Space from also reaching the focused element.
                    e.Handled = True
                End If
            End If
        End If
    End Sub

#End Region 'Command Bindings


End Class
End Namespace
