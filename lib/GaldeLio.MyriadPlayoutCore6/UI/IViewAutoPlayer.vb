Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI.AutoPlayer
    ''' <summary>An auto player tile: the program hands it the shared auto player view model.</summary>
    Public Interface IViewAutoPlayer
        Inherits IViewTile

        Property ViewModel As AutoPlayerViewModel
    End Interface
End Namespace
