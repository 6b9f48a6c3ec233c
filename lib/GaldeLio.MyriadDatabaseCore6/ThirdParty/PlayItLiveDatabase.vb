Imports System.Data.SQLite

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' Reads a PlayIt Live database (SQLite) and imports its track groups and tracks into a Myriad
    ''' database. Tracks and groups are rows of the Objects table, told apart by Type ('Track',
    ''' 'TrackGroup'); a track names its group in TrackGroup.
    ''' </summary>
    Public Class PlayItLiveDatabase
        Public ReadOnly Property DatabasePath As String
        Public ReadOnly Property MyriadDatabase As MyriadDatabase

        Public Sub New(databasePath As String, myriadDatabase As MyriadDatabase)
            Me.DatabasePath = databasePath
            Me.MyriadDatabase = myriadDatabase
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                Return New SQLiteConnectionStringBuilder With {.DataSource = DatabasePath, .ReadOnly = True, .FailIfMissing = True}.ConnectionString
            End Get
        End Property

        Public Async Function ReadTracksAsync() As Task(Of List(Of PlayItLiveTrack))
            Dim tracks As New List(Of PlayItLiveTrack)
            Using connection As New SQLiteConnection(ConnectionString)
                Await connection.OpenAsync()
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
            Dim params As New MyriadMedia.ImportMediaFileParams
            With params.Settings
                .ForceItemTitle = track.Title
                If Not String.IsNullOrWhiteSpace(track.Artist) Then .ForceArtistNames = New List(Of String) From {track.Artist}
                .ForceAlbumTitle = track.Album
                If track.Year > 0 Then .ForceFirstReleaseYear = track.Year
                .ForceExternalReference = track.GUID
                If track.IntroEnd > 0 Then .ForceIntroEnd = TimeSpan.FromSeconds(track.IntroEnd)
                If track.SegueStart > 0 Then .ForceExtro = TimeSpan.FromSeconds(track.SegueStart)
            End With
            Return params
        End Function
    End Class
End Namespace
