' Handles two user-related menu clicks on the main window; each handler awaits a helper and passes
' it this window, so the UI thread stays responsive while the helper runs.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Windows
Imports GongSolutions.Wpf.DragDrop
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.Win32
Imports Prism.Commands
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.UI
Imports GaldeLio.Directory6.UI.LogsUi
Imports GaldeLio.Directory6.UI.MediaItemsUi
Imports GaldeLio.Directory6.UI.SearchUi
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Images
Imports GaldeLio.MyriadDatabaseCore6.Logs
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore6.Networks
Imports GaldeLio.MyriadDatabaseCore6.Remotes
Imports GaldeLio.MyriadDatabaseCore6.Schedules
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.UI.Logs
Imports GaldeLio.MyriadDatabaseCore6.UI.Schedule
Imports GaldeLio.MyriadDatabaseCore6.UI.Splits
Imports GaldeLio.MyriadDatabaseCore6.UI.Stations
Imports GaldeLio.MyriadDatabaseCore6.UI.Users
Imports GaldeLio.MyriadDatabaseCore6.Users
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6.Layouts
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Publishing6
Imports GaldeLio.Publishing6.UI
Imports Lawo.EmberPlusSharp
Imports Telerik.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports PSqAUDIOEDITOR2Lib

Partial Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged, IDropTarget, IMainWindow

    ''' <summary>
    ''' Async Sub is needed because a handler wired with Handles must match the event's Sub
    ''' signature. Any exception from the awaited call is raised on the dispatcher context rather
    ''' than returned to the menu that raised the click.
    ''' </summary>
    Private Async Sub UserHistoryMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles UserHistoryMenuItem.Click

        ' Passes the application-wide directory database held by My.Application, so the helper
        ' uses the same database instance as the rest of the application.
        Await DirectoryUIMethods.ShowHistoryWindowAsync(My.Application.DirectoryDatabase, Me)

    End Sub

    Private Async Sub UserManagementMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles UserManagementMenuItem.Click

        ' Only this window is passed here; unlike the history handler, this call supplies no
        ' database.
        Await UserManagement.OpenUserManagementAsync(Me)

    End Sub

End Class
