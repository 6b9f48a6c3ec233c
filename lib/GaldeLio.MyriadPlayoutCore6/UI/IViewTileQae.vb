Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A tile that follows its station's audio engine: the program hands it the engine and the station's recent information.</summary>
    Public Interface IViewTileQae
        Inherits IViewTileStation

        Property Qae As QnxtAudioEngine
        Property StationRecentInfo As StationRecentInformation
    End Interface
End Namespace
