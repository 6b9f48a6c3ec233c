Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class LogItem
        ''' <summary>When the item is expected to start (or started), UTC.</summary>
        Public Property EstimatedStartDateTimeUtc As Date
        Public Property ChainType As LogItemChainTypeEnum
        Public Property ItemTitle As String

        ''' <summary>The kind of item it plays as.</summary>
        Public ReadOnly Property EffectiveItemType As MyriadCore6.MyriadItemTypes
            Get
                Return ItemType
            End Get
        End Property
    End Class
End Namespace
