' Hosts a single media engine: it loads a profile into a new engine, creates that engine's
' players, and listens to every player's open and close events. Each close calls
' StartFallbackListPlaying. That method runs at most one StartFallbackListPlayingAsync task at a
' time, guarded by a cancellation token. The task cues the fallback list (MediaId -99) only when
' no SignalR clients are connected and every player is idle. The engine's play-log and
' fallback-state events are forwarded to two SignalR groups, and changes to the fallback list are
' marshalled onto the WPF dispatcher.
Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.EngineHost.SignalR
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngine
Imports GaldeLio.MyriadMediaEngineHost6.Connections.SignalR
Imports Microsoft.AspNet.SignalR

Public Class MediaEngineServerHost
	Implements INotifyPropertyChanged

#Region "Properties Changed Notification"

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Used by the property setters below so that bound views see MediaEngine and FallbackMediaList
	''' change.
	''' </summary>
	Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

#End Region

	''' <summary>
	''' No constructor assigns this field, so every SignalR group name is built from -1.
	''' </summary>
	Private ReadOnly _MultiStationId As Integer = -1

	Public Sub New()
		' The fallback list exists from construction, so Clear/SetFallbackMediaList can
		' dereference it without null checks. The -99 id is how the closed handler and
		' StopAndClearFallbackList recognise the fallback list.
		FallbackMediaList = New MediaList() With {.MediaId = -99}
	End Sub

#Region "Logging"

	Public Event LogHistoryItemEvent(ByVal item As AppLogItemStruct)
	''' <summary>
	''' The event is raised only when the required level is at or below the configured LoggingLevel;
	''' the source is always eHost with empty source info.
	''' </summary>
	Private Sub TriggerHistoryItemEvent(ByVal details As String, ByVal requiredLoggingLevel As MediaEngCoreShared.LoggingLevelEnum)
		If requiredLoggingLevel <= My.Application.EngineHostSettings.LoggingLevel Then
			RaiseEvent LogHistoryItemEvent(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.eHost, "", details))
		End If
	End Sub

	''' <summary>
	''' Applies the same level filter as TriggerHistoryItemEvent, but lets external callers supply
	''' their own source type and info.
	''' </summary>
	Public Sub AddHistoryItemEvent(ByVal sourceType As AppLogItemStruct.SourceTypeEnum, ByVal sourceInfo As String, ByVal details As String, ByVal requiredLoggingLevel As MediaEngCoreShared.LoggingLevelEnum)
		If requiredLoggingLevel <= My.Application.EngineHostSettings.LoggingLevel Then
			RaiseEvent LogHistoryItemEvent(New AppLogItemStruct(sourceType, sourceInfo, details))
		End If
	End Sub

#End Region

#Region "Configuration and settings"

	''' <summary>
	''' Declared WithEvents, so the Handles clauses further down move to whichever engine is
	''' assigned through the property.
	''' </summary>
	Private WithEvents _MediaEngine As MediaEngine
	Public Property MediaEngine As MediaEngine
		Get
			Return _MediaEngine
		End Get
		Set(value As MediaEngine)
			' Assigning Nothing while the field is already Nothing still passes this test, so it
			' notifies again.
			If _MediaEngine Is Nothing OrElse Not _MediaEngine.Equals(value) Then
				_MediaEngine = value
				NotifyPropertyChanged("MediaEngine")
			End If
		End Set
	End Property

#Region "Profiles"

	''' <summary>
	''' An empty name fails without touching the current engine. Otherwise a new engine replaces the
	''' field before loading, so the old engine is dropped even if the load then fails.
	''' </summary>
	Public Function LoadProfile(ByVal profileName As String, ByVal silentMode As Boolean) As Boolean
		Const dm As DebugMode = DebugMode.eProc : ___BRDebug.EnterMethod2(dm, "")

		If profileName = "" Then
			___BRDebug.ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.LoadingTheMediaEngineBecauseNoProfileWasSuppliedErrorText, Nothing, silentMode)
			___BRDebug.ExitMethod2(dm, "no profilename")
			Return False
		End If

		MediaEngine = New MediaEngine

		Dim success = MediaEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Host, profileName, "", silentMode)
		If success = False Then
			___BRDebug.ExitMethod2(dm, "mediaEngine failed to load profile")
			Return False
		End If
		___BRDebug.ExitMethod2(dm, "Success")
		Return True

	End Function

#End Region

#End Region

#Region "Create Players"

	''' <summary>
	''' Every player close tries to restart the fallback list. When the closed item is the fallback
	''' list itself, FallbackListIsRunning is cleared first. StartFallbackListPlayingAsync decides
	''' whether anything actually plays.
	''' </summary>
	Private Sub _MediaEngine_ActionEventHandler(ByVal sender As MediaPlayerBase, ByVal e As MediaPlayerState.PlayerEventArgs)
		Select Case e.Action
			Case MediaPlayerState.PlayerEventArgs.ActionEnum.eClosed
				'Happy faffing about here.
				If e?.MediaItem?.MediaId = -99 Then
					MediaEngine.FallbackListIsRunning = False
					StartFallbackListPlaying()
				Else
					StartFallbackListPlaying()
				End If
				If My.Application.EngineHostSettings.LoggingLevel >= MediaEngCoreShared.LoggingLevelEnum.eLL_Items Then
					' The sender is cast to MediaDeviceBase to get its Reference, with an empty
					' string when that is Nothing.
					MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.ePlayer, If(CStr(CType(sender, MediaDeviceBase)?.Reference), ""), Localisation.My.Resources.GeneralResources.ClosedText)
				End If
			Case MediaPlayerState.PlayerEventArgs.ActionEnum.eOpened
				If My.Application.EngineHostSettings.LoggingLevel >= MediaEngCoreShared.LoggingLevelEnum.eLL_Items Then
					MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.ePlayer, If(CStr(CType(sender, MediaDeviceBase)?.Reference), ""), String.Format(Localisation.My.Resources.GeneralResources.OpenedValueText, e?.MediaItem?.ToString()))
				End If
		End Select
	End Sub

	''' <summary>
	''' Requires an engine and a loaded profile, and returns a failed BooleanResult carrying the
	''' reported message otherwise. A failed creation result from the engine is returned unchanged.
	''' </summary>
	Public Async Function CreateMediaPlayersAsync(ByVal silentMode As Boolean) As Task(Of BooleanResult)
		Const dm As DebugMode = DebugMode.eProc : ___BRDebug.EnterMethod2(dm, "")

		If _MediaEngine Is Nothing Then
			Dim msg = ___BRDebug.ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.CreatingMediaPlayersMediaEngineNotCreatedErrorText, Nothing, silentMode)
			___BRDebug.ExitMethod2(dm, "no Media Engine")
			Return New BooleanResult(False) With {.FailMessage = msg}
		End If

		'We know its the first media engine in the Host.
		Dim engine = MediaEngine

		If engine.ProfileName = "" Then
			Dim msg = ___BRDebug.ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.CreatingMediaPlayersNoProfileErrorText, Nothing, silentMode)
			___BRDebug.ExitMethod2(dm, "no profilename in Media Engine")
			Return New BooleanResult(False) With {.FailMessage = msg}
		End If

		Dim bResult = Await engine.CreatePlayersAsync(MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.eStandard, silentMode)
		' A Nothing result makes this comparison Nothing, which If treats as not True, so the Else
		' branch runs and attaches handlers.
		If bResult?.Result = False Then
			___BRDebug.ExitMethod2(dm, "mediaEngine failed to create its players")
			Return bResult
		Else
			'Subscribe to the Player Did Something events.
			For x = 1 To engine.MediaPlayers.NumberPlayers
				' Players are indexed from 1 to NumberPlayers. Error reporting is switched off per
				' player, and each player's open/close events are routed to the handler above.
				With engine.MediaPlayers.Players(x)
					.SetReportErrors(False)
					AddHandler .ActionEvent, AddressOf _MediaEngine_ActionEventHandler
				End With
			Next
		End If
		engine = Nothing

		___BRDebug.ExitMethod2(dm, "Success")
		Return BooleanResult.TrueResult

	End Function

	''' <summary>
	''' Handlers are removed before the players are terminated, so closes raised during shutdown do
	''' not reach the handler and restart the fallback list. Clearing the property also detaches the
	''' Handles subscriptions.
	''' </summary>
	Public Async Function TerminateMediaEngineAsync() As Task
		Const dm As DebugMode = DebugMode.eProc : ___BRDebug.EnterMethod2(dm, "")

		If _MediaEngine Is Nothing Then
			___BRDebug.ExitMethod("No engine to terminate")
			Return
		End If

		Dim engine = _MediaEngine

		For Each mp In engine.MediaPlayers.Players.Values
			RemoveHandler mp.ActionEvent, AddressOf _MediaEngine_ActionEventHandler
		Next

		Await engine.TerminatePlayersAsync()

		engine = Nothing
		MediaEngine = Nothing

		___BRDebug.ExitMethod2(dm, "")
	End Function

#End Region

#Region "Fallback list"

	''' <summary>
	''' Sends the new play-log count to both group names for this station (flag False and True).
	''' Exceptions are swallowed so a SignalR failure does not propagate back into the engine's
	''' event.
	''' </summary>
	Private Sub _MediaEngine_NewPlayLogsAvailableEvent(ByVal sender As GaldeLio.MyriadMediaEngineCore6.MediaEngine, ByVal e As GaldeLio.MyriadMediaEngineCore6.MediaEngine.NewPlayLogsAvailableEventArgs) Handles _MediaEngine.NewPlayLogsAvailableEvent
		Try
			' Get the signalR hub of my manager type, so that I can trigger client proxy calls from here.
			Dim HubContext = GlobalHost.ConnectionManager.GetHubContext(Of EngineHostManager, IEngineHostManagerCallback)
			If HubContext IsNot Nothing Then
				HubContext.Clients.Group(SharedFn.GetMediaEngineGroupName(_MultiStationId, False)).PlayLogsAvailable(e.Count)
				HubContext.Clients.Group(SharedFn.GetMediaEngineGroupName(_MultiStationId, True)).PlayLogsAvailable(e.Count)
			End If
		Catch ex As Exception
		End Try

	End Sub

	''' <summary>
	''' Forwards the fallback running state to the same two groups, with the same exception
	''' swallowing.
	''' </summary>
	Private Sub _MediaEngine_FallbackListStateChanged(ByVal sender As MediaEngine, ByVal e As MediaEngine.FallbackStateChangedArgs) Handles _MediaEngine.FallbackListStateChanged
		Try
			' Get the signalR hub of my manager type, so that I can trigger client proxy calls from here.
			Dim HubContext = GlobalHost.ConnectionManager.GetHubContext(Of EngineHostManager, IEngineHostManagerCallback)
			If HubContext IsNot Nothing Then
				HubContext.Clients.Group(SharedFn.GetMediaEngineGroupName(_MultiStationId, False)).FallbackMediaListRunningChanged(e.IsRunning)
				HubContext.Clients.Group(SharedFn.GetMediaEngineGroupName(_MultiStationId, True)).FallbackMediaListRunningChanged(e.IsRunning)
			End If
		Catch ex As Exception
		End Try

	End Sub

	''' <summary>
	''' The setter is private and only the constructor uses it, so the instance stays the same and
	''' only its contents change.
	''' </summary>
	Public Property FallbackMediaList As MediaList
		Get
			Return _FallbackMediaList
		End Get
		Private Set(value As MediaList)
			If _FallbackMediaList Is Nothing OrElse Not _FallbackMediaList.Equals(value) Then
				_FallbackMediaList = value
				NotifyPropertyChanged("FallbackMediaList")
			End If
		End Set
	End Property
	Private _FallbackMediaList As MediaList

	''' <summary>
	''' Dispatcher.Invoke runs synchronously on the WPF application's thread and requires
	''' Application.Current to be set.
	''' </summary>
	Public Sub ClearFallbackMediaList()
		Dim app As System.Windows.Application = System.Windows.Application.Current
		app.Dispatcher.Invoke(Sub()

								  _FallbackMediaList.ClearItems()
								  TriggerHistoryItemEvent(MyriadMediaEngineCore6.My.Resources.MediaResources.FallbackMediaListClearedText, MediaEngCoreShared.LoggingLevelEnum.eLL_Items)

							  End Sub)
	End Sub

	''' <summary>
	''' A null list is ignored. Pauses are removed from the caller's own list, and its items are
	''' then copied into the existing fallback instance, so its -99 id and any bindings are kept.
	''' </summary>
	Public Sub SetFallbackMediaList(mediaList As MediaList)
		If mediaList Is Nothing Then Exit Sub

		mediaList.RemoveAllPauses()

		TriggerHistoryItemEvent(String.Format(MyriadMediaEngineCore6.My.Resources.MediaResources.FallbackMediaListSuppliedItemsText, mediaList.Items.Count), MediaEngCoreShared.LoggingLevelEnum.eLL_Items)
		Dim app As System.Windows.Application = System.Windows.Application.Current
		app.Dispatcher.Invoke(Sub()

								  _FallbackMediaList.ClearItems()
								  For Each item In mediaList.Items
									  _FallbackMediaList.AddItem(item)
								  Next
							  End Sub)
	End Sub

	''' <summary>
	''' A cancelled source cannot be reset, so StartFallbackListPlaying swaps in a new one when
	''' needed.
	''' </summary>
	Private _CancelFallbackListTokenSource As New CancellationTokenSource
	Private _StartFallbackPlayingTask As Task(Of Boolean)
	Public Property StopAndClearFallbackListCommand As Prism.Commands.DelegateCommand = New Prism.Commands.DelegateCommand(AddressOf StopAndClearFallbackList)
	''' <summary>
	''' Async Sub, so callers cannot await it. The fallback player is searched in any status.
	''' Closing it raises the closed event, which clears FallbackListIsRunning and tries a restart
	''' against the now-cleared list.
	''' </summary>
	Public Async Sub StopAndClearFallbackList()
		Const dm As DebugMode = DebugMode.eProc : ___BRDebug.EnterMethod2(dm, "")

		ClearFallbackMediaList()

		Dim player = _MediaEngine?.MediaPlayers?.GetPlayerByMediaId(-99, 0, MediaPlayerState.StatusEnum.eAny)
		If player IsNot Nothing Then
			Await player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eNone)
		End If

		___BRDebug.ExitMethod2(dm, "")
	End Sub

	''' <summary>
	''' Single-flight guard: while a previous task is unfinished the call is ignored, and a finished
	''' task is discarded. The new task is not awaited here; it is kept only for these completion
	''' checks.
	''' </summary>
	Friend Sub StartFallbackListPlaying()
		___BRDebug.EnterMethod()

		If _StartFallbackPlayingTask IsNot Nothing Then
			If _StartFallbackPlayingTask.IsCompleted = False Then
				___BRDebug.ExitMethod("Fallback list task already running")
				Exit Sub
			Else
				_StartFallbackPlayingTask = Nothing
			End If
		End If

		' Get a new cancel token if the previous one was cancelled.
		If _CancelFallbackListTokenSource.IsCancellationRequested Then
			_CancelFallbackListTokenSource = New CancellationTokenSource
		End If

		_StartFallbackPlayingTask = StartFallbackListPlayingAsync(_CancelFallbackListTokenSource.Token)
		___BRDebug.ExitMethod()
	End Sub

	''' <summary>
	''' Cancels only a pending task. The token source is replaced later by StartFallbackListPlaying,
	''' not here.
	''' </summary>
	Friend Sub CancelStartFallbackListPlaying()
		___BRDebug.EnterMethod()

		If _StartFallbackPlayingTask Is Nothing Then
			___BRDebug.ExitMethod("No Fallback task")
			Exit Sub
		Else
			If _StartFallbackPlayingTask.IsCompleted Then
				_StartFallbackPlayingTask = Nothing
				___BRDebug.ExitMethod("Fallback List Task already completed")
				Exit Sub
			End If
		End If

		_CancelFallbackListTokenSource.Cancel()

		___BRDebug.ExitMethod("Success")
	End Sub

	''' <summary>
	''' The fallback list plays only unattended: any connected engine client stops it. The
	''' one-second wait is followed by a second cancellation check, which catches a cancel issued
	''' during the wait.
	''' </summary>
	Private Async Function StartFallbackListPlayingAsync(ByVal token As CancellationToken) As Task(Of Boolean)
		Const dm As DebugMode = DebugMode.eProc : ___BRDebug.EnterMethod2(dm, "")

		If token.IsCancellationRequested Then
			___BRDebug.ExitMethod2(dm, "Task Cancelled before start")
			Return False
		End If

		If EngineHostManager.GetClientCount > 0 Then
			___BRDebug.ExitMethod2(dm, "Still has an engine subscriber")
			Return False
		End If

		Await Task.Delay(1000)

		If token.IsCancellationRequested Then
			___BRDebug.ExitMethod2(dm, "Task Cancelled after delay")
			Return False
		End If

		If _FallbackMediaList Is Nothing OrElse _FallbackMediaList.FullCount <= 0 Then
			___BRDebug.ExitMethod2(dm, "Fallback list is empty")
			Return False
		End If


		If _MediaEngine Is Nothing Then
			___BRDebug.ExitMethod2(dm, "No media Engine")
			Return False
		End If

		With _MediaEngine.MediaPlayers

			' All players must be idle. For example, with 4 players and only 3 in Ready, Opening
			' or Cueing, 3 < 4 and the method exits.
			Dim activeCount = .GetAvailablePlayerCount(MediaPlayerState.StatusEnum.eReady Or MediaPlayerState.StatusEnum.eOpening Or MediaPlayerState.StatusEnum.eCueing)
			If activeCount < .NumberPlayers Then
				___BRDebug.ExitMethod2(dm, "At least one player still running")
				Return False
			End If

			' The player is chosen by the content type of the list's summary item.
			Dim player = .GetAvailablePlayer(_FallbackMediaList.SummaryMediaItem.ContentType)
			If player Is Nothing Then
				___BRDebug.ExitMethod2(dm, "No available player")
				Return False
			End If

			' The prepared list keeps the fallback MediaId (-99) so its later close is recognised.
			' Rotation and collection items are resolved at the current UTC time, preferring
			' ItemsList over ItemToPlay; an item that resolves to neither is dropped.
			Dim prepList = New MediaList() With {.MediaId = _FallbackMediaList.MediaId}

			For Each Item In _FallbackMediaList.Items
				Select Case Item.MediaItem.ContentType
					Case MyriadCore6.MediaContentTypesEnum.eCustomSelectRotationFromPool, MyriadCore6.MediaContentTypesEnum.eCustomSelectRotationFromGroup, MyriadCore6.MediaContentTypesEnum.eCustomSelectRotationCollection, MyriadCore6.MediaContentTypesEnum.eCustomSelectTypeCollection
						Dim resolveResults = MediaEngCoreShared.ResolveActualMediaToPlay(Item.MediaItem, Nothing, Nothing, DateTime.UtcNow, MediaEngCoreShared.ResolveActualMediaToPlayOptionsEnum.eNone)
						If resolveResults.ItemsList IsNot Nothing Then
							prepList.AddRange(resolveResults.ItemsList)
						ElseIf resolveResults.ItemToPlay IsNot Nothing Then
							prepList.AddItem(resolveResults.ItemToPlay)
						End If
					Case Else
						prepList.AddItem(Item)
				End Select
			Next

			Dim didCue = Await player.CueListAsync(prepList, Nothing)
			' FallbackListIsRunning is set only after a successful cue and before play starts. The
			' logged count is the source list's items, not the resolved prepList.
			If didCue Then
				MediaEngine.FallbackListIsRunning = True

				Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eNone)
				TriggerHistoryItemEvent(String.Format(MyriadMediaEngineCore6.My.Resources.MediaResources.FallbackMediaListTriggeredItemsText, _FallbackMediaList.Items.Count), MediaEngCoreShared.LoggingLevelEnum.eLL_Actions)
				___BRDebug.ExitMethod2(dm, "List running")
				Return True
			Else
				___BRDebug.ExitMethod2(dm, "Failed to cue list")
				Return False
			End If

		End With

	End Function

#End Region

End Class
