' This Web API controller reads media items from the open Myriad database and edits their extro,
' titling and type. Each action bumps a "RESTCount" counter on the metrics watcher of one static
' instance, checks that a database is open and the media id is valid, then either returns read
' results or reads a single item, changes it and writes it back. Every write action passes the
' same three WriteItem flags, and failures come back as result objects carrying a resource message
' instead of exceptions. Read actions need an API key with read permission only, write actions
' need write permission.
Imports System.Threading.Tasks
Imports System.Web.Http
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6

Namespace Connections.Api
	Public Class MediaController
		Inherits ApiController

		#Region "Private Fields"
		''' <summary>
		''' Only set on an instance built with isSharedInstance True, so per-request instances leave
		''' it Nothing and every action goes through SharedInstance.SharedMetrics instead of its own
		''' copy.
		''' </summary>
		Friend SharedMetrics As ObjectWatcher
		#End Region

		#Region "Private Properties"
		''' <summary>
		''' Built once when the type is initialised, so counters from all requests build up on this
		''' single watcher rather than on short-lived controller instances.
		''' </summary>
		Private Shared ReadOnly SharedInstance As New MediaController(True)
		#End Region

		#Region "Constructor"
		''' <summary>
		''' Leaves SharedMetrics as Nothing, which is why the actions never read the field from Me.
		''' </summary>
		Public Sub New() 'Allow an empty constructor so we can instantiate this (hence not shared)
		End Sub
		Public Sub New(isSharedInstance As Boolean)
			If isSharedInstance Then
				' The watcher is given this instance; the two True arguments are passed through as
				' they stand.
				SharedMetrics = New ObjectWatcher(Me, True, True)
			End If
		End Sub
		#End Region

		<HttpGet>
		<Authorize>
		<GaldeLio.MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=False)>
		Public Function ReadItem(mediaId As Integer, Optional attributesStationId As Integer = Nothing, Optional additionalInfo As MyriadCore6.MediaItemAdditionalInfoEnum = Nothing) As ObjectResult(Of MyriadMediaEngineCore6.MediaItem)
			' Counted before any check, so calls that fail for lack of a database or a bad id are
			' still recorded.
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadItem")
			' The null-conditional makes the whole test Nothing when My.Application itself is
			' Nothing, so that case also returns the no-database message.
			If My.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItem)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
			Dim media As MyriadDatabaseCore6.MyriadMedia = My.Application.MyriadDatabase.Media
			If media.IsMediaIdValid(mediaId) = False Then Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItem)(Nothing, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
			' Optional arguments left out arrive as Nothing, which for these value types means 0
			' and the enum's default, and are passed on unchanged.
			Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItem)(media.ReadItem(mediaId, attributesStationId, additionalInfo, True, True))
		End Function

		<HttpPost>
		<Authorize>
		<GaldeLio.MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=True)>
		Public Function SetItemExtroExact(mediaId As Integer, extroTime As Double) As BooleanResult
			'NOTE: Based on deprecated SetItemExtro
			___BRDebug.EnterMethod2(DebugMode.Minimal, $"mediaId: {mediaId}, extroTime: {extroTime.ToString}")
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetItemExtroExact")

			If My.Application?.MyriadDatabase Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "No open database")
				Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
			End If

			Dim media As MyriadDatabaseCore6.MyriadMedia = My.Application.MyriadDatabase.Media
			If media.IsMediaIdValid(mediaId) = False Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "Invalid mediaId")
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
			End If

			' The id has passed IsMediaIdValid, but the read can still yield Nothing, which is
			' handled below.
			Dim item As MyriadMediaEngineCore6.MediaItem = media.ReadItem(mediaId, True)
			If item Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "MediaItem is null")
				Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemCouldNotBeReadText)
			End If

			Dim success As Boolean
			Dim range As TimeSpan
			With item
				' An item without a length is rejected before any change, so nothing is written.
				If .HasLength = False Then
					___BRDebug.ExitMethod2(DebugMode.Minimal, "MediaItem was empty or does not contain a duration")
					Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemEmptyText)
				Else
					' extroTime is seconds on the media timeline; for 12.5 it becomes 00:00:12.5,
					' which ToRange bounds by the media length's start and end before it is used.
					range = TimeSpan.FromSeconds(extroTime).ToRange(.MediaLength.Start, .MediaLength.End)
					' The bounded time is given to the extro together with the media end, so the
					' extro runs from that point to the end of the media.
					.Extro.SetStartAndEnd(range, .MediaLength.End)
					' Called after the extro moves and before the write, so the written item's
					' timings are checked against the new extro.
					.CheckTimings()
				End If
				' The same flag combination is used by every write action here; the item is
				' written whole after the edits above.
				success = media.WriteItem(item, Nothing, MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.UpdatedItem Or MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.UpdatedPlayoutSegues Or MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.DoNotReadUnchanged)
			End With
			___BRDebug.ExitMethod2(DebugMode.Minimal, $"result: {success.ToString()}")
			Return New BooleanResult(success)
		End Function

		<HttpPost>
		<Authorize>
		<GaldeLio.MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=True)>
		Public Function SetItemExtroRelative(mediaId As Integer, extroOffset As Double) As BooleanResult
			'NOTE: Based on deprecated SetItemExtroRelative
			___BRDebug.EnterMethod2(DebugMode.Minimal, $"mediaId: {mediaId}, extroOffset: {extroOffset}")
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetItemExtroRelative")

			If My.Application?.MyriadDatabase Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "No open database")
				Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
			End If

			Dim media As MyriadDatabaseCore6.MyriadMedia = My.Application.MyriadDatabase.Media
			If media.IsMediaIdValid(mediaId) = False Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "Invalid mediaId")
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
			End If

			Dim item As MyriadMediaEngineCore6.MediaItem = media.ReadItem(mediaId, True)
			If item Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "MediaItem is null")
				Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemCouldNotBeReadText)
			End If

			Dim success As Boolean
			Dim range As TimeSpan
			With item
				If .HasLength = False Then
					___BRDebug.ExitMethod2(DebugMode.Minimal, "MediaItem was empty or does not contain a duration")
					Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemEmptyText)
				Else
					' The offset is counted back from the media end: with an end of 180 s and
					' extroOffset 10, the extro starts at 170 s, subject to the same ToRange
					' bounds as the exact version.
					range = .MediaLength.End.Subtract(TimeSpan.FromSeconds(extroOffset)).ToRange(.MediaLength.Start, .MediaLength.End)
					.Extro.SetStartAndEnd(range, .MediaLength.End)
					.CheckTimings()
				End If
				success = media.WriteItem(item, Nothing, MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.UpdatedItem Or MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.UpdatedPlayoutSegues Or MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.DoNotReadUnchanged)
			End With

			___BRDebug.ExitMethod2(DebugMode.Minimal, $"result: {success.ToString()}")
			Return New BooleanResult(success)
		End Function

		''' <summary>
		''' Request body for SetItemTitling; any property left as Nothing keeps the item's current
		''' value.
		''' </summary>
		Public Class SetItemMetadataParams
			Public Property ItemTitle As String
			Public Property Artists As List(Of String)
			Public Property ItemDescription As String
			Public Property DisplayAs As String
			Public Property DisplayBy As String
		End Class
		<HttpPost>
		<Authorize>
		<GaldeLio.MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=True)>
		Public Function SetItemTitling(mediaId As Integer, params As SetItemMetadataParams) As BooleanResult
			'NOTE: Based on deprecated SetItemDisplayAs & SetItemDisplayBy & SetItemTitle
			___BRDebug.EnterMethod2(DebugMode.Minimal, $"mediaId: {mediaId}")
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetItemTitling")

			' Checked first, before the database, so a missing body is reported even when no
			' database is open.
			If params Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "No params")
				Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParamsSuppliedText)
			End If

			If My.Application?.MyriadDatabase Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "No open database")
				Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
			End If

			Dim media As MyriadDatabaseCore6.MyriadMedia = My.Application.MyriadDatabase.Media
			If media.IsMediaIdValid(mediaId) = False Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "Invalid mediaId")
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
			End If

			Dim item As MyriadMediaEngineCore6.MediaItem = media.ReadItem(mediaId, True)
			If item Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "MediaItem is null")
				Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemCouldNotBeReadText)
			End If

			' A Nothing title means keep the current one, but an explicitly empty title is
			' refused; whitespace such as "   " is not equal to String.Empty and gets past this
			' test.
			If params.ItemTitle IsNot Nothing AndAlso params.ItemTitle = String.Empty Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "ItemTitle cannot be an empty string")
				Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ItemtitleCannotBeAnEmptyStringOmitThisFieldToLeaveExistingItemtitleInPlaceText)
			End If

			Dim success As Boolean
			With item
				' A negative total length is set to zero here before writing, whereas SetItemType
				' refuses such an item.
				If .TotalLength < TimeSpan.Zero Then .TotalLength = TimeSpan.Zero
				
				' VB string comparison treats Nothing as empty, so a Nothing title fails this
				' test; "   " passes, trims to an empty string and is then caught by the next
				' line.
				If params.ItemTitle > String.Empty Then .ItemTitle = params.ItemTitle.Trim
				' Any blank title, whether supplied or already stored, is replaced with the
				' untitled text wrapped in angle brackets.
				If String.IsNullOrWhiteSpace(.ItemTitle) = True Then .ItemTitle = "<" & MyriadDatabaseCore6.My.Resources.DatabaseResources.UntitledText & ">"

				' A supplied list replaces all existing artists; an empty list clears them, while
				' Nothing leaves them untouched.
				If params.Artists IsNot Nothing Then
					.Artists.Clear
					For Each artist In params.Artists
						.AddArtist(Nothing, artist)
					Next artist
				End If

				' Unlike the title, these fields accept an empty string after trimming, which
				' blanks the stored value.
				If params.ItemDescription IsNot Nothing Then .ItemDescription = params.ItemDescription.Trim
				If params.DisplayAs IsNot Nothing Then .DisplayAs = params.DisplayAs.Trim
				If params.DisplayBy IsNot Nothing Then .DisplayBy = params.DisplayBy.Trim
				success = media.WriteItem(item, Nothing, MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.UpdatedItem Or MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.UpdatedPlayoutSegues Or MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.DoNotReadUnchanged)
			End With
			___BRDebug.ExitMethod2(DebugMode.Minimal, $"result: {success.ToString()}")
			Return New BooleanResult(success)
		End Function

		<HttpPost>
		<Authorize>
		<GaldeLio.MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=True)>
		Public Function SetItemType(mediaId As Integer, newItemType As MyriadCore6.MediaItemTypes, Optional isSweeper As Boolean? = Nothing) As BooleanResult
			'NOTE: Based on SetItemType
			___BRDebug.EnterMethod2(DebugMode.Minimal, $"mediaId: {mediaId}, newItemType: {newItemType.ToString}")
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetItemType")
			' A second counter keyed by the requested type, such as "SetItemType." followed by the
			' enum name, gives a per-type count alongside the total.
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"SetItemType.{newItemType.ToString()}")

			If My.Application?.MyriadDatabase Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "No open database")
				Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
			End If

			Dim media As MyriadDatabaseCore6.MyriadMedia = My.Application.MyriadDatabase.Media
			If media.IsMediaIdValid(mediaId) = False Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "Invalid mediaId")
				Return New BooleanResult(False, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
			End If

			Dim item As MyriadMediaEngineCore6.MediaItem = media.ReadItem(mediaId, True)
			If item Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Minimal, "MediaItem is null")
				Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemCouldNotBeReadText)
			End If

			Dim success As Boolean
			With item
				' Items with a negative total length are refused without writing; a zero length is
				' accepted.
				If .TotalLength < TimeSpan.Zero Then
					___BRDebug.ExitMethod2(DebugMode.Minimal, "MediaItem was empty")
					Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemEmptyText)
				Else
					.ItemType = newItemType
					' When isSweeper is Nothing the item's sweeper flag is kept as read.
					If isSweeper.HasValue = True Then .IsSweeper = isSweeper.Value
				End If
				success = media.WriteItem(item, Nothing, MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.UpdatedItem Or MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.UpdatedPlayoutSegues Or MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.DoNotReadUnchanged)
			End With
			___BRDebug.ExitMethod2(DebugMode.Minimal, $"result: {success.ToString()}")
			Return New BooleanResult(success)
		End Function

		<HttpGet>
		<Authorize>
		<GaldeLio.MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=False)>
		Public Async Function ReadItems(<FromUri> mediaId As List(Of Integer), Optional attributesStationId As Integer = Nothing, Optional additionalInfo As MyriadCore6.MediaItemAdditionalInfoEnum = Nothing) As Task(Of ObjectResult(Of MyriadMediaEngineCore6.MediaItems))
			' Unlike the other actions, the counter is bumped only after the database and id-list
			' checks pass.
			If My.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItems)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
			' Covers both a missing query list and an empty one; individual ids are not validated
			' here.
			If mediaId Is Nothing OrElse mediaId.Count = 0 Then Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItems)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoMediaIdsSpecifiedText)
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadItems")
			' Up to 1000 ids are accepted; 1001 are refused before any read.
			If mediaId.Count > 1000 Then Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItems)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CanOnlyRequest1000MediaItemsInSingleRequestText)
			' The async read's result object is returned directly rather than wrapped again.
			Return Await My.Application.MyriadDatabase.Media.ReadItemsAsync(mediaId, attributesStationId, Nothing, additionalInfo)
		End Function

		<HttpGet>
		<Authorize>
		<GaldeLio.MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=False)>
		Public Async Function ReadItemsInRange(firstMediaId As Integer, lastMediaId As Integer, Optional attributesStationId As Integer = Nothing, Optional additionalInfo As MyriadCore6.MediaItemAdditionalInfoEnum = Nothing) As Task(Of ObjectResult(Of MyriadMediaEngineCore6.MediaItems))
			SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadItemsInRange")
			If My.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItems)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
			Dim media As MyriadDatabaseCore6.MyriadMedia = My.Application.MyriadDatabase.Media
			' Both ends must be valid ids on their own before the span between them is checked.
			If media.IsMediaIdValid(firstMediaId) = False Then Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItems)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.InvalidFirstmediaidText)
			If media.IsMediaIdValid(lastMediaId) = False Then Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItems)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.InvalidLastmediaidText)
			' Ensures the subtraction below is never negative.
			If lastMediaId < firstMediaId Then Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItems)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StartmediaidCannotBeHigherThanLastmediaidText)
			' The limit is on the difference: first 5 and last 1005 pass, last 1006 is refused.
			If lastMediaId - firstMediaId > 1000 Then Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItems)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CanOnlyRequest1000MediaItemsInSingleRequestText)
			' The read result is wrapped in a new ObjectResult, with the optional station id and
			' info passed through as given.
			Return New ObjectResult(Of MyriadMediaEngineCore6.MediaItems)(Await media.ReadItemsRangeAsync(firstMediaId, lastMediaId, attributesStationId, False, additionalInfo, True))

		End Function

	End Class
End Namespace
