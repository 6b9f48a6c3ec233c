' Serves a web API for each station's on-air control and its now-playing and show information.
' Every action bumps a call counter on one shared controller instance and resolves the station
' through Commands.Processor.GetActiveStation. When the station or its current information is
' missing, the action returns a result object carrying a message instead of throwing. The setters
' first change the in-memory station current information, then synchronise it. After that they
' push the change to the media engine, the billboard file, every external connection and the split
' manager, and await the connection sends together.
Imports System.Web.Http
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.HardCoreClient6.CentovaCastHardCore
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.Websocket
Imports GaldeLio.MyriadPlayout6.Commands
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports System.Net.Http
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports Newtonsoft.Json
Namespace Connections.Api

	Public Class OnAirController
		Inherits System.Web.Http.ApiController

#Region "Shared"

		''' <summary>
		''' Only the shared instance ever sets this field, so on the instances that serve requests
		''' it stays Nothing. For that reason every action reads the counters through
		''' SharedInstance.SharedMetrics and never through its own field.
		''' </summary>
		Friend SharedMetrics As ObjectWatcher

		''' <summary>
		''' Creates a OnAirController shared instance for metrics
		''' </summary>
		Shared Sub New()
			' The shared constructor runs before the class is first used, so SharedInstance and
			' its watcher exist before any action increments a counter.
			SharedInstance = New OnAirController(True)
		End Sub

		Private Shared ReadOnly SharedInstance As OnAirController

		''' <summary>
		''' The parameterless constructor creates no watcher, so a request instance never sets up
		''' its own metrics.
		''' </summary>
		Sub New()
		End Sub

		''' <summary>
		''' Creates a OnAirController with metrics
		''' </summary>
		Public Sub New(ByVal isSharedInstance As Boolean)
			' A watcher is attached only when the caller asks for the shared instance, which keeps
			' metrics in one place for the whole process.
			If isSharedInstance Then
				SharedMetrics = New ObjectWatcher(Me, True, True)
			End If
		End Sub

#End Region

#Region "Get/Release Control"

		''' <summary>
		''' Gets the On-Air control status for this station
		''' </summary>
		<AuthorizeByApiKey(NeedsWritePermission:=False)>
		<HttpGet>
		<Authorize>
		Function GetStatus(Optional ByVal stationId As Integer = -1) As EnumResult(Of OnAirControl.StatusEnum)
			___BRDebug.EnterMethod2(DebugMode.Console, $"stationId: {stationId}")
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetStatus")
			' The default of -1 is passed on unchanged, and GetActiveStation decides which station
			' it maps to; a Nothing result means no station could be resolved.
			Dim ActiveStation = Commands.Processor.GetActiveStation(stationId)
			If ActiveStation Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, DatabaseResources.StationNotFoundText)
				' A missing station and a missing on-air control both report Unknown, and only the
				' message text tells them apart.
				Return New EnumResult(Of OnAirControl.StatusEnum)(OnAirControl.StatusEnum.Unknown, DatabaseResources.StationNotFoundText)
			End If
			If ActiveStation.OnAir Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, "No OnAir Control")
				Return New EnumResult(Of OnAirControl.StatusEnum)(OnAirControl.StatusEnum.Unknown, PlayoutStringResources.StationDoesNotHaveAnOnairControllerText)
			End If
			Dim retval As OnAirControl.StatusEnum = ActiveStation.OnAir.Status
			___BRDebug.ExitMethod2(DebugMode.Console, $"result: {retval}")
			Return New EnumResult(Of OnAirControl.StatusEnum)(retval)
		End Function

		<AuthorizeByApiKey(NeedsWritePermission:=True)>
		<HttpPost>
		<Authorize>
		Function RequestControl(Optional ByVal stationId As Integer = -1) As BooleanResult
			___BRDebug.EnterMethod2(DebugMode.Console, $"stationId: {stationId}")
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "RequestControl")
			Dim ActiveStation = Commands.Processor.GetActiveStation(stationId)
			If ActiveStation Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, DatabaseResources.StationNotFoundText)
				Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
			End If
			If ActiveStation.OnAir Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, "No OnAir Control")
				Return New BooleanResult(False, PlayoutStringResources.StationDoesNotHaveAnOnairControllerText)
			End If
			' The result is whatever RequestOnAirControl returns, so False here means the request
			' was refused, while the earlier False returns carry a message.
			Dim retval As Boolean = ActiveStation.OnAir.RequestOnAirControl(OnAirControl.RequestReasonEnum.MediaAutomation, True)
			___BRDebug.ExitMethod2(DebugMode.Console, $"result: {retval}")
			Return New BooleanResult(retval)
		End Function

		<AuthorizeByApiKey(NeedsWritePermission:=True)>
		<HttpPost>
		<Authorize>
		Function ReleaseControl(Optional ByVal stationId As Integer = -1) As BooleanResult
			___BRDebug.EnterMethod2(DebugMode.Console, $"stationId: {stationId}")
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReleaseControl")
			Dim ActiveStation = Commands.Processor.GetActiveStation(stationId)
			If ActiveStation Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, DatabaseResources.StationNotFoundText)
				Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
			End If
			If ActiveStation.OnAir Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, "No OnAir Control")
				Return New BooleanResult(False, PlayoutStringResources.StationDoesNotHaveAnOnairControllerText)
			End If
			' ReleaseOnAirControl returns no value, so this action reports True whenever the
			' station and its on-air control exist; with no Try block, an exception from the
			' release leaves the method instead of becoming a False result.
			ActiveStation.OnAir.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.MediaAutomation, True)
			___BRDebug.ExitMethod2(DebugMode.Console, $"result: {True}")
			Return New BooleanResult(True)
		End Function

