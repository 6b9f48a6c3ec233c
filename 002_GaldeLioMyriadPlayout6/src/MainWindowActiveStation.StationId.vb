Partial Public Class MainWindowActiveStation
    ''' <summary>The id of the station it wraps; 0 while it wraps none.</summary>
    Public ReadOnly Property StationId As Integer
        Get
            Return If(ActiveStationInfo?.StationInfo?.StationId, 0)
        End Get
    End Property
End Class
