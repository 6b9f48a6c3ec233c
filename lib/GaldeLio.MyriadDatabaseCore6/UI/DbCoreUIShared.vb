Imports System.Windows
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6.UI
    ''' <summary>The database library's shared windows and debug settings.</summary>
    Partial Public NotInheritable Class DbCoreUIShared
        Private Sub New()
        End Sub

        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub

        ''' <summary>Shows the media wall of the database (items of the content type), starting at selectedMediaId.</summary>
        Public Shared Sub ShowSharedMediaBrowser(database As MyriadDatabase, stationId As Integer, user As Object, owner As Window, selectedMediaId As Integer, contentType As MediaContentTypesEnum)
            Dim browser As New MediaBrowserWindow(database, selectedMediaId)
            If owner IsNot Nothing AndAlso owner.IsVisible Then browser.Owner = owner
            browser.Show()
        End Sub
    End Class
End Namespace
