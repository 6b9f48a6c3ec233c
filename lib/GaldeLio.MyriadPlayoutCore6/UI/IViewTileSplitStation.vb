Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Splits

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A tile that shows a split station: the program hands it the station's split player.</summary>
    Public Interface IViewTileSplitStation
        Inherits IViewTile

        Property StationId As Integer
        Property SplitPlayer As SplitPlayerBase
    End Interface
End Namespace
