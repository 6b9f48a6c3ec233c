Imports System.Windows
Imports GaldeLio.Licensing6

Namespace GaldeLio.MyriadDatabaseCore6.UI
    Partial Public NotInheritable Class DbCoreUIShared
        Private Const STATION_ENABLER_PRODUCT As String = "MyriadStationEnabler"

        ''' <summary>
        ''' Sends the station enabler code to the licence server; a granted code (its answer being
        ''' the enabled features) is kept in the database's settings. Nothing when it is refused.
        ''' </summary>
        Public Shared Async Function InstallStationEnablerLicensingAsync(database As MyriadDatabase, stationId As Integer, enablerCode As String, silentMode As Boolean) As Task(Of Stations.StationEnablerCodeInfo)
            Dim response = Await New AuthenticatedLicenseProvider(database.DatabaseName, STATION_ENABLER_PRODUCT).AuthenticateAsync(stationId, STATION_ENABLER_PRODUCT, enablerCode, "")
            Dim features As Integer
            If response.StatusCode <> Net.HttpStatusCode.OK OrElse Not Integer.TryParse(response.Content, features) Then
                ReportError(response.Content, Nothing, silentMode)
                Return Nothing
            End If
            database.DatabaseSettings.Setting("Station.EnablerCode", stationId) = enablerCode
            database.DatabaseSettings.Setting("Station.EnablerFeatures", stationId) = features
            Await database.WriteDatabaseSettingsAsync(database.DatabaseSettings)
            Return Await database.ReadStationEnablerCodeAsync(stationId, silentMode, True, False)
        End Function

        ''' <summary>Asks for the station's enabler code and installs it.</summary>
        Public Shared Async Function ShowStationEnablerLicensingAsync(owner As Window, database As MyriadDatabase, stationId As Integer) As Task(Of Stations.StationEnablerCodeInfo)
            Dim enablerCode = InputBox("Station enabler code", owner?.Title)
            If String.IsNullOrWhiteSpace(enablerCode) Then Return Nothing
            Return Await InstallStationEnablerLicensingAsync(database, stationId, enablerCode.Trim(), False)
        End Function
    End Class
End Namespace
