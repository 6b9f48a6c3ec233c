Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports QaeMode = GaldeLio.MyriadDatabaseCore6.DbCoreShared.QaeModeEnum

''' <summary>A station's audio engine as the program creates it, on an engine whose players nothing is heard from.</summary>
Public Class AudioEngineTests
    ''' <summary>An engine whose first player plays an item of the given length; no database is open, so the log holds nothing.</summary>
    Private Shared Async Function CreateEngineAsync(length As TimeSpan) As Task(Of QnxtAudioEngine)
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        Assert.True(Await engine.MediaPlayers.Players(1).PlayItemAsync(New MediaItem With {.MediaId = 7, .Title = "Seven", .Duration = length}, Nothing))
        Return New QnxtAudioEngine(New MyriadDatabase(), engine, Nothing, Nothing, Nothing, Nothing) With {.StationId = 1}
    End Function

    Private Shared Function AutoAfterPlayer(reference As Integer) As IQae.ChangeModeParams
        Return New IQae.ChangeModeParams With {.NewMode = QaeMode.Auto, .StartAfterItemInPlayer = reference, .Reason = IQae.ChangeModeReasonEnum.Command, .SilentMode = True}
    End Function

    <Fact>
    Public Async Function AutoFollowsThePlayersItemAndCompletesItWhenThePlayerCloses() As Task
        Dim qae = Await CreateEngineAsync(TimeSpan.FromMilliseconds(800))
        Dim modes As New List(Of QaeMode), completed As New List(Of String), positions As Integer
        AddHandler qae.ModeChangedEvent, Sub(sender, e) modes.Add(e.NewMode)
        AddHandler qae.ItemCompletedEvent, Sub(sender, e) completed.Add(e.Item.ToString())
        AddHandler qae.CurrentItemPositionChanged, Sub(sender, e) positions += 1

        Assert.True(Await qae.ChangeModeAsync(AutoAfterPlayer(1)))
        Assert.True(qae.QaeState.IsRunning)
        Assert.Equal({QaeMode.Auto}, modes.ToArray())
        Assert.Equal("Seven", qae.ActiveItems.GetItem(0)?.ToString())
        ' What plays now reaches the station's now playing items, which the connections send.
        Connections.MyriadConnectionBase.CheckAddStation(1)
        Await qae.UpdateNowPlayingInformationAsync(True, False, QnxtAudioEngine.UpdateReasonEnum.ItemComplete)
        Assert.Same(qae.ActiveItems.GetItem(0).LogItem, Connections.MyriadConnectionBase.GetStationCurrentInfo(1).GetCurrentOcpLogItems(False).FirstOrDefault())

        Assert.True(Await WaitForAsync(Function() completed.Count = 1))
        Assert.Equal("Seven", completed(0))
        Assert.True(positions > 0)
        Assert.Equal(0, qae.ActiveItems.ItemsCount)
        ' Nothing waits in the log, so Go has nothing to start.
        Assert.False(Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Command))
    End Function

    <Fact>
    Public Async Function DumpClosesThePlayingItemAndStopLetsTheLogGo() As Task
        Dim qae = Await CreateEngineAsync(TimeSpan.FromMinutes(5))
        Dim player = qae.MediaEngine.MediaPlayers.Players(1)
        Assert.True(Await qae.ChangeModeAsync(AutoAfterPlayer(1)))

        ' The player's own item has no chain type, so its chain can't be toggled.
        Assert.False(Await qae.ToggleItemChainTypeAsync(qae.ActiveItems.GetItem(0)))
        Assert.False(Await qae.DumpItemAsync(1, QaeBase.DumpTypeEnum.Normal, True))
        Assert.True(Await qae.DumpItemAsync(0, QaeBase.DumpTypeEnum.Normal, True))
        Assert.Equal(MediaPlayerState.StatusEnum.eReady, player.State.Status)
        Assert.Equal(0, qae.ActiveItems.ItemsCount)

        Assert.True(Await qae.ChangeModeAsync(New IQae.ChangeModeParams With {.NewMode = QaeMode.Stop, .SilentMode = True}))
        Assert.False(qae.QaeState.IsRunning)
        Assert.False(Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Command))
    End Function

    ''' <summary>A station's log kept in memory in place of the database's table.</summary>
    Private Class MemoryLog
        Inherits MyriadLog

        Public ReadOnly Items As New List(Of LogItem)

        Public Sub New()
            MyBase.New(New MyriadDatabase(), 1, New StationSettings)
        End Sub

        Public Overrides Function ReadItems(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItemAdditionalInfoEnum, titleFilter As String, silentMode As Boolean) As LogItems
            Dim place = Function(s As LogItemSequence) s.SequenceBase * 2147483648L + s.SequenceIndex
            Dim result As New LogItems
            SyncLock Items
                result.AddItems(Items.Where(Function(i) i.ItemSequence.SequenceIndex > 0 AndAlso place(i.ItemSequence) >= place(startSequence) AndAlso place(i.ItemSequence) <= place(endSequence)).OrderBy(Function(i) place(i.ItemSequence)).ToList())
            End SyncLock
            Return result
        End Function

        Public Overrides Function ReadItemSequence(reference As Integer) As LogItemSequence
            SyncLock Items
                Return If(Items.FirstOrDefault(Function(i) i.Reference = reference)?.ItemSequence, New LogItemSequence)
            End SyncLock
        End Function

        Public Sub Add(index As Integer, title As String, length As TimeSpan, Optional extroStart As TimeSpan = Nothing, Optional reference As Integer = 0)
            Dim media = If(length = TimeSpan.Zero, Nothing, New MediaItem With {.MediaId = index, .Title = title, .Duration = length, .Extro = New MediaTiming(extroStart, length)})
            SyncLock Items
                Items.Add(New LogItem With {.ItemTitle = title, .MediaItem = media, .ItemSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow), index, If(reference > 0, reference, 100 + index))})
            End SyncLock
        End Sub

        ''' <summary>Puts an item in at the index, moving the items from there on, as the log's inserts do.</summary>
        Public Sub Insert(index As Integer, reference As Integer, title As String, length As TimeSpan)
            SyncLock Items
                For Each item In Items.Where(Function(i) i.ItemSequence.SequenceIndex >= index)
                    item.ItemSequence = New LogItemSequence(item.ItemSequence.SequenceBase, item.ItemSequence.SequenceIndex + 1, item.Reference)
                Next
                Add(index, title, length, reference:=reference)
            End SyncLock
        End Sub
    End Class

    Private Shared Async Function CreateLogEngineAsync(log As MemoryLog) As Task(Of QnxtAudioEngine)
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        Return New QnxtAudioEngine(log.Database, engine, Nothing, Nothing, Nothing, Nothing) With {.StationId = 1, .FullLog = log}
    End Function

    <Fact>
    Public Async Function TheLogPlaysInOrderSeguesPastAnItemWithoutMediaReadsItemsAddedLaterAndStandbyLetsItGoOnLater() As Task
        Dim log As New MemoryLog
        log.Add(1, "One", TimeSpan.FromMilliseconds(1500), TimeSpan.FromMilliseconds(300))
        log.Add(2, "No media", TimeSpan.Zero)
        log.Add(3, "Three", TimeSpan.FromMilliseconds(400))
        Dim qae = Await CreateLogEngineAsync(log)
        Dim events As New Concurrent.ConcurrentQueue(Of String)
        AddHandler qae.ActiveItemPromotedEvent, Sub(sender, e) events.Enqueue($"start {e.Item} {e.Item.Player.LogReference}")
        AddHandler qae.ItemCompletedEvent, Sub(sender, e) events.Enqueue($"end {e.Item}")

        ' The log view highlights the item due as it opens: Auto starts the log there.
        qae.LastHighlightedLogItemSequence = log.ReadItemSequence(101)
        Assert.True(Await qae.ToggleModeAsync())
        Assert.True(Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Command))
        Assert.True(Await WaitForAsync(Function() events.Count = 5))
        ' The extro of One starts the item without media, which ends at once, and Three with it.
        Assert.Equal({"start One 101", "end No media", "start Three 103", "end Three", "end One"}, events.ToArray())

        ' The log ran dry; an item added to it after that plays on Go, and is the station's now playing item.
        log.Add(4, "Four", TimeSpan.FromMinutes(5))
        Connections.MyriadConnectionBase.CheckAddStation(1)
        Assert.True(Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Command))
        Assert.Equal("start Four 104", events.Last())
        Assert.Equal("Four", Connections.MyriadConnectionBase.GetStationCurrentInfo(1).GetCurrentOcpLogItems(False).FirstOrDefault()?.ItemTitle)

        ' Standby lets the log go: the engine no longer runs and what plays plays out.
        Assert.True(Await qae.ChangeModeAsync(New IQae.ChangeModeParams With {.NewMode = QaeMode.Standby, .SilentMode = True}))
        Assert.False(qae.QaeState.IsRunning)
        Assert.True(qae.MediaEngine.MediaPlayers.Players.Values.Any(Function(p) p.State.IsPlaying AndAlso p.LogReference = 104))

        ' Auto again goes on after the item that played last, not at the top of the hour.
        log.Add(5, "Five", TimeSpan.FromMinutes(5))
        Assert.True(Await qae.ToggleModeAsync())
        Assert.True(Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Command))
        Assert.Equal("start Five 105", events.Last())
        ' So does Auto from the main item, as the REST and SignalR mode changes give it: the main item
        ' still playing leads the log, which follows when it ends.
        log.Add(6, "Six", TimeSpan.FromMinutes(5))
        Assert.True(Await qae.ChangeModeAsync(New IQae.ChangeModeParams With {.NewMode = QaeMode.Standby, .SilentMode = True}))
        Assert.True(Await qae.ChangeModeAsync(qae.QaeState.MainItemSequence, QaeMode.Auto, IQae.ChangeModeReasonEnum.Api, True, False, True))
        Assert.True(Await qae.MediaEngine.MediaPlayers.Players.Values.First(Function(p) p.State.IsPlaying AndAlso p.LogReference = 105).CloseAsync())
        Assert.True(Await WaitForAsync(Function() events.Last() = "start Six 106"))
    End Function

    <Fact>
    Public Async Function ItemsInsertedWhileTheLogPlaysPlayOnceInTheLogsOrder() As Task
        Dim log As New MemoryLog
        log.Add(1, "One", TimeSpan.FromMilliseconds(2500), TimeSpan.FromMilliseconds(300))
        log.Add(2, "Two", TimeSpan.FromMilliseconds(300))
        log.Add(3, "Three", TimeSpan.FromMilliseconds(300))
        Dim qae = Await CreateLogEngineAsync(log)
        Dim started As New Concurrent.ConcurrentQueue(Of String)
        AddHandler qae.ActiveItemPromotedEvent, Sub(sender, e) started.Enqueue(e.Item.ToString())
        AddHandler qae.ItemCompletedEvent, Sub(sender, e) If e.Item.ToString() = "One" Then started.Enqueue("end One")
        Assert.True(Await qae.ChangeModeAsync(New IQae.ChangeModeParams With {.NewMode = QaeMode.Auto, .SilentMode = True}))
        Assert.True(Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Command))

        ' While One plays, an item goes in after it, where the REST "play next" puts it, and one before Three.
        log.Insert(qae.QaeState.MainItemSequence.SequenceIndex + 1, 110, "Next", TimeSpan.FromMilliseconds(300))
        log.Insert(log.ReadItemSequence(103).SequenceIndex, 111, "X", TimeSpan.FromMilliseconds(300))
        ' From One's extro each item starts as the one before ends, while One plays out.
        Assert.True(Await WaitForAsync(Function() started.Count = 6 AndAlso qae.ActiveItems.ItemsCount = 0))
        Assert.Equal({"One", "Next", "Two", "X", "Three", "end One"}, started.ToArray())

        ' An item put in before the item that leads the log, after Standby and Auto or an auto-restart,
        ' is not played, nor is the leading item again: Go starts the item after it.
        For index = 6 To 8
            log.Add(index, "Item" & index, TimeSpan.FromMinutes(5))
        Next
        Assert.True(Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Command))
        Assert.True(Await qae.ChangeModeAsync(New IQae.ChangeModeParams With {.NewMode = QaeMode.Standby, .SilentMode = True}))
        Assert.True(Await qae.ToggleModeAsync())
        log.Insert(log.ReadItemSequence(106).SequenceIndex, 112, "B", TimeSpan.FromMinutes(5))
        Assert.True(Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Command))
        ' The auto-restart: a new engine starts after the item still playing, as LogStartAsync gives it.
        Assert.True(Await qae.ChangeModeAsync(New IQae.ChangeModeParams With {.NewMode = QaeMode.Standby, .SilentMode = True}))
        Dim restarted = New QnxtAudioEngine(log.Database, qae.MediaEngine, Nothing, Nothing, Nothing, Nothing) With {.StationId = 1, .FullLog = log}
        AddHandler restarted.ActiveItemPromotedEvent, Sub(sender, e) started.Enqueue(e.Item.ToString())
        Dim playing = qae.MediaEngine.MediaPlayers.Players.First(Function(p) p.Value.LogReference = 107)
        Assert.True(Await restarted.ChangeModeAsync(New IQae.ChangeModeParams With {.NewMode = QaeMode.Auto, .StartSequence = log.ReadItemSequence(107), .StartAfterItemInPlayer = playing.Key, .SilentMode = True}))
        log.Insert(log.ReadItemSequence(107).SequenceIndex, 113, "C", TimeSpan.FromMinutes(5))
        Assert.True(Await restarted.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Command))
        ' Items deleted from the log while they wait (the next and the last) are not played.
        For index = 11 To 13
            log.Add(index, "Item" & index, TimeSpan.FromMinutes(5), reference:=200 + index)
        Next
        Await restarted.CheckEnoughMediaItemsFullyCuedAsync(True)
        SyncLock log.Items
            log.Items.RemoveAll(Function(i) i.Reference = 211 OrElse i.Reference = 213)
        End SyncLock
        Assert.True(Await restarted.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Command))
        Assert.Equal({"Item6", "Item7", "Item8", "Item12"}, started.Skip(6).ToArray())
        Assert.DoesNotContain(restarted.ActiveItems.GetAllItems(), Function(i) i.HasStarted = 0)
    End Function
End Class
