Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A station's playout log in the Myriad database (table LogItems): each hour (sequence base) has
    ''' its start item at index 0 and its items after it; an item's details are kept as JSON.
    ''' </summary>
    Partial Public Class MyriadLog
        Inherits ILog

        ''' <summary>
        ''' QueryItems reads these columns by position (0 Reference, 1 SequenceBase, 2
        ''' SequenceIndex, 3 ChainType, 4 ItemData), so their order here must not change.
        ''' </summary>
        Private Const ITEM_COLUMNS As String = "Reference, SequenceBase, SequenceIndex, ChainType, ItemData"

        ''' <summary>
        ''' Gives every query its connection, and gives media reads and the billboard file's folder.
        ''' </summary>
        Public ReadOnly Property Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase, stationId As Integer, settings As StationSettings)
            Me.Database = database
            Me.StationId = stationId
            StationSettings = settings
        End Sub

#Region " Reading "
        ''' <summary>
        ''' Each (base, index) pair is folded into one number, base × 2147483648 + index, so that a
        ''' single BETWEEN covers ranges across hours. For example, start (100, 1) to end (101, 5)
        ''' takes all of hour 100 from index 1 and hour 101 up to index 5. Start items (index 0) and
        ''' soft-deleted items are left out.
        ''' </summary>
        Public Overrides Function ReadItems(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItemAdditionalInfoEnum, titleFilter As String, silentMode As Boolean) As LogItems
            Dim items = QueryItems("SequenceBase * 2147483648.0 + SequenceIndex BETWEEN @StartBase * 2147483648.0 + @StartIndex AND @EndBase * 2147483648.0 + @EndIndex AND SequenceIndex > 0 AND IsDeleted = 0",
                                   Sub(c)
                                       c.Parameters.AddWithValue("@StartBase", startSequence.SequenceBase)
                                       c.Parameters.AddWithValue("@StartIndex", startSequence.SequenceIndex)
                                       c.Parameters.AddWithValue("@EndBase", endSequence.SequenceBase)
                                       c.Parameters.AddWithValue("@EndIndex", endSequence.SequenceIndex)
                                   End Sub, silentMode)
            ' Nothing tells the caller that the read failed, as distinct from an empty range.
            If items Is Nothing Then Return Nothing
            Dim result As New LogItems
            ' The title filter is applied in memory as a case-insensitive substring match. An
            ' empty or Nothing filter keeps every item, and a Nothing title counts as "".
            result.AddItems(items.Where(Function(i) String.IsNullOrEmpty(titleFilter) OrElse If(i.ItemTitle, "").IndexOf(titleFilter, StringComparison.CurrentCultureIgnoreCase) >= 0))
            ' With All, each item that has a MediaId gets its media item read, one read per item.
            If additionalInfo.HasFlag(LogItemAdditionalInfoEnum.All) Then
                For Each item In result.Where(Function(i) i.MediaId > 0)
                    item.MediaItem = Database.Media.ReadItem(item.MediaId, True)
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' The item is looked up by Reference alone, with no deleted or start-item filter. No match
        ''' or a failed read gives an empty sequence.
        ''' </summary>
        Public Overrides Function ReadItemSequence(reference As Integer) As LogItemSequence
            Return If(QueryItems("Reference = @Reference", Sub(c) c.Parameters.AddWithValue("@Reference", reference), True)?.FirstOrDefault?.ItemSequence, New LogItemSequence)
        End Function

        ''' <summary>The item offset places after startIndex in the hour (0 is the item at startIndex); a Reference of 0 when there is none.</summary>
        Public Overrides Function ReadItemSequenceByOffset(sequenceBase As Integer, startIndex As Integer, offset As Integer, silentMode As Boolean) As LogItemSequence
            ' Counting starts at startIndex itself and skips soft-deleted items. For example, with
            ' items at indices 1, 2 and 4, startIndex 2 and offset 1 give index 4. A startIndex of
            ' 0 also counts the hour's start item.
            Dim items = QueryItems("SequenceBase = @Base AND SequenceIndex >= @Index AND IsDeleted = 0",
                                   Sub(c)
                                       c.Parameters.AddWithValue("@Base", sequenceBase)
                                       c.Parameters.AddWithValue("@Index", startIndex)
                                   End Sub, silentMode)
            ' A negative offset, an offset past the end or a failed read gives an empty sequence.
            Return If(items IsNot Nothing AndAlso offset >= 0 AndAlso offset < items.Count, items(offset).ItemSequence, New LogItemSequence)
        End Function

        ''' <summary>The first item expected to start at or after the time; an empty sequence when none.</summary>
        Public Overrides Function ReadFirstItemSequenceAfterTime(utc As Date) As LogItemSequence
            ' The search runs across all of the station's hours in log order, so the first match
            ' by sequence is returned, not the earliest time. Items stored with no estimated start
            ' (NULL) never match.
            Return If(QueryItems("SequenceIndex > 0 AND IsDeleted = 0 AND EstimatedStartUtc >= @Utc", Sub(c) c.Parameters.AddWithValue("@Utc", utc), True, top:=1)?.FirstOrDefault?.ItemSequence, New LogItemSequence)
        End Function

        ''' <summary>The last item of the log; a SequenceBase of 0 when the log is empty.</summary>
        Public Overrides Function ReadLastSequence() As LogItemSequence
            ' The newest row by base then index is returned, and start items are not filtered. An
            ' hour with only its start item can therefore be returned with index 0.
            Return If(QueryItems("IsDeleted = 0", Nothing, True, top:=1, descending:=True)?.FirstOrDefault?.ItemSequence, New LogItemSequence)
        End Function

        Public Overrides Function ReadHourStartItem(sequenceBase As Integer, silentMode As Boolean) As LogHourStartItem
            Return ReadHourStartItems("SequenceBase = @Start", sequenceBase, sequenceBase, silentMode)?.FirstOrDefault
        End Function

        ''' <summary>
        ''' Both UTC bounds become sequence bases and the range includes both ends. The token only
        ''' stops the task before it starts.
        ''' </summary>
        Public Overrides Function ReadHourStartItemsAsync(startUtc As Date, endUtc As Date, cancellationToken As CancellationToken, silentMode As Boolean) As Task(Of List(Of LogHourStartItem))
            Return Task.Run(Function() ReadHourStartItems("SequenceBase BETWEEN @Start AND @End", LogItemSequence.GetSequenceBaseFromUtcDateTime(startUtc), LogItemSequence.GetSequenceBaseFromUtcDateTime(endUtc), silentMode), cancellationToken)
        End Function

        Private Function ReadHourStartItems(where As String, startBase As Integer, endBase As Integer, silentMode As Boolean) As List(Of LogHourStartItem)
            Try
                Dim result As New List(Of LogHourStartItem)
                Using connection = Database.GetConnection(), command As New SqlCommand($"SELECT SequenceBase, Reference, AdvertsMerged FROM LogItems WHERE StationId = @StationId AND SequenceIndex = 0 AND IsDeleted = 0 AND {where} ORDER BY SequenceBase", connection)
                    command.Parameters.AddWithValue("@StationId", StationId)
                    command.Parameters.AddWithValue("@Start", startBase)
                    command.Parameters.AddWithValue("@End", endBase)
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            result.Add(New LogHourStartItem With {.SequenceBase = reader.GetInt32(0), .Reference = reader.GetInt32(1), .AdvertsMerged = reader.GetBoolean(2)})
                        End While
                    End Using
                End Using
                Return result
            Catch ex As SqlException
                ' Nothing on a failed read, unlike the empty list for a range with no hours.
                ReportError("reading the log's hours", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Always reads with All, so display items carry their media items. Nothing when the read
        ''' failed.
        ''' </summary>
        Public Overrides Function ReadDisplayItemsAsync(startSequence As LogItemSequence, endSequence As LogItemSequence, cancellationToken As CancellationToken, silentMode As Boolean) As Task(Of ReadDisplayItemsResult)
            Return Task.Run(Function()
                                Dim items = ReadItems(startSequence, endSequence, LogItemAdditionalInfoEnum.All, Nothing, silentMode)
                                Return If(items Is Nothing, Nothing, New ReadDisplayItemsResult With {.Items = items})
                            End Function, cancellationToken)
        End Function

        ''' <summary>The items of the hours; with populateMissingSequences an hour without a start item gets one (empty hours are then made).</summary>
        Public Overrides Function ReadDisplayItemsForHoursAsync(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean, info As ReadDisplayItemsInfoEnum, cancellationToken As CancellationToken, silentMode As Boolean) As Task(Of List(Of LogItem))
            ' When asked, each hour from the start base to the end base is walked one hour at a
            ' time and given a start item where it lacks one. That is one command per hour before
            ' the read.
            Return Task.Run(Function()
                                If populateMissingSequences Then
                                    Dim hour = LogItemSequence.GetUtcDateTimeFromSequenceBase(startSequenceBase)
                                    While LogItemSequence.GetSequenceBaseFromUtcDateTime(hour) <= endSequenceBase
                                        EnsureHourStartItem(LogItemSequence.GetSequenceBaseFromUtcDateTime(hour))
                                        hour = hour.AddHours(1)
                                    End While
                                End If
                                ' The range runs from index 0 of the first hour to the last index
                                ' of the last hour, and ReadItems still leaves the start items
                                ' out.
                                Return CType(ReadItems(New LogItemSequence(startSequenceBase, 0), New LogItemSequence(endSequenceBase, SequenceLastHourIndex), LogItemAdditionalInfoEnum.All, Nothing, silentMode), List(Of LogItem))
                            End Function, cancellationToken)
        End Function

        ''' <summary>
        ''' Every query is limited to the station. A top above 0 adds TOP (n), and descending
        ''' reverses both sort keys, so top 1 descending is the log's last row.
        ''' </summary>
        Private Function QueryItems(where As String, setParameters As Action(Of SqlCommand), silentMode As Boolean, Optional top As Integer = 0, Optional descending As Boolean = False) As List(Of LogItem)
            Try
                Dim result As New List(Of LogItem)
                Dim order = If(descending, "SequenceBase DESC, SequenceIndex DESC", "SequenceBase, SequenceIndex")
                Using connection = Database.GetConnection(), command As New SqlCommand($"SELECT {If(top > 0, $"TOP ({top}) ", "")}{ITEM_COLUMNS} FROM LogItems WHERE StationId = @StationId AND {where} ORDER BY {order}", connection)
                    command.Parameters.AddWithValue("@StationId", StationId)
                    setParameters?.Invoke(command)
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            ' A start item's '{}', or JSON that reads as Nothing, gives an empty
                            ' LogItem. Its sequence and chain type then come from the columns,
                            ' which win over anything in the JSON.
                            Dim item = If(JsonConvert.DeserializeObject(Of LogItem)(reader.GetString(4)), New LogItem)
                            item.ItemSequence = New LogItemSequence(reader.GetInt32(1), reader.GetInt32(2), reader.GetInt32(0))
                            item.ChainType = CType(reader.GetInt32(3), LogItemChainTypeEnum)
                            result.Add(item)
                        End While
                    End Using
                End Using
                Return result
            Catch ex As SqlException
                ReportError("reading the log", ex, silentMode)
                Return Nothing
            End Try
        End Function
#End Region

#Region " New items "
        ''' <summary>
        ''' A Nothing media item makes the fill return False, and a blank LogItem comes back.
        ''' </summary>
        Public Overrides Function GetNewLogItemFromMediaItem(mediaItem As MediaItem) As LogItem
            Dim item As New LogItem
            FillLogItemFromMediaItem(item, mediaItem, If(mediaItem?.ItemType, MediaItemTypes.NotSet), FillLogItemChainTypeEnum.UseMediaItemSetting, Database, StationId, 0)
            Return item
        End Function

        ''' <summary>A new item playing the media item of that ID; Nothing when there is no such item.</summary>
        Public Overrides Function GetNewLogItemFromMediaId(mediaId As Integer) As LogItem
            ' Nothing for an unknown Media ID lets callers such as MergeAdverts report and skip
            ' it.
            Dim media = Database.Media.ReadItem(mediaId, True)
            Return If(media Is Nothing, Nothing, GetNewLogItemFromMediaItem(media))
        End Function

        ''' <summary>How a new item's chain type is chosen.</summary>
        Public Enum FillLogItemChainTypeEnum
            ''' <summary>Items join the main chain.</summary>
            UseMediaItemSetting
        End Enum

        ''' <summary>Sets the item to play the media item as the kind of item given; False for no media item.</summary>
        Public Shared Function FillLogItemFromMediaItem(item As LogItem, mediaItem As MediaItem, itemType As MediaItemTypes, chainType As FillLogItemChainTypeEnum, database As MyriadDatabaseBase, stationId As Integer, familyStationId As Integer?) As Boolean
            ' Nothing for either the item or the media item leaves the item untouched and returns
            ' False.
            If item Is Nothing OrElse mediaItem Is Nothing Then Return False
            item.MediaItem = mediaItem
            item.MediaId = mediaItem.MediaId
            item.ItemTitle = mediaItem.Title
            ' The itemType argument decides the kind, not the media item's own type: Song gives
            ' Song, Jingle gives Jingle, VoiceByTracking gives VoiceLink, and anything else gives
            ' MediaItem.
            item.ItemType = If(itemType = MediaItemTypes.Song, MyriadItemTypes.Song, If(itemType = MediaItemTypes.Jingle, MyriadItemTypes.Jingle, If(itemType = MediaItemTypes.VoiceByTracking, MyriadItemTypes.VoiceLink, MyriadItemTypes.MediaItem)))
            ' Every filled item joins the main chain, whatever chainType is passed.
            item.ChainType = LogItemChainTypeEnum.Main
            ' The artists are replaced, not merged, by the media item's names in their order.
            item.Artists.Clear()
            For Each name In If(mediaItem.ArtistNames, New List(Of String))
                item.AddArtist(0, name)
            Next
            Return True
        End Function

        ''' <summary>The place for a new item after the item (moving the items after it on when makeRoom); an empty sequence when there is none.</summary>
        Public Overrides Function GetInsertSequenceAfter(sequence As LogItemSequence, allowNextHour As Boolean, makeRoom As Boolean) As LogItemSequence
            ' The item is found by its reference, where an insert before it has moved it on.
            Dim current = If(sequence.Reference > 0, ReadItemSequence(sequence.Reference), New LogItemSequence)
            ' The passed sequence is used when the reference is 0 or no longer found. The new
            ' place is the next index: after (200, 4) it is (200, 5), and with makeRoom the items
            ' from 5 on move to 6 and up.
            If current.SequenceBase > 0 Then sequence = current
            Return GetInsertSequence(New LogItemSequence(sequence.SequenceBase, sequence.SequenceIndex + 1), makeRoom)
        End Function

        ''' <summary>The place for a new item before the item (moving it and the items after it on when makeRoom); an empty sequence when there is none.</summary>
        Public Overrides Function GetInsertSequenceBefore(sequence As LogItemSequence, allowPreviousHour As Boolean, makeRoom As Boolean) As LogItemSequence
            ' The index is raised to at least 1, so a place before the start item (200, 0) becomes
            ' (200, 1) and never takes index 0.
            Return GetInsertSequence(New LogItemSequence(sequence.SequenceBase, Math.Max(1, sequence.SequenceIndex)), makeRoom)
        End Function

        Private Function GetInsertSequence(place As LogItemSequence, makeRoom As Boolean) As LogItemSequence
            ' A place without an hour (base 0 or less) yields an empty sequence, and callers check
            ' for SequenceBase 0.
            If place.SequenceBase <= 0 Then Return New LogItemSequence
            ' One UPDATE moves every row of the hour at or after the index, deleted ones included,
            ' up by one, which frees the place. If that fails, an empty sequence is returned so
            ' that nothing is written over an item.
            If makeRoom AndAlso Not Execute("UPDATE LogItems SET SequenceIndex = SequenceIndex + 1 WHERE StationId = @StationId AND SequenceBase = @Base AND SequenceIndex >= @Index",
                                             Sub(c)
                                                 c.Parameters.AddWithValue("@Base", place.SequenceBase)
                                                 c.Parameters.AddWithValue("@Index", place.SequenceIndex)
                                             End Sub, "making room in the log", True) Then Return New LogItemSequence
            Return place
        End Function

        ''' <summary>Writes the item at its ItemSequence (its hour is made when missing); its reference is set.</summary>
        Public Overrides Function WriteNewItem(item As LogItem, silentMode As Boolean) As Boolean
            ' Items without an hour (SequenceBase 0 or less) are refused.
            If item?.ItemSequence.SequenceBase <= 0 Then Return False
            ' The start item is made first, so every hour that has items also has its index-0 row.
            EnsureHourStartItem(item.ItemSequence.SequenceBase)
            Dim data = JObject.FromObject(item)
            ' The media item is left out of ItemData. ReadItems with All reads it afresh by
            ' MediaId.
            data.Remove(NameOf(LogItem.MediaItem))
            Dim reference = 0
            ' SCOPE_IDENTITY is the first value returned, so readValue gets the new row's
            ' Reference.
            If Not Execute("INSERT INTO LogItems (StationId, SequenceBase, SequenceIndex, ChainType, MediaId, MediaItemType, EstimatedStartUtc, ItemData) VALUES (@StationId, @Base, @Index, @ChainType, @MediaId, @MediaItemType, @Start, @Data); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                           Sub(c)
                               c.Parameters.AddWithValue("@Base", item.ItemSequence.SequenceBase)
                               c.Parameters.AddWithValue("@Index", Math.Max(1, item.ItemSequence.SequenceIndex))
                               c.Parameters.AddWithValue("@ChainType", CInt(item.ChainType))
                               c.Parameters.AddWithValue("@MediaId", item.MediaId)
                               ' The MediaItemType column comes from the attached media item,
                               ' NotSet when there is none. RemoveAdvertsAsync matches adverts by
                               ' this column.
                               c.Parameters.AddWithValue("@MediaItemType", CInt(If(item.MediaItem?.ItemType, MediaItemTypes.NotSet)))
                               ' An unset start (Date.MinValue) is stored as NULL, so
                               ' ReadFirstItemSequenceAfterTime never finds the item.
                               c.Parameters.AddWithValue("@Start", If(item.EstimatedStartDateTimeUtc = Date.MinValue, CObj(DBNull.Value), item.EstimatedStartDateTimeUtc))
                               c.Parameters.AddWithValue("@Data", data.ToString(Formatting.None))
                           End Sub, "writing a log item", silentMode, Sub(v) reference = CInt(v)) Then Return False
            ' The item is given its stored index and new Reference. The JSON was built before
            ' this, but reads take both values from the columns.
            item.ItemSequence = New LogItemSequence(item.ItemSequence.SequenceBase, Math.Max(1, item.ItemSequence.SequenceIndex), reference)
            Return True
        End Function

        ''' <summary>
        ''' Only inserts when the hour has no index-0 row, so repeated calls add nothing. Errors are
        ''' reported silently and the result is ignored.
        ''' </summary>
        Private Sub EnsureHourStartItem(sequenceBase As Integer)
            Execute("IF NOT EXISTS (SELECT 1 FROM LogItems WHERE StationId = @StationId AND SequenceBase = @Base AND SequenceIndex = 0) INSERT INTO LogItems (StationId, SequenceBase, SequenceIndex, ItemData) VALUES (@StationId, @Base, 0, '{}')",
                    Sub(c) c.Parameters.AddWithValue("@Base", sequenceBase), "adding an hour to the log", True)
        End Sub
#End Region

#Region " Changing and deleting "
        ''' <summary>
        ''' The row is found by Reference alone; the sequence's base and index are not used.
        ''' </summary>
        Public Overrides Function SetItemChainTypeAsync(sequence As LogItemSequence, chainType As LogItemChainTypeEnum, silentMode As Boolean) As Task(Of Boolean)
            Return Task.Run(Function() Execute("UPDATE LogItems SET ChainType = @ChainType WHERE StationId = @StationId AND Reference = @Reference",
                                               Sub(c)
                                                   c.Parameters.AddWithValue("@ChainType", CInt(chainType))
                                                   c.Parameters.AddWithValue("@Reference", sequence.Reference)
                                               End Sub, "setting a log item's chain type", silentMode))
        End Function

        ''' <summary>
        ''' Every item of the hour is changed, soft-deleted ones included, but not the start item.
        ''' </summary>
        Public Overrides Function SetAllItemsInHourChainTypeAsync(hourSequence As LogItemSequence, chainType As LogItemChainTypeEnum, silentMode As Boolean) As Task(Of Boolean)
            Return Task.Run(Function() Execute("UPDATE LogItems SET ChainType = @ChainType WHERE StationId = @StationId AND SequenceBase = @Base AND SequenceIndex > 0",
                                               Sub(c)
                                                   c.Parameters.AddWithValue("@ChainType", CInt(chainType))
                                                   c.Parameters.AddWithValue("@Base", hourSequence.SequenceBase)
                                               End Sub, "setting the chain type of an hour's items", silentMode))
        End Function

        ''' <summary>Deletes (or, soft, marks deleted) the item; a voice link's own media item goes too when asked.</summary>
        Public Overrides Async Function DeleteItemAsync(params As DeleteLogItemParams, silentMode As Boolean) As Task(Of Boolean)
            ' The item is read first, deleted or not, to learn its type and MediaId. When it isn't
            ' found or the read fails, nothing is deleted.
            Dim item = Await Task.Run(Function() QueryItems("Reference = @Reference", Sub(c) c.Parameters.AddWithValue("@Reference", params.Reference), silentMode)?.FirstOrDefault)
            If item Is Nothing Then Return False
            ' A soft delete only sets IsDeleted, which RestoreItemAsync clears; a hard delete
            ' removes the row for good.
            Dim sql = If(params.SoftDelete, "UPDATE LogItems SET IsDeleted = 1", "DELETE FROM LogItems") & " WHERE StationId = @StationId AND Reference = @Reference"
            If Not Await Task.Run(Function() Execute(sql, Sub(c) c.Parameters.AddWithValue("@Reference", params.Reference), "deleting a log item", silentMode)) Then Return False
            ' The media item is deleted only after the log row was, and its result becomes the
            ' method's result.
            If params.DeleteVoiceLinkMediaItem AndAlso item.ItemType = MyriadItemTypes.VoiceLink AndAlso item.MediaId > 0 Then
                Return Await Database.Media.DeleteItemAsync(item.MediaId, Me, silentMode)
            End If
            Return True
        End Function

        Public Overrides Function RestoreItemAsync(reference As Integer, silentMode As Boolean) As Task(Of Boolean)
            Return Task.Run(Function() Execute("UPDATE LogItems SET IsDeleted = 0 WHERE StationId = @StationId AND Reference = @Reference",
                                               Sub(c) c.Parameters.AddWithValue("@Reference", reference), "restoring a log item", silentMode))
        End Function

        ''' <summary>Why hours are deleted.</summary>
        Public Class DeleteHoursParams
            Public Enum DeleteHoursReasonEnum
                None
            End Enum
        End Class

        ''' <summary>Deletes the hour (its start item and items); owner is who asks.</summary>
        Public Function DeleteHourAsync(hourUtc As Date, owner As Object, reason As DeleteHoursParams.DeleteHoursReasonEnum, silentMode As Boolean) As Task(Of Boolean)
            ' Removes the start item and every item of the hour, soft-deleted ones too. The event
            ' is raised on the background thread, and only after the delete succeeded.
            Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)
            Return Task.Run(Function()
                                If Not Execute("DELETE FROM LogItems WHERE StationId = @StationId AND SequenceBase = @Base", Sub(c) c.Parameters.AddWithValue("@Base", sequenceBase), "deleting a log hour", silentMode) Then Return False
                                OnHoursChanged(New LogHoursChangedEventArgs(HoursChangeTypeEnum.HoursDeleted, New List(Of Integer) From {sequenceBase}))
                                Return True
                            End Function)
        End Function
#End Region

        ''' <summary>
        ''' Writes the items now playing, one "artist - title" line each, to the station's billboard
        ''' file (Billboard{station}.txt in the data folder) where the station's settings ask for it.
        ''' </summary>
        Public Overrides Async Function WriteBillboardFileAsync(items As List(Of LogItem)) As Task(Of Boolean)
            ' Writes nothing and returns False when the setting is off or no data folder is known.
            If Not StationSettings.NowPlaying.WriteBillboardFile OrElse String.IsNullOrEmpty(Database.FileLocations.Data) Then Return False
            ' Artists are joined by ", " and then joined to the title by " - ", with empty parts
            ' dropped. For example, artists A and B with title T give "A, B - T"; no artists gives
            ' "T".
            Dim lines = items.Select(Function(i) String.Join(" - ", {String.Join(", ", i.Artists.Select(Function(a) a.ArtistName)), i.ItemTitle}.Where(Function(s) Not String.IsNullOrEmpty(s))))
            Try
                ' The file is overwritten each time. Only IOException is caught and reported,
                ' silently.
                Using writer As New StreamWriter(Path.Combine(Database.FileLocations.Data, $"Billboard{StationId}.txt"))
                    Await writer.WriteAsync(String.Join(Environment.NewLine, lines))
                End Using
                Return True
            Catch ex As IOException
                ReportError("writing the billboard file", ex, True)
                Return False
            End Try
        End Function

        ''' <summary>Runs a command on the station's log; its first value, if any, goes to readValue.</summary>
        Private Function Execute(sql As String, setParameters As Action(Of SqlCommand), what As String, silentMode As Boolean, Optional readValue As Action(Of Object) = Nothing) As Boolean
            Try
                ' Each call opens its own connection and adds @StationId before the caller's
                ' parameters. setParameters is called without a null check, so each caller passes
                ' one.
                Using connection = Database.GetConnection(), command As New SqlCommand(sql, connection)
                    command.Parameters.AddWithValue("@StationId", StationId)
                    setParameters(command)
                    ' ExecuteScalar gives the first column of the first row, or Nothing for
                    ' commands that return no rows. Nothing and DBNull never reach readValue.
                    Dim value = command.ExecuteScalar()
                    If readValue IsNot Nothing AndAlso value IsNot Nothing AndAlso value IsNot DBNull.Value Then readValue(value)
                End Using
                Return True
            Catch ex As SqlException
                ReportError(what, ex, silentMode)
                Return False
            End Try
        End Function
    End Class
End Namespace
