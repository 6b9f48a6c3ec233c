Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A tile that shows one station: the station it follows, the one it is locked to (-1 none) and the station whose attributes it reads.</summary>
    Public Interface IViewTileStation
        Inherits IViewTile

        Property StationId As Integer
        Property LockToStationId As Integer
        Property AttributesStationId As Integer
    End Interface
End Namespace
