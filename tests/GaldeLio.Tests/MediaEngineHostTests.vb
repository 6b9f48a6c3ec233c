Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory
Imports GaldeLio.MyriadMediaEngineHost6
Imports GaldeLio.MyriadMediaEngineHost6.Connections
Imports GaldeLio.MyriadMediaEngineHost6.Connections.GrpcConnections
Imports GaldeLio.MyriadMediaEngineHost6.Connections.SignalR
Imports Grpc.Core
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.AspNet.SignalR.Client.Transports
Imports Newtonsoft.Json
Imports Engine = GaldeLio.MyriadMediaEngineCore6.MediaEngine
Imports EngineClient = GaldeLio.MyriadCoreGrpc6.MediaEngine.MediaEngineClient
Imports PlayerStatus = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.StatusEnum

''' <summary>
''' The media engine host's jobs: its players driven over gRPC, the fallback list, the hub over
''' SignalR, its settings file. The host's Application (WPF) can't load under Mono, so each test
''' joins the parts the way the start does.
''' </summary>
Public Class MediaEngineHostTests
    ''' <summary>
    ''' One item shared by the tests, as the JSON that the gRPC requests carry: media 7, three
    ''' minutes long, so 50% lands on 90 seconds.
    ''' </summary>
    Private Shared ReadOnly Song As String = JsonConvert.SerializeObject(New MediaItem With {.MediaId = 7, .Title = "Song", .Duration = TimeSpan.FromMinutes(3)})

    ''' <summary>
    ''' Builds an engine the way the host loads it: a Host-type profile, then standard players; each
    ''' step is asserted so a setup failure shows here rather than as an odd result later.
    ''' </summary>
    Private Shared Async Function CreateEngineAsync(profileName As String) As Task(Of Engine)
        Dim created As New Engine
        Assert.True(created.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Host, profileName, "", True))
        Assert.True((Await created.CreatePlayersAsync(Engine.PlayerTypeEnum.eStandard, True)).Result)
        Return created
    End Function

    ''' <summary>Serves the engine as the host's StartupListener does, on 127.0.0.1, and calls it.</summary>
    Private Shared Async Function WithGrpcClientAsync(work As Func(Of Engine, EngineClient, Task)) As Task
        Dim playerEngine = Await CreateEngineAsync("GrpcTest")
        Dim server As New Server(MediaEngCoreShared.GetGrpcOptions(MediaEngCoreShared.GetGrpcOptionsEnum.Standard))
        server.Services.Add(GaldeLio.MyriadCoreGrpc6.MediaEngine.BindService(New EngineHostManagerGrpc(playerEngine)))
        ' Port 0 lets the system choose a free port; Ports.Add returns the port actually bound,
        ' which the channel then uses.
        Dim port = server.Ports.Add(New ServerPort("127.0.0.1", 0, ServerCredentials.Insecure))
        server.Start()
        Dim channel As New Channel("127.0.0.1", port, ChannelCredentials.Insecure)
        Try
            Await work(playerEngine, New EngineClient(channel))
        Finally
            ' The client channel is closed and waited for before the server is asked to stop.
            channel.ShutdownAsync().Wait()
            ' Not awaited: under Mono the server's shutdown can take seconds to finish.
            server.ShutdownAsync()
        End Try
    End Function

    ''' <summary>
    ''' Binds a listener to port 0 only to learn a free port number, then releases it for the OWIN
    ''' web app to take.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' Polls up to 100 times at 50 ms, about five seconds, and returns quietly when time runs out,
    ''' so each caller asserts the condition itself afterwards.
    ''' </summary>
    Private Shared Async Function WaitForAsync(condition As Func(Of Boolean)) As Task
        For i = 1 To 100
            If condition() Then Return
            Await Task.Delay(50)
        Next
    End Function

    <Fact>
    Public Async Function GrpcClientCuesPlaysAndSetsTheVolumeOfAPlayer() As Task
        Await WithGrpcClientAsync(
            Async Function(playerEngine, client)
                ' The standard player set has four players here.
                Assert.Equal(4, (Await client.GetNumberPlayersAsync(New NoArgs)).Result)
                ' Player references start at 1 while the state list starts at 0, so player 2 is
                ' states(1) below.
                Assert.True((Await client.CueItemAsync(New PlayerItemRequest With {.PlayerReference = 2, .MediaItemJson = Song, .ItemParamsJson = "{}"})).Result)
                Assert.True((Await client.PlayAsync(New PlayerBasicRequest With {.PlayerReference = 2})).Result)
                Assert.True((Await client.SetCurrentVolumeAsync(New SetVolumeRequest With {.PlayerReference = 2, .NewVolume = 0.25})).Result)
                ' A short pause lets the playing player's position move past zero before the state
                ' is read.
                Await Task.Delay(100)

                Dim states = (Await client.GetPlayersStateAsync(New NoArgs)).PlayerStateJsons.Select(Function(j) JsonConvert.DeserializeObject(Of MediaPlayerSummaryState)(j)).ToList
                Assert.Equal(PlayerStatus.ePlaying, states(1).Status)
                Assert.Equal(7, states(1).MediaItem.MediaId)
                Assert.Equal(0.25F, states(1).CurrentVolume)
                Assert.True(states(1).Position > TimeSpan.Zero)
                Assert.Equal(PlayerStatus.eReady, states(0).Status)

                ' A reference beyond the four players is refused with an OutOfRange RpcException
                ' rather than a false Result.
                Dim wrongPlayer = Await Assert.ThrowsAsync(Of RpcException)(Function() client.PlayAsync(New PlayerBasicRequest With {.PlayerReference = 9}).ResponseAsync)
                Assert.Equal(StatusCode.OutOfRange, wrongPlayer.StatusCode)
            End Function)
    End Function

    <Fact>
    Public Async Function GrpcMuteOfPlayerZeroMutesEveryPlayer() As Task
        Await WithGrpcClientAsync(
            Async Function(playerEngine, client)
                ' Reference 0 addresses every player; the check waits 300 ms, past the 0.1 s
                ' DurationSeconds asked for, before reading each output volume.
                Assert.True((Await client.MuteAsync(New MuteRequest With {.PlayerReference = 0, .DurationSeconds = 0.1})).Result)
                Await Task.Delay(300)
                Assert.All(playerEngine.MediaPlayers.Players.Values, Sub(p) Assert.Equal(0F, p.OutputVolume))
            End Function)
    End Function

    <Fact>
    Public Async Function GrpcCueWithUnreadableItemAnswersWithTheErrorAndCuesNothing() As Task
        Await WithGrpcClientAsync(
            Async Function(playerEngine, client)
                ' Unreadable item JSON comes back as a false Result carrying the error text, not
                ' as an RpcException, and player 1 stays ready.
                Dim reply = Await client.CueItemAsync(New PlayerItemRequest With {.PlayerReference = 1, .MediaItemJson = "{not json", .ItemParamsJson = "{}"})
                Assert.False(reply.Result)
                Assert.StartsWith("processing the cue item request", reply.ExceptionMessage)
                Assert.Equal(PlayerStatus.eReady, playerEngine.MediaPlayers.Players(1).State.Status)
            End Function)
    End Function

    <Fact>
    Public Async Function GrpcSeeksTheCuedItemByPercentAndPosition() As Task
        Await WithGrpcClientAsync(
            Async Function(playerEngine, client)
                Await client.CueItemAsync(New PlayerItemRequest With {.PlayerReference = 3, .MediaItemJson = Song, .ItemParamsJson = "{}"})
                ' 50 percent of the three-minute item is 90 seconds.
                Assert.True((Await client.SeekPercentAsync(New SeekPositionPercentageRequest With {.PlayerReference = 3, .PositionPercentage = 50})).Result)
                Assert.Equal(TimeSpan.FromSeconds(90), playerEngine.MediaPlayers.Players(3).Position)
                ' 400 seconds lies past the 180-second item, so the seek fails and the earlier
                ' 90-second position stays.
                Assert.False((Await client.SeekPositionAsync(New SeekPositionRequest With {.PlayerReference = 3, .PositionSeconds = 400})).Result)
                Assert.Equal(TimeSpan.FromSeconds(90), playerEngine.MediaPlayers.Players(3).Position)
            End Function)
    End Function

    <Fact>
    Public Async Function GrpcPlayLogsHoldThePlayedItemUntilCleared() As Task
        Await WithGrpcClientAsync(
            Async Function(playerEngine, client)
                Await client.PlayItemAsync(New PlayerItemRequest With {.PlayerReference = 1, .MediaItemJson = Song, .ItemParamsJson = "{}"})
                ' While the item is still loaded nothing is logged yet; the entry appears only
                ' after the player is closed.
                Assert.Empty((Await client.GetPlayLogsAsync(New GetPlayLogsRequest)).PlayLogItemJsons)
                Await client.CloseAsync(New PlayerBasicRequest With {.PlayerReference = 1})
                ' ClearPlayLogCache returns the held entries and empties the cache, which the read
                ' after it checks.
                Dim logs = (Await client.GetPlayLogsAsync(New GetPlayLogsRequest With {.ClearPlayLogCache = True})).PlayLogItemJsons
                Assert.Equal(7, JsonConvert.DeserializeObject(Of PlayLogItem)(logs.Single).MediaId)
                Assert.Empty((Await client.GetPlayLogsAsync(New GetPlayLogsRequest)).PlayLogItemJsons)
            End Function)
    End Function

    <Fact>
    Public Async Function FallbackListStartsOnAnIdlePlayerWhenNoClientIsConnected() As Task
        Dim host As New MediaEngineServerHost
        Assert.True(host.LoadProfile("FallbackTest", True))
        Await host.MediaEngine.CreatePlayersAsync(Engine.PlayerTypeEnum.eStandard, True)
        host.FallbackMediaList.AddItem(New MediaListItem With {.MediaItem = New MediaItem With {.MediaId = 11, .Duration = TimeSpan.FromMinutes(1)}})

        ' With nothing playing and no client connected, the list starts on player 1.
        host.StartFallbackListPlaying()
        Dim player = host.MediaEngine.MediaPlayers.Players(1)
        Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePlaying)

        Assert.Equal(PlayerStatus.ePlaying, player.State.Status)
        ' The player's own MediaId reads -99 while its state carries the list item's id, 11.
        Assert.Equal(-99, player.MediaId)
        Assert.Equal(11, player.State.MediaItem.MediaId)
        Assert.True(host.MediaEngine.FallbackListIsRunning)
    End Function

    <Fact>
    Public Async Function FallbackListWaitsWhileAPlayerIsPlaying() As Task
        Dim host As New MediaEngineServerHost
        Assert.True(host.LoadProfile("FallbackBusyTest", True))
        Await host.MediaEngine.CreatePlayersAsync(Engine.PlayerTypeEnum.eStandard, True)
        ' Player 4 is busy with the song before the list is asked to start.
        Await host.MediaEngine.MediaPlayers.Players(4).PlayItemAsync(JsonConvert.DeserializeObject(Of MediaItem)(Song), Nothing)
        host.FallbackMediaList.AddItem(New MediaListItem With {.MediaItem = New MediaItem With {.MediaId = 11, .Duration = TimeSpan.FromMinutes(1)}})

        host.StartFallbackListPlaying()
        ' A fixed wait, since the expected result is that nothing changes.
        Await Task.Delay(1500)

        Assert.Equal(PlayerStatus.eReady, host.MediaEngine.MediaPlayers.Players(1).State.Status)
        Assert.False(host.MediaEngine.FallbackListIsRunning)
    End Function

    <Fact>
    Public Async Function SignalRClientCallsTheHubAndHearsTheFallbackState() As Task
        Dim port = FreePort()
        Dim host As New MediaEngineServerHost
        Assert.True(host.LoadProfile("SignalRTest", True))
        ' Hosts the web app on the free port under the service base path, as the host serves its
        ' hub.
        Using webApp = Microsoft.Owin.Hosting.WebApp.Start(Of StartupWebApp)($"http://127.0.0.1:{port}/{SharedFn.MediaEngineHostServiceBasePath}/")
            ' useDefaultUrl False keeps the URL as given instead of adding /signalr to it.
            Using connection As New HubConnection($"http://127.0.0.1:{port}/{SharedFn.MediaEngineHostServiceBasePath}/", useDefaultUrl:=False)
                Dim hub = connection.CreateHubProxy("EngineHostManager")
                Dim running As Boolean? = Nothing
                ' The handler is set before Start; the SignalR client only receives calls for hubs
                ' that have a handler when the connection starts.
                hub.On(Of Boolean)("FallbackMediaListRunningChanged", Sub(value) running = value)
                Await connection.Start(New LongPollingTransport)

                ' With this profile the encoders call returns an empty list.
                Dim encoders = Await hub.Invoke(Of GaldeLio.Common6.ObjectResult(Of List(Of String)))("GetMediaEngineEncodersStateAsync")
                Assert.Empty(encoders.Result)
                Assert.True((Await hub.Invoke(Of GaldeLio.Common6.BooleanResult)("MediaEngineStopEvents", False)).Result)

                ' The group MediaEngineStartEvents joins; that method reads My.Application, which needs WPF.
                Await Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of EngineHostManager).Groups.Add(connection.ConnectionId, SharedFn.GetMediaEngineGroupName(-1, False))
                ' Setting the flag must reach the client through the group just joined, raising
                ' FallbackMediaListRunningChanged with True.
                host.MediaEngine.FallbackListIsRunning = True
                ' running stays Nothing until the broadcast arrives, so the wait ends as soon as a
                ' value is heard.
                Await WaitForAsync(Function() running.HasValue)
                Assert.True(running)
            End Using
        End Using
    End Function

    <Fact>
    Public Sub SettingsFileGivesGuidAndLoggingLevelAndSavingKeepsTheGuid()
        ' A fresh profile name keeps this test's settings file apart from earlier runs.
        Dim profileName = "SettingsTest" & Guid.NewGuid.ToString("N")
        Dim folder = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Myriad6)
        Dim fileGuid = Guid.NewGuid
        Try
            Dim settings As New EngineHostSettings
            ' The first load prepares the profile, so its settings file name can be written to.
            Assert.True(settings.LoadProfile(profileName, True))
            ' A hand-written file holding only a GUID and a logging level, read back below.
            IO.File.WriteAllText(settings.GetSettingsFilename, $"<engineHostSettings><guid>{fileGuid}</guid><logging><level>eLL_Items</level></logging></engineHostSettings>")

            Assert.True(settings.LoadProfile(profileName, True))
            Assert.Equal(fileGuid, settings.Guid)
            Assert.Equal(MediaEngCoreShared.LoggingLevelEnum.eLL_Items, settings.LoggingLevel)

            settings.LoggingLevel = MediaEngCoreShared.LoggingLevelEnum.Information
            ' Saving after changing the level must keep the GUID read from the file, which a fresh
            ' instance confirms.
            Assert.True(settings.SaveProfile())
            Dim reloaded As New EngineHostSettings
            Assert.True(reloaded.LoadProfile(profileName, True))
            Assert.Equal(fileGuid, reloaded.Guid)
            Assert.Equal(MediaEngCoreShared.LoggingLevelEnum.Information, reloaded.LoggingLevel)
        Finally
            ' Deletes the folder above the profile's files folder, not just that folder itself.
            If IO.Directory.Exists(folder) Then IO.Directory.Delete(IO.Path.GetDirectoryName(folder), True)
        End Try
    End Sub
End Class
