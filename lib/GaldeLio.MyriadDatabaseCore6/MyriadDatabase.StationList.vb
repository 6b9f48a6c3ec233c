Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadDatabase
        ''' <summary>
        ''' The stations of the Stations table (all when stationIds is Nothing), in StationId order,
        ''' with their type and parent station (see WithTypeAndParent); they are also kept in Stations.
        ''' Nothing (reported unless silent) when they can't be read.
        ''' </summary>
        Public Async Function ReadStationInfosAsync(stationIds As IEnumerable(Of Integer), silentMode As Boolean, includeDisabled As Boolean) As Task(Of List(Of StationInfo))
            Try
                Dim result As New List(Of StationInfo)
                Using connection = Await GetConnectionAsync()
                    Using command As New SqlCommand("SELECT StationId, StationName, Tagline, LogoFilename FROM Stations ORDER BY StationId", connection)
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                Dim id = reader.GetInt32(0)
                                If stationIds IsNot Nothing AndAlso Not stationIds.Contains(id) Then Continue While
                                result.Add(WithTypeAndParent(New StationInfo With {
                                    .StationId = id,
                                    .StationName = DatabaseMethods.SafeItem(reader, "StationName", ""),
                                    .Tagline = DatabaseMethods.SafeItem(reader, "Tagline", ""),
                                    .LogoFilename = DatabaseMethods.SafeItem(reader, "LogoFilename", "")}))
                            End While
                        End Using
                    End Using
                End Using
                For Each info In result
                    Stations(info.StationId) = info
                Next
                Return result
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError("reading the stations", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Sets the station's type (setting Station.Type; a station without one is a full playout
        ''' station) and the station it is a part of (setting Station.ParentStationId, if any).
        ''' </summary>
        Private Function WithTypeAndParent(info As StationInfo) As StationInfo
            info.StationType = CType(DatabaseSettings.ReadInteger(DatabaseSettings.SettingName("Station.Type", info.StationId), StationInfo.StationTypeEnum.PlayoutFull), StationInfo.StationTypeEnum)
            Dim parentId = DatabaseSettings.ReadInteger(DatabaseSettings.SettingName("Station.ParentStationId", info.StationId), -1)
            info.ParentStationId = If(parentId >= 0, parentId, CType(Nothing, Integer?))
            Return info
        End Function
    End Class
End Namespace
