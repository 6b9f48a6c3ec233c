Imports System.Threading
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>
    ''' How the engine plays: the log's items are taken into the active items and cued in free
    ''' players; an item starts on Go, or in Auto when the item before reaches its extro or ends; an
    ''' item completes when its player closes.
    ''' </summary>
    Partial Public Class QnxtAudioEngine
        Private Shared ReadOnly PositionInterval As TimeSpan = TimeSpan.FromMilliseconds(200)
        ''' <summary>Seconds before the next item starts from which the warning count runs.</summary>
        Private Const WarningPeriodSeconds As Integer = 10

        ''' <summary>Items read from the log and not yet taken into the active items.</summary>
        Private ReadOnly _PendingLogItems As New Queue(Of LogItem)
        Private ReadOnly _CueLock As New SemaphoreSlim(1)
        Private _NextReadSequence As LogItemSequence
        ''' <summary>Where the log started; it is read from there until an item of it has started.</summary>
        Private _LogStartSequence As LogItemSequence
        ''' <summary>The item the log started after (none when it started at a place): it is read after it, found by its reference as inserts move it.</summary>
        Private _LogStartAfter As LogItemSequence
        ''' <summary>The log items taken since the log started, so that none is taken twice.</summary>
        Private ReadOnly _TakenReferences As New HashSet(Of Integer)
        Private _PositionTimer As Timer
        Private _InPositionTick As Integer
        ''' <summary>The main item whose extro has started the next item, so that it does so once.</summary>
        Private _AutoAdvancedItem As QaeBaseItem

        Private Shared Function IsRunningMode(mode As DbCoreShared.QaeModeEnum) As Boolean
            Select Case mode
                Case DbCoreShared.QaeModeEnum.Auto, DbCoreShared.QaeModeEnum.Event, DbCoreShared.QaeModeEnum.Until
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>Where a change of mode starts the log: at the main item while running, else at the last highlighted item.</summary>
        Private ReadOnly Property CurrentStartSequence As LogItemSequence
            Get
                Return If(QaeState.IsRunning, QaeState.MainItemSequence, LastHighlightedLogItemSequence)
            End Get
        End Property

        Private Function PlayingItems() As List(Of QaeBaseItem)
            Return ActiveItems.GetAllItems().Where(Function(i) i.HasStarted > 0 AndAlso Not i.IsCompleted).ToList()
        End Function

        ''' <summary>The items playing out behind the one that started last.</summary>
        Private Function CompletingItems() As List(Of QaeBaseItem)
            Dim playing = PlayingItems()
            Return playing.Take(playing.Count - 1).ToList()
        End Function

        Private Function NextItem() As QaeBaseItem
            Return ActiveItems.GetAllItems().FirstOrDefault(Function(i) i.HasStarted = 0)
        End Function

#Region "Modes"

        Public Function ChangeModeAsync(startSequence As LogItemSequence, newMode As DbCoreShared.QaeModeEnum, reason As IQae.ChangeModeReasonEnum, promptStartAfterCurrent As Boolean, forceTakeOnAirControl As Boolean, silentMode As Boolean) As Task(Of Boolean)
            Return ChangeModeAsync(New IQae.ChangeModeParams With {.StartSequence = startSequence, .NewMode = newMode, .Reason = reason, .PromptStartAfterCurrent = promptStartAfterCurrent, .ForceTakeOnAirControl = forceTakeOnAirControl, .SilentMode = silentMode})
        End Function

        ''' <summary>
        ''' Changes the mode. Going from a stopped mode into a running one starts the log at
        ''' StartSequence (after the item in StartAfterItemInPlayer, when given), taking on-air
        ''' control first when asked to; going into a stopped mode lets the log go. The log starts
        ''' playing on Go.
        ''' </summary>
        Public Async Function ChangeModeAsync(params As IQae.ChangeModeParams) As Task(Of Boolean)
            If params Is Nothing OrElse FullLog Is Nothing OrElse MediaEngine Is Nothing Then Return False
            Dim oldMode = QaeState.Mode
            If params.NewMode = oldMode Then Return True
            Dim running = IsRunningMode(params.NewMode)
            If running AndAlso params.ForceTakeOnAirControl AndAlso OnAirControl IsNot Nothing AndAlso Not OnAirControl.IsController Then OnAirControl.RequestOnAirControl(OnAirControl.RequestReasonEnum.MediaAutomation, params.SilentMode)
            If running AndAlso Not QaeState.IsRunning Then
                StartLog(params)
            ElseIf Not running Then
                TerminateQae()
            End If
            QaeState.Mode = params.NewMode
            QaeState.IsRunning = running
            RaiseEvent ModeChangedEvent(Me, New ModeChangedEventArgs(oldMode, params.NewMode))
            If running Then Await CheckEnoughMediaItemsFullyCuedAsync(params.SilentMode).ConfigureAwait(False)
            RaiseEvent QaeStateTimingUpdated(Me, EventArgs.Empty)
            Return True
        End Function

        ''' <summary>Auto goes to standby; any other mode goes to Auto.</summary>
        Public Function ToggleModeAsync() As Task(Of Boolean)
            Dim newMode = If(QaeState.Mode = DbCoreShared.QaeModeEnum.Auto, DbCoreShared.QaeModeEnum.Standby, DbCoreShared.QaeModeEnum.Auto)
            Return ChangeModeAsync(New IQae.ChangeModeParams With {.StartSequence = CurrentStartSequence, .NewMode = newMode, .Reason = IQae.ChangeModeReasonEnum.Command, .SilentMode = True})
        End Function

        Public Sub ChangeToStandbyMode(reason As IQae.ChangeModeReasonEnum, silentMode As Boolean)
            Call ChangeModeAsync(New IQae.ChangeModeParams With {.StartSequence = CurrentStartSequence, .NewMode = DbCoreShared.QaeModeEnum.Standby, .Reason = reason, .SilentMode = silentMode})
        End Sub

        ''' <summary>
        ''' The engine lets its players go: what plays plays out, the players of the items still
        ''' waiting are closed, and nothing more is started.
        ''' </summary>
        Public Sub TerminateQae()
            _PositionTimer?.Dispose()
            _PositionTimer = Nothing
            For Each item In ActiveItems.GetAllItems()
                If item.Player Is Nothing Then Continue For
                RemoveHandler item.Player.ActionEvent, AddressOf Player_ActionEvent
                If item.HasStarted = 0 Then item.Player.CloseAsync(ActionSourceEnum.eAutomation)
            Next
            ActiveItems.Clear()
            SyncLock _PendingLogItems
                _PendingLogItems.Clear()
            End SyncLock
        End Sub

        Private Sub StartLog(params As IQae.ChangeModeParams)
            ' The start given (with none, the main item) that has started, as the main item or one still
            ' playing, is gone on after; else the log starts at the start given or the top of the hour.
            Dim startItem = If(params.StartSequence.SequenceBase > 0, params.StartSequence, QaeState.MainItemSequence)
            Dim playing = MediaEngine.MediaPlayers.Players.Values.FirstOrDefault(Function(p) p.State.IsPlaying AndAlso p.LogReference > 0 AndAlso p.LogReference = startItem.Reference)
            Dim start = If(params.StartSequence.SequenceBase > 0, params.StartSequence, New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow), 0))
            Dim goesOnAfter = Not (params.StartSequence.SequenceBase > 0 AndAlso startItem.Reference <> QaeState.MainItemSequence.Reference AndAlso playing Is Nothing)
            _LogStartSequence = If(goesOnAfter, SequenceAfter(startItem, start), start)
            _LogStartAfter = If(goesOnAfter, startItem, New LogItemSequence)
            ' A highlight starts the log once; after that the log goes on from where it was.
            LastHighlightedLogItemSequence = New LogItemSequence
            _TakenReferences.Clear()
            Dim player As MediaPlayerBase = Nothing
            If Not (params.StartAfterItemInPlayer > 0 AndAlso MediaEngine.MediaPlayers.Players.TryGetValue(params.StartAfterItemInPlayer, player) AndAlso player.State.IsPlaying) Then player = playing
            If player IsNot Nothing Then
                ' The item playing in the player (or the start item still playing) leads the log; the log follows when it ends.
                AddHandler player.ActionEvent, AddressOf Player_ActionEvent
                ActiveItems.Add(New QaeBaseItem(New LogItem With {.MediaItem = player.State.MediaItem, .ItemSequence = New LogItemSequence(0, 0, player.LogReference)}) With {.Player = player, .HasStarted = 1, .StartDateTimeUtc = Date.UtcNow})
            End If
            If _PositionTimer Is Nothing Then _PositionTimer = New Timer(AddressOf PositionTimer_Tick, Nothing, PositionInterval, PositionInterval)
        End Sub

