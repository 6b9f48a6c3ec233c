Imports System.Data.SQLite
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.ThirdParty.mAirList

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A check of the mAirList upgrade against the Myriad database: a small mAirList database (one
    ''' item, a second of silence, at the first Media ID of the range) is made in a temporary
    ''' folder, imported, and its item removed again.
    ''' </summary>
    Public Class mAirListTests
        Private ReadOnly _Database As MyriadDatabase
        Private ReadOnly _Progress As ProgressClass
        Private ReadOnly _StartId As Integer
        Private ReadOnly _EndId As Integer
        Private _Folder As String

        Public Sub New(database As MyriadDatabase, progress As ProgressClass, startId As Integer, endId As Integer)
            _Database = database
            _Progress = progress
            _StartId = startId
            _EndId = endId
        End Sub

        ''' <summary>Makes the test's mAirList database and its audio file.</summary>
        Public Sub InitialiseTest()
            _Folder = Path.Combine(Path.GetTempPath(), "mAirListTests", Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(_Folder)
            Dim audioFile = Path.Combine(_Folder, "Test.wav")
            Using writer As New NAudio.Wave.WaveFileWriter(audioFile, New NAudio.Wave.WaveFormat(44100, 16, 2))
                Dim silence(44100 * 4 - 1) As Byte
                writer.Write(silence, 0, silence.Length)
            End Using
            Using connection As New SQLiteConnection($"Data Source={Path.Combine(_Folder, "mAirList.db")}")
                connection.Open()
                Using command = connection.CreateCommand()
                    command.CommandText = "CREATE TABLE items (idx INTEGER PRIMARY KEY, external_id TEXT, title TEXT, artist TEXT, filename TEXT, duration REAL, cue_in REAL, cue_out REAL, ramp_end REAL, fade_out REAL);
                        CREATE TABLE item_attributes (item INTEGER, name TEXT, value TEXT);
                        CREATE TABLE folders (idx INTEGER PRIMARY KEY, name TEXT);
                        CREATE TABLE folder_items (item INTEGER, folder INTEGER);
                        INSERT INTO items (idx, external_id, title, artist, filename, duration, cue_in, cue_out, ramp_end, fade_out) VALUES (@Id, @ExternalId, @Title, @Artist, @File, @Length, 0, @Length, 0, @Length)"
                    command.Parameters.AddWithValue("@Id", _StartId)
                    command.Parameters.AddWithValue("@File", audioFile)
                    command.Parameters.AddWithValue("@ExternalId", "")
                    command.Parameters.AddWithValue("@Title", "mAirList test")
                    command.Parameters.AddWithValue("@Artist", "Test")
                    command.Parameters.AddWithValue("@Length", 1.0)
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>Imports the test database's item by its Media ID; fails when it is not imported.</summary>
        Public Async Function TestImport_03_Async() As Task
            Dim source As New mAirListDatabase(Path.Combine(_Folder, "mAirList.db"), _Database)
            Await source.InitialiseAsync()
            Dim imported = Await source.ImportMediaItemsAsync(_StartId, _EndId, _Progress, mAirListDatabase.ImportModeEnum.ImportMediaIDs, False)
            If imported < 1 Then Throw New InvalidOperationException($"The mAirList item was not imported into Media IDs {_StartId} to {_EndId}.")
        End Function

        ''' <summary>Removes the imported item and the test's files.</summary>
        Public Sub CleanupTest()
            _Database?.Media.DeleteItemAsync(_StartId, Nothing, True).Wait()
            If _Folder IsNot Nothing AndAlso Directory.Exists(_Folder) Then Directory.Delete(_Folder, True)
        End Sub
    End Class
End Namespace
