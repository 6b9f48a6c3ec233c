Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A tile that asks for an item to be replicated to other stations.</summary>
    Public Interface IViewTileReplication
        Inherits IViewTile

        Event ReplicateItem(sender As IViewTileReplication, e As EventArgs)
    End Interface
End Namespace
