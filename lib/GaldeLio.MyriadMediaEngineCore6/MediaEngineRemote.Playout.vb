Imports GaldeLio.Common6
Imports GaldeLio.MyriadCoreGrpc6
Imports Grpc.Core

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>What the playout program asks of the media engine host besides its players.</summary>
    Partial Public Class MediaEngineRemote
        ''' <summary>The state of the connection to the host; Shutdown before it is made.</summary>
        Public ReadOnly Property ConnectionState As ChannelState
            Get
                Return If(_Channel Is Nothing, ChannelState.Shutdown, _Channel.State)
            End Get
        End Property

        ''' <summary>Tells the host the station's current and next items (JSON).</summary>
        Public Async Function SetNowPlayingAsync(nowPlayingJson As String) As Task(Of BooleanResult)
            Return ToBooleanResult(Await _Client.SetNowPlayingInformationAsync(New NowPlayingInfoRequest With {.NowPlayingJson = If(nowPlayingJson, "")}))
        End Function

        ''' <summary>Gives the host the station's API key; Nothing when this program is not the station's on-air controller.</summary>
        Public Async Function SetBRAPIKeyAsync(apiKey As String) As Task(Of BooleanResult)
            Return ToBooleanResult(Await _Client.SetBRAPIKeyAsync(New SetBRAPIKeyRequest With {.ApiKey = If(apiKey, "")}))
        End Function

        ''' <summary>Asks the host to read its settings again.</summary>
        Public Async Function ReloadRemoteMediaEngineSettingsAsync(settingsToReload As String) As Task(Of BooleanResult)
            Return ToBooleanResult(Await _Client.ReloadMediaEngineSettingsAsync(New ReloadSettingsRequest With {.SettingsToReload = If(settingsToReload, "")}))
        End Function

        Public Async Function ConnectToLiveEngineAsync(request As ConnectToLiveEngineRequest) As Task(Of VoidResult)
            Dim reply = Await _Client.ConnectToLiveEngineAsync(request)
            Return New VoidResult(If(reply.ExceptionMessage = "", Nothing, reply.ExceptionMessage))
        End Function

        ''' <summary>Stops the host's fallback list and empties it.</summary>
        Public Function StopAndClearFallbackList() As Boolean
            Dim reply = _Client.StopAndClearFallbackList(New NoArgs)
            If reply.Result Then FallbackMediaListIsRunning = False
            Return reply.Result
        End Function

        ''' <summary>The host's encoders: its gRPC service has no call that reports them, so the result says so.</summary>
        Public Function GetEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String)))
            Return Task.FromResult(New ObjectResult(Of List(Of String))(Nothing, "The media engine host does not report its encoders over gRPC"))
        End Function

        Private Shared Function ToBooleanResult(reply As GBooleanResult) As BooleanResult
            Return New BooleanResult(reply.Result, If(reply.ExceptionMessage = "", Nothing, reply.ExceptionMessage))
        End Function
    End Class
End Namespace
