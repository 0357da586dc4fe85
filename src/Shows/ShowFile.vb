Imports System.ComponentModel
Imports Q2Q.Cues
Namespace Shows
Partial Public Class ShowFile
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' This is the property name used for CueList change notifications, shared by the CueList
    ''' setter, AddCue and both RemoveCue overloads.
    ''' </summary>
    Private CueListStatic As String = "CueList"
#Region "Properties"
    ''' <summary>
    ''' IsSavedProperty starts False, so a new show displays as unsaved until its first successful
    ''' Save.
    ''' </summary>
    Private CueListProperty As New Collections.CueList
    Private IsSavedProperty As Boolean = False
    Private _Path As String = ""
    Private _Name As String = "Untitled Project"
#End Region
#Region "INotifyPropertyChanged members"
    ''' <summary>
    ''' This keeps the event's subscribers out of the binary serialization done in Save, so only the
    ''' show's own data is written.
    ''' </summary>
    <NonSerialized>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Friend Overridable Sub RaisePropertyChanged(sProp As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(sProp))
    End Sub
#End Region
#Region "Methods"
    'This deals with the property changed of a cue and handles that the cue within the show file has changed.
    Public Sub ACueIsChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Status and CurrentTime change during playback and are not treated as edits, while any
        ' other cue property marks the show unsaved. A Status change instead raises ActiveCues so
        ' that views of running cues refresh.
        If Not e.PropertyName = "Status" And Not e.PropertyName = "CurrentTime" Then
            IsSaved = False
        ElseIf e.PropertyName = "Status" Then
            RaisePropertyChanged("ActiveCues")
        End If
    End Sub
