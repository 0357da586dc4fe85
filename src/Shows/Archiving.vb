' Builds and maintains the show's zip package, which stores the show file under ShowFile and each
' referenced audio file under AudioFiles, with the audio's own path as the rest of the part name.
' CreateOrUpdateArchive closes the open pack, works on a FilePath.temp copy, reconciles audio
' parts with the cue list, asks about missing and unused audio, writes the show part, then swaps
' the copy into place. GetAudioUri, DeleteAudioFile and CreateAudioFilePart build part URIs the
' same way, so they agree on which part stands for which file. RefreshAudioFiles instead relinks
' cues against the currently open pack.
Imports System.IO
Imports System.IO.Packaging
Imports Q2Q.Cues

Namespace Shows
Public Class Archiving

    ''' <summary>
    ''' SaveResult turns True only after the temp package has been swapped into place. Both lists
    ''' are filled along the way, so a caller can read them even when the save failed.
    ''' </summary>
    Public Class Result
        Public Property SaveResult As Boolean = False
        Public Property UnusedFileList As New List(Of String)
        Public Property MissingFileList As New List(Of String)
    End Class

    ''' <summary>
    ''' DeleteUnusedAudioFiles chooses between deleting unreferenced audio parts at once and
    ''' collecting them for a later prompt. ClosePack runs first so the pack file is not held open
    ''' while it is copied and renamed.
    ''' </summary>
    Public Shared Function CreateOrUpdateArchive(FilePath As String, Optional DeleteUnusedAudioFiles As Boolean = False) As Result
        Dim archiveResult As New Result
        Dim audiopackparts As List(Of PackagePart)
        Try
            'close the connection to the currently open .pack file
            My.Application.Show.ClosePack()
            'if project file already exists, then we are updating project file with new audio files
            If FileIO.FileSystem.FileExists(FilePath) Then
                'copy the existing file to a temp file that can be edited
                If FileIO.FileSystem.FileExists(FilePath & ".temp") Then FileIO.FileSystem.DeleteFile(FilePath & ".temp")
                ' Working on a copy leaves the original untouched until the final rename. When no
                ' file exists yet, OpenOrCreate below starts an empty temp package instead.
                FileIO.FileSystem.CopyFile(FilePath, FilePath & ".temp")
            End If
            'open the temp file so you can edit it.
            Using pack As ZipPackage = CType(Package.Open(FilePath & ".temp", FileMode.OpenOrCreate), ZipPackage)
                If pack.GetParts.Count > 0 Then
                    'get the list of parts in the file
                    audiopackparts = pack.GetParts.Where(Function(part) part.Uri.OriginalString.StartsWith("/AudioFiles")).ToList
                    ' The parts were copied into a list first, so deleting parts inside this loop
                    ' does not change the collection being enumerated.
                    For Each part In audiopackparts
                        If DeleteUnusedAudioFiles Then
                            'if the audio file is not used in the cuelist, then delete it.
                            If My.Application.Show.ShowFile.CueList.GetAudioCues.Where(Function(i) i.FileName = Uri.UnescapeDataString(part.Uri.OriginalString).Remove(0, 12).Replace("/", "\")).Count < 1 Then
                                'delete the file part
                                pack.DeletePart(part.Uri)
                            End If
                        ElseIf Not DeleteUnusedAudioFiles Then
                            'get the filepath relative to the audiofiles directory.
                            Dim relativePath As String = Uri.UnescapeDataString(part.Uri.OriginalString).Remove(0, 12)
                            'convert all forward slashes to back slashes
                            relativePath = relativePath.Replace("/", "\")
                            ' Removing 12 characters strips "/AudioFiles/". For example, an
                            ' unescaped part name /AudioFiles/Music/a.wav becomes Music/a.wav and
                            ' then Music\a.wav before it is compared with each cue's FileName.
                            If My.Application.Show.ShowFile.CueList.GetAudioCues.Where(Function(i) i.FileName = relativePath).Count < 1 Then
                                archiveResult.UnusedFileList.Add(relativePath)
                            End If
                        End If
                    Next
                End If
                ' Each audio cue with no matching part gets one copied in from disk, or is only
                ' recorded as missing if the file is not on disk. The match uses Contains, so a
                ' part whose name merely includes the cue's path also counts as present.
                For Each c As Cues.Audio In My.Application.Show.ShowFile.CueList.GetAudioCues
                    If pack.GetParts.Where(Function(p) Uri.UnescapeDataString(p.Uri.OriginalString).Replace("/", "\").Contains(c.FileName))?.Count < 1 Then
                        If FileIO.FileSystem.FileExists(c.FileName) Then
                            CreateAudioFilePart(pack, c.FileName)
                        Else
                            archiveResult.MissingFileList.Add(c.FileName)
                        End If
                    End If
                Next
                If archiveResult.MissingFileList.Count > 0 Then
                    ' With one missing file the prompt reads "There was 1 audio file … locate it";
                    ' with three it reads "There were 3 audio files … locate them".
                    If MsgBox($"There {If(archiveResult.MissingFileList.Count = 1, $"was {archiveResult.MissingFileList.Count} audio file", $"were {archiveResult.MissingFileList.Count} audio files ")} that could not be found in the archive. Do you want to locate {If(archiveResult.MissingFileList.Count = 1, "it", "them")} now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        ' Distinct means a path shared by several cues is asked for only once. The
                        ' inner loop then repoints every audio cue that used that path.
                        For Each file In archiveResult.MissingFileList.Distinct
                            Dim update As New Microsoft.Win32.OpenFileDialog
                            update.CheckFileExists = True
                            update.CheckPathExists = True
                            update.Filter = "Compatible Audio Files|*.aif;*.aiff;*.mp3;*.wav;*.wma"
                            update.Title = "Looking for audio file: " & FileIO.FileSystem.GetName(file)
                            update.Multiselect = False
                            update.InitialDirectory = FileIO.FileSystem.GetFileInfo(file).DirectoryName
                            ' ShowDialog returns a nullable Boolean. Cancelling leaves the path in
                            ' MissingFileList and its cues unchanged.
                            If update.ShowDialog Then
                                Try
                                    'Delete the missing file part that was added
                                    pack.DeletePart(GetAudioUri(file))
                                    'Add the newly located audio file to the package.
                                    CreateAudioFilePart(pack, update.FileName)
                                    'update the cuelist so that the audio cues point at the new audio file.
                                    For Each c As Cues.Audio In My.Application.Show.ShowFile.CueList.OfType(Of Cues.Audio).Where(Function(cue) cue.FileName = file)
                                        c.FileName = update.FileName
                                    Next
                                Catch ex As Exception
                                    My.Application.Show.Console.SendMessage("There was a problem locating a missing audio file.", ex, True)
                                End Try
                            End If
                        Next
                    End If
                End If
                ' This list is filled only when DeleteUnusedAudioFiles is False. In the other mode
                ' the parts were already removed during the scan.
                If archiveResult.UnusedFileList.Count > 0 Then
                    If MsgBox("There are " & archiveResult.UnusedFileList.Count & " audio files in the archive that are not referenced by any cues. Do you want to delete them?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        For Each file In archiveResult.UnusedFileList
                            DeleteAudioFile(pack, file)
                        Next
                    End If
                End If
                'delete the old show file 
                For Each part In pack.GetParts.Where(Function(p) p.Uri.OriginalString.StartsWith("/ShowFile")).ToList
                    pack.DeletePart(part.Uri)
                Next
                ' Every old ShowFile part was removed just before this call, so CreateShowFilePart
                ' creates a fresh part and copies the show file's on-disk temp copy into it.
                CreateShowFilePart(pack)
            End Using
            ' The swap keeps one backup. For a path P, an older P.bkup is removed, P is renamed to
            ' P.bkup and P.temp is renamed to P. RenameFile takes only the new name, hence
            ' GetName.
            If FileIO.FileSystem.FileExists(FilePath & ".bkup") Then FileIO.FileSystem.DeleteFile(FilePath & ".bkup")
            If FileIO.FileSystem.FileExists(FilePath) Then FileIO.FileSystem.RenameFile(FilePath, FileIO.FileSystem.GetName(FilePath) & ".bkup")
            FileIO.FileSystem.RenameFile(FilePath & ".temp", FileIO.FileSystem.GetName(FilePath))
            ' Unless KeepBackupPackage is set, the backup is dropped once the new package is in
            ' place.
            If Not My.Settings.KeepBackupPackage AndAlso FileIO.FileSystem.FileExists(FilePath & ".bkup") Then
                FileIO.FileSystem.DeleteFile($"{FilePath}.bkup")
            End If
            archiveResult.SaveResult = True
        Catch ex As Exception
            My.Application.Show.Console.SendMessage("ERROR: Couldn't create the  cue archive. Please try again!", ex, True)
            MsgBox("ERROR: Couldn't create the cue archive. Please try again!", MsgBoxStyle.Critical)
            ' A zero-length file left at FilePath is removed along with the temp copy, and
            ' SaveResult stays False.
            If File.Exists(FilePath) AndAlso FileIO.FileSystem.GetFileInfo(FilePath).Length = 0 Then
                File.Delete(FilePath)
            End If
            If File.Exists(FilePath & ".temp") Then FileIO.FileSystem.DeleteFile(FilePath & ".temp")
            archiveResult.SaveResult = False
        End Try
        Return archiveResult
    End Function

    ''' <summary>
    ''' FilePath must have the same form it had when the part was added, such as the relative paths
    ''' in UnusedFileList, because it is turned into a part URI exactly as GetAudioUri does.
    ''' </summary>
    Public Shared Sub DeleteAudioFile(Pack As ZipPackage, FilePath As String)
        Dim uri As Uri = PackUriHelper.CreatePartUri(New System.Uri("AudioFiles\" & FilePath, UriKind.Relative))
        Pack.DeletePart(uri)
    End Sub

    Public Shared Function GetAudioUri(FilePath As String) As Uri
        Return PackUriHelper.CreatePartUri(New System.Uri("AudioFiles\" & FilePath, UriKind.Relative))
    End Function

    ''' <summary>
    ''' Returns Nothing when the current show is not stored as a package.
    ''' </summary>
    Public Shared Function GetCurrentShowPack() As ZipPackage
        If My.Application.Show.ShowFile.IsPackage Then
            Return My.Application.Show.GetPack
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the number of cues relinked. Each audio cue with a non-empty FileName whose part is
    ''' absent from the open pack gets its own dialog, and cues that share a path are not grouped. A
    ''' chosen file replaces the old part, is added only if it is not already packed, and then the
    ''' cue is repointed. Relinking any cue leads to an offer to save the show.
    ''' </summary>
    Public Shared Function RefreshAudioFiles() As Integer
        Dim filesUpdated As Integer = 0
        Dim pack As ZipPackage = GetCurrentShowPack()
        Dim missing As New List(Of Cues.Audio)
        For Each cue In My.Application.Show.ShowFile.CueList.GetAudioCues.Where(Function(c) c.FileName <> "")
            Dim uri = GetAudioUri(cue.FileName)
            If Not pack.PartExists(uri) Then
                missing.Add(cue)
            End If
        Next
        If missing.Count > 0 Then
            If MsgBox($"There {If(missing.Count = 1, $"was {missing.Count} audio file", $"were {missing.Count} audio files ")} that could not be found in the archive. Do you want to locate {If(missing.Count = 1, "it", "them")} now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                For Each c As Cues.Audio In missing
                    Dim update As New Microsoft.Win32.OpenFileDialog
                    update.CheckFileExists = True
                    update.CheckPathExists = True
                    update.Filter = "Compatible Audio Files|*.aif;*.aiff;*.mp3;*.wav;*.wma"
                    update.Title = "Looking for audio file: " & c.ShortFileName
                    update.Multiselect = False
                    update.InitialDirectory = FileIO.FileSystem.GetFileInfo(c.FileName).DirectoryName
                    If update.ShowDialog Then
                        Try
                            If pack.PartExists(GetAudioUri(c.FileName)) Then
                                pack.DeletePart(GetAudioUri(c.FileName))
                            End If
                            If Not pack.PartExists(GetAudioUri(update.FileName)) Then
                                CreateAudioFilePart(pack, update.FileName)
                            End If
                            c.FileName = update.FileName
                            filesUpdated += 1
                        Catch ex As Exception
                            My.Application.Show.Console.SendMessage("There was a problem locating a missing audio file.", ex, True)
                        End Try
                    End If
                Next
            End If
        End If
        If filesUpdated > 0 Then
            ' With one update the text reads "1 file was updated"; with two it reads "2 files were
            ' updated".
            If MsgBox($"{filesUpdated} {If(filesUpdated = 1, "file was", "files were")} updated, do you want to save the show now?
                If you don't save the show now, you may end up with unused audio files in your project file.", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                My.Application.Show.ShowFile.Save(False)
            End If
        End If
        Return filesUpdated
    End Function

    ''' <summary>
    ''' The part is named after ShowFile.Name, but its contents come from a file beside the show. A
    ''' trailing x is dropped from Path\Name and .temp is appended, so Show.abcx is read from
    ''' Show.abc.temp. An existing part is reused rather than recreated.
    ''' </summary>
    Private Shared Function CreateShowFilePart(pack As ZipPackage) As ZipPackagePart
        Dim showFilePartUri As Uri = PackUriHelper.CreatePartUri(New System.Uri("ShowFile\" & My.Application.Show.ShowFile.Name, UriKind.Relative))
        Dim pp As ZipPackagePart
        If Not pack.PartExists(showFilePartUri) Then
            pp = pack.CreatePart(showFilePartUri, "application/octet-stream")
        Else
            pp = pack.GetPart(showFilePartUri)
        End If
        'get the current contents of the cuelist
        Dim showfilepath As String = My.Application.Show.ShowFile.Path & "\" & My.Application.Show.ShowFile.Name
        If showfilepath.EndsWith("x") Then
            showfilepath = showfilepath.Remove(showfilepath.Length - 1, 1)
        End If
        showfilepath &= ".temp"
        Using stream As New StreamReader(showfilepath)
            stream.BaseStream.CopyTo(pp.GetStream)
        End Using
        Return pp
    End Function

    Private Shared Function CreateAudioFilePart(pack As ZipPackage, FilePath As String) As ZipPackagePart
        Dim audioPartUri As Uri = PackUriHelper.CreatePartUri(New System.Uri("AudioFiles\" & FilePath, UriKind.Relative))
        Dim ap As ZipPackagePart
        If Not pack.PartExists(audioPartUri) Then
            ap = pack.CreatePart(audioPartUri, "application/octet-stream")
        Else
            ap = pack.GetPart(audioPartUri)
        End If
        ' CopyStream closes the source stream after copying; the part's stream is not closed here.
        CopyStream(New StreamReader(FilePath).BaseStream, ap.GetStream)
        Return ap
    End Function

    ''' <summary>
    ''' Copies in 4096-byte chunks until Read returns 0, writing only the bytes actually read each
    ''' time, then closes Source but not Target.
    ''' </summary>
    Shared Sub CopyStream(ByVal Source As Stream, ByVal Target As Stream)
        Dim bufSize As Integer = 4096
        Dim buf(bufSize - 1) As Byte
        Dim bytesRead As Integer = 0
        While InlineAssignHelper(bytesRead, Source.Read(buf, 0, bufSize)) > 0
            Target.Write(buf, 0, bytesRead)
        End While
        Source.Close()
    End Sub

    ''' <summary>
    ''' Stores value into the ByRef target and returns it, which lets the While condition in
    ''' CopyStream assign and test bytesRead in one expression.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

End Class
End Namespace
