Imports System.Data.SQLite
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' Reads a PlayIt Live database (SQLite) and imports its track groups and tracks into a Myriad
    ''' database. Tracks and groups are rows of the Objects table, told apart by Type ('Track',
    ''' 'TrackGroup'); a track names its group in TrackGroup.
    ''' </summary>
    Public Class PlayItLiveDatabase
        Public ReadOnly Property DatabasePath As String
        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        ''' <summary>The Category attribute each track group was imported as, by group GUID.</summary>
        Public ReadOnly Property GroupAttributes As New Dictionary(Of String, StationAttribute)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Nothing is read here; each Read or Import call opens its own connection.
        ''' </summary>
        Public Sub New(databasePath As String, myriadDatabase As MyriadDatabase)
            Me.DatabasePath = databasePath
            Me.MyriadDatabase = myriadDatabase
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                ' The file is opened read-only, and FailIfMissing makes a wrong path throw instead
                ' of creating an empty database.
                Return New SQLiteConnectionStringBuilder With {.DataSource = DatabasePath, .ReadOnly = True, .FailIfMissing = True}.ConnectionString
            End Get
        End Property

        Public Async Function ReadTracksAsync() As Task(Of List(Of PlayItLiveTrack))
            Dim tracks As New List(Of PlayItLiveTrack)
            Using connection As New SQLiteConnection(ConnectionString)
                Await connection.OpenAsync()
                ' Tracks are ordered by artist, then title. Tracks matched by no external
                ' reference get free IDs in this order.
                Using command As New SQLiteCommand("SELECT [GUID], [Title], [Artist], [Album], [Year], [Filename], [Duration], [CueIn], [CueOut], [IntroEnd], [SegueStart], [TrackGroup] FROM [Objects] WHERE [Type] = 'Track' ORDER BY [Artist], [Title]", connection)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            tracks.Add(New PlayItLiveTrack With {
                                .GUID = DatabaseMethods.SafeItem(reader, "GUID", ""),
                                .Title = DatabaseMethods.SafeItem(reader, "Title", ""),
                                .Artist = DatabaseMethods.SafeItem(reader, "Artist", ""),
                                .Album = DatabaseMethods.SafeItem(reader, "Album", ""),
                                .Year = DatabaseMethods.SafeItem(reader, "Year", 0),
                                .Filename = DatabaseMethods.SafeItem(reader, "Filename", ""),
                                .Duration = DatabaseMethods.SafeItem(reader, "Duration", 0.0),
                                .CueIn = DatabaseMethods.SafeItem(reader, "CueIn", 0.0),
                                .CueOut = DatabaseMethods.SafeItem(reader, "CueOut", 0.0),
                                .IntroEnd = DatabaseMethods.SafeItem(reader, "IntroEnd", 0.0),
                                .SegueStart = DatabaseMethods.SafeItem(reader, "SegueStart", 0.0),
                                .TrackGroupGUID = DatabaseMethods.SafeItem(reader, "TrackGroup", "")})
                        End While
                    End Using
                End Using
            End Using
            Return tracks
        End Function

        Public Async Function ReadGroupsAsync() As Task(Of List(Of PlayItLiveTrackGroup))
            Dim groups As New List(Of PlayItLiveTrackGroup)
            Using connection As New SQLiteConnection(ConnectionString)
                Await connection.OpenAsync()
                ' Groups are ordered by title, so the Category numbers that
                ' ImportAttributeNamesAsync creates follow alphabetical order.
                Using command As New SQLiteCommand("SELECT [GUID], [Title] FROM [Objects] WHERE [Type] = 'TrackGroup' ORDER BY [Title]", connection)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            groups.Add(New PlayItLiveTrackGroup With {.GUID = DatabaseMethods.SafeItem(reader, "GUID", ""), .Name = DatabaseMethods.SafeItem(reader, "Title", "")})
                        End While
                    End Using
                End Using
            End Using
            Return groups
        End Function

        ''' <summary>The import settings of one track: its details, its timing and its group's Category.</summary>
        Public Function CreateImportParams(track As PlayItLiveTrack) As MyriadMedia.ImportMediaFileParams
            ' A field is left unset when the track has no value for it: a blank artist, a year of
            ' 0, or a time of 0.
            Dim params As New MyriadMedia.ImportMediaFileParams
            With params.Settings
                .ForceItemTitle = track.Title
                If Not String.IsNullOrWhiteSpace(track.Artist) Then .ForceArtistNames = New List(Of String) From {track.Artist}
                .ForceAlbumTitle = track.Album
                If track.Year > 0 Then .ForceFirstReleaseYear = track.Year
                ' The GUID becomes the external reference. On a repeat import, ImportItemAsync
                ' then finds the item made earlier from this track and imports into that ID.
                .ForceExternalReference = track.GUID
                ' Times are in seconds, so an IntroEnd of 12.5 becomes 12.5 s. A value of 0 means
                ' unset and is skipped.
                If track.IntroEnd > 0 Then .ForceIntroEnd = TimeSpan.FromSeconds(track.IntroEnd)
                If track.SegueStart > 0 Then .ForceExtro = TimeSpan.FromSeconds(track.SegueStart)
                .ForceItemType = MediaItemTypes.Song
                ' A cue range is kept only when it is a real span. For example, CueIn 2 and CueOut
                ' 185 give 2 s to 185 s. A CueOut of 0 leaves the length to the import.
                If track.CueOut > track.CueIn Then .ForceMediaLength = New MediaTiming(TimeSpan.FromSeconds(track.CueIn), TimeSpan.FromSeconds(track.CueOut))
                Dim attribute As StationAttribute = Nothing
                ' GroupAttributes is filled only by ImportAttributeNamesAsync. If that has not
                ' run, no Category is added. The lookup ignores case.
                If track.TrackGroupGUID IsNot Nothing AndAlso GroupAttributes.TryGetValue(track.TrackGroupGUID, attribute) Then .AddForceAttribute(attribute)
            End With
            Return params
        End Function

        ''' <summary>
        ''' Makes each track group a Song Category of station 0 (one of the same name is reused) and
        ''' fills GroupAttributes.
        ''' </summary>
        Public Async Function ImportAttributeNamesAsync() As Task
            ' Clearing first means a repeat run keeps no groups that are no longer in the
            ' database.
            GroupAttributes.Clear()
            For Each group In Await ReadGroupsAsync()
                ' The match ignores case, so a group named Hits reuses an existing Category named
                ' HITS.
                Dim attribute = MyriadDatabase.StationsAttributes(0).FirstOrDefault(Function(a) a.ItemType = MediaItemTypes.Song AndAlso a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category AndAlso String.Equals(a.Description, group.Name, StringComparison.OrdinalIgnoreCase))
                If attribute Is Nothing Then
                    ' The number is the highest cached number plus one: existing numbers 1, 2 and
                    ' 5 give 6.
                    Dim number = NextAttributeNumber(MyriadDatabase, MediaItemTypes.Song, AttributeTypeInfo.AttributesTypeEnum.Category)
                    attribute = New StationAttribute(0, MediaItemTypes.Song, AttributeTypeInfo.AttributesTypeEnum.Category, number, group.Name) With {.BackColor = MyriadDatabase.GetAttributeDefaultColor(MediaItemTypes.Song, AttributeTypeInfo.AttributesTypeEnum.Category, number)}
                    ' When the write fails, the group is skipped. Its tracks then import without a
                    ' Category.
                    If Not MyriadDatabase.WriteStationAttribute(attribute, True) Then Continue For
                    ' The cache is refreshed after each write so the next NextAttributeNumber and
                    ' name lookup see this attribute. Without it, two new groups would get the
                    ' same number.
                    Await MyriadDatabase.CacheAllStationAttributesAsync()
                End If
                ' The map is keyed by group GUID, not by name. A repeated GUID keeps the last
                ' group's attribute.
                GroupAttributes(group.GUID) = attribute
            Next
        End Function

        ''' <summary>
        ''' Imports every track (see ThirdPartyImport.ImportItemAsync): the number imported, or -1
        ''' when the database holds no tracks. Cancelled through the progress' token.
        ''' </summary>
        Public Async Function ImportMediaItemsAsync(startId As Integer, endId As Integer, progress As ProgressClass, silentMode As Boolean) As Task(Of Integer)
            Dim tracks = Await ReadTracksAsync()
            ' A return of -1 tells "no tracks at all" apart from 0 tracks imported.
            If tracks.Count = 0 Then Return -1
            progress?.AddAction("Importing PlayIt Live tracks")
            Dim imported = 0
            For index = 0 To tracks.Count - 1
                ' Cancellation is checked before each track. Stopping still reports Success and
                ' returns the count so far.
                If progress IsNot Nothing AndAlso progress.CancellationTokenSource.IsCancellationRequested Then Exit For
                ' A Media ID of 0 lets ImportItemAsync choose the ID: it matches by the GUID
                ' reference, or takes the first free Song ID, then applies the startId..endId
                ' window.
                If Await ImportItemAsync(MyriadDatabase, 0, tracks(index).Filename, CreateImportParams(tracks(index)), startId, endId) Then imported += 1
                ' The division is floating point, so the 3rd of 8 tracks gives 37.5.
                If progress IsNot Nothing Then progress.CurrentActionProgress = 100 * (index + 1) / tracks.Count
            Next
            ' Success is reported whether or not every track imported.
            If progress IsNot Nothing Then progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
            Return imported
        End Function
    End Class
End Namespace
