Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Namespace Server
    ''' <summary>
    ''' TCP server that takes commands from another device on the network. Each line a client sends
    ''' is one command: the command word, then, after a space, its value if it has one.
    ''' </summary>
    Public Class RemoteServer

        ''' <summary>
        ''' Raised for every line received, on the thread that created the server.
        ''' optionValue is an empty string when the line has no value.
        ''' </summary>
        Public Event SendCommand(command As String, optionValue As String)

        ' Context of the thread that created the server; Nothing when it has none.
        Private ReadOnly Context As Threading.SynchronizationContext
        Private Listener As TcpListener
        Private ReadOnly Clients As New List(Of TcpClient)

        Public Sub New()
            Context = Threading.SynchronizationContext.Current
        End Sub

        ''' <summary>
        ''' Listens on the port in the settings.
        ''' </summary>
        Public Sub StartServer()
            StartServer(My.Settings.PortNumber)
        End Sub

        ''' <summary>
        ''' Listens on every interface at the given port. Does nothing when already listening.
        ''' </summary>
        Public Sub StartServer(port As Integer)
            If Listener IsNot Nothing Then Return
            Dim newListener As New TcpListener(IPAddress.Any, port)
            newListener.Start()
            Listener = newListener
            AcceptClients(newListener)
        End Sub

        ''' <summary>
        ''' Stops listening and closes every client. Does nothing when not listening.
        ''' </summary>
        Public Sub StopServer()
            SyncLock Clients
                If Listener Is Nothing Then Return
                Listener.Stop()
                Listener = Nothing
                For Each client In Clients
                    client.Close()
                Next
                Clients.Clear()
            End SyncLock
        End Sub

        ' Accepts clients until the listener is stopped.
        Private Async Sub AcceptClients(owner As TcpListener)
            Try
                Do
                    Dim client = Await owner.AcceptTcpClientAsync().ConfigureAwait(False)
                    SyncLock Clients
                        ' A client accepted while StopServer ran is closed at once.
                        If Listener IsNot owner Then
                            client.Close()
                            Return
                        End If
                        Clients.Add(client)
                    End SyncLock
                    ReadClient(client)
                Loop
            Catch ex As Exception
                ' The listener was stopped.
            End Try
        End Sub

        ' Raises one command per line until the client disconnects or is closed.
        Private Async Sub ReadClient(client As TcpClient)
            Try
                Using reader As New StreamReader(client.GetStream())
                    Dim line = Await reader.ReadLineAsync().ConfigureAwait(False)
                    Do While line IsNot Nothing
                        Dim parts = line.Trim().Split(New Char() {" "c}, 2)
                        RaiseCommand(parts(0), If(parts.Length > 1, parts(1).Trim(), String.Empty))
                        line = Await reader.ReadLineAsync().ConfigureAwait(False)
                    Loop
                End Using
            Catch ex As Exception
                ' The client dropped the connection or StopServer closed it.
            Finally
                SyncLock Clients
                    Clients.Remove(client)
                End SyncLock
                client.Close()
            End Try
        End Sub

        ' The handler touches the show and the window, so it runs on the creating thread.
        Private Sub RaiseCommand(command As String, optionValue As String)
            If Context Is Nothing Then
                RaiseEvent SendCommand(command, optionValue)
            Else
                Context.Post(Sub(state) RaiseEvent SendCommand(command, optionValue), Nothing)
            End If
        End Sub
    End Class
End Namespace
