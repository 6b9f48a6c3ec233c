Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A tile that plays favourites: the program hands it the favourites model.</summary>
    Public Interface IViewTilePlayout
        Inherits IViewTile

        Property FavouritesModel As FavouritesModel
    End Interface
End Namespace
