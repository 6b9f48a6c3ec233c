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

    ''' <summary>Opens a station of the database (the Station.Open command) with the program's media engine.</summary>
    Friend Function TryOpenStationAsync(station As MyriadCore6.Directory.SystemObject) As Task(Of Boolean)
        Dim stationInfo = TryCast(station, MyriadDatabaseCore6.StationInfo)
        If stationInfo Is Nothing Then Return Task.FromResult(False)
        Return OpenStationAsync(stationInfo, MediaEngine, True)
    End Function

    ''' <summary>
    ''' Closes the open station with that id (the Station.Close command). A closed station is always
    ''' announced to the hub's clients, so notifyClients only says that the caller wants them told.
    ''' </summary>
    Friend Function CloseStationAsync(stationId As Integer, notifyClients As Boolean) As Task(Of Boolean)
        Dim station As ActiveStationInfo = Nothing
        If Not ActiveStations.TryGetValue(stationId, station) Then Return Task.FromResult(False)
        Return CloseStationAsync(station, CloseStationReasonEnum.Command, False)
    End Function
End Class
