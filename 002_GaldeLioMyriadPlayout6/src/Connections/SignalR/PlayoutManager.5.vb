' SignalR hub methods that let a client stop receiving a station's media engine events and drive
' that station's audio engine (Qae): read its state, press go, change mode and cue an item. Each
' Qae method runs the same guard chain: authentication, an open database, a selected station, then
' an engine with state. The first missing piece returns a failed result with a resource message.
' Otherwise the method awaits the engine call and wraps its outcome in a result.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MediaEngine6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore6.IQae
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.QaeBaseItem

Namespace Connections.SignalR
Partial Public Class PlayoutManager
    Inherits MyriadMediaEngineCore6.Connections.SignalR.EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager

#Region "IMediaEngineManagement"

    ''' <summary>
    ''' Removes the calling connection from the station's media engine SignalR group, so later
    ''' broadcasts to that group no longer reach it. Passing rapidPositionUpdates as True also
    ''' leaves the rapid position group; False leaves that membership as it is.
    ''' </summary>
    Public Overrides Async Function MediaEngineStopEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
        Dim callingMethodName = "MediaEngineStopEvents"
        BRDebug.EnterMethod(DebugMode.Verbose, callingMethodName)

        ' Check logged in
        If Not Me.IsAuthenticated() Then
            BRDebug.ExitMethod(DebugMode.Verbose, GeneralResources.NotAuthenticatedText, callingMethodName)
            Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
        Else
            ' Stop sending events
            Dim stationId = Me.GetSelectedStationId()
            BRDebug.Append(DebugMode.Verbose, $"Resolved SelectedStationId: '{stationId}'")
            ' As in MediaEngineStartEvents, no selected station means the first active station.
            If stationId < 0 Then stationId = My.MyWpfExtension.Application.ActiveStations.Keys.FirstOrDefault
            Try

                ' The Boolean passed to GetMediaEngineGroupName selects the normal or the rapid
                ' update group name. If no station is active, FirstOrDefault yields 0 and the
                ' group for station 0 is used.
                Await Me.Groups.Remove(Me.Context.ConnectionId, SharedFn.GetMediaEngineGroupName(stationId, False))

                If rapidPositionUpdates Then Await Me.Groups.Remove(Me.Context.ConnectionId, SharedFn.GetMediaEngineGroupName(stationId, True))

                BRDebug.ExitMethod(DebugMode.Verbose, callingMethodName)
                Return New BooleanResult(True)
            Catch ex As Exception
                ' Any exception from removing a group ends the call here, so the rapid group may
                ' still be joined if only the second removal failed.
                BRDebug.ExitMethod(DebugMode.Verbose, $"Failed {ex.Message}", callingMethodName)
                Return New BooleanResult(False, ex)
            End Try
        End If
    End Function

#End Region

#Region "QaeEngine"

    ''' <summary>
    ''' Returns the engine's current QaeState. When a prerequisite is missing it returns Nothing,
    ''' and the message says which one.
    ''' </summary>
    Public Async Function QaeGetState() As Task(Of ObjectResult(Of QaeState)) Implements IPlayoutManager.QaeGetState
        If Not Me.IsAuthenticated() Then
            Await Task.CompletedTask
            Return New ObjectResult(Of QaeState)(Nothing, GeneralResources.NotAuthenticatedText)
        End If

        ' The null-conditional operator makes a missing Application count as no open database
        ' instead of throwing.
        If My.MyWpfExtension.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of QaeState)(Nothing, DatabaseResources.NoDatabaseOpenText)

        Dim stationInfo = Me.GetSelectedStation()
        If stationInfo Is Nothing Then Return New ObjectResult(Of QaeState)(Nothing, DatabaseResources.StationNotOpenText)

        Dim qae = stationInfo.Qae
        If qae?.QaeState Is Nothing Then Return New ObjectResult(Of QaeState)(Nothing, PlayoutStringResources.NoQaeText)

        Return New ObjectResult(Of QaeState)(qae.QaeState)
    End Function

    Public Async Function QaeGo() As Task(Of BooleanResult) Implements IPlayoutManager.QaeGo
        ' The metric is tracked before the authentication check, so refused calls are counted too.
        Me.MetricsWatcher.TrackEvent("QaeGo")

        If Not Me.IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)

        If My.MyWpfExtension.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        Dim stationInfo = Me.GetSelectedStation()
        If stationInfo Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

        Dim qae = stationInfo.Qae
        ' Unlike the other Qae methods, go also requires the engine to be running, not just to
        ' have state.
        If qae?.QaeState Is Nothing OrElse Not qae.QaeState.IsRunning Then Return New BooleanResult(False, PlayoutStringResources.NoQaeQaeNotRunningText)

        ' The WebSocket reason tags the press as coming from this remote path.
        Dim result = Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.WebSocket)
        Return New BooleanResult(result)
    End Function

    Public Async Function QaeChangeMode(mode As QaeModeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.QaeChangeMode
        ' Shares its metric name with QaeChangeModeParams, so both entry points are counted
        ' together.
        Me.MetricsWatcher.TrackEvent("QaeChangeMode")

        If Not Me.IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)

        If My.MyWpfExtension.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        Dim stationInfo = Me.GetSelectedStation()
        If stationInfo Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

        Dim qae = stationInfo.Qae
        If qae?.QaeState Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NoQaeText)

        ' Picks the item the mode change applies to. Outside Main mode it uses the main item's
        ' sequence. In Main mode it uses the last highlighted log item, so switching from Main
        ' acts on what the operator last highlighted.
        Dim item = If(qae.QaeState.Mode <> QaeModeEnum.Main, qae.QaeState.MainItemSequence, qae.LastHighlightedLogItemSequence)
        Dim result = Await qae.ChangeModeAsync(item, mode, ChangeModeReasonEnum.WebSocket, False, False, True)
        Return New BooleanResult(result)
    End Function

    Public Async Function QaeChangeModeParams(params As ChangeModeParams) As Task(Of BooleanResult) Implements IPlayoutManager.QaeChangeModeParams
        Me.MetricsWatcher.TrackEvent("QaeChangeMode")

        If Not Me.IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)

        If My.MyWpfExtension.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        Dim stationInfo = Me.GetSelectedStation()
        If stationInfo Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

        Dim qae = stationInfo.Qae
        If qae?.QaeState Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NoQaeText)

        ' The client's params are changed in place before use. Prompt start after current is
        ' always turned off.
        With params
            .PromptStartAfterCurrent = False
            ' Only WebSocket or WebServer reasons pass through. For example, a client sending any
            ' other reason is recorded as WebSocket, so remote calls cannot pose as another
            ' source.
            Select Case .Reason
                Case ChangeModeReasonEnum.WebSocket, ChangeModeReasonEnum.WebServer
                    ' OK
                Case Else
                    params.Reason = ChangeModeReasonEnum.WebSocket
            End Select
        End With
        Dim result = Await qae.ChangeModeAsync(params)
        Return New BooleanResult(result)
    End Function

    Public Async Function QaeRequestCueItem(itemIndex As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.QaeRequestCueItem
        Me.MetricsWatcher.TrackEvent("QaeRequestCueItem")

        If Not Me.IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)

        If My.MyWpfExtension.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        Dim stationInfo = Me.GetSelectedStation()
        If stationInfo Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

        Dim qae = stationInfo.Qae
        If qae?.QaeState Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NoQaeText)

        ' itemIndex is passed through without any range check here.
        Dim result = Await qae.RequestToCueItemAsync(itemIndex)
        ' Any cue result other than None counts as success.
        Return New BooleanResult(result <> CueResultEnum.None)
    End Function

#End Region

End Class
End Namespace
