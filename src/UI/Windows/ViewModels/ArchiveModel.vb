' Builds or updates a zip package holding the current show file and the audio files its Audio cues
' reference, and exposes the outcome as bindable properties. CreateOrUpdateArchive opens the
' package at FullPath, which joins FilePath and FileName and defaults from the loaded show file. A
' package that already has parts gets its show-file parts replaced and its audio parts checked
' against the cue list; an empty one receives a fresh show-file part. Every Audio cue whose file
' is not yet archived is then copied in, or listed as missing when absent on disk. Progress and
' errors are appended to Details as timestamped lines.
Imports System.IO
Imports System.IO.Packaging
Imports Q2Q.Cues
Imports Q2Q.Collections

Namespace UI.Windows.ViewModels
''' <summary>
''' Each setter hands its backing field and property name to ViewBase.SetProp.
''' </summary>
Public Class ArchiveModel
    Inherits ViewBase

    Private DetailsProperty As String = ""
    Public Property Details As String
        Set(value As String)
            SetProp(Of String)(DetailsProperty, value, "Details")
        End Set
        Get
            Return DetailsProperty
        End Get
    End Property

    Private HasUnusedFilesProperty As Boolean = False
    Public Property HasUnusedFiles As Boolean
        Set(value As Boolean)
            SetProp(Of Boolean)(HasUnusedFilesProperty, value, "HasUnusedFiles")
        End Set
        Get
            Return HasUnusedFilesProperty
        End Get
    End Property

    ''' <summary>
    ''' Field initializers run when the model is constructed, so these defaults reflect the show
    ''' file loaded at that moment, not later changes.
    ''' </summary>
    Private FilePathProperty As String = GetDefaultFilePath()
    Public Property FilePath As String
        Set(value As String)
            SetProp(Of String)(FilePathProperty, value, "FilePath")

            ' FullPath has no backing field, so its change is raised by hand whenever either of
            ' its parts changes.
            RaisePropertyChanged("FullPath")
        End Set
        Get
            Return FilePathProperty
        End Get
    End Property

    Private Function GetDefaultFilePath() As String

        ' A show that has a saved path puts the archive beside it; otherwise the default is a
        ' "Q2Cue Show Files" folder under My Documents.
        If My.Application.Show.ShowFile.Path <> "" Then
            Return My.Application.Show.ShowFile.Path
        End If

        Return My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Q2Cue Show Files\"

    End Function

    Private FileNameProperty As String = GetDefaultFileName()
    Public Property FileName As String
        Set(value As String)
            SetProp(Of String)(FileNameProperty, value, "FileName")

            RaisePropertyChanged("FullPath")
        End Set
        Get
            Return FileNameProperty
        End Get
    End Property

    Public ReadOnly Property FullPath As String
        Get
            ' For example, FilePath "C:\Shows" and FileName "Gala.q2qx" give "C:\Shows\Gala.q2qx".
            Return FilePath & "\" & FileName
        End Get
    End Property

    Private Function GetDefaultFileName() As String

        ' Replace changes every ".q2q" occurrence, so "Gala.q2q" becomes "Gala.q2qx".
        Return My.Application.Show.ShowFile.Name.Replace(".q2q", ".q2qx")

    End Function

    Private MissingFileListProperty As List(Of String) = New List(Of String)
    Public Property MissingFileList As List(Of String)
        Set(value As List(Of String))
            SetProp(Of List(Of String))(MissingFileListProperty, value, "MissingFileList")
        End Set
        Get
            Return MissingFileListProperty
        End Get
    End Property

    Private UnusedFileListProperty As List(Of String) = New List(Of String)
    Public Property UnusedFileList As List(Of String)
        Set(value As List(Of String))
            SetProp(Of List(Of String))(UnusedFileListProperty, value, "UnusedFileList")
        End Set
        Get
            Return UnusedFileListProperty
        End Get
    End Property

    Private DeleteUnusedAudioFilesProperty As Boolean = False
    Public Property DeleteUnusedAudioFiles As Boolean
        Set(value As Boolean)
            SetProp(Of Boolean)(DeleteUnusedAudioFilesProperty, value, "DeleteUnusedAudioFiles")
        End Set
        Get
            Return DeleteUnusedAudioFilesProperty
        End Get
    End Property

    Public Sub AddMissingFile(MissingFile As String)

        ' The list is changed in place, so the change is announced explicitly instead of going
        ' through SetProp.
        MissingFileList.Add(MissingFile)
        RaisePropertyChanged("MissingFileList")

    End Sub

    Public Sub RemoveMissingFile(MissingFile As String)

        ' Remove drops only the first matching entry; an absent name leaves the list unchanged but
        ' still raises the notification.
        MissingFileList.Remove(MissingFile)
        RaisePropertyChanged("MissingFileList")

    End Sub

    Public Sub AddUnusedFile(UnusedFile As String)

        UnusedFileList.Add(UnusedFile)
        RaisePropertyChanged("UnusedFileList")

        ' HasUnusedFiles follows the list count, so bindings can tell whether any unused file is
        ' listed.
        If UnusedFileList.Count > 0 Then
            HasUnusedFiles = True
        Else
            HasUnusedFiles = False
        End If

    End Sub

    Public Sub RemoveUnusedFile(UnusedFile As String)

        UnusedFileList.Remove(UnusedFile)
        RaisePropertyChanged("UnusedFileList")

        If UnusedFileList.Count > 0 Then
            HasUnusedFiles = True
        Else
            HasUnusedFiles = False
        End If

    End Sub

    Public Sub CreateOrUpdateArchive()

        Try
            ' Results of a previous run are discarded by replacing the lists, which also raises
            ' their change notifications through the setters.
            UnusedFileList = New List(Of String)
            MissingFileList = New List(Of String)
            HasUnusedFiles = False

            ' OpenOrCreate makes an empty package when no file exists, and a package with no parts
            ' is handled as new below.
            Using Pack As ZipPackage = Package.Open(FullPath, FileMode.OpenOrCreate)

                If Pack.GetParts.Count > 0 Then 'Pack exists

                    Dim showFiles As List(Of PackagePart) = (From part As PackagePart In Pack.GetParts() _
                       Where part.Uri.OriginalString.StartsWith("/ShowFile")).ToList()

                    ' Each show-file part is deleted and rewritten from the show file on disk;
                    ' ToList fixes the part list before the package is modified.
                    For Each sp As PackagePart In showFiles
                        Pack.DeletePart(sp.Uri)
                        CreateShowFilePart(Pack)
                        AddDetail("Updated show file in archive.")
                    Next

                    Dim audioFiles As List(Of PackagePart) = (From part As PackagePart In Pack.GetParts() _
                       Where part.Uri.OriginalString.StartsWith("/AudioFiles")).ToList()

                    For Each ap As PackagePart In audioFiles

                        'If Unused files should be removed
                        If DeleteUnusedAudioFiles = True Then
                            ' Remove(0, 12) strips the twelve-character "/AudioFiles/" prefix from
                            ' the unescaped URI and slashes become backslashes, so
                            ' "/AudioFiles/Music/a.wav" is compared as "Music\a.wav" against each
                            ' Audio cue's FileName; with deletion chosen, a part no cue names is
                            ' removed.
                            If (From c As Cues.CueBase In My.Application.Show.ShowFile.CueList _
                                Where c.GetType Is GetType(Cues.Audio) _
                                Where CType(c, Cues.Audio).FileName = System.Uri.UnescapeDataString(ap.Uri.OriginalString).Remove(0, 12).Replace("/", "\")).Count < 1 Then 'If audio file in archive isn't being used in CueList

                                AddDetail("Removed unused audio file from project: " & ap.Uri.ToString)
                                Pack.DeletePart(ap.Uri)

                                Continue For
                            End If
                        ElseIf DeleteUnusedAudioFiles = False Then

                            ' Without deletion, parts no cue uses stay in the package and are only
                            ' reported through AddUnusedFile.
                            Dim ArchiveFile As String = System.Uri.UnescapeDataString(ap.Uri.OriginalString).Remove(0, 12)
                            ArchiveFile = ArchiveFile.Replace("/", "\")

                            If (From c As Cues.CueBase In My.Application.Show.ShowFile.CueList _
                                                    Where c.GetType Is GetType(Cues.Audio) _
                                                    Where CType(c, Cues.Audio).FileName = ArchiveFile).Count < 1 Then 'If audio file in archive isn't being used in CueList

                                AddUnusedFile(ArchiveFile)
                                Continue For
                            End If
                        End If
                    Next
                Else 'Pack is new, add show file and all audio files referenced by current cues

                    CreateShowFilePart(Pack)
                    AddDetail("Placed show file in cue archive.")

                End If

                ' This pass runs for new and existing packages alike.
                For Each cue As Cues.Audio In From c As Cues.CueBase In My.Application.Show.ShowFile.CueList
                                            Where c.GetType Is GetType(Cues.Audio)
                                            Select c

                    ' A part counts as present when its unescaped path is "\AudioFiles\" plus the
                    ' cue's FileName, so audio already archived is not copied again.
                    If (From p As PackagePart In Pack.GetParts()
                        Where System.Uri.UnescapeDataString(p.Uri.OriginalString).Replace("/", "\") = "\AudioFiles\" & cue.FileName).Count < 1 Then 'The audio file exists in the show file but does not exist in the archive, Copy to archive

                        ' A file missing from disk is listed and skipped; the rest is still archived.
                        ' A cue with no file chosen has nothing to archive.
                        If Not IO.File.Exists(cue.FileName) Then
                            If cue.FileName <> "" Then
                                AddMissingFile(cue.FileName)
                                AddDetail("Missing audio file: " & cue.FileName & " was not placed in cue archive.")
                            End If
                            Continue For
                        End If

                        ' The part URI is built from the same FileName the lookup above and the
                        ' update pass compare against.
                        CreateAudioFilePart(Pack, cue.FileName)
                        AddDetail("Placed audio file: " & cue.FileName & " in cue archive.")

                    End If
                Next

                AddDetail("Completed creating or updating the cue archive.")

            End Using
        Catch ex As Exception
            ' Any failure, such as a locked or unreadable file, lands here; the exception message
            ' goes into Details while the message box shows only the generic text.
            AddDetail("ERROR: Couldn't create the cue archive. Please try again!" & vbCrLf & "---" & vbCrLf & ex.Message)

            MsgBox("ERROR: Couldn't create the cue archive. Please try again!", MsgBoxStyle.Critical)

            ' A zero-length file at FullPath is deleted so a failed first run leaves no empty
            ' archive behind; a non-empty archive is kept.
            If IO.File.Exists(FullPath) AndAlso FileIO.FileSystem.GetFileInfo(FullPath).Length = 0 Then
                IO.File.Delete(FullPath)
            End If
        End Try

    End Sub

    Public Function CreateShowFilePart(pack As ZipPackage) As ZipPackagePart

        ' The part is named under ShowFile, the prefix CreateOrUpdateArchive searches for; its
        ' bytes come from the saved show file on disk, so unsaved edits are not included.
        Dim showFilePart As ZipPackagePart = pack.CreatePart(PackUriHelper.CreatePartUri(New Uri("ShowFile\" & My.Application.Show.ShowFile.Name, UriKind.Relative)), "application/octet-stream")
        Using showFileReader As New StreamReader(My.Application.Show.ShowFile.Path & "/" & My.Application.Show.ShowFile.Name)
            CopyStream(showFileReader.BaseStream, showFilePart.GetStream())
        End Using
        Return showFilePart

    End Function

    Private Function CreateAudioFilePart(pack As ZipPackage, FilePath As String) As ZipPackagePart

        Dim AudioFilePart As ZipPackagePart = pack.CreatePart(PackUriHelper.CreatePartUri(New Uri("AudioFiles\" & FilePath, UriKind.Relative)), "application/octet-stream")
        ' The StreamReader is used only for its underlying stream, so the audio bytes are copied
        ' raw with no text decoding.
        Using audioReader As New StreamReader(FilePath)
            CopyStream(audioReader.BaseStream, AudioFilePart.GetStream())
        End Using
        Return AudioFilePart

    End Function

    Public Shared Sub CopyStream(ByVal Source As Stream, ByVal Target As Stream)
        Dim bufSize As Integer = 4096
        Dim buf As Byte() = New Byte(bufSize - 1) {}
        Dim bytesRead As Integer = 0
        ' Reads 4096-byte chunks until Read returns 0; InlineAssignHelper stores the count and
        ' returns it so reading and testing fit in one condition. A 10000-byte source is written
        ' as 4096, 4096 and 1808 bytes.
        While (InlineAssignHelper(bytesRead, Source.Read(buf, 0, bufSize))) > 0
            Target.Write(buf, 0, bytesRead)
        End While
    End Sub

    Public Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    Private Sub AddDetail(msg As String)
        ' Each entry starts with the short local time and ends with a newline, and Details is
        ' reassigned as a whole so its change notification fires.
        Details = Details & DateTime.Now.ToShortTimeString & " | " & msg & vbNewLine
    End Sub

End Class
End Namespace
