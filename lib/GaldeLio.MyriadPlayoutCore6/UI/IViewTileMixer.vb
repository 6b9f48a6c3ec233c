Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A tile that follows the mixer: the program hands it the mixer interface.</summary>
    Public Interface IViewTileMixer
        Inherits IViewTile

        Property MixerInterface As MixerInterface
    End Interface
End Namespace
