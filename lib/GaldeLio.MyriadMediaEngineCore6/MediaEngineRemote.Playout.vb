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
            If _Hub IsNot Nothing Then Return NotOnTheHub()
            Return ToBooleanResult(Await _Client.SetNowPlayingInformationAsync(New NowPlayingInfoRequest With {.NowPlayingJson = If(nowPlayingJson, "")}))
        End Function

        ''' <summary>Gives the host the station's API key; Nothing when this program is not the station's on-air controller.</summary>
        Public Async Function SetBRAPIKeyAsync(apiKey As String) As Task(Of BooleanResult)
            If _Hub IsNot Nothing Then Return NotOnTheHub()
            Return ToBooleanResult(Await _Client.SetBRAPIKeyAsync(New SetBRAPIKeyRequest With {.ApiKey = If(apiKey, "")}))
        End Function

        ''' <summary>Asks the host to read its settings again.</summary>
        Public Async Function ReloadRemoteMediaEngineSettingsAsync(settingsToReload As String) As Task(Of BooleanResult)
            If _Hub IsNot Nothing Then Return NotOnTheHub()
            Return ToBooleanResult(Await _Client.ReloadMediaEngineSettingsAsync(New ReloadSettingsRequest With {.SettingsToReload = If(settingsToReload, "")}))
        End Function

        Public Async Function ConnectToLiveEngineAsync(request As ConnectToLiveEngineRequest) As Task(Of VoidResult)
            If _Hub IsNot Nothing Then Return NotOnTheHub()
            Dim reply = Await _Client.ConnectToLiveEngineAsync(request)
            Return New VoidResult(If(reply.ExceptionMessage = "", Nothing, reply.ExceptionMessage))
        End Function

        ''' <summary>Stops the host's fallback list and empties it.</summary>
        Public Function StopAndClearFallbackList() As Boolean
            If _Hub IsNot Nothing Then
                Dim cleared = String.IsNullOrEmpty(_Hub.Invoke(Of VoidResult)("StopAndClearFallbackList").Result.FailOrExceptionMessage)
                If cleared Then FallbackMediaListIsRunning = False
                Return cleared
            End If
            Dim reply = _Client.StopAndClearFallbackList(New NoArgs)
            If reply.Result Then FallbackMediaListIsRunning = False
            Return reply.Result
        End Function

        ''' <summary>The host's encoders, from its hub: its gRPC service has no call that reports them, so the result says so.</summary>
        Public Function GetEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String)))
            If _Hub IsNot Nothing Then Return _Hub.Invoke(Of ObjectResult(Of List(Of String)))("GetMediaEngineEncodersStateAsync")
            Return Task.FromResult(New ObjectResult(Of List(Of String))(Nothing, "The media engine host does not report its encoders over gRPC"))
        End Function

        ''' <summary>What a host reached over SignalR answers for a call its hub does not have.</summary>
        Private Shared Function NotOnTheHub() As BooleanResult
            Return New BooleanResult(False, "The media engine host's SignalR hub has no such call")
        End Function

        Private Shared Function ToBooleanResult(reply As GBooleanResult) As BooleanResult
            Return New BooleanResult(reply.Result, If(reply.ExceptionMessage = "", Nothing, reply.ExceptionMessage))
        End Function
    End Class
End Namespace
