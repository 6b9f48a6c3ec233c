Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A user's choices for how the dashboard shows log items.</summary>
    Public Class LogItemPreferences
        Public Property DashboardShowAlbumTitle As Boolean
        Public Property DashboardFillEntireItemWithColor As Boolean
        Public Property DashboardShowItemTypeColors As Boolean = True
        Public Property DashboardShowCustomColors As Boolean = True
        Public Property DashboardShowCategoryColors As Boolean = True
    End Class
End Namespace
