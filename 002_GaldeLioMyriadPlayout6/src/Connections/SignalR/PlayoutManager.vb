Imports System.Collections.Concurrent
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl.Features.Breaks
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl.Features.RepeatPreventer
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Splits

Namespace Connections.SignalR

	Partial Public Class PlayoutManager
		Inherits EngineManagerBase(Of IPlayoutManagerCallback)
		Implements IPlayoutManager

		''' <summary>
		''' Handles the SignalR hub side of playout, keeping per-connection state: the station each
		''' caller has selected, whether the connection is authenticated, and the remote split
		''' players tied to it. Calls resolve the caller's station from the SelectedStationId kept
		''' in caller state. When that id is negative, most resolvers fall back to the first active
		''' station key. The getters for user, profile, settings, database and selected station
		''' check IsAuthenticated first and return a result carrying an error message instead of
		''' throwing. On disconnect, the connection's authentication entry, split slaves, split
		''' control and split player event handlers are removed.
		''' </summary>
		Private ReadOnly Property MetricsWatcher As New ObjectWatcher(Me)

		''' <summary>
		''' Shared across all hub instances and keyed by connection id. Hub instances are created
		''' per call, so per-connection objects must live in shared state like this for
		''' RemoveSplitPlayer to find them later.
		''' </summary>
		Private Shared ReadOnly SplitPlayers As New ConcurrentDictionary(Of String, RemoteSplitPlayer)

		''' <summary>
		''' Only the presence of a connection id as a key matters here. IsAuthenticated never reads
		''' the Boolean value. Entries are removed in OnDisconnected.
		''' </summary>
		Private Shared ReadOnly AuthenticatedConnections As New ConcurrentDictionary(Of String, Boolean)

		Public Overrides Function OnConnected() As Task
			Return MyBase.OnConnected()
		End Function

		Public Overrides Function OnDisconnected(stopCalled As Boolean) As Task
			' The whole cleanup sits in a Try with an empty Catch. An exception part way through
			' skips the remaining steps, but MyBase.OnDisconnected is still called.
			Try
				Dim contextId As String = Context.ConnectionId
				AuthenticatedConnections.TryRemove(contextId, Nothing)
				My.Application.SharedWebServiceHost.RemoveConnection(contextId)
				' Every active station is checked, because the closing connection may be a remote
				' split slave or the split controller of any station. Only stations whose
				' SplitManager is the concrete SplitManager type are handled.
				For Each activeStation As ActiveStationInfo In My.Application.ActiveStations.Values
					If TypeOf (activeStation.SplitManager) Is SplitManager Then
						Dim stationSplitManager As SplitManager = CType(activeStation.SplitManager, SplitManager)
						Dim remoteSplit As RemoteSplitPlayer = stationSplitManager.GetRemoteSlaveByContextId(Context.ConnectionId)
						If remoteSplit IsNot Nothing Then
							stationSplitManager.RemoveSplit(remoteSplit)
						End If
						' However, if this connection is the current controller....
						If stationSplitManager.IsConnectionController(contextId) Then
							' The controller is cleared before the release starts, with reason
							' ClientDisconnect. ReleaseConnectionAsync is not awaited, so the loop
							' moves on to the next station straight away.
							stationSplitManager.SplitController = Nothing
							stationSplitManager.ReleaseConnectionAsync(MyriadDatabaseCore6.OnAirControl.ReleaseReasonEnum.ClientDisconnect)
						End If
					End If
				Next
				' Drops the connection's entry from the shared SplitPlayers map and detaches its
				' handlers, even when no station held it as a split.
				RemoveSplitPlayer(Context.ConnectionId)
			Catch ex As Exception
			End Try

			Return MyBase.OnDisconnected(stopCalled)
		End Function

		''' <summary>
		''' Detaches all five event handlers, so the removed RemoteSplitPlayer no longer raises
		''' events into this hub's handler methods.
		''' </summary>
		Private Sub RemoveSplitPlayer(connectionId As String)
			If String.IsNullOrWhiteSpace(connectionId) = True Then
				' This case can only occur in Embedded mode, when RPC connects to SignalR
				Exit Sub
			End If

			Dim removedSplitPlayer As RemoteSplitPlayer = Nothing
			' TryRemove succeeds at most once per id, so a repeated call for the same connection
			' does not run RemoveHandler a second time.
			If SplitPlayers.TryRemove(connectionId, removedSplitPlayer) = True Then
				RemoveHandler removedSplitPlayer.SendSplitGroupAction, AddressOf HandleSendSplitGroupAction
				RemoveHandler removedSplitPlayer.SendSplitBreakAction, AddressOf HandleSendSplitBreakAction
				RemoveHandler removedSplitPlayer.SendNowPlayingInformation, AddressOf HandleSendSplitNowPlayingInformation
				RemoveHandler removedSplitPlayer.SendCurrentShowInformation, AddressOf HandleSendCurrentShowInformation
				RemoveHandler removedSplitPlayer.SendSocialMessage, AddressOf HandleSendSocialMessage
			End If
		End Sub

		Public Overrides Function OnReconnected() As Task
			Try
				Dim contextId As String = Context.ConnectionId
			Catch ex As Exception
			End Try
			Return MyBase.OnReconnected()
		End Function

		''' <summary>
		''' The selection is stored in SignalR caller state, so each client connection carries its
		''' own choice rather than sharing one value across connections.
		''' </summary>
		Private Sub SetSelectedStationId(stationId As Integer)
			Clients.CallerState.SelectedStationId = stationId
		End Sub

		''' <summary>
		''' Returns -1 when nothing was stored. Val parses the stored object and CInt rounds the
		''' result. For example, "3" gives 3, "2.6" gives 3, and non-numeric text gives 0.
		''' </summary>
		Private Function GetSelectedStationId() As Integer
			Dim selectedStationId As Object = Clients.CallerState.SelectedStationId
			If selectedStationId Is Nothing Then
				Return -1
			End If
			Return CInt(Val(selectedStationId))
		End Function

		''' <summary>
		''' A negative id falls back to the first ActiveStations key. If there are no active
		''' stations, FirstOrDefault yields 0, and the result stays Nothing unless station 0 exists.
		''' </summary>
		Private Function GetSelectedStation() As ActiveStationInfo
			Dim stationId As Integer = GetSelectedStationId()
			If stationId < 0 Then
				' 6.1 - Can't use -1 to mean the first station in Multi-Source mode...
				stationId = My.Application.ActiveStations.Keys.FirstOrDefault
			End If

			Dim activeStation As ActiveStationInfo = Nothing
			My.Application.ActiveStations.TryGetValue(stationId, activeStation)

			Return activeStation
		End Function

		''' <summary>
		''' A negative id is stored as is, with no lookup. Later resolvers treat it as the first
		''' active station, or, in GetMyMediaEngine, as the application-wide engine. A non-negative
		''' id is stored only if that station is active. Otherwise the previous selection is kept
		''' and False is returned with a message.
		''' </summary>
		Public Function StationSelect(stationId As Integer) As BooleanResult Implements IPlayoutManager.StationSelect
			Dim DebugHeader As String = BeginMethodDebug("stationId: {0}", stationId)
			If stationId < 0 Then
				' Select all at once
				SetSelectedStationId(stationId)
				EndMethodDebug("Shared", DebugHeader)
				Return New BooleanResult(True)
			End If

			Dim activeStation As ActiveStationInfo = Nothing
			If My.Application.ActiveStations.TryGetValue(stationId, activeStation) = True Then
				SetSelectedStationId(stationId)
				EndMethodDebug($"found station", DebugHeader)
				Return New BooleanResult(True)
			End If

			EndMethodDebug($"{MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText}", DebugHeader)
			Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationNotFound0Text, stationId))
		End Function

		Public Function StationSelectBySplitExternalReference(externalReference As String) As BooleanResult Implements IPlayoutManager.StationSelectBySplitExternalReference
			Dim DebugHeader As String = BeginMethodDebug("externalReference: {0}", externalReference)

			If String.IsNullOrWhiteSpace(externalReference) = True Then
				EndMethodDebug("No external reference", DebugHeader)
				Dim errorMessage As String = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoSplitExternalReferenceSuppliedText
				Return New BooleanResult(False, errorMessage)
			End If

			' Ordering by StationType before FirstOrDefault means that when several stations share
			' the external reference, the one with the lowest StationType is selected.
			Dim activeStation As ActiveStationInfo = (From stationKvp In My.Application.ActiveStations
													  Order By stationKvp.Value.StationInfo.StationType
													  Where stationKvp.Value.StationInfo.ExternalReference = externalReference
													  Select stationKvp.Value).FirstOrDefault
			If activeStation IsNot Nothing Then
				SetSelectedStationId(activeStation.StationInfo.StationId)
				EndMethodDebug($"found station", DebugHeader)
				Return New BooleanResult(True)
			End If

			EndMethodDebug($"{MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText}", DebugHeader)
			Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationNotFoundByReference0Text, externalReference))
		End Function

		''' <summary>
		''' A connection counts as authenticated only when its id is a key in
		''' AuthenticatedConnections.
		''' </summary>
		Public Overrides Function IsAuthenticated() As Boolean
			Return AuthenticatedConnections.ContainsKey(Context.ConnectionId)
		End Function

		Public Function GetCurrentUser() As ObjectResult(Of MyriadUser) Implements IPlayoutManager.GetCurrentUser
			If IsAuthenticated() = False Then
				Return New ObjectResult(Of MyriadUser)(Nothing, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
			End If

			Return New ObjectResult(Of MyriadUser)(My.Application.SharedWebServiceHost.CurrentUser)
		End Function

		Public Overrides Function GetProfileName() As StringResult
			If IsAuthenticated() = False Then
				Return New StringResult(Nothing, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
			End If

			' The null-conditional chain returns a result with a Nothing profile name, instead of
			' throwing, when the application or its shared settings are missing.
			Return New StringResult(My.Application?.SharedSettings?.ProfileName)
		End Function

		Public Function GetSettings() As ObjectResult(Of IPlayoutManager.Settings) Implements IPlayoutManager.GetSettings
			If IsAuthenticated() = False Then
				Return New ObjectResult(Of IPlayoutManager.Settings)(Nothing, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
			End If

			' Unlike the neighbouring fields, ForceQaeMode is read without ?., so PlayoutSettings
			' and its Qae settings must be present when this runs.
			Dim settingsResult As New IPlayoutManager.Settings With {
				.ProfileName = My.Application?.SharedSettings?.ProfileName,
				.Guid = My.Application?.PlayoutSettings?.Guid,
				.ForceQaeMode = My.Application.PlayoutSettings.Qae.ForceQaeMode
			}
			settingsResult.OnAirControlSettings = My.Application?.PlayoutSettings?.OnAirControl

			' 6.1
			If My.Application?.PlayoutSettings?.MultiStationEnabled = True Then
				settingsResult.MultiStationMode = True
			End If

			' MediaPlayers communication changes...
			If My.Application?.MediaEngine IsNot Nothing Then
				With My.Application.MediaEngine
					settingsResult.MediaEnginePlayersType = .PlayersType
					settingsResult.MediaEngineInstanceGuid = .InstanceGuid
				End With
			End If

			Return New ObjectResult(Of IPlayoutManager.Settings)(settingsResult)
		End Function

		Public Function DatabaseGetDescription() As ObjectResult(Of DatabaseDescription) Implements IPlayoutManager.DatabaseGetDescription
			If IsAuthenticated() = False Then
				Return New ObjectResult(Of DatabaseDescription)(Nothing, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
			End If

			If My.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of DatabaseDescription)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
			' DBConnect is blanked on the value returned by GetCopy, so the database connection
			' string is not sent to the client.
			Dim copy As DatabaseDescription = My.Application.MyriadDatabase.DatabaseDescription.GetCopy
			copy.DBConnect = ""
			Return New ObjectResult(Of DatabaseDescription)(copy)
		End Function

		Public Function DatabaseGetSettings() As ObjectResult(Of DatabaseSettings) Implements IPlayoutManager.DatabaseGetSettings
			If IsAuthenticated() = False Then
				Return New ObjectResult(Of DatabaseSettings)(Nothing, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
			End If

			If My.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of DatabaseSettings)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
			Dim settings As DatabaseSettings = My.Application.MyriadDatabase.DatabaseSettings
			Return New ObjectResult(Of DatabaseSettings)(settings)
		End Function

		Public Function StationGetSelectedInformation() As ObjectResult(Of StationInfo) Implements IPlayoutManager.StationGetSelectedInformation
			If IsAuthenticated() = False Then
				Return New ObjectResult(Of StationInfo)(Nothing, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
			End If
			If My.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of StationInfo)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)

			' This uses the same negative-id fallback as GetSelectedStation. A station that is not
			' active is reported as StationNotOpen rather than StationNotFound.
			Dim stationId As Integer = GetSelectedStationId()
			Dim DebugHeader As String = String.Format($"Resolved SelectedStationId: '{stationId}'")
			Append(DebugHeader)
			If stationId < 0 Then
				' 6.1 - Can't use -1 to mean the first station in Multi-Source mode...
				stationId = My.Application.ActiveStations.Keys.FirstOrDefault
			End If

			Dim activeStation As ActiveStationInfo = Nothing
			If My.Application.ActiveStations.TryGetValue(stationId, activeStation) = False Then
				Return New ObjectResult(Of StationInfo)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)
			End If

			Return New ObjectResult(Of StationInfo)(activeStation?.StationInfo)
		End Function

		Public Function StationGetSelectedSettings() As ObjectResult(Of StationSettings) Implements IPlayoutManager.StationGetSelectedSettings
			If IsAuthenticated() = False Then
				Return New ObjectResult(Of StationSettings)(Nothing, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
			End If
			If My.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of StationSettings)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)

			Dim stationId As Integer = GetSelectedStationId()
			Dim DebugHeader As String = String.Format($"Resolved SelectedStationId: '{stationId}'")
			Append(DebugHeader)
			If stationId < 0 Then
				' 6.1 - Can't use -1 to mean the first station in Multi-Source mode...
				stationId = My.Application.ActiveStations.Keys.FirstOrDefault
			End If

			' Settings come from the database, not from ActiveStations, so this can succeed for a
			' station id that is not currently active.
			Dim selectedSettings As StationSettings = My.Application.MyriadDatabase.GetStationSettings(stationId, True)
			If selectedSettings Is Nothing Then
				Return New ObjectResult(Of StationSettings)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
			End If

			Return New ObjectResult(Of StationSettings)(selectedSettings)
		End Function

		Protected Overrides Function GetMyMediaEngine() As MyriadMediaEngineCore6.MediaEngine
			' A negative selection returns the application-wide media engine rather than the first
			' station's engine. A non-negative id that is not active returns Nothing.
			Dim stationId As Integer = GetSelectedStationId()
			If stationId < 0 Then
				' 6.1 - Can't use -1 to mean the first station in Multi-Source mode...
				Return My.Application?.MediaEngine
			End If

			Dim activeStation As ActiveStationInfo = Nothing
			If My.Application.ActiveStations.TryGetValue(stationId, activeStation) = True Then
				Return activeStation.MediaEngine
			End If

			Return Nothing
		End Function

		Protected Overrides Function GetMyMediaPlayer(playerReference As Integer) As MyriadMediaEngineCore6.MediaPlayerBase
			Dim stationId As Integer = GetSelectedStationId()
			Dim DebugHeader As String = String.Format($"Resolved SelectedStationId: '{stationId}'")
			Append(DebugHeader, DebugMode.Debug)
			Dim mediaPlayerHost As MediaPlayerHost(Of PlayoutManager) = Nothing
			' The cache key uses the raw selected id with no fallback. With no selection, asking
			' for player 2 looks up (-1, 2). Tuple keys compare by value, so a freshly built tuple
			' matches a stored one.
			If My.Application.SharedWebServiceHost.MediaPlayerHostCache.TryGetValue(New Tuple(Of Integer, Integer)(stationId, playerReference), mediaPlayerHost) = True Then
				Return mediaPlayerHost?.MediaPlayer
			End If

			Return Nothing
		End Function

	End Class

End Namespace
