Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports GaldeLio.MyriadPlayout6

''' <summary>
''' Client TCP connection against local listeners: message framing, retry while nothing listens, and
''' moving to another port.
''' </summary>
Public Class TCPConnectionTests

    ''' <summary>
    ''' With a carriage return terminator the text after +CONNECTED becomes ServerInformation; with
    ''' a null terminator and a bare +CONNECTED it is empty.
    ''' </summary>
    <Theory>
    <InlineData(vbCr, "+CONNECTED Version=6.1.2", "Version=6.1.2")>
    <InlineData(vbNullChar, "+CONNECTED", "")>
    Public Async Function ReceivesServerInformationAndMessagesAndSends(terminator As String, connected As String, information As String) As Task
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' The terminator both splits incoming text into messages and is appended to each message
        ' sent.
        Dim connection As New TCPConnection(False) With {.MessageTerminator = terminator}
        Dim received As New List(Of String)
        AddHandler connection.MessageReceived, Sub(sender, e)
                                                    ' The handler runs on the connection's read thread
                                                    ' while the test polls the list, so both sides lock
                                                    ' it.
                                                    SyncLock received
                                                        received.Add(e.MessageText)
                                                    End SyncLock
                                                End Sub
        Try
            connection.StartConnectionAsync("127.0.0.1", port, True)
            Using server = Await listener.AcceptTcpClientAsync()
                Dim stream = server.GetStream()
                ' Both lines arrive in one write and are split at the terminator into two
                ' messages, in order.
                Dim hello = Encoding.ASCII.GetBytes(connected & terminator & "STATUS OK" & terminator)
                Await stream.WriteAsync(hello, 0, hello.Length)

                Assert.True(Await WaitForAsync(Function() received.Count >= 2))
                Assert.Equal(information, connection.ServerInformation)
                ' The +CONNECTED line itself is also delivered as a received message.
                Assert.Equal({connected, "STATUS OK"}, received.ToArray)
                Assert.Equal(TCPConnection.StatusEnum.Connected, connection.Status)

                Assert.True(Await connection.SendMessageAsync("PING", True, CancellationToken.None))
                Dim buffer(15) As Byte
                Dim count = Await stream.ReadAsync(buffer, 0, buffer.Length)
                ' The sent PING arrives with the terminator appended.
                Assert.Equal("PING" & terminator, Encoding.ASCII.GetString(buffer, 0, count))
                ' Stopped while the server still holds the link, so the client does not reconnect
                ' to the listener when the server side closes.
                connection.StopConnection()
            End Using
        Finally
            ' Stopping again after the stop inside the Using is expected to be harmless.
            connection.StopConnection()
            listener.Stop()
        End Try
        ' The read loop may be closing the same connection on its own thread when the server goes.
        Assert.True(Await WaitForAsync(Function() connection.Status = TCPConnection.StatusEnum.Disconnected))
    End Function

    <Fact>
    Public Async Function NothingListeningKeepsTryingAndSendsNothing() As Task
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' Stopping the listener frees the port, so every connection attempt is refused.
        listener.Stop()
        Dim connection As New TCPConnection(False)
        Dim attempts = 0
        Dim disconnected = False
        ' Connecting is raised from the retry thread, hence the interlocked count.
        AddHandler connection.Connecting, Sub(sender, e) Interlocked.Increment(attempts)
        AddHandler connection.Disconnected, Sub(sender, e) disconnected = True

        connection.StartConnectionAsync("127.0.0.1", port, True)
        ' Two attempts show the connection retries instead of giving up after the first refusal.
        Assert.True(Await WaitForAsync(Function() attempts >= 2))
        Assert.Equal(TCPConnection.StatusEnum.Connecting, connection.Status)
        ' Sending while still connecting returns False and sends nothing.
        Assert.False(Await connection.SendMessageAsync("PING", True, CancellationToken.None))

        connection.StopConnection()
        Assert.Equal(TCPConnection.StatusEnum.Disconnected, connection.Status)
        ' Stopping makes the status Disconnected at once, but the Disconnected event is not raised
        ' for a link that never connected.
        Assert.False(disconnected)
    End Function

    <Fact>
    Public Async Function StartingForAnotherPortMovesAnEstablishedConnection() As Task
        Dim first As New TcpListener(IPAddress.Loopback, 0)
        Dim second As New TcpListener(IPAddress.Loopback, 0)
        first.Start()
        second.Start()
        Dim connection As New TCPConnection(False)
        Try
            connection.StartConnectionAsync("127.0.0.1", CType(first.LocalEndpoint, IPEndPoint).Port, True)
            Using oldServer = Await first.AcceptTcpClientAsync()
                Assert.True(Await WaitForAsync(Function() connection.Status = TCPConnection.StatusEnum.Connected))

                ' Starting again with the second listener's port while connected to the first
                ' moves the connection there.
                connection.StartConnectionAsync("127.0.0.1", CType(second.LocalEndpoint, IPEndPoint).Port, True)
                Dim accepting = second.AcceptTcpClientAsync()
                ' The five-second delay bounds the wait for the moved connection to dial in.
                Assert.Same(accepting, Await Task.WhenAny(accepting, Task.Delay(5000)))
                Using newServer = Await accepting
                    Assert.True(Await WaitForAsync(Function() connection.Status = TCPConnection.StatusEnum.Connected))
                    Assert.True(Await connection.SendMessageAsync("PING", True, CancellationToken.None))
                    Dim buffer(15) As Byte
                    Dim count = Await newServer.GetStream().ReadAsync(buffer, 0, buffer.Length)
                    ' MessageTerminator was never set here, yet the PING arrives ending in a null
                    ' character.
                    Assert.Equal("PING" & vbNullChar, Encoding.ASCII.GetString(buffer, 0, count))
                    connection.StopConnection()
                End Using
            End Using
        Finally
            connection.StopConnection()
            first.Stop()
            second.Stop()
        End Try
    End Function
End Class
