Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' The media items of a Myriad database: table Media (key columns and the item's details as
    ''' JSON in ItemData) and MediaAttributes (the station attributes each item carries). An
    ''' item's files are in FileLocations.Media, named after its Media ID.
    ''' </summary>
    Partial Public Class MyriadMedia
        Public Enum WriteArtistGroupFlags
            None = 0
        End Enum

        ''' <summary>
        ''' Every query, setting, Media ID limit and file location in this class is reached through
        ''' this database, so it has to be set before any other member is called.
        ''' </summary>
        Public Property Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase)
            Me.Database = database
        End Sub

#Region " File names "
        ''' <summary>The item's files without extension (its media folder and file title); "" for an invalid ID or no data folder.</summary>
        Public Function GetMediaItemBaseFilename(mediaId As Integer, locationType As DataLocations.LocationTypeEnum) As String
            ' Both an ID that fails the database's check and an empty Data folder give "", and
            ' GetMediaItemImageFilename and ImportMediaFileAsync treat "" as meaning there is no
            ' usable file name.
            If Not Database.IsMediaIdValid(mediaId) OrElse String.IsNullOrEmpty(Database.FileLocations.Data) Then Return ""
            ' The folder comes from the file locations for the given location type, and the title
            ' from GetMediaItemFileTitle. No extension is added here, so callers append their own:
            ' ".jpg" for images, or the source file's extension on import.
            Return Path.Combine(Database.FileLocations.GetMediaItemBaseLocation(mediaId, locationType), GetMediaItemFileTitle(mediaId))
        End Function

        ''' <summary>The item's image number index (from 1), or one of its thumbnails.</summary>
        Public Function GetMediaItemImageFilename(mediaId As Integer, locationType As DataLocations.LocationTypeEnum, index As Integer, imageType As MediaImage.ImageTypeEnum) As String
            Dim baseName = GetMediaItemBaseFilename(mediaId, locationType)
            If baseName = "" Then Return ""
            ' ThumbSmall adds "_s", ThumbMedium adds "_m", and any other image type adds nothing.
            ' For example, image 2 as ThumbSmall gives base & "_2_s.jpg", and the full-size image
            ' 2 gives base & "_2.jpg".
            Dim suffix = If(imageType = MediaImage.ImageTypeEnum.ThumbSmall, "_s", If(imageType = MediaImage.ImageTypeEnum.ThumbMedium, "_m", ""))
            Return $"{baseName}_{index.ToInvariantString}{suffix}.jpg"
        End Function
#End Region

#Region " Read "
        ''' <summary>
        ''' Turns the row the reader is on into an item. ItemData's JSON becomes the item, with "{}"
        ''' passed to SafeItem as its fallback, which gives an item with default values. Both the
        ''' single-row read and the range read share this method.
        ''' </summary>
        Private Shared Function ReadItemRow(reader As IDataRecord) As MediaItem
            Dim item = JsonConvert.DeserializeObject(Of MediaItem)(DatabaseMethods.SafeItem(reader, "ItemData", "{}"))
            ' The key column is assigned after deserialising, so a MediaId stored inside the JSON
            ' never overrides the row's real ID.
            item.MediaId = DatabaseMethods.SafeItem(reader, "MediaId", 0)
            Return item
        End Function

        ''' <summary>The item, or Nothing when there is none (or it can't be read); a list holds its related items, as read, in RotationItems.</summary>
        Public Function ReadItem(mediaId As Integer, silentMode As Boolean) As MediaItem
            Dim item = ReadItemRow(mediaId, silentMode)
            ' Each related ID is read with its own query and connection. An ID with no row, or a
            ' failed read, gives Nothing and is dropped, so RotationItems can be shorter than
            ' RelatedMediaItems. Only one level is filled, because the private ReadItemRow is used
            ' here rather than ReadItem.
            If item IsNot Nothing AndAlso item.RelatedMediaItems.Count > 0 Then item.RotationItems = item.RelatedMediaItems.Select(Function(id) ReadItemRow(id, silentMode)).Where(Function(related) related IsNot Nothing).ToList
            Return item
        End Function

        ''' <summary>
        ''' Opens a fresh connection for each call. No row gives Nothing. An SqlException is
        ''' reported through ReportError with the caller's silentMode and also gives Nothing.
        ''' Exceptions of any other type, such as a JSON error, are not caught here.
        ''' </summary>
        Private Function ReadItemRow(mediaId As Integer, silentMode As Boolean) As MediaItem
            Try
                Using connection = Database.GetConnection()
                    Using command As New SqlCommand("SELECT MediaId, ItemData FROM Media WHERE MediaId = @MediaId", connection)
                        command.Parameters.AddWithValue("@MediaId", mediaId)
                        Using reader = command.ExecuteReader()
                            Return If(reader.Read(), ReadItemRow(reader), Nothing)
                        End Using
                    End Using
                End Using
            Catch ex As SqlException
                ReportError($"reading media item {mediaId}", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>The item with all its details (notes, images, attributes).</summary>
        Public Function ReadEntireItem(mediaId As Integer, silentMode As Boolean) As MediaItem
            ' Behaves the same as ReadItem, because the row's JSON already holds the notes, images
            ' and attributes, so nothing more needs fetching.
            Return ReadItem(mediaId, silentMode)
        End Function

        ''' <summary>The items with IDs from startId to endId.</summary>
        Public Async Function ReadItemsRangeAsync(startId As Integer, endId As Integer, stationId As Integer, itemCountLimit As Integer, silentMode As Boolean, additionalInfo As MediaItemAdditionalInfoEnum, extraInfo As MediaItemExtraInfoEnum, includeDeleted As Boolean) As Task(Of MediaItems)
            ' The list is created before the query, so after an SqlException the rows read so far
            ' (possibly none) are returned rather than Nothing.
            Dim items As New MediaItems
            Try
                Using connection = Await Database.GetConnectionAsync()
                    ' BETWEEN includes both ends: startId 5 and endId 7 read whichever of IDs 5, 6
                    ' and 7 have rows, in ID order. A startId above endId reads nothing.
                    Using command As New SqlCommand("SELECT MediaId, ItemData FROM Media WHERE MediaId BETWEEN @StartId AND @EndId ORDER BY MediaId", connection)
                        command.Parameters.AddWithValue("@StartId", startId)
                        command.Parameters.AddWithValue("@EndId", endId)
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                ' Unlike ReadItem, related items are not read here, so each item's
                                ' RotationItems stays as deserialised.
                                items.Add(ReadItemRow(reader))
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As SqlException
                ' After the error is reported, the partial list is still returned below.
                ReportError($"reading media items {startId} to {endId}", ex, silentMode)
            End Try
            Return items
        End Function

        ''' <summary>
        ''' Counts every row in Media. A failure is returned inside the IntegerResult rather than
        ''' reported or thrown.
        ''' </summary>
        Public Async Function ReadNumberOfMediaItemsAsync() As Task(Of IntegerResult)
            Try
                Using connection = Await Database.GetConnectionAsync()
                    Using command As New SqlCommand("SELECT COUNT(*) FROM Media", connection)
                        Return New IntegerResult(CInt(Await command.ExecuteScalarAsync()))
                    End Using
                End Using
            Catch ex As SqlException
                Return New IntegerResult(ex)
            End Try
        End Function

        ''' <summary>The ID of the item with this external reference; 0 when there is none.</summary>
        Public Async Function FindMediaIdByExternalReferenceAsync(externalReference As String, silentMode As Boolean) As Task(Of Integer)
            Try
                Using connection = Await Database.GetConnectionAsync()
                    ' TOP 1 with ORDER BY MediaId picks the lowest ID when several items share the
                    ' reference.
                    Using command As New SqlCommand("SELECT TOP 1 MediaId FROM Media WHERE ExternalReference = @ExternalReference ORDER BY MediaId", connection)
                        command.Parameters.AddWithValue("@ExternalReference", externalReference)
                        Dim result = Await command.ExecuteScalarAsync()
                        ' No row gives Nothing and a NULL column gives DBNull, and both map to 0.
                        ' Failure also returns 0 (after reporting unless silent), so 0 alone can't
                        ' separate "not found" from an error.
                        Return If(result Is Nothing OrElse TypeOf result Is DBNull, 0, CInt(result))
                    End Using
                End Using
            Catch ex As SqlException
                ReportError($"finding the item with external reference '{externalReference}'", ex, silentMode)
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' The lowest unused Media ID in the range the database keeps for the item type (setting
        ''' Media.Range.&lt;type&gt;.Start/End, else the whole range); 0 when it is full.
        ''' </summary>
        Public Function FindFirstAvailableIdByItemType(itemType As MediaItemTypes, isSweeper As Boolean, includeDeleted As Boolean, silentMode As Boolean) As Integer
            ' All sweepers share the "Sweeper" range whatever their type. Other items use the name
            ' of their type, read from settings such as Media.Range.Sweeper.Start.
            Dim rangeName = If(isSweeper, "Sweeper", itemType.ToString)
            ' Settings are clamped into 1 to MaxMediaId, and a missing setting falls back to that
            ' end of the whole range. If Start ends up above End, the query finds no rows, so
            ' candidate = startId > endId and the result is 0.
            Dim startId = Math.Max(1, Database.DatabaseSettings.ReadInteger($"Media.Range.{rangeName}.Start", 1))
            Dim endId = Math.Min(Database.MaxMediaId, Database.DatabaseSettings.ReadInteger($"Media.Range.{rangeName}.End", Database.MaxMediaId))
            Try
                Using connection = Database.GetConnection()
                    Using command As New SqlCommand("SELECT MediaId FROM Media WHERE MediaId BETWEEN @StartId AND @EndId ORDER BY MediaId", connection)
                        command.Parameters.AddWithValue("@StartId", startId)
                        command.Parameters.AddWithValue("@EndId", endId)
                        Dim candidate = startId
                        Using reader = command.ExecuteReader()
                            ' Steps through the used IDs in order while each equals the candidate.
                            ' With start 10 and used IDs 10, 11 and 13, candidate goes 10 → 11 →
                            ' 12; then 13 ≠ 12 ends the loop and 12 is the answer. Running out of
                            ' rows also ends the loop.
                            While reader.Read() AndAlso reader.GetInt32(0) = candidate
                                candidate += 1
                            End While
                        End Using
                        ' If every ID up to endId is taken, candidate ends at endId + 1 and 0 is
                        ' returned. For example, range 1 to 3 with all three used gives candidate
                        ' 4, so the result is 0.
                        Return If(candidate <= endId, candidate, 0)
                    End Using
                End Using
            Catch ex As SqlException
                ReportError("finding a free Media ID", ex, silentMode)
                Return 0
            End Try
        End Function
#End Region

#Region " Write "
        ''' <summary>Writes the item (adding or replacing it) with the attributes it carries.</summary>
        Public Function WriteItem(item As MediaItem, additionalInfo As MediaItemAdditionalInfoEnum, flags As WriteMediaItemFlags) As Boolean
            Try
                ' An item with no modification time gets the current UTC time. A time already set,
                ' such as the one ImportMediaFileAsync sets, is kept.
                If Not item.LastModifiedDateTime.HasValue Then item.LastModifiedDateTime = Date.UtcNow
                Using connection = Database.GetConnection()
                    ' The deletes, the item insert and the attribute inserts share one
                    ' transaction. If anything throws before Commit, disposing the transaction
                    ' rolls it back, so the old row and its attributes stay in place.
                    Using transaction = connection.BeginTransaction()
                        ' Replacing is done as delete then insert, attributes first. Writing an ID
                        ' that has no row is simply an insert. Attribute rows for every station
                        ' are replaced by those the item now carries.
                        Using command As New SqlCommand("DELETE FROM MediaAttributes WHERE MediaId = @MediaId; DELETE FROM Media WHERE MediaId = @MediaId; " &
                                                        "INSERT INTO Media (MediaId, ItemType, Title, DurationMs, AudioFormat, ExternalReference, MediaLocation, LastModifiedUtc, ItemData) VALUES (@MediaId, @ItemType, @Title, @DurationMs, @AudioFormat, @ExternalReference, @MediaLocation, @LastModifiedUtc, @ItemData)", connection, transaction)
                            command.Parameters.AddWithValue("@MediaId", item.MediaId)
                            command.Parameters.AddWithValue("@ItemType", CInt(item.ItemType))
                            ' Key columns are copied out for querying, while ItemData still holds
                            ' the whole item. A null title or location is stored as "", a missing
                            ' audio format as mp3, and a null external reference as SQL NULL; CObj
                            ' lets If mix a String with DBNull.
                            command.Parameters.AddWithValue("@Title", If(item.Title, ""))
                            ' CLng rounds to the nearest whole millisecond, so 1500.6 ms is stored
                            ' as 1501.
                            command.Parameters.AddWithValue("@DurationMs", CLng(item.TotalLength.TotalMilliseconds))
                            command.Parameters.AddWithValue("@AudioFormat", CInt(If(item.AudioFormat?.FormatType, AudioFormat.FormatTypeEnum.mp3)))
                            command.Parameters.AddWithValue("@ExternalReference", If(CObj(item.ExternalReference), DBNull.Value))
                            command.Parameters.AddWithValue("@MediaLocation", If(item.MediaLocation, ""))
                            command.Parameters.AddWithValue("@LastModifiedUtc", item.LastModifiedDateTime.Value)
                            ' A list's related items are read from their own rows (ReadItem), not kept in its row.
                            Dim data = JObject.FromObject(item)
                            data.Remove(NameOf(MediaItem.RotationItems))
                            command.Parameters.AddWithValue("@ItemData", data.ToString(Formatting.None))
                            command.ExecuteNonQuery()
                        End Using
                        ' An empty Attributes list leaves the item with no attribute rows at all.
                        For Each attribute In item.Attributes
                            Using command As New SqlCommand("INSERT INTO MediaAttributes (MediaId, StationId, AttributeType, AttributeIndex, AttributeNumber) VALUES (@MediaId, @StationId, @AttributeType, @AttributeIndex, @AttributeNumber)", connection, transaction)
                                command.Parameters.AddWithValue("@MediaId", item.MediaId)
                                command.Parameters.AddWithValue("@StationId", attribute.StationId)
                                command.Parameters.AddWithValue("@AttributeType", CInt(attribute.AttributeType))
                                command.Parameters.AddWithValue("@AttributeIndex", attribute.AttributeIndex)
                                command.Parameters.AddWithValue("@AttributeNumber", attribute.AttributeNumber)
                                command.ExecuteNonQuery()
                            End Using
                        Next
                        transaction.Commit()
                    End Using
                End Using
                ' Raised only after the commit, carrying the single ID, so listeners can read the
                ' new row. A failed write raises no event.
                RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(MyriadMediaEventArgsBase.ActionFlags.UpdatedMedia, New List(Of Integer) From {item.MediaId}))
                Return True
            Catch ex As SqlException
                ' Reported with silentMode True, and only the False result tells the caller.
                ' Exceptions other than SqlException leave the method uncaught.
                ReportError($"writing media item {item.MediaId}", ex, True)
                Return False
            End Try
        End Function

        ''' <summary>Sets on the item every value the import settings force; keyPrefix is not used.</summary>
        Public Sub ApplyImportParamsToMediaItem(item As MediaItem, params As ImportMediaFileParams, keyPrefix As String)
            With params.Settings
                ' Each setting left as Nothing, or without a value, keeps the item's own value;
                ' only settings that are set overwrite it. Forced lists are copied into new lists,
                ' so later changes to the settings' lists don't reach the item.
                If .ForceItemTitle IsNot Nothing Then item.Title = .ForceItemTitle
                If .ForceArtistNames IsNot Nothing Then item.ArtistNames = New List(Of String)(.ForceArtistNames)
                ' Replaces only the first artist: [A, B] with C gives [C, B], and an empty list
                ' gives [C]. This runs after ForceArtistNames, so when both are set the forced
                ' list has its first name replaced.
                If .ForceFirstArtistName IsNot Nothing Then
                    If item.ArtistNames.Count = 0 Then item.ArtistNames.Add(.ForceFirstArtistName) Else item.ArtistNames(0) = .ForceFirstArtistName
                End If
                If .ForceAlbumTitle IsNot Nothing Then item.AlbumTitle = .ForceAlbumTitle
                If .ForceItemDescription IsNot Nothing Then item.ItemDescription = .ForceItemDescription
                If .ForceFirstReleaseYear.HasValue Then item.FirstReleaseYear = .ForceFirstReleaseYear.Value
                If .ForceExternalReference IsNot Nothing Then item.ExternalReference = .ForceExternalReference
                If .ForceIntroEnd.HasValue Then item.Intro.End = .ForceIntroEnd.Value
                If .ForceExtro.HasValue Then item.Extro.Start = .ForceExtro.Value
                If .ForceHookStart.HasValue Then item.Hook.Start = .ForceHookStart.Value
                If .ForceHookEnd.HasValue Then item.Hook.End = .ForceHookEnd.Value
                If .ForceIsSweeper.HasValue Then item.IsSweeper = .ForceIsSweeper.Value
                If .ForceStartDateUtc.HasValue Then item.StartDateUtc = .ForceStartDateUtc
                If .ForceEndDateUtc.HasValue Then item.EndDateUtc = .ForceEndDateUtc
                If .ForceISRC IsNot Nothing Then item.ISRC = .ForceISRC
                If .ForceComposer IsNot Nothing Then item.Composer = .ForceComposer
                If .ForcePublisher IsNot Nothing Then item.Publisher = .ForcePublisher
                If .ForceRecordLabel IsNot Nothing Then item.RecordLabel = .ForceRecordLabel
                If .ForceRecordingNumber IsNot Nothing Then item.RecordingNumber = .ForceRecordingNumber
                If .ForceCopyrightTitle IsNot Nothing Then item.CopyrightTitle = .ForceCopyrightTitle
                If .ForceCopyrightCustom2 IsNot Nothing Then item.CopyrightCustom2 = .ForceCopyrightCustom2
                If .ForceSchedulingInhibited.HasValue Then item.SchedulingInhibited = .ForceSchedulingInhibited.Value
                If .ForceItemType.HasValue Then item.ItemType = .ForceItemType.Value
                If .ForceMediaLength IsNot Nothing Then item.MediaLength = .ForceMediaLength
                If .ForceEnding.HasValue Then item.Ending = .ForceEnding.Value
                ' An empty forced list clears the notes, including any read from a .txt file, and
                ' sets HasNotes to False.
                If .ForceNotes IsNot Nothing Then
                    item.Notes = New List(Of MediaNote)(.ForceNotes)
                    item.HasNotes = item.Notes.Count > 0
                End If
                If .ForceAttributes IsNot Nothing Then item.Attributes = New List(Of ItemAttribute)(.ForceAttributes)
                ' Custom fields are merged by key: a forced key overwrites that key and other keys
                ' on the item stay. ForceCustomFields must not be Nothing, because it is looped
                ' over without a check.
                For Each field In .ForceCustomFields
                    item.CustomFields(field.Key) = field.Value
                Next
            End With
        End Sub

        ''' <summary>
        ''' Brings an audio file in as the item mediaId: copies it into the Media folder (unless a
        ''' header-only import) and reads its length, reads notes from a .txt file beside it (unless skipped), applies
        ''' the forced settings and writes the item. overwriteExisting replaces an item already
        ''' there; otherwise that fails the import.
        ''' </summary>
        Public Async Function ImportMediaFileAsync(mediaId As Integer, audioFile As String, params As ImportMediaFileParams, overwriteExisting As Boolean) As Task(Of ImportMediaFileResult)
            ' Success is set only at the end, so every early return carries just a FailureReason.
            Dim result As New ImportMediaFileResult
            If Not Database.IsMediaIdValid(mediaId) Then
                result.FailureReason = $"Media ID {mediaId} is outside 1 to {Database.MaxMediaId}"
                Return result
            End If
            ' Without overwriteExisting, an existing item stops the import. ReadItem runs
            ' silently, and a failed read also gives Nothing, which is treated as if the ID were
            ' free.
            If Not overwriteExisting AndAlso ReadItem(mediaId, True) IsNot Nothing Then
                result.FailureReason = $"Media ID {mediaId} is already used"
                Return result
            End If
            ' The title starts as the file name without its extension ("Song.mp3" becomes "Song").
            ' A forced title replaces it later.
            Dim item As New MediaItem With {.MediaId = mediaId, .ContentType = MediaContentTypesEnum.Audio, .Title = Path.GetFileNameWithoutExtension(If(audioFile, ""))}
            Try
                ' A header-only import skips the file checks, copying, length and notes, so the
                ' item has only its ID, audio content type, the file-name title and the forced
                ' settings.
                If Not params.IsHeaderOnlyImport Then
                    If String.IsNullOrEmpty(audioFile) OrElse Not IO.File.Exists(audioFile) Then
                        result.FailureReason = $"The audio file '{audioFile}' could not be found"
                        Return result
                    End If
                    Dim baseName = GetMediaItemBaseFilename(mediaId, DataLocations.LocationTypeEnum.PrimaryLocation)
                    If baseName = "" Then
                        result.FailureReason = "The Media folder is not set"
                        Return result
                    End If
                    ' The stored file is the ID's base name plus the source's extension in lower
                    ' case, so "X.WAV" is stored with ".wav".
                    item.MediaLocation = baseName & Path.GetExtension(audioFile).ToLowerInvariant
                    Dim format As AudioFormat.FormatTypeEnum
                    ' The extension without its dot is matched against the format names, ignoring
                    ' case. An extension with no matching name leaves AudioFormat unset, which
                    ' WriteItem then stores as mp3.
                    If [Enum].TryParse(Path.GetExtension(audioFile).TrimStart("."c), True, format) Then item.AudioFormat = New AudioFormat With {.FormatType = format}
                    ' The folder is created first so that File.Create can write into it.
                    ' File.Create overwrites any file already at the target.
                    Directory.CreateDirectory(Path.GetDirectoryName(item.MediaLocation))
                    Using source = IO.File.OpenRead(audioFile), target = IO.File.Create(item.MediaLocation)
                        Await source.CopyToAsync(target)
                    End Using
                    ' The length is read from the copy, not the source. A Nothing reply gives a
                    ' length of zero.
                    item.TotalLength = If(Multimedia6.MultimediaMethods.ReadAudioFileLength(item.MediaLocation)?.Result, TimeSpan.Zero)
                    ' Without this flag, the copy keeps the time it was written as its last-write
                    ' time.
                    If (params.Flags And ImportMediaFileParams.ImportFlags.PreserveLastModifiedDate) <> 0 Then IO.File.SetLastWriteTimeUtc(item.MediaLocation, IO.File.GetLastWriteTimeUtc(audioFile))
                    ' Notes come from a .txt file with the same name beside the source ("a.wav"
                    ' gives "a.txt"), and its whole text becomes one note.
                    If Not params.SkipAdjacentMetadataFilesCheck AndAlso IO.File.Exists(Path.ChangeExtension(audioFile, "txt")) Then
                        item.Notes.Add(New MediaNote(IO.File.ReadAllText(Path.ChangeExtension(audioFile, "txt"))))
                        item.HasNotes = True
                    End If
                    item.CheckContentExists()
                End If
                ' Forced settings come after the values taken from the file, so they win,
                ' including the title and ForceNotes replacing the .txt note.
                ApplyImportParamsToMediaItem(item, params, "")
                ' Setting the time here means WriteItem keeps this value rather than filling in
                ' its own.
                item.LastModifiedDateTime = Date.UtcNow
                ' WriteItem removes the old row and attributes first, so with overwriteExisting
                ' the earlier item is replaced entirely rather than merged.
                If Not WriteItem(item, MediaItemAdditionalInfoEnum.All, WriteMediaItemFlags.None) Then
                    result.FailureReason = $"Media item {mediaId} could not be written to the database"
                    Return result
                End If
                result.Success = True
                result.MediaItem = item
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                result.FailureReason = ex.Message
            End Try
            Return result
        End Function

        ''' <summary>Makes the small (100 px) and medium (300 px) thumbnails of the image at its thumbnail locations.</summary>
        Public Sub CreateItemImageThumbnails(image As MediaImage)
            ' A missing location or missing file does nothing, and a target with no location is
            ' skipped.
            If String.IsNullOrEmpty(image.Location) OrElse Not IO.File.Exists(image.Location) Then Return
            Using original = Drawing.Image.FromFile(image.Location)
                For Each target In {(image.SmallThumbnailLocation, 100), (image.MediumThumbnailLocation, 300)}
                    If String.IsNullOrEmpty(target.Item1) Then Continue For
                    ' Scales to fit the longer side while keeping the aspect ratio, and never
                    ' enlarges. A 1200×800 image gives 100×67 (CInt rounds 66.7) and 300×200,
                    ' while an 80×60 image stays 80×60 for both sizes.
                    Dim scale = Math.Min(1.0, target.Item2 / Math.Max(original.Width, original.Height))
                    ' The floor of 1 keeps very thin images valid: 2000×3 scaled by 0.05 gives a
                    ' height of 0.15, which rounds to 0 and is raised to 1. Both thumbnails are
                    ' saved as JPEG.
                    Using thumbnail As New Drawing.Bitmap(original, Math.Max(1, CInt(original.Width * scale)), Math.Max(1, CInt(original.Height * scale)))
                        thumbnail.Save(target.Item1, Drawing.Imaging.ImageFormat.Jpeg)
                    End Using
                Next
            End Using
        End Sub
#End Region
    End Class
End Namespace