#End Region

#Region "Items"

        ''' <summary>
        ''' Takes items from the log until the station's number of items waits behind those playing,
        ''' and cues each in a free player. False when one could not be cued.
        ''' </summary>
        Public Async Function CheckEnoughMediaItemsFullyCuedAsync(silentMode As Boolean) As Task(Of Boolean)
            If Not QaeState.IsRunning Then Return False
            Await _CueLock.WaitAsync().ConfigureAwait(False)
            Try
                Dim waiting = Math.Max(1, If(Log?.StationSettings?.Qae?.MaxNumberCuedActiveItems, 1))
                ' The log is read again as it stands, after the main item: an item not taken yet goes in
                ' after the waiting items before it in the log, so inserts play in their place.
                SyncLock _PendingLogItems
                    _PendingLogItems.Clear()
                    _NextReadSequence = SequenceAfter(If(_TakenReferences.Contains(QaeState.MainItemSequence.Reference), QaeState.MainItemSequence, _LogStartAfter), _LogStartSequence)
                End SyncLock
                Dim items = ActiveItems.GetAllItems()
                Dim place = items.FindLastIndex(Function(i) i.HasStarted > 0) + 1
                Dim unseen = items.Skip(place).ToList()
                Dim found = 0
                While found < waiting
                    Dim logItem = TakeNextLogItem()
                    If logItem Is Nothing Then Exit While
                    Dim known = unseen.FirstOrDefault(Function(i) i.LogItem.Reference = logItem.Reference)
                    If known IsNot Nothing Then
                        ' The waiting items not met before it are no longer there (deleted, or moved on).
                        Dim knownAt = unseen.IndexOf(known)
                        unseen.Take(knownAt).ToList().ForEach(AddressOf LetGo)
                        unseen.RemoveRange(0, knownAt + 1)
                        place = ActiveItems.GetAllItems().IndexOf(known) + 1
                        found += 1
                    ElseIf _TakenReferences.Add(logItem.Reference) Then
                        ' With splits, an advert of the log is a break the splits play their own adverts in.
                        Dim kind = If(_SplitManager IsNot Nothing AndAlso logItem.ItemType = MyriadItemTypes.Advert, DbCoreShared.QaeTypeEnum.SplitBreak, DbCoreShared.QaeTypeEnum.LogItem)
                        ActiveItems.Insert(place, New QaeBaseItem(logItem) With {.QaeType = kind})
                        place += 1
                        found += 1
                    End If
                End While
                If Not HasDatabaseConnectionIssue Then unseen.ForEach(AddressOf LetGo)
                Dim allCued = True
                For Each item In ActiveItems.GetAllItems().Where(Function(i) i.HasStarted = 0 AndAlso i.Player Is Nothing AndAlso Not HasNothingToPlay(i))
                    If Not Await CueItemAsync(item).ConfigureAwait(False) Then allCued = False
                Next
                Return allCued
            Catch ex As Exception
                ReportError("cueing the log's items", ex, silentMode)
                Return False
            Finally
                _CueLock.Release()
            End Try
        End Function

        ''' <summary>A waiting item the log no longer holds there leaves, its player closed; read again further on, it is taken again.</summary>
        Private Sub LetGo(item As QaeBaseItem)
            ActiveItems.Remove(item)
            _TakenReferences.Remove(item.LogItem.Reference)
            If item.Player Is Nothing Then Return
            RemoveHandler item.Player.ActionEvent, AddressOf Player_ActionEvent
            item.Player.CloseAsync(ActionSourceEnum.eAutomation)
        End Sub

        ''' <summary>The place just after the item, found by its reference as inserts move it on; the fallback when the log doesn't hold it.</summary>
        Private Function SequenceAfter(item As LogItemSequence, fallback As LogItemSequence) As LogItemSequence
            Dim found = If(item.Reference > 0, FullLog.ReadItemSequence(item.Reference), New LogItemSequence)
            Return If(found.SequenceBase > 0, New LogItemSequence(found.SequenceBase, found.SequenceIndex + 1), fallback)
        End Function

        Private Shared Function IsCommandItem(item As QaeBaseItem) As Boolean
            Return item.LogItem?.MediaItem IsNot Nothing AndAlso item.LogItem.MediaItem.ContentType = MediaContentTypesEnum.Command
        End Function

        ''' <summary>A command, or an item with no media (a note): no player plays it.</summary>
        Private Shared Function HasNothingToPlay(item As QaeBaseItem) As Boolean
            Return item.LogItem?.MediaItem Is Nothing OrElse IsCommandItem(item)
        End Function

        ''' <summary>Cues the item in a free player; call it holding the cue lock.</summary>
        Private Async Function CueItemAsync(item As QaeBaseItem) As Task(Of Boolean)
            Dim media = item.LogItem?.MediaItem
            If media Is Nothing Then Return False
            Dim player = MediaEngine.MediaPlayers.GetAvailablePlayer(media.ContentType)
            If player Is Nothing Then Return False
            player.CurrentVolume = player.DefaultVolume
            If Not Await player.CueItemAsync(media, New MediaPlayerBase.ItemParams With {.LogReference = item.LogItem.Reference}).ConfigureAwait(False) Then Return False
            item.Player = player
            AddHandler player.ActionEvent, AddressOf Player_ActionEvent
            Return True
        End Function

        Public Async Function RequestToCueItemAsync(itemIndex As Integer) As Task(Of QaeBaseItem.CueResultEnum)
            Dim item = ActiveItems.GetItem(itemIndex)
            If item Is Nothing OrElse item.HasStarted > 0 Then Return QaeBaseItem.CueResultEnum.None
            If item.Player IsNot Nothing Then Return QaeBaseItem.CueResultEnum.AlreadyCued
            Await _CueLock.WaitAsync().ConfigureAwait(False)
            Try
                Return If(Await CueItemAsync(item).ConfigureAwait(False), QaeBaseItem.CueResultEnum.Cued, QaeBaseItem.CueResultEnum.None)
            Finally
                _CueLock.Release()
            End Try
        End Function

        ''' <summary>
        ''' Starts the item: an item no player plays completes at once, a command after running
        ''' through the command processor; a split break also starts the splits' break.
        ''' </summary>
        Private Async Function StartItemAsync(item As QaeBaseItem) As Task(Of Boolean)
            If HasNothingToPlay(item) Then
                item.HasStarted = 1
                item.StartDateTimeUtc = Date.UtcNow
                If IsCommandItem(item) AndAlso _CommandProcessor IsNot Nothing Then Await _CommandProcessor.PerformMediaItemCommandAsync(item.LogItem.MediaItem, Commands.ProcessorBase.CommandSourceEnum.Log, item.LogItem.Reference).ConfigureAwait(False)
                Await CompleteItemAsync(item).ConfigureAwait(False)
                Return True
            End If
            If item.Player Is Nothing Then
                Await _CueLock.WaitAsync().ConfigureAwait(False)
                Try
                    If Not Await CueItemAsync(item).ConfigureAwait(False) Then Return False
                Finally
                    _CueLock.Release()
                End Try
            End If
            If Not Await item.Player.PlayAsync(ActionSourceEnum.eAutomation).ConfigureAwait(False) Then Return False
            item.HasStarted = 1
            item.StartDateTimeUtc = Date.UtcNow
            If item.LogItem.ItemSequence.SequenceBase > 0 Then
                QaeState.MainItemSequence = item.LogItem.ItemSequence
                QaeState.CurrentHourDateTimeUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(item.LogItem.ItemSequence.SequenceBase)
            End If
            If item.QaeType = DbCoreShared.QaeTypeEnum.SplitBreak Then Await _SplitManager.PlaySplitBreakAsync(item.LogItem.ReferenceDateTimeUtc, item.LogItem.Reference).ConfigureAwait(False)
            RaiseEvent ActiveItemPromotedEvent(Me, New QaeItemEventArgs(item))
            ' The item that starts is the station's now playing item.
            Call UpdateNowPlayingInformationAsync(True, False, UpdateReasonEnum.MediaEngine)
            Return True
        End Function

        ''' <summary>
        ''' Starts the item now: the items playing fade out over the station's Go fade (or stop, when
        ''' the log's Go doesn't fade), and the items after it are topped up.
        ''' </summary>
        Private Async Function PlayItemNowAsync(item As QaeBaseItem, reason As QaeGoReasonEnum) As Task(Of Boolean)
            If item Is Nothing Then Return False
            RaiseEvent GoPressedEvent(Me, reason)
            Dim settings = Log?.StationSettings?.Qae
            For Each playing In PlayingItems()
                If settings Is Nothing OrElse settings.FadeAudioOnLogGo Then
                    Await playing.Player.FadeAsync(TimeSpan.Zero, If(settings?.GoFadeDuration, TimeSpan.FromSeconds(4)), True, VolumeChangeReasonEnum.eFade).ConfigureAwait(False)
                Else
                    Await playing.Player.CloseAsync(ActionSourceEnum.eAutomation).ConfigureAwait(False)
                End If
            Next
            Dim started = Await StartItemAsync(item).ConfigureAwait(False)
            Await CheckEnoughMediaItemsFullyCuedAsync(True).ConfigureAwait(False)
            Return started
        End Function

        ''' <summary>Starts the next item; False when the log isn't running or nothing waits.</summary>
        Public Async Function GoPressedAsync(reason As QaeGoReasonEnum) As Task(Of Boolean)
            If Not QaeState.IsRunning Then Return False
            Await CheckEnoughMediaItemsFullyCuedAsync(True).ConfigureAwait(False)
            Return Await PlayItemNowAsync(NextItem(), reason).ConfigureAwait(False)
        End Function

        Public Async Function RequestToPlayItemAsync(itemIndex As Integer, reason As QaeGoReasonEnum) As Task(Of Boolean)
            Dim item = ActiveItems.GetItem(itemIndex)
            If Not QaeState.IsRunning OrElse item Is Nothing OrElse item.HasStarted > 0 Then Return False
            Return Await PlayItemNowAsync(item, reason).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Takes the item out of the engine and closes its player. When it was the one playing, in
        ''' Auto the next item starts.
        ''' </summary>
        Public Async Function DumpItemAsync(itemIndex As Integer, dumpType As DumpTypeEnum, silentMode As Boolean) As Task(Of Boolean)
            Dim item = ActiveItems.GetItem(itemIndex)
            If item Is Nothing OrElse Not ActiveItems.Remove(item) Then Return False
            Dim wasPlaying = item.HasStarted > 0 AndAlso Not item.IsCompleted
            If item.Player IsNot Nothing Then
                RemoveHandler item.Player.ActionEvent, AddressOf Player_ActionEvent
                Await item.Player.CloseAsync(ActionSourceEnum.eAutomation).ConfigureAwait(False)
            End If
            If wasPlaying Then Await ContinueAutoAsync().ConfigureAwait(False)
            Await CheckEnoughMediaItemsFullyCuedAsync(silentMode).ConfigureAwait(False)
            RaiseEvent QaeStateTimingUpdated(Me, EventArgs.Empty)
            Return True
        End Function

        ''' <summary>In Auto, with nothing playing but an item whose extro has started the next, the next item starts.</summary>
        Private Async Function ContinueAutoAsync() As Task
            If QaeState.Mode <> DbCoreShared.QaeModeEnum.Auto OrElse PlayingItems().Any(Function(i) i IsNot _AutoAdvancedItem) Then Return
            Await CheckEnoughMediaItemsFullyCuedAsync(True).ConfigureAwait(False)
            Dim item = NextItem()
            If item IsNot Nothing Then Await StartItemAsync(item).ConfigureAwait(False)
        End Function

        Private Async Function CompleteItemAsync(item As QaeBaseItem) As Task
            If item.IsCompleted Then Return
            item.IsCompleted = True
            If item.Player IsNot Nothing Then RemoveHandler item.Player.ActionEvent, AddressOf Player_ActionEvent
            RaiseEvent ItemCompletedEvent(Me, New QaeItemEventArgs(item))
            ActiveItems.Remove(item)
            Await ContinueAutoAsync().ConfigureAwait(False)
            Await CheckEnoughMediaItemsFullyCuedAsync(True).ConfigureAwait(False)
            RaiseEvent QaeStateTimingUpdated(Me, EventArgs.Empty)
        End Function

        ''' <summary>The items still playing out behind the one playing last fade out over duration.</summary>
        Public Sub FadeAllCompletingItems(duration As TimeSpan)
            For Each item In CompletingItems()
                item.Player?.FadeAsync(TimeSpan.Zero, duration, True, VolumeChangeReasonEnum.eFade)
            Next
        End Sub

        ''' <summary>The items still playing out behind the one playing last stop at once.</summary>
        Public Sub CloseAllCompletingItems()
            For Each item In CompletingItems()
                item.Player?.CloseAsync(ActionSourceEnum.eAutomation)
            Next
        End Sub

        Private Async Sub Player_ActionEvent(sender As MediaPlayerBase, e As PlayerEventArgs)
            Try
                Dim item = ActiveItems.GetAllItems().FirstOrDefault(Function(i) i.Player Is sender)
                If item Is Nothing Then
                    If e.Action = ActionEnum.eClosed Then RemoveHandler sender.ActionEvent, AddressOf Player_ActionEvent
                    Return
                End If
                Select Case e.Action
                    Case ActionEnum.eClosed
                        If item.HasStarted > 0 Then
                            Await CompleteItemAsync(item).ConfigureAwait(False)
                        Else
                            ' Closed before it started: it is cued again in a free player.
                            RemoveHandler sender.ActionEvent, AddressOf Player_ActionEvent
                            item.Player = Nothing
                            Await CheckEnoughMediaItemsFullyCuedAsync(True).ConfigureAwait(False)
                        End If
                    Case ActionEnum.ePaused
                        If item.HasStarted > 0 AndAlso Not item.IsPaused Then
                            item.IsPaused = True
                            item.RaiseStateChange(New QaeBaseItem.StateChangeEventArgs(QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Paused))
                        End If
                    Case ActionEnum.ePlaying
                        If item.IsPaused Then
                            item.IsPaused = False
                            item.RaiseStateChange(New QaeBaseItem.StateChangeEventArgs(QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Resumed))
                        End If
                End Select
            Catch ex As Exception
                ReportError("following the log's item in a player", ex, True)
            End Try
        End Sub

        Private Function TakeNextLogItem() As LogItem
            SyncLock _PendingLogItems
                If _PendingLogItems.Count = 0 Then ReadNextLogItems()
                Return If(_PendingLogItems.Count > 0, _PendingLogItems.Dequeue(), Nothing)
            End SyncLock
        End Function

