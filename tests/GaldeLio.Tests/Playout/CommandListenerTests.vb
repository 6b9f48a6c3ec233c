Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutStatus6

Public Class CommandListenerTests

    ''' <summary>
    ''' Binds port 0 so the system picks a free port, reads it and releases it for the listener;
    ''' another process could still take it before the listener binds.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Remote.SendCommand: one program's message sender sends CRLF-ended lines, without a
    ''' terminator of its own, to another's command listener, which hands them on as one batch.
    ''' </summary>
    <Fact>
    Public Sub RemoteSendCommandReachesTheListenerAsOneBatch()
        Dim port = FreePort()
        Dim host As New TCPListenerHost(port) With {.WelcomeMessage = "+Connected"}
        Dim batches As New List(Of List(Of String))
        Dim received As New ManualResetEventSlim(False)
        AddHandler host.MessagesReceived, Sub(sender, e)
                                              batches.Add(e.Messages)
                                              received.Set()
                                          End Sub
        host.Startup()
        Try
            Dim messageSender As New TCPConnectionMessageSender(False)
            ' An empty terminator makes the sender add nothing, since the text already ends each
            ' line with CRLF.
            messageSender.TcpConnection.MessageTerminator = ""
            ' Both lines go in a single send, and the listener must raise one MessagesReceived
            ' holding both lines.
            Assert.True(messageSender.SendMessage("127.0.0.1", port, "Players.Play(1)" & vbCrLf & "Qae.Go(1)" & vbCrLf, TimeSpan.FromSeconds(10), True))
            ' The handler runs on the listener's thread; the event lets the test wait for it with
            ' a timeout.
            Assert.True(received.Wait(TimeSpan.FromSeconds(10)))
            Assert.Equal({"Players.Play(1)", "Qae.Go(1)"}, batches.Single().ToArray())
        Finally
            host.Shutdown()
        End Try
        ' Shutdown must leave the listener's background worker stopped.
        Assert.Equal(BackgroundWorkerStatus.Stopped, host.Status)
    End Sub

    ''' <summary>
    ''' A client is welcomed, a line split across two reads waits for its end, a reply goes back
    ''' on its stream, and a client silent past the timeout is dropped.
    ''' </summary>
    <Fact>
    Public Async Function PartialLinesWaitRepliesGoBackAndSilentClientsAreDropped() As Task
        Dim port = FreePort()
        ' A two-second timeout drops any client that stays silent that long.
        Dim host As New TCPListenerHost(port) With {.WelcomeMessage = "+Connected", .ConnectionTimeout = TimeSpan.FromSeconds(2)}
        Dim batches As New List(Of List(Of String))
        Dim disconnected As New ManualResetEventSlim(False)
        ' Replies on the client's own stream, joining a batch's lines with "|"; errors are
        ' swallowed because the client may already be gone.
        AddHandler host.MessagesReceived, Async Sub(sender, e)
                                              batches.Add(e.Messages)
                                              Try
                                                  Await sender.SendMessageAsync(e.Client.GetStream, "reply " & String.Join("|", e.Messages))
                                              Catch ex As Exception
                                              End Try
                                          End Sub
        AddHandler host.ClientDisconnected, Sub(sender, e) disconnected.Set()
        host.Startup()
        Try
            Using client As New TcpClient()
                Await client.ConnectAsync(IPAddress.Loopback, port)
                Dim reader As New StreamReader(client.GetStream())
                Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True}
                Assert.Equal("+Connected", Await reader.ReadLineAsync())

                ' The CR ends "System.GetDate", which is answered at once; "Log." has no line end
                ' yet, so it waits.
                Await writer.WriteAsync("System.GetDate" & vbCr & "Log.")
                Assert.Equal("reply System.GetDate", Await reader.ReadLineAsync())
                ' The LF completes the waiting text, so the line handed on is "Log.CopyHour(1)":
                ' CR and LF each end a line.
                Await writer.WriteAsync("CopyHour(1)" & vbLf)
                Assert.Equal("reply Log.CopyHour(1)", Await reader.ReadLineAsync())
                Assert.Equal(2, batches.Count)

                ' After the last reply the client stays silent, so the host drops it at the
                ' timeout, and the reader then sees the stream end.
                Assert.True(disconnected.Wait(TimeSpan.FromSeconds(10)))
                Assert.Null(Await reader.ReadLineAsync())
            End Using
        Finally
            host.Shutdown()
        End Try
    End Function

End Class
