Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>A station's audio engine status as the Qae.Status command reports it (sent as JSON).</summary>
    Public Class QaeStatusResult
        Public Sub New(stationId As Integer)
            Me.StationId = stationId
        End Sub

        Public ReadOnly Property StationId As Integer
        Public Property Mode As DbCoreShared.QaeModeEnum
    End Class
End Namespace
