' Exposes a station's Qae over an ASP.NET Web API controller. GET actions report its mode, active
' items and transfer status, while POST and DELETE actions trigger Go, item dumps, chain-type
' changes, mode changes and smart transfers. Every action follows the same path: log entry, bump a
' per-action counter on the static SharedInstance, resolve the station from stationId through
' Commands.Processor, reject a missing station or missing Qae, apply action-specific guards, then
' call the Qae and wrap its answer. Refusals come back as a result object holding False, Nothing
' or 0 plus a resource message, not as an HTTP error status.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayout6.Connections.Api.RestApiHelpers
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.QnxtAudioEngine

Namespace Connections.Api

    ''' <summary>
    ''' Web API builds a fresh instance of this class for each request. Every action needs an
    ''' authenticated caller and an API key, and only the POST and DELETE actions demand write
    ''' permission.
    ''' </summary>
    Public Class QaeController
        Inherits ApiController

        ''' <summary>
        ''' Set only on the instance built with isSharedInstance True. On request instances it stays
        ''' Nothing, so the actions reach it through SharedInstance instead of Me.
        ''' </summary>
        Friend SharedMetrics As Metrics.ObjectWatcher
        ''' <summary>
        ''' Built once when the type is first used. Because it is Shared ReadOnly, every request
        ''' reports into this one watcher, so counts add up across requests.
        ''' </summary>
        Private Shared ReadOnly SharedInstance As New QaeController(True)

        ''' <summary>
        ''' Parameterless constructor used for request instances; it leaves SharedMetrics unset.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Passing True attaches an ObjectWatcher to this instance. Passing False builds an
        ''' instance no different from the parameterless constructor.
        ''' </summary>
        Public Sub New(isSharedInstance As Boolean)
            If isSharedInstance Then
                SharedMetrics = New Metrics.ObjectWatcher(Me, True, True)
            End If
        End Sub

        ''' <summary>
        ''' Reads the mode without the IsRunning check that the item actions use, so it answers for
        ''' a Qae in any state. On failure the enum value is 0 and the message says why.
        ''' </summary>
        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetMode(Optional stationId As Integer = -1) As EnumResult(Of QaeModeEnum)

            Me.LogEnterMethod()
            ' The counter key pairs the fixed group "RESTCount" with the action name, so each
            ' endpoint is tallied separately.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetMode")
            ' The integer id is passed on as text, so when the caller omits it the text is "-1".
            Dim activeStation = Commands.Processor.GetActiveStation(CStr(stationId))
            If activeStation Is Nothing Then Me.LogExitMethodResult(DatabaseResources.StationNotFoundText) : Return New EnumResult(Of QaeModeEnum)(0, DatabaseResources.StationNotFoundText)
            ' A station can exist without a Qae, so this second guard must run before any Qae
            ' member is touched.
            If activeStation.Qae Is Nothing Then Me.LogExitMethodResult(PlayoutStringResources.NoQaeText) : Return New EnumResult(Of QaeModeEnum)(0, PlayoutStringResources.StationDoesNotHaveQaeText)
            Dim result = activeStation.Qae.QaeState.Mode
            Me.LogExitMethodResult("result: {0}", result)
            Return New EnumResult(Of QaeModeEnum)(result)
        End Function

        ''' <summary>
        ''' Returns only the first active item, or no object when the Qae is missing, in standby or
        ''' has no items.
        ''' </summary>
        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetCurrentItem(Optional stationId As Integer = -1) As ObjectResult(Of QaeBaseItem)

            Me.LogEnterMethod()
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetCurrentItem")
            Dim activeStation = Commands.Processor.GetActiveStation(CStr(stationId))
            If activeStation Is Nothing Then Me.LogExitMethodResult(DatabaseResources.StationNotFoundText) : Return New ObjectResult(Of QaeBaseItem)(Nothing, DatabaseResources.StationNotFoundText)
            If activeStation.Qae Is Nothing Then Me.LogExitMethodResult(PlayoutStringResources.NoQaeText) : Return New ObjectResult(Of QaeBaseItem)(Nothing, PlayoutStringResources.StationDoesNotHaveQaeText)
            Dim qae = activeStation.Qae
            ' Items are served only while the Qae is running. In standby the response carries no
            ' object and the standby message.
            If Not qae.QaeState.IsRunning Then Me.LogExitMethodResult("QAE is not running") : Return New ObjectResult(Of QaeBaseItem)(Nothing, PlayoutStringResources.QaeInStandbyModeText)
            ' FirstOrDefault gives Nothing for an empty list, and that is still returned as a
            ' success with no object. The log line records only whether an item was found.
            Dim result = qae.ActiveItems.QaeItems.FirstOrDefault
            Me.LogExitMethodResult("found an item: " & (result IsNot Nothing).ToString)
            Return New ObjectResult(Of QaeBaseItem)(result)
        End Function

        ''' <summary>
        ''' Same guards as GetCurrentItem, but returns all active items instead of the first.
        ''' </summary>
        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetCurrentItems(Optional stationId As Integer = -1) As ObjectResult(Of QaeItems)

            Me.LogEnterMethod()
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetCurrentItems")
            Dim activeStation = Commands.Processor.GetActiveStation(CStr(stationId))
            If activeStation Is Nothing Then Me.LogExitMethodResult(DatabaseResources.StationNotFoundText) : Return New ObjectResult(Of QaeItems)(Nothing, DatabaseResources.StationNotFoundText)
            If activeStation.Qae Is Nothing Then Me.LogExitMethodResult(PlayoutStringResources.NoQaeText) : Return New ObjectResult(Of QaeItems)(Nothing, PlayoutStringResources.StationDoesNotHaveQaeText)
            Dim qae = activeStation.Qae
            If Not qae.QaeState.IsRunning Then Me.LogExitMethodResult("QAE is not running") : Return New ObjectResult(Of QaeItems)(Nothing, PlayoutStringResources.QaeInStandbyModeText)
            ' Wraps the active item list in a new QaeItems object for the response, and its
            ' ItemsCount is what gets logged.
            Dim result = New QaeItems(qae.ActiveItems.QaeItems, False)
            Me.LogExitMethodResult("found items: " & result.ItemsCount.ToString)
            Return New ObjectResult(Of QaeItems)(result)
        End Function

        ''' <summary>
        ''' Like GetMode, this has no running check, so transfer status can be read whenever the
        ''' station has a Qae.
        ''' </summary>
        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetTransferStatus(Optional stationId As Integer = -1) As EnumResult(Of TransferStatusEnum)

            Me.LogEnterMethod()
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetTransferStatus")
            Dim activeStation = Commands.Processor.GetActiveStation(CStr(stationId))
            If activeStation Is Nothing Then Me.LogExitMethodResult(DatabaseResources.StationNotFoundText) : Return New EnumResult(Of TransferStatusEnum)(0, DatabaseResources.StationNotFoundText)
            If activeStation.Qae Is Nothing Then Me.LogExitMethodResult(PlayoutStringResources.NoQaeText) : Return New EnumResult(Of TransferStatusEnum)(0, PlayoutStringResources.StationDoesNotHaveQaeText)
            Dim qae = activeStation.Qae
            Me.LogExitMethodResult("Request transfer cancel result: " & qae.TransferStatus)
            Return New EnumResult(Of TransferStatusEnum)(qae.TransferStatus)
        End Function

        ''' <summary>
        ''' Guards run cheapest first. Station, Qae, running state and on-air control are all
        ''' checked before the database read of the destination, so a refused request costs no
        ''' query.
        ''' </summary>
        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function RequestTransfer(stationId As Integer, destinationLocationId As Integer) As Task(Of BooleanResult)

            Me.LogEnterMethod()
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "RequestTransfer")
            Dim activeStation = Commands.Processor.GetActiveStation(CStr(stationId))
            If activeStation Is Nothing Then Me.LogExitMethodResult(DatabaseResources.StationNotFoundText) : Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
            If activeStation.Qae Is Nothing Then Me.LogExitMethodResult(PlayoutStringResources.NoQaeText) : Return New BooleanResult(False, PlayoutStringResources.StationDoesNotHaveQaeText)
            Dim qae = activeStation.Qae
            If Not qae.QaeState.IsRunning Then Me.LogExitMethodResult("QAE is not running") : Return New BooleanResult(False, PlayoutStringResources.QaeInStandbyModeText)
            ' Only a Qae that holds on-air control may start a transfer. Without it the request
            ' fails with its own message.
            If Not qae.OnAirControl.IsController Then Me.LogExitMethodResult("failed, Does not have OnAir Control") : Return New BooleanResult(False, CommandResources.QaeDoesNotHaveOnAirControlText)
            ' Loads the destination location asynchronously. Nothing means the id matched no
            ' location.
            Dim destinationLocationInfo = Await My.Application.MyriadDatabase.ReadLocationInfoAsync(destinationLocationId, True)
            If destinationLocationInfo Is Nothing Then Me.LogExitMethodResult("failed, Destination Location not found") : Return New BooleanResult(False, CommandResources.QaeDestinationLocationNotFoundText)
            ' A location that exists is still refused unless it is set up for smart transfer mode.
            If Not destinationLocationInfo.HasQaeSmartTransferMode Then Me.LogExitMethodResult("failed, Destination Location is not configured for Smart Transfer") : Return New BooleanResult(False, CommandResources.QaeDestinationLocationNotConfiguredForSmartTransferText)
            ' The Boolean from the Qae becomes the response value unchanged.
            Dim result = Await qae.RequestSmartTransferToLocationAsync(destinationLocationInfo, True)
            Me.LogExitMethodResult("Request start result: " & result)
            Return New BooleanResult(result)
        End Function

        ''' <summary>
        ''' Cancel needs neither a running Qae nor on-air control. Once the station and its Qae
        ''' exist, it goes straight to the Qae.
        ''' </summary>
        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function CancelTransfer(stationId As Integer) As Task(Of BooleanResult)

            Me.LogEnterMethod()
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "CancelTransfer")
            Dim activeStation = Commands.Processor.GetActiveStation(CStr(stationId))
            If activeStation Is Nothing Then Me.LogExitMethodResult(DatabaseResources.StationNotFoundText) : Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
            If activeStation.Qae Is Nothing Then Me.LogExitMethodResult(PlayoutStringResources.NoQaeText) : Return New BooleanResult(False, PlayoutStringResources.StationDoesNotHaveQaeText)
            Dim result = Await activeStation.Qae.CancelSmartTransferAsync
            Me.LogExitMethodResult("Request transfer cancel result: " & result)
            Return New BooleanResult(result)
        End Function

        ''' <summary>
        ''' Refused in standby. Otherwise the press is forwarded tagged with QaeGoReasonEnum.Api.
        ''' </summary>
        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function Go(Optional stationId As Integer = -1) As Task(Of BooleanResult)

            Me.LogEnterMethod()
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "Go")
            Dim activeStation = Commands.Processor.GetActiveStation(CStr(stationId))
            If activeStation Is Nothing Then Me.LogExitMethodResult(DatabaseResources.StationNotFoundText) : Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
            If activeStation.Qae Is Nothing Then Me.LogExitMethodResult(PlayoutStringResources.NoQaeText) : Return New BooleanResult(False, PlayoutStringResources.StationDoesNotHaveQaeText)
            Dim currentQae = activeStation.Qae
            If Not currentQae.QaeState.IsRunning Then Me.LogExitMethodResult("QAE is not running") : Return New BooleanResult(False, PlayoutStringResources.QaeInStandbyModeText)
            ' ConfigureAwait(False) lets the continuation run without the captured request
            ' context. What follows only logs and builds the result, so it needs no context.
            Dim result = Await currentQae.GoPressedAsync(QaeGoReasonEnum.Api).ConfigureAwait(False)
            Me.LogExitMethodResult("result: {0}", result.ToString)
            Return New BooleanResult(result)
        End Function

        ''' <summary>
        ''' The only action bound to HTTP DELETE. dumpType is passed to the Qae unchanged once the
        ''' index is accepted.
        ''' </summary>
        <HttpDelete>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function DumpItem(stationId As Integer, itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum) As Task(Of BooleanResult)

            Me.LogEnterMethod()
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "DumpItem")
            Dim activeStation = Commands.Processor.GetActiveStation(CStr(stationId))
            If activeStation Is Nothing Then Me.LogExitMethodResult(DatabaseResources.StationNotFoundText) : Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
            If activeStation.Qae Is Nothing Then Me.LogExitMethodResult(PlayoutStringResources.NoQaeText) : Return New BooleanResult(False, PlayoutStringResources.StationDoesNotHaveQaeText)
            Dim currentQae = activeStation.Qae
            If Not currentQae.QaeState.IsRunning Then Me.LogExitMethodResult("QAE is not running") : Return New BooleanResult(False, PlayoutStringResources.QaeInStandbyModeText)
            ' itemIndex is zero-based and capped at ItemsCount - 1. With 3 active items the bounds
            ' passed are 0 and 2, so index 3 or -1 is refused before the Qae is called.
            If Not itemIndex.IsInRange(0, currentQae.ActiveItems.ItemsCount - 1) Then Me.LogExitMethodResult("itemIndex is not valid") : Return New BooleanResult(False, PlayoutStringResources.ItemindexNotValidText)
            Dim result = Await currentQae.DumpItemAsync(itemIndex, dumpType, True).ConfigureAwait(False)
            Me.LogExitMethodResult("result: assumed Ok")
            Return New BooleanResult(result)
        End Function

        ''' <summary>
        ''' Uses the same guards as DumpItem, but hands the Qae the item object looked up by index
        ''' rather than the index itself.
        ''' </summary>
        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function ToggleItemChainType(stationId As Integer, itemIndex As Integer) As Task(Of BooleanResult)

            Me.LogEnterMethod("itemIndex: {0}", itemIndex.ToString)
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ToggleItemChainType")
            Dim activeStation = Commands.Processor.GetActiveStation(CStr(stationId))
            If activeStation Is Nothing Then Me.LogExitMethodResult(DatabaseResources.StationNotFoundText) : Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
            If activeStation.Qae Is Nothing Then Me.LogExitMethodResult(PlayoutStringResources.NoQaeText) : Return New BooleanResult(False, PlayoutStringResources.StationDoesNotHaveQaeText)
            Dim currentQae = activeStation.Qae
            If Not currentQae.QaeState.IsRunning Then Me.LogExitMethodResult("QAE is not running") : Return New BooleanResult(False, PlayoutStringResources.QaeInStandbyModeText)
            If Not itemIndex.IsInRange(0, currentQae.ActiveItems.ItemsCount - 1) Then Me.LogExitMethodResult("itemIndex is not valid") : Return New BooleanResult(False, PlayoutStringResources.ItemindexNotValidText)
            ' Reads the item from the same ActiveItems collection whose count was just checked.
            Dim itemInfo = currentQae.ActiveItems.QaeItems(itemIndex)
            Dim result = Await currentQae.ToggleItemChainTypeAsync(itemInfo).ConfigureAwait(False)
            Me.LogExitMethodResult("result: assumed Ok")
            Return New BooleanResult(result)
        End Function

        ''' <summary>
        ''' Unlike the toggle, this sets an explicit chainType and adds two item checks before
        ''' calling the Qae.
        ''' </summary>
        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function SetItemChainType(stationId As Integer, itemIndex As Integer, chainType As LogItemChainTypeEnum) As Task(Of BooleanResult)

            Me.LogEnterMethod("itemIndex: {0}", itemIndex.ToString)
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetItemChainType")
            Dim activeStation = Commands.Processor.GetActiveStation(CStr(stationId))
            If activeStation Is Nothing Then Me.LogExitMethodResult(DatabaseResources.StationNotFoundText) : Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
            If activeStation.Qae Is Nothing Then Me.LogExitMethodResult(PlayoutStringResources.NoQaeText) : Return New BooleanResult(False, PlayoutStringResources.StationDoesNotHaveQaeText)
            Dim currentQae = activeStation.Qae
            If Not currentQae.QaeState.IsRunning Then Me.LogExitMethodResult("QAE is not running") : Return New BooleanResult(False, PlayoutStringResources.QaeInStandbyModeText)
            If Not itemIndex.IsInRange(0, currentQae.ActiveItems.ItemsCount - 1) Then Me.LogExitMethodResult("itemIndex is not valid") : Return New BooleanResult(False, PlayoutStringResources.ItemindexNotValidText)
            Dim itemInfo = currentQae.ActiveItems.QaeItems(itemIndex)
            ' A valid index can still hold Nothing. That case gets its own message, distinct from
            ' the bad-index message.
            If itemInfo Is Nothing Then Me.LogExitMethodResult("item not found in QAE") : Return New BooleanResult(False, PlayoutStringResources.ItemindexDidNotReferToValidItemText)
            ' Items without a chain type are refused here rather than passed on to
            ' ChangeItemChainTypeAsync.
            If Not itemInfo.HasChainType Then Me.LogExitMethodResult("failed, not an item that can have the chain type changed") : Return New BooleanResult(False, PlayoutStringResources.SpecifiedItemsChainTypeCannotBeChangedText)
            Dim result = Await currentQae.ChangeItemChainTypeAsync(itemInfo, chainType).ConfigureAwait(False)
            Me.LogExitMethodResult("result: assumed Ok")
            Return New BooleanResult(result)
        End Function

        ''' <summary>
        ''' No running check is made, so the mode can be changed whatever state the Qae is in.
        ''' </summary>
        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function ChangeMode(stationId As Integer, newMode As QaeModeEnum) As Task(Of BooleanResult)

            Me.LogEnterMethod("newMode: {0}", newMode.ToString)
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ChangeMode")
            ' Keeps a second counter keyed by the requested mode's name next to the plain
            ' "ChangeMode" count. For example, newMode Na is counted under "ChangeMode.Na".
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ChangeMode." & newMode.ToString)
            Dim activeStation = Commands.Processor.GetActiveStation(CStr(stationId))
            If activeStation Is Nothing Then Me.LogExitMethodResult(DatabaseResources.StationNotFoundText) : Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
            If activeStation.Qae Is Nothing Then Me.LogExitMethodResult(PlayoutStringResources.NoQaeText) : Return New BooleanResult(False, PlayoutStringResources.StationDoesNotHaveQaeText)
            Dim currentQae = activeStation.Qae
            ' Picks the log sequence the change is anchored to. While the mode is anything but Na,
            ' it is the current main item's sequence; in Na it falls back to the last highlighted
            ' log item sequence.
            Dim logSequence = If(currentQae.QaeState.Mode <> QaeModeEnum.Na, currentQae.QaeState.MainItemSequence, currentQae.LastHighlightedLogItemSequence)
            ' Marks the change with the Api reason. This endpoint always passes the same three
            ' Boolean flags; only the sequence and the new mode vary.
            Dim result = Await currentQae.ChangeModeAsync(logSequence, newMode, IQae.ChangeModeReasonEnum.Api, True, False, True).ConfigureAwait(False)
            Me.LogExitMethodResult("result: {0}", result.ToString)
            Return New BooleanResult(result)
        End Function

    End Class

End Namespace
