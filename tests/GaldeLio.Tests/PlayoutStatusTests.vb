Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.MyriadPlayoutStatus6
Imports GaldeLio.MyriadPlayoutStatus6.Connection

Public Class PlayoutStatusTests

    <Fact>
    Public Async Function MonitorShowsTheReportedVersionComparedWithTheComparisonProgram() As Task
        ' The monitor dials each computer on port 6950; this machine stands in for one.
        Dim listener As New TcpListener(IPAddress.Loopback, 6950)
        ' A fixed port, so this test fails to start when another program holds 6950.
        listener.Start()
        ' A comparison version of 6.1.2 matches the first reported version, giving Same.
        Dim viewModel As New StatusViewModel With {.ComparisonAssemblyVersion = New Version(6, 1, 2)}
        ' A whitespace-only address is refused, so only one connection is added and Single holds.
        Assert.False(viewModel.AddConnection(New Settings With {.Caption = "Blank", .ComputerAddress = " "}))
        Assert.True(viewModel.AddConnection(New Settings With {.Caption = "Studio 1", .ComputerAddress = "127.0.0.1"}))
        Dim connection = viewModel.MyriadConnections.Single
        Try
            ' Not awaited: the connection dials in the background while the test waits to accept
            ' it.
            viewModel.StartupConnectionsAsync()
            Dim accepting = listener.AcceptTcpClientAsync()
            ' WhenAny against a ten-second delay bounds the wait; if nothing dials, the delay wins
            ' and Assert.Same fails instead of hanging.
            Assert.Same(accepting, Await Task.WhenAny(accepting, Task.Delay(10000)))
            Using server = accepting.Result
                ' The carriage return ends the message; the version is taken from the Version=
                ' token.
                Dim hello = Encoding.ASCII.GetBytes("+CONNECTED Version=6.1.2 Ready=1" & vbCr)
                Await server.GetStream.WriteAsync(hello, 0, hello.Length)

                Assert.True(Await WaitForAsync(Function() connection.MyriadVersion IsNot Nothing))
                ' The reported 6.1.2 is shown with a leading v, in both the version and the
                ' connection text.
                Assert.Equal("v6.1.2", connection.MyriadVersionString)
                Assert.Equal("v6.1.2", connection.ConnectionString)
                Assert.Equal(MyriadConnection.ComparedToVersionResultEnum.Same, connection.ComparedToVersionResult)
                ' Comparison 6.2 is above the reported 6.1.2, so the computer is Older; 6.0.9
                ' gives Newer and Nothing gives NoComparison.
                connection.ComparisonVersion = New Version(6, 2)
                Assert.Equal(MyriadConnection.ComparedToVersionResultEnum.Older, connection.ComparedToVersionResult)
                connection.ComparisonVersion = New Version(6, 0, 9)
                Assert.Equal(MyriadConnection.ComparedToVersionResultEnum.Newer, connection.ComparedToVersionResult)
                connection.ComparisonVersion = Nothing
                Assert.Equal(MyriadConnection.ComparedToVersionResultEnum.NoComparison, connection.ComparedToVersionResult)

                ' Version= after another word is not taken for an older computer's " v<version>".
                hello = Encoding.ASCII.GetBytes("+CONNECTED Ready=1 Version=6.1.3" & vbCr)
                ' A later hello on the same link replaces the reported version.
                Await server.GetStream.WriteAsync(hello, 0, hello.Length)
                Assert.True(Await WaitForAsync(Function() connection.MyriadVersionString = "v6.1.3"))
                Assert.Equal("v6.1.3", connection.ConnectionString)

                ' An older computer reports " v<version>" instead of Version=.
                hello = Encoding.ASCII.GetBytes("+CONNECTED Myriad v5.0.3" & vbCr)
                Await server.GetStream.WriteAsync(hello, 0, hello.Length)
                Assert.True(Await WaitForAsync(Function() connection.MyriadVersionString = "v5.0.3"))
                Assert.Equal("v5.0.3", connection.ConnectionString)
            End Using
        Finally
            connection.Shutdown()
            listener.Stop()
        End Try
    End Function

    ''' <summary>
    ''' Writes two computers and a comparison program path, reads them back, then checks a damaged
    ''' file.
    ''' </summary>
    <Fact>
    Public Sub SettingsFileKeepsTheComputersAndComparisonProgram()
        Dim written As New StatusApplicationSettings With {.ComparisonAssemblyPath = "C:\Program Files\Playout.exe"}
        written.ConnectionSettings.Add(New Settings With {.Caption = "Studio 1", .ComputerAddress = "studio1"})
        written.ConnectionSettings.Add(New Settings With {.Caption = "Studio 2", .ComputerAddress = "10.0.0.2"})
        ' The shared settings file under the common application data folder; its existing content
        ' is kept so the Finally block leaves it as found.
        Dim fileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Profiles", "Profile1", "Myriad v6", "StatusSettings.json")
        Dim saved = If(File.Exists(fileName), File.ReadAllText(fileName), Nothing)
        Try
            Assert.True(written.WriteSettingsToFile())
            Dim read = StatusApplicationSettings.ReadFromSettingsFile()
            Assert.Equal(written.ComparisonAssemblyPath, read.ComparisonAssemblyPath)
            ' The computers come back in the order they were added.
            Assert.Equal({"Studio 1=studio1", "Studio 2=10.0.0.2"}, read.ConnectionSettings.Select(Function(s) s.Caption & "=" & s.ComputerAddress).ToArray)

            ' A damaged file reads as nothing, so the program starts from defaults.
            File.WriteAllText(fileName, "{ not json")
            Assert.Null(StatusApplicationSettings.ReadFromSettingsFile())
        Finally
            ' Deletes the file when none existed before, otherwise restores the earlier text.
            If saved Is Nothing Then File.Delete(fileName) Else File.WriteAllText(fileName, saved)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one message to a local listener and checks it arrives unchanged, then that an
    ''' unreachable port fails.
    ''' </summary>
    <Fact>
    Public Async Function MessageSenderDeliversOneMessageAndDisconnects() As Task
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Try
            Dim sender As New TCPConnectionMessageSender(False)
            ' An empty terminator means exactly the six message bytes reach the server.
            sender.TcpConnection.MessageTerminator = ""
            Dim accepting = listener.AcceptTcpClientAsync()
            ' SendMessage blocks, so it runs on a pool thread while the pending accept completes;
            ' it is given ten seconds.
            Assert.True(Await Task.Run(Function() sender.SendMessage("127.0.0.1", port, "PLAY 1", TimeSpan.FromSeconds(10), True)))
            Using server = Await accepting
                Dim buffer(15) As Byte
                Dim count = Await server.GetStream.ReadAsync(buffer, 0, buffer.Length)
                Assert.Equal("PLAY 1", Encoding.ASCII.GetString(buffer, 0, count))
            End Using
            ' Port 0 cannot be dialled, so sending returns False within its one-second timeout.
            Assert.False(sender.SendMessage("127.0.0.1", 0, "PLAY 1", TimeSpan.FromSeconds(1), True))
        Finally
            listener.Stop()
        End Try
    End Function
End Class
