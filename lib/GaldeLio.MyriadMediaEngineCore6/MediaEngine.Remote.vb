Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaEngine
        ''' <summary>How a remote engine is reached: over gRPC, or SignalR for an address on port 9180.</summary>
        Public Property RemoteEngineType As MediaEngineRemote.EngineTypeEnum
        ''' <summary>The media engine host, "host" or "host:port" (9181 when no port is given).</summary>
        Public Property RemoteEngineAddress As String = ""
        ''' <summary>The port of this program's callback service, which the host calls back.</summary>
        Public Property RemoteCallbackPort As Integer = 9182
        Public ReadOnly Property RemoteMediaEngineClient As MediaEngineRemote

        ''' <summary>The engine has connected to its remote host and taken its players.</summary>
        Public Event EngineConnectedEvent(mediaEngine As MediaEngine, engineType As PlayerTypeEnum)
        Public Event EngineMediaPlayersConfigurationUpdatedEvent(sender As MediaEngine, e As EventArgs)
        ''' <summary>The remote host has said it is ending: its players are no longer reached.</summary>
        Public Event EngineDisconnectedEvent(mediaEngine As MediaEngine, engineType As PlayerTypeEnum)

        Friend Sub OnRemoteEngineDisconnected()
            RaiseEvent EngineDisconnectedEvent(Me, PlayerTypeEnum.Remote)
        End Sub

        Friend Sub OnRemoteMediaPlayersConfigurationUpdated()
            RaiseEvent EngineMediaPlayersConfigurationUpdatedEvent(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Connects to the remote engine and takes its players as this engine's.</summary>
        Private Async Function CreateRemotePlayersAsync(silentMode As Boolean) As Task(Of BooleanResult)
            Dim client As New MediaEngineRemote(Me)
            Dim connected = Await If(RemoteEngineType = MediaEngineRemote.EngineTypeEnum.SignalR, client.ConnectSignalRAsync(RemoteEngineAddress), client.ConnectAsync(RemoteEngineAddress, RemoteCallbackPort))
            If Not connected.Result Then
                ReportError($"Connecting to the remote media engine at {RemoteEngineAddress}", connected.Exception, silentMode)
                Return connected
            End If
            _RemoteMediaEngineClient = client
            RaiseEvent EngineConnectedEvent(Me, PlayerTypeEnum.Remote)
            Return connected
        End Function

        ''' <summary>Adds the items the remote engine played to this engine's play logs.</summary>
        Friend Sub AddRemotePlayLogs(items As IEnumerable(Of PlayLogItem))
            Dim count As Integer
            SyncLock _PlayLogs
                _PlayLogs.AddRange(items)
                count = _PlayLogs.Count
            End SyncLock
            RaiseEvent NewPlayLogsAvailableEvent(Me, New NewPlayLogsAvailableEventArgs With {.Count = count})
        End Sub
    End Class
End Namespace
