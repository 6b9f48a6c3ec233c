Namespace GaldeLio.MyriadCore6.Ocp.Station
    ''' <summary>The state of an OCP station's outputs, as the OCP station manager reports it.</summary>
    Public Enum OcpStationOutputsStatusEnum
        Disabled
        Inactive
        Ready
        NoCallsign
    End Enum
End Namespace
