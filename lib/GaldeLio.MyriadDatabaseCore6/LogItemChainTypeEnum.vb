Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>How a log item is chained to the items around it: not yet known, not chained, on the main chain, or the chain now in progress.</summary>
    Public Enum LogItemChainTypeEnum
        Undefined
        Unknown = Undefined
        None
        Main
        InProgress
    End Enum
End Namespace
