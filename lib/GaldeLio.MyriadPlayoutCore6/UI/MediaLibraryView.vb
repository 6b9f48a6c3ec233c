Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>What the media library searches for.</summary>
    Public Class SearchMediaParams
        ''' <summary>Items are found whatever the dates and hours they may play in.</summary>
        Public Property BypassDateHourRestrictions As Boolean
    End Class

    ''' <summary>The media library tile: the media grid with its search.</summary>
    Public Class MediaLibraryView
        Inherits MediaGridView

        Public Class MediaLibraryViewModel
            Public Property SearchMediaParams As New SearchMediaParams
        End Class

        Public ReadOnly Property ViewModel As New MediaLibraryViewModel
        Public Shadows Property TilePreferences As MediaLibraryTilePreferences
    End Class

    ''' <summary>The media report: the media library of a station in a window of its own.</summary>
    Public Class MediaReportWindow
        Inherits Window

        Public ReadOnly Property MediaLibraryControl As New MediaLibraryView

        Public Sub New(database As MyriadDatabase, stationId As Integer, user As MyriadUser)
            Title = "Media Report"
            Width = 900
            Height = 650
            MediaLibraryControl.MyriadDatabase = database
            MediaLibraryControl.StationId = stationId
            MediaLibraryControl.CurrentUser = user
            Content = MediaLibraryControl
            AddHandler Loaded, Sub() MediaLibraryControl.StartTile()
        End Sub
    End Class
End Namespace
