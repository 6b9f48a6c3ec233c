' Handles part of the media engine gRPC service. RemovePositionNotification and CompleteActiveLoop
' follow one path: check the connection's authenticated flag, resolve the target player from its
' reference, then await the matching player method and wrap its boolean in a GBooleanResult. Guard
' failures are thrown to the client as RpcException statuses. Errors raised by the player are
' instead reported and returned inside the result. The remaining handlers return a fixed success
' value without checking authentication or reading the request.
Option Strict On
Imports Grpc.Core
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineHost6.My.Resources


Namespace Connections.GrpcConnections

    Partial Public Class EngineHostManagerGrpc
        Inherits MyriadCoreGrpc6.MediaEngine.MediaEngineBase

#Region "Play Methods"

        ''' <summary>
        ''' Asks the player to drop the position notification identified by NotifyReference together
        ''' with UserData; the returned flag comes straight from the player.
        ''' </summary>
        Public Overrides Async Function RemovePositionNotification(request As MyriadCoreGrpc6.RemovePositionNotificationRequest, context As ServerCallContext) As Task(Of MyriadCoreGrpc6.GBooleanResult)
            ___BRDebug.EnterMethod2(DebugMode.Debug, $"Player: {request?.PlayerReference}, NotifyReference: {request?.NotifyReference}")
            ' Authentication is checked before the player lookup, so an unauthenticated caller
            ' gets Unauthenticated even for an unknown player reference.
            If Not _IsAuthenticated Then
                ___BRDebug.ExitMethod2(DebugMode.Debug, "not logged in")
                Throw New RpcException(New Status(StatusCode.Unauthenticated, GeneralResources.NotLoggedInText))
            End If

            Dim oRequest = request
            Dim oPlayer = GetMyMediaPlayer(oRequest.PlayerReference)
            ' An unknown player is reported as an OutOfRange status thrown to the caller, unlike
            ' player-side failures, which come back inside the result.
            If oPlayer Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Debug, $"Player not found {oRequest.PlayerReference}")
                Throw New RpcException(New Status(StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
            End If

            Try
                Dim bResult = Await oPlayer.RemovePositionNotificationAsync(oRequest.NotifyReference, oRequest.UserData)
                ___BRDebug.ExitMethod2(DebugMode.Debug, $"Result:{bResult}")
                Return New MyriadCoreGrpc6.GBooleanResult() With {.Result = bResult}
            Catch ex As Exception
                ___BRDebug.ExitMethod2(DebugMode.Debug, "Failed")
                Return New MyriadCoreGrpc6.GBooleanResult() With {.ExceptionMessage = ___BRDebug.ReportError(MediaResources.ProcessingTheRemovePositionNotificationRequestText, ex, True)}
            End Try
        End Function

        ''' <summary>
        ''' Same guard and error handling as RemovePositionNotification; JumpToLoopEnd is passed
        ''' through to the player unchanged.
        ''' </summary>
        Public Overrides Async Function CompleteActiveLoop(request As MyriadCoreGrpc6.CompleteActiveLoopRequest, context As ServerCallContext) As Task(Of MyriadCoreGrpc6.GBooleanResult)
            ___BRDebug.EnterMethod2(DebugMode.Debug, $"Player: {request?.PlayerReference}")

            If Not _IsAuthenticated Then
                ___BRDebug.ExitMethod2(DebugMode.Debug, "not logged in")
                Throw New RpcException(New Status(StatusCode.Unauthenticated, GeneralResources.NotLoggedInText))
            End If

            Dim oRequest = request
            Dim oPlayer = GetMyMediaPlayer(oRequest.PlayerReference)
            If oPlayer Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Debug, $"Player not found {oRequest.PlayerReference}")
                Throw New RpcException(New Status(StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
            End If

            Try
                Dim bResult = Await oPlayer.CompleteActiveLoopAsync(oRequest.JumpToLoopEnd)
                ___BRDebug.ExitMethod2(DebugMode.Debug, $"Result:{ bResult}")
                Return New MyriadCoreGrpc6.GBooleanResult() With {.Result = bResult}
            Catch ex As Exception
                ___BRDebug.ExitMethod2(DebugMode.Debug, "Failed")
                Return New MyriadCoreGrpc6.GBooleanResult() With {.ExceptionMessage = ___BRDebug.ReportError(MediaResources.ProcessingTheCompleteActiveLoopRequestText, ex, True)}
            End Try
        End Function

        Public Overrides Async Function SetBRAPIKey(request As MyriadCoreGrpc6.SetBRAPIKeyRequest, context As ServerCallContext) As Task(Of MyriadCoreGrpc6.GBooleanResult)
            ' Awaiting the completed task lets the Async signature stand while doing no work; the
            ' reply is always success.
            Await Task.CompletedTask
            Return New MyriadCoreGrpc6.GBooleanResult() With {.Result = True}
        End Function

        Public Overrides Async Function SetNowPlayingInformation(request As MyriadCoreGrpc6.NowPlayingInfoRequest, context As ServerCallContext) As Task(Of MyriadCoreGrpc6.GBooleanResult)
            Await Task.CompletedTask
            Return New MyriadCoreGrpc6.GBooleanResult() With {.Result = True}
        End Function

#End Region

        ''' <summary>
        ''' Returns an empty GVoidResult with no authentication check and without reading the
        ''' request.
        ''' </summary>
        Public Overrides Async Function ConnectToLiveEngine(request As MyriadCoreGrpc6.ConnectToLiveEngineRequest, context As ServerCallContext) As Task(Of MyriadCoreGrpc6.GVoidResult)
            Await Task.CompletedTask
            Return New MyriadCoreGrpc6.GVoidResult()
        End Function

    End Class
End Namespace
