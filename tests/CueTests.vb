Imports System.Runtime.CompilerServices
Imports Q2Q.Cues
Imports Xunit

Public Class CueTests

    ''' <summary>
    ''' A cue as a loaded show gives it back: no constructor and no field initializers, which read
    ''' My.Settings.
    ''' </summary>
    Friend Shared Function Loaded(Of T As CueBase)(number As Double) As T
        Dim cue As T = CType(RuntimeHelpers.GetUninitializedObject(GetType(T)), T)
        cue.Number = number
        Return cue
    End Function

    <Fact>
    Public Sub ComparerSortsCuesByNumber()
        Dim cues As CueBase() = {Loaded(Of Transport)(3), Loaded(Of Transport)(1), Loaded(Of Transport)(2.5)}
        Array.Sort(cues, cues(0))
        Assert.Equal({1.0, 2.5, 3.0}, cues.Select(Function(c) c.Number))
    End Sub

    <Fact>
    Public Sub TransportAfterActionIsThePostActionTheShowReads()
        Dim transport As Transport = Loaded(Of Transport)(1)
        Dim cue As CueBase = transport
        transport.AfterAction = CueActions.AdvanceAtEnd
        Assert.Equal(CueActions.AdvanceAtEnd, cue.TransportAction)
        Assert.Equal(CueActions.AdvanceAtEnd, cue.AfterAction)
        ' The cue list's post action box sets it through TransportAction.
        cue.TransportAction = CueActions.Next
        Assert.Equal(CueActions.Next, transport.AfterAction)
    End Sub

End Class
