' Serves four gRPC playback-control calls of the media engine by passing each request to a player
' looked up by reference. Every handler follows the same steps: log entry, throw an
' Unauthenticated RpcException unless the connection has logged in, resolve the player, throw
' OutOfRange when none matches, then await the player's async operation and wrap its Boolean in a
' GBooleanResult. Durations and positions arrive as seconds and become TimeSpan values before
' reaching the player. PlayNextListItem and SeekItem turn failures into an ExceptionMessage on the
' result, while exceptions from Fade and FadeTo reach the gRPC layer unhandled.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineHost6.My.Resources

Namespace Connections.GrpcConnections
Partial Public Class EngineHostManagerGrpc
    Inherits MyriadCoreGrpc6.MediaEngine.MediaEngineBase


    Public Overrides Async Function PlayNextListItem(request As MyriadCoreGrpc6.PlayNextListItemRequest, context As Grpc.Core.ServerCallContext) As Task(Of MyriadCoreGrpc6.GBooleanResult)

        ' The null-conditional reads let the entry log be written even when request is Nothing,
        ' before any check runs.
        ___BRDebug.EnterMethod("Player: {0}, {1}", request?.PlayerReference, request?.FadeOutPreviousDurationSeconds)

        ' Authentication is tested before any player lookup, and every exit path below calls
        ' ExitMethod first so each EnterMethod log entry is closed.
        If _IsAuthenticated = False Then
            ___BRDebug.ExitMethod("not logged in")
            Throw New Grpc.Core.RpcException(New Grpc.Core.Status(Grpc.Core.StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        With request

            Dim MyPlayer As MediaPlayerBase = GetMyMediaPlayer(.PlayerReference)

            ' An unknown player reference reaches the client as OutOfRange, not as a failed
            ' Boolean result.
            If MyPlayer Is Nothing Then
                ___BRDebug.ExitMethod(String.Format("Player not found {0}", .PlayerReference))
                Throw New Grpc.Core.RpcException(New Grpc.Core.Status(Grpc.Core.StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
            End If

            Try
                ' A value of 2.5 for FadeOutPreviousDurationSeconds becomes a 2.5-second TimeSpan,
                ' which is passed as the fade-out span for the previous item.
                Dim ok = Await MyPlayer.PlayNextListItemAsync(TimeSpan.FromSeconds(.FadeOutPreviousDurationSeconds))

                ___BRDebug.ExitMethod($"Result:{ok}")
                Return New MyriadCoreGrpc6.GBooleanResult With {.Result = ok}

            Catch ex As Exception
                ___BRDebug.ExitMethod("Failed")

                ' The error is not rethrown, so the client gets a normal reply. Its Result stays
                ' at the default False, and its ExceptionMessage holds the text returned by
                ' ReportError.
                Return New MyriadCoreGrpc6.GBooleanResult With {.ExceptionMessage = ___BRDebug.ReportError(MediaResources.ProcessingThePlayNextListItemRequestText, ex, True)}
            End Try

        End With
    End Function

    Public Overrides Async Function Fade(request As MyriadCoreGrpc6.FadeRequest, context As Grpc.Core.ServerCallContext) As Task(Of MyriadCoreGrpc6.GBooleanResult)

        ___BRDebug.EnterMethod("Player: {0}, ChangeRef: {1}, duration: {2}", request?.PlayerReference, request?.ChangeReference, request?.DurationSeconds)

        If _IsAuthenticated = False Then
            ___BRDebug.ExitMethod("not logged in")
            Throw New Grpc.Core.RpcException(New Grpc.Core.Status(Grpc.Core.StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        With request

            Dim MyPlayer As MediaPlayerBase = GetMyMediaPlayer(.PlayerReference)

            If MyPlayer Is Nothing Then
                ___BRDebug.ExitMethod(String.Format("Player not found {0}", .PlayerReference))
                Throw New Grpc.Core.RpcException(New Grpc.Core.Status(Grpc.Core.StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
            End If

            ' No Try block surrounds this call, so an exception from FadeAsync surfaces as a gRPC
            ' error rather than as an ExceptionMessage. CType converts the numeric ChangeReference
            ' to the enum without checking that it names a defined member.
            Dim ok = Await MyPlayer.FadeAsync(TimeSpan.FromSeconds(.StartTimeSeconds), TimeSpan.FromSeconds(.DurationSeconds), .NotifyVolume, CType(.ChangeReference, MediaPlayerState.VolumeChangeReasonEnum))

            ___BRDebug.ExitMethod($"Result:{ok}")
            Return New MyriadCoreGrpc6.GBooleanResult With {.Result = ok}

        End With
    End Function

    Public Overrides Async Function FadeTo(request As MyriadCoreGrpc6.FadeToRequest, context As Grpc.Core.ServerCallContext) As Task(Of MyriadCoreGrpc6.GBooleanResult)

        ___BRDebug.EnterMethod("Player: {0}, To: {1}, ChangeRef: {2}, duration: {3}", request?.PlayerReference, request?.ToVolume, request?.ChangeReference, request?.DurationSeconds)

        If _IsAuthenticated = False Then
            ___BRDebug.ExitMethod("not logged in")
            Throw New Grpc.Core.RpcException(New Grpc.Core.Status(Grpc.Core.StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        With request

            Dim MyPlayer As MediaPlayerBase = GetMyMediaPlayer(.PlayerReference)

            If MyPlayer Is Nothing Then
                ___BRDebug.ExitMethod(String.Format("Player not found {0}", .PlayerReference))
                Throw New Grpc.Core.RpcException(New Grpc.Core.Status(Grpc.Core.StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
            End If

            ' Works like Fade but takes an explicit ToVolume target. For example, start 0 and
            ' duration 3 give spans of zero and three seconds.
            Dim ok = Await MyPlayer.FadeToAsync(TimeSpan.FromSeconds(.StartTimeSeconds), TimeSpan.FromSeconds(.DurationSeconds), .ToVolume, CType(.ChangeReference, MediaPlayerState.VolumeChangeReasonEnum))

            ___BRDebug.ExitMethod($"Result:{ok}")
            Return New MyriadCoreGrpc6.GBooleanResult With {.Result = ok}

        End With
    End Function

    Public Overrides Async Function SeekItem(request As MyriadCoreGrpc6.SeekItemRequest, context As Grpc.Core.ServerCallContext) As Task(Of MyriadCoreGrpc6.GBooleanResult)

        ___BRDebug.EnterMethod("Player: {0}, Info: {1}, seekTo: {2}, itemParams: {3}", request?.PlayerReference, request?.MediaItemJson, request?.PositionSeconds, request?.ItemParamsJson)

        If _IsAuthenticated = False Then
            ___BRDebug.ExitMethod("not logged in")
            Throw New Grpc.Core.RpcException(New Grpc.Core.Status(Grpc.Core.StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        With request

            Dim MyPlayer As MediaPlayerBase = GetMyMediaPlayer(.PlayerReference)

            If MyPlayer Is Nothing Then
                ___BRDebug.ExitMethod(String.Format("Player not found {0}", .PlayerReference))
                Throw New Grpc.Core.RpcException(New Grpc.Core.Status(Grpc.Core.StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
            End If

            Try
                ' Both JSON payloads are deserialised and the media item is validated before the
                ' player is touched. A malformed or rejected item therefore lands in the Catch
                ' below, and the seek is never attempted.
                Dim MediaItem = Newtonsoft.Json.JsonConvert.DeserializeObject(Of MediaItem)(.MediaItemJson)
                Dim ItemParams = Newtonsoft.Json.JsonConvert.DeserializeObject(Of MediaPlayerBase.ItemParams)(.ItemParamsJson)
                MediaEngCoreShared.ValidateReceivedMediaItem(MediaItem)

                ' A PositionSeconds of 90 asks the player to seek to 1 minute 30 seconds into the
                ' item.
                Dim ok = Await MyPlayer.SeekItemAsync(MediaItem, TimeSpan.FromSeconds(.PositionSeconds), ItemParams)

                ___BRDebug.ExitMethod($"Result:{ok}")
                Return New MyriadCoreGrpc6.GBooleanResult With {.Result = ok}

            Catch ex As Exception
                ___BRDebug.ExitMethod("Failed")

                Return New MyriadCoreGrpc6.GBooleanResult With {.ExceptionMessage = ___BRDebug.ReportError(MediaResources.ProcessingTheSeekItemRequestText, ex, True)}
            End Try

        End With
    End Function

End Class
End Namespace
