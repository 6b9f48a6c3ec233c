Imports System.Data.SqlClient
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>The stations' play history (table PlayLog): one row per item a player played.</summary>
    Public Class PlayLogStorage
        Private ReadOnly _Database As MyriadDatabase

        ''' <summary>
        ''' Friend, so code outside the assembly gets the store only through MyriadDatabase.PlayLog.
        ''' </summary>
        Friend Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        ''' <summary>
        ''' Only SqlException is caught and turned into False; any other exception reaches the
        ''' caller.
        ''' </summary>
        Public Async Function AddPlayLogAsync(item As PlayLogItem, silentMode As Boolean) As Task(Of Boolean)
            Try
                Using connection = Await _Database.GetConnectionAsync(), command As New SqlCommand("INSERT INTO PlayLog (StationId, MediaId, Title, StartUtc, EndUtc, PlayedMs, LogReference, ContentType, LocationId, LoginName, HardwareState, OnAirMode) " &
                                                                                                   "VALUES (@StationId, @MediaId, @Title, @StartUtc, @EndUtc, @PlayedMs, @LogReference, @ContentType, @LocationId, @LoginName, @HardwareState, @OnAirMode)", connection)
                    With command.Parameters
                        .AddWithValue("@StationId", item.StationId)
                        .AddWithValue("@MediaId", item.MediaId)
                        ' CObj gives If a common Object type so that a missing title is stored as
                        ' NULL.
                        .AddWithValue("@Title", If(CObj(item.Title), DBNull.Value))
                        .AddWithValue("@StartUtc", item.StartDateTimeUtc)
                        ' Date.MinValue marks an item without an end time, stored as NULL.
                        .AddWithValue("@EndUtc", If(item.EndDateTimeUtc = Date.MinValue, CObj(DBNull.Value), item.EndDateTimeUtc))
                        ' CLng rounds to whole milliseconds, so 1500.6 ms is stored as 1501.
                        .AddWithValue("@PlayedMs", CLng(item.PlayedDuration.TotalMilliseconds))
                        .AddWithValue("@LogReference", item.LogReference)
                        .AddWithValue("@ContentType", CInt(item.ContentType))
                        .AddWithValue("@LocationId", item.PlayedLocationId)
                        .AddWithValue("@LoginName", If(CObj(item.MyriadLoginName), DBNull.Value))
                        .AddWithValue("@HardwareState", If(CObj(item.HardwareState), DBNull.Value))
                        .AddWithValue("@OnAirMode", CInt(item.OnAirMode))
                    End With
                    Await command.ExecuteNonQueryAsync()
                End Using
                Return True
            Catch ex As SqlException
                ' Reported unless silentMode is set.
                ReportError("adding to the play history", ex, silentMode)
                Return False
            End Try
        End Function
    End Class

    Partial Public Class MyriadDatabase
        Private _PlayLog As PlayLogStorage

        Public ReadOnly Property PlayLog As PlayLogStorage
            Get
                ' Created on the first read of PlayLog and reused afterwards.
                If _PlayLog Is Nothing Then _PlayLog = New PlayLogStorage(Me)
                Return _PlayLog
            End Get
        End Property
    End Class

    Partial Public Class ScheduleStorage
        ''' <summary>For each station read, how many media items carry each of its attributes (by type, then number).</summary>
        Public ReadOnly Property StationsItemCounts As New Concurrent.ConcurrentDictionary(Of Integer, Dictionary(Of Tuple(Of Integer, Integer), Integer))

        ''' <summary>Counts the media items carrying each of the station's attributes into StationsItemCounts.</summary>
        Public Sub ReadStationsItemCounts(stationId As Integer, silentMode As Boolean)
            Try
                ' Built apart and stored only when complete, so a reader of StationsItemCounts
                ' never sees a half-filled dictionary.
                Dim counts As New Dictionary(Of Tuple(Of Integer, Integer), Integer)
                Using connection = _Database.GetConnection(), command As New SqlCommand("SELECT AttributeType, AttributeNumber, COUNT(*) FROM MediaAttributes WHERE StationId = @StationId GROUP BY AttributeType, AttributeNumber", connection)
                    command.Parameters.AddWithValue("@StationId", stationId)
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            ' Keyed by (attribute type, attribute number); for example, three rows
                            ' with type 2 and number 5 give counts((2, 5)) = 3.
                            counts(Tuple.Create(reader.GetInt32(0), reader.GetInt32(1))) = reader.GetInt32(2)
                        End While
                    End Using
                End Using
                ' Replaces the station's earlier counts in one step; after a SqlException the
                ' earlier counts stay.
                StationsItemCounts(stationId) = counts
            Catch ex As SqlException
                ' Only SqlException is caught; other exceptions reach the caller.
                ReportError("counting the station's items by attribute", ex, silentMode)
            End Try
        End Sub
    End Class
End Namespace
