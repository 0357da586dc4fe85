' Dialog for editing application defaults and the show's four stereo output channels. On Loaded it
' fills the controls from My.Settings and the open show file. Save copies the values back,
' rebuilds the channels, saves My.Settings and reports to the console, while Cancel reloads
' My.Settings and closes. Combo choices are stored as SelectedIndex integers, so item order must
' match the stored values.
Imports System.Windows
Imports System.Windows.Controls

Public Class Settings

    Private Sub Settings_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        With My.Settings

            Me.FadeIn.Value = .DefaultFadeIn
            Me.FadeOut.Value = .DefaultFadeOut
            Me.Volume.Value = .DefaultVolume
            Me.Delay.Value = .DefaultDelay
            Me.DefaultAfterAction.SelectedIndex = .DefaultAfterAction
            Me.Port.Text = .PortNumber
            Me.DefaultTransportAfterAction.SelectedIndex = .DefaultTransportCueAfterAction
            Me.DefaultTransportAction.SelectedIndex = .DefaultTransportCueAction
            Me.FontSizes.Value = .DefaultCueFontSize
            Me.Verbosity.IsChecked = .DebugVerbose

            ' The checkbox shows the inverse of EnableRemoteServer, so checked means the remote
            ' server is off.
            If .EnableRemoteServer Then

                Me.RemoteDisabled.IsChecked = False

            Else

                Me.RemoteDisabled.IsChecked = True

            End If

        End With

        ' Channel checkboxes come from the open show file rather than My.Settings, with a default
        ' flag and an enabled flag for each output pair.
        With My.Application.Show.ShowFile

            Channel01IsDefault.IsChecked = .Channel01Settings.IsDefault
            Channel01IsEnabled.IsChecked = .Channel01Settings.IsEnabled
            Channel23IsDefault.IsChecked = .Channel23Settings.IsDefault
            Channel23IsEnabled.IsChecked = .Channel23Settings.IsEnabled
            Channel45IsDefault.IsChecked = .Channel45Settings.IsDefault
            Channel45IsEnabled.IsChecked = .Channel45Settings.IsEnabled
            Channel67IsDefault.IsChecked = .Channel67Settings.IsDefault
            Channel67IsEnabled.IsChecked = .Channel67Settings.IsEnabled

        End With

    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Cancel.Click

        ' Dialog edits reach My.Settings only in Save, so Reload just drops unsaved in-memory
        ' changes and leaves the show file's channels untouched.
        My.Settings.Reload()

        Me.DialogResult = False

        Me.Close()

    End Sub

    Private Sub Save_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Save.Click

        With My.Settings

            .DefaultFadeIn = Me.FadeIn.Value
            .DefaultFadeOut = Me.FadeOut.Value
            .DefaultVolume = Me.Volume.Value
            .DefaultDelay = Me.Delay.Value
            ' Indexes are stored raw, so an empty selection saves -1.
            .DefaultAfterAction = Me.DefaultAfterAction.SelectedIndex
            .PortNumber = Me.Port.Text
            .DefaultTransportCueAction = Me.DefaultTransportAction.SelectedIndex
            .DefaultTransportCueAfterAction = Me.DefaultTransportAfterAction.SelectedIndex
            .DefaultCueFontSize = Me.FontSizes.Value
            .DebugVerbose = CBool(Me.Verbosity.IsChecked)

            ' A Nothing IsChecked counts as false here, so an indeterminate box enables the
            ' server.
            If Me.RemoteDisabled.IsChecked Then

                .EnableRemoteServer = False

            Else

                .EnableRemoteServer = True

            End If

        End With

        With My.Application.Show.ShowFile

            ' Channel ids 0 to 3 map to output pairs 0/1, 2/3, 4/5 and 6/7. Fresh objects replace
            ' the old ones and carry only the id, the stereo type and the default and enabled
            ' flags.
            Dim ch0 As New Audio.Devices.DeviceChannel(0, Audio.Devices.DeviceChannelType.Stereo, CBool(Me.Channel01IsDefault.IsChecked)) With {.IsEnabled = CBool(Me.Channel01IsEnabled.IsChecked)}
            Dim ch1 As New Audio.Devices.DeviceChannel(1, Audio.Devices.DeviceChannelType.Stereo, CBool(Me.Channel23IsDefault.IsChecked)) With {.IsEnabled = CBool(Me.Channel23IsEnabled.IsChecked)}
            Dim ch2 As New Audio.Devices.DeviceChannel(2, Audio.Devices.DeviceChannelType.Stereo, CBool(Me.Channel45IsDefault.IsChecked)) With {.IsEnabled = CBool(Me.Channel45IsEnabled.IsChecked)}
            Dim ch3 As New Audio.Devices.DeviceChannel(3, Audio.Devices.DeviceChannelType.Stereo, CBool(Me.Channel67IsDefault.IsChecked)) With {.IsEnabled = CBool(Me.Channel67IsEnabled.IsChecked)}

            .Channel01Settings = ch0
            .Channel23Settings = ch1
            .Channel45Settings = ch2
            .Channel67Settings = ch3

        End With

        ' Only My.Settings is persisted here, and the channel objects stay on the in-memory show
        ' file.
        My.Settings.Save()

        Me.DialogResult = True
        My.Application.Show.Console.SendMessage("Application settings saved.", True)

        Me.Close()

    End Sub

    ''' <summary>
    ''' Runs before the TextBox inserts text, so a handled key is dropped: pressing A reaches Case
    ''' Else and nothing is typed, and Tab, the arrows and Delete are blocked too.
    ''' </summary>
    Private Sub Port_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Port.PreviewKeyDown

        Select Case e.Key

            ' These ranges rely on the Key enum giving NumPad0 to NumPad9 and D0 to D9 consecutive
            ' values.
            Case Input.Key.NumPad0 To Input.Key.NumPad9

                ' LEAVE IT

            Case Input.Key.D0 To Input.Key.D9

                ' LEAVE IT

            Case Input.Key.Back

                ' BACKSPACE

            Case Else

                e.Handled = True

        End Select

    End Sub

End Class
