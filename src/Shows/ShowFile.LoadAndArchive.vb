Imports Q2Q.Cues, Q2Q.Audio.Devices
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.IO

Namespace Shows
<Serializable>
  <XmlInclude(GetType(Cues.Audio))>
  <XmlInclude(GetType(Collections.CueList))>
  <XmlInclude(GetType(DeviceChannel))>
  <XmlInclude(GetType(Stack))>
  <XmlInclude(GetType(Transport))>
  Partial Public Class ShowFile
    Implements INotifyPropertyChanged

    Public Shared Async Function Load(FileName As String, Optional AskToSave As Boolean = True) As Task(Of ShowFile)
      If AskToSave AndAlso My.Application.Show.ShowFile.IsSaved = False AndAlso My.Application.Show.ShowFile.CueList.Count > 0 Then
        If MsgBox("The current show has not been saved. Are you sure you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
          My.Application.Show.Console.SendMessage("Canceled loading a project file.",, True)
          Return Nothing
        End If
      End If
      Await My.Application.Show.ShowFile.CueList.StopAllCues(False)
      Try

        Dim obj As ShowFile
        Using fs As New FileStream(FileName, System.IO.FileMode.Open, FileAccess.Read)

          Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
          formatter.Binder = New ShowFileBinder

          obj = formatter.Deserialize(fs)
        End Using
        Dim sFile As New FileInfo(FileName)
        Dim locationChanged As Boolean = False
        If obj.Path <> sFile.DirectoryName Then
          obj.Path = sFile.DirectoryName
          locationChanged = True
        End If
        If obj.Name <> sFile.Name Then
          obj.Name = sFile.Name
          locationChanged = True
        End If
        If locationChanged = True Then
          obj.Save(False)
        End If

        If My.Settings.RecentProjects Is Nothing Then
          My.Settings.RecentProjects = New RecentShowsList
        End If
        My.Settings.RecentProjects.AddProject(FileName)
        My.Settings.Save()
        ' Set Cue status and do other post operations
        For Each cue In obj.CueList
          PrepCue(cue, obj, FileName)
        Next
        obj.CueList.Min.Status = CueStatus.Cued
        If obj.Path <> FileIO.FileSystem.GetParentPath(FileName) Then
          obj.Path = FileIO.FileSystem.GetParentPath(FileName)
        End If
        Return obj
      Catch ex As Exception
        My.Application.Show.Console.SendMessage("There was a problem loading a show file.", ex, True)
        MsgBox("There was an error opening this file. Please try again. If the problem persists you may have a corrupt project file.")
        Return Nothing
      End Try

    End Function
    Public Shared Async Function Load() As Task(Of ShowFile)
      If My.Application.Show.ShowFile.IsSaved = False AndAlso My.Application.Show.ShowFile.CueList.Count > 0 Then
        If MsgBox("The current show has not been saved. Are you sure you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then

          My.Application.Show.Console.SendMessage("The user canceled the loading of a project file.", Nothing, True)

          Return Nothing
        End If
      End If
      Dim o As New Microsoft.Win32.OpenFileDialog
      o.Multiselect = False
      o.Title = "Select a Mixr Project to Open"
      o.DefaultExt = ".mxr"
      o.Filter = "Cue2Q Projects (.q2q)|*.q2q"
      o.ShowDialog()
      If o.FileName = "" Then
        Return Nothing
      End If
      If Not o.FileName.EndsWith(".q2q") Then
        My.Application.Show.Console.SendMessage("An invalid show file was selected. Please select a q2q file to open.", Nothing, True)
        MsgBox("Please select a valid project file to open.", MsgBoxStyle.Critical)
        Return Nothing
      End If
      ' The unsaved show was asked about above.
      Return Await Load(o.FileName, False)
    End Function

    ''' <summary>
    ''' Lets a show file bring back only the types a show holds: the show, its cue lists, its cues,
    ''' their channels and enums, and the framework collections these are kept in. Any other type
    ''' stops the load.
    ''' </summary>
    Private Class ShowFileBinder
      Inherits System.Runtime.Serialization.SerializationBinder

      Private Shared ReadOnly ShowTypes As Type() = {GetType(ShowFile), GetType(Collections.CueList), GetType(CueBase),
        GetType(Cues.Audio), GetType(Stack), GetType(Transport), GetType(DeviceChannel), GetType(DeviceChannelType),
        GetType(CueActions), GetType(TransportActions), GetType(TimeSpan), GetType(List(Of )),
        GetType(ObjectModel.ObservableCollection(Of )),
        GetType(ObjectModel.ObservableCollection(Of )).GetNestedType("SimpleMonitor", Reflection.BindingFlags.NonPublic)}

      Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
        Dim t As Type = Type.GetType(typeName & ", " & assemblyName)
        If t Is Nothing OrElse Not IsShowType(t) Then
          Throw New System.Runtime.Serialization.SerializationException("A show file cannot hold the type " & typeName & ".")
        End If
        Return t
      End Function

      Private Shared Function IsShowType(t As Type) As Boolean
        If t.IsArray Then Return IsShowType(t.GetElementType)
        If t.IsGenericType Then Return ShowTypes.Contains(t.GetGenericTypeDefinition) AndAlso t.GetGenericArguments.All(AddressOf IsShowType)
        Return ShowTypes.Contains(t)
      End Function
    End Class


    ''' <summary>
    ''' What the load does to each cue, and to the cues inside a stack: its changes mark the show
    ''' unsaved and it starts in Standby. fileName is the show file the cue was read from.
    ''' </summary>
    Public Shared Sub PrepCue(cue As CueBase, show As ShowFile, fileName As String)
      AddHandler cue.PropertyChanged, AddressOf show.ACueIsChanged
      cue.Status = CueStatus.Standby
      If TypeOf cue Is Stack Then
        For Each subCue In CType(cue, Stack).CueList
          PrepCue(subCue, show, fileName)
        Next
      End If
    End Sub

    ''' <summary>
    ''' The playing audio cues, stacks' included, for the mixer view. A cue's status change raises
    ''' PropertyChanged for this list through ACueIsChanged.
    ''' </summary>
    Public ReadOnly Property ActiveCues As ObjectModel.ObservableCollection(Of Cues.Audio)
      Get
        Return New ObjectModel.ObservableCollection(Of Cues.Audio)(CueList.GetAudioCues.Where(Function(c) c.IsActive))
      End Get
    End Property

    ''' <summary>
    ''' An archive show is one whose file is a .q2qx package holding the show file and its audio.
    ''' </summary>
    Public ReadOnly Property IsArchive As Boolean
      Get
        Return Name.EndsWith(".q2qx", StringComparison.OrdinalIgnoreCase)
      End Get
    End Property

    ''' <summary>
    ''' Audio is read from the show's package when the show is an archive.
    ''' </summary>
    Public ReadOnly Property IsPackage As Boolean
      Get
        Return IsArchive
      End Get
    End Property

    ''' <summary>
    ''' Writes an archive show into its archive: the show is serialized beside it under its name
    ''' less the trailing "x" plus ".temp", where Archiving reads it, and Archiving packs it with
    ''' the audio it uses.
    ''' </summary>
    Public Sub Consolidate()
      Dim tempFile As String = Path & "\" & Name.Remove(Name.Length - 1) & ".temp"
      IsSaved = True
      Try
        Using fs As New FileStream(tempFile, FileMode.Create)
          Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
          formatter.Serialize(fs, Me)
        End Using
        IsSaved = Archiving.CreateOrUpdateArchive(Path & "\" & Name).SaveResult
      Catch ex As Exception
        IsSaved = False
        My.Application.Show.Console.SendMessage("An error occurred when saving the show archive.", ex, True)
      Finally
        If File.Exists(tempFile) Then File.Delete(tempFile)
      End Try
    End Sub

  End Class
End Namespace
