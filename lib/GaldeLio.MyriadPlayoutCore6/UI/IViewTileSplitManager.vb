Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Splits

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A station tile that shows the station's split manager: the program hands it the manager.</summary>
    Public Interface IViewTileSplitManager
        Inherits IViewTileStation

        Property SplitManager As SplitManager
    End Interface
End Namespace