#End Region

#Region "Now Playing"

		''' <summary>
		'''  Retrieve the Now Playing information
		''' </summary>
		<AuthorizeByApiKey(NeedsWritePermission:=False)>
		<HttpGet>
		<Authorize>
		Function GetNowPlaying(Optional ByVal stationId As Integer = -1) As ObjectResult(Of List(Of ProcessorBase.SimpleNowPlayingItem))
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetNowPlaying")
			Dim ActiveStation As ActiveStationInfo = Commands.Processor.GetActiveStation(stationId)
			If ActiveStation Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, DatabaseResources.StationNotFoundText)
				Return New ObjectResult(Of List(Of ProcessorBase.SimpleNowPlayingItem))(CType(Nothing, List(Of ProcessorBase.SimpleNowPlayingItem)), DatabaseResources.StationNotFoundText)
			End If
			' The lookup uses the resolved station's own id rather than the raw stationId, so a
			' default -1 still reaches the right current information.
			Dim StationCurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(ActiveStation.StationInfo.StationId)
			If StationCurrentInfo Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, "Now Playing information not found")
				Return New ObjectResult(Of List(Of ProcessorBase.SimpleNowPlayingItem))(CType(Nothing, List(Of ProcessorBase.SimpleNowPlayingItem)), PlayoutStringResources.NowPlayingInformationNotFoundText)
			End If
			Try
				Dim retval As New List(Of ProcessorBase.SimpleNowPlayingItem)
				' When the list is Nothing, the loop is skipped and the caller gets a successful,
				' empty list rather than an error.
				Dim NowPlayingItems As List(Of LogItem) = StationCurrentInfo?.GetCurrentOcpLogItems(True)
				If NowPlayingItems IsNot Nothing Then
					' Each log item becomes one simple item in the same order, so three current
					' log items produce a three-element list.
					For Each LogItem In NowPlayingItems
						retval.Add(New ProcessorBase.SimpleNowPlayingItem(LogItem))
					Next
				End If
				___BRDebug.ExitMethod2(DebugMode.Console, "")
				Return New ObjectResult(Of List(Of ProcessorBase.SimpleNowPlayingItem))(retval)
			Catch ex As Exception
				___BRDebug.ExitMethod2(DebugMode.Console, ex.Message)
				' A failure while converting is returned inside the result object, so the HTTP
				' call itself still completes normally.
				Return New ObjectResult(Of List(Of ProcessorBase.SimpleNowPlayingItem))(ex)
			End Try
		End Function

		<AuthorizeByApiKey(NeedsWritePermission:=True)>
		<HttpPut>
		<Authorize>
		Async Function SetNowPlaying(stationId As Integer, items As List(Of ProcessorBase.SimpleNowPlayingItem)) As Task(Of BooleanResult)
			Dim ActiveStation As ActiveStationInfo
			Dim StationCurrentInfo As StationCurrentInformation
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetNowPlaying")
			ActiveStation = Commands.Processor.GetActiveStation(stationId)
			If ActiveStation Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, DatabaseResources.StationNotFoundText)
				Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
			End If
			StationCurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(ActiveStation.StationInfo.StationId)
			If StationCurrentInfo Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, "Now Playing information not found")
				Return New BooleanResult(False, PlayoutStringResources.NowPlayingInformationNotFoundText)
			End If
			Try
				With ActiveStation

					' The new list is built outside the lock, so the lock is held only for the
					' quick swap below and readers never see a half-built list.
					Dim TemporaryLogItems As New LogItems
					For Each simpleItem In items
						Dim newItem As LogItem = Nothing
						' When MediaId is above zero, the item starts from the media record; when
						' MediaId is zero or negative, or the lookup returns Nothing, it starts
						' blank. FillLogItem then overlays the supplied fields in either case, so
						' an item with MediaId 0 is built only from the request data.
						If simpleItem.MediaId > 0 Then
							newItem = .MyriadLog.GetNewLogItemFromMediaId(simpleItem.MediaId)
						End If
						If newItem Is Nothing Then
							newItem = New LogItem
						End If
						simpleItem.FillLogItem(newItem)
						TemporaryLogItems.Add(newItem)
					Next
					If TemporaryLogItems.Count > 0 Then
						' Only the first item gets the current time as its start, marking it as
						' the item now playing; later items keep whatever FillLogItem gave them.
						TemporaryLogItems.First.EstimatedStartDateTimeUtc = Date.UtcNow
					End If
					' Clear and AddItems run under the same lock that guards CurrentOcpLogItems,
					' so another thread never sees the list empty between the two calls.
					SyncLock StationCurrentInfo.CurrentOcpLogItemsLock
						StationCurrentInfo.CurrentOcpLogItems.Clear()
						StationCurrentInfo.CurrentOcpLogItems.AddItems(TemporaryLogItems)
					End SyncLock
					' Synchronisation runs after the swap, so it sees the new list. The media
					' engine and billboard calls that follow are started without Await, and only
					' the connection tasks below are awaited before the method returns.
					MyriadConnectionBase.SynchroniseStationCurrentInfo(.StationInfo.StationId, True)
					.MediaEngine?.RemoteMediaEngineClient?.SetNowPlayingAsync(JsonConvert.SerializeObject(StationCurrentInfo.GetCurrentOcpLogItems(True)))
					.MyriadLog.WriteBillboardFileAsync(StationCurrentInfo.GetCurrentOcpLogItems(True))
					Dim ConnectionTasks As New List(Of Task)
					' All connection sends are started first and then awaited together. If any one
					' of them faults, Task.WhenAll throws into the Catch and the method returns
					' False, even though the local now-playing list has already been replaced.
					For Each connection In .ExternalConnections
						ConnectionTasks.Add(connection.SendCurrentAndNextLogItemsAsync())
					Next
					If .SplitManager IsNot Nothing Then
						ConnectionTasks.Add(.SplitManager.SendCurrentAndNextLogItemsAsync())
					End If
					' With no external connections and no split manager, the list is empty and the
					' await is skipped.
					If ConnectionTasks.Any Then
						Await Task.WhenAll(ConnectionTasks)
					End If
				End With
				___BRDebug.ExitMethod2(DebugMode.Console, "")
				Return New BooleanResult(True)
			Catch ex As Exception
				___BRDebug.ExitMethod2(DebugMode.Console, "Failed to process new Now Playing items")
				Return New BooleanResult(False, ex)
			End Try
		End Function

		''' <summary>
		'''  Retrieve the Show information
		''' </summary>
		<AuthorizeByApiKey(NeedsWritePermission:=False)>
		<HttpGet>
		<Authorize>
		Function GetShowInformation(Optional ByVal stationId As Integer = -1) As ObjectResult(Of ShowInformation)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetShowInformation")
			Dim ActiveStation As ActiveStationInfo = Commands.Processor.GetActiveStation(stationId)
			If ActiveStation Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, DatabaseResources.StationNotFoundText)
				Return New ObjectResult(Of ShowInformation)(CType(Nothing, ShowInformation), DatabaseResources.StationNotFoundText)
			End If
			Dim StationCurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(ActiveStation.StationInfo.StationId)
			If StationCurrentInfo Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, "Now Playing information not found")
				Return New ObjectResult(Of ShowInformation)(CType(Nothing, ShowInformation), PlayoutStringResources.NowPlayingInformationNotFoundText)
			End If
			Try
				___BRDebug.ExitMethod2(DebugMode.Console, "")
				Return New ObjectResult(Of ShowInformation)(StationCurrentInfo.ShowInformation)
			Catch ex As Exception
				___BRDebug.ExitMethod2(DebugMode.Console, ex.Message)
				Return New ObjectResult(Of ShowInformation)(ex)
			End Try
		End Function

		<AuthorizeByApiKey(NeedsWritePermission:=True)>
		<HttpPut>
		<Authorize>
		Async Function SetShowInformation(stationId As Integer, newInfo As ShowInformation) As Task(Of BooleanResult)
			Dim ActiveStation As ActiveStationInfo
			Dim StationCurrentInfo As StationCurrentInformation
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetShowInformation")

			ActiveStation = Commands.Processor.GetActiveStation(stationId)
			If ActiveStation Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, DatabaseResources.StationNotFoundText)
				Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
			End If
			StationCurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(ActiveStation.StationInfo.StationId)
			If StationCurrentInfo Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, "Now Playing information not found")
				Return New BooleanResult(False, PlayoutStringResources.NowPlayingInformationNotFoundText)
			End If
			Try
				With ActiveStation

					' The show fields are written to both the QAE state and the station current
					' information, so both hold the same reference, name, title and presenters.
					.Qae.QaeState.CurrentHourShowReference = newInfo.Reference
					.Qae.QaeState.CurrentHourShowName = newInfo.ShowName
					.Qae.QaeState.CurrentHourShowTitle = newInfo.ShowTitle
					.Qae.QaeState.CurrentHourShowPresenters = newInfo.ShowPresenters

					With StationCurrentInfo
						.ShowInformation.Reference = newInfo.Reference
						.ShowInformation.ShowName = newInfo.ShowName
						.ShowInformation.ShowTitle = newInfo.ShowTitle
						.ShowInformation.ShowPresenters = newInfo.ShowPresenters
						' In Visual Basic, a Nothing or empty string compares as not greater than
						' "", so a blank user name keeps the existing value. The four show fields
						' above, by contrast, are overwritten even when they are empty.
						If newInfo.UserLoginName > "" Then
							.ShowInformation.UserLoginName = newInfo.UserLoginName
						End If
						If newInfo.UserFullName > "" Then
							.ShowInformation.UserFullName = newInfo.UserFullName
						End If
					End With

					' This call passes different arguments from the now-playing setters, and only
					' show information is sent on. The media engine and the billboard file are not
					' touched here.
					MyriadConnectionBase.SynchroniseStationCurrentInfo(.StationInfo.StationId, False, True)

					Dim ConnectionTasks As New List(Of Task)
					For Each connection In .ExternalConnections
						ConnectionTasks.Add(connection.SendCurrentShowInfoAsync())
					Next
					If .SplitManager IsNot Nothing Then
						ConnectionTasks.Add(.SplitManager.SendCurrentShowInfoAsync())
					End If
					' As with the now-playing setters, one failing connection send turns the whole
					' response into False after the local state has already changed.
					If ConnectionTasks.Any Then
						Await Task.WhenAll(ConnectionTasks)
					End If
				End With
				___BRDebug.ExitMethod2(DebugMode.Console, "")
				Return New BooleanResult(True)
			Catch ex As Exception
				___BRDebug.ExitMethod2(DebugMode.Console, ex.Message)
				Return New BooleanResult(False, ex)
			End Try
		End Function

		<AuthorizeByApiKey(NeedsWritePermission:=True)>
		<HttpGet>
		<Authorize>
		Async Function SetNowPlayingSimple(stationId As Integer, itemType As MyriadItemTypes, mediaId As Integer,
																			 Optional itemTitle As String = Nothing, Optional firstArtist As String = Nothing) As Task(Of BooleanResult)
			Dim ActiveStation As ActiveStationInfo
			Dim StationCurrentInfo As StationCurrentInformation
			Dim Tags = New Dictionary(Of String, String)
			Tags.Add("stationId", stationId)
			Tags.Add("itemType", itemType.ToString)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetNowPlayingSimple")
			' Two counters are bumped: one overall count, and one keyed by the item type's name,
			' so each item type gets its own count under "SetNowPlayingSimple." followed by that
			' name.
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetNowPlayingSimple." & itemType.ToString)

			ActiveStation = Commands.Processor.GetActiveStation(stationId)
			If ActiveStation Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, DatabaseResources.StationNotFoundText)
				Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
			End If
			StationCurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(ActiveStation.StationInfo.StationId)
			If StationCurrentInfo Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Console, "Now Playing information not found")
				Return New BooleanResult(False, PlayoutStringResources.NowPlayingInformationNotFoundText)
			End If
			Try
				With ActiveStation
					Dim item As LogItem = Nothing
					If mediaId > 0 Then
						' A positive mediaId starts the item from the media record; when there is
						' no mediaId or the lookup finds nothing, the item is blank, and only the
						' optional arguments below fill it.
						item = .MyriadLog.GetNewLogItemFromMediaId(mediaId)
					End If
					If item Is Nothing Then
						item = New LogItem
					End If
					' A Nothing or empty title keeps any title that came from the media lookup.
					If itemTitle > "" Then
						item.ItemTitle = itemTitle
					End If
					If firstArtist > "" Then
						' A supplied artist replaces every artist on the item with that single
						' name at position 0.
						item.Artists.Clear()
						item.AddArtist(0, firstArtist)
					End If
					' Passing None keeps the item type from the media lookup, or the LogItem
					' default when the item is blank.
					If itemType <> MyriadItemTypes.None Then
						item.ItemType = itemType
					End If
					item.EstimatedStartDateTimeUtc = Date.UtcNow

					SyncLock StationCurrentInfo.CurrentOcpLogItemsLock
						' Only the current entry changes. An empty list gains this single item,
						' and otherwise element 0 is overwritten while the following items stay in
						' place.
						If StationCurrentInfo.CurrentOcpLogItems.Count = 0 Then
							StationCurrentInfo.CurrentOcpLogItems.Add(item)
						Else
							StationCurrentInfo.CurrentOcpLogItems.Item(0) = item
						End If
					End SyncLock

					MyriadConnectionBase.SynchroniseStationCurrentInfo(.StationInfo.StationId, True)
					' The whole current list is serialised, including any following items kept
					' from before, so the receivers get both the current item and the next ones.
					.MediaEngine?.RemoteMediaEngineClient?.SetNowPlayingAsync(JsonConvert.SerializeObject(StationCurrentInfo.GetCurrentOcpLogItems(True)))
					.MyriadLog.WriteBillboardFileAsync(StationCurrentInfo.GetCurrentOcpLogItems(True))
					Dim ConnectionTasks As New List(Of Task)
					For Each connection In .ExternalConnections
						ConnectionTasks.Add(connection.SendCurrentAndNextLogItemsAsync)
					Next
					If .SplitManager IsNot Nothing Then
						ConnectionTasks.Add(.SplitManager.SendCurrentAndNextLogItemsAsync)
					End If
					' When there are no connections and no split manager, the method returns True
					' as soon as the local update and the unawaited calls have been started.
					If ConnectionTasks.Any Then
						Await Task.WhenAll(ConnectionTasks)
					End If
				End With
				___BRDebug.ExitMethod2(DebugMode.Console, "")
				Return New BooleanResult(True)
			Catch ex As Exception
				___BRDebug.ExitMethod2(DebugMode.Console, "Failed to process new Now Playing string")
				Return New BooleanResult(False, ex)
			End Try
		End Function

#End Region

	End Class

End Namespace
