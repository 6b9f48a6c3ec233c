' Handles gRPC calls that mute, unmute or schedule volume changes on this engine's media players,
' and tears down the event-stream clients. Each handler first checks `_IsAuthenticated` and then
' resolves a player from the request's `PlayerReference` via `GetMyMediaPlayer`. Mute and unmute
' also accept a zero reference, which targets every player of the engine returned by
' `GetMyMediaEngine`. `RemoveClientsAsync` works on the shared `EventStreamClients` list and holds
' `EventStreamClientsSemaphore` for the whole pass.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadMediaEngineHost6.My.Resources
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadCoreGrpc6.MediaEngine
Imports GaldeLio.MyriadMediaEngineCore6
Imports MediaEngine = GaldeLio.MyriadMediaEngineCore6.MediaEngine
Imports GaldeLio.MyriadMediaEngineCore6.EventArgs
Imports GaldeLio.MyriadMediaEngineHost6.Utilities
Imports GaldeLio.SmoothStream6
Imports Grpc.Core
Imports Newtonsoft.Json
Imports GaldeLio.MyriadCoreGrpc6.Playlist
Imports GaldeLio.Common6.Enums
Imports GaldeLio.Common6.EventArgs
Imports GaldeLio.MyriadCoreGrpc6.Quote

Namespace Connections.GrpcConnections
	Partial Public Class EngineHostManagerGrpc
		Inherits MediaEngineBase

		Public Overrides Async Function Mute(ByVal request As MuteRequest, ByVal context As ServerCallContext) As Task(Of GBooleanResult)
			___BRDebug.EnterMethod2(DebugMode.Info, $"Player: {request?.PlayerReference}, Duration: {request?.DurationSeconds}")
			' The login check comes before any request field is read, so an unauthenticated caller
			' only ever gets an Unauthenticated status.
			If Not _IsAuthenticated Then
				___BRDebug.ExitMethod2(DebugMode.Info, "not logged in")
				Throw New RpcException(New Status(StatusCode.Unauthenticated, GeneralResources.NotLoggedInText))
			End If

			Dim gRequest As MuteRequest = request
			' A reference of zero means "all players", so only a non-zero value is looked up.
			If gRequest.PlayerReference <> 0 Then
				'get player for ref
				Dim player As MediaPlayerBase = GetMyMediaPlayer(gRequest.PlayerReference)
				If player Is Nothing Then
					___BRDebug.ExitMethod2(DebugMode.Info, $"Player not found {gRequest.PlayerReference}")
					' An unknown reference is reported to the caller as an OutOfRange status, not
					' as a false result.
					Throw New RpcException(New Status(StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
				End If

				' The duration is given in seconds, so a `DurationSeconds` of 3 becomes a
				' three-second span passed to the player.
				Dim result As Boolean = Await player.MuteOutputAsync(TimeSpan.FromSeconds(request.DurationSeconds))
				___BRDebug.ExitMethod2(DebugMode.Info, $"Result:{result}")
				Return New GBooleanResult() With {.Result = result}
			Else
				Dim theEngine As MediaEngine = GetMyMediaEngine()
				' If the engine, its player collection or its values are Nothing or empty, the
				' loop is skipped and the call still returns True.
				If theEngine?.MediaPlayers?.Players?.Values?.HasItems Then
					For Each player As MediaPlayerBase In theEngine.MediaPlayers.Players.Values
						' The returned task is not awaited, so every player's mute is started
						' without waiting and no individual outcome is collected; this is why the
						' reply is a fixed True.
						player.MuteOutputAsync(TimeSpan.FromSeconds(request.DurationSeconds))
					Next
				End If

				___BRDebug.ExitMethod2(DebugMode.Info, "Result:AssumeTrue")
				Return New GBooleanResult() With {.Result = True}
			End If
		End Function

		Public Overrides Async Function UnMute(request As UnMuteRequest, context As ServerCallContext) As Task(Of GBooleanResult)
			___BRDebug.EnterMethod2(DebugMode.Info, $"Player: {request?.PlayerReference}, Duration: {request?.DurationSeconds}")
			If Not _IsAuthenticated Then
				___BRDebug.ExitMethod2(DebugMode.Info, "not logged in")
				Throw New RpcException(New Status(StatusCode.Unauthenticated, GeneralResources.NotLoggedInText))
			End If

			Dim gRequest As UnMuteRequest = request
			' Same split as Mute: a non-zero reference targets one player, and zero targets all of
			' them.
			If gRequest.PlayerReference <> 0 Then
				'get player for ref
				Dim player As MediaPlayerBase = GetMyMediaPlayer(gRequest.PlayerReference)
				If player Is Nothing Then
					___BRDebug.ExitMethod2(DebugMode.Info, $"Player not found {gRequest.PlayerReference}")
					Throw New RpcException(New Status(StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
				End If

				Dim result As Boolean = Await player.UnMuteOutputAsync(TimeSpan.FromSeconds(request.DurationSeconds))
				___BRDebug.ExitMethod2(DebugMode.Info, $"Result:{result}")
				Return New GBooleanResult() With {.Result = result}
			Else
				Dim theEngine As MediaEngine = GetMyMediaEngine()
				If theEngine?.MediaPlayers?.Players?.Values?.HasItems Then
					For Each player As MediaPlayerBase In theEngine.MediaPlayers.Players.Values
						' As in Mute, these tasks are started without being awaited, so their
						' results are not reflected in the reply.
						player.UnMuteOutputAsync(TimeSpan.FromSeconds(request.DurationSeconds))
					Next
				End If

				___BRDebug.ExitMethod2(DebugMode.Info, "Result:AssumeTrue")
				Return New GBooleanResult() With {.Result = True}
			End If
		End Function

		''' <summary>
		''' send ShutDownAsync to all connected clients and clear
		''' </summary>
		''' <returns></returns>
		Public Shared Async Function RemoveClientsAsync() As Task
			' The semaphore serialises this pass with any other code that takes
			' `EventStreamClientsSemaphore` around the shared client list.
			Await EventStreamClientsSemaphore.WaitAsync()
			Try
				For Each _client As MediaEngineGrpcClient In EventStreamClients
					Try
						Await _client.ShutdownAsync()
					Catch
						'dont care
					Finally
						' Disposing in Finally means each client is disposed whether or not its
						' shutdown threw.
						_client.Dispose()
					End Try
				Next

				' This is reached even when a client throws while shutting down, so the list is
				' always cleared.
				EventStreamClients.Clear()
			Catch
				'dont care
			Finally
				' Releasing in Finally keeps later waiters from blocking forever if anything above
				' throws.
				EventStreamClientsSemaphore.Release()
			End Try
		End Function

		Public Overrides Async Function AddOrUpdateVolumeChange(request As VolumeChangeRequest, context As ServerCallContext) As Task(Of GBooleanResult)
			___BRDebug.EnterMethod2(DebugMode.Info, $"Player: {request?.PlayerReference}, Change: {request?.ChangeJson}")
			If Not _IsAuthenticated Then
				___BRDebug.ExitMethod2(DebugMode.Info, "not logged in")
				Throw New RpcException(New Status(StatusCode.Unauthenticated, GeneralResources.NotLoggedInText))
			End If

			Dim gRequest As VolumeChangeRequest = request
			' There is no all-players branch here, so a zero reference goes through the normal
			' lookup.
			Dim player As MediaPlayerBase = GetMyMediaPlayer(gRequest.PlayerReference)
			If player Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Info, $"Player not found {gRequest.PlayerReference}")
				Throw New RpcException(New Status(StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
			End If

			Try
				' `ChangeJson` must hold a serialised `VolumeChange`. Malformed JSON and failures
				' inside the player both end up in the Catch below.
				Dim change As VolumeChange = JsonConvert.DeserializeObject(Of VolumeChange)(gRequest.ChangeJson)
				Dim result As Boolean = Await player.AddOrUpdateVolumeChangeAsync(change)
				___BRDebug.ExitMethod2(DebugMode.Info, $"Result:{result}")
				Return New GBooleanResult() With {.Result = result}
			Catch e As Exception
				___BRDebug.ExitMethod2(DebugMode.Info, "Failed")
				Return New GBooleanResult() With {
					.ExceptionMessage = ___BRDebug.ReportError(MediaResources.ProcessingTheVolumeChangeRequestText, e, True)
				}
			End Try
		End Function

	End Class
End Namespace
