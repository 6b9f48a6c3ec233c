Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory
Imports Grpc.Core
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>
    ''' The client side of a media engine host: its players, driven over gRPC, stand as this
    ''' engine's players, and the host is asked to call this program's callback service back with
    ''' what its players do.
    ''' </summary>
    Partial Public Class MediaEngineRemote
        Public Enum EngineTypeEnum
            Grpc
            SignalR
        End Enum

        Public Class RemoteMediaPlayersCollection
            Public ReadOnly Property Players As New Dictionary(Of Integer, MediaPlayerRemote)
        End Class

        Public Event ServerTerminating(sender As MediaEngineRemote, e As EventArgs)
        Public Event SettingsChanged(sender As MediaEngineRemote, settings As MediaEngineSettings)
        ''' <summary>The host's players or their settings have changed.</summary>
        Public Event MediaPlayersConfigurationUpdatedEvent(sender As MediaEngineRemote, e As EventArgs)

        Private Const DEFAULT_HOST_PORT As Integer = 9181
        Private ReadOnly _Engine As MediaEngine
        Private _Channel As Channel
        Private _Client As MyriadCoreGrpc6.MediaEngine.MediaEngineClient
        Private ReadOnly _CallbackCancellation As New CancellationTokenSource

        Public Sub New(engine As MediaEngine)
            _Engine = engine
        End Sub

        Public ReadOnly Property RemoteMediaPlayers As New RemoteMediaPlayersCollection
        ''' <summary>Whether the host plays its fallback list, as read at connect and as it last called back.</summary>
        Public Property FallbackMediaListIsRunning As Boolean
        Public ReadOnly Property RemoteMachineName As String
        Public ReadOnly Property RemoteApplicationInformation As GetApplicationInformationResult
        ''' <summary>The host program's version; Nothing when the host can't tell it.</summary>
        Public ReadOnly Property InstanceVersion As GetVersionResponse

        ''' <summary>
        ''' Reads the host's players and their states and whether it plays its fallback list, makes a
        ''' remote player for each, and asks the host to call back on callbackPort.
        ''' </summary>
        Friend Async Function ConnectAsync(address As String, callbackPort As Integer) As Task(Of BooleanResult)
            Try
                If Not address.Contains(":") Then address &= ":" & DEFAULT_HOST_PORT.ToInvariantString
                _Channel = New Channel(address, ChannelCredentials.Insecure, MediaEngCoreShared.GetGrpcOptions(MediaEngCoreShared.GetGrpcOptionsEnum.Standard))
                _Client = New MyriadCoreGrpc6.MediaEngine.MediaEngineClient(_Channel)
                Dim count = (Await _Client.GetNumberPlayersAsync(New NoArgs)).Result
                Dim states = (Await _Client.GetPlayersStateAsync(New NoArgs)).PlayerStateJsons.Select(Function(j) JsonConvert.DeserializeObject(Of MediaPlayerSummaryState)(j)).ToList
                For reference = 1 To count
                    Dim playerReference = reference
                    Dim player As New MediaPlayerRemote(_Engine, playerReference, _Client)
                    Dim state = states.FirstOrDefault(Function(s) s.Reference = playerReference)
                    If state IsNot Nothing Then player.ReadSummaryState(state)
                    RemoteMediaPlayers.Players(playerReference) = player
                    _Engine.MediaPlayers.Players(playerReference) = player
                Next
                FallbackMediaListIsRunning = (Await _Client.GetFallbackListRunningStateAsync(New NoArgs)).Result
                _RemoteMachineName = (Await _Client.GetMachineNameAsync(New NoArgs)).Result
                _RemoteApplicationInformation = Await _Client.GetApplicationInformationAsync(New NoArgs)
                Try
                    _InstanceVersion = Await _Client.GetApplicationVersionAsync(New NoArgs)
                Catch ex As RpcException
                    Append($"The remote media engine's version could not be read: {ex.Status.Detail}")
                End Try
                Dim unused = ReceiveCallbackEventsAsync(callbackPort)
                Return BooleanResult.TrueResult
            Catch ex As Exception
                Return New BooleanResult(ex)
            End Try
        End Function

        ''' <summary>Keeps the callback subscription open until it ends or the client disconnects.</summary>
        Private Async Function ReceiveCallbackEventsAsync(callbackPort As Integer) As Task
            Try
                Using events = _Client.SetupCallbackEventsConnection(New SetupCallbackRequest With {
                        .Regularity = SetupCallbackRequest.Types.RegularityEnum.Private,
                        .CallbackPortNumber = callbackPort,
                        .ApplicationName = AppDomain.CurrentDomain.FriendlyName,
                        .DeviceName = Environment.MachineName}, cancellationToken:=_CallbackCancellation.Token)
                    While Await events.ResponseStream.MoveNext(_CallbackCancellation.Token)
                    End While
                End Using
            Catch ex As Exception
                Append($"Remote media engine callback subscription ended: {ex.Message}")
            End Try
        End Function

        Public Sub TriggerServerTerminatingEvent()
            RaiseEvent ServerTerminating(Me, EventArgs.Empty)
            _Engine.OnRemoteEngineDisconnected()
        End Sub

        Public Sub TriggerSettingsChangedEvent(settings As MediaEngineSettings)
            _Engine.Settings = settings
            RaiseEvent SettingsChanged(Me, settings)
            RaiseEvent MediaPlayersConfigurationUpdatedEvent(Me, EventArgs.Empty)
            _Engine.OnRemoteMediaPlayersConfigurationUpdated()
        End Sub

        ''' <summary>Takes the items the host played since it was last asked into the engine's play logs.</summary>
        Public Async Function RetrievePlayLogsAsync() As Task
            If _Hub IsNot Nothing Then
                _Engine.AddRemotePlayLogs(If((Await _Hub.Invoke(Of ObjectResult(Of List(Of PlayLogItem)))("GetPlayLogs", True)).Result, New List(Of PlayLogItem)))
                Return
            End If
            Dim response = Await _Client.GetPlayLogsAsync(New GetPlayLogsRequest With {.ClearPlayLogCache = True})
            _Engine.AddRemotePlayLogs(response.PlayLogItemJsons.Select(Function(j) JsonConvert.DeserializeObject(Of PlayLogItem)(j)).ToList)
        End Function

        Friend Async Function DisconnectAsync() As Task
            _CallbackCancellation.Cancel()
            _HubConnection?.Stop()
            If _Channel IsNot Nothing Then Await _Channel.ShutdownAsync()
        End Function
    End Class
End Namespace
