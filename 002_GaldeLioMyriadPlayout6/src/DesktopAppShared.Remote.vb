Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI

''' <summary>
''' Replication and publishing reach a remote playout system and publishing services outside this
''' program. None is reachable from here: each action says so to the user and changes nothing.
''' </summary>
Partial Public Class DesktopAppShared
    ''' <summary>A tile asked to publish an item.</summary>
    Public Shared Function PublishItemEventHandlerAsync(sender As IViewTileEditable, e As IViewTileEditable.EditItemEventArgs) As Task
        Return ReportRemoteServiceUnavailableAsync(Window.GetWindow(TryCast(sender, DependencyObject)))
    End Function

    ''' <summary>A tile asked to replicate its station's media from the remote playout system.</summary>
    Public Shared Function ReplicateItemEventHandlerAsync(sender As IViewTileReplication, e As EventArgs) As Task
        Return ReplicateAsync(Window.GetWindow(TryCast(sender, DependencyObject)), Math.Max(If(TryCast(sender, IViewTileStation)?.StationId, My.Application.GetFirstActiveStationId), 0))
    End Function

    ''' <summary>Replicates the station's media from the remote playout system the database connects to.</summary>
    Public Shared Function ReplicateAsync(owner As Window, stationId As Integer) As Task
        If My.Application.MyriadDatabase?.DatabaseSettings?.Remote?.ConnectToRemotePlayout <> True Then Return Task.CompletedTask
        Return ReportRemoteServiceUnavailableAsync(owner)
    End Function

    ''' <summary>Shows the media of the remote playout system the database connects to.</summary>
    Public Shared Function BrowseRemoteMediaAsync(owner As Window, stationId As Integer) As Task
        If My.Application.MyriadDatabase?.DatabaseSettings?.Remote?.ConnectToRemotePlayout <> True Then Return Task.CompletedTask
        Return ReportRemoteServiceUnavailableAsync(owner)
    End Function

    Private Shared Function ReportRemoteServiceUnavailableAsync(owner As Window) As Task
        Return DispatchService.InvokeAsync(Sub() MessageBox.Show(If(owner, My.Application.MainWindow), My.Resources.PlayoutStringResources.NoRemoteServiceIsAvailableText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information))
    End Function
End Class
