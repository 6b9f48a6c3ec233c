Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A Myriad 6 database on SQL Server: its settings (table Settings), station attributes
    ''' (StationAttributes), media (Media) and the computers using it (Locations). The tables are
    ''' made by Databases.CreateDatabase.
    ''' </summary>
    Partial Public Class MyriadDatabase
        ''' <summary>The server connection string (no database).</summary>
        Public Property ServerConnectionString As String
        Public Property DatabaseDescription As DatabaseDescription

        Public Sub New()
            ' Media is built with a reference back to this database.
            Media = New MyriadMedia(Me)
        End Sub

        Public ReadOnly Property IsOpen As Boolean
            Get
                ' Open simply means a database name is set: OpenDatabaseAsync sets the name before
                ' connecting and clears it when opening fails.
                Return Not String.IsNullOrEmpty(DatabaseName)
            End Get
        End Property

        ''' <summary>The highest Media ID items may have (database setting Media.MaxMediaId).</summary>
        Public Property MaxMediaId As Integer
            Get
                Return DatabaseSettings.Media.MaxMediaId
            End Get
            Set(value As Integer)
                DatabaseSettings.Media.MaxMediaId = value
            End Set
        End Property

        ''' <summary>An open connection to this database.</summary>
        Public Async Function GetConnectionAsync() As Task(Of SqlConnection)
            ' Each call builds a new connection from the server string, with DatabaseName as the
            ' initial catalog, and opens it. The caller owns the connection and must dispose it,
            ' as the Using blocks here do.
            Dim connection As New SqlConnection(New SqlConnectionStringBuilder(ServerConnectionString) With {.InitialCatalog = DatabaseName}.ConnectionString)
            Await connection.OpenAsync()
            Return connection
        End Function

        ''' <summary>
        ''' Synchronous twin of GetConnectionAsync, with the same connection string and the same
        ''' ownership rule.
        ''' </summary>
        Public Function GetConnection() As SqlConnection
            Dim connection As New SqlConnection(New SqlConnectionStringBuilder(ServerConnectionString) With {.InitialCatalog = DatabaseName}.ConnectionString)
            connection.Open()
            Return connection
        End Function

        ''' <summary>
        ''' Opens the database on the server and reads its settings, station attributes and stations.
        ''' False (reported unless silent) when it can't be reached or read.
        ''' </summary>
        Public Async Function OpenDatabaseAsync(databaseName As String, serverConnectionString As String, params As OpenDatabaseParams) As Task(Of Boolean)
            ' Set before anything else because GetConnectionAsync reads DatabaseName and
            ' ServerConnectionString.
            Me.DatabaseName = databaseName
            Me.ServerConnectionString = serverConnectionString
            DatabaseDescription = New DatabaseDescription With {.Description = databaseName, .DBName = databaseName, .DBConnect = serverConnectionString, .DatabaseType = DatabaseDescription.DatabaseTypeEnum.MyriadDatabase}
            Try
                Using connection = Await GetConnectionAsync()
                    ' Settings are loaded first because the later steps read DatabaseSettings:
                    ' ReadStationInfosAsync uses them through WithTypeAndParent, for station type
                    ' and parent.
                    DatabaseSettings = Await ReadDatabaseSettingsAsync(connection)
                End Using
                ' Reads silently and falls back to an empty cache, so an unreadable attribute
                ' table doesn't make opening fail.
                Await CacheAllStationAttributesAsync()
                ' Its result isn't checked: it reports and returns Nothing on its own errors, so
                ' opening still succeeds. Errors are shown unless params asks for silence, and a
                ' Nothing params means not silent.
                Await ReadStationInfosAsync(Nothing, params IsNot Nothing AndAlso params.SilentMode, True)
                ' The notification manager is created only once the settings, attributes and
                ' stations have been read.
                _NotificationManager = New Notifications.NotificationManager(Me)
                Return True
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
                ReportError($"opening the Myriad database '{databaseName}'", ex, params IsNot Nothing AndAlso params.SilentMode)
                ' Clearing the name makes IsOpen False again after a failed open.
                Me.DatabaseName = Nothing
                Return False
            End Try
        End Function

        Private Shared Async Function ReadDatabaseSettingsAsync(connection As SqlConnection) As Task(Of DatabaseSettings)
            Dim settings As New DatabaseSettings
            Using command As New SqlCommand("SELECT SettingName, SettingValue FROM Settings", connection)
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        ' A setting name that appears twice keeps its last row. A NULL value is
                        ' stored as Nothing, which WriteDatabaseSettingsAsync writes back as NULL.
                        settings.Values(DatabaseMethods.SafeItem(reader, "SettingName", "")) = DatabaseMethods.SafeItem(Of String)(reader, "SettingValue", Nothing)
                    End While
                End Using
            End Using
            Return settings
        End Function

        ''' <summary>Writes every setting to the Settings table.</summary>
        Public Async Function WriteDatabaseSettingsAsync(settings As DatabaseSettings) As Task(Of Boolean)
            ' Called before the loop so that whatever it puts into Values is written along with
            ' the rest.
            settings.StoreStationSettings()
            Using connection = Await GetConnectionAsync()
                For Each setting In settings.Values
                    ' Each setting is upserted by name on one connection, without a transaction.
                    ' Nothing is caught here, so a failure partway leaves the earlier settings
                    ' written and the exception reaches the caller.
                    Using command As New SqlCommand("UPDATE Settings SET SettingValue = @Value WHERE SettingName = @Name; IF @@ROWCOUNT = 0 INSERT INTO Settings (SettingName, SettingValue) VALUES (@Name, @Value)", connection)
                        command.Parameters.AddWithValue("@Name", setting.Key)
                        command.Parameters.AddWithValue("@Value", If(CObj(setting.Value), DBNull.Value))
                        Await command.ExecuteNonQueryAsync()
                    End Using
                Next
            End Using
            ' The in-memory settings are replaced only after every write has completed.
            DatabaseSettings = settings
            Return True
        End Function

        ''' <summary>
        ''' One shared log per station id, in a ConcurrentDictionary so that concurrent callers
        ''' share it.
        ''' </summary>
        Private ReadOnly _SharedPlayoutLogs As New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, MyriadLog)

        ''' <summary>The station's shared playout log (one per station), with its settings from the database settings.</summary>
        Public Function GetSharedPlayoutLog(stationId As Integer, silentMode As Boolean) As MyriadLog
            ' Under a race GetOrAdd may run the factory more than once but keeps one log per id.
            ' StationInfo is taken from Stations when the log is created, and stays Nothing if the
            ' station had not been read by then.
            Return _SharedPlayoutLogs.GetOrAdd(stationId, Function(id) New MyriadLog(Me, id, DatabaseSettings.GetStationSettings(id)) With {.StationInfo = If(Stations.ContainsKey(id), Stations(id), Nothing)})
        End Function

        ''' <summary>True when the ID lies between 1 and the highest Media ID.</summary>
        Public Function IsMediaIdValid(mediaId As Integer) As Boolean
            ' Worked example: with MaxMediaId 5000, IDs 1 and 5000 are valid, while 0, -1 and 5001
            ' are not.
            Return mediaId >= 1 AndAlso mediaId <= MaxMediaId
        End Function

        ''' <summary>Whether the station's enabler code (setting Station.EnablerFeatures) switches the features on.</summary>
        Public Function IsStationFeatureEnabledAsync(stationId As Integer, features As EnablerCodeFeaturesFlags) As Task(Of Boolean)
            ' Every requested flag must be set: enabled 0101 with features 0100 gives True, and
            ' with features 0110 gives False. A missing setting reads as 0, so any non-empty
            ' feature set is off. The result is computed synchronously and wrapped in a completed
            ' task.
            Dim enabled = CType(DatabaseSettings.ReadInteger(DatabaseSettings.SettingName("Station.EnablerFeatures", stationId), 0), EnablerCodeFeaturesFlags)
            Return Task.FromResult((enabled And features) = features)
        End Function

        ''' <summary>
        ''' Finds or adds this computer and program in the Locations table; the result is its
        ''' location ID (0 on failure).
        ''' </summary>
        Public Async Function RegisterLocationAsync(params As RegisterLocationParams) As Task(Of IntegerResult)
            ' Finds or adds the location by machine name, software type and profile name.
            Try
                Using connection = Await GetConnectionAsync()
                    Using command As New SqlCommand("SELECT LocationId FROM Locations WHERE MachineName = @MachineName AND SoftwareType = @SoftwareType AND ProfileName = @ProfileName", connection)
                        command.Parameters.AddWithValue("@MachineName", params.MachineName)
                        command.Parameters.AddWithValue("@SoftwareType", CInt(params.SoftwareType))
                        ' A Nothing profile name is matched and stored as an empty string, so
                        ' Nothing and "" find the same location.
                        command.Parameters.AddWithValue("@ProfileName", If(params.ProfileName, ""))
                        Dim existing = Await command.ExecuteScalarAsync()
                        ' ExecuteScalarAsync gives Nothing when no row matches. The DBNull check
                        ' also covers a row whose LocationId column is NULL.
                        If existing IsNot Nothing AndAlso Not TypeOf existing Is DBNull Then
                            ' The same command is reused, so the three lookup parameters stay
                            ' attached; SQL Server ignores the ones the new text doesn't use.
                            command.CommandText = "UPDATE Locations SET Version = @Version, LastSeenUtc = SYSUTCDATETIME() WHERE LocationId = @LocationId"
                            command.Parameters.AddWithValue("@Version", If(params.Version, ""))
                            command.Parameters.AddWithValue("@LocationId", CInt(existing))
                            Await command.ExecuteNonQueryAsync()
                            LocationId = CInt(existing)
                        Else
                            ' OUTPUT INSERTED.LocationId returns the new identity as the scalar,
                            ' so no second query is needed.
                            command.CommandText = "INSERT INTO Locations (MachineName, SoftwareType, ProfileName, Version, Description, LastSeenUtc) OUTPUT INSERTED.LocationId VALUES (@MachineName, @SoftwareType, @ProfileName, @Version, @Description, SYSUTCDATETIME())"
                            command.Parameters.AddWithValue("@Version", If(params.Version, ""))
                            command.Parameters.AddWithValue("@Description", If(params.Description, ""))
                            ' LocationId is set on both paths, so after success it holds this
                            ' computer's location ID.
                            LocationId = CInt(Await command.ExecuteScalarAsync())
                        End If
                    End Using
                End Using
                Return New IntegerResult(LocationId)
            Catch ex As SqlException
                ' A SqlException is returned inside the result rather than reported, and
                ' LocationId keeps its previous value.
                Return New IntegerResult(ex)
            End Try
        End Function

        ''' <summary>The database's custom media fields (table MediaCustomFieldTypes).</summary>
        Public Async Function ReadMediaCustomFieldTypesAsync() As Task(Of List(Of MediaCustomFieldType))
            ' No exception is caught here, so connection or query errors reach the caller. The
            ' fields come back sorted by name.
            Dim result As New List(Of MediaCustomFieldType)
            Using connection = Await GetConnectionAsync()
                Using command As New SqlCommand("SELECT Id, Name FROM MediaCustomFieldTypes ORDER BY Name", connection)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            result.Add(New MediaCustomFieldType With {.Id = DatabaseMethods.SafeItem(reader, "Id", 0), .Name = DatabaseMethods.SafeItem(reader, "Name", "")})
                        End While
                    End Using
                End Using
            End Using
            Return result
        End Function
    End Class
End Namespace
