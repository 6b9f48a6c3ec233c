' gRPC media-engine handlers that drive a single media player: re-cue, play a supplied item, play
' and pause. Every handler follows the same order. It first checks the session's _IsAuthenticated
' flag, then resolves the player with GetMyMediaPlayer from the request's PlayerReference. Finally
' it awaits the player's matching async method and wraps the Boolean outcome in a GBooleanResult.
' Authentication and lookup failures surface as RpcException status codes, while PlayItem also
' turns later failures into an ExceptionMessage on the result.
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports Grpc.Core
Imports Newtonsoft.Json
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared

Namespace Connections.GrpcConnections
Partial Public Class EngineHostManagerGrpc
    Inherits MyriadCoreGrpc6.MediaEngine.MediaEngineBase

#Region "Media Engine"

    ''' <summary>
    ''' Re-cues the referenced player and returns the Boolean reported by its ReCueAsync call.
    ''' </summary>
    Public Overrides Async Function ReCue(request As PlayerBasicRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        ___BRDebug.EnterMethod($"Player: {request?.PlayerReference}")

        ' The check runs before the player lookup, so an unauthenticated call receives
        ' Unauthenticated even when its player reference is unknown.
        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod("not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim req = request
        Dim player = GetMyMediaPlayer(req.PlayerReference)
        If player Is Nothing Then
            ___BRDebug.ExitMethod($"Player not found {req.PlayerReference}")
            ' An unknown player reference is reported as OutOfRange, so clients have to treat that
            ' code as "no such player".
            Throw New RpcException(New Status(StatusCode.OutOfRange, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        ' ActionSource is passed through unchanged so the player can tell where the action came
        ' from.
        Dim result As Boolean = Await player.ReCueAsync(req.ActionSource)

        ___BRDebug.ExitMethod($"Result:{result}")
        Return New GBooleanResult() With {.Result = result}

    End Function

    ''' <summary>
    ''' Plays a media item sent as JSON on the referenced player, with its item parameters also sent
    ''' as JSON.
    ''' </summary>
    Public Overrides Async Function PlayItem(request As PlayerItemRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        ___BRDebug.EnterMethod($"Player: {request?.PlayerReference}, Info: {request?.MediaItemJson}, itemParams: {request?.ItemParamsJson}")

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod("not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim req = request
        Dim player = GetMyMediaPlayer(req.PlayerReference)
        If player Is Nothing Then
            ___BRDebug.ExitMethod($"Player not found {req.PlayerReference}")
            Throw New RpcException(New Status(StatusCode.OutOfRange, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        ' Deserialisation, validation and playback share this Try, so a failure in any of them
        ' returns a GBooleanResult with ExceptionMessage set and Result left at its default,
        ' rather than an RpcException like the checks above.
        Try
            Dim mediaItem As MediaItem = JsonConvert.DeserializeObject(Of MediaItem)(req.MediaItemJson)
            Dim itemParams As MediaPlayerBase.ItemParams = JsonConvert.DeserializeObject(Of MediaPlayerBase.ItemParams)(req.ItemParamsJson)

            ' If validation throws, PlayItemAsync is never reached and the error goes through the
            ' Catch.
            ValidateReceivedMediaItem(mediaItem)

            Dim result As Boolean = Await player.PlayItemAsync(mediaItem, itemParams)

            ___BRDebug.ExitMethod($"Result:{result}")
            Return New GBooleanResult() With {.Result = result}

        Catch ex As Exception
            ___BRDebug.ExitMethod("Failed")
            Return New GBooleanResult() With {.ExceptionMessage = ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.ProcessingThePlayItemRequestText, ex, True)}

        End Try

    End Function

    ''' <summary>
    ''' Starts playback on the referenced player, using the same checks and result shape as ReCue.
    ''' </summary>
    Public Overrides Async Function Play(request As PlayerBasicRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        ___BRDebug.EnterMethod($"Player: {request?.PlayerReference}")

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod("not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim req = request
        Dim player = GetMyMediaPlayer(req.PlayerReference)
        If player Is Nothing Then
            ___BRDebug.ExitMethod($"Player not found {req.PlayerReference}")
            Throw New RpcException(New Status(StatusCode.OutOfRange, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        Dim result As Boolean = Await player.PlayAsync(req.ActionSource)

        ___BRDebug.ExitMethod($"Result:{result}")
        Return New GBooleanResult() With {.Result = result}

    End Function

    ''' <summary>
    ''' Pauses the referenced player, using the same checks and result shape as ReCue.
    ''' </summary>
    Public Overrides Async Function Pause(request As PlayerBasicRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        ___BRDebug.EnterMethod($"Player: {request?.PlayerReference}")

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod("not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim req = request
        Dim player = GetMyMediaPlayer(req.PlayerReference)
        If player Is Nothing Then
            ___BRDebug.ExitMethod($"Player not found {req.PlayerReference}")
            Throw New RpcException(New Status(StatusCode.OutOfRange, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        Dim result As Boolean = Await player.PauseAsync(req.ActionSource)

        ___BRDebug.ExitMethod($"Result:{result}")
        Return New GBooleanResult() With {.Result = result}

    End Function

#End Region

End Class
End Namespace
