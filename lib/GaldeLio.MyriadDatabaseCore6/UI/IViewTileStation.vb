Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A tile that shows one station: the station it is given, unless the layout locks it to one
    ''' (LockToStationId, -1 for none), and the station whose attributes it uses.
    ''' </summary>
    Public Interface IViewTileStation
        Inherits IViewTile

        Property LockToStationId As Integer
        Property StationId As Integer
        Property AttributesStationId As Integer
    End Interface
End Namespace
