Partial Public Class Application
    ''' <summary>
    ''' Opens the station with that id for a remote client (the hub's ChangeStation): in place of the
    ''' open one, as only one station is open outside multi-station mode, with the given media
    ''' engine or the program's own.
    ''' </summary>
    Friend Async Function AddStationAsync(stationId As Integer, stationMediaEngine As MyriadMediaEngineCore6.MediaEngine) As Task(Of Boolean)
        Dim station As MyriadDatabaseCore6.StationInfo = Nothing
        If MyriadDatabase Is Nothing OrElse Not MyriadDatabase.Stations.TryGetValue(stationId, station) Then Return False
        If Not PlayoutSettings.MultiStationEnabled AndAlso ActiveStations.Count > 0 Then
            If Not Await CloseStationAsync(ActiveStations.Values.First, CloseStationReasonEnum.ChangingStation, False) Then Return False
        End If
        Return Await OpenStationAsync(station, If(stationMediaEngine, MediaEngine), True)
    End Function
End Class
