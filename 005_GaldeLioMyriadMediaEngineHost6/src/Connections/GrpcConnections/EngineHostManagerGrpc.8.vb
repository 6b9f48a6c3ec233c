' Serves four gRPC calls that read or change a media player's volume-change entries and position
' notifications. Each handler follows the same path: log entry, reject unauthenticated callers,
' resolve the player from the request's PlayerReference, then await the player's matching async
' method and map its result into the reply message. The two read calls turn any failure from the
' player into an RpcException with status Unknown. The two write calls instead return a
' GBooleanResult whose ExceptionMessage carries the error.
Imports System.Threading.Tasks

Imports Grpc.Core
Imports Newtonsoft.Json

Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadCoreGrpc6.MediaEngine
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngineUtils
Imports GaldeLio.MyriadMediaEngineHost6.My.Resources
Imports GaldeLio.SmoothStream6
Imports GaldeLio.Common6


Namespace Connections.GrpcConnections
    Partial Public Class EngineHostManagerGrpc
        Inherits MediaEngineBase

        ''' <summary>
        ''' Returns the player's volume-change reference numbers as a repeated integer field,
        ''' copying the player's list as-is.
        ''' </summary>
        Public Overrides Async Function GetVolumeChangeReferences(request As GetVolumeChangeReferencesRequest, context As ServerCallContext) As Task(Of GetVolumeChangeReferencesResponse)
            Dim res As List(Of Integer)
            Dim response As GetVolumeChangeReferencesResponse

            Dim player As MediaPlayerBase

            BRDebug.EnterMethod(DebugMode.detail, $"Player: {request?.PlayerReference}")

            ' The login check comes before the player lookup, so an unauthenticated caller gets
            ' Unauthenticated even when the player reference is bad.
            If Not _IsAuthenticated Then
                BRDebug.ExitMethod(DebugMode.detail, "not logged in")
                Throw New RpcException(New Status(StatusCode.Unauthenticated, GeneralResources.NotLoggedInText))
            End If

            With request
                ' The lookup sits outside the Try, so the OutOfRange RpcException reaches the
                ' client unchanged instead of being rewrapped as Unknown by the Catch below.
                player = GetMyMediaPlayer(.PlayerReference)
                If player Is Nothing Then
                    BRDebug.ExitMethod(DebugMode.detail, $"Player not found {.PlayerReference}")
                    Throw New RpcException(New Status(StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
                End If
            End With

            Try
                res = Await player.GetVolumeChangeReferencesAsync()
                response = New GetVolumeChangeReferencesResponse
                ' A Nothing list from the player yields an empty response, and the exit log then
                ' reports "Result:0".
                If res IsNot Nothing Then
                    response.References.AddRange(res)
                End If
                BRDebug.ExitMethod(DebugMode.detail, $"Result:{response.References.Count}")
                Return response

            Catch ex As Exception
                BRDebug.ExitMethod(DebugMode.detail, $"Failed")
                ' The full exception text, including the stack trace, becomes the status detail
                ' sent to the client.
                Throw New RpcException(New Status(StatusCode.Unknown, ex.ToString))

            End Try
        End Function

        ''' <summary>
        ''' Returns each volume change as its own JSON string, not one serialized array, so the
        ''' client deserializes entry by entry.
        ''' </summary>
        Public Overrides Async Function GetVolumeChanges(request As GetVolumeChangesRequest, context As ServerCallContext) As Task(Of GetVolumeChangesResponse)
            Dim res As List(Of VolumeChange)
            Dim response As GetVolumeChangesResponse

            Dim player As MediaPlayerBase

            BRDebug.EnterMethod(DebugMode.detail, $"Player: {request?.PlayerReference}")

            If Not _IsAuthenticated Then
                BRDebug.ExitMethod(DebugMode.detail, "not logged in")
                Throw New RpcException(New Status(StatusCode.Unauthenticated, GeneralResources.NotLoggedInText))
            End If

            With request
                player = GetMyMediaPlayer(.PlayerReference)
                If player Is Nothing Then
                    BRDebug.ExitMethod(DebugMode.detail, $"Player not found {.PlayerReference}")
                    Throw New RpcException(New Status(StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
                End If
            End With

            Try
                res = Await player.GetVolumeChangesAsync()
                response = New GetVolumeChangesResponse
                If res IsNot Nothing Then
                    ' Order follows the player's list. For example, three VolumeChange objects
                    ' produce three strings in VolumeChangesJsons, and the log shows "Result:3".
                    For Each vc As VolumeChange In res
                        response.VolumeChangesJsons.Add(JsonConvert.SerializeObject(vc))
                    Next
                End If
                BRDebug.ExitMethod(DebugMode.detail, $"Result:{response.VolumeChangesJsons.Count}")
                Return response

            Catch ex As Exception
                BRDebug.ExitMethod(DebugMode.detail, $"Failed")
                Throw New RpcException(New Status(StatusCode.Unknown, ex.ToString))

            End Try
        End Function

        ''' <summary>
        ''' Removes one volume change by reference. Failures do not surface as gRPC errors; the
        ''' client must inspect ExceptionMessage.
        ''' </summary>
        Public Overrides Async Function RemoveVolumeChange(request As RemoveVolumeChangeRequest, context As ServerCallContext) As Task(Of GBooleanResult)
            Dim o As Boolean

            Dim player As MediaPlayerBase

            BRDebug.EnterMethod(DebugMode.detail, $"Player: {request?.PlayerReference}, ChangeRef: {request?.ChangeReference}")

            If Not _IsAuthenticated Then
                BRDebug.ExitMethod(DebugMode.detail, "not logged in")
                Throw New RpcException(New Status(StatusCode.Unauthenticated, GeneralResources.NotLoggedInText))
            End If

            With request
                player = GetMyMediaPlayer(.PlayerReference)
                If player Is Nothing Then
                    BRDebug.ExitMethod(DebugMode.detail, $"Player not found {.PlayerReference}")
                    Throw New RpcException(New Status(StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
                End If
            End With

            Try
                ' The Boolean from the player is passed through as Result, so False can mean the
                ' player declined the removal without any exception.
                o = Await player.RemoveVolumeChangeAsync(request.ChangeReference)
                BRDebug.ExitMethod(DebugMode.detail, $"Result:{o}")
                Return New GBooleanResult With {.Result = o}
            Catch ex As Exception
                BRDebug.ExitMethod(DebugMode.detail, $"Failed")
                ' On failure only ExceptionMessage is set, so Result keeps its default of False.
                ' BRDebug.ReportError supplies the message text from the resource prefix and the
                ' exception.
                Return New GBooleanResult With {.ExceptionMessage = BRDebug.ReportError(MediaResources.ProcessingTheRemoveVolumeChangeRequestText, ex, True)}
            End Try
        End Function

        ''' <summary>
        ''' Adds a position notification that arrives as JSON. Errors are returned in the result the
        ''' same way as in RemoveVolumeChange.
        ''' </summary>
        Public Overrides Async Function AddPositionNotification(request As AddPositionNotificationRequest, context As ServerCallContext) As Task(Of GBooleanResult)
            Dim o As Boolean

            Dim player As MediaPlayerBase

            ' Logs the raw JSON so a rejected notification can be compared with what the client
            ' sent.
            BRDebug.EnterMethod(DebugMode.detail, $"Player: {request?.PlayerReference}, Position: {If(request IsNot Nothing, request.PositionNotificationJson, Nothing)}")

            If Not _IsAuthenticated Then
                BRDebug.ExitMethod(DebugMode.detail, "not logged in")
                Throw New RpcException(New Status(StatusCode.Unauthenticated, GeneralResources.NotLoggedInText))
            End If

            With request
                player = GetMyMediaPlayer(.PlayerReference)
                If player Is Nothing Then
                    BRDebug.ExitMethod(DebugMode.detail, $"Player not found {.PlayerReference}")
                    Throw New RpcException(New Status(StatusCode.OutOfRange, MediaEngineResources.PlayerNotFoundText))
                End If
            End With

            Try
                ' Deserializing inside the Try means malformed or unparsable JSON is reported
                ' through ExceptionMessage rather than thrown. The JSON must match the shape of
                ' AudioPlayer.PositionNotification.
                Dim positionNotification As AudioPlayer.PositionNotification = JsonConvert.DeserializeObject(Of AudioPlayer.PositionNotification)(request.PositionNotificationJson)
                o = Await player.AddPositionNotificationAsync(positionNotification)
                BRDebug.ExitMethod(DebugMode.detail, $"Result:{o}")
                Return New GBooleanResult With {.Result = o}
            Catch ex As Exception
                BRDebug.ExitMethod(DebugMode.detail, $"Failed")
                Return New GBooleanResult With {.ExceptionMessage = BRDebug.ReportError(MediaResources.ProcessingTheAddPositionNotificationRequestText, ex, True)}
            End Try
        End Function

    End Class
End Namespace
