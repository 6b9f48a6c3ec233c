Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class LogItem
        ''' <summary>Where the item stands in its station's log.</summary>
        Public Property ItemSequence As LogItemSequence
    End Class
End Namespace