#End Region

#Region "Positions"

        ''' <summary>The section an item is in: its intro, its main part, or past its extro (the next item's start).</summary>
        Private Shared Function GetSection(media As MediaItem, position As TimeSpan) As CurrentSectionEnum
            If position < media.Intro.[End] Then Return CurrentSectionEnum.Intro
            If media.Extro.Start > TimeSpan.Zero AndAlso position >= media.Extro.Start Then Return CurrentSectionEnum.PostExtro
            Return CurrentSectionEnum.Audio1
        End Function

        Private Shared Function GetPositionArgs(item As QaeBaseItem) As QaeBaseItem.StateChangePositionEventArgs
            Dim media = item.Player.State.MediaItem
            If media Is Nothing Then Return Nothing
            Dim played = item.Player.Position
            Dim remaining = media.Duration - played
            Dim toNext = If(media.Extro.Start > TimeSpan.Zero, media.Extro.Start, media.Duration) - played
            If remaining < TimeSpan.Zero Then remaining = TimeSpan.Zero
            If toNext < TimeSpan.Zero Then toNext = TimeSpan.Zero
            Dim percent = If(media.Duration > TimeSpan.Zero, 100 * played.TotalMilliseconds / media.Duration.TotalMilliseconds, 0)
            Dim warning = If(toNext.TotalSeconds <= WarningPeriodSeconds, CInt(Math.Ceiling(toNext.TotalSeconds)), 0)
            Return New QaeBaseItem.StateChangePositionEventArgs(played, toNext, remaining, GetSection(media, played), percent, warning)
        End Function

        ''' <summary>
        ''' Updates the playing items' positions and sections; in Auto the main item's extro starts
        ''' the next item that plays.
        ''' </summary>
        Private Async Sub PositionTimer_Tick(state As Object)
            If Interlocked.Exchange(_InPositionTick, 1) = 1 Then Return
            Try
                Dim main As QaeBaseItem = Nothing
                Dim mainArgs As QaeBaseItem.StateChangePositionEventArgs = Nothing
                For Each item In PlayingItems().Where(Function(i) i.Player IsNot Nothing)
                    Dim args = GetPositionArgs(item)
                    If args Is Nothing Then Continue For
                    item.CurrentSection = args.CurrentSection
                    item.RaiseStateChange(args)
                    main = item
                    mainArgs = args
                Next
                If main Is Nothing Then Return
                QaeState.MainItemTimeRemaining = mainArgs.ReminingTimeToNext
                RaiseEvent CurrentItemPositionChanged(main, New QaeItemPositionUpdate(mainArgs.PlayedTimeActual, mainArgs.ReminingTimeToNext, mainArgs.RemainingTimeActual, mainArgs.CurrentSection, mainArgs.PercentPlayedActual, mainArgs.WarningSeconds))
                If QaeState.Mode = DbCoreShared.QaeModeEnum.Auto AndAlso main.CurrentSection = CurrentSectionEnum.PostExtro AndAlso Not main.IsPaused AndAlso main IsNot _AutoAdvancedItem Then
                    _AutoAdvancedItem = main
                    ' An item with nothing to play completes at once, and its completion starts the item after it.
                    Await CheckEnoughMediaItemsFullyCuedAsync(True).ConfigureAwait(False)
                    Dim item = NextItem()
                    If item IsNot Nothing Then Await StartItemAsync(item).ConfigureAwait(False)
                End If
            Catch ex As Exception
                ReportError("updating the log's positions", ex, True)
            Finally
                _InPositionTick = 0
            End Try
        End Sub

        ''' <summary>The main item's time to the next item, worked out again now.</summary>
        Private Sub RecalculateTiming()
            Dim main = PlayingItems().LastOrDefault(Function(i) i.Player IsNot Nothing)
            Dim args = If(main Is Nothing, Nothing, GetPositionArgs(main))
            QaeState.MainItemTimeRemaining = If(args?.ReminingTimeToNext, TimeSpan.Zero)
            RaiseEvent QaeStateTimingUpdated(Me, EventArgs.Empty)
        End Sub

#End Region

    End Class
End Namespace
