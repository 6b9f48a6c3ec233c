Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A station's playout log as shared by the programs, with the station's settings.</summary>
    Partial Public Class MyriadLog
        Inherits ILog

        Public ReadOnly Property StationId As Integer
        Public ReadOnly Property StationSettings As StationSettings

        Public Sub New(stationId As Integer, settings As StationSettings)
            Me.StationId = stationId
            StationSettings = settings
        End Sub
    End Class
End Namespace
