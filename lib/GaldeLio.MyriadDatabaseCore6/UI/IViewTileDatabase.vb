Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A tile that works on the open Myriad database; the program hands it the database and itself.</summary>
    Public Interface IViewTileDatabase
        Inherits IViewTileData

        Property MyriadDatabase As MyriadDatabase
        Property AppCallback As IAppCallback
    End Interface
End Namespace
