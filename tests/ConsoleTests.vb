Imports Q2Q.Console
Imports Xunit

Public Class ConsoleFeedTests

    <Fact>
    Public Sub NewestMessageComesFirst()
        Dim feed As New ConsoleFeed
        Dim changes As New List(Of String)
        ' Each raised property name is recorded, so the count and order of notifications can be
        ' checked after the calls.
        AddHandler feed.PropertyChanged, Sub(sender, e) changes.Add(e.PropertyName)
        feed.SendMessage("Application Started", False)
        feed.SendMessage("Cue #1 asked to play.", False)
        ' The second message sits before the first, and each message ends in its own vbCrLf.
        Assert.Equal("Cue #1 asked to play." & vbCrLf & "Application Started" & vbCrLf, feed.Contents)
        ' Each SendMessage call raises one Contents notification, so two calls give exactly two.
        Assert.Equal({"Contents", "Contents"}, changes)
    End Sub

    <Fact>
    Public Sub TimestampedMessageCarriesTheDateAheadOfTheText()
        Dim feed As New ConsoleFeed
        feed.SendMessage("Show saved.", True)
        ' With the timestamp flag True, the short date and a space open the line, and " >>> "
        ' separates the stamp from the text.
        Assert.StartsWith(Now.ToShortDateString & " ", feed.Contents)
        Assert.EndsWith(" >>> Show saved." & vbCrLf, feed.Contents)
    End Sub

End Class

Public Class ViewBaseTests

    Private Class Model
        Inherits ViewBase

        Public Name As String = "Act 1"
    End Class

    <Fact>
    Public Sub SetPropChangesAndNotifiesOnlyOnANewValue()
        Dim view As New Model
        Dim changes As New List(Of String)
        AddHandler view.PropertyChanged, Sub(sender, e) changes.Add(e.PropertyName)
        ' SetProp takes the field by reference: an equal value returns False and raises nothing,
        ' while a different value is stored, returns True and raises the given name once.
        Assert.False(view.SetProp(view.Name, "Act 1", "Name"))
        Assert.True(view.SetProp(view.Name, "Act 2", "Name"))
        Assert.Equal("Act 2", view.Name)
        Assert.Equal({"Name"}, changes)
    End Sub

End Class
