Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Q2Q.Server
Imports Xunit

Public Class RemoteServerTests

    ''' <summary>
    ''' Binding to port 0 lets the system pick an unused port; stopping the probe frees it for the
    ''' server under test.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Made on a pool thread, which has no synchronization context, so commands are raised in
    ''' order on the reading thread (xunit's own context would run posts in any order).
    ''' </summary>
    Private Shared Function NewServer() As RemoteServer
        ' Result blocks until the pool thread has built the server.
        Return Task.Run(Function() New RemoteServer).Result
    End Function

    Private Shared Sub Send(port As Integer, text As String)
        ' Disposing the client at the end of Using closes the connection, so the server sees each
        ' client leave after its text.
        Using client As New TcpClient("localhost", port)
            Dim writer As New StreamWriter(client.GetStream())
            writer.Write(text)
            writer.Flush()
        End Using
    End Sub

    Private Shared Function NextCommand(commands As BlockingCollection(Of String)) As String
        Dim command As String = Nothing
        ' This waits up to 5000 ms for the next command and fails the test with a message if none
        ' arrives.
        Assert.True(commands.TryTake(command, 5000), "no command arrived")
        Return command
    End Function

    <Fact>
    Public Sub EachLineRaisesItsCommandAndValue()
        Dim server As RemoteServer = NewServer()
        Dim commands As New BlockingCollection(Of String)
        ' Command and option value are joined with "|", so one string checks both and an empty
        ' value shows as a trailing "|".
        AddHandler server.SendCommand, Sub(command, optionValue) commands.Add(command & "|" & optionValue)
        Dim port As Integer = FreePort()
        server.StartServer(port)
        Try
            ' The two lines end in CRLF and bare LF. "BumpCueStatus 12" is expected to split at
            ' the space into command "BumpCueStatus" and value "12", and "Go" to give an empty
            ' value.
            Send(port, "BumpCueStatus 12" & vbCrLf & "Go" & vbLf)
            Assert.Equal("BumpCueStatus|12", NextCommand(commands))
            Assert.Equal("Go|", NextCommand(commands))
        Finally
            ' Stopping in Finally frees the port even when an assertion fails.
            server.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub ServerOutlivesItsClientsAndListensAgainAfterStop()
        Dim server As RemoteServer = NewServer()
        Dim commands As New BlockingCollection(Of String)
        ' Only the command name is kept here.
        AddHandler server.SendCommand, Sub(command, optionValue) commands.Add(command)
        Dim port As Integer = FreePort()
        server.StartServer(port)
        Try
            Send(port, "StopAllCues" & vbLf)
            Assert.Equal("StopAllCues", NextCommand(commands))
            ' The first client has gone; a second one is still served.
            Send(port, "ClearCues" & vbLf)
            Assert.Equal("ClearCues", NextCommand(commands))
            server.StopServer()
            ' Once stopped, nothing listens on the port, so the client's connect attempt throws.
            Assert.Throws(Of SocketException)(Sub() Send(port, "Go" & vbLf))
            ' The same port is started again to show that StopServer leaves the server able to
            ' listen anew.
            server.StartServer(port)
            Send(port, "Go" & vbLf)
            Assert.Equal("Go", NextCommand(commands))
        Finally
            server.StopServer()
        End Try
    End Sub

End Class
