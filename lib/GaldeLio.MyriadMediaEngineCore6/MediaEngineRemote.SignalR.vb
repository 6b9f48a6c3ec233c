Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.SmoothStream6
Imports Microsoft.AspNet.SignalR.Client

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>
    ''' A media engine host reached over SignalR (its hub EngineHostManager): the players' calls go
    ''' to the hub, and its players' events come back from the groups the hub joins this client to.
    ''' </summary>
    Partial Public Class MediaEngineRemote
        ''' <summary>
        ''' Kept so that DisconnectAsync can stop it.
        ''' </summary>
        Private _HubConnection As HubConnection
        ''' <summary>
        ''' When this is set, the connection uses SignalR. RetrievePlayLogsAsync and the playout
        ''' calls check it first to choose the hub over _Client.
        ''' </summary>
        Private _Hub As IHubProxy

        ''' <summary>Connects to the hub at address ("host:port"), asks for the players' events, makes a remote player for each of the host's players, and reads whether it plays its fallback list.</summary>
        Friend Async Function ConnectSignalRAsync(address As String) As Task(Of BooleanResult)
            Try
                _HubConnection = New HubConnection($"http://{address}/{SharedFn.MediaEngineHostServiceBasePath}/", useDefaultUrl:=False)
                _Hub = _HubConnection.CreateHubProxy("EngineHostManager")
                ' Handlers are registered before Start. Each one routes by player reference, and
                ' an unknown reference makes RemotePlayer return Nothing, so the ?. drops the
                ' event.
                _Hub.On(Of Integer, PlayerEventArgs)("Action", Sub(reference, e) RemotePlayer(reference)?.Action(e))
                _Hub.On(Of Integer, MediaItem)("MediaItemChanged", Sub(reference, item) RemotePlayer(reference)?.MediaItemChanged(item))
                _Hub.On(Of Integer, ItemCuedEventArgs)("ItemCued", Sub(reference, e) RemotePlayer(reference)?.ItemCued(e))
                _Hub.On(Of Integer, PositionLevelChangedEventArgs)("PositionLevelsChanged", Sub(reference, e) RemotePlayer(reference)?.PositionLevelsChanged(e))
                _Hub.On(Of Integer, Single)("CurrentVolumeChanged", Sub(reference, volume) RemotePlayer(reference)?.CurrentVolumeChanged(volume))
                _Hub.On(Of Integer, Single)("DefaultVolumeChanged", Sub(reference, volume) RemotePlayer(reference)?.DefaultVolumeChanged(volume))
                _Hub.On(Of Integer, AudioPlayer.PositionNotification)("PositionNotification", Sub(reference, notification) RemotePlayer(reference)?.PositionNotification(notification))
                ' The count argument is ignored, and RetrievePlayLogsAsync runs without being
                ' awaited.
                _Hub.On(Of Integer)("PlayLogsAvailable", Sub(count) RetrievePlayLogsAsync())
                _Hub.On(Of Boolean)("FallbackMediaListRunningChanged", Sub(isRunning) FallbackMediaListIsRunning = isRunning)
                Await _HubConnection.Start()
                ' A failure here is only appended to the log; connecting continues.
                Try
                    Dim events = Await _Hub.Invoke(Of BooleanResult)("MediaEngineStartEvents", True)
                    If Not events.Result Then Append($"The remote media engine's events could not be started: {events.FailOrExceptionMessage}")
                Catch ex As Exception
                    Append($"The remote media engine's events could not be started: {ex.Message}")
                End Try
                Dim states = Await _Hub.Invoke(Of ObjectResult(Of List(Of MediaPlayerSummaryState)))("GetPlayersState")
                ' Without a player list, no players are made and the engine's players are
                ' unchanged.
                If states.Result Is Nothing Then Return New BooleanResult(False, states.FailOrExceptionMessage)
                For Each state In states.Result
                    ' Each player sends its calls through _Hub. It is put in both dictionaries so
                    ' the engine uses it as its own.
                    Dim player As New MediaPlayerRemote(_Engine, state.Reference, _Hub)
                    player.ReadSummaryState(state)
                    RemoteMediaPlayers.Players(state.Reference) = player
                    _Engine.MediaPlayers.Players(state.Reference) = player
                Next
                ' A failure here is not fatal; the property keeps its previous value.
                Try
                    FallbackMediaListIsRunning = (Await _Hub.Invoke(Of BooleanResult)("GetFallbackListRunningState")).Result
                Catch ex As Exception
                    Append($"The remote media engine's fallback list state could not be read: {ex.Message}")
                End Try
                Return BooleanResult.TrueResult
            Catch ex As Exception
                Return New BooleanResult(ex)
            End Try
        End Function

        Private Function RemotePlayer(reference As Integer) As MediaPlayerRemote
            Dim player As MediaPlayerRemote = Nothing
            ' TryGetValue leaves player as Nothing when the reference is absent.
            RemoteMediaPlayers.Players.TryGetValue(reference, player)
            Return player
        End Function
    End Class
End Namespace
