Namespace GaldeLio.MyriadCore6.Connections
    ''' <summary>Names shared by the Myriad servers and their clients.</summary>
    Public NotInheritable Class SharedFn
        Private Sub New()
        End Sub

        ''' <summary>The path under which the media engine host serves its hub.</summary>
        Public Const MediaEngineHostServiceBasePath As String = "MyriadEngineHost"
        ''' <summary>The path under which the local media sync program serves its hub.</summary>
        Public Const PlayoutLocalSyncServiceBasePath As String = "MyriadPlayoutLocalSync"

        ''' <summary>
        ''' The SignalR group of a station's media engine events; rapid names the group that also
        ''' gets the rapid position updates.
        ''' </summary>
        Public Shared Function GetMediaEngineGroupName(stationId As Integer, rapid As Boolean) As String
            Return $"MediaEngine_{stationId}{If(rapid, "_Rapid", "")}"
        End Function
    End Class
End Namespace
