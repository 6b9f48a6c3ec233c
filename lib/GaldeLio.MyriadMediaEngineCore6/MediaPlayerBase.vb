Imports System.Threading
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory
Imports GaldeLio.SmoothStream6

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A device of the engine, known by its reference.</summary>
    Partial Public MustInherit Class MediaDeviceBase
        ''' <summary>
        ''' Set by the MediaPlayerBase constructor; Name falls back to "Player" and this value when
        ''' the settings carry no name, and MediaPlayerLocal.InitialisePlayer sets it again.
        ''' </summary>
        Public Property Reference As Integer
    End Class

    ''' <summary>
    ''' One player of the engine: it cues a list (or one item, or a part of one), plays it item by
    ''' item through an AudioPlayer, stops at pauses, and closes at its end. Its volume is the
    ''' current volume, ducked and muted, changed by fades and by the volume changes of the item.
    ''' </summary>
    Partial Public Class MediaPlayerBase
        Inherits MediaDeviceBase

        ''' <summary>How the item is to be played: what asked for it, and the log item (and its scheduler entry) it plays for.</summary>
        Public Class ItemParams
            Public Property PlayMediaSource As MediaEngCoreShared.PlayMediaSourceEnum
            ''' <summary>
            ''' The cue methods copy this into the player's LogReference (0 when params is Nothing),
            ''' and the PlayerEventArgs built here carry it.
            ''' </summary>
            Public Property LogReference As Integer
            Public Property SchedulerReference As String
        End Class

        ''' <summary>
        ''' The constructor routes this to the engine's OnPlayerAction when an engine is given;
        ''' handlers of the Ended action may set Handled to keep the player open at its end.
        ''' </summary>
        Public Event ActionEvent(sender As MediaPlayerBase, e As PlayerEventArgs)
        ''' <summary>
        ''' Raised on every set of CurrentVolume, so a fade that notifies raises it once per 20 ms
        ''' step.
        ''' </summary>
        Public Event CurrentVolumeChangedEvent(sender As MediaPlayerBase, volume As Single)
        Public Event DefaultVolumeChangedEvent(sender As MediaPlayerBase, volume As Single)
        ''' <summary>
        ''' Raised from Tick, outside the lock, once for each notification whose position the item
        ''' passed since the previous tick.
        ''' </summary>
        Public Event PositionNotificationEvent(sender As MediaPlayerBase, notification As AudioPlayer.PositionNotification)

        ''' <summary>
        ''' Guards the list, index, segment, AudioPlayer swap, status, volume changes and
        ''' notifications; events are mostly raised after it is released so handlers can call back
        ''' into the player.
        ''' </summary>
        Private ReadOnly _Lock As New Object
        ''' <summary>
        ''' Not ReadOnly because PlayNextListItemAsync swaps in a new AudioPlayer for the next item
        ''' while the old one fades out.
        ''' </summary>
        Private _Audio As New AudioPlayer
        ''' <summary>
        ''' Nothing for a MediaPlayerLocal; then no action handler is wired and finished plays are
        ''' not logged anywhere.
        ''' </summary>
        Private ReadOnly _Engine As MediaEngine
        ''' <summary>
        ''' A 20 ms timer running Tick while playing, Nothing otherwise; Tick treats Nothing as
        ''' "stopped" and ignores a callback that arrives late.
        ''' </summary>
        Private _Ticker As Timer
        Private _List As New MediaList
        ''' <summary>
        ''' -1 means nothing is open; most commands return False then.
        ''' </summary>
        Private _Index As Integer = -1
        ''' <summary>
        ''' The cued part of the item: its Start offsets every item position from the file position,
        ''' and an End above zero bounds the item's length.
        ''' </summary>
        Private _Segment As MediaTiming
        ''' <summary>
        ''' Keyed by Reference (AddOrUpdate replaces one with the same reference); positions are
        ''' item positions, compared with Position in Tick.
        ''' </summary>
        Private ReadOnly _VolumeChanges As New List(Of VolumeChange)
        ''' <summary>
        ''' References need not be unique here; removal takes every entry with the reference.
        ''' </summary>
        Private ReadOnly _Notifications As New List(Of AudioPlayer.PositionNotification)
        ''' <summary>
        ''' The exclusive lower bound of the window Tick checks for notifications and volume
        ''' changes; reset to zero on open and moved by seeks.
        ''' </summary>
        Private _LastTickPosition As TimeSpan
        ''' <summary>
        ''' Created when a cued item first plays and handed to the engine when the item is replaced
        ''' or closed.
        ''' </summary>
        Private _PlayingLog As PlayLogItem
        ''' <summary>
        ''' From 0 to 100, as is DefaultVolume; OutputVolume divides by 100.
        ''' </summary>
        Private _CurrentVolume As Single = 100
        Private _DefaultVolume As Single = 100
        ''' <summary>
        ''' Ramped between 1 and 0 by MuteOutputAsync and UnMuteOutputAsync.
        ''' </summary>
        Private _MuteScale As Single = 1

        Public Sub New(engine As MediaEngine, reference As Integer)
            _Engine = engine
            Me.Reference = reference
            ' MediaPlayerLocal passes Nothing, so it raises actions only to its own handlers.
            If engine IsNot Nothing Then AddHandler ActionEvent, AddressOf engine.OnPlayerAction
        End Sub

        Public ReadOnly Property State As New MediaPlayerState
        Public Property ReportErrors As Boolean = True
        ''' <summary>
        ''' Applied only while PlayerIsDucked is set.
        ''' </summary>
        Public Property DuckedVolumeScaleFactor As Single = 0.5
        ''' <summary>
        ''' Read by OutputVolume; while playing, Tick reapplies OutputVolume every tick, so a change
        ''' reaches the output within about 20 ms.
        ''' </summary>
        Public Property PlayerIsDucked As Boolean

        Public Sub SetReportErrors(value As Boolean)
            ReportErrors = value
        End Sub

        Public Property CurrentVolume As Single
            Get
                Return _CurrentVolume
            End Get
            Set(value As Single)
                ' Only stored and told; the output follows on the next Tick or fade step, which
                ' apply OutputVolume.
                _CurrentVolume = value
                RaiseEvent CurrentVolumeChangedEvent(Me, value)
            End Set
        End Property

        Public Property DefaultVolume As Single
            Get
                Return _DefaultVolume
            End Get
            Set(value As Single)
                ' OutputVolume does not read this; MediaPlayerLocal.InitialisePlayer copies it
                ' into CurrentVolume.
                _DefaultVolume = value
                RaiseEvent DefaultVolumeChangedEvent(Me, value)
            End Set
        End Property

        ''' <summary>The volume the item plays at, from 0 to 1 (the current volume is from 0 to 100).</summary>
        Public ReadOnly Property OutputVolume As Single
            Get
                ' For example a current volume of 80, ducked with a factor of 0.5 and unmuted,
                ' gives 80 / 100 * 0.5 * 1 = 0.4.
                Return _CurrentVolume / 100 * If(PlayerIsDucked, DuckedVolumeScaleFactor, 1) * _MuteScale
            End Get
        End Property

        ''' <summary>The position in the item (in the part, for a part of one).</summary>
        Public Overridable ReadOnly Property Position As TimeSpan
            Get
                ' For example a part starting at 30 s with the file at 45 s gives 15 s.
                Return _Audio.Position - If(_Segment?.Start, TimeSpan.Zero)
            End Get
        End Property

        ''' <summary>The list's id, for a player whose list holds items; 0 (no media id) for an empty player.</summary>
        Public Overridable ReadOnly Property MediaId As Integer
            Get
                ' ListOf sets the list's id to the resolved item's id for a list item, so this is
                ' the id of what actually plays.
                Return If(_Index >= 0, _List.MediaId, 0)
            End Get
        End Property

        Private ReadOnly Property ItemLength As TimeSpan
            Get
                ' For a part from 10 s to 40 s this gives 30 s; a part whose End is zero runs to
                ' the item's end, so from 10 s of a 3-minute item it gives 2:50. It needs an open
                ' item.
                Dim finish = If(_Segment IsNot Nothing AndAlso _Segment.End > TimeSpan.Zero, _Segment.End, State.MediaItem.Duration)
                Return finish - If(_Segment?.Start, TimeSpan.Zero)
            End Get
        End Property

        Private Sub RaiseAction(action As ActionEnum, Optional source As ActionSourceEnum = ActionSourceEnum.eNone)
            ' MediaItemChangedEvent carries the item itself, while ActionEvent below carries the
            ' list's summary item.
            If action = ActionEnum.eOpened OrElse action = ActionEnum.eItemChanged Then RaiseEvent MediaItemChangedEvent(Me, State.MediaItem)
            If action = ActionEnum.eCued Then RaiseEvent ItemCuedEvent(Me, New ItemCuedEventArgs With {.MediaItem = State.MediaItem})
            RaiseEvent ActionEvent(Me, New PlayerEventArgs With {.Action = action, .MediaItem = _List.SummaryMediaItem, .ActionSource = source, .LogReference = LogReference})
        End Sub

#Region "Cue, play, pause, close"

        Public Overridable Function CueListAsync(list As MediaList, params As ItemParams) As Task(Of Boolean)
            ' Set before cueing so the events raised while cueing carry the new reference.
            LogReference = If(params?.LogReference, 0)
            ' Cueing runs synchronously; the task is already complete.
            Return Task.FromResult(Cue(list, Nothing))
        End Function

        Public Overridable Function CueItemAsync(item As MediaItem, params As ItemParams) As Task(Of Boolean)
            LogReference = If(params?.LogReference, 0)
            Return Task.FromResult(Cue(ListOf(item), Nothing))
        End Function

        Public Function CueItemSegmentAsync(item As MediaItem, timing As MediaTiming, segmentType As Integer, Optional params As ItemParams = Nothing) As Task(Of Boolean)
            LogReference = If(params?.LogReference, 0)
            ' The timing becomes the cued part, so positions, length and seeks are measured from
            ' timing.Start.
            Return Task.FromResult(Cue(ListOf(item), timing))
        End Function

        Public Async Function PlayItemAsync(item As MediaItem, params As ItemParams) As Task(Of Boolean)
            ' AndAlso short-circuits: the item plays only when it cued.
            Return Await CueItemAsync(item, params) AndAlso Await PlayAsync(ActionSourceEnum.eNone)
        End Function

        Public Async Function PlayItemSegmentAsync(item As MediaItem, timing As MediaTiming, segmentType As Integer, params As ItemParams) As Task(Of Boolean)
            Return Await CueItemSegmentAsync(item, timing, segmentType, params) AndAlso Await PlayAsync(ActionSourceEnum.eNone)
        End Function

        Public Async Function SeekItemAsync(item As MediaItem, position As TimeSpan, params As ItemParams) As Task(Of Boolean)
            ' The position is within the cued part; the item is left cued at that position, not
            ' playing.
            Return Await CueItemAsync(item, params) AndAlso Await SeekPositionAsync(position, ActionSourceEnum.eNone)
        End Function

        ''' <summary>The item as a list; a list item plays its related item next to play, under that item's id, and is told as the list.</summary>
        Private Shared Function ListOf(item As MediaItem) As MediaList
            ' Only these four content types are treated as lists.
            Dim isList = {MyriadCore6.MediaContentTypesEnum.MediaList, MyriadCore6.MediaContentTypesEnum.SmartList, MyriadCore6.MediaContentTypesEnum.RandomList, MyriadCore6.MediaContentTypesEnum.SequenceList}.Contains(item.ContentType)
            ' A list with related items is resolved to the one item it plays now; a plain item, or
            ' a list that resolves to nothing, plays itself.
            Dim toPlay = If(isList AndAlso item.RelatedMediaItems.Count > 0, MediaEngCoreShared.ResolveActualMediaToPlay(item, Nothing, Nothing, Date.UtcNow, MediaEngCoreShared.ResolveActualMediaToPlayOptionsEnum.eNone).ItemToPlay?.MediaItem, Nothing)
            ' For a list, the list gets the played item's id and keeps the list item as
            ' ListMediaItem; otherwise ListMediaItem is Nothing.
            Dim list As New MediaList With {.MediaId = If(toPlay?.MediaId, item.MediaId), .ListMediaItem = If(toPlay Is Nothing, Nothing, item)}
            list.AddItem(New MediaListItem With {.MediaItem = If(toPlay, item)})
            Return list
        End Function

        ''' <summary>Takes the list and opens its first item; False when it holds none.</summary>
        Private Function Cue(list As MediaList, segment As MediaTiming) As Boolean
            ' The old item is stopped under the lock before the list is replaced so no tick can
            ' run against the new list half set up.
            SyncLock _Lock
                StopTicker()
                _Audio.Pause()
                State.Status = StatusEnum.eCueing
                _List = list
                _Index = -1
                ' On failure the new list stays in place with _Index at -1, so the player reads as
                ' empty and Ready.
                If Not OpenItem(0, segment) Then
                    State.Status = StatusEnum.eReady
                    Return False
                End If
            End SyncLock
            ' Raised after the lock is released, in this order, so handlers may command the
            ' player.
            RaiseActions(ActionSourceEnum.eNone, ActionEnum.PlayerInitialise, ActionEnum.eOpened, ActionEnum.PlayerLoad, ActionEnum.LoadedForPlayback, ActionEnum.Cued, ActionEnum.eCued)
            Return True
        End Function

        ''' <summary>Opens the first item of the list from index on, skipping pauses.</summary>
        Private Function OpenItem(index As Integer, segment As MediaTiming) As Boolean
            ' The replaced item's play is logged first, even when no new item opens.
            FinishPlayLog()
            ' Pauses and entries without a media item are skipped: from index 0 in [pause, song]
            ' it opens the song at 1.
            While index < _List.Items.Count AndAlso (_List.Items(index).IsPause OrElse _List.Items(index).MediaItem Is Nothing)
                index += 1
            End While
            ' On failure _Index is left as it was and no file is opened.
            If index >= _List.Items.Count Then Return False
            _Index = index
            State.MediaItem = _List.Items(index).MediaItem
            ' Hook mode cues the item's hook only when no part was asked for and the hook has a
            ' length.
            If segment Is Nothing AndAlso _List.HookMode AndAlso If(State.MediaItem.Hook?.HasLength, False) Then segment = State.MediaItem.Hook
            _Segment = segment
            ' The loop comes back from the item on every open, so a loop completed with
            ' CompleteActiveLoopAsync returns on a re-cue.
            State.ActiveLoop = State.MediaItem.LoopTiming
            _Audio.Open(State.MediaItem.FileName, If(segment?.Start, TimeSpan.Zero))
            ' Reset so the first tick's window starts at zero and the played time starts from the
            ' part's beginning.
            _LastTickPosition = TimeSpan.Zero
            State.PlayedTimeActual = TimeSpan.Zero
            State.Status = StatusEnum.eCued
            Return True
        End Function

        Public Overridable Function PlayAsync(source As ActionSourceEnum) As Task(Of Boolean)
            Return Task.FromResult(StartPlaying(source, True))
        End Function

        ''' <summary>Plays the cued or paused item, announced before it starts unless the list goes on to its next item.</summary>
        Private Function StartPlaying(source As ActionSourceEnum, announce As Boolean) As Boolean
            ' The announcement is raised before the lock so handlers can act first; the status is
            ' tested again under the lock since a handler may have changed it.
            If announce AndAlso (State.Status And (StatusEnum.eCued Or StatusEnum.ePaused)) <> 0 Then RaiseActions(source, ActionEnum.AboutToPlay, ActionEnum.Start)
            SyncLock _Lock
                ' The statuses are tested as flags; an item already playing, or no item, gives
                ' False.
                If (State.Status And (StatusEnum.eCued Or StatusEnum.ePaused)) = 0 Then Return False
                ' Only a cued item starts a play log; a resumed pause keeps the old one, so
                ' PlayedDuration runs from the first start to the end, pauses included.
                If State.Status = StatusEnum.eCued Then
                    FirstPlayStartDate = Date.UtcNow
                    _PlayingLog = New PlayLogItem(State.MediaItem) With {.PlayerReference = Reference, .LogReference = LogReference, .StartDateTimeUtc = FirstPlayStartDate}
                End If
                State.Status = StatusEnum.ePlaying
                ' Set before Play so the item starts at the right level.
                _Audio.Volume = OutputVolume
                _Audio.Play()
                ' Callers stop any earlier ticker first (Cue, PauseAsync, ReCueAsync,
                ' PlayNextListItemAsync and Tick do), so one ticker runs at a time.
                _Ticker = New Timer(AddressOf Tick, Nothing, 20, 20)
            End SyncLock
            RaiseActions(source, ActionEnum.ePlaying, ActionEnum.Play, ActionEnum.PlayAudio, ActionEnum.Playing, ActionEnum.Started, ActionEnum.ResumeCue, ActionEnum.MediaLoad, ActionEnum.FadeToPlayCommand)
            Return True
        End Function

        Public Overridable Function PauseAsync(source As ActionSourceEnum) As Task(Of Boolean)
            SyncLock _Lock
                ' Only a playing item can pause; a paused or cued one gives False.
                If State.Status <> StatusEnum.ePlaying Then Return Task.FromResult(False)
                StopTicker()
                _Audio.Pause()
                State.Status = StatusEnum.ePaused
            End SyncLock
            RaiseActions(source, ActionEnum.Pausing, ActionEnum.ActionPause, ActionEnum.ePaused, ActionEnum.Paused, ActionEnum.Pause, ActionEnum.PauseAudio, ActionEnum.StopCommand)
            Return Task.FromResult(True)
        End Function

        ''' <summary>Back to the start of the item, cued.</summary>
        Public Overridable Function ReCueAsync(source As ActionSourceEnum) As Task(Of Boolean)
            SyncLock _Lock
                ' Re-cueing needs an open item.
                If _Index < 0 Then Return Task.FromResult(False)
                StopTicker()
                _Audio.Pause()
                ' Reopens the same entry with the same part, which logs the play so far and resets
                ' the position, played time and loop.
                OpenItem(_Index, _Segment)
            End SyncLock
            RaiseActions(source, ActionEnum.StoppedWithoutClosing, ActionEnum.eCued, ActionEnum.Cued)
            Return Task.FromResult(True)
        End Function

        Public Overridable Function CloseAsync(Optional source As ActionSourceEnum = ActionSourceEnum.eNone) As Task(Of Boolean)
            Return Task.FromResult(Close(source))
        End Function

        Private Function Close(source As ActionSourceEnum) As Boolean
            ' The events are built under the lock, before the list is reset, so they still carry
            ' the closed list's summary item.
            Dim closed As PlayerEventArgs, closing As New List(Of PlayerEventArgs)
            SyncLock _Lock
                If _Index < 0 Then Return False
                StopTicker()
                _Audio.Pause()
                FinishPlayLog()
                closed = New PlayerEventArgs With {.Action = ActionEnum.eClosed, .MediaItem = _List.SummaryMediaItem, .ActionSource = source, .LogReference = LogReference}
                For Each closingAction In ClosingActions
                    closing.Add(New PlayerEventArgs With {.Action = closingAction, .MediaItem = closed.MediaItem, .ActionSource = source, .LogReference = LogReference})
                Next
                _Index = -1
                _List = New MediaList
                State.MediaItem = Nothing
                State.ActiveLoop = Nothing
                State.Status = StatusEnum.eReady
            End SyncLock
            ' Set while the closing actions are raised so handlers can tell a close from other
            ' actions; eClosed comes last, after it is cleared.
            State.ClosingInProgress = True
            For Each e In closing
                RaiseEvent ActionEvent(Me, e)
            Next
            State.ClosingInProgress = False
            RaiseEvent ActionEvent(Me, closed)
            Return True
        End Function

        ''' <summary>Drops the entries after the current item.</summary>
        Public Function ListClearItemsAsync() As Task
            SyncLock _Lock
                ' From index 2 of 5 entries this removes the 2 entries from index 3; with nothing
                ' open nothing is removed.
                If _Index >= 0 Then _List.Items.RemoveRange(_Index + 1, _List.Items.Count - _Index - 1)
            End SyncLock
            Return Task.CompletedTask
        End Function

        ''' <summary>Fades the item out over fadeOutPrevious and plays the next one at once; the item's play ends with its fade.</summary>
        Public Function PlayNextListItemAsync(fadeOutPrevious As TimeSpan) As Task(Of Boolean)
            Dim outgoing As AudioPlayer, outgoingLog As PlayLogItem
            SyncLock _Lock
                If _Index < 0 Then Return Task.FromResult(False)
                ' The outgoing AudioPlayer and log are kept so the old item can fade while the new
                ' one starts on a fresh AudioPlayer.
                outgoing = _Audio
                outgoingLog = _PlayingLog
                _Audio = New AudioPlayer
                ' Cleared so OpenItem's FinishPlayLog does not end the outgoing play now; it ends
                ' when its fade does.
                _PlayingLog = Nothing
                ' On failure the outgoing AudioPlayer and log are put back and the current item
                ' keeps playing.
                If Not OpenItem(_Index + 1, Nothing) Then
                    _Audio = outgoing
                    _PlayingLog = outgoingLog
                    Return Task.FromResult(False)
                End If
                StopTicker()
                State.Status = StatusEnum.eCued
            End SyncLock
            ' The fade starts from the outgoing player's own volume; whether it finishes or fails,
            ' the old item is then paused and logged, so its played time includes the fade.
            RampAsync(Function() outgoing.Volume, Sub(v) outgoing.Volume = v, 0, fadeOutPrevious).ContinueWith(
                Sub(faded)
                    outgoing.Pause()
                    FinishPlayLog(outgoingLog)
                End Sub)
            RaiseAction(ActionEnum.eItemChanged)
            ' The list goes on to its next item, so it is not announced (as at the end of an item in Tick).
            Return Task.FromResult(StartPlaying(ActionSourceEnum.eNone, False))
        End Function

        ''' <summary>The item that was playing has ended: its play, with how long it played, goes to the engine's play logs.</summary>
        Private Sub FinishPlayLog()
            ' Cleared so the same play is never logged twice.
            FinishPlayLog(_PlayingLog)
            _PlayingLog = Nothing
        End Sub

        Private Sub FinishPlayLog(log As PlayLogItem)
            If log Is Nothing Then Return
            log.EndDateTimeUtc = Date.UtcNow
            ' For a play started at 10:00:00 and ended at 10:03:30 this is 3:30.
            log.PlayedDuration = log.EndDateTimeUtc - log.StartDateTimeUtc
            _Engine?.AddPlayLog(log)
        End Sub

        Private Sub StopTicker()
            ' Disposing stops further callbacks, but one already running still reaches Tick, which
            ' checks the status and _Ticker before doing anything.
            _Ticker?.Dispose()
            _Ticker = Nothing
        End Sub

        ''' <summary>
        ''' While playing: volume changes and notifications passed since the last tick, the loop,
        ''' and the item's end, where the list goes on, stops at a pause or closes.
        ''' </summary>
        Private Sub Tick(state As Object)
            Dim passed As New List(Of AudioPlayer.PositionNotification)
            Dim atEnd As Boolean, volume As Single? = Nothing
            SyncLock _Lock
                ' A tick due while the end is told (its ticker stopped there) does nothing.
                If Me.State.Status <> StatusEnum.ePlaying OrElse _Ticker Is Nothing Then Return
                ' The played position within the part.
                Dim position = Me.Position
                Dim loopTiming = Me.State.ActiveLoop
                ' With a loop from 10 s to 20 s in a part starting at 30 s, reaching 20 s sets the
                ' file to 40 s and the position to 10 s.
                If loopTiming IsNot Nothing AndAlso loopTiming.End > loopTiming.Start AndAlso position >= loopTiming.End Then
                    _Audio.Position = loopTiming.Start + If(_Segment?.Start, TimeSpan.Zero)
                    position = loopTiming.Start
                End If
                Dim previous = _LastTickPosition
                ' The window is (previous, position]; after a loop jump the position is below
                ' previous, so nothing fires on that tick and the loop's notifications fire again
                ' on each pass.
                passed.AddRange(_Notifications.Where(Function(n) n.Position > previous AndAlso n.Position <= position))
                ' Only the last change passed in the window applies.
                Dim change = _VolumeChanges.Where(Function(c) c.Position > previous AndAlso c.Position <= position).OrderBy(Function(c) c.Position).LastOrDefault
                If change IsNot Nothing Then volume = change.Volume
                _LastTickPosition = position
                Me.State.PlayedTimeActual = position
                ' Compared with the cued part's length, so a part ends at its own End.
                atEnd = position >= ItemLength
                If atEnd Then StopTicker()
            End SyncLock
            ' Applied outside the lock; OutputVolume is reapplied every tick so ducking and mute
            ' changes reach the output.
            If volume.HasValue Then CurrentVolume = volume.Value
            _Audio.Volume = OutputVolume
            For Each notification In passed
                RaiseEvent PositionNotificationEvent(Me, notification)
            Next
            ReportPosition(Me.State.PlayedTimeActual)
            If Not atEnd Then Return
            Dim nextIndex = _Index + 1
            ' Read outside the lock from the ended entry's index; a pause directly after it means
            ' the player stops cued.
            Dim pauseFollows = nextIndex < _List.Items.Count AndAlso _List.Items(nextIndex).IsPause
            SyncLock _Lock
                ' OpenItem skips pauses, so with a pause next it opens the item after the pause;
                ' with no playable item left the ended item stays as _Index and the list ends.
                If Not OpenItem(nextIndex, Nothing) Then nextIndex = -1
                ' Told while the lock is held, so the cued item can't be played before it is reported cued.
                If nextIndex >= 0 AndAlso pauseFollows Then
                    StopTicker()
                    RaiseActions(ActionSourceEnum.eAutomation, ActionEnum.eCued, ActionEnum.PausedAtEnd)
                End If
            End SyncLock
            If nextIndex < 0 Then
                RaiseActions(ActionSourceEnum.eAutomation, ActionEnum.OnPlayEnded, ActionEnum.Complete)
                Dim ended As New PlayerEventArgs With {.Action = ActionEnum.Ended, .MediaItem = _List.SummaryMediaItem, .ActionSource = ActionSourceEnum.eAutomation, .LogReference = LogReference}
                RaiseEvent ActionEvent(Me, ended)
                ' A handler that dealt with the end itself (paused the player) keeps it open.
                If ended.Handled Then Return
                ' AutoCloseAtEnd closes the player; otherwise the ended item is re-cued to its
                ' start.
                If AutoCloseAtEnd Then Close(ActionSourceEnum.eAutomation) Else ReCueAsync(ActionSourceEnum.eAutomation)
            ElseIf Not pauseFollows Then
                ' The list goes straight on: the next item starts unannounced, from cued, so it
                ' gets its own play log.
                StopTicker()
                RaiseAction(ActionEnum.eItemChanged, ActionSourceEnum.eAutomation)
                StartPlaying(ActionSourceEnum.eAutomation, False)
            End If
        End Sub

#End Region

#Region "Seek"

        Public Overridable Function SeekPositionAsync(position As TimeSpan, source As ActionSourceEnum) As Task(Of Boolean)
            ' A part-relative position becomes a file position: 5 s into a part starting at 30 s
            ' seeks to 35 s.
            Return SeekActualPositionAsync(position + If(_Segment?.Start, TimeSpan.Zero), source)
        End Function

        ''' <summary>Seeks to a position in the whole file, whatever part of it is cued.</summary>
        Public Overridable Function SeekActualPositionAsync(position As TimeSpan, Optional source As ActionSourceEnum = ActionSourceEnum.eNone) As Task(Of Boolean)
            SyncLock _Lock
                ' The bounds are the whole file, whatever part is cued.
                If _Index < 0 OrElse position < TimeSpan.Zero OrElse position > State.MediaItem.Duration Then Return Task.FromResult(False)
                _Audio.Position = position
                ' Moving the window to the new position means notifications skipped over by a
                ' forward seek are not raised, and those behind a backward seek become due again.
                _LastTickPosition = Me.Position
                State.PlayedTimeActual = _LastTickPosition
            End SyncLock
            Return Task.FromResult(True)
        End Function

        Public Overridable Function SeekPercentAsync(percent As Double, source As ActionSourceEnum) As Task(Of Boolean)
            If _Index < 0 Then Return Task.FromResult(False)
            ' A percent of the cued part: 50 % of a 30 s part is 15 s into the part.
            Return SeekPositionAsync(TimeSpan.FromTicks(CLng(ItemLength.Ticks * percent / 100)), source)
        End Function

        Public Overridable Function SeekActualPercentAsync(percent As Double, source As ActionSourceEnum) As Task(Of Boolean)
            If _Index < 0 Then Return Task.FromResult(False)
            ' A percent of the whole file, whatever part is cued.
            Return SeekActualPositionAsync(TimeSpan.FromTicks(CLng(State.MediaItem.Duration.Ticks * percent / 100)), source)
        End Function