#Region "Accessor"
#Region "Cue Storage Related"
    Public Property CueList As Collections.CueList
        Get
            Return CueListProperty
        End Get
        Set(value As Collections.CueList)
            ' Replacing the list marks the show unsaved. Cue change handlers are attached only in
            ' AddCue.
            CueListProperty = value
            RaisePropertyChanged(CueListStatic)
            IsSaved = False
        End Set
    End Property
    Public ReadOnly Property CueListCollection As ObjectModel.ObservableCollection(Of CueBase)
        Get
            ' A fresh copy is returned on each read, so changes made to it never reach CueList.
            ' Bindings pick up list changes only because adding and removing cues raise
            ' CueListCollection.
            Return New ObjectModel.ObservableCollection(Of CueBase)(CueList.ToList)
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Whether or not the show has been saved since the last modification.
    ''' </summary>
    Public Property IsSaved As Boolean
        Get
            Return IsSavedProperty
        End Get
        Set(value As Boolean)
            ' Notifications fire only on a real change. DisplayName is raised too because its
            ' asterisk depends on this flag.
            If Not IsSavedProperty = value Then
                IsSavedProperty = value
                RaisePropertyChanged("IsSaved")
                RaisePropertyChanged("DisplayName")
            End If
        End Set
    End Property
#Region "Saving/Loading File Properties"
    Public Property Path As String
        Get
            Return _Path
        End Get
        Set(value As String)
            _Path = value
        End Set
    End Property
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the name of the show to be displayed. This displays an asterisk if the show is unsaved.
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' For example, Name "Show.q2q" reads "Show.q2q" when saved and "Show.q2q*" when not.
            If IsSaved Then
                Return Name
            Else
                Return Name & "*"
            End If
        End Get
    End Property
#End Region
#Region "Device Properties"
    'These are also stored in the project file. Only the console will have these saved to memory.

    Private Channel01SettingsProperty As Audio.Devices.DeviceChannel
    Public Property Channel01Settings As Audio.Devices.DeviceChannel
        Get
            ' The channel is created lazily on first read, with ID 0 as the enabled default
            ' channel. Creating it neither raises a notification nor marks the show unsaved. The
            ' other three channels follow the same pattern with IDs 1 to 3, disabled and not
            ' default.
            If Channel01SettingsProperty Is Nothing Then
                Channel01SettingsProperty = New Audio.Devices.DeviceChannel
                Channel01SettingsProperty.ChannelID = 0
                Channel01SettingsProperty.IsDefault = True
                Channel01SettingsProperty.IsEnabled = True
            End If
            Return Channel01SettingsProperty
        End Get
        Set(value As Audio.Devices.DeviceChannel)
            ' Assigning a channel marks the show unsaved, so settings changes show up in
            ' DisplayName.
            Channel01SettingsProperty = value
            RaisePropertyChanged("Channel01Settings")
            IsSaved = False
        End Set
    End Property
    Private Channel23SettingsProperty As Audio.Devices.DeviceChannel
    Public Property Channel23Settings As Audio.Devices.DeviceChannel
        Get
            If Channel23SettingsProperty Is Nothing Then
                Channel23SettingsProperty = New Audio.Devices.DeviceChannel
                Channel23SettingsProperty.ChannelID = 1
                Channel23SettingsProperty.IsDefault = False
                Channel23SettingsProperty.IsEnabled = False
            End If
            Return Channel23SettingsProperty
        End Get
        Set(value As Audio.Devices.DeviceChannel)
            Channel23SettingsProperty = value
            RaisePropertyChanged("Channel23Settings")
            IsSaved = False
        End Set
    End Property
    Private Channel45SettingsProperty As Audio.Devices.DeviceChannel
    Public Property Channel45Settings As Audio.Devices.DeviceChannel
        Get
            If Channel45SettingsProperty Is Nothing Then
                Channel45SettingsProperty = New Audio.Devices.DeviceChannel
                Channel45SettingsProperty.ChannelID = 2
                Channel45SettingsProperty.IsDefault = False
                Channel45SettingsProperty.IsEnabled = False
            End If
            Return Channel45SettingsProperty
        End Get
        Set(value As Audio.Devices.DeviceChannel)
            Channel45SettingsProperty = value
            RaisePropertyChanged("Channel45Settings")
            IsSaved = False
        End Set
    End Property
    Private Channel67SettingsProperty As Audio.Devices.DeviceChannel
    Public Property Channel67Settings As Audio.Devices.DeviceChannel
        Get
            If Channel67SettingsProperty Is Nothing Then
                Channel67SettingsProperty = New Audio.Devices.DeviceChannel
                Channel67SettingsProperty.ChannelID = 3
                Channel67SettingsProperty.IsDefault = False
                Channel67SettingsProperty.IsEnabled = False
            End If
            Return Channel67SettingsProperty
        End Get
        Set(value As Audio.Devices.DeviceChannel)
            Channel67SettingsProperty = value
            RaisePropertyChanged("Channel67Settings")
            IsSaved = False
        End Set
    End Property
#End Region



#End Region
#Region "Load/Save/SaveAs"
    ''' <summary>
    ''' Saves the show file to the current location. An archive show is written into its archive.
    ''' AddToRecentProjects False leaves the recent shows list as it is.
    ''' </summary>
    Public Sub Save(Optional ByVal AddToRecentProjects As Boolean = True)
        ' An archive show is handed to Consolidate, and none of the file steps below run.
        If IsArchive Then
            Consolidate()
            Exit Sub
        End If
        'check if it has already been saved at an explicit location
        If Not Path = "" Then
            ' Writing to the current location needs a non-empty Path that exists as a directory
            ' and a non-empty Name. Failing any of these checks falls through to SaveAs.
            If IO.Directory.Exists(Path) Then
                If Not Name = "" Then
                    ' The flag is set before serializing so the value captured with the show is
                    ' True. Each failure path below sets it back to False.
                    IsSaved = True
                    'set current fstream for show file
                    Dim ssFileStream As IO.FileStream = Nothing
                    ' This is a trial write to Name.temp in the same directory, so Path Shows and
                    ' Name Show.q2q give Shows\Show.q2q.temp. If serializing fails here, the real
                    ' file is never opened and an existing show file keeps its contents.
                    Try
                        'Run through temporary saving
                        ssFileStream = New IO.FileStream(Path & "\" & Name & ".temp", IO.FileMode.Create)
                        'Serialize the show file
                        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                        bf.Serialize(ssFileStream, Me)
                        'Close the filestream
                        ssFileStream.Close()
                    Catch ex As Exception
                        IsSaved = False
                        My.Application.Show.Console.SendMessage("An error occurred when saving the show file." & vbNewLine & vbTab & ex.Message, True)
                    Finally
                        ' The temporary file is closed and deleted whether the trial succeeded or
                        ' failed, and any error during this cleanup is discarded.
                        Try
                            ssFileStream.Close()
                            IO.File.Delete(Path & "\" & Name & ".temp")
                        Catch ex As Exception
                        End Try
                    End Try
                    'Run through actual saving

                    If IsSaved Then
                        ' This is reached only when the trial write succeeded. FileMode.Create
                        ' replaces any existing file at Path\Name.
                        Try
                            'set current fstream for show file
                            ssFileStream = New IO.FileStream(Path & "\" & Name, IO.FileMode.Create)
                            'Serialize the show file
                            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                            bf.Serialize(ssFileStream, Me)

                            'Close the filestream
                            ssFileStream.Close()
                        Catch ex As Exception
                            ' A failure here leaves IsSaved False and returns before the recent
                            ' list update or the success message.
                            ssFileStream.Close()
                            IsSaved = False
                            My.Application.Show.Console.SendMessage("An error occurred when saving the show file." & vbNewLine & vbTab & ex.Message, True)
                            Exit Sub
                        End Try
                        If AddToRecentProjects Then
                            ' The setting may be Nothing on first use, so the list is created
                            ' before the full path is added. My.Settings.Save persists it at once.
                            If My.Settings.RecentProjects Is Nothing Then
                                My.Settings.RecentProjects = New Shows.RecentShowsList
                            End If
                            My.Settings.RecentProjects.AddProject(Path & "\" & Name)
                            My.Settings.Save()
                        End If
                        My.Application.Show.Console.SendMessage("The show file was saved.", True)
                    End If
                    ' The method returns here whether or not saving succeeded, so a failed write
                    ' does not open the SaveAs dialog.
                    Exit Sub
                End If
            End If
        End If
        SaveAs()
    End Sub
    ''' <summary>
    ''' Opens a save file dialog and allows the user to set a path to save the new show file.
    ''' </summary>
    Public Sub SaveAs()
        Dim sfd As New Microsoft.Win32.SaveFileDialog
        sfd.DefaultExt = ".q2q"
        sfd.Filter = "Cue2Q Projects (.q2q)|*.q2q"
        ' A show with no Path starts the dialog in the user's Documents folder, and a saved show
        ' starts in its own directory.
        If Path = "" Then
            sfd.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        Else
            sfd.InitialDirectory = Path
        End If
        sfd.Title = "Save Your Project File"
        If sfd.ShowDialog() = True Then
            ' SafeFileName keeps the extension, so Name becomes, for example, "Show.q2q" and the
            ' file is written under exactly that name. Path is set to the directory part of the
            ' chosen file.
            Name = sfd.SafeFileName
            Path = (New IO.FileInfo(sfd.FileName)).DirectoryName
        Else
            ' Canceling leaves Name and Path unchanged and writes nothing.
            My.Application.Show.Console.SendMessage("The user canceled out of saving the show file.", True)
            Exit Sub
        End If
        ' Save now finds Path and Name set, writes the file and adds it to the recent projects.
        Save()
    End Sub
