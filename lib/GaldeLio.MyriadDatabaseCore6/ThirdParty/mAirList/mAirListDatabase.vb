Imports System.Data.SQLite
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6.ThirdParty.mAirList
    ''' <summary>
    ''' Reads an mAirList database (SQLite .mldb) and imports its items into a Myriad database.
    ''' Items are rows of [items] (idx, external_id, title, artist, filename, duration, cue_in,
    ''' cue_out, ramp_end, fade_out; times in seconds); their attributes are rows of
    ''' [item_attributes] (item, name, value) and their folders come from [folders] (idx, name)
    ''' and [folder_items] (folder, item). Mappings say which media field or station attribute
    ''' each attribute or folder goes to.
    ''' </summary>
    Public Class mAirListDatabase
        ''' <summary>
        ''' Only ImportMediaIDs passes a Media ID to ImportItemAsync. The other modes pass 0, so the
        ''' item is matched by external reference or given the first free ID.
        ''' </summary>
        Public Enum ImportModeEnum
            ''' <summary>The mAirList idx becomes the Media ID.</summary>
            ImportMediaIDs
            ''' <summary>The mAirList idx becomes the External Reference.</summary>
            ImportExternalReference
            ''' <summary>The mAirList external ID becomes the External Reference.</summary>
            ImportExternalID
        End Enum

        ''' <summary>The media item's own fields that a mapping can fill, by name.</summary>
        Public Shared ReadOnly StandardFieldNames As String() = {"Album", "Composer", "Publisher", "Record Label", "ISRC", "Year", "Description", "Recording Number", "Copyright Title"}

        Public ReadOnly Property DatabasePath As String
        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        ''' <summary>
        ''' CreateImportParams and ImportAttributeNamesAsync read these mappings. They are typically
        ''' built by GetDefaultMappingCollectionAsync and edited in AttributeMapWindow.
        ''' </summary>
        Public Property Mappings As New AttributeMappingCollection
        ''' <summary>
        ''' Tracks stays Nothing until InitialiseAsync runs. ImportMediaItemsAsync loads it on
        ''' demand.
        ''' </summary>
        Public Property Tracks As List(Of mAirListTrack)

        Public Sub New(databasePath As String, myriadDatabase As MyriadDatabase)
            Me.DatabasePath = databasePath
            Me.MyriadDatabase = myriadDatabase
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                ' The file is opened read-only, and a missing file throws instead of being
                ' created.
                Return New SQLiteConnectionStringBuilder With {.DataSource = DatabasePath, .ReadOnly = True, .FailIfMissing = True}.ConnectionString
            End Get
        End Property

        ''' <summary>Reads all items with their attributes and folders into Tracks.</summary>
        Public Async Function InitialiseAsync() As Task
            ' Tracks are keyed by idx so attribute and folder rows can be joined in memory.
            Dim tracks As New Dictionary(Of Integer, mAirListTrack)
            Using connection As New SQLiteConnection(ConnectionString)
                Await connection.OpenAsync()
                Using command As New SQLiteCommand("SELECT * FROM [items] ORDER BY [idx]", connection)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            Dim track As New mAirListTrack With {
                                .Idx = DatabaseMethods.SafeItem(reader, "idx", 0),
                                .ExternalId = DatabaseMethods.SafeItem(reader, "external_id", ""),
                                .Title = DatabaseMethods.SafeItem(reader, "title", ""),
                                .Artist = DatabaseMethods.SafeItem(reader, "artist", ""),
                                .Filename = DatabaseMethods.SafeItem(reader, "filename", ""),
                                .Duration = DatabaseMethods.SafeItem(reader, "duration", 0.0),
                                .CueIn = DatabaseMethods.SafeItem(reader, "cue_in", 0.0),
                                .CueOut = DatabaseMethods.SafeItem(reader, "cue_out", 0.0),
                                .RampEnd = DatabaseMethods.SafeItem(reader, "ramp_end", 0.0),
                                .FadeOut = DatabaseMethods.SafeItem(reader, "fade_out", 0.0)}
                            ' Assigning by key rather than Add means a repeated idx does not
                            ' throw; the last row wins.
                            tracks(track.Idx) = track
                        End While
                    End Using
                End Using
                ' Rows for items not read above are dropped by the lookup. A name repeated for one
                ' item keeps the last value.
                Using command As New SQLiteCommand("SELECT [item], [name], [value] FROM [item_attributes]", connection)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            Dim track As mAirListTrack = Nothing
                            If tracks.TryGetValue(DatabaseMethods.SafeItem(reader, "item", 0), track) Then track.Attributes(DatabaseMethods.SafeItem(reader, "name", "")) = DatabaseMethods.SafeItem(reader, "value", "")
                        End While
                    End Using
                End Using
                ' The inner join skips folder_items rows whose folder is missing. An item in
                ' several folders gets each folder name.
                Using command As New SQLiteCommand("SELECT fi.[item], f.[name] FROM [folder_items] fi INNER JOIN [folders] f ON f.[idx] = fi.[folder]", connection)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            Dim track As mAirListTrack = Nothing
                            If tracks.TryGetValue(DatabaseMethods.SafeItem(reader, "item", 0), track) Then track.Folders.Add(DatabaseMethods.SafeItem(reader, "name", ""))
                        End While
                    End Using
                End Using
            End Using
            ' Tracks is replaced only after all three queries succeed.
            Me.Tracks = tracks.Values.ToList
        End Function

        ''' <summary>The attribute names used by items, and with includeFolders the folder names.</summary>
        Public Function ReadAttributeNamesAsync(parentWindow As Windows.Window, includeFolders As Boolean) As Task(Of List(Of mAirListAttribute))
            ' Returns the same source list that GetDefaultMappingCollectionAsync builds its
            ' mappings from.
            Return ReadSourceNamesAsync(includeFolders)
        End Function

        Private Async Function ReadSourceNamesAsync(includeFolders As Boolean) As Task(Of List(Of mAirListAttribute))
            Dim result As New List(Of mAirListAttribute)
            Using connection As New SQLiteConnection(ConnectionString)
                Await connection.OpenAsync()
                ' DISTINCT gives each attribute name once across all items. Folder names follow
                ' without DISTINCT, so a name used as both an attribute and a folder appears
                ' twice, once with IsFolder.
                Using command As New SQLiteCommand("SELECT DISTINCT [name] FROM [item_attributes] ORDER BY [name]", connection)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            result.Add(New mAirListAttribute With {.Name = DatabaseMethods.SafeItem(reader, "name", "")})
                        End While
                    End Using
                End Using
                If includeFolders Then
                    Using command As New SQLiteCommand("SELECT [name] FROM [folders] ORDER BY [name]", connection)
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                result.Add(New mAirListAttribute With {.Name = DatabaseMethods.SafeItem(reader, "name", ""), .IsFolder = True})
                            End While
                        End Using
                    End Using
                End If
            End Using
            Return result
        End Function

        ''' <summary>
        ''' A mapping for each attribute (and folder): to the media field of the same name, else to
        ''' the station attribute of the same description, else to nothing.
        ''' </summary>
        Public Async Function GetDefaultMappingCollectionAsync(database As MyriadDatabase, customFields As List(Of MediaCustomFieldType), includeFolders As Boolean) As Task(Of AttributeMappingCollection)
            Dim collection As New AttributeMappingCollection
            collection.MediaFields.AddRange(StandardFieldNames.Select(Function(name, index) New MediaCustomFieldType With {.Id = -1 - index, .Name = name}))
            If customFields IsNot Nothing Then collection.MediaFields.AddRange(customFields)
            ' Only station 0's attributes are offered as targets.
            If database IsNot Nothing Then collection.MediaAttributes.AddRange(database.StationsAttributes(0))
            For Each source In Await ReadSourceNamesAsync(includeFolders)
                Dim mapping As New AttributeMapping With {.Source = source}
                ' The first name match wins, ignoring case. Standard fields come first, so a
                ' custom field named like a standard one is not chosen here.
                Dim field = collection.MediaFields.FirstOrDefault(Function(f) String.Equals(f.Name, source.Name, StringComparison.OrdinalIgnoreCase))
                Dim attribute = collection.MediaAttributes.FirstOrDefault(Function(a) String.Equals(a.Description, source.Name, StringComparison.OrdinalIgnoreCase))
                ' Folders never map to fields, because CreateImportParams skips folder sources for
                ' field mappings. A folder named Album can still match a station attribute of that
                ' description.
                If field IsNot Nothing AndAlso Not source.IsFolder Then
                    mapping.Destination.DestinationType = DestinationAttribute.DestinationTypeEnum.Field
                    mapping.Destination.MediaField = field
                ElseIf attribute IsNot Nothing Then
                    mapping.Destination.DestinationType = DestinationAttribute.DestinationTypeEnum.Attribute
                    mapping.Destination.MediaAttribute = attribute
                End If
                collection.Mappings.Add(mapping)
            Next
            Return collection
        End Function

        ''' <summary>
        ''' True when every mapping has the destination its type needs and no field is filled
        ''' twice. With markMappings each mapping's ValidationMessage is set; with showMessage the
        ''' first problem is shown to the user.
        ''' </summary>
        Public Function ValidateMappingsAsync(mappings As AttributeMappingCollection, markMappings As Boolean, showMessage As Boolean) As Task(Of Boolean)
            Dim firstProblem As String = Nothing
            ' Field names are compared ignoring case. Two mappings to Album both reach Add; the
            ' first passes and the second gets the duplicate message.
            Dim usedFields As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each mapping In mappings.Mappings
                Dim problem As String = Nothing
                ' A mapping of type None always passes, and several mappings may share one
                ' attribute.
                Select Case mapping.Destination.DestinationType
                    Case DestinationAttribute.DestinationTypeEnum.Field
                        If mapping.Destination.MediaField Is Nothing Then
                            problem = $"'{mapping.Source.Name}' has no media field selected"
                        ElseIf Not usedFields.Add(mapping.Destination.MediaField.Name) Then
                            problem = $"The media field '{mapping.Destination.MediaField.Name}' is mapped more than once"
                        End If
                    Case DestinationAttribute.DestinationTypeEnum.Attribute
                        If mapping.Destination.MediaAttribute Is Nothing Then problem = $"'{mapping.Source.Name}' has no attribute selected"
                End Select
                ' This is set even when there is no problem, which clears an earlier message.
                If markMappings Then mapping.ValidationMessage = problem
                ' Only the first problem in mapping order is kept for the message box.
                If firstProblem Is Nothing Then firstProblem = problem
            Next
            If firstProblem IsNot Nothing AndAlso showMessage Then ReportError(firstProblem, Nothing)
            ' The checks run synchronously. The result is wrapped in a finished task to fit the
            ' window's async callback.
            Return Task.FromResult(firstProblem Is Nothing)
        End Function

        ''' <summary>The import settings of one item, by import mode and the Mappings.</summary>
        Public Function CreateImportParams(track As mAirListTrack, importMode As ImportModeEnum, headersOnly As Boolean) As MyriadMedia.ImportMediaFileParams
            Dim params As New MyriadMedia.ImportMediaFileParams With {.IsHeaderOnlyImport = headersOnly}
            With params.Settings
                .ForceItemTitle = track.Title
                If Not String.IsNullOrWhiteSpace(track.Artist) Then .ForceArtistNames = New List(Of String) From {track.Artist}
                ' ImportMediaIDs sets no external reference, because idx is used as the ID
                ' instead. ImportExternalReference turns idx 42 into the reference "42", written
                ' in invariant culture.
                Select Case importMode
                    Case ImportModeEnum.ImportExternalReference
                        .ForceExternalReference = track.Idx.ToInvariantString
                    Case ImportModeEnum.ImportExternalID
                        ' A blank external ID leaves the reference unset, so ImportItemAsync takes
                        ' the first free ID.
                        If Not String.IsNullOrWhiteSpace(track.ExternalId) Then .ForceExternalReference = track.ExternalId
                End Select
                .ForceItemType = MediaItemTypes.Song
                If track.CueOut > track.CueIn Then .ForceMediaLength = New MediaTiming(TimeSpan.FromSeconds(track.CueIn), TimeSpan.FromSeconds(track.CueOut))
                ' A folder source adds the attribute when the item is in a folder of that name. An
                ' attribute source adds it when its value is not blank, "0" or false in any case.
                ' For example, yes adds it and False does not.
                For Each mapping In Mappings.Mappings.Where(Function(m) m.Destination.DestinationType = DestinationAttribute.DestinationTypeEnum.Attribute AndAlso m.Destination.MediaAttribute IsNot Nothing)
                    Dim value As String = Nothing
                    Dim carries = If(mapping.Source.IsFolder, track.Folders.Contains(mapping.Source.Name, StringComparer.OrdinalIgnoreCase),
                                     track.Attributes.TryGetValue(mapping.Source.Name, value) AndAlso Not String.IsNullOrWhiteSpace(value) AndAlso value <> "0" AndAlso Not value.Equals("false", StringComparison.OrdinalIgnoreCase))
                    If carries Then .AddForceAttribute(mapping.Destination.MediaAttribute)
                Next
                ' ramp_end and fade_out are kept only when they lie after cue_in. With cue_in 1.5
                ' and ramp_end 10, the intro end is 10 s; a ramp_end of 0 is skipped.
                If track.RampEnd > track.CueIn Then .ForceIntroEnd = TimeSpan.FromSeconds(track.RampEnd)
                If track.FadeOut > track.CueIn Then .ForceExtro = TimeSpan.FromSeconds(track.FadeOut)
                For Each mapping In Mappings.Mappings.Where(Function(m) m.Destination.DestinationType = DestinationAttribute.DestinationTypeEnum.Field AndAlso m.Destination.MediaField IsNot Nothing)
                    Dim value As String = Nothing
                    ' Fields take only attribute sources with a non-blank value; folders and
                    ' missing values are skipped.
                    If mapping.Source.IsFolder OrElse Not track.Attributes.TryGetValue(mapping.Source.Name, value) OrElse String.IsNullOrWhiteSpace(value) Then Continue For
                    ' Standard fields are matched by exact name. Any other field is written to the
                    ' custom fields under its Id.
                    Select Case mapping.Destination.MediaField.Name
                        Case "Album" : .ForceAlbumTitle = value
                        Case "Composer" : .ForceComposer = value
                        Case "Publisher" : .ForcePublisher = value
                        Case "Record Label" : .ForceRecordLabel = value
                        Case "ISRC" : .ForceISRC = value
                        ' Val reads a leading number, so "1987" gives 1987 while "unknown" gives 0
                        ' and leaves the year unset.
                        Case "Year" : If Val(value) > 0 Then .ForceFirstReleaseYear = CInt(Val(value))
                        Case "Description" : .ForceItemDescription = value
                        Case "Recording Number" : .ForceRecordingNumber = value
                        Case "Copyright Title" : .ForceCopyrightTitle = value
                        Case Else : .ForceCustomFields(mapping.Destination.MediaField.Id) = value
                    End Select
                Next
            End With
            Return params
        End Function

        ''' <summary>Writes the mapped destination attributes that the database lacks.</summary>
        Public Async Function ImportAttributeNamesAsync() As Task
            ' This cache snapshot is taken once and is not refreshed while the loop writes.
            Dim existing = MyriadDatabase.StationsAttributes(0)
            For Each attribute In Mappings.Mappings.Select(Function(m) m.Destination.MediaAttribute).Where(Function(a) a IsNot Nothing).Distinct
                ' Attributes are matched by item type, kind and number, not by description. An
                ' attribute picked from the database's own list already exists and is not written
                ' again.
                If Not existing.Any(Function(a) a.ItemType = attribute.ItemType AndAlso a.AttributeType = attribute.AttributeType AndAlso a.AttributeNumber = attribute.AttributeNumber) Then MyriadDatabase.WriteStationAttribute(attribute, True)
            Next
            ' The cache is refreshed once, after all writes, so later lookups see the new
            ' attributes.
            Await MyriadDatabase.CacheAllStationAttributesAsync()
        End Function

        ''' <summary>
        ''' Imports every item read by InitialiseAsync, its Media ID by the import mode: the number
        ''' imported, or -1 when there are no items.
        ''' </summary>
        Public Async Function ImportMediaItemsAsync(startId As Integer, endId As Integer, progress As ProgressClass, importMode As ImportModeEnum, headersOnly As Boolean) As Task(Of Integer)
            ' Tracks already loaded are reused. InitialiseAsync is called only when nothing has
            ' been read yet.
            If Tracks Is Nothing Then Await InitialiseAsync()
            If Tracks.Count = 0 Then Return -1
            progress?.AddAction("Importing mAirList items")
            Dim imported = 0
            For index = 0 To Tracks.Count - 1
                If progress IsNot Nothing AndAlso progress.CancellationTokenSource.IsCancellationRequested Then Exit For
                Dim track = Tracks(index)
                ' In ImportMediaIDs mode, idx 120 is imported as Media ID 120 if it lies in the
                ' startId..endId window. An idx of 0 or below falls back to the reference or
                ' first-free lookup.
                Dim mediaId = If(importMode = ImportModeEnum.ImportMediaIDs, track.Idx, 0)
                If Await ImportItemAsync(MyriadDatabase, mediaId, track.Filename, CreateImportParams(track, importMode, headersOnly), startId, endId) Then imported += 1
                ' The division is floating point, so the 3rd of 8 items gives 37.5.
                If progress IsNot Nothing Then progress.CurrentActionProgress = 100 * (index + 1) / Tracks.Count
            Next
            ' Success is reported even after cancellation or failed items. The return value
            ' carries the count imported.
            If progress IsNot Nothing Then progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
            Return imported
        End Function
    End Class
End Namespace
