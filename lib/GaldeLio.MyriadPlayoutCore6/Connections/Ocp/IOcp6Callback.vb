Imports GaldeLio.MyriadCore6.Ocp.Station

Namespace GaldeLio.MyriadPlayoutCore6.Connections.Ocp
    ''' <summary>What the OCP station manager hub "OcpStationManager" sends to a registered station.</summary>
    Public Interface IOcp6Callback
        Sub NewLogEvents(stationReference As String, events As List(Of AppLogItemStruct))
        Sub StatusChanged(stationReference As String, newStatus As OcpStationOutputsStatusEnum)
    End Interface

    ''' <summary>The OCP station manager hub's answers.</summary>
    Public Interface IOcp6Manager
        Class RegisterForCallbacksResult
            Enum RegisterResultEnum
                Success
                StationUnavailable
            End Enum

            Public Property Result As RegisterResultEnum
            Public Property CurrentStatus As OcpStationOutputsStatusEnum
        End Class
    End Interface
End Namespace
