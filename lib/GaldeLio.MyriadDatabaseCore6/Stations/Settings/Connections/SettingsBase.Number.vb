Namespace GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
    Partial Public Class SettingsBase
        ''' <summary>The number the station's commands and views know the connection by.</summary>
        Public Property ConnectionNumber As Integer
    End Class
End Namespace
