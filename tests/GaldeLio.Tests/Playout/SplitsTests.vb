Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports PlayerStatus = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.StatusEnum

''' <summary>A station's split manager, its split controller and the split station's own player.</summary>
Public Class SplitsTests
    ''' <summary>
    ''' Fixed UTC time shared by the break, its items and every play, cue and notification below;
    ''' breaks are looked up by this time.
    ''' </summary>
    Private Shared ReadOnly BreakUtc As New Date(2026, 12, 15, 10, 15, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' Creates the engine's standard players, builds a split player that uses the station id for
    ''' both id arguments, starts it, and loads one break holding a single one-minute advert with
    ''' media id 12.
    ''' </summary>
    Private Shared Async Function NewPlayerAsync(engine As MediaEngine, stationId As Integer, splitBreaks As Boolean?) As Task(Of LocalSplitPlayer)
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        Dim player As New LocalSplitPlayer(Nothing, stationId, stationId, engine, New StationSettings.SplitSettingsClass, splitBreaks, Nothing)
        ' Startup is asserted so later failures cannot come from a player that never started.
        Assert.True((Await player.StartupAsync(True)).Result)
        Dim advert As New LogItem With {.MediaItem = New MediaItem With {.MediaId = 12, .FileName = "12.wav", .Duration = TimeSpan.FromMinutes(1)}, .ReferenceDateTimeUtc = BreakUtc}
        player.SetAdvertBreaks({New AdvertBreak With {.ReferenceDateTimeUtc = BreakUtc, .Items = {advert}.ToList}})
        Return player
    End Function

    <Fact>
    Public Async Function BreakActionsOfTheManagerPlayAndDumpTheBreakOnTheSplitPlayersEngine() As Task
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        Dim player = Await NewPlayerAsync(engine, 71, True)
        ' The test watches this engine player's state to see what the split player actually plays.
        Dim enginePlayer = engine.MediaPlayers.Players(1)
        ' Managers are fetched by name and station, so each test uses its own name and station to
        ' keep them apart.
        Dim manager = SplitManagers.GetOrCreateManager(Nothing, "split-play", 71)
        Assert.True(manager.AddSplit(player))
        ' The player's break start and end reach the station through its split manager.
        Dim notices As New List(Of SplitBreakNotificationEventArgs)
        AddHandler manager.SplitBreakNotification, Sub(sender, e) notices.Add(e)
        ' A second add of the same player returns False, so a player is registered with a manager
        ' at most once.
        Assert.False(manager.AddSplit(player))

        Assert.True(Await manager.PlaySplitBreakAsync(BreakUtc, 0))
        ' The engine player starts asynchronously, hence polling instead of reading its state at
        ' once.
        Assert.True(Await WaitForAsync(Function() enginePlayer.State.Status = PlayerStatus.ePlaying))
        Assert.Equal(12, enginePlayer.State.MediaItem.MediaId)
        Assert.Equal(BreakUtc, player.CurrentAdvertBreakDateTimeUtc)

        ' Dumping raises the start and end notices in that order, stops the engine player and
        ' resets the current break to Date.MinValue, which stands for no break.
        Assert.True(Await manager.DumpAllSplitBreaksAsync())
        Assert.True(Await WaitForAsync(Function() notices.Count = 2))
        Assert.Equal("OutgoingBreakStart OutgoingBreakEnd", String.Join(" ", notices.Select(Function(n) n.NotificationType)))
        Assert.NotEqual(PlayerStatus.ePlaying, enginePlayer.State.Status)
        Assert.Equal(Date.MinValue, player.CurrentAdvertBreakDateTimeUtc)

        ' A break that plays to its end is reported ended, as a dumped one is.
        Dim shortAdvert As New LogItem With {.MediaItem = New MediaItem With {.MediaId = 13, .FileName = "13.wav", .Duration = TimeSpan.FromSeconds(1)}, .ReferenceDateTimeUtc = BreakUtc}
        ' Replaces the break with a one-second advert at the same time so it ends on its own
        ' within the polling wait.
        player.SetAdvertBreaks({New AdvertBreak With {.ReferenceDateTimeUtc = BreakUtc, .Items = {shortAdvert}.ToList}})
        Assert.True(Await manager.PlaySplitBreakAsync(BreakUtc, 0))
        ' Four notices: the two from the dumped break plus this break's start and end.
        Assert.True(Await WaitForAsync(Function() notices.Count = 4))
        Assert.Equal(Date.MinValue, player.CurrentAdvertBreakDateTimeUtc)

        ' A break the player doesn't know plays nothing.
        Assert.False(Await player.PlayBreakAsync(BreakUtc.AddHours(1)))
        ' With the player removed the manager has nothing to play the break on, so the same call
        ' that succeeded now returns False.
        manager.RemoveSplit(player)
        Assert.False(Await manager.PlaySplitBreakAsync(BreakUtc, 0))
    End Function

    ''' <summary>
    ''' Passing Nothing for the split-breaks flag leaves the player unable to cue or play the loaded
    ''' break, and no current break is recorded.
    ''' </summary>
    <Fact>
    Public Async Function WithoutSplitBreaksInTheEnablerCodeThePlayerPlaysNoBreak() As Task
        Dim player = Await NewPlayerAsync(New MediaEngine With {.Settings = New MediaEngineSettings}, 72, Nothing)
        Assert.False(Await player.CueBreakAsync(BreakUtc))
        Assert.False(Await player.PlayBreakAsync(BreakUtc))
        Assert.Equal(Date.MinValue, player.CurrentAdvertBreakDateTimeUtc)
    End Function

    <Fact>
    Public Async Function TheControllerTakesTheConnectionAndTheOutgoingBreakIsTheCurrentOne() As Task
        ' A name and station distinct from the first test give this test a manager of its own.
        Dim manager = DirectCast(SplitManagers.GetOrCreateManager(Nothing, "split-control", 73), SplitManager)
        Dim statuses As New List(Of IMyriadConnection.StatusEnum)
        AddHandler manager.ConnectionStatusChangedEvent, Sub(sender, status) statuses.Add(status)

        ' Only the connection id stored in the controller information counts as the controller.
        manager.SplitController = New ISplitManager.ControllerInformation("connection-1", New ISplitManager.SplitsRegisterInformation)
        Assert.True(manager.IsConnectionController("connection-1"))
        Assert.False(manager.IsConnectionController("connection-2"))
        ' Requesting and then releasing the connection raises the status event twice, Connected
        ' then Disconnected, in that order.
        Assert.True(manager.RequestConnection(True))
        Assert.True(manager.IsConnected)
        Await manager.ReleaseConnectionAsync(OnAirControl.ReleaseReasonEnum.ClientDisconnect)
        Assert.False(manager.IsConnected)
        Assert.Equal("Connected Disconnected", String.Join(" ", statuses))

        ' An outgoing break start makes its time the current break; an end clears it only when its
        ' time matches.
        manager.TriggerSplitBreakNotificationEvent(New SplitBreakNotificationEventArgs(ISplitManager.NotificationTypeEnum.OutgoingBreakStart, BreakUtc))
        Assert.Equal(BreakUtc, manager.GetCurrentBreak)
        ' The end of another break leaves the current one.
        manager.TriggerSplitBreakNotificationEvent(New SplitBreakNotificationEventArgs(ISplitManager.NotificationTypeEnum.OutgoingBreakEnd, BreakUtc.AddHours(1)))
        Assert.Equal(BreakUtc, manager.GetCurrentBreak)
        manager.TriggerSplitBreakNotificationEvent(New SplitBreakNotificationEventArgs(ISplitManager.NotificationTypeEnum.OutgoingBreakEnd, BreakUtc))
        Assert.Equal(Date.MinValue, manager.GetCurrentBreak)
    End Function
End Class
