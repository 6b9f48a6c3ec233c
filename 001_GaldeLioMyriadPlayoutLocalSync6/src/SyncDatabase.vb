' Keeps a local SQLite file holding three tables: typed name/value settings, media rows that are
' only counted here, and change records scoped by sync provider. Every operation opens its own
' connection through OpenConnection or OpenConnectionAsync, runs one or two commands and disposes
' it, so no connection state is shared between calls. ValidateDatabase runs embedded SQL scripts
' to create tables and upgrade the schema according to a version number stored in the settings
' table, so it needs to run before the other methods find their tables. Apart from
' ValidateDatabase and the connection openers, the methods swallow exceptions and return an empty
' string, 0 or Nothing instead.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadSyncCore6
Imports System.Data.Common
Imports System.Data.SQLite

<DebuggerDisplay("{Filename}")>
Public Class SyncDatabase

    ''' <summary>
    ''' Target schema version, stored as a Double under "SyncDatabase.Version" and compared
    ''' numerically, so steps like 5.1 and 5.2 sit between whole versions.
    ''' </summary>
    Const DB_VERSION As Double = 6.0


    Public Const PLAYOUTBACKUP_DB_FILENAME As String = "MyriadPlayoutBackup.sqlite"
    Public Const LOCALSYNC_DB_FILENAME As String = "MyriadLocalSync.sqlite"

    Public Property Filename As String

