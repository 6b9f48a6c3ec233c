' Exposes four gRPC seek operations of the media engine host, each forwarding a request to a
' player looked up by its reference. Every handler runs the same sequence: log entry, reject the
' call with an RpcException when the session is not authenticated, resolve the player through
' GetMyMediaPlayer, await the player's async seek, then wrap the Boolean outcome in a
' GBooleanResult. Authentication and missing-player failures surface as gRPC status errors.
' Exceptions thrown during the seek are caught and returned inside the result's ExceptionMessage,
' so callers must check both the status and the message. The handlers differ only in the player
' method they call, how the position is passed, and the error text used.
Imports GaldeLio.MyriadCoreGrpc6.MediaEngine
Imports GaldeLio.MyriadMediaEngineCore6
Imports Grpc.Core
Imports GaldeLio.MyriadCoreGrpc6

Namespace Connections.GrpcConnections
Partial Public Class EngineHostManagerGrpc
    Inherits MediaEngineBase


    ''' <summary>
    ''' Passes PositionPercentage to SeekActualPercentAsync unchanged. No range check is made here,
    ''' so any limits on the percentage are enforced by the player, if at all.
    ''' </summary>
    Public Overrides Async Function SeekActualPercent(request As SeekPositionPercentageRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        ' Entry is logged before the authentication check, so rejected calls are traced too; the
        ' ?. operators keep this log line from throwing on a null request.
        ___BRDebug.EnterMethod2(DebugMode.Grpc, $"Player: {request?.PlayerReference}, seekTo%: {request?.PositionPercentage}")

        ' _IsAuthenticated is state shared across the partial class. Checking it first means an
        ' unauthenticated call never reaches GetMyMediaPlayer.
        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DebugMode.Grpc, "not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim oRequest As SeekPositionPercentageRequest = request

        Dim player As MediaPlayerBase = GetMyMediaPlayer(oRequest.PlayerReference)
        If player Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Grpc, $"Player not found {oRequest.PlayerReference}")
            ' A missing player is reported as OutOfRange rather than NotFound, so clients that
            ' branch on status codes must expect OutOfRange here.
            Throw New RpcException(New Status(StatusCode.OutOfRange, My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        ' Only the seek is inside the Try. A player exception becomes an ordinary response with
        ' Result left unset and ExceptionMessage filled, instead of a gRPC error.
        Try
            Dim result As Boolean = Await player.SeekActualPercentAsync(oRequest.PositionPercentage, oRequest.ActionSource)

            ___BRDebug.ExitMethod2(DebugMode.Grpc, $"Result:{result}")
            Return New GBooleanResult With {
                .Result = result
            }
        Catch ex As Exception
            ___BRDebug.ExitMethod2(DebugMode.Grpc, "Failed")
            ' The text returned by ReportError becomes the message the client sees.
            Return New GBooleanResult With {
                .ExceptionMessage = ___BRDebug.ReportError(My.Resources.MediaResources.ProcessingTheSeekActualPercentRequestText, ex, True)
            }
        End Try
    End Function

    ''' <summary>
    ''' Same flow as SeekActualPercent, but the position arrives in seconds and is passed to
    ''' SeekActualPositionAsync.
    ''' </summary>
    Public Overrides Async Function SeekActualPosition(request As SeekPositionRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        ___BRDebug.EnterMethod2(DebugMode.Grpc, $"Player: {request?.PlayerReference}, seekTo: {request?.PositionSeconds}")

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DebugMode.Grpc, "not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim oRequest As SeekPositionRequest = request

        Dim player As MediaPlayerBase = GetMyMediaPlayer(oRequest.PlayerReference)
        If player Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Grpc, $"Player not found {oRequest.PlayerReference}")
            Throw New RpcException(New Status(StatusCode.OutOfRange, My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        Try
            ' TimeSpan.FromSeconds turns the wire value into a TimeSpan; for example, 90 seconds
            ' becomes 00:01:30. Because the conversion sits inside the Try, an out-of-range value
            ' that makes FromSeconds throw is returned through ExceptionMessage.
            Dim result As Boolean = Await player.SeekActualPositionAsync(TimeSpan.FromSeconds(oRequest.PositionSeconds), oRequest.ActionSource)

            ___BRDebug.ExitMethod2(DebugMode.Grpc, $"Result:{result}")
            Return New GBooleanResult With {
                .Result = result
            }
        Catch ex As Exception
            ___BRDebug.ExitMethod2(DebugMode.Grpc, "Failed")
            Return New GBooleanResult With {
                .ExceptionMessage = ___BRDebug.ReportError(My.Resources.MediaResources.ProcessingTheSeekActualPositionRequestText, ex, True)
            }
        End Try
    End Function

    ''' <summary>
    ''' Same shape as SeekActualPercent, but it calls SeekPercentAsync and reports errors with the
    ''' SeekPercent resource text.
    ''' </summary>
    Public Overrides Async Function SeekPercent(request As SeekPositionPercentageRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        ___BRDebug.EnterMethod2(DebugMode.Grpc, $"Player: {request?.PlayerReference}, seekTo%: {request?.PositionPercentage}")

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DebugMode.Grpc, "not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim oRequest As SeekPositionPercentageRequest = request

        Dim player As MediaPlayerBase = GetMyMediaPlayer(oRequest.PlayerReference)
        If player Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Grpc, $"Player not found {oRequest.PlayerReference}")
            Throw New RpcException(New Status(StatusCode.OutOfRange, My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        Try
            Dim result As Boolean = Await player.SeekPercentAsync(oRequest.PositionPercentage, oRequest.ActionSource)

            ___BRDebug.ExitMethod2(DebugMode.Grpc, $"Result:{result}")
            Return New GBooleanResult With {
                .Result = result
            }
        Catch ex As Exception
            ___BRDebug.ExitMethod2(DebugMode.Grpc, "Failed")
            Return New GBooleanResult With {
                .ExceptionMessage = ___BRDebug.ReportError(My.Resources.MediaResources.ProcessingTheSeekPercentRequestText, ex, True)
            }
        End Try
    End Function

    ''' <summary>
    ''' Same shape as SeekActualPosition, but it calls SeekPositionAsync and reports errors with the
    ''' SeekPosition resource text.
    ''' </summary>
    Public Overrides Async Function SeekPosition(request As SeekPositionRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        ___BRDebug.EnterMethod2(DebugMode.Grpc, $"Player: {request?.PlayerReference}, seekTo: {request?.PositionSeconds}")

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DebugMode.Grpc, "not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim oRequest As SeekPositionRequest = request

        Dim player As MediaPlayerBase = GetMyMediaPlayer(oRequest.PlayerReference)
        If player Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Grpc, $"Player not found {oRequest.PlayerReference}")
            Throw New RpcException(New Status(StatusCode.OutOfRange, My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        Try
            ' As in SeekActualPosition, the seconds-to-TimeSpan conversion happens inside the Try,
            ' so a conversion failure is reported in the result rather than thrown to the client.
            Dim result As Boolean = Await player.SeekPositionAsync(TimeSpan.FromSeconds(oRequest.PositionSeconds), oRequest.ActionSource)

            ___BRDebug.ExitMethod2(DebugMode.Grpc, $"Result:{result}")
            Return New GBooleanResult With {
                .Result = result
            }
        Catch ex As Exception
            ___BRDebug.ExitMethod2(DebugMode.Grpc, "Failed")
            Return New GBooleanResult With {
                .ExceptionMessage = ___BRDebug.ReportError(My.Resources.MediaResources.ProcessingTheSeekPositionRequestText, ex, True)
            }
        End Try
    End Function

End Class
End Namespace
