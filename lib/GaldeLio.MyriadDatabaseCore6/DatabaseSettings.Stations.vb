Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class DatabaseSettings
        Private Const STATION_SETTINGS_KEY As String = "Station.Settings"
        Private ReadOnly _StationSettings As New Dictionary(Of Integer, StationSettings)

        ''' <summary>The station's settings, read from its "Station.Settings" value once; StoreStationSettings puts changes back.</summary>
        Public Function GetStationSettings(stationId As Integer) As StationSettings
            Dim settings As StationSettings = Nothing
            If Not _StationSettings.TryGetValue(stationId, settings) Then
                Dim json = CStr(Setting(STATION_SETTINGS_KEY, stationId))
                settings = If(String.IsNullOrEmpty(json), New StationSettings, JsonConvert.DeserializeObject(Of StationSettings)(json))
                _StationSettings(stationId) = settings
            End If
            Return settings
        End Function

        ''' <summary>Puts the stations' settings back into Values (as JSON), ready to be written.</summary>
        Public Sub StoreStationSettings()
            For Each station In _StationSettings
                Setting(STATION_SETTINGS_KEY, station.Key) = JsonConvert.SerializeObject(station.Value)
            Next
        End Sub
    End Class
End Namespace
