Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadDatabase
        ''' <summary>The stations read from the Stations table so far, by id.</summary>
        Public ReadOnly Property Stations As New Dictionary(Of Integer, StationInfo)

        ''' <summary>The station with that id for a view to show; Nothing when the database has no such station or isn't open.</summary>
        Public Function GetStationInfoViewModel(stationId As Integer) As StationInfoViewModel
            Dim station As StationInfo = Nothing
            ' Locks the cache so that the check, the query and the store happen as one step for
            ' callers that lock on Stations.
            SyncLock Stations
                ' The database is queried only on a cache miss and only while open. When the
                ' database is closed and nothing is cached, the result is Nothing.
                If Not Stations.TryGetValue(stationId, station) AndAlso IsOpen Then
                    Using connection = GetConnection(),
                          command As New SqlCommand("SELECT StationName, Tagline, LogoFilename FROM Stations WHERE StationId = @StationId", connection)
                        command.Parameters.AddWithValue("@StationId", stationId)
                        Using reader = command.ExecuteReader()
                            ' When no row matches, nothing is cached, so the next call with that
                            ' id queries again.
                            If reader.Read() Then
                                ' Unlike ReadStationInfosAsync, this path doesn't call
                                ' WithTypeAndParent, so StationType and ParentStationId stay at
                                ' their defaults for stations cached here. NULL tagline and logo
                                ' become empty strings.
                                station = New StationInfo With {.StationId = stationId,
                                                                .StationName = reader.GetString(0),
                                                                .Tagline = If(reader.IsDBNull(1), "", reader.GetString(1)),
                                                                .LogoFilename = If(reader.IsDBNull(2), "", reader.GetString(2))}
                                Stations(stationId) = station
                            End If
                        End Using
                    End Using
                End If
            End SyncLock
            ' A new view model wraps the shared StationInfo on each call.
            Return If(station Is Nothing, Nothing, New StationInfoViewModel(station))
        End Function
    End Class
End Namespace
