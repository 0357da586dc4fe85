' Backs the application settings dialog, which copies values between the form's controls and
' My.Settings plus the current show's four stereo channel settings. Loading fills every control
' from the stored values; Save writes them back, persists My.Settings and swaps the theme resource
' dictionary; Cancel reloads the stored values and closes. The audio player choice drives a second
' list of ASIO drivers, filled by the selection handler both when the user changes player and once
' during loading. The index and label mappings in Loaded and Save must match the order and text of
' the ComboBox items.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports Q2Q.Audio.Devices

Namespace UI
Public Class ApplicationSettings

    Private Sub ApplicationSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        With My.Settings

            'Program
            Me.FadeIn.Value = .DefaultFadeIn
            Me.FadeOut.Value = .DefaultFadeOut
            Me.Volume.Value = .DefaultVolume
            Me.Delay.Value = .DefaultDelay
            Me.DefaultAfterAction.SelectedIndex = .DefaultAfterAction

            Me.RemotePort.Text = .PortNumber
            Me.DefaultTransportAction.SelectedIndex = .DefaultTransportCueAction
            Me.FontSizes.Value = .DefaultCueFontSize
            Me.VerboseDebugging.IsChecked = .DebugVerbose
            Me.EnableRemoteServer.IsChecked = .EnableRemoteServer

            'Audio
            If .PlayerType = Audio.Players.PlayerTypes.Wave Then
                Me.AudioDeviceSelection.SelectedIndex = 0
            ElseIf .PlayerType = Audio.Players.PlayerTypes.Wasapi Then
                Me.AudioDeviceSelection.SelectedIndex = 1
            ElseIf .PlayerType = Audio.Players.PlayerTypes.Asio Then
                Me.AudioDeviceSelection.SelectedIndex = 2
            End If
            Me.Latency.Value = .PlayerLatency
            ' Calls the selection handler directly, with no event args, so the ASIO driver list is
            ' filled when ASIO is the saved player.
            Me.AudioDeviceSelection_SelectionChanged(Me, Nothing)

            'Device Channels
            Dim showFile As Shows.ShowFile = My.Application.Show.ShowFile
            Me.cd_01.IsChecked = showFile.Channel01Settings.IsDefault
            Me.cd_23.IsChecked = showFile.Channel23Settings.IsDefault
            Me.cd_45.IsChecked = showFile.Channel45Settings.IsDefault
            Me.cd_67.IsChecked = showFile.Channel67Settings.IsDefault
            Me.ce_01.IsChecked = showFile.Channel01Settings.IsEnabled
            Me.ce_23.IsChecked = showFile.Channel23Settings.IsEnabled
            Me.ce_45.IsChecked = showFile.Channel45Settings.IsEnabled
            Me.ce_67.IsChecked = showFile.Channel67Settings.IsEnabled
            showFile = Nothing

            'Themes
            If .Theme = "Light" Then
                Me.ThemeSelector.SelectedIndex = 0
            ElseIf .Theme = "Dark" Then
                Me.ThemeSelector.SelectedIndex = 1
            End If

            'Automation
            Me.AutoPanDuration.Value = .DefaultTransportAutoPanDuration
            Me.AutoFadeDuration.Value = .DefaultTransportAutoFadeDuration

            'File
            Me.KeepBackupFile.IsChecked = .KeepBackupPackage
            Me.OnlyAllowPackages.IsChecked = .OnlyAllowPackages
        End With
    End Sub

    Private Sub Help_Click(sender As Object, e As RoutedEventArgs) Handles Help.Click
        Dim navigator As HelpNavigator = HelpNavigator.Topic

        ' Each tab index opens its own topic in the help file beside the executable; an index
        ' above 4 opens nothing.
        If Me.Tabs.SelectedIndex = 0 Then
            System.Windows.Forms.Help.ShowHelp(Nothing, My.Application.Info.DirectoryPath & "\Q2Cue Help.chm", navigator, "3_ProgramSettings.htm")
        ElseIf Me.Tabs.SelectedIndex = 1 Then
            System.Windows.Forms.Help.ShowHelp(Nothing, My.Application.Info.DirectoryPath & "\Q2Cue Help.chm", navigator, "4_CueDefaults.htm")
        ElseIf Me.Tabs.SelectedIndex = 2 Then
            System.Windows.Forms.Help.ShowHelp(Nothing, My.Application.Info.DirectoryPath & "\Q2Cue Help.chm", navigator, "5_AudioSettings.htm")
        ElseIf Me.Tabs.SelectedIndex = 3 Then
            System.Windows.Forms.Help.ShowHelp(Nothing, My.Application.Info.DirectoryPath & "\Q2Cue Help.chm", navigator, "6_Theme.htm")
        ElseIf Me.Tabs.SelectedIndex = 4 Then
            System.Windows.Forms.Help.ShowHelp(Nothing, My.Application.Info.DirectoryPath & "\Q2Cue Help.chm", navigator, "7_FileOptions.htm")
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        ' Reverts in-memory settings to the last saved values before closing.
        My.Settings.Reload()
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs) Handles Save.Click

        With My.Settings

            'Program
            .DefaultFadeIn = Me.FadeIn.Value
            .DefaultFadeOut = Me.FadeOut.Value
            .DefaultVolume = Me.Volume.Value
            .DefaultDelay = Me.Delay.Value
            .DefaultAfterAction = Me.DefaultAfterAction.SelectedIndex

            .PortNumber = Me.RemotePort.Text
            .DefaultTransportCueAction = Me.DefaultTransportAction.SelectedIndex
            .DefaultCueFontSize = Me.FontSizes.Value
            .DebugVerbose = Me.VerboseDebugging.IsChecked
            .EnableRemoteServer = Me.EnableRemoteServer.IsChecked

            ' The player is worked out from the item's visible label, so these strings must match
            ' the ComboBox items exactly; an unmatched label keeps the previous PlayerType.
            Dim item As ComboBoxItem = Me.AudioDeviceSelection.SelectedItem
            If item.Content = "Wave Player" Then
                My.Settings.PlayerType = Audio.Players.PlayerTypes.Wave
            ElseIf item.Content = "WASAPI Player" Then
                My.Settings.PlayerType = Audio.Players.PlayerTypes.Wasapi
            ElseIf item.Content = "ASIO Player" Then
                My.Settings.PlayerType = Audio.Players.PlayerTypes.Asio
                ' The driver index is stored only when ASIO is chosen, so it keeps its old value
                ' for the other players.
                My.Settings.AsioDriverIndex = Me.ASIODriverSelection.SelectedIndex
            End If
            item = Nothing

            .PlayerLatency = Me.Latency.Value

            'Themes
            .Theme = CType(ThemeSelector.SelectedItem, ComboBoxItem).Content

            'Automation
            .DefaultTransportAutoFadeDuration = Me.AutoFadeDuration.Value
            .DefaultTransportAutoPanDuration = Me.AutoPanDuration.Value

            'File
            .OnlyAllowPackages = Me.OnlyAllowPackages.IsChecked
            .KeepBackupPackage = Me.KeepBackupFile.IsChecked

            'Device Channels
            With My.Application.Show.ShowFile
                .Channel01Settings = New Audio.Devices.DeviceChannel(0, DeviceChannelType.Stereo, Me.cd_01.IsChecked) With {.IsEnabled = Me.ce_01.IsChecked}
                .Channel23Settings = New Audio.Devices.DeviceChannel(1, DeviceChannelType.Stereo, Me.cd_23.IsChecked) With {.IsEnabled = Me.ce_23.IsChecked}
                .Channel45Settings = New Audio.Devices.DeviceChannel(2, DeviceChannelType.Stereo, Me.cd_45.IsChecked) With {.IsEnabled = Me.ce_45.IsChecked}
                .Channel67Settings = New Audio.Devices.DeviceChannel(3, DeviceChannelType.Stereo, Me.cd_67.IsChecked) With {.IsEnabled = Me.ce_67.IsChecked}
            End With

            ' Inside the outer With, this saves My.Settings.
            .Save()
        End With
        Me.DialogResult = True

        My.Application.Show.Console.SendMessage("Application settings saved.", Nothing, True)

        'Reload the theme
        Dim rd As New ResourceDictionary
        If My.Settings.Theme = "Dark" Then
            rd.Source = New Uri("/Styles/Theme.Dark.xaml", UriKind.Relative)
        ElseIf My.Settings.Theme = "Light" Then
            rd.Source = New Uri("/Styles/Theme.Light.xaml", UriKind.Relative)
        End If
        ' Inserting at index 1 pushes the current theme dictionary to index 2, which is then
        ' removed; this relies on the theme always sitting at position 1 of the merged
        ' dictionaries.
        My.Application.Resources.MergedDictionaries.Insert(1, rd)
        My.Application.Resources.MergedDictionaries.RemoveAt(2)

        'Force client update of UI
        Q2Q.Controls.CueList.ForceVisualUpdate(CType(My.Application.MainWindow, DesignWindow).Cues.CueListing)

        Me.Close()
    End Sub

    Private Sub RemotePort_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles RemotePort.PreviewKeyDown
        'Only numbers are allowed!
        Select Case e.Key
            ' Top-row and keypad digits plus Backspace fall through with no action and reach the
            ' text box.
            Case Input.Key.D0, Input.Key.D1, Input.Key.D2, Input.Key.D3, Input.Key.D4, Input.Key.D5, Input.Key.D6, Input.Key.D7, Input.Key.D8, Input.Key.D9,
                 Input.Key.NumPad0, Input.Key.NumPad1, Input.Key.NumPad2, Input.Key.NumPad3, Input.Key.NumPad4, Input.Key.NumPad5, Input.Key.NumPad6, Input.Key.NumPad7, Input.Key.NumPad8, Input.Key.NumPad9,
                 Input.Key.Back

            Case Else
                ' Marking the key handled stops it reaching the text box, so other keys, including
                ' Delete and the arrows, do nothing.
                e.Handled = True
        End Select
    End Sub

    Private Sub AudioDeviceSelection_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles AudioDeviceSelection.SelectionChanged

        ' Any exception here, including one from the direct call during loading where e is
        ' Nothing, is dropped by the empty Catch.
        Try

            'Check new audio device selection
            Dim item As ComboBoxItem = Me.AudioDeviceSelection.SelectedItem
            If item.Content = "ASIO Player" Then

                'Populate ComboBox
                Me.ASIODriverSelection.Items.Clear()

                'Check for Drivers
                If NAudio.Wave.AsioOut.GetDriverNames.Count > 0 Then

                    For Each driver As String In NAudio.Wave.AsioOut.GetDriverNames
                        ASIODriverSelection.Items.Add(driver)
                    Next

                    'Select the saved driver
                    Me.ASIODriverSelection.SelectedIndex = My.Settings.AsioDriverIndex
                Else
                    ' Without drivers the previous player is restored from the removed items,
                    ' which raises this handler again for that item.
                    Me.AudioDeviceSelection.SelectedItem = e.RemovedItems(0)
                    MsgBox("No ASIO driver could be found on this system. Please make sure you have an ASIO driver installed and functional.", MsgBoxStyle.Exclamation)
                End If

            End If
        Catch
        End Try

    End Sub

End Class
End Namespace
