Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A tile that shows data (rather than only controls).</summary>
    Public Interface IViewTileData
        Inherits IViewTile
    End Interface
End Namespace
