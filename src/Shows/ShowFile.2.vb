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

    Public Shared Async Function Load(FileName As String) As Task(Of ShowFile)
      If My.Application.Show.ShowFile.IsSaved = False AndAlso My.Application.Show.ShowFile.CueList.Count > 0 Then
        If MsgBox("The current show has not been saved. Are you sure you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
          My.Application.Show.Console.SendMessage("Canceled loading a project file.",, True)
          Return Nothing
        End If
      End If
      Await My.Application.Show.ShowFile.CueList.StopAllCues(False)
      Try

        Dim fs As New FileStream(FileName, System.IO.FileMode.Open)

        Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        Dim obj As ShowFile = formatter.Deserialize(fs)
        fs.Close()
        Dim sFile As New FileInfo(FileName)
        Dim saved As Boolean = False
        If obj.Path <> sFile.DirectoryName Then
          obj.Path = sFile.DirectoryName
          saved = True
        End If
        If obj.Name <> sFile.Name Then
          obj.Name = sFile.Name
          saved = True
        End If
        If saved = True Then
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
      Return Await Load(o.FileName)
    End Function


  End Class
End Namespace
