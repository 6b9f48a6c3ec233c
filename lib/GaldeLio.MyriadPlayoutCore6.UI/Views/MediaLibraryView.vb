Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media library tile: a station's media items, found with the search its view model holds.</summary>
    Public Class MediaLibraryView
        Inherits ViewTileBase
        Implements IViewTileDatabase, IViewTilePreferences

        ''' <summary>What the library searches for.</summary>
        Public Class MediaLibraryViewModel
            Public Property SearchMediaParams As New SearchMediaParams
        End Class

        ''' <summary>The search: by default only items allowed at this date and hour are found.</summary>
        Public Class SearchMediaParams
            Public Property BypassDateHourRestrictions As Boolean
        End Class

        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        Public Property TilePreferences As TilePreferencesBase = New MediaLibraryTilePreferences Implements IViewTilePreferences.TilePreferences
        Public ReadOnly Property ViewModel As New MediaLibraryViewModel

        Public Sub ResetPreferences() Implements IViewTilePreferences.ResetPreferences
            TilePreferences = New MediaLibraryTilePreferences
        End Sub
    End Class
End Namespace
