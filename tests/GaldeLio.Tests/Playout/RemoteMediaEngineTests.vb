Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadMediaEngineHost6.Connections.GrpcConnections
Imports Grpc.Core
Imports Engine = GaldeLio.MyriadMediaEngineCore6.MediaEngine
Imports PlayerStatus = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.StatusEnum
Imports ActionSource = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionSourceEnum

''' <summary>
''' The playout program's remote engine (as CreateSharedMediaEngineAsync makes it for
''' /remoteengine) reaching the media engine host's gRPC service (part 005).
''' </summary>
Public Class RemoteMediaEngineTests

    <Fact>
    Public Async Function PlayoutDrivesTheHostsPlayersOverGrpc() As Task
        Dim hostEngine As New Engine
        Assert.True(hostEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Host, "RemoteEngineTest", "", True))
        Assert.True((Await hostEngine.CreatePlayersAsync(Engine.PlayerTypeEnum.eStandard, True)).Result)
        Assert.True(Await hostEngine.MediaPlayers.Players(1).CueItemAsync(New MediaItem With {.MediaId = 3, .Title = "Jingle", .Duration = TimeSpan.FromSeconds(20)}, Nothing))
        Dim server As New Server(MediaEngCoreShared.GetGrpcOptions(MediaEngCoreShared.GetGrpcOptionsEnum.ForServer))
        server.Services.Add(GaldeLio.MyriadCoreGrpc6.MediaEngine.BindService(New EngineHostManagerGrpc(hostEngine)))
        Dim port = server.Ports.Add(New ServerPort("127.0.0.1", 0, ServerCredentials.Insecure))
        server.Start()

        Dim playoutEngine As New Engine With {.RemoteEngineType = MediaEngineRemote.EngineTypeEnum.Grpc, .RemoteEngineAddress = $"127.0.0.1:{port}"}
        Dim connectedType As Engine.PlayerTypeEnum? = Nothing
        AddHandler playoutEngine.EngineConnectedEvent, Sub(sender, engineType) connectedType = engineType
        Try
            Assert.True(playoutEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Playout, "RemoteEngineTest", "", True))
            Assert.True((Await playoutEngine.CreatePlayersAsync(Engine.PlayerTypeEnum.Remote, True)).Result)
            Assert.Equal(Engine.PlayerTypeEnum.Remote, connectedType)
            Assert.Equal(Environment.MachineName, playoutEngine.RemoteMediaEngineClient.RemoteMachineName)
            Assert.Equal(ChannelState.Ready, playoutEngine.RemoteMediaEngineClient.ConnectionState)
            Assert.True((Await playoutEngine.RemoteMediaEngineClient.SetNowPlayingAsync("[]")).Result)

            Assert.Equal(4, playoutEngine.MediaPlayers.Players.Count)
            Assert.IsType(Of MediaPlayerRemote)(playoutEngine.MediaPlayers.Players(1))
            Assert.Equal(PlayerStatus.eCued, playoutEngine.MediaPlayers.Players(1).State.Status)
            Assert.Equal(3, playoutEngine.MediaPlayers.Players(1).State.MediaItem.MediaId)

            Dim second = playoutEngine.MediaPlayers.Players(2)
            Assert.True(Await second.CueItemAsync(New MediaItem With {.MediaId = 7, .Title = "Song", .Duration = TimeSpan.FromMinutes(3)}, Nothing))
            Assert.True(Await second.PlayAsync(ActionSource.eUser))
            Assert.Equal(PlayerStatus.ePlaying, hostEngine.MediaPlayers.Players(2).State.Status)
            Assert.Equal(7, hostEngine.MediaPlayers.Players(2).State.MediaItem.MediaId)
            Assert.False(Await playoutEngine.MediaPlayers.Players(3).PauseAsync(ActionSource.eUser))

            Assert.True(Await second.CloseAsync(ActionSource.eUser))
            Await playoutEngine.RemoteMediaEngineClient.RetrievePlayLogsAsync()
            Assert.Contains(playoutEngine.GetPlayLogs(False), Function(log) log.MediaId = 7)
        Finally
            playoutEngine.TerminatePlayersAsync().Wait()
            hostEngine.TerminatePlayersAsync().Wait()
            server.ShutdownAsync().Wait()
        End Try
    End Function

    <Fact>
    Public Async Function NoHostFailsTheEngineStart() As Task
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim playoutEngine As New Engine With {.RemoteEngineType = MediaEngineRemote.EngineTypeEnum.Grpc, .RemoteEngineAddress = $"127.0.0.1:{port}"}
        Assert.True(playoutEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Playout, "RemoteEngineTest", "", True))
        Assert.False((Await playoutEngine.CreatePlayersAsync(Engine.PlayerTypeEnum.Remote, True)).Result)
        Assert.Null(playoutEngine.RemoteMediaEngineClient)
        Assert.Empty(playoutEngine.MediaPlayers.Players)
    End Function
End Class
