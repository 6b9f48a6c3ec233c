Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadDatabase
        ''' <summary>The station's on-air controller (location 0 when none); Nothing for an unknown station or when it can't be read.</summary>
        Public Function ReadOnAirController(stationId As Integer, silentMode As Boolean) As OnAirControl.OnAirControllerInformation
            Try
                Using connection = GetConnection()
                    ' The LEFT JOIN starts from Stations. A known station with no controller row
                    ' still yields one row whose controller columns are NULL, so the SafeItem
                    ' defaults give location 0, an empty network name, and mode and lock level 0.
                    ' An unknown station yields no row and so gives Nothing.
                    Using command As New SqlCommand("SELECT s.StationId, c.LocationId, c.LocationNetworkName, c.QaeMode, c.LockLevel FROM Stations s LEFT JOIN OnAirControllers c ON c.StationId = s.StationId WHERE s.StationId = @StationId", connection)
                        command.Parameters.AddWithValue("@StationId", stationId)
                        Using reader = command.ExecuteReader()
                            If Not reader.Read() Then Return Nothing
                            Return New OnAirControl.OnAirControllerInformation With {.StationId = stationId,
                                .OnAirControllerLocationId = DatabaseMethods.SafeItem(reader, "LocationId", 0),
                                .LocationNetworkName = DatabaseMethods.SafeItem(reader, "LocationNetworkName", ""),
                                .OnAirControllerQaeMode = CType(DatabaseMethods.SafeItem(reader, "QaeMode", 0), DbCoreShared.QaeModeEnum),
                                .LockLevel = CType(DatabaseMethods.SafeItem(reader, "LockLevel", 0), OnAirControl.LockLevelEnum)}
                        End Using
                    End Using
                End Using
            Catch ex As SqlException
                ' Only SqlException is caught and turned into Nothing. Exceptions of other types
                ' reach the caller.
                ReportError("reading the on-air controller", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>Makes the location the station's on-air controller.</summary>
        Public Function WriteOnAirController(info As OnAirControl.OnAirControllerInformation, silentMode As Boolean) As Boolean
            Try
                Using connection = GetConnection()
                    ' Delete then insert in one batch, so the station's previous row is replaced
                    ' rather than updated. This works whether or not a row existed, and it leaves
                    ' the station with just the new row.
                    Using command As New SqlCommand("DELETE FROM OnAirControllers WHERE StationId = @StationId; INSERT INTO OnAirControllers (StationId, LocationId, LocationNetworkName, QaeMode, LockLevel, UpdatedUtc) VALUES (@StationId, @LocationId, @LocationNetworkName, @QaeMode, @LockLevel, @UpdatedUtc)", connection)
                        command.Parameters.AddWithValue("@StationId", info.StationId)
                        command.Parameters.AddWithValue("@LocationId", info.OnAirControllerLocationId)
                        ' A Nothing network name is stored as an empty string, the same value the
                        ' read's default gives for a NULL column.
                        command.Parameters.AddWithValue("@LocationNetworkName", If(info.LocationNetworkName, ""))
                        command.Parameters.AddWithValue("@QaeMode", CInt(info.OnAirControllerQaeMode))
                        command.Parameters.AddWithValue("@LockLevel", CInt(info.LockLevel))
                        ' The timestamp comes from this computer's clock in UTC, not from the
                        ' server's.
                        command.Parameters.AddWithValue("@UpdatedUtc", Date.UtcNow)
                        command.ExecuteNonQuery()
                    End Using
                End Using
                Return True
            Catch ex As SqlException
                ReportError("writing the on-air controller", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>Removes the station's on-air controller where it is that location.</summary>
        Public Function DeleteOnAirController(stationId As Integer, locationId As Integer, silentMode As Boolean) As Boolean
            Try
                Using connection = GetConnection()
                    ' Matching on LocationId too means a location removes the controller only
                    ' while it still holds it. If another location has taken over, no row is
                    ' deleted, yet the method still returns True.
                    Using command As New SqlCommand("DELETE FROM OnAirControllers WHERE StationId = @StationId AND LocationId = @LocationId", connection)
                        command.Parameters.AddWithValue("@StationId", stationId)
                        command.Parameters.AddWithValue("@LocationId", locationId)
                        command.ExecuteNonQuery()
                    End Using
                End Using
                ' True means no SqlException was raised, not that a row was removed.
                Return True
            Catch ex As SqlException
                ReportError("removing the on-air controller", ex, silentMode)
                Return False
            End Try
        End Function
    End Class
End Namespace
