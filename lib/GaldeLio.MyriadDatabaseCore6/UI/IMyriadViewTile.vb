Imports GaldeLio.Common6.Metrics

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>What any Myriad view shows of itself: its title and its usage watcher.</summary>
    Public Interface IMyriadViewTile
        ReadOnly Property TileTitle As String
        ReadOnly Property MetricsWatcher As ViewWatcher
    End Interface
End Namespace
