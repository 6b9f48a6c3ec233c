Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media report: a station's media library in a window of its own.</summary>
    Public Class MediaReportWindow
        Inherits Window

        Public ReadOnly Property MediaLibraryControl As New MediaLibraryView

        Sub New(database As MyriadDatabase, stationId As Integer, user As MyriadUser)
            Title = "Media Report"
            MediaLibraryControl.MyriadDatabase = database
            MediaLibraryControl.StationId = stationId
            MediaLibraryControl.CurrentUser = user
            Content = MediaLibraryControl
        End Sub
    End Class
End Namespace
