Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Splits

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A station tile that shows a split station: the program hands it the station's split player.</summary>
    Public Interface IViewTileSplitStation
        Inherits IViewTileStation

        Property SplitPlayer As SplitPlayerBase
    End Interface
End Namespace
