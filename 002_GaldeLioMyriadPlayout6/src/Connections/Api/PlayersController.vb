' Exposes the playout application's media players over a Web API so that clients can read player
' state, play or cue library media items, and send transport commands such as play, pause, recue,
' seek and close. Every request first resolves a media engine through GetMediaEngine. A negative
' station id selects the application's default engine, and any other id is looked up among the
' active stations. Player commands then find one player by reference through GetMyMediaPlayer.
' When the engine or player cannot be found, the caller gets a result object carrying a failure
' message rather than an exception. Command endpoints add to per-endpoint counters held by one
' shared controller instance.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports System.Web.Http
Imports System.Web.Http.Description

Namespace Connections.Api
	Public Class PlayersController
		Inherits ApiController

		''' <summary>
		''' Set only when the constructor is called with isSharedInstance True. On the per-request
		''' instances built by the parameterless constructor it stays Nothing, so counters must
		''' always go through SharedInstance.SharedMetrics.
		''' </summary>
		Friend SharedMetrics As ObjectWatcher

		''' <summary>
		''' Created once when the type is first used. Its ObjectWatcher collects the "RESTCount"
		''' counters from every request, because each request runs on its own controller instance.
		''' </summary>
		Private Shared ReadOnly SharedInstance As New PlayersController(True)

		''' <summary>
		''' Used when Web API creates a controller for each request. It builds no watcher, which
		''' keeps metrics on the single shared instance.
		''' </summary>
		Sub New()

		End Sub

		Sub New(isSharedInstance As Boolean)
			MyBase.New
			If isSharedInstance Then
				SharedMetrics = New ObjectWatcher(Me, True, True)
			End If
		End Sub

		''' <summary>
		''' Read-only and not counted in metrics. An unknown station or player gives a Nothing value
		''' with PlayerNotFoundText. Otherwise the player is wrapped in a MediaPlayerSummaryState
		''' built at call time.
		''' </summary>
		<HttpGet()> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=False)> Public Function GetPlayerStatus(stationId As Integer, playerReference As Integer) As ObjectResult(Of MediaPlayerSummaryState)
			Dim player = GetMyMediaPlayer(stationId, playerReference)

			If player Is Nothing Then
				Return New ObjectResult(Of MediaPlayerSummaryState)(Nothing, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText)
			End If

			Return New ObjectResult(Of MediaPlayerSummaryState)(New MediaPlayerSummaryState(player))
		End Function

		''' <summary>
		''' The default of -1 selects the application's default engine. An engine with no players
		''' returns an empty list rather than a failure. Only a missing engine fails, with
		''' StationMediaEngineNotFoundText.
		''' </summary>
		<HttpGet()> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=False)> Public Function GetAllPlayersStatus(Optional stationId As Integer = -1) As ObjectResult(Of List(Of MediaPlayerSummaryState))
			Dim mediaEngine = GetMediaEngine(stationId)
			If mediaEngine Is Nothing Then Return New ObjectResult(Of List(Of MediaPlayerSummaryState))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationMediaEngineNotFoundText)

			Return New ObjectResult(Of List(Of MediaPlayerSummaryState))(mediaEngine.MediaPlayers.Players.Values.Select(Function(p) New MediaPlayerSummaryState(p)).ToList())
		End Function

		Private Function GetMediaEngine(selectedStationId As Integer) As MyriadMediaEngineCore6.MediaEngine
			' Any negative id means "default engine". The ?. returns Nothing when the application
			' object is not available.
			If selectedStationId < 0 Then
				Return MyriadPlayout6.My.MyWpfExtension.Application?.MediaEngine
			Else

				Dim ai As ActiveStationInfo = Nothing
				' Non-negative ids, including 0, are looked up only in ActiveStations. For
				' example, stationId 7 with no active entry returns Nothing.
				If MyriadPlayout6.My.MyWpfExtension.Application.ActiveStations.TryGetValue(selectedStationId, ai) Then
					Return ai.MediaEngine
				Else
					Return Nothing
				End If
			End If
		End Function

		''' <summary>
		''' Returns Nothing when either the engine or the player reference is missing. Callers
		''' report both cases with the same PlayerNotFoundText, so a bad station id and a bad player
		''' reference look the same to a client.
		''' </summary>
		Private Function GetMyMediaPlayer(selectedStationId As Integer, playerReference As Integer) As MediaPlayerBase
			Dim mediaEngine = GetMediaEngine(selectedStationId)
			If mediaEngine Is Nothing Then Return Nothing

			Dim mp As MediaPlayerBase = Nothing
			If mediaEngine.MediaPlayers.Players.TryGetValue(playerReference, mp) Then
				Return mp
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Loads a media item from the database and hands it to the application's quick-play
		''' routine. The returned integer is passed through unchanged inside IntegerResult. The
		''' optional playMode, forcePlayerIndex and playerItemTypeOrder values are copied straight
		''' into QuickPlayParams without checking here.
		''' </summary>
		<HttpPost()> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> Public Async Function PlayMediaItem(stationId As Integer, mediaId As Integer, Optional playMode As QuickPlayMediaModeEnum = QuickPlayMediaModeEnum.Normal, Optional forcePlayerIndex As Integer = 0, Optional playerItemTypeOrder As PlayerOrderSettings.ItemTypesEnum = CType(-100, PlayerOrderSettings.ItemTypesEnum)) As Threading.Tasks.Task(Of IntegerResult)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "PlayMediaItem")

			' Checked before anything else, so a missing database fails with NoDatabaseOpenText
			' even when mediaId is 0.
			If MyriadPlayout6.My.MyWpfExtension.Application?.MyriadDatabase Is Nothing Then Return New IntegerResult(0, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)

			Dim quickPlayParams As New QuickPlayParams With {.PlayMode = playMode, .ForcePlayerIndex = forcePlayerIndex, .PlayerItemTypeOrder = playerItemTypeOrder}

			' A mediaId of 0 skips the read and leaves Item as Nothing. If ReadItem yields no
			' item, Item is also Nothing. Both cases end in the NoMediaIdItemSpecifiedText failure
			' below.
			If Not (mediaId = 0) Then
				quickPlayParams.Item = MyriadPlayout6.My.MyWpfExtension.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
			End If

			If quickPlayParams Is Nothing OrElse quickPlayParams.Item Is Nothing Then
				Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoMediaIdItemSpecifiedText)
			End If

			' Unlike the player endpoints, an unresolved station is not rejected at this point.
			' The engine is resolved after the item is loaded, and if it is Nothing, that Nothing
			' is carried in the parameters to QuickPlayMediaItemAsync.
			quickPlayParams.MediaEngine = GetMediaEngine(stationId)

			' Passes this request's controller as the first argument and True as the third. The
			' awaited integer becomes the result value.
			Return New IntegerResult(Await MyriadPlayout6.My.MyWpfExtension.Application.QuickPlayMediaItemAsync(Me, quickPlayParams, True))
		End Function

		''' <summary>
		''' Mirrors PlayMediaItem step for step, with the same checks and messages, and differs only
		''' in ending at QuickCueMediaItemAsync. Changes to one usually belong in both.
		''' </summary>
		<HttpPost()> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> Public Async Function CueMediaItem(stationId As Integer, mediaId As Integer, Optional playMode As QuickPlayMediaModeEnum = QuickPlayMediaModeEnum.Normal, Optional forcePlayerIndex As Integer = 0, Optional playerItemTypeOrder As PlayerOrderSettings.ItemTypesEnum = CType(-100, PlayerOrderSettings.ItemTypesEnum)) As Threading.Tasks.Task(Of IntegerResult)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "CueMediaItem")

			If MyriadPlayout6.My.MyWpfExtension.Application?.MyriadDatabase Is Nothing Then Return New IntegerResult(0, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)

			Dim quickPlayParams As New QuickPlayParams With {.PlayMode = playMode, .ForcePlayerIndex = forcePlayerIndex, .PlayerItemTypeOrder = playerItemTypeOrder}

			If Not (mediaId = 0) Then
				quickPlayParams.Item = MyriadPlayout6.My.MyWpfExtension.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
			End If

			If quickPlayParams Is Nothing OrElse quickPlayParams.Item Is Nothing Then
				Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoMediaIdItemSpecifiedText)
			End If

			quickPlayParams.MediaEngine = GetMediaEngine(stationId)

			Return New IntegerResult(Await MyriadPlayout6.My.MyWpfExtension.Application.QuickCueMediaItemAsync(Me, quickPlayParams, True))
		End Function

		''' <summary>
		''' The transport endpoints from here to ClosePlayer share one pattern: count the call,
		''' resolve the player, fail with PlayerNotFoundText, or else await the player's own async
		''' command tagged with the RESTApi action source and wrap its Boolean.
		''' </summary>
		<HttpPost()> <Route("Play")> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> Public Async Function PlayPlayer(stationId As Integer, playerReference As Integer) As Threading.Tasks.Task(Of BooleanResult)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "PlayPlayer")
			Dim player = GetMyMediaPlayer(stationId, playerReference)

			If player Is Nothing Then
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText)
			End If

			Return New BooleanResult(Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.RESTApi))
		End Function

		''' <summary>
		''' Same flow as PlayPlayer. The Boolean reported is whatever PauseAsync returns.
		''' </summary>
		<HttpPost()> <Route("Pause")> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> Public Async Function PausePlayer(stationId As Integer, playerReference As Integer) As Threading.Tasks.Task(Of BooleanResult)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "PausePlayer")
			Dim player = GetMyMediaPlayer(stationId, playerReference)

			If player Is Nothing Then
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText)
			End If

			Return New BooleanResult(Await player.PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.RESTApi))
		End Function

		''' <summary>
		''' Same flow as PlayPlayer. The player's ReCueAsync decides the outcome.
		''' </summary>
		<HttpPost()> <Route("ReCue")> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> Public Async Function ReCuePlayer(stationId As Integer, playerReference As Integer) As Threading.Tasks.Task(Of BooleanResult)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReCuePlayer")
			Dim player = GetMyMediaPlayer(stationId, playerReference)

			If player Is Nothing Then
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText)
			End If

			Return New BooleanResult(Await player.ReCueAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.RESTApi))
		End Function

		''' <summary>
		''' numberOfSeconds is turned into a TimeSpan with TimeSpan.FromSeconds, so 90.5 becomes 1
		''' minute 30.5 seconds. Negative or out-of-range values are not checked here and go
		''' straight to the player.
		''' </summary>
		<HttpPost()> <Route("SeekActualPosition")> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> Public Async Function SeekActualPositionPlayer(stationId As Integer, playerReference As Integer, numberOfSeconds As Double) As Threading.Tasks.Task(Of BooleanResult)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SeekActualPositionPlayer")
			Dim player = GetMyMediaPlayer(stationId, playerReference)

			If player Is Nothing Then
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText)
			End If

			Return New BooleanResult(Await player.SeekActualPositionAsync(TimeSpan.FromSeconds(numberOfSeconds), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.RESTApi))
		End Function

		''' <summary>
		''' seekPercentage is forwarded as given, with no range check at this level. Its scale is
		''' decided by the player's SeekActualPercentAsync.
		''' </summary>
		<HttpPost()> <Route("SeekActualPercent")> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> Public Async Function SeekActualPercentPlayer(stationId As Integer, playerReference As Integer, seekPercentage As Double) As Threading.Tasks.Task(Of BooleanResult)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SeekActualPercentPlayer")
			Dim player = GetMyMediaPlayer(stationId, playerReference)

			If player Is Nothing Then
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText)
			End If

			Return New BooleanResult(Await player.SeekActualPercentAsync(seekPercentage, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.RESTApi))
		End Function

		''' <summary>
		''' Converts seconds the same way as SeekActualPositionPlayer, but calls the player's
		''' SeekPositionAsync.
		''' </summary>
		<HttpPost()> <Route("SeekPosition")> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> Public Async Function SeekPositionPlayer(stationId As Integer, playerReference As Integer, numberOfSeconds As Double) As Threading.Tasks.Task(Of BooleanResult)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SeekPositionPlayer")
			Dim player = GetMyMediaPlayer(stationId, playerReference)

			If player Is Nothing Then
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText)
			End If

			Return New BooleanResult(Await player.SeekPositionAsync(TimeSpan.FromSeconds(numberOfSeconds), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.RESTApi))
		End Function

		''' <summary>
		''' Forwards the raw percentage to SeekPercentAsync, in the same way as
		''' SeekActualPercentPlayer.
		''' </summary>
		<HttpPost()> <Route("SeekPercent")> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> Public Async Function SeekPercentPlayer(stationId As Integer, playerReference As Integer, seekPercentage As Double) As Threading.Tasks.Task(Of BooleanResult)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SeekPercentPlayer")
			Dim player = GetMyMediaPlayer(stationId, playerReference)

			If player Is Nothing Then
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText)
			End If

			Return New BooleanResult(Await player.SeekPercentAsync(seekPercentage, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.RESTApi))
		End Function

		''' <summary>
		''' Closing goes through the same lookup, so an unknown player returns False with
		''' PlayerNotFoundText.
		''' </summary>
		<HttpPost()> <Route("Close")> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> Public Async Function ClosePlayer(stationId As Integer, playerReference As Integer) As Threading.Tasks.Task(Of BooleanResult)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ClosePlayer")
			Dim player = GetMyMediaPlayer(stationId, playerReference)

			If player Is Nothing Then
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText)
			End If

			Return New BooleanResult(Await player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.RESTApi))
		End Function

		''' <summary>
		''' Hidden from API documentation and not counted in metrics. Only engines whose PlayersType
		''' is UseRemotePlayers can reload settings, by forwarding settingsToReload to the remote
		''' client. Any other type returns a BooleanResult holding only a FailMessage.
		''' </summary>
		<HttpPost()> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> <ApiExplorerSettings(IgnoreApi:=True)> Public Async Function ReloadMediaEngineSettings(stationId As Integer, settingsToReload As String) As Threading.Tasks.Task(Of BooleanResult)
			Dim me6 = GetMediaEngine(stationId)
			If me6 Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationMediaEngineNotFoundText)

			Select Case me6.PlayersType
				Case MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.UseRemotePlayers
					Return Await me6.RemoteMediaEngineClient.ReloadRemoteMediaEngineSettingsAsync(settingsToReload)

				Case Else
					Return New BooleanResult With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ThisMediaEngineTypeDoesNotSupportReloadingItsSettingsDynamicallyText}
			End Select
		End Function

		''' <summary>
		''' The request object is bound from the HTTP body. It is forwarded untouched to the remote
		''' engine client, and only for UseRemotePlayers engines.
		''' </summary>
		<HttpPost()> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=True)> <ApiExplorerSettings(IgnoreApi:=True)> Public Async Function ConnectToLiveEngine(stationId As Integer, <FromBody> request As MyriadCoreGrpc6.ConnectToLiveEngineRequest) As Threading.Tasks.Task(Of VoidResult)
			Dim me6 = GetMediaEngine(stationId)
			If me6 Is Nothing Then Return New VoidResult(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationMediaEngineNotFoundText)

			Select Case me6.PlayersType
				Case MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.UseRemotePlayers
					Return Await me6.RemoteMediaEngineClient.ConnectToLiveEngineAsync(request)

				Case Else
					Return New VoidResult With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ThisMediaEngineTypeDoesNotSupportRequestingConnectionsToLiveEngineText}
			End Select
		End Function

		''' <summary>
		''' Hidden and read-only. Unlike the other endpoints, its two failure messages are literal
		''' English strings rather than resource texts. Only remote-player engines return encoder
		''' state.
		''' </summary>
		<HttpGet()> <Authorize()> <AuthorizeByApiKey(NeedsWritePermission:=False)> <ApiExplorerSettings(IgnoreApi:=True)> Public Async Function GetEncodersState(stationId As Integer) As Threading.Tasks.Task(Of ObjectResult(Of List(Of String)))
			Dim me6 = GetMediaEngine(stationId)
			If me6 Is Nothing Then Return New ObjectResult(Of List(Of String))(Nothing, "Station/Media Engine not found")

			Select Case me6.PlayersType
				Case MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.UseRemotePlayers
					Return Await me6.RemoteMediaEngineClient.GetEncodersStateAsync()

				Case Else
					Return New ObjectResult(Of List(Of String))(Nothing, "This media engine type does not support encoders")
			End Select
		End Function

	End Class

End Namespace
