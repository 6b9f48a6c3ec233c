Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>A station's audio engine's status, as a command's result gives it.</summary>
    Public Class QaeStatusResult
        Public Sub New(stationId As Integer)
            Me.StationId = stationId
        End Sub

        Public Property StationId As Integer
        Public Property Mode As DbCoreShared.QaeModeEnum
    End Class
End Namespace
