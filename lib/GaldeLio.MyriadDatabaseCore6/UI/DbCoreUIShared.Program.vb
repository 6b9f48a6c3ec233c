Imports System.Windows
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6.UI
    Partial Public NotInheritable Class DbCoreUIShared
        ''' <summary>What a generic tile is set up with.</summary>
        Public Enum GenericTileFlagsEnum
            None = 0
        End Enum

        ''' <summary>The database the program works in, for the library's windows.</summary>
        Public Shared Property SharedPrimaryMyriadDatabase As MyriadDatabase

        ''' <summary>What ran the command whose call stack this is: a menu item's click, else other.</summary>
        Public Shared Function GetDelegateCommandCallerType(stackTrace As StackTrace) As DelegateCommandCallerTypeEnum
            Dim fromMenu = stackTrace.GetFrames.Any(Function(f) f.GetMethod?.DeclaringType Is GetType(Controls.MenuItem))
            Return If(fromMenu, DelegateCommandCallerTypeEnum.Menu, DelegateCommandCallerTypeEnum.DcctOther)
        End Function

        ''' <summary>The media item a drag carries: an item itself, or a Media ID read from the shared database.</summary>
        Public Shared Function GetMediaItemFromObject(data As Object) As MediaItem
            If TypeOf data Is MediaItem Then Return DirectCast(data, MediaItem)
            If TypeOf data Is Integer AndAlso SharedPrimaryMyriadDatabase IsNot Nothing Then Return SharedPrimaryMyriadDatabase.Media.ReadItem(CInt(data), True)
            Return Nothing
        End Function

        ''' <summary>Shows the media wall to choose an item from; the chosen item, or Nothing.</summary>
        Public Shared Function BrowseForMediaItem(database As MyriadDatabase, stationId As Integer, user As Object, owner As FrameworkElement, selectedMediaId As Integer, contentType As MediaContentTypesEnum) As MediaItem
            Dim browser As New MediaBrowserWindow(database, selectedMediaId) With {.IsChooser = True, .Owner = If(owner Is Nothing, Nothing, Window.GetWindow(owner))}
            Return If(browser.ShowDialog() = True, browser.SelectedItem, Nothing)
        End Function

        ''' <summary>Edits the database's settings and writes them; True when they were changed.</summary>
        Public Shared Async Function DisplayDatabaseSettingsAsync(database As MyriadDatabase, directoryDatabase As DirectoryDatabase, user As MyriadUser, readOnlyMode As Boolean, splitsAllowed As Boolean) As Task(Of Boolean)
            With database.DatabaseSettings
                Dim editor As New SettingsEditorWindow(Nothing, "Database settings", {New KeyValuePair(Of String, Object)("Media", .Media), New KeyValuePair(Of String, Object)("Scheduling", .Scheduling), New KeyValuePair(Of String, Object)("Remote", .Remote)})
                If readOnlyMode OrElse editor.ShowDialog() <> True Then Return False
            End With
            Return Await database.WriteDatabaseSettingsAsync(database.DatabaseSettings)
        End Function

        ''' <summary>Edits the station's settings and writes them; True when they were changed.</summary>
        Public Shared Async Function DisplayStationSettingsAsync(owner As FrameworkElement, database As MyriadDatabase, stationId As Integer) As Task(Of Boolean)
            Dim settings = database.GetStationSettings(stationId)
            Dim groups = settings.GetType.GetProperties.Where(Function(p) p.PropertyType.IsClass AndAlso p.PropertyType IsNot GetType(String) AndAlso Not p.PropertyType.IsGenericType).
                Select(Function(p) New KeyValuePair(Of String, Object)(p.Name, p.GetValue(settings)))
            If New SettingsEditorWindow(owner, "Station settings", groups).ShowDialog() <> True Then Return False
            database.DatabaseSettings.StoreStationSettings()
            Return Await database.WriteDatabaseSettingsAsync(database.DatabaseSettings)
        End Function

        ''' <summary>Edits the descriptions and colours of the station's attributes and writes them; True when they were changed.</summary>
        Public Shared Async Function DisplayStationAttributesAsync(owner As FrameworkElement, database As MyriadDatabase, stationId As Integer) As Task(Of Boolean)
            Await database.CacheAllStationAttributesAsync()
            Dim attributes = database.StationsAttributes(stationId)
            Dim grid As New Controls.DataGrid With {.ItemsSource = attributes, .CanUserAddRows = False, .CanUserDeleteRows = False}
            Dim window As New Window With {.Title = "Station attributes", .Width = 720, .Height = 520, .Content = grid, .Owner = If(owner Is Nothing, Nothing, Window.GetWindow(owner))}
            window.ShowDialog()
            Return attributes.All(Function(a) database.WriteStationAttribute(a, False))
        End Function
    End Class
End Namespace
