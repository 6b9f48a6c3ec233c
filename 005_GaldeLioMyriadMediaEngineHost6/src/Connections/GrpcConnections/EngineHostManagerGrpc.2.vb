' Implements the gRPC handlers that manage the fallback media list, fetch play logs, and close or
' cue a media player. Each handler logs entry and exit and rejects unauthenticated callers. It
' then forwards the call to My.Application.MediaEngineServer, the engine, or a player looked up by
' reference. Payloads arrive and leave as JSON strings handled by Newtonsoft. Authentication and
' lookup failures are thrown as RpcException, while exceptions caught inside a Try come back as a
' GBooleanResult whose ExceptionMessage is set and whose Result stays False.
Imports System.Runtime.Remoting
Imports System.Timers
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerBase
Imports Google.Protobuf
Imports Grpc.Core
Imports Newtonsoft.Json
Imports Owin

Namespace Connections.GrpcConnections

Partial Public Class EngineHostManagerGrpc
    Inherits MyriadCoreGrpc6.MediaEngine.MediaEngineBase

    ''' <summary>
    ''' Deserializes the JSON list, validates it and passes it to the media engine server, returning
    ''' Result True only when all three steps finish without an exception.
    ''' </summary>
    Public Overrides Function SetFallbackMediaList(request As MediaListRequest, context As ServerCallContext) As Task(Of GBooleanResult)

        ' The null-conditional keeps entry logging from throwing on a null request, so that case
        ' reaches the Try below, where the failure is reported as ExceptionMessage.
        ___BRDebug.EnterMethod2(DebugMode.Debug, $"MediaList: {request?.MediaListJson}")

        ' The check runs before any work, so an unauthenticated client gets the Unauthenticated
        ' status code and never a GBooleanResult.
        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, "not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim r = request
        Try
            Dim mediaList As MediaList = JsonConvert.DeserializeObject(Of MediaList)(r.MediaListJson)
            ' The JSON text "null" deserializes to Nothing without throwing, so this case is
            ' answered with the invalid-list message instead of going through ReportError.
            If mediaList Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Debug, "mediaList is nothing")
                Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaResources.MediaListIsNotValidText})
            End If

            ' Validate and convert fallback medialist
            MediaEngCoreShared.ValidateReceivedMediaList(mediaList)

            ' Reached only after ValidateReceivedMediaList returns; an exception from either call
            ' lands in the Catch below.
            My.Application.MediaEngineServer.SetFallbackMediaList(mediaList)

            ___BRDebug.ExitMethod2(DebugMode.Debug)
            Return Task.FromResult(New GBooleanResult With {.Result = True})
        Catch ex As Exception
            ___BRDebug.ExitMethod2(DebugMode.Debug, $"Failed {ex.Message}")
            ' ReportError builds the text placed in ExceptionMessage from the resource string and
            ' the caught exception; Result keeps its default False.
            Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = ___BRDebug.ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.ProcessingTheSetFallbackMediaRequestText, ex, True)})
        End Try

    End Function

    ''' <summary>
    ''' Removes all items from the Fallback Medialist
    ''' </summary>
    Public Overrides Function ClearFallbackMediaList(request As NoArgs, context As ServerCallContext) As Task(Of GBooleanResult)

        ' Follows the same authenticate, delegate and catch sequence as SetFallbackMediaList, with
        ' no request data to parse.
        ___BRDebug.EnterMethod2(DebugMode.Debug)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, "not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Try
            My.Application.MediaEngineServer.ClearFallbackMediaList()

            ___BRDebug.ExitMethod2(DebugMode.Debug)
            Return Task.FromResult(New GBooleanResult With {.Result = True})
        Catch ex As Exception
            ___BRDebug.ExitMethod2(DebugMode.Debug, "Failed " & ex.Message)
            Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = ___BRDebug.ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.ProcessingTheClearFallbackListRequestText, ex, True)})
        End Try

    End Function

    ''' <summary>
    ''' Delegates to the server's StopAndClearFallbackList; on failure it reports with the same
    ''' resource text that ClearFallbackMediaList uses.
    ''' </summary>
    Public Overrides Function StopAndClearFallbackList(request As NoArgs, context As ServerCallContext) As Task(Of GBooleanResult)

        ___BRDebug.EnterMethod2(DebugMode.Debug)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, "not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Try
            My.Application.MediaEngineServer.StopAndClearFallbackList()

            ___BRDebug.ExitMethod2(DebugMode.Debug)
            Return Task.FromResult(New GBooleanResult With {.Result = True})
        Catch ex As Exception
            ___BRDebug.ExitMethod2(DebugMode.Debug, "Failed " & ex.Message)
            Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = ___BRDebug.ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.ProcessingTheClearFallbackListRequestText, ex, True)})
        End Try

    End Function

    ''' <summary>
    ''' Returns the engine's FallbackListIsRunning flag as Result; with no Try here, an exception
    ''' reading _Engine reaches the client as an RPC error.
    ''' </summary>
    Public Overrides Function GetFallbackListRunningState(request As NoArgs, context As ServerCallContext) As Task(Of GBooleanResult)

        ___BRDebug.EnterMethod2(DebugMode.Debug)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, "not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        ___BRDebug.ExitMethod2(DebugMode.Debug)
        Return Task.FromResult(New GBooleanResult With {.Result = _Engine.FallbackListIsRunning})

    End Function

    ''' <summary>
    ''' Returns each play log item as a separate JSON string, with request.ClearPlayLogCache passed
    ''' straight through to the engine.
    ''' </summary>
    Public Overrides Function GetPlayLogs(request As GetPlayLogsRequest, context As ServerCallContext) As Task(Of GetPlayLogsResponse)

        ___BRDebug.EnterMethod2(DebugMode.Debug)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, "not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim mediaEngine As MyriadMediaEngineCore6.MediaEngine = GetMyMediaEngine()

        ' A missing engine is a thrown NotFound status, unlike the GBooleanResult failures used by
        ' the fallback-list handlers.
        If mediaEngine Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, "No media engine found")
            Throw New RpcException(New Status(StatusCode.NotFound, MyriadMediaEngineCore6.My.Resources.MediaResources.NoMediaEngineFoundText))
        End If


        Dim toReturn As New GetPlayLogsResponse()
        Dim playLogItems = mediaEngine.GetPlayLogs(request.ClearPlayLogCache)
        ' A Nothing result from GetPlayLogs yields an empty response instead of an error; for
        ' example, three log items produce three entries in PlayLogItemJsons.
        If playLogItems IsNot Nothing Then

            For Each playLogItem In playLogItems

                toReturn.PlayLogItemJsons.Add(JsonConvert.SerializeObject(playLogItem))

            Next

        End If

        ___BRDebug.ExitMethod2(DebugMode.Debug)
        Return Task.FromResult(toReturn)

    End Function

    ''' <summary>
    ''' Closes the player named by PlayerReference and returns its Boolean result; there is no Try,
    ''' so an exception from CloseAsync propagates as an RPC error.
    ''' </summary>
    Public Overrides Async Function Close(request As PlayerBasicRequest, context As ServerCallContext) As Task(Of GBooleanResult)

        ___BRDebug.EnterMethod2(DebugMode.Debug, $"Player: {request?.PlayerReference}")

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, "not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim player = GetMyMediaPlayer(request.PlayerReference)

        ' An unknown player reference is reported with the OutOfRange status code, as CueItem also
        ' does.
        If player Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, $"Player not found {request.PlayerReference}")
            Throw New RpcException(New Status(StatusCode.OutOfRange, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        Dim result As Boolean = Await player.CloseAsync(request.ActionSource)

        ___BRDebug.ExitMethod2(DebugMode.Debug, $"Result:{result}")
        Return New GBooleanResult With {.Result = result}

    End Function

    ''' <summary>
    ''' Deserializes the media item and its item parameters, validates the item, and awaits the
    ''' player's cue, returning whether cueing succeeded.
    ''' </summary>
    Public Overrides Async Function CueItem(request As PlayerItemRequest, context As ServerCallContext) As Task(Of GBooleanResult)

        ___BRDebug.EnterMethod2(DebugMode.Debug,
            $"Player: {request?.PlayerReference}, Info: {request?.MediaItemJson}, itemParams: {request?.ItemParamsJson} ")

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, "not logged in")
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim r = request

        ' The player lookup sits outside the Try, so a missing player is thrown as RpcException
        ' rather than returned as ExceptionMessage.
        Dim player = GetMyMediaPlayer(r.PlayerReference)

        If player Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, $"Player not found {r.PlayerReference}")
            Throw New RpcException(New Status(StatusCode.OutOfRange, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        Try

            ' Both JSON fields are parsed inside the Try, so malformed JSON in either one is
            ' returned as ExceptionMessage and not thrown to the client.
            Dim mediaItem As MediaItem = JsonConvert.DeserializeObject(Of MediaItem)(r.MediaItemJson)
            Dim itemParams As MediaPlayerBase.ItemParams = JsonConvert.DeserializeObject(Of ItemParams)(r.ItemParamsJson)

            'validate and convert item to media engine type item
            MediaEngCoreShared.ValidateReceivedMediaItem(mediaItem)

            'and queue it
            Dim cueSuccessful As Boolean = Await player.CueItemAsync(mediaItem, itemParams)

            ___BRDebug.ExitMethod2(DebugMode.Debug, $"Result:{cueSuccessful}")
            Return New GBooleanResult With {.Result = cueSuccessful}

        Catch ex As Exception
            ' Unlike the other handlers, this exit log omits the exception message; the detail is
            ' passed only to ReportError on the next line.
            ___BRDebug.ExitMethod2(DebugMode.Debug, "Failed")
            Return New GBooleanResult With {.ExceptionMessage = ___BRDebug.ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.ProcessingTheCueItemRequestText, ex, True)}
        End Try

    End Function

End Class

End Namespace
