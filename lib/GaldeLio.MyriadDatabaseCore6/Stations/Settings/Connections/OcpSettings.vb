Imports GaldeLio.MyriadCore6.Connections

Namespace GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
    ''' <summary>A connection to the OCP station manager for one of its stations.</summary>
    Public Class OcpSettings
        Inherits SettingsBase

        Public Property StationReference As String
        Public Property ShowOCPWarnings As Boolean = True

        Sub New()
            ConnectionType = ConnectionTypeEnum.Ocp6
        End Sub
    End Class
End Namespace
