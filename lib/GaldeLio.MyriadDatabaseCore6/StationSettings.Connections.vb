Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class StationSettings
        ''' <summary>The station's outside connections; each keeps its own settings type in the JSON.</summary>
        <JsonProperty(ItemTypeNameHandling:=TypeNameHandling.Auto)>
        Public Property Connections As New List(Of SettingsBase)
    End Class
End Namespace
