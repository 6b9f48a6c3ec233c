Imports System.Data.SQLite
Imports System.IO
Imports GaldeLio.MyriadPlayoutLocalSync6
Imports GaldeLio.MyriadSyncCore6

Public Class SyncDatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this field initialiser gives each test its own
    ''' empty temp folder, named with a fresh GUID.
    ''' </summary>
    Private ReadOnly _Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "SyncDatabaseTests" & Guid.NewGuid.ToString("N"))).FullName
    ''' <summary>
    ''' Declared after _Folder because field initialisers run in order, so the folder path is
    ''' already set here.
    ''' </summary>
    Private ReadOnly _Database As New SyncDatabase With {.Filename = Path.Combine(_Folder, SyncDatabase.LOCALSYNC_DB_FILENAME)}

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled SQLite connections keep the database file open; clearing the pools first lets the
        ' folder be deleted.
        SQLiteConnection.ClearAllPools()
        Directory.Delete(_Folder, True)
    End Sub

    <Fact>
    Public Sub ValidateDatabaseCreatesTheTablesOnceAndRecordsTheVersion()
        _Database.ValidateDatabase()
        ' A second call on an existing file must leave the tables as they are, which the table
        ' list below checks.
        _Database.ValidateDatabase()

        Assert.True(File.Exists(_Database.Filename))
        Assert.Equal(6.0, _Database.ReadFloatSetting("SyncDatabase.Version"))
        Using conn = _Database.OpenConnection, cmd As New SQLiteCommand("SELECT [name] FROM sqlite_master WHERE [type] = 'table' ORDER BY [name]", conn)
            Dim tables As New List(Of String)
            Using reader = cmd.ExecuteReader
                While reader.Read
                    tables.Add(reader.GetString(0))
                End While
            End Using
            ' sqlite_sequence is SQLite's own table, made once a table with AUTOINCREMENT exists;
            ' the other three are the sync tables.
            Assert.Equal({"sqlite_sequence", "t_changes", "t_media", "t_settings"}, tables.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAndMediaRowsRoundTrip()
        _Database.ValidateDatabase()

        _Database.LastMyriadDatabaseName = "Myriad"
        ' Writing twice checks that the later value wins.
        _Database.LastMyriadDatabaseName = "MyriadPlayout"
        _Database.WriteIntSetting("Sync.LastSyncedMediaId", 1234)
        ' The same key holds a number and a string at once; each read below gets its own kind
        ' back.
        _Database.WriteStringSetting("Sync.LastSyncedMediaId", "kept beside the number")
        Dim lastSync = New Date(2026, 3, 1, 10, 30, 0, DateTimeKind.Utc)
        _Database.LastSyncDateUtc = lastSync

        Assert.Equal("MyriadPlayout", _Database.LastMyriadDatabaseName)
        Assert.Equal(1234, _Database.ReadIntSetting("Sync.LastSyncedMediaId"))
        Assert.Equal("kept beside the number", _Database.ReadStringSetting("Sync.LastSyncedMediaId"))
        ' Compared in UTC because the stored date may come back in another kind.
        Assert.Equal(lastSync, _Database.LastSyncDateUtc.Value.ToUniversalTime)
        ' An int setting that was never written reads as 0.
        Assert.Equal(0, _Database.ReadIntSetting("Missing.Setting"))

        Using conn = _Database.OpenConnection
            For Each mediaId In {10, 11}
                ' Rows go in by hand with only these columns filled, and GetMediaItemRowCount must
                ' then count both.
                Using cmd As New SQLiteCommand("INSERT INTO [t_media] ([MediaId],[FileType],[FileQuality],[FilePart],[Status],[Priority]) VALUES (@MediaId,0,0,0,@Status,0)", conn)
                    cmd.Parameters.AddWithValue("@MediaId", mediaId)
                    cmd.Parameters.AddWithValue("@Status", ItemSyncStatusEnum.Pending)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Assert.Equal(2, _Database.GetMediaItemRowCount)
    End Sub
End Class
