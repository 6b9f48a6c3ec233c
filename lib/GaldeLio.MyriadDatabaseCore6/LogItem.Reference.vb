Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class LogItem
        ''' <summary>The item's key in its station's log (0 for an item not in a log).</summary>
        Public Property Reference As Integer
    End Class
End Namespace
