Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork

Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class FavouritesModel
        ''' <summary>The split manager of the open station, through which the network sets' split groups are played and cued.</summary>
        Public Property SplitManagerConnection As ISplitManager
    End Class
End Namespace