#Region "Connection and initialisation"

    Public ReadOnly Property ConnectionString As String
        Get
            ' BinaryGUID=False makes System.Data.SQLite store GUIDs as text instead of binary
            ' blobs.
            Return $"Data Source={Filename}; BinaryGUID=False"
        End Get
    End Property

    Public Function OpenConnection() As SQLiteConnection
        Dim conn As New SQLiteConnection(ConnectionString)
        Try
            conn.Open()
            ' In-memory journal mode applies per connection, so it is set on each new connection
            ' instead of once for the file.
            SetJournalMode(conn, SQLiteJournalModeEnum.Memory)
        Catch
            conn.Dispose()
            Throw
        End Try
        Return conn
    End Function

    ''' <summary>
    ''' Does nothing when conn is Nothing.
    ''' </summary>
    Public Sub SetJournalMode(conn As SQLiteConnection, mode As SQLiteJournalModeEnum)
        If conn IsNot Nothing Then
            Using cmd As New SQLiteCommand($"PRAGMA journal_mode={mode.EnumDescription}", conn)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

#End Region

#Region "Global settings"

    ''' <summary>
    ''' Stored as text in the StringValue column; a missing, empty or unparseable value, or any read
    ''' error, yields Nothing.
    ''' </summary>
    Public Property LastSyncDateUtc As Date?
        Get
            Try
                Dim strValue as String = ReadStringSetting("Sync.LastSyncDateUtc")
                Dim value as Date = Nothing
                ' Both TryParse and the setter's ToString use the current culture, so the value
                ' round-trips only under the same culture, and the default format drops fractions
                ' of a second.
                If Date.TryParse(strValue, value) Then
                    ' SpecifyKind only relabels the parsed value as UTC without shifting it, which
                    ' is correct because the setter already converted it.
                    Return Date.SpecifyKind(value, DateTimeKind.Utc)
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As Date?)
            ' Clearing writes an empty string, which TryParse rejects, so the getter then returns
            ' Nothing.
            If Not value.HasValue Then
                WriteStringSetting("Sync.LastSyncDateUtc", "")
            Else
                ' ToUniversalTime treats Local and Unspecified values as local time and leaves Utc
                ' values unchanged.
                value = value.Value.ToUniversalTime()
                WriteStringSetting("Sync.LastSyncDateUtc", value.ToString())
            End If
        End Set
    End Property

    Public Property LastMyriadDatabaseName As String
        Get
            Return ReadStringSetting("MyriadDatabase.LastOpened")
        End Get
        Set(value As String)
            WriteStringSetting("MyriadDatabase.LastOpened", value)
        End Set
    End Property

    ''' <summary>
    ''' Any exception propagates from here. A fresh file has no stored version, so ReadFloatSetting
    ''' returns 0.0 and every script is queued. For example, a stored version of 5.1 skips the index
    ''' scripts but adds the changes-table scripts and the removal script.
    ''' </summary>
    Public Sub ValidateDatabase()
        Using conn As SQLiteConnection = OpenConnection()
            ' Reads through its own separate connection, not conn.
            Dim version As Double = ReadFloatSetting("SyncDatabase.Version")
            'Run the appropriate 
            Dim extScripts As New List(Of String)
            ' These two scripts run on every call whatever the version, so running them against
            ' existing tables has to succeed or the whole call throws.
            extScripts.Add("t_media.txt")
            extScripts.Add("t_settings.txt")
            If version < DB_VERSION Then
                If version < 5.1 Then
                    extScripts.Add("MediaIndexes.txt")
                    extScripts.Add("SettingsIndexes.txt")
                End If
                If version < 5.2 Then
                    extScripts.Add("t_changes.txt")
                    extScripts.Add("ChangesIndexes.txt")
                End If
                If version < 6.0
                    extScripts.Add("RemoveOneDriveAndDropbox.txt")
                End If
            End If

            For Each scriptFilename In extScripts
                ' Scripts are embedded resources under the assembly's namespace prefix; if a name
                ' is not found, GetManifestResourceStream returns Nothing and the StreamReader
                ' constructor throws.
                Dim resourceName As String = $"GaldeLio.MyriadPlayoutLocalSync6.{scriptFilename}"

                Using resourceStream As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
                    Dim extScript As String = ""
                    'Read the whole external statement
                    Using sr As New IO.StreamReader(resourceStream)
                        extScript = sr.ReadToEnd()
                    End Using

                    ' Empty scripts are skipped; a non-empty one runs as a single command, and
                    ' System.Data.SQLite executes every statement in that text.
                    If extScript > "" Then
                        Using cmd As New SQLiteCommand(extScript, conn)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                End Using
            Next

            ' The new version is recorded only after every script has succeeded, so a failure
            ' part-way leaves the old version and the next call runs the scripts again.
            If version < DB_VERSION Then
                WriteFloatSetting("SyncDatabase.Version", DB_VERSION)
            End If

        End Using

    End Sub

    ''' <summary>
    ''' A missing row makes ExecuteScalar return Nothing, so the result is Nothing; any error
    ''' returns the empty string.
    ''' </summary>
    Public Function ReadStringSetting(name As String) As String
        Dim res As String = ""

        Try
            Using conn As SQLiteConnection = OpenConnection()
                Using cmd As New SQLiteCommand("SELECT [StringValue] FROM [t_settings] WHERE [Name] = @Name", conn)
                    cmd.Parameters.AddWithValue("@Name", name)

                    res = CType(cmd.ExecuteScalar(), String)
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return res
    End Function

    ''' <summary>
    ''' A NULL column, and any swallowed error, both give 0, so a stored zero cannot be told apart
    ''' from a failure.
    ''' </summary>
    Public Function ReadIntSetting(name As String) As Integer
        Dim res As Integer = 0
        Try
            Using conn As SQLiteConnection = OpenConnection()
                Using cmd As New SQLiteCommand("SELECT [IntValue] FROM [t_settings] WHERE [Name] = @Name", conn)
                    cmd.Parameters.AddWithValue("@Name", name)
                    Dim value As Object = cmd.ExecuteScalar()
                    If value Is DBNull.Value Then
                        res = 0
                    Else
                        ' Val returns a Double, which is converted to Integer on assignment.
                        res = Val(value)
                    End If
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returning 0.0 for a missing row is what makes ValidateDatabase treat an unversioned file as
    ''' needing every script.
    ''' </summary>
    Public Function ReadFloatSetting(name As String) As Double
        Dim res As Double = 0.0
        Try
            Using conn As SQLiteConnection = OpenConnection()
                Using cmd As New SQLiteCommand("SELECT [FloatValue] FROM [t_settings] WHERE [Name] = @Name", conn)
                    cmd.Parameters.AddWithValue("@Name", name)
                    Dim value As Object = cmd.ExecuteScalar()
                    If value Is DBNull.Value Then
                        res = 0#
                    Else
                        res = Val(value)
                    End If
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Upsert in two steps: update the row for this name and, if none matched, insert one. Each
    ''' typed writer touches only its own column, so one name can hold string, int and float values
    ''' side by side.
    ''' </summary>
    Public Sub WriteStringSetting(name As String, value As String)
        Try
            Using conn As SQLiteConnection = OpenConnection()
                Dim updateFailed As Boolean

                Using cmd As New SQLiteCommand("UPDATE [t_settings] SET [StringValue] = @Value WHERE [Name] = @Name", conn)
                    cmd.Parameters.AddWithValue("@Name", name)
                    cmd.Parameters.AddWithValue("@Value", value)
                    ' ExecuteNonQuery returns the number of rows changed; zero means no row has
                    ' this name yet.
                    updateFailed = (Val(cmd.ExecuteNonQuery()) = 0)

                End Using

                If updateFailed Then
                    ' The inserted row sets only Name and StringValue; the other value columns
                    ' take the table's defaults.
                    Using insCmd As New SQLiteCommand("INSERT INTO [t_settings] ([Name],[StringValue]) VALUES (@Name, @Value)", conn)
                        insCmd.Parameters.AddWithValue("@Name", name)
                        insCmd.Parameters.AddWithValue("@Value", value)
                        insCmd.ExecuteNonQuery()
                    End Using
                End If

            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same update-then-insert pattern as WriteStringSetting, targeting the IntValue column.
    ''' </summary>
    Public Sub WriteIntSetting(name As String, value As Integer)
        Try

            Using conn As SQLiteConnection = OpenConnection()
                Dim updateFailed As Boolean

                Using cmd As New SQLiteCommand("UPDATE [t_settings] SET [IntValue] = @Value WHERE [Name] = @Name", conn)
                    cmd.Parameters.AddWithValue("@Name", name)
                    cmd.Parameters.AddWithValue("@Value", value)
                    updateFailed = (Val(cmd.ExecuteNonQuery()) = 0)

                End Using

                If updateFailed Then
                    Using insCmd As New SQLiteCommand("INSERT INTO [t_settings] ([Name],[IntValue]) VALUES (@Name, @Value)", conn)
                        insCmd.Parameters.AddWithValue("@Name", name)
                        insCmd.Parameters.AddWithValue("@Value", value)
                        insCmd.ExecuteNonQuery()
                    End Using
                End If

            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same update-then-insert pattern, targeting FloatValue; ValidateDatabase uses it to record
    ''' the schema version.
    ''' </summary>
    Public Sub WriteFloatSetting(name As String, value As Double)
        Try

            Using conn As SQLiteConnection = OpenConnection()
                Dim updateFailed As Boolean

                Using cmd As New SQLiteCommand("UPDATE [t_settings] SET [FloatValue] = @Value WHERE [Name] = @Name", conn)
                    cmd.Parameters.AddWithValue("@Name", name)
                    cmd.Parameters.AddWithValue("@Value", value)
                    updateFailed = (Val(cmd.ExecuteNonQuery()) = 0)

                End Using

                If updateFailed Then
                    Using insCmd As New SQLiteCommand("INSERT INTO [t_settings] ([Name],[FloatValue]) VALUES (@Name, @Value)", conn)
                        insCmd.Parameters.AddWithValue("@Name", name)
                        insCmd.Parameters.AddWithValue("@Value", value)
                        insCmd.ExecuteNonQuery()
                    End Using
                End If

            End Using
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Media and Changes tables"

    ''' <summary>
    ''' COUNT(ID) counts rows whose ID is not NULL; any error, including a missing table, gives 0.
    ''' </summary>
    Public Function GetMediaItemRowCount() As Integer
        Dim count As Integer = 0
        Try
            Using conn As SQLiteConnection = OpenConnection()
                Using cmd As New SQLiteCommand("SELECT COUNT(ID) FROM [t_media]", conn)
                    count = Val(cmd.ExecuteScalar())
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return count
    End Function

#End Region

#Region "Async Functions (in progress!)"

    Public Async Function OpenConnectionAsync() As Task(Of SQLiteConnection)
        Dim conn = New SQLiteConnection(ConnectionString)
        Try
            Await DirectCast(conn, DbConnection).OpenAsync
            SetJournalMode(conn, SQLiteJournalModeEnum.Memory)
        Catch
            conn.Dispose()
            Throw
        End Try
        Return conn
    End Function

    ''' <summary>
    ''' Provider types are stored as their integer values; returns the empty string when no row
    ''' matches or any error occurs.
    ''' </summary>
    Public Async Function ReadFilenameFromChangesByIdAsync(id As String, providerType As SyncProvidersEnum) As Task(Of String)
        Dim res As String = ""
        Try
            Using conn As SQLiteConnection = Await OpenConnectionAsync()

                Using cmd = New SQLiteCommand("SELECT [Filename] FROM t_changes WHERE ProviderType = @providerType AND [ID] = @ID", conn)
                    cmd.Parameters.AddWithValue("@providerType", CInt(providerType))
                    cmd.Parameters.AddWithValue("@ID", id)
                    Using rdr = Await cmd.ExecuteReaderAsync()
                        If Await rdr.ReadAsync Then
                            ' Concatenating with "" turns a DBNull Filename into an empty string.
                            res = rdr("Filename") & ""
                        End If

                    End Using

                End Using

            End Using
        Catch ex As Exception

        End Try

        Return res
    End Function

    ''' <summary>
    ''' Rows are matched on Filename and provider; an existing row gets its ID replaced, otherwise a
    ''' new row is inserted.
    ''' </summary>
    Public Async Function UpsertIntoChangesAsync(id As String, filename As String, providerType As SyncProvidersEnum) As Task
        Try
            Using conn As SQLiteConnection = Await OpenConnectionAsync()
                Using cmd As New SQLiteCommand("UPDATE t_changes SET [ID] = @ID WHERE [Filename] = @Filename AND ProviderType = @providerType", conn)
                    cmd.Parameters.AddWithValue("@providerType", CInt(providerType))
                    cmd.Parameters.AddWithValue("@Filename", filename)
                    cmd.Parameters.AddWithValue("@ID", id)
                    Dim affected As Integer = Await cmd.ExecuteNonQueryAsync()
                    If (affected = 0) Then
                        ' The same command object is reused, so the three parameters bound above
                        ' stay attached and supply the INSERT values.
                        cmd.CommandText = "INSERT INTO [t_changes] ([ID],[Filename],[ProviderType]) VALUES (@ID, @Filename, @providerType)"
                        Await cmd.ExecuteNonQueryAsync()
                    End If
                End Using

            End Using
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Removes every change row with this filename for the given provider; no match is not an
    ''' error.
    ''' </summary>
    Public Async Function DeleteFromChangesByFilenameAsync(filename As String, providerType As SyncProvidersEnum) As Task
        Try
            Using conn As SQLiteConnection = Await OpenConnectionAsync()
                Using cmd As New SQLiteCommand("DELETE FROM t_changes WHERE ProviderType = @providerType AND [Filename] = @Filename", conn)
                    cmd.Parameters.AddWithValue("@providerType", CInt(providerType))
                    cmd.Parameters.AddWithValue("@Filename", filename)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Removes change rows by ID within one provider; other providers' rows with the same ID are
    ''' left alone.
    ''' </summary>
    Public Async Function DeleteFromChangesByIdAsync(id As String, providerType As SyncProvidersEnum) As Task
        Try
            Using conn As SQLiteConnection = Await OpenConnectionAsync()

                Using cmd As New SQLiteCommand("DELETE FROM t_changes WHERE ProviderType = @providerType AND [ID] = @ID", conn)
                    cmd.Parameters.AddWithValue("@providerType", CInt(providerType))
                    cmd.Parameters.AddWithValue("@ID", id)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End Using
        Catch ex As Exception
        End Try

    End Function

#End Region

End Class
