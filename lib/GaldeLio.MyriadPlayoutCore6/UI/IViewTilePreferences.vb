Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A tile whose user settings are kept per user with the layout (by tile type and index).</summary>
    Public Interface IViewTilePreferences
        Property TilePreferences As TilePreferencesBase
        ''' <summary>Goes back to the tile's default settings, when none are kept for it.</summary>
        Sub ResetPreferences()
    End Interface
End Namespace
