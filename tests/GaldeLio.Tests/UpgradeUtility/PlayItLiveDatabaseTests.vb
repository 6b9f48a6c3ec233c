Imports System.Data.SQLite
Imports System.IO
Imports GaldeLio.MyriadDatabaseCore6

''' <summary>
''' Builds a SQLite file in the shape PlayItLiveDatabase reads and checks its groups, tracks and
''' import settings.
''' </summary>
Public Class PlayItLiveDatabaseTests

    Private Shared Function MakeDatabase() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), $"playitlive-{Guid.NewGuid:N}.db")
        Using connection As New SQLiteConnection($"Data Source={path}")
            connection.Open()
            Using command = connection.CreateCommand()
                ' Groups and tracks share one Objects table and are told apart by Type; a track's
                ' TrackGroup holds its group's GUID. Times are REAL seconds. Track t2 sets only
                ' GUID, Type and Title, so its other columns are NULL.
                command.CommandText = "CREATE TABLE Objects (GUID TEXT, Type TEXT, Title TEXT, Artist TEXT, Album TEXT, Year INTEGER, Filename TEXT, Duration REAL, CueIn REAL, CueOut REAL, IntroEnd REAL, SegueStart REAL, TrackGroup TEXT);
                    INSERT INTO Objects (GUID, Type, Title) VALUES ('g1', 'TrackGroup', 'Oldies');
                    INSERT INTO Objects VALUES ('t1', 'Track', 'Song One', 'Band', 'First Album', 1984, 'C:\Music\one.mp3', 200.5, 1.5, 199, 12.25, 190, 'g1');
                    INSERT INTO Objects (GUID, Type, Title) VALUES ('t2', 'Track', 'Bare');"
                command.ExecuteNonQuery()
            End Using
        End Using
        Return path
    End Function

    <Fact>
    Public Async Function TracksAndGroupsReadIntoImportParameters() As Task
        Dim path = MakeDatabase()
        Try
            Dim database As New PlayItLiveDatabase(path, Nothing)
            ' Only rows of Type TrackGroup are expected as groups.
            Dim groups = Await database.ReadGroupsAsync()
            Assert.Equal({"Oldies"}, groups.Select(Function(g) g.Name).ToArray)

            Dim tracks = Await database.ReadTracksAsync()
            Assert.Equal(2, tracks.Count)
            Dim full = tracks.Single(Function(t) t.GUID = "t1")
            Assert.Equal("g1", full.TrackGroupGUID)
            Assert.Equal("C:\Music\one.mp3", full.Filename)

            With database.CreateImportParams(full).Settings
                Assert.Equal("Song One", .ForceItemTitle)
                Assert.Equal({"Band"}, .ForceArtistNames.ToArray)
                Assert.Equal("First Album", .ForceAlbumTitle)
                Assert.Equal(1984, .ForceFirstReleaseYear.Value)
                ' The track GUID becomes the external reference.
                Assert.Equal("t1", .ForceExternalReference)
                ' IntroEnd 12.25 s maps to ForceIntroEnd, and SegueStart 190 s (not CueOut) maps
                ' to ForceExtro.
                Assert.Equal(TimeSpan.FromSeconds(12.25), .ForceIntroEnd)
                Assert.Equal(TimeSpan.FromSeconds(190), .ForceExtro)
            End With
            ' NULL artist, year and intro are expected to give Nothing rather than defaults.
            With database.CreateImportParams(tracks.Single(Function(t) t.GUID = "t2")).Settings
                Assert.Null(.ForceArtistNames)
                Assert.Null(.ForceFirstReleaseYear)
                Assert.Null(.ForceIntroEnd)
            End With
        Finally
            ' Pooled SQLite connections keep the file open, so they are cleared before the delete.
            SQLiteConnection.ClearAllPools()
            File.Delete(path)
        End Try
    End Function
End Class
