Namespace GaldeLio.MyriadCore6.Connections
    ''' <summary>The kinds of outside connection a station's settings hold.</summary>
    Public Enum ConnectionTypeEnum
        None
        ''' <summary>The encoder service (port 6999).</summary>
        MyriadService
        Encoder1 = MyriadService
        BREncoder1Service = MyriadService
        BRServiceEncoder1 = MyriadService
        ''' <summary>The OCP station manager.</summary>
        Ocp6
        MyriadOCP6 = Ocp6
        ''' <summary>A split controller in on-air mode.</summary>
        OnAirMode
    End Enum
End Namespace
