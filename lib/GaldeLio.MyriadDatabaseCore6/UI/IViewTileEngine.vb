Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A tile that plays through the media engine; the program hands it the engine and the pad's list.</summary>
    Public Interface IViewTileEngine
        Inherits IViewTile

        Property MediaEngine As MediaEngine
        Property PadMediaList As MediaList
    End Interface
End Namespace
