Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.Connections.GrpcConnections
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineHost6.Connections
Imports GaldeLio.MyriadMediaEngineHost6.Connections.GrpcConnections
Imports GaldeLio.MyriadMediaEngineHost6.Connections.SignalR
Imports GaldeLio.MyriadPlayout6
Imports Grpc.Core
Imports Engine = GaldeLio.MyriadMediaEngineCore6.MediaEngine
Imports PlayerStatus = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.StatusEnum
Imports ActionSource = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionSourceEnum

''' <summary>
''' The playout program's remote engine (as CreateSharedMediaEngineAsync makes it for
''' /remoteengine) reaching the media engine host (part 005) over gRPC and over SignalR.
''' </summary>
Public Class RemoteMediaEngineTests
    Private Shared ReadOnly Song As New MediaItem With {.MediaId = 7, .Title = "Song", .Duration = TimeSpan.FromMinutes(3)}
    Private Shared ReadOnly Advert As New MediaItem With {.MediaId = 8, .Title = "Advert", .Duration = TimeSpan.FromSeconds(30)}

    ''' <summary>
    ''' A log of two items as the audio engine plays it: each cued on a free player, then played
    ''' in turn; each player reports its own item and its position back.
    ''' </summary>
    Private Shared Async Function PlayTwoItemLogAsync(engine As Engine) As Task
        Dim first = engine.MediaPlayers.GetAvailablePlayer(MediaContentTypesEnum.eUnknown)
        Assert.True(Await first.CueItemAsync(Song, Nothing))
        Dim second = engine.MediaPlayers.GetAvailablePlayer(MediaContentTypesEnum.eUnknown)
        Assert.True(Await second.CueItemAsync(Advert, Nothing))
        Assert.Equal({2, 3}, {first.Reference, second.Reference})
        For Each played In {first, second}
            Dim item = If(played Is first, Song, Advert)
            Assert.True(Await played.PlayAsync(ActionSource.eAutomation))
            Assert.True(Await WaitForAsync(Function() played.Position > TimeSpan.FromMilliseconds(300) AndAlso played.State.Status = PlayerStatus.ePlaying))
            Assert.Equal(item.MediaId, played.State.MediaItem.MediaId)
            Assert.Equal(item.MediaId, played.MediaId)
            Assert.Equal(item.Duration, played.State.MediaItem.Duration)
            ' The second goes as the audio engine's Go takes it off: the host fades it out and closes its player.
            Assert.True(Await If(played Is first, played.CloseAsync(ActionSource.eAutomation), played.FadeAsync(TimeSpan.Zero, TimeSpan.FromMilliseconds(100), True, MediaPlayerState.VolumeChangeReasonEnum.eFade)))
            Assert.True(Await WaitForAsync(Function() played.State.Status = PlayerStatus.eReady))
        Next
        ' A player that played starts its next item from zero, not from the last position reported;
        ' one that faded plays the next at the volume the audio engine sets, not at the fade's. A list
        ' (the pad's) is cued on the host.
        Dim list As New MediaList
        list.AddItem(New MediaListItem With {.MediaItem = Advert})
        Assert.True(Await first.CueListAsync(list, Nothing))
        Assert.Equal(TimeSpan.Zero, first.Position)
        Assert.Equal(TimeSpan.Zero, first.State.PlayedTimeActual)
        ' A seek and a re-cue (the REST API's, the keys') move the host's player.
        Assert.True(Await first.SeekPositionAsync(TimeSpan.FromSeconds(20), ActionSource.eUser))
        Assert.True(Await first.PlayAsync(ActionSource.eUser))
        Assert.True(Await WaitForAsync(Function() first.Position > TimeSpan.FromSeconds(20)))
        ' The pad sees its list running on the host's player.
        Dim pad As New MediaListPlayer With {.MediaList = list, .MediaPlayers = engine.MediaPlayers}
        Assert.True(pad.IsListRunning)
        Assert.True(Await first.ReCueAsync(ActionSource.eUser))
        Assert.True(Await WaitForAsync(Function() first.State.Status = PlayerStatus.eCued AndAlso first.Position = TimeSpan.Zero))
        second.CurrentVolume = second.DefaultVolume
        Assert.True(Await second.CueItemAsync(Song, Nothing))
        ' Stopping the pad's list closes the host's player that holds it, and no other.
        Await pad.StopListAsync(MediaListPlayer.CloseItemLevelEnum.All, ActionSource.eUser)
        Assert.True(Await WaitForAsync(Function() first.State.Status = PlayerStatus.eReady))
        Assert.Equal(PlayerStatus.eCued, second.State.Status)
    End Function

    <Fact>
    Public Async Function PlayoutDrivesTheHostsPlayersOverGrpc() As Task
        Dim hostEngine As New Engine
        Assert.True(hostEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Host, "RemoteEngineTest", "", True))
        Assert.True((Await hostEngine.CreatePlayersAsync(Engine.PlayerTypeEnum.eStandard, True)).Result)
        Assert.True(Await hostEngine.MediaPlayers.Players(1).CueItemAsync(New MediaItem With {.MediaId = 3, .Title = "Jingle", .Duration = TimeSpan.FromSeconds(20)}, Nothing))
        ' The host plays its fallback list, as it starts it while no client is connected.
        hostEngine.FallbackListIsRunning = True
        Dim server As New Server(MediaEngCoreShared.GetGrpcOptions(MediaEngCoreShared.GetGrpcOptionsEnum.ForServer))
        server.Services.Add(GaldeLio.MyriadCoreGrpc6.MediaEngine.BindService(New EngineHostManagerGrpc(hostEngine)))
        Dim port = server.Ports.Add(New ServerPort("127.0.0.1", 0, ServerCredentials.Insecure))
        server.Start()

        Dim playoutEngine As New Engine With {.RemoteEngineType = MediaEngineRemote.EngineTypeEnum.Grpc, .RemoteEngineAddress = $"127.0.0.1:{port}"}
        ' The playout program's callback service, and the host's callers to it as its
        ' MediaEngineGrpcClient makes them (whose ActivateAsync reads My.Application: WPF).
        Dim callbackServer As New Server
        callbackServer.Services.Add(MediaEngineCallback.BindService(New EngineCallbackHostGrpc(playoutEngine)))
        Dim callbackPort = callbackServer.Ports.Add(New ServerPort("127.0.0.1", 0, ServerCredentials.Insecure))
        callbackServer.Start()
        Dim callbackClient As New MediaEngineCallback.MediaEngineCallbackClient(New Channel("127.0.0.1", callbackPort, ChannelCredentials.Insecure))
        Dim callers = hostEngine.MediaPlayers.Players.Values.Select(Function(p) New MediaPlayerHostGrpc(-1, p, False) With {.GetGrpcCallbackClientHandler = Function() callbackClient}).ToList
        Dim connectedType As Engine.PlayerTypeEnum? = Nothing
        AddHandler playoutEngine.EngineConnectedEvent, Sub(sender, engineType) connectedType = engineType
        Try
            Assert.True(playoutEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Playout, "RemoteEngineTest", "", True))
            Assert.True((Await playoutEngine.CreatePlayersAsync(Engine.PlayerTypeEnum.Remote, True)).Result)
            Assert.Equal(Engine.PlayerTypeEnum.Remote, connectedType)
            Assert.Equal(Environment.MachineName, playoutEngine.RemoteMediaEngineClient.RemoteMachineName)
            Assert.Equal(ChannelState.Ready, playoutEngine.RemoteMediaEngineClient.ConnectionState)
            ' The kind on which an auto-restart's Go stops the host's fallback list, and the state it reads.
            Assert.Equal(Engine.PlayerTypeEnum.MediaList, playoutEngine.PlayersType)
            Assert.True(playoutEngine.RemoteMediaEngineClient.FallbackMediaListIsRunning)
            Assert.True((Await playoutEngine.RemoteMediaEngineClient.SetNowPlayingAsync("[]")).Result)

            Assert.Equal(4, playoutEngine.MediaPlayers.Players.Count)
            Assert.IsType(Of MediaPlayerRemote)(playoutEngine.MediaPlayers.Players(1))
            Assert.Equal(PlayerStatus.eCued, playoutEngine.MediaPlayers.Players(1).State.Status)
            Assert.Equal(3, playoutEngine.MediaPlayers.Players(1).State.MediaItem.MediaId)

            Await PlayTwoItemLogAsync(playoutEngine)
            Assert.Equal(100.0F, hostEngine.MediaPlayers.Players(3).CurrentVolume)
            ' The FADETO and MUTE commands reach the host's player.
            Assert.True(Await playoutEngine.MediaPlayers.Players(2).FadeToAsync(TimeSpan.Zero, TimeSpan.FromMilliseconds(50), 40, MediaPlayerState.VolumeChangeReasonEnum.User))
            Assert.True(Await playoutEngine.MediaPlayers.Players(2).MuteOutputAsync(TimeSpan.Zero))
            Assert.True(Await WaitForAsync(Function() hostEngine.MediaPlayers.Players(2).CurrentVolume = 40 AndAlso hostEngine.MediaPlayers.Players(2).OutputVolume = 0))
            Assert.False(Await playoutEngine.MediaPlayers.Players(4).PauseAsync(ActionSource.eUser))
            Await playoutEngine.RemoteMediaEngineClient.RetrievePlayLogsAsync()
            Assert.Contains(playoutEngine.GetPlayLogs(False), Function(log) log.MediaId = 7)

            ' The host asks about an ended item: a hand-played voice track that the program keeps paused stays in the host's player.
            AddHandler playoutEngine.PreviewActionEvent,
                Sub(sender, player, e)
                    If e.Action <> MediaPlayerState.PlayerEventArgs.ActionEnum.Ended OrElse e.MediaItem.ItemType <> MediaItemTypes.VoiceByTracking Then Return
                    e.Handled = True
                    player.PauseAsync(ActionSource.None)
                End Sub
            Assert.True(Await playoutEngine.MediaPlayers.Players(4).PlayItemAsync(New MediaItem With {.MediaId = 9, .Duration = TimeSpan.FromMilliseconds(300), .ItemType = MediaItemTypes.VoiceByTracking}, Nothing))
            Assert.True(Await WaitForAsync(Function() hostEngine.MediaPlayers.Players(4).State.Status = PlayerStatus.ePaused))
            Assert.Equal(9, hostEngine.MediaPlayers.Players(4).State.MediaItem.MediaId)
        Finally
            callers.ForEach(Sub(caller) caller.Dispose())
            callbackServer.ShutdownAsync()
            playoutEngine.TerminatePlayersAsync().Wait()
            hostEngine.TerminatePlayersAsync().Wait()
            server.ShutdownAsync().Wait()
        End Try
    End Function

    <Fact>
    Public Async Function PlayoutDrivesTheHostsPlayersOverSignalR() As Task
        Dim hostEngine As New Engine
        Assert.True(hostEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Host, "RemoteEngineTest", "", True))
        Assert.True((Await hostEngine.CreatePlayersAsync(Engine.PlayerTypeEnum.eStandard, True)).Result)
        Assert.True(Await hostEngine.MediaPlayers.Players(1).CueItemAsync(New MediaItem With {.MediaId = 3, .Duration = TimeSpan.FromSeconds(20)}, Nothing))
        ' The host's player callers, as the hub's MediaEngineStartEvents makes them (it finds the engine through My.Application: WPF).
        For Each player In hostEngine.MediaPlayers.Players.Values
            WebServiceHost.MediaPlayerHostCache(player.Reference) = New MediaPlayerHost(Of EngineHostManager)(-1, player)
        Next
        Dim port = FreePort()
        Dim playoutEngine As New Engine With {.RemoteEngineType = MediaEngineRemote.EngineTypeEnum.SignalR, .RemoteEngineAddress = $"127.0.0.1:{port}"}
        Using webApp = Microsoft.Owin.Hosting.WebApp.Start(Of StartupWebApp)($"http://127.0.0.1:{port}/{SharedFn.MediaEngineHostServiceBasePath}/")
            Try
                Assert.True(playoutEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Playout, "RemoteEngineTest", "", True))
                Assert.True((Await playoutEngine.CreatePlayersAsync(Engine.PlayerTypeEnum.Remote, True)).Result)
                ' ... and the groups it joins the client to.
                Dim connection = CType(GetType(MediaEngineRemote).GetField("_HubConnection", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(playoutEngine.RemoteMediaEngineClient), Microsoft.AspNet.SignalR.Client.HubConnection)
                For Each rapid In {False, True}
                    Await Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of EngineHostManager).Groups.Add(connection.ConnectionId, SharedFn.GetMediaEngineGroupName(-1, rapid))
                Next

                Assert.Equal(4, playoutEngine.MediaPlayers.Players.Count)
                Assert.Equal(PlayerStatus.eCued, playoutEngine.MediaPlayers.Players(1).State.Status)
                Await PlayTwoItemLogAsync(playoutEngine)
                Assert.Equal(100.0F, hostEngine.MediaPlayers.Players(3).CurrentVolume)
            Finally
                playoutEngine.TerminatePlayersAsync().Wait()
                For Each caller In WebServiceHost.MediaPlayerHostCache.Values
                    caller.Dispose()
                Next
                WebServiceHost.MediaPlayerHostCache.Clear()
            End Try
        End Using
    End Function

    Private Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    <Fact>
    Public Async Function NoHostFailsTheEngineStart() As Task
        Dim playoutEngine As New Engine With {.RemoteEngineType = MediaEngineRemote.EngineTypeEnum.Grpc, .RemoteEngineAddress = $"127.0.0.1:{FreePort()}"}
        Assert.True(playoutEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Playout, "RemoteEngineTest", "", True))
        Assert.False((Await playoutEngine.CreatePlayersAsync(Engine.PlayerTypeEnum.Remote, True)).Result)
        Assert.Null(playoutEngine.RemoteMediaEngineClient)
        Assert.Empty(playoutEngine.MediaPlayers.Players)
    End Function
End Class
