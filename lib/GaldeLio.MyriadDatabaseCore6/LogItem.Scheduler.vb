Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class LogItem
        ''' <summary>The item's reference in the outside scheduler that placed it in the log, if any.</summary>
        Public Property ExtSchedulerReference As String = ""
    End Class
End Namespace
