Imports System.IO
Imports Q2Q.Cues
Imports Q2Q.Shows
Imports Xunit

Public Class RecentShowsListTests

    <Fact>
    Public Sub ReopenedShowMovesToTheFrontWithoutRepeating()
        Dim recent As New RecentShowsList
        ' Each show added goes to the front, so after these four the order is d, c, b, a.
        For Each show In {"a.q2q", "b.q2q", "c.q2q", "d.q2q"}
            recent.AddProject(show)
        Next
        ' "c" is in the second slot. It is taken out there and put in front, giving c, d, b, a
        ' with no repeat.
        recent.AddProject("c.q2q")
        Assert.Equal({"c.q2q", "d.q2q", "b.q2q", "a.q2q"}, recent.Items)
        ' The oldest, in the last slot, comes back to the front and is listed once.
        recent.AddProject("a.q2q")
        Assert.Equal({"a.q2q", "c.q2q", "d.q2q", "b.q2q"}, recent.Items)
    End Sub

    <Fact>
    Public Sub FifthShowPushesTheOldestOutAndEmptySlotsAreLeftOut()
        Dim recent As New RecentShowsList
        recent.AddProject("a.q2q")
        recent.AddProject("b.q2q")
        ' Only two of the slots are filled, and Items lists just those two.
        Assert.Equal({"b.q2q", "a.q2q"}, recent.Items)
        For Each show In {"c.q2q", "d.q2q", "e.q2q"}
            recent.AddProject(show)
        Next
        ' Five shows into four slots: "a", the oldest, is pushed out.
        Assert.Equal({"e.q2q", "d.q2q", "c.q2q", "b.q2q"}, recent.Items)
    End Sub

End Class

Public Class ArchivingTests

    <Fact>
    Public Sub AudioPartNameGivesBackTheCuesFileName()
        ' The unused-file scan turns a part's URI back into the cue's file name this way.
        Dim fileName As String = "Music\Act 1\door bell.wav"
        ' The file name holds backslashes and a space, which the URI must carry in escaped form.
        Dim uri As Uri = Archiving.GetAudioUri(fileName)
        Assert.StartsWith("/AudioFiles/", uri.OriginalString)
        ' Unescaping restores the space, Remove(0, 12) drops the 12 characters of "/AudioFiles/",
        ' and the slashes go back to backslashes. The result must be the original name.
        Assert.Equal(fileName, Uri.UnescapeDataString(uri.OriginalString).Remove(0, 12).Replace("/", "\"))
    End Sub

    <Fact>
    Public Sub CopyStreamCopiesEveryChunkAndClosesOnlyTheSource()
        ' 10000 bytes, indexes 0 to 9999.
        Dim data(9999) As Byte
        For i = 0 To data.Length - 1
            ' Taking i Mod 251 makes the pattern out of step with power-of-two chunk sizes, so a
            ' chunk lost or copied twice would change the bytes.
            data(i) = CByte(i Mod 251)
        Next
        Dim source As New MemoryStream(data)
        Dim target As New MemoryStream
        Archiving.CopyStream(source, target)
        Assert.Equal(data, target.ToArray)
        ' CanRead is False after the source has been disposed, while the target stays writable for
        ' the caller.
        Assert.False(source.CanRead)
        Assert.True(target.CanWrite)
    End Sub

End Class

''' <summary>
''' A cue for the lists' tests. It is made without its constructor, which reads the settings.
''' </summary>
Friend Class TestCue
    Inherits CueBase

    Public Shared Function Make(number As Double, status As CueStatus) As TestCue
        ' Loaded gives the cue without running its constructor, and the status is then set
        ' directly.
        Dim cue As TestCue = CueTests.Loaded(Of TestCue)(number)
        cue.Status = status
        Return cue
    End Function

    Public Overrides Function ToString() As String
        Return "Test Cue"
    End Function

    Public Overrides Sub Standby()
        ' Standby only sets Status, so the list tests can see which cues were put in standby.
        Status = CueStatus.Standby
    End Sub

    ''' <summary>
    ''' Start and Stop do nothing, so the tests touch no playback.
    ''' </summary>
    Public Overrides Sub Start()
    End Sub

    Public Overrides Sub [Stop](Optional UseFade As Boolean = True)
    End Sub

End Class

Public Class CueListTests

    <Fact>
    Public Async Function MasterSoloPutsTheCuesNotInSoloInStandby() As Task
        ' Both cues start as Cued.
        Dim list As New Q2Q.Collections.CueList From {TestCue.Make(1, CueStatus.Cued), TestCue.Make(2, CueStatus.Cued)}
        ' Only the second cue is in solo.
        list(1).SoloState = True
        Await list.ActivateMasterSolo(True)
        Assert.Equal(CueStatus.Standby, list(0).Status)
        ' The cue in solo keeps its Cued status.
        Assert.Equal(CueStatus.Cued, list(1).Status)
    End Function

End Class

Public Class ShowFileTests

    <Fact>
    Public Sub LastActiveCueNeedNotBeAnAudioCue()
        Dim show As New ShowFile
        ' Both cues are Active, and the one added second, with the higher number, is the one
        ' expected back.
        Dim last As TestCue = TestCue.Make(2, CueStatus.Active)
        show.CueList.Add(TestCue.Make(1, CueStatus.Active))
        show.CueList.Add(last)
        Assert.Same(last, show.LastActiveCue)
    End Sub

End Class
