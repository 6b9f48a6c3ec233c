Namespace GaldeLio.MyriadDatabaseCore6.UI
    Partial Public NotInheritable Class DbCoreUIShared
        ''' <summary>The log item a drag carries (one dragged from a log or playlist); Nothing for anything else.</summary>
        Public Shared Function GetLogItemFromObject(data As Object) As LogItem
            Return TryCast(data, LogItem)
        End Function
    End Class
End Namespace
