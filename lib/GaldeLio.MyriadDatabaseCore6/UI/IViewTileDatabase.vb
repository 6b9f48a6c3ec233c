Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A tile that reads the basic database (all a station's settings store offers) and calls back into the program.</summary>
    Public Interface IViewTileDatabaseBasic
        Inherits IViewTile

        Property MyriadDatabaseBasic As MyriadDatabaseBase
        Property AppCallback As IAppCallback
    End Interface

    ''' <summary>A tile that works on the full Myriad database.</summary>
    Public Interface IViewTileDatabase
        Inherits IViewTile

        Property MyriadDatabase As MyriadDatabase
        Property AppCallback As IAppCallback
    End Interface

    ''' <summary>A tile that plays through a media engine; the pad's media list is handed on with it.</summary>
    Public Interface IViewTileEngine
        Inherits IViewTile

        Property MediaEngine As MediaEngine
        Property PadMediaList As MediaList
    End Interface

    ''' <summary>A tile that works on the directory (security) database.</summary>
    Public Interface IViewTileDirectory
        Inherits IViewTile

        Property DirectoryDatabase As Directory6.DirectoryDatabase
    End Interface
End Namespace
