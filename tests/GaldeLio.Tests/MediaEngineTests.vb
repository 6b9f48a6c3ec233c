Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.GrpcConnections
Imports Grpc.Core
Imports Newtonsoft.Json
Imports Action = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionEnum
Imports Engine = GaldeLio.MyriadMediaEngineCore6.MediaEngine
Imports PlayerStatus = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.StatusEnum

''' <summary>The engine's players: lists, pauses, fades, and their events passed on over gRPC.</summary>
Public Class MediaEngineTests
    ''' <summary>
    ''' Builds a fresh engine for each call, so tests never share players: it loads the "EngineTest"
    ''' host profile, creates the standard players and returns the player at key 1.
    ''' </summary>
    Friend Shared Async Function CreatePlayerAsync() As Task(Of MediaPlayerBase)
        Dim created As New Engine
        Assert.True(created.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Host, "EngineTest", "", True))
        Await created.CreatePlayersAsync(Engine.PlayerTypeEnum.eStandard, True)
        Return created.MediaPlayers.Players(1)
    End Function

    ''' <summary>
    ''' A pause entry carries no media item, so its mediaId is ignored; every other entry is a 200
    ''' ms item, which lets a list play through in well under a second.
    ''' </summary>
    Private Shared Function Entry(mediaId As Integer, Optional isPause As Boolean = False) As MediaListItem
        Return New MediaListItem With {.IsPause = isPause, .MediaItem = If(isPause, Nothing, New MediaItem With {.MediaId = mediaId, .Duration = TimeSpan.FromMilliseconds(200)})}
    End Function

    ''' <summary>
    ''' Polls every 20 ms, up to 100 times (about two seconds), and returns quietly on timeout, so
    ''' the asserts after each call are what fail when the condition never came true.
    ''' </summary>
    Private Shared Async Function WaitForAsync(condition As Func(Of Boolean)) As Task
        For i = 1 To 100
            If condition() Then Return
            Await Task.Delay(20)
        Next
    End Function

    <Fact>
    Public Async Function PlayerPlaysTheListOnStopsAtAPauseAndClosesAtItsEnd() As Task
        Dim player = Await CreatePlayerAsync()
        Dim actions As New List(Of Action)
        ' The lock guards the list because the player may raise its events on a thread other than
        ' the test's; the 60 ms sleep on the end actions checks that slow listeners neither
        ' reorder nor drop the actions.
        AddHandler player.ActionEvent, Sub(sender, e)
                                           SyncLock actions
                                               actions.Add(e.Action)
                                           End SyncLock
                                           ' The end's listeners take their time, as a host's call to the playout program does.
                                           If e.Action = Action.OnPlayEnded OrElse e.Action = Action.Complete OrElse e.Action = Action.Ended Then Threading.Thread.Sleep(60)
                                       End Sub
        ' Items 1 and 2 play back to back; the pause stops the list with item 3 cued, and a second
        ' Play plays item 3 to the list's end.
        Dim list As New MediaList With {.MediaId = 5}
        list.AddRange({Entry(1), Entry(2), Entry(0, True), Entry(3)})

        Assert.True(Await player.CueListAsync(list, Nothing))
        Assert.True(Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eNone))
        ' Item 3 becoming the player's item marks the pause; the player must then sit cued rather
        ' than play on.
        Await WaitForAsync(Function() player.State.MediaItem.MediaId = 3)
        Assert.Equal(PlayerStatus.eCued, player.State.Status)

        Assert.True(Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eNone))
        ' After the last item the list closes, leaving the player ready.
        Await WaitForAsync(Function() player.State.Status = PlayerStatus.eReady)
        Assert.Equal(PlayerStatus.eReady, player.State.Status)
        ' Only actions whose enum values do not exceed eClosed are compared, which keeps the end
        ' notifications out of this sequence: opened, cued, playing, item changed, playing, cued
        ' at the pause, playing item 3, closed.
        Assert.Equal({Action.eOpened, Action.eCued, Action.ePlaying, Action.eItemChanged, Action.ePlaying, Action.eCued, Action.ePlaying, Action.eClosed}, actions.Where(Function(a) a <= Action.eClosed).ToArray)
        ' Each end notification must be raised once, in this order, even though every listener
        ' call sleeps 60 ms.
        Assert.Equal({Action.OnPlayEnded, Action.Complete, Action.Ended}, actions.Where(Function(a) a = Action.OnPlayEnded OrElse a = Action.Complete OrElse a = Action.Ended).ToArray)
    End Function

    <Fact>
    Public Async Function AMediaListPlaysItsRelatedItemNextToPlayAndEndsAsTheList() As Task
        ' As MyriadMedia.ReadItem gives a list: its related ids, the index next to play, the related items read.
        Dim list As New MediaItem With {.MediaId = 50, .ContentType = MyriadCore6.MediaContentTypesEnum.MediaList, .RelatedMediaItems = New List(Of Integer) From {11, 12, 13}, .SelectedRelatedMediaItemIndex = 1,
                                        .RotationItems = {11, 12, 13}.Select(Function(id) Entry(id).MediaItem).ToList}
        ' With related ids {11, 12, 13} and selected index 1, resolving the list yields item 12.
        Assert.Equal(12, MediaEngCoreShared.ResolveActualMediaToPlay(list, Nothing, Nothing, Date.UtcNow, MediaEngCoreShared.ResolveActualMediaToPlayOptionsEnum.eNone).ItemToPlay.MediaItem.MediaId)

        ' The play-ended handler finds the played item among the list's related items to move the index on.
        Dim player = Await CreatePlayerAsync()
        ' Starts at -1 so the wait below holds until the handler has found the played id.
        Dim endedIndex = -1
        AddHandler player.ActionEvent, Sub(sender, e)
                                           ' The ended event reports the list with the Multiple
                                           ' content type; the player's MediaId is then the played
                                           ' item, 12, which sits at index 1 of the related ids.
                                           If e.Action = Action.OnPlayEnded AndAlso e.MediaItem.ContentType = MediaItem.ContentTypeEnum.Multiple Then endedIndex = e.MediaItem.RelatedMediaItems.IndexOf(player.MediaId)
                                       End Sub
        Assert.True(Await player.PlayItemAsync(list, Nothing))
        Assert.Equal(12, player.State.MediaItem.MediaId)
        Await WaitForAsync(Function() endedIndex >= 0)
        Assert.Equal(1, endedIndex)
    End Function

    <Fact>
    Public Async Function NextListItemPlaysAtOnceWhileTheItemPlaysOnOverItsFade() As Task
        Dim engine As New Engine
        Assert.True(engine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Host, "EngineTest", "", True))
        Await engine.CreatePlayersAsync(Engine.PlayerTypeEnum.eStandard, True)
        Dim player = engine.MediaPlayers.Players(1)
        Dim list As New MediaList With {.MediaId = 5}
        list.AddRange({1, 2}.Select(Function(id) New MediaListItem With {.MediaItem = New MediaItem With {.MediaId = id, .Duration = TimeSpan.FromMinutes(1)}}))
        Await player.CueListAsync(list, Nothing)
        Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eNone)

        ' Moving to the next item with a 300 ms fade returns at once with item 2 playing, while
        ' item 1 fades out alongside it.
        Assert.True(Await player.PlayNextListItemAsync(TimeSpan.FromMilliseconds(300)))
        Assert.Equal(2, player.State.MediaItem.MediaId)
        Assert.Equal(PlayerStatus.ePlaying, player.State.Status)
        ' Item 1's play log is only written once its fade ends, so right after the switch the log
        ' is still empty.
        Assert.Empty(engine.GetPlayLogs(False))
        Await WaitForAsync(Function() engine.GetPlayLogs(False).Any)
        Dim faded = engine.GetPlayLogs(False).Single
        Assert.Equal(1, faded.MediaId)
        ' Item 1 was cut soon after it started, so its played time is short, yet it includes the
        ' 300 ms fade; the range allows for timing jitter.
        Assert.InRange(faded.PlayedDuration, TimeSpan.FromMilliseconds(200), TimeSpan.FromSeconds(2))
    End Function

    <Fact>
    Public Sub StationEngineReadsTheSettingsFileOfItsSuffix()
        ' A GUID in "N" format makes the profile name unique, so no earlier run's settings files
        ' are read.
        Dim profileName = "SuffixTest" & Guid.NewGuid.ToString("N")
        Dim folder = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Myriad6)
        Try
            ' As the media engine settings window loads and saves a station's settings.
            Dim stationSettings As New MediaEngineSettings
            ' Settings saved under the "Main-S007" suffix hold six players.
            Assert.True(stationSettings.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Playout, profileName, "Main-S007", True))
            stationSettings.NumberPlayers = 6
            Assert.True(stationSettings.SaveProfile())

            Dim stationEngine As New Engine
            Assert.True(stationEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Playout, profileName, "Main-S007", True))
            Assert.Equal(6, stationEngine.Settings.NumberPlayers)
            Dim profileEngine As New Engine
            ' Loading the same profile without the suffix yields 4 players, not the 6 saved above,
            ' so each suffix reads its own settings file.
            Assert.True(profileEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Playout, profileName, "", True))
            Assert.Equal(4, profileEngine.Settings.NumberPlayers)
        Finally
            ' Deletes the parent of the local files folder, recursively, and only when the folder
            ' was created.
            If IO.Directory.Exists(folder) Then IO.Directory.Delete(IO.Path.GetDirectoryName(folder), True)
        End Try
    End Sub

    <Fact>
    Public Async Function FadeToMovesTheVolumeAndFadeClosesThePlayer() As Task
        Dim player = Await CreatePlayerAsync()
        Await player.PlayItemAsync(New MediaItem With {.MediaId = 1, .Duration = TimeSpan.FromMinutes(1)}, Nothing)

        ' The fade commands start a fade at the item's position now (its played time).
        Assert.True(Await player.SeekPositionAsync(TimeSpan.FromSeconds(30), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eUser))
        ' Starting the fade at the played time makes it begin at once, moving the volume to 0.5
        ' over 100 ms.
        Assert.True(Await player.FadeToAsync(player.State.PlayedTimeActual, TimeSpan.FromMilliseconds(100), 0.5F, MediaPlayerState.VolumeChangeReasonEnum.eFade))
        Await WaitForAsync(Function() player.CurrentVolume = 0.5F)
        Assert.Equal(0.5F, player.CurrentVolume)

        ' The True argument makes this fade close the player once the volume reaches zero, so the
        ' wait ends when the player is ready again.
        Assert.True(Await player.FadeAsync(player.State.PlayedTimeActual, TimeSpan.FromMilliseconds(100), True, MediaPlayerState.VolumeChangeReasonEnum.eFade))
        Await WaitForAsync(Function() player.State.Status = PlayerStatus.eReady)
        Assert.Equal(0F, player.CurrentVolume)
        Assert.Equal(PlayerStatus.eReady, player.State.Status)
    End Function

    <Fact>
    Public Async Function PositionNotificationsAndVolumeChangesHappenWhenThePositionPassesThem() As Task
        Dim player = Await CreatePlayerAsync()
        Dim notified As New List(Of String)
        AddHandler player.PositionNotificationEvent, Sub(sender, n) notified.Add(n.UserData)
        Await player.CueItemAsync(New MediaItem With {.MediaId = 1, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        ' The notifications fall at 100 ms and 30 s, and the volume change at 150 ms; waiting for
        ' the volume change therefore passes only the first notification.
        Await player.AddPositionNotificationAsync(New SmoothStream6.AudioPlayer.PositionNotification With {.Reference = 1, .Position = TimeSpan.FromMilliseconds(100), .UserData = "intro"})
        Await player.AddPositionNotificationAsync(New SmoothStream6.AudioPlayer.PositionNotification With {.Reference = 2, .Position = TimeSpan.FromSeconds(30), .UserData = "later"})
        Await player.AddOrUpdateVolumeChangeAsync(New VolumeChange With {.Reference = 1, .Position = TimeSpan.FromMilliseconds(150), .Volume = 0.3F})

        Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eNone)
        Await WaitForAsync(Function() player.CurrentVolume = 0.3F)

        ' "later" sits 30 s into the item, well beyond the wait, so it must not have fired.
        Assert.Equal({"intro"}, notified.ToArray)
        Assert.Equal(0.3F, player.CurrentVolume)
    End Function

    <Fact>
    Public Sub TheProfilesRecordersAreMadeAndARecordingEndsAsAnItemToSave()
        ' These settings give two recorder devices, as the count checked below shows.
        Dim created As New Engine With {.Settings = New MediaEngineSettings(4, 2)}
        Assert.True(created.CreateRecorders(True))
        Assert.Equal(2, created.MediaRecorders.NumberDevices)
        Dim stopped As MediaRecorderAudio.RecorderEventArgs = Nothing
        AddHandler created.RecorderActionEvent, Sub(sender, device, e) stopped = e
        ' Takes the first free audio device; once it records, the next free device is the one at
        ' index 2.
        Dim recorder = CType(created.MediaRecorders.Devices(created.MediaRecorders.GetAvailableDeviceIndex(GaldeLio.MyriadCore6.MediaContentTypesEnum.Audio)), MediaRecorderAudio)
        Dim changed As String = Nothing
        AddHandler recorder.PropertyChanged, Sub(sender, e) changed = e.PropertyName
        Assert.True(recorder.RequestRecordItem(New MediaRecorderAudio.RequestRecordItemParams, MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command))
        ' A record request must raise a property change for Status.
        Assert.Equal("Status", changed)
        Assert.Equal(2, created.MediaRecorders.GetAvailableDeviceIndex(GaldeLio.MyriadCore6.MediaContentTypesEnum.Audio))
        ' Closing and saving raises the Recorded action, carrying an item titled "Recording".
        Assert.True(recorder.CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command))
        Assert.Equal(MediaRecorderAudio.RecorderEventArgs.ActionEnum.Recorded, stopped.Action)
        Assert.Equal("Recording", stopped.MediaItem.ItemTitle)
    End Sub

    ''' <summary>Records what the engine host calls back, as a playout client's callback service would.</summary>
    Private Class CallbackRecorder
        Inherits MediaEngineCallback.MediaEngineCallbackBase

        ''' <summary>
        ''' A concurrent queue because the gRPC server enqueues on its own threads while the test
        ''' reads the queue.
        ''' </summary>
        Public ReadOnly Actions As New Concurrent.ConcurrentQueue(Of ActionRequest)

        ''' <summary>
        ''' Records each request and answers True, so the host sees each callback succeed.
        ''' </summary>
        Public Overrides Function Action(request As ActionRequest, context As ServerCallContext) As Task(Of GBooleanResult)
            Actions.Enqueue(request)
            Return Task.FromResult(New GBooleanResult With {.Result = True})
        End Function
    End Class

    <Fact>
    Public Async Function PlayerHostPassesThePlayersActionsToTheCallbackClient() As Task
        Dim player = Await CreatePlayerAsync()
        Dim recorder As New CallbackRecorder
        Dim server As New Server
        server.Services.Add(MediaEngineCallback.BindService(recorder))
        ' Port 0 lets the system choose a free port; Ports.Add returns the one bound, and the
        ' channel connects to it.
        Dim port = server.Ports.Add(New ServerPort("127.0.0.1", 0, ServerCredentials.Insecure))
        server.Start()
        Dim channel As New Channel("127.0.0.1", port, ChannelCredentials.Insecure)
        Dim client As New MediaEngineCallback.MediaEngineCallbackClient(channel)
        ' The host forwards the player's actions through the client returned by this handler; the
        ' Using block disposes of the host before the channel and server shut down.
        Using host As New MediaPlayerHostGrpc(-1, player, True) With {.GetGrpcCallbackClientHandler = Function() client}
            Await player.CueItemAsync(New MediaItem With {.MediaId = 8, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
            ' Cueing raises at least two actions, the cue being the last.
            Await WaitForAsync(Function() recorder.Actions.Count >= 2)
        End Using
        channel.ShutdownAsync().Wait()
        server.ShutdownAsync()

        Dim cued = recorder.Actions.Last
        Assert.Equal(1, cued.PlayerReference)
        ' The event arguments travel as JSON, so they are read back with Newtonsoft to check the
        ' action and item id.
        Dim args = JsonConvert.DeserializeObject(Of MediaPlayerState.PlayerEventArgs)(cued.PlayerEventArgsJson)
        Assert.Equal(Action.eCued, args.Action)
        Assert.Equal(8, args.MediaItem.MediaId)
    End Function
End Class