#End Region
#Region "Add Cue"
    ''' <summary>
    ''' Adds a cue to the cue list.
    ''' </summary>
    ''' <param name="cue">A cuebase object.</param>
    Public Sub AddCue(cue As Cues.CueBase)
        ' A Number of 0 requests automatic numbering: one more than the number of the cue that
        ' CueList.Max returns, cut to its whole part. For example, 3.4 + 1 = 4.4, and splitting
        ' the text "4.4" on "." gives "4", so the cue becomes 4. An empty list starts at 1.
        If cue.Number = 0 Then
            If CueList.Count > 0 Then
                cue.Number = (CueList.Max.Number + 1).ToString.Split(New Char() {"."})(0)
            Else
                cue.Number = 1
            End If
            CueList.Add(cue)
            'Want to add the property changed curtain
            AddHandler cue.PropertyChanged, AddressOf Me.ACueIsChanged
            IsSaved = False
            RaisePropertyChanged(CueListStatic)
            RaisePropertyChanged("CueListCollection")
            My.Application.Show.Console.SendMessage("A cue was added to the project.", True)
        Else
            ' A duplicate number is never added as is. The user either accepts a 0.1 bump, or the
            ' cue is dropped without any message.
            If CueList.Contains(cue.Number) Then
                If MsgBox("A cue with this number already exists. Do you want to increment this number by .1 and retry?",
                          MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ' Adding in Decimal keeps the step exact, so 2.1 becomes 2.2, whereas Double
                    ' addition would give 2.2000000000000002. The recursive AddCue checks again,
                    ' so the user is asked again while the bumped number is also taken.
                    cue.Number = CDbl(CDec(cue.Number) + 0.1D)
                    AddCue(cue)
                End If
            Else
                CueList.Add(cue)
                'Want to add the property changed curtain
                AddHandler cue.PropertyChanged, AddressOf Me.ACueIsChanged
                IsSaved = False
                RaisePropertyChanged(CueListStatic)
                RaisePropertyChanged("CueListCollection")
                My.Application.Show.Console.SendMessage("A cue was added to the project.", True)
            End If
        End If
    End Sub

#End Region
#Region "Remove Cue"
    ''' <summary>
    ''' Removes a cue from the cue list.
    ''' </summary>
    Public Sub RemoveCue(cue As Cues.CueBase)
        ' The handler is removed and notifications are raised only when the cue was actually in
        ' the list.
        If CueList.Remove(cue) Then
            RemoveHandler cue.PropertyChanged, AddressOf Me.ACueIsChanged
            RaisePropertyChanged(CueListStatic)
            RaisePropertyChanged("CueListCollection")
        End If
    End Sub

    ''' <summary>
    ''' Removes a cue based upon its number. Not recommended.
    ''' </summary>
    Public Sub RemoveCue(ByVal Number As Double)
        ' Only the first cue with a matching number is removed. Leaving the loop right after the
        ' removal stops it from enumerating the list it has just changed.
        For Each cue In CueList
            If cue.Number = Number Then
                RemoveCue(cue)
                RaisePropertyChanged(CueListStatic)
                RaisePropertyChanged("CueListCollection")
                Exit Sub
            End If
        Next
    End Sub
#End Region
#Region "Contains"
    ''' <summary>
    ''' Checks that a cue exists.
    ''' </summary>
    Public Function Contains(ByVal Number As Double)
        ' This is a linear search that compares Number with = and returns on the first match.
        For Each cue In CueList
            If cue.Number = Number Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region
#Region "Last Active Cue"
    ''' <summary>
    ''' Returns the most recent cue that was active or was started to be active.
    ''' </summary>
    Public Function LastActiveCue() As Cues.CueBase
        ' Every cue whose Status is Active is collected, and the last one in CueList order is
        ' returned, or Nothing when no cue is active.
        Dim ActiveCueList As New List(Of Cues.CueBase)
        For Each Cue In CueList
            If Cue.Status = CueStatus.Active Then
                ActiveCueList.Add(Cue)
            End If
        Next
        If ActiveCueList.Count > 0 Then
            Return ActiveCueList(ActiveCueList.Count - 1)
        End If
        Return Nothing
    End Function
#End Region
#Region "WakeDrives"
    Public Sub WakeDrives()
        Dim Drives As New List(Of String)
        ' Each distinct FileName(0) value of the audio cues is gathered, so each drive is checked
        ' once.
        For Each Cue In CueList.OfType(Of Cues.Audio)
            If Not Drives.Contains(Cue.FileName(0)) Then
                Drives.Add(Cue.FileName(0))
            End If
        Next
        For i As Integer = 0 To Drives.Count - 1
            ' A drive matches when its root directory name contains that value.
            For Each d In (From drive In My.Computer.FileSystem.Drives
                           Where drive.RootDirectory.Name.Contains(Drives(i)))
                ' For a drive that is not ready, reading DriveType and AvailableFreeSpace makes
                ' the system query it. The values are discarded, and an IOException from a drive
                ' that stays unavailable is ignored.
                If Not d.IsReady Then
                    Try
                        Dim s = d.DriveType
                        Dim t = d.AvailableFreeSpace
                    Catch ex As IO.IOException
                    End Try
                End If
            Next
        Next
    End Sub
#End Region
#End Region
End Class
End Namespace
