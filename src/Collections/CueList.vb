' Keeps an observable, ordered list of cues and runs them. Stack cues own a nested CueList, and
' the selection, lookup and audio queries descend into them depth-first, while Sort, Contains,
' Remove, Go and StopAllCues act only on this level. AddCue is the insertion path that numbers
' cues, hooks their PropertyChanged to the show file and marks the show unsaved. Go starts every
' Cued cue through StartCue, which cues the following cue and chains it according to the started
' cue's transport action.
Imports System.Collections.ObjectModel
Imports Q2Q.Cues

Namespace Collections
    Partial Public Class CueList
        Inherits ObservableCollection(Of CueBase)

        ''' <summary>
        ''' Repeats passes until a full pass moves nothing, so an empty or one-item list returns
        ''' after a single pass that does nothing.
        ''' </summary>
        Public Sub Sort()
            Dim InProgress As Boolean = True
            Do While InProgress = True
                InProgress = Sorter(Me.Items.Count - 1)
            Loop
        End Sub

        ''' <summary>
        ''' Does one pass that swaps each out-of-order neighbour pair, using the CueBase "&gt;"
        ''' operator, and reports whether any swap happened.
        ''' </summary>
        Private Function Sorter(MaxValue As Integer) As Boolean
            Dim HasChanged As Boolean = False
            For x As Integer = 0 To MaxValue - 1
                If Me(x) > Me(x + 1) Then
                    Move(x, x + 1)
                    ' After a swap, a nested pass up to the new position re-checks the items to
                    ' its left. Its result is ignored because HasChanged is set here anyway.
                    Sorter(x + 1)
                    HasChanged = True
                End If
            Next
            Return HasChanged
        End Function

        ''' <summary>
        ''' Returns the cues from Cue1's position to Cue2's position, both included. If Cue1 sits
        ''' after Cue2, the loop never runs and the list is empty.
        ''' </summary>
        Public Function GetViewBetween(Cue1 As CueBase, Cue2 As CueBase) As List(Of CueBase)
            Dim L As New List(Of CueBase)
            Dim FromIndex As Integer = Me.IndexOf(Cue1)
            Dim ToIndex As Integer = Me.IndexOf(Cue2)
            For x As Integer = FromIndex To ToIndex
                L.Add(Me(x))
            Next
            Return L
        End Function


        Public Overloads Function Contains(Value As Double) As Boolean
            ' Any non-zero count converts to True. Only this level is searched, not nested stacks.
            Return (From c As CueBase In Me.Items Where c.Number = Value).Count
        End Function

        Public Overloads Sub Remove(Value As Double)
            ' The query index yields the first cue with that number at this level.
            Me.Remove((From c As CueBase In Me.Items Where c.Number = Value)(0))
            My.Application.Show.ShowFile.IsSaved = False
        End Sub

        Public ReadOnly Property IsActive As Boolean
            Get
                If (From c As CueBase In Me Where c.IsActive).Count > 0 Then Return True Else Return False
            End Get
        End Property

        Public Function FindCueByNumber(Number As Double) As CueBase
            Try
                ' Returns the first top-level cue with this number. If none matches, or the query
                ' fails, the result is Nothing.
                Return (From c As CueBase In Me.Items Where c.Number = Number)(0)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function GetSelectedCueCount() As Integer
            Dim CueCount As Integer = 0
            ' A selected Stack counts once here, and its selected children are added below.
            CueCount = (From c As CueBase In Me.Items Where c.IsSelected = True).Count()
            For Each x As Stack In Me.Items.OfType(Of Stack)
                CueCount += x.CueList.GetSelectedCueCount()
            Next
            Return CueCount
        End Function

        Public Function GetSelectedCue() As CueBase
            ' Cues at this level take priority. Otherwise each stack is searched in order, and the
            ' first selected cue found wins.
            Dim a As CueBase = (From c In Me.Items Where c.IsSelected = True)(0)
            If a Is Nothing Then
                For Each x As Stack In Me.Items.OfType(Of Stack)
                    a = x.CueList.GetSelectedCue
                    If a IsNot Nothing Then Exit For
                Next
            End If
            Return a
        End Function

        Public Function GetSelectedCues() As List(Of CueBase)
            Dim a As New List(Of CueBase)
            ' This level's selected cues come first, followed by each stack's selected cues in
            ' list order.
            a.AddRange((From c In Me.Items Where c.IsSelected = True))
            For Each x As Stack In Me.Items.OfType(Of Stack)
                a.AddRange(x.CueList.GetSelectedCues)
            Next
            Return a
        End Function

        Public Sub AddCue(cue As CueBase)
            ' A Number of 0 asks for an automatic number: the next whole number above the current
            ' maximum. For example, a maximum of 4.3 gives 5.3, whose text splits at "." to 5.
            If cue.Number = 0 Then
                If Me.Count > 0 Then
                    cue.Number = CType((Me.Max.Number + 1).ToString.Split(".")(0), Double)
                Else
                    cue.Number = 1
                End If
                Me.Add(cue)
                AddHandler cue.PropertyChanged, AddressOf My.Application.Show.ShowFile.ACueIsChanged
                My.Application.Show.ShowFile.IsSaved = False
                ' Only auto-numbered cues trigger a Sort. A cue added with an explicit number
                ' stays at the end of the list.
                Sort()
            ElseIf Contains(cue.Number) Then
                If MsgBox("A cue with this number already exists. Do you want to increment this number by .1 and retry?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ' The addition is done in Decimal so that 3 becomes exactly 3.1. If 3.1 is
                    ' also taken, the recursive call prompts again and tries 3.2.
                    cue.Number = CDbl(CDec(cue.Number) + 0.1D)
                    AddCue(cue)
                End If
            Else
                Me.Add(cue)
                AddHandler cue.PropertyChanged, AddressOf My.Application.Show.ShowFile.ACueIsChanged
                My.Application.Show.ShowFile.IsSaved = False
            End If
        End Sub

        Public Function GetAudioCues() As List(Of Cues.Audio)
            Dim L As New List(Of Cues.Audio)
            For Each x In Me.Items
                ' The exact type is compared, so subclasses of Audio are not collected. Stacks are
                ' searched recursively.
                If x.GetType Is GetType(Q2Q.Cues.Audio) Then
                    L.Add(x)
                ElseIf x.GetType Is GetType(Q2Q.Cues.Stack) Then
                    L.AddRange(CType(x, Q2Q.Cues.Stack).CueList.GetAudioCues())
                End If
            Next
            Return L
        End Function

        Public Sub Go()
            Dim CuesToStart As New List(Of CueBase)
            ' Takes a snapshot of the cues that are Cued before starting any of them. StartCue
            ' marks following cues as Cued, and the snapshot keeps those from being started in
            ' this pass.
            CuesToStart.AddRange((From c As CueBase In Me Where c.Status = CueStatus.Cued))
            For Each item As CueBase In CuesToStart
                StartCue(item)
            Next
        End Sub


        ''' <summary>
        ''' Starts q. If the next cue by position is in Standby, it is cued and chained according to
        ''' q's transport action. Next starts it straight away, recursing down a run of Next cues.
        ''' AdvanceAtEnd and Pause start it when q raises StartTransportAction. Other actions leave
        ''' it cued. Any exception is caught and reported on the console.
        ''' </summary>
        Public Sub StartCue(q As CueBase)
            Try
                ' Comparing with the maximum only detects the last position when the list is
                ' sorted, so the position is checked too.
                If Not q.FullNumber = Me.Max.FullNumber AndAlso Me.IndexOf(q) < Me.Count - 1 Then
                    ' The next cue is the neighbour by list position, not by number.
                    Dim nextCue As CueBase = Me(Me.IndexOf(q) + 1)
                    If nextCue.Status = CueStatus.Standby Then
                        nextCue.Status = CueStatus.Cued
                    Else
                        ' If the next cue is not in Standby, q starts alone and nothing is
                        ' chained.
                        q.Start()
                        Exit Sub
                    End If
                    If q.TransportAction = CueActions.AdvanceAtEnd Then
                        ' The handler is declared before it is assigned so the lambda can
                        ' unsubscribe itself, which makes it fire only once. It is attached before
                        ' q.Start so an event raised during Start is not missed.
                        Dim TransportHandler As CueBase.StartTransportActionEventHandler = Nothing
                        TransportHandler = Sub()
                                               ' StartCue runs on the application dispatcher,
                                               ' whatever thread raises the event.
                                               My.Application.Dispatcher.Invoke(Sub()
                                                                                    StartCue(nextCue)
                                                                                End Sub)
                                               RemoveHandler q.StartTransportAction, TransportHandler
                                           End Sub
                        AddHandler q.StartTransportAction, TransportHandler
                        q.Start()
                    ElseIf q.TransportAction = CueActions.Next Then
                        q.Start()
                        ' Starting the next cue straight away lets a run of Next cues start
                        ' together through recursion.
                        StartCue(nextCue)
                    ElseIf q.TransportAction = CueActions.Pause Then
                        Dim TransportHandler As CueBase.StartTransportActionEventHandler = Nothing
                        TransportHandler = Sub()
                                               My.Application.Dispatcher.Invoke(Sub()
                                                                                    StartCue(nextCue)
                                                                                End Sub)
                                               RemoveHandler q.StartTransportAction, TransportHandler
                                           End Sub
                        AddHandler q.StartTransportAction, TransportHandler
                        q.Start()
                    Else
                        q.Start()
                    End If
                Else
                    q.Start()
                End If
            Catch ex As Exception
                ' Errors are reported on the show console instead of being thrown to the caller.
                My.Application.Show.Console.SendMessage("There was a problem starting a cue.", ex, True)
            End Try
        End Sub

        ''' <summary>
        ''' Checks every cue at this level before descending into any stack, then searches stacks
        ''' depth-first in order.
        ''' </summary>
        Public Function FindCueByFullNumber(FullNumber As String) As CueBase
            For Each c As CueBase In Me
                If c.FullNumber = FullNumber Then
                    Return c
                End If
            Next

            For Each stk As Stack In Me.OfType(Of Stack)
                Dim b As CueBase = Nothing
                b = stk.CueList.FindCueByFullNumber(FullNumber)

                If b IsNot Nothing Then
                    Return b
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the list that directly holds the matching cue, whether that is this list or a
        ''' nested stack's list, so callers can act on that cue's siblings.
        ''' </summary>
        Public Function FindCuesList(FullNumber As String) As CueList
            For Each c As CueBase In Me
                If c.FullNumber = FullNumber Then
                    Return Me
                End If
            Next

            For Each stk As Stack In Me.OfType(Of Stack)
                Dim b As CueList = Nothing
                b = stk.CueList.FindCuesList(FullNumber)

                If b IsNot Nothing Then
                    Return b
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' The True argument makes any call to this overload a compile error, and the body does
        ''' nothing.
        ''' </summary>
        <Obsolete("No longer functions", True)>
        Public Sub Go(cue As CueBase, Optional StartNewInstance As Boolean = False, Optional Loops As Boolean = False)
        End Sub

        <Obsolete("No longer functions", True)>
        Public Sub CueStart(cue As CueBase)
        End Sub

        Public Async Function StopAllCues(Optional UseFade As Boolean = False) As Task

            ' The work runs on a thread-pool task. Without a fade, top-level audio players are
            ' muted first so sound cuts immediately, before each cue's Stop is called.
            Await Task.Run(Sub()
                               If Me.Count > 0 Then
                                   If UseFade = False Then
                                       For Each a As Cues.Audio In Me.OfType(Of Cues.Audio)
                                           If a.Player IsNot Nothing Then
                                               a.Player.Mute()
                                           End If
                                       Next
                                   End If
                                   For Each cue In Me
                                       cue.Stop(UseFade)
                                   Next
                               End If
                           End Sub)
        End Function


    End Class
End Namespace
