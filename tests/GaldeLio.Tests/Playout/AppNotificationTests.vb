Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6

Public Class AppNotificationTests

    ''' <summary>
    ''' A tile's notification (a recording saved) reaches every subscriber of the program's notifier,
    ''' and no longer reaches a tile torn down (unsubscribed).
    ''' </summary>
    <Fact>
    Public Sub NotificationReachesSubscribedTilesOnly()
        Dim notifier As New EventNotifier
        Dim app As New EventSubscriber, tile As New EventSubscriber
        Dim appGot As New List(Of EventNotificationStructure), tileGot As New List(Of EventNotificationStructure)
        AddHandler app.OnNextEvent, Sub(s, e) appGot.Add(e.Notification)
        AddHandler tile.OnNextEvent, Sub(s, e) tileGot.Add(e.Notification)
        app.Subscribe(notifier)
        tile.Subscribe(notifier)

        notifier.SendNotification(New EventNotificationStructure(EventNotificationStructure.SourceEnum.Quickrecorder, New RecordingSavedNotificationMessage(42)))
        tile.Unsubscribe()
        notifier.SendNotification(New EventNotificationStructure(EventNotificationStructure.SourceEnum.Database, Nothing))

        Assert.Equal(2, appGot.Count)
        Assert.Single(tileGot)
        Assert.Equal(42, DirectCast(tileGot(0).Message, RecordingSavedNotificationMessage).MediaId)
    End Sub

    ''' <summary>The window preferences written at logout are read back at the next login, each of its own kind.</summary>
    <Fact>
    Public Sub TilePreferencesAreReadBackAfterLogout()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "OtherPreferences6x.xml")
        Dim written As New TilePreferencesDictionary From {
            {"LogWindow", New LogWindowPreferences With {.LastPosition = New System.Windows.Rect(10, 20, 300, 400)}},
            {"MediaReportWindow.MediaLibraryView", New MediaLibraryTilePreferences With {.AutoShowSmartInfo = True}}}

        Assert.True(GaldeLio.MyriadPlayout6.DesktopAppShared.WriteUserTilePreferences(file, written))
        Dim read = GaldeLio.MyriadPlayout6.DesktopAppShared.ReadUserTilePreferences(file)

        Assert.Equal(300, DirectCast(read("LogWindow"), LogWindowPreferences).LastPosition.Width)
        Assert.True(DirectCast(read("MediaReportWindow.MediaLibraryView"), MediaLibraryTilePreferences).AutoShowSmartInfo)
        Assert.Null(GaldeLio.MyriadPlayout6.DesktopAppShared.ReadUserTilePreferences(file & ".missing"))
    End Sub
End Class
