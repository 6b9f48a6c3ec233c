Imports System.Data.SqlClient
Imports System.Timers
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>What the playout program asks of its database beside media and logs: locations, stations, housekeeping and statistics.</summary>
    Partial Public Class MyriadDatabase
        Private _HousekeepingTimer As Timer

        ''' <summary>
        ''' silentMode is not used here; whatever GetConnection raises reaches the caller.
        ''' </summary>
        Public Function GetNewDbConnection(silentMode As Boolean) As SqlConnection
            Return GetConnection()
        End Function

        Public Function GetNewDbConnectionAsync(silentMode As Boolean) As Task(Of SqlConnection)
            Return GetConnectionAsync()
        End Function

        ''' <summary>The location (Locations row) of that ID; Nothing, reported unless silent, when there is none.</summary>
        Public Async Function ReadLocationInfoAsync(locationId As Integer, silentMode As Boolean) As Task(Of LocationInfo)
            Try
                ' The columns are read by position in this SELECT's order, so changing the column
                ' list changes the mapping. A NULL in any of them makes the Get call throw, and
                ' that exception is not a SqlException. A missing row returns Nothing with no
                ' report; only SqlException is reported.
                Using connection = Await GetConnectionAsync(), command As New SqlCommand("SELECT MachineName, SoftwareType, ProfileName, Description, HasQaeSmartTransferMode, ShowInRemote FROM Locations WHERE LocationId = @LocationId", connection)
                    command.Parameters.AddWithValue("@LocationId", locationId)
                    Using reader = Await command.ExecuteReaderAsync()
                        If Not Await reader.ReadAsync() Then Return Nothing
                        Return New LocationInfo With {.LocationId = locationId, .MachineName = reader.GetString(0), .SoftwareType = CType(reader.GetInt32(1), LocationInfo.SoftwareTypeEnum),
                            .ProfileName = reader.GetString(2), .Description = reader.GetString(3), .HasQaeSmartTransferMode = reader.GetBoolean(4), .ShowInRemote = reader.GetBoolean(5)}
                    End Using
                End Using
            Catch ex As SqlException
                ReportError($"reading location {locationId}", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>Keeps the API keys the location's web service accepts with its Locations row.</summary>
        Public Async Function WriteApiKeysForLocationAsync(locationId As Integer, apiKeys As ApiKeyInformation) As Task(Of Boolean)
            Try
                Using connection = Await GetConnectionAsync(), command As New SqlCommand("UPDATE Locations SET ApiKeys = @ApiKeys WHERE LocationId = @LocationId", connection)
                    ' The whole ApiKeyInformation object is stored as one JSON string, serialized
                    ' by Newtonsoft.
                    command.Parameters.AddWithValue("@ApiKeys", JsonConvert.SerializeObject(apiKeys))
                    command.Parameters.AddWithValue("@LocationId", locationId)
                    ' True only when a Locations row with that id existed and was updated. An
                    ' unknown id gives False without any error. Failures are always reported
                    ' silently.
                    Return Await command.ExecuteNonQueryAsync() > 0
                End Using
            Catch ex As SqlException
                ReportError("writing the location's API keys", ex, True)
                Return False
            End Try
        End Function

        Public Function GetStationInfo(stationId As Integer) As StationInfo
            Dim info As StationInfo = Nothing
            ' Looks only in the in-memory Stations map, not the database. An unknown id gives
            ' Nothing.
            Return If(Stations.TryGetValue(stationId, info), info, Nothing)
        End Function

        Public Function GetStationSettings(stationId As Integer, Optional silentMode As Boolean = False) As StationSettings
            ' silentMode is unused. The value comes from the DatabaseSettings already loaded, so
            ' it is only as fresh as the last read.
            Return DatabaseSettings.GetStationSettings(stationId)
        End Function

        ''' <summary>Reads the database's settings again, so the station's settings are read afresh.</summary>
        Public Sub RefreshStationSettings(stationId As Integer, silentMode As Boolean)
            Try
                Using connection = GetConnection()
                    ' The async read runs on the thread pool while this thread blocks for its
                    ' result, so the awaited continuation does not need the caller's
                    ' synchronization context. Blocking inside the Using keeps the connection open
                    ' until the read finishes. stationId is not used: the whole settings object is
                    ' replaced.
                    DatabaseSettings = Task.Run(Function() ReadDatabaseSettingsAsync(connection)).GetAwaiter.GetResult()
                End Using
            Catch ex As SqlException
                ReportError("reading the station settings", ex, silentMode)
            End Try
        End Sub

        ''' <summary>Every hour, removes log items older than the stations' settings keep them (Scheduling.RemoveLogEntriesAfterDays).</summary>
        Public Sub StartHousekeepingTimer(runNow As Boolean)
            _HousekeepingTimer?.Dispose()
            ' 1 hour is 3,600,000 ms. Disposing any earlier timer first means that calling this
            ' again does not leave two timers firing. The timer repeats because AutoReset defaults
            ' to True.
            _HousekeepingTimer = New Timer(TimeSpan.FromHours(1).TotalMilliseconds)
            AddHandler _HousekeepingTimer.Elapsed, Sub() RunHousekeeping()
            _HousekeepingTimer.Start()
            ' The immediate pass runs on the thread pool without being awaited; the first timed
            ' pass follows an hour after Start.
            If runNow Then Task.Run(Sub() RunHousekeeping())
        End Sub

        Private Sub RunHousekeeping()
            Try
                Using connection = GetConnection()
                    ' ToList takes a snapshot of the keys, so the loop does not enumerate the live
                    ' collection while it may change.
                    For Each stationId In Stations.Keys.ToList
                        Dim scheduling = GetStationSettings(stationId).Scheduling
                        If Not scheduling.RemoveLogEntriesIsEnabled Then Continue For
                        Using command As New SqlCommand("DELETE FROM LogItems WHERE StationId = @StationId AND SequenceBase < @Before", connection)
                            command.Parameters.AddWithValue("@StationId", stationId)
                            ' Cutoff example: with RemoveLogEntriesAfterDays = 30, UtcNow minus 30
                            ' days is turned into a sequence base, and the station's rows with a
                            ' smaller SequenceBase (the older ones) are deleted. One connection
                            ' serves every station, and a SqlException ends the rest of that pass.
                            command.Parameters.AddWithValue("@Before", LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow.AddDays(-scheduling.RemoveLogEntriesAfterDays)))
                            command.ExecuteNonQuery()
                        End Using
                    Next
                End Using
            Catch ex As SqlException
                ReportError("database housekeeping", ex, True)
            End Try
        End Sub

        ''' <summary>Sends the database's size (media items, stations) to the metrics.</summary>
        Public Async Function SendDatabaseStatisticsAsync(properties As Dictionary(Of String, String), silentMode As Boolean) As Task
            ' properties and silentMode are unused. Result is read from the awaited value, and
            ' both figures go out only as a trace line through Append.
            Dim count = Await Media.ReadNumberOfMediaItemsAsync()
            Append($"Metrics Database {DatabaseName} mediaItems={count.Result} stations={Stations.Count}", DebugMode.Trace)
        End Function

        ''' <summary>Sends the station's log size to the metrics.</summary>
        Public Async Function SendStationStatisticsAsync(stationId As Integer, properties As Dictionary(Of String, String), silentMode As Boolean) As Task
            Try
                ' Only log items with SequenceIndex above 0 are counted.
                Using connection = Await GetConnectionAsync(), command As New SqlCommand("SELECT COUNT(*) FROM LogItems WHERE StationId = @StationId AND SequenceIndex > 0", connection)
                    command.Parameters.AddWithValue("@StationId", stationId)
                    ' The scalar count is awaited inside the interpolated string and formatted as
                    ' an object.
                    Append($"Metrics Station {stationId} logItems={Await command.ExecuteScalarAsync()}", DebugMode.Trace)
                End Using
            Catch ex As SqlException
                ReportError("reading the station's statistics", ex, silentMode)
            End Try
        End Function
    End Class
End Namespace
