Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class LogItem
        ''' <summary>When the item is expected to start (or started), UTC.</summary>
        Public Property EstimatedStartDateTimeUtc As Date
        Public Property ChainType As LogItemChainTypeEnum
    End Class
End Namespace