#End Region

#Region "Volume"

        ''' <summary>Moves a volume to target in steps over duration.</summary>
        Private Shared Async Function RampAsync(getValue As Func(Of Single), setValue As Action(Of Single), target As Single, duration As TimeSpan) As Task
            Const stepMs As Integer = 20
            ' One step per 20 ms, at least one: 1 s gives 50 steps, and a zero duration sets the
            ' target at once.
            Dim steps = Math.Max(1, CInt(duration.TotalMilliseconds / stepMs))
            ' Read once; changes made during the ramp are overwritten by its next step.
            Dim start = getValue()
            For i = 1 To steps
                ' The first step is immediate, so the last lands (steps - 1) * 20 ms after the
                ' start.
                If i > 1 Then Await Task.Delay(stepMs)
                ' Linear: from 80 to 0 in 4 steps gives 60, 40, 20, 0.
                setValue(start + (target - start) * i / steps)
            Next
        End Function

        ''' <summary>From the item's position start (at once where it has passed it), fades the item out over duration and closes the player.</summary>
        Public Overridable Function FadeAsync(start As TimeSpan, duration As TimeSpan, notifyVolume As Boolean, reason As VolumeChangeReasonEnum) As Task(Of Boolean)
            If _Index < 0 Then Return Task.FromResult(False)
            ' Runs in the background; the method returns True at once, before the fade starts.
            Dim fading = Task.Run(Async Function()
                                      ' The wait is worked out once from the position at the call;
                                      ' at or past start it is zero.
                                      Await Task.Delay(TimeSpan.FromTicks(Math.Max(0, (start - Position).Ticks)))
                                      Await RampAsync(Function() _CurrentVolume, Sub(v) SetFadeVolume(v, notifyVolume), 0, duration)
                                      ' The player closes when the fade ends.
                                      Close(ActionSourceEnum.eNone)
                                  End Function)
            Return Task.FromResult(True)
        End Function

        ''' <summary>From the item's position start (at once where it has passed it), moves the current volume to toVolume over duration.</summary>
        Public Overridable Function FadeToAsync(start As TimeSpan, duration As TimeSpan, toVolume As Single, reason As VolumeChangeReasonEnum) As Task(Of Boolean)
            Dim fading = Task.Run(Async Function()
                                      Await Task.Delay(TimeSpan.FromTicks(Math.Max(0, (start - Position).Ticks)))
                                      ' Every step raises CurrentVolumeChangedEvent, unlike
                                      ' FadeAsync, whose notifyVolume decides.
                                      Await RampAsync(Function() _CurrentVolume, Sub(v) SetFadeVolume(v, True), toVolume, duration)
                                  End Function)
            Return Task.FromResult(True)
        End Function

        Private Sub SetFadeVolume(volume As Single, notify As Boolean)
            ' Without notify the field is set directly, so no event is raised.
            If notify Then CurrentVolume = volume Else _CurrentVolume = volume
            _Audio.Volume = OutputVolume
        End Sub

        Public Overridable Async Function MuteOutputAsync(duration As TimeSpan) As Task(Of Boolean)
            ' Each step only changes the scale; while playing, Tick carries it to the output, and
            ' the next line applies the final value.
            Await RampAsync(Function() _MuteScale, Sub(v) _MuteScale = v, 0, duration)
            _Audio.Volume = OutputVolume
            Return True
        End Function

        Public Overridable Async Function UnMuteOutputAsync(duration As TimeSpan) As Task(Of Boolean)
            Await RampAsync(Function() _MuteScale, Sub(v) _MuteScale = v, 1, duration)
            _Audio.Volume = OutputVolume
            Return True
        End Function

        Public Function AddOrUpdateVolumeChangeAsync(change As VolumeChange) As Task(Of Boolean)
            If change Is Nothing Then Return Task.FromResult(False)
            SyncLock _Lock
                ' Any change with the same reference is replaced, so each reference appears at
                ' most once.
                _VolumeChanges.RemoveAll(Function(c) c.Reference = change.Reference)
                _VolumeChanges.Add(change)
            End SyncLock
            Return Task.FromResult(True)
        End Function

        Public Function GetVolumeChangeReferencesAsync() As Task(Of List(Of Integer))
            SyncLock _Lock
                ' Copied under the lock so the caller gets a snapshot.
                Return Task.FromResult(_VolumeChanges.Select(Function(c) c.Reference).ToList)
            End SyncLock
        End Function

        Public Function GetVolumeChangesAsync() As Task(Of List(Of VolumeChange))
            SyncLock _Lock
                Return Task.FromResult(_VolumeChanges.ToList)
            End SyncLock
        End Function

        Public Function RemoveVolumeChangeAsync(reference As Integer) As Task(Of Boolean)
            SyncLock _Lock
                ' True when at least one change was removed.
                Return Task.FromResult(_VolumeChanges.RemoveAll(Function(c) c.Reference = reference) > 0)
            End SyncLock
        End Function

#End Region

#Region "Position notifications and loops"

        Public Function AddPositionNotificationAsync(notification As AudioPlayer.PositionNotification) As Task(Of Boolean)
            If notification Is Nothing Then Return Task.FromResult(False)
            SyncLock _Lock
                _Notifications.Add(notification)
            End SyncLock
            Return Task.FromResult(True)
        End Function

        ''' <summary>Removes the notifications with the reference (and the user data, when given).</summary>
        Public Function RemovePositionNotificationAsync(reference As Integer, userData As String) As Task(Of Boolean)
            SyncLock _Lock
                ' An empty or Nothing userData matches every notification with the reference.
                Return Task.FromResult(_Notifications.RemoveAll(Function(n) n.Reference = reference AndAlso (String.IsNullOrEmpty(userData) OrElse n.UserData = userData)) > 0)
            End SyncLock
        End Function

        ''' <summary>Lets the item play on past its loop; jumpToLoopEnd goes to the loop's end at once.</summary>
        Public Async Function CompleteActiveLoopAsync(jumpToLoopEnd As Boolean) As Task(Of Boolean)
            Dim loopTiming = State.ActiveLoop
            If loopTiming Is Nothing Then Return False
            ' Cleared so Tick stops jumping back; the loop returns when the item is reopened.
            State.ActiveLoop = Nothing
            ' The loop's End is a part-relative position, so it goes through SeekPositionAsync.
            If jumpToLoopEnd Then Await SeekPositionAsync(loopTiming.End, ActionSourceEnum.eNone)
            Return True
        End Function

#End Region

        Friend Sub Terminate()
            ' Closes whatever the player holds; with nothing open this does nothing.
            Close(ActionSourceEnum.eNone)
        End Sub
    End Class
End Namespace
