Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Splits

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A tile that shows a station's split manager: the program hands it the manager.</summary>
    Public Interface IViewTileSplitManager
        Inherits IViewTile

        Property StationId As Integer
        Property SplitManager As SplitManager
    End Interface
End Namespace
