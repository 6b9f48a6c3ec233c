Imports GaldeLio.MyriadCore6.Connections

Namespace GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
    ''' <summary>A connection to the encoder service: which of its encoders serves this station.</summary>
    Public Class EncoderSettings
        Inherits SettingsBase

        Public Property ExternalReference As String
        Public Property SendNowPlayingInformation As Boolean = True
        Public Property AllowEncoderControl As Boolean

        Sub New()
            ConnectionType = ConnectionTypeEnum.MyriadService
        End Sub
    End Class
End Namespace
