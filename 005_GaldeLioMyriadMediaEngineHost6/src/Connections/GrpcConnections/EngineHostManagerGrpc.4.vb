' Serves the gRPC player commands for cueing or playing a media item segment, cueing a media list
' and clearing a player's list. Each handler logs entry, checks the session's _IsAuthenticated
' flag and looks up the named player. It then deserializes the JSON payloads with Newtonsoft,
' validates them, awaits the matching player method and wraps its boolean in a GBooleanResult. The
' authentication and player checks run before the Try block, so they reach the client as
' RpcException statuses. Any later failure comes back inside the result as ExceptionMessage.
' ExitMethod2 is called on every exit path so each EnterMethod2 trace is closed.
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadCoreGrpc6.MediaEngine
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerBase
Imports Grpc.Core
Imports Newtonsoft

Namespace Connections.GrpcConnections
Partial Public Class EngineHostManagerGrpc
    Inherits MediaEngineBase


#Region "Player Methods"
    Public Overrides Async Function CueItemSegment(request As PlayerItemSegmentRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        Dim cMethodName = NameOf(CueItemSegment)
        ' The null-conditional operators let the trace string be built even if request is Nothing,
        ' so the entry log itself cannot throw.
        Dim cParamString = $"Player: {request?.PlayerReference}, Info: {request?.MediaItemJson}, segment: {request?.SegmentMediaTimingJson}, itemParams: {request?.ItemParamsJson}"
        Const cDetailed As DebugMode = DebugMode.Methods
        EnterMethod2(cDetailed, cParamString, cMethodName)

        ' _IsAuthenticated is state shared across this class's parts; it is checked before any
        ' player lookup, so an unauthenticated caller learns nothing about which players exist.
        If Not _IsAuthenticated Then
            ExitMethod2(cDetailed, "not logged in", cMethodName)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim cRequest = request

        ' GetMyMediaPlayer returning Nothing is the only not-found signal used here; it is thrown
        ' as OutOfRange rather than returned as Result False, so clients must handle it as an RPC
        ' error.
        Dim cPlayer = GetMyMediaPlayer(cRequest.PlayerReference)
        If cPlayer Is Nothing Then
            ExitMethod2(cDetailed, $"Player not found {cRequest.PlayerReference}", cMethodName)
            Throw New RpcException(New Status(StatusCode.OutOfRange, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        ' From here on, JSON parse errors, validation exceptions and exceptions from the player
        ' all fall to the Catch and are returned rather than thrown.
        Try
            Dim cMediaItem As MediaItem = Json.JsonConvert.DeserializeObject(Of MediaItem)(cRequest.MediaItemJson)
            Dim cItemParams As MediaPlayerBase.ItemParams = Json.JsonConvert.DeserializeObject(Of MediaPlayerBase.ItemParams)(cRequest.ItemParamsJson)

            Dim cMediaTiming As MediaTiming = Json.JsonConvert.DeserializeObject(Of MediaTiming)(cRequest.SegmentMediaTimingJson)

            ' Validation runs only after all three payloads have deserialized, so malformed JSON
            ' in any field fails first; only the media item is validated, not the timing or item
            ' params.
            MediaEngCoreShared.ValidateReceivedMediaItem(cMediaItem)

            ' SegmentType is taken directly from the request message rather than from JSON,
            ' alongside the deserialized timing that selects the segment.
            Dim cSuccess As Boolean = Await cPlayer.CueItemSegmentAsync(cMediaItem, cMediaTiming, cRequest.SegmentType, cItemParams)

            ExitMethod2(cDetailed, $"Result:{cSuccess}", cMethodName)
            Return New GBooleanResult With {.Result = cSuccess}
        Catch ex As Exception
            ExitMethod2(cDetailed, "Failed", cMethodName)
            ' Result is not set on this path, and ReportError supplies the text placed in
            ' ExceptionMessage, which callers can check to tell failure apart from a plain
            ' unsuccessful cue.
            Return New GBooleanResult With {.ExceptionMessage = ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.ProcessingTheCueItemSegmentRequestText, ex, True)}
        End Try

    End Function


    ''' <summary>
    ''' Runs the same pipeline as CueItemSegment, with the same request type and checks, but ends in
    ''' PlayItemSegmentAsync, so changes to one handler usually belong in both.
    ''' </summary>
    Public Overrides Async Function PlayItemSegment(request As PlayerItemSegmentRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        Dim cMethodName = NameOf(PlayItemSegment)
        Dim cParamString = $"Player: {request?.PlayerReference}, Info: {request?.MediaItemJson}, segment: {request?.SegmentMediaTimingJson}, itemParams: {request?.ItemParamsJson}"
        Const cDetailed As DebugMode = DebugMode.Methods
        EnterMethod2(cDetailed, cParamString, cMethodName)

        If Not _IsAuthenticated Then
            ExitMethod2(cDetailed, "not logged in", cMethodName)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim cRequest = request
        Dim cPlayer = GetMyMediaPlayer(cRequest.PlayerReference)
        If cPlayer Is Nothing Then
            ExitMethod2(cDetailed, $"Player not found {cRequest.PlayerReference}", cMethodName)
            Throw New RpcException(New Status(StatusCode.OutOfRange, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        Try
            Dim cMediaItem As MediaItem = Json.JsonConvert.DeserializeObject(Of MediaItem)(cRequest.MediaItemJson)
            Dim cItemParams As MediaPlayerBase.ItemParams = Json.JsonConvert.DeserializeObject(Of MediaPlayerBase.ItemParams)(cRequest.ItemParamsJson)
            Dim cMediaTiming As MediaTiming = Json.JsonConvert.DeserializeObject(Of MediaTiming)(cRequest.SegmentMediaTimingJson)
            MediaEngCoreShared.ValidateReceivedMediaItem(cMediaItem)

            ' The boolean from the player is passed through unchanged; False here means the player
            ' declined, and no exception was raised.
            Dim cSuccess As Boolean = Await cPlayer.PlayItemSegmentAsync(cMediaItem, cMediaTiming, cRequest.SegmentType, cItemParams)

            ExitMethod2(cDetailed, $"Result:{cSuccess}", cMethodName)

            Return New GBooleanResult With {.Result = cSuccess}
        Catch ex As Exception
            ExitMethod2(cDetailed, "Failed", cMethodName)

            Return New GBooleanResult With {.ExceptionMessage = ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.ProcessingThePlayItemSegmentRequestText, ex, True)}
        End Try
    End Function

    ''' <summary>
    ''' Cues a whole media list; unlike the segment handlers there is no timing or segment type,
    ''' only the list and item params.
    ''' </summary>
    Public Overrides Async Function CueList(request As CueListRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        Dim cMethodName = NameOf(CueList)
        Dim cParamString = $"Player: {request?.PlayerReference}, Info: {request?.MediaListJson}"
        Const cDetailed As DebugMode = DebugMode.Methods
        EnterMethod2(cDetailed, cParamString, cMethodName)

        If Not _IsAuthenticated Then
            ExitMethod2(cDetailed, "not logged in", cMethodName)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim cRequest = request

        Dim cPlayer = GetMyMediaPlayer(cRequest.PlayerReference)
        If cPlayer Is Nothing Then
            ExitMethod2(cDetailed, $"Player not found {cRequest.PlayerReference}", cMethodName)
            Throw New RpcException(New Status(StatusCode.OutOfRange, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        Try
            ' ItemParamsJson is deserialized here although the entry trace logs only the list
            ' JSON, so item param problems will not show in the entry log.
            Dim cMediaList As MediaList = Json.JsonConvert.DeserializeObject(Of MediaList)(cRequest.MediaListJson)
            Dim cItemParams As MediaPlayerBase.ItemParams = Json.JsonConvert.DeserializeObject(Of MediaPlayerBase.ItemParams)(cRequest.ItemParamsJson)

            ' The list is validated after deserialization and before the player sees it, keeping
            ' invalid lists out of CueListAsync.
            MediaEngCoreShared.ValidateReceivedMediaList(cMediaList)

            Dim cSuccess As Boolean = Await cPlayer.CueListAsync(cMediaList, cItemParams)


            ExitMethod2(cDetailed, $"Result:{cSuccess}", cMethodName)
            Return New GBooleanResult With {.Result = cSuccess}
        Catch ex As Exception
            ExitMethod2(cDetailed, "Failed", cMethodName)
            Return New GBooleanResult With {.ExceptionMessage = ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.ProcessingTheCueListRequestText, ex, True)}
        End Try
    End Function


    ''' <summary>
    ''' Clears the player's list; the request carries only the player reference, so there is nothing
    ''' to deserialize or validate.
    ''' </summary>
    Public Overrides Async Function ListClearItems(request As PlayerBasicRequest, context As ServerCallContext) As Task(Of GBooleanResult)
        Dim cMethodName = NameOf(ListClearItems)
        Dim cParamString = $"Player: {request?.PlayerReference}"
        Const cDetailed As DebugMode = DebugMode.Methods
        EnterMethod2(cDetailed, cParamString, cMethodName)

        If Not _IsAuthenticated Then
            ExitMethod2(cDetailed, "not logged in", cMethodName)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, Localisation.My.Resources.GeneralResources.NotLoggedInText))
        End If
        Dim cRequest = request
        Dim cPlayer = GetMyMediaPlayer(cRequest.PlayerReference)
        If cPlayer Is Nothing Then
            ExitMethod2(cDetailed, $"Player not found {cRequest.PlayerReference}", cMethodName)
            Throw New RpcException(New Status(StatusCode.OutOfRange, MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText))
        End If

        Try
            ' ListClearItemsAsync returns no value, so success is inferred from the await
            ' completing.
            Await cPlayer.ListClearItemsAsync()


            ExitMethod2(cDetailed, $"Result:{True}", cMethodName)
            ' Result is True whenever the clear completes without an exception; any exception goes
            ' to the Catch and is reported with the list-clear message.
            Return New GBooleanResult With {.Result = True}
        Catch ex As Exception
            ExitMethod2(cDetailed, "Failed", cMethodName)
            Return New GBooleanResult With {.ExceptionMessage = ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.ProcessingTheListClearItemsRequestText, ex, True)}
        End Try
    End Function


#End Region

End Class
End Namespace
