Namespace GaldeLio.MyriadPlayoutCore6.Connections
    ''' <summary>A station's current and next log items, sent to a remote split player.</summary>
    Public Class NowPlayingEventArgs
        Inherits EventArgs

        Public Sub New(stationId As Integer, logItems As List(Of MyriadDatabaseCore6.LogItem))
            Me.StationId = stationId
            Me.LogItems = logItems
        End Sub

        Public Property StationId As Integer
        Public Property LogItems As List(Of MyriadDatabaseCore6.LogItem)
    End Class
End Namespace
