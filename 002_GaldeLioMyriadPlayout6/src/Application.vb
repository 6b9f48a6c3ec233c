' Sets up and tears down the view tiles hosted by the playout application, and opens media grid
' windows that reuse that setup. SetupViewTile adds a tile to ActiveTiles and hooks its events
' according to the capability interfaces it implements. If the tile has no SharedSettings yet, it
' also hands the tile the application-wide services, station objects and current user, then starts
' it. TeardownViewTile undoes these steps in reverse terms: it stops the tile, logs the user out
' of it, unhooks the same handlers and clears every injected reference. It finally clears
' SharedSettings, so the tile can later be passed through SetupViewTile again.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading

Imports Telerik.Windows.Controls

Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Preferences
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Users
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.UI

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback, INotifyPropertyChanged

    ''' <summary>
    ''' Wires a tile to the application. A tile can implement any mix of capability interfaces, so
    ''' each TryCast or TypeOf check is independent and several branches may apply to one tile. A
    ''' Nothing tile is ignored. Event wiring always happens, but dependency injection and StartTile
    ''' only run when the tile has no SharedSettings yet.
    ''' </summary>
    Friend Sub SetupViewTile(ByVal newTile As IViewTile, ByVal databaseBase As MyriadDatabaseBase, ByVal stationId As Integer) Implements IAppCallback.SetupViewTile
        If newTile IsNot Nothing Then
            ' Registered before any wiring, so TeardownViewTile can find and remove the tile
            ' later.
            ActiveTiles.Add(newTile)
            Dim newSmartInfoTile As IViewTileSmartInfoSource = TryCast(newTile, IViewTileSmartInfoSource)
            If newSmartInfoTile IsNot Nothing Then
                ' Each handler attached here is detached in TeardownViewTile using the same
                ' AddressOf target. Both methods must be changed together, or a torn-down tile
                ' keeps calling into the application.
                AddHandler newSmartInfoTile.DisplaySmartInfo, AddressOf DisplaySmartInfoEventHandler
                AddHandler newSmartInfoTile.DisplayItemInfo, AddressOf DesktopAppShared.DisplayItemInfoEventHandler
            End If
            Dim newPreviewTile As IViewTileMediaPreviewSource = TryCast(newTile, IViewTileMediaPreviewSource)
            If newPreviewTile IsNot Nothing Then
                AddHandler newPreviewTile.PreviewMediaItem, AddressOf PreviewMediaItemHandler
            End If
            Dim newEditableTile As IViewTileEditable = TryCast(newTile, IViewTileEditable)
            If newEditableTile IsNot Nothing Then
                AddHandler newEditableTile.EditItem, AddressOf DesktopAppShared.EditItemEventHandler
                AddHandler newEditableTile.RecordItem, AddressOf DesktopAppShared.RecordItemEventHandler
                AddHandler newEditableTile.ImportFiles, AddressOf DesktopAppShared.ImportFilesEventHandlerAsync
                AddHandler newEditableTile.PublishItem, AddressOf DesktopAppShared.PublishItemEventHandlerAsync
            End If
            Dim newReplicationTile As IViewTileReplication = TryCast(newTile, IViewTileReplication)
            If newReplicationTile IsNot Nothing Then
                AddHandler newReplicationTile.ReplicateItem, AddressOf DesktopAppShared.ReplicateItemEventHandlerAsync
            End If
            Dim scheduledLogTile As IViewTileScheduledLog = TryCast(newTile, IViewTileScheduledLog)
            If scheduledLogTile IsNot Nothing Then
                AddHandler scheduledLogTile.SegEditItem, AddressOf SegEditItemEventHandler
                AddHandler scheduledLogTile.ScheduleHours, AddressOf ScheduleHoursEventHandler
            End If
            Dim notificationTile As IViewTileNotification = TryCast(newTile, IViewTileNotification)
            ' A notification tile with no EventSubscriber gets neither the subscription nor the
            ' SendEventNotification handler. Teardown applies the same condition.
            If notificationTile IsNot Nothing AndAlso notificationTile.EventSubscriber IsNot Nothing Then
                notificationTile.EventSubscriber.Subscribe(EventNotifier)
                AddHandler notificationTile.SendEventNotification, AddressOf SendEventNotificationHandler
            End If
            With newTile
                ' Nothing here means the tile has not been configured. TeardownViewTile resets
                ' SharedSettings to Nothing, so a reused tile is configured again.
                If newTile.SharedSettings Is Nothing Then
                    .SharedSettings = My.Application.SharedSettings
                    If TypeOf newTile Is IViewTileDatabaseBasic Then
                        With DirectCast(newTile, IViewTileDatabaseBasic)
                            .MyriadDatabaseBasic = databaseBase
                            .AppCallback = Me
                        End With
                    End If
                    ' Only a full MyriadDatabase is handed to IViewTileDatabase. A tile given only
                    ' a MyriadDatabaseBase gets the basic reference from the block above.
                    If TypeOf newTile Is IViewTileDatabase AndAlso TypeOf databaseBase Is MyriadDatabase Then
                        With DirectCast(newTile, IViewTileDatabase)
                            .MyriadDatabase = DirectCast(databaseBase, MyriadDatabase)
                            .AppCallback = Me
                        End With
                    End If
                    If TypeOf newTile Is IViewTileStation Then
                        With DirectCast(newTile, IViewTileStation)
                            .StationId = stationId
                            ' With no database, the attributes station falls back to the station
                            ' itself. For example, stationId 3 and databaseBase Nothing gives
                            ' AttributesStationId 3.
                            .AttributesStationId = If(databaseBase IsNot Nothing, databaseBase.GetStationAttributesId(.StationId), .StationId)
                        End With
                    End If
                    If TypeOf newTile Is IViewTileLogEditable Then
                        AddHandler DirectCast(newTile, IViewTileLogEditable).DisplayLogView, AddressOf StationDisplayLogViewEventHandler
                    End If
                    If TypeOf newTile Is IViewTileQae Then
                        With DirectCast(newTile, IViewTileQae)
                            Dim stationInfo As ActiveStationInfo = Nothing
                            ' A negative stationId skips the lookup, so stationInfo stays Nothing
                            ' and Qae is left as it was.
                            If stationId >= 0 Then
                                My.Application.ActiveStations.TryGetValue(stationId, stationInfo)
                            End If
                            ' The Qae is only handed over when the tile's own StationId matches
                            ' the station found. StationRecentInfo below is still assigned, and
                            ' becomes Nothing when no station was found.
                            If stationInfo IsNot Nothing AndAlso .StationId = stationInfo.StationInfo.StationId Then
                                .Qae = stationInfo.Qae
                            End If
                            .StationRecentInfo = stationInfo?.StationRecentInformation
                        End With
                    End If
                    If TypeOf newTile Is IViewTileSplitStation Then
                        With DirectCast(newTile, IViewTileSplitStation)
                            Dim stationInfo As ActiveStationInfo = Nothing
                            ' Uses the same lookup rule as the Qae block. SplitPlayer is only set
                            ' on a station-id match.
                            If stationId >= 0 Then
                                My.Application.ActiveStations.TryGetValue(stationId, stationInfo)
                            End If
                            If stationInfo IsNot Nothing AndAlso .StationId = stationInfo.StationInfo.StationId Then
                                .SplitPlayer = stationInfo.LocalSplitPlayer
                            End If
                        End With
                    End If
                    If TypeOf newTile Is IViewTileSplitManager Then
                        With DirectCast(newTile, IViewTileSplitManager)
                            Dim stationInfo As ActiveStationInfo = Nothing
                            If stationId >= 0 Then
                                My.Application.ActiveStations.TryGetValue(stationId, stationInfo)
                            End If
                            ' TypeOf on a null-propagated value is False when stationInfo is
                            ' Nothing, when its SplitManager is Nothing, or when it is another
                            ' implementation. In each of those cases the tile's SplitManager is
                            ' left untouched.
                            If TypeOf stationInfo?.SplitManager Is SplitManager AndAlso .StationId = stationInfo.StationInfo.StationId Then
                                .SplitManager = DirectCast(stationInfo.SplitManager, SplitManager)
                            End If
                        End With
                    End If
                    If TypeOf newTile Is IViewTileEngine Then
                        With DirectCast(newTile, IViewTileEngine)
                            Dim selectedStation As MediaEngine = Nothing
                            If TypeOf newTile Is IViewTileStation Then
                                'set the media engine to that of the selected station
                                With DirectCast(newTile, IViewTileStation)
                                    ' A tile locked to an active station uses that station's
                                    ' engine. A LockToStationId of -1, or an id not in
                                    ' ActiveStations, drops through to the default engine below.
                                    If .LockToStationId >= 0 AndAlso ActiveStations.ContainsKey(.LockToStationId) Then
                                        selectedStation = ActiveStations.Item(.LockToStationId).MediaEngine
                                    End If
                                End With
                            End If
                            'set the media engine to the default if we didn't find a media engine to use
                            If selectedStation Is Nothing Then
                                selectedStation = MediaEngine
                            End If
                            .MediaEngine = selectedStation
                            ' Becomes Nothing when there is no PadMediaListPlayer.
                            .PadMediaList = PadMediaListPlayer?.MediaList
                        End With
                    End If
                    If TypeOf newTile Is IViewTileDirectory Then
                        DirectCast(newTile, IViewTileDirectory).DirectoryDatabase = DirectoryDatabase
                    End If
                    If TypeOf newTile Is IViewTilePlayout Then
                        DirectCast(newTile, IViewTilePlayout).FavouritesModel = Favourites
                    End If
                    If TypeOf newTile Is IViewTileHardware Then
                        DirectCast(newTile, IViewTileHardware).HardwareManager = HardwareManager
                    End If
                    If TypeOf newTile Is IViewTileMixer Then
                        DirectCast(newTile, IViewTileMixer).MixerInterface = MixerInterface
                    End If
                    If TypeOf newTile Is FavouritesSetView Then
                        DirectCast(newTile, FavouritesSetView).ViewModel = My.Application.Favourites
                    End If
                    If TypeOf newTile Is AutoPlayerView Then
                        DirectCast(newTile, AutoPlayerView).ViewModel = My.Application.AutoPlayerViewModel
                    End If
                    ' The user is assigned before StartTile, so the tile can read it while
                    ' starting.
                    .CurrentUser = _CurrentUser
                    ' Any exception from StartTile is swallowed. The tile stays in ActiveTiles and
                    ' keeps its wiring even if it failed to start.
                    Try
                        .StartTile()
                    Catch ex As System.Exception
                    End Try
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Reverses SetupViewTile. The tile is removed from ActiveTiles first, and StopTile failures
    ''' are swallowed so that unhooking and reference clearing always run. The user is logged out of
    ''' the tile before its references are cleared.
    ''' </summary>
    Friend Sub TeardownViewTile(ByVal viewTile As IViewTile) Implements IAppCallback.TeardownViewTile
        ActiveTiles.Remove(viewTile)
        With viewTile
            Try
                .StopTile(True)
            Catch ex As Exception
            End Try
            ' ProcessUserLoggingOut runs while the tile still holds its user and services. The
            ' user is cleared only afterwards.
            If .CurrentUser IsNot Nothing Then
                .ProcessUserLoggingOut()
                .CurrentUser = Nothing
            End If
            If TryCast(viewTile, FavouritesSetView) IsNot Nothing Then
                DirectCast(viewTile, FavouritesSetView).ViewModel = Nothing
            End If
            If TryCast(viewTile, AutoPlayerView) IsNot Nothing Then
                DirectCast(viewTile, AutoPlayerView).ViewModel = Nothing
            End If
            ' Ribbons the tile exposes are unloaded individually through UnloadRibbon. A Nothing
            ' list is skipped.
            If TryCast(viewTile, IViewRibbon) IsNot Nothing Then
                Dim viewRibbons As List(Of RadRibbonView) = DirectCast(viewTile, IViewRibbon).GetAllRibbonViews
                If viewRibbons IsNot Nothing Then
                    For Each ribbon As RadRibbonView In viewRibbons
                        UnloadRibbon(ribbon)
                    Next
                End If
            End If
            Dim newSmartInfoTile As IViewTileSmartInfoSource = TryCast(viewTile, IViewTileSmartInfoSource)
            If newSmartInfoTile IsNot Nothing Then
                RemoveHandler newSmartInfoTile.DisplaySmartInfo, AddressOf DisplaySmartInfoEventHandler
                RemoveHandler newSmartInfoTile.DisplayItemInfo, AddressOf DesktopAppShared.DisplayItemInfoEventHandler
            End If
            Dim newPreviewTile As IViewTileMediaPreviewSource = TryCast(viewTile, IViewTileMediaPreviewSource)
            If newPreviewTile IsNot Nothing Then
                RemoveHandler newPreviewTile.PreviewMediaItem, AddressOf PreviewMediaItemHandler
            End If
            Dim newEditableTile As IViewTileEditable = TryCast(viewTile, IViewTileEditable)
            If newEditableTile IsNot Nothing Then
                RemoveHandler newEditableTile.EditItem, AddressOf DesktopAppShared.EditItemEventHandler
                RemoveHandler newEditableTile.RecordItem, AddressOf DesktopAppShared.RecordItemEventHandler
                RemoveHandler newEditableTile.ImportFiles, AddressOf DesktopAppShared.ImportFilesEventHandlerAsync
                RemoveHandler newEditableTile.PublishItem, AddressOf DesktopAppShared.PublishItemEventHandlerAsync
            End If
            Dim newReplicationTile As IViewTileReplication = TryCast(viewTile, IViewTileReplication)
            If newReplicationTile IsNot Nothing Then
                RemoveHandler newReplicationTile.ReplicateItem, AddressOf DesktopAppShared.ReplicateItemEventHandlerAsync
            End If
            Dim scheduledLogTile As IViewTileScheduledLog = TryCast(viewTile, IViewTileScheduledLog)
            If scheduledLogTile IsNot Nothing Then
                RemoveHandler scheduledLogTile.SegEditItem, AddressOf SegEditItemEventHandler
                RemoveHandler scheduledLogTile.ScheduleHours, AddressOf ScheduleHoursEventHandler
            End If
            Dim notificationTile As IViewTileNotification = TryCast(viewTile, IViewTileNotification)
            ' Mirrors the setup condition. A tile whose EventSubscriber became Nothing after setup
            ' keeps its SendEventNotification handler.
            If notificationTile IsNot Nothing AndAlso notificationTile.EventSubscriber IsNot Nothing Then
                notificationTile.EventSubscriber.Unsubscribe()
                RemoveHandler notificationTile.SendEventNotification, AddressOf SendEventNotificationHandler
            End If
            If TypeOf viewTile Is IViewTilePlayout Then
                DirectCast(viewTile, IViewTilePlayout).FavouritesModel = Nothing
            End If
            If TypeOf viewTile Is IViewTileHardware Then
                DirectCast(viewTile, IViewTileHardware).HardwareManager = Nothing
            End If
            If TypeOf viewTile Is IViewTileMixer Then
                DirectCast(viewTile, IViewTileMixer).MixerInterface = Nothing
            End If
            Dim tileQae As IViewTileQae = TryCast(viewTile, IViewTileQae)
            If tileQae IsNot Nothing Then
                tileQae.Qae = Nothing
                tileQae.StationRecentInfo = Nothing
            End If
            Dim tileSplitStation As IViewTileSplitStation = TryCast(viewTile, IViewTileSplitStation)
            If tileSplitStation IsNot Nothing Then
                tileSplitStation.SplitPlayer = Nothing
            End If
            Dim tileEngine As IViewTileEngine = TryCast(viewTile, IViewTileEngine)
            If tileEngine IsNot Nothing Then
                tileEngine.MediaEngine = Nothing
                tileEngine.PadMediaList = Nothing
            End If
            If TypeOf viewTile Is IViewTileDirectory Then
                DirectCast(viewTile, IViewTileDirectory).DirectoryDatabase = Nothing
            End If
            If TypeOf viewTile Is IViewTileDatabase Then
                DirectCast(viewTile, IViewTileDatabase).MyriadDatabase = Nothing
            End If
            If TypeOf viewTile Is IViewTileDatabaseBasic Then
                With DirectCast(viewTile, IViewTileDatabaseBasic)
                    .MyriadDatabaseBasic = Nothing
                    .AppCallback = Nothing
                End With
            End If
            If TypeOf viewTile Is IViewTileLogEditable Then
                RemoveHandler DirectCast(viewTile, IViewTileLogEditable).DisplayLogView, AddressOf StationDisplayLogViewEventHandler
            End If
            If TypeOf viewTile Is IViewTileStation Then
                With DirectCast(viewTile, IViewTileStation)
                    ' -1 marks no station. The same negative value makes station lookups skip the
                    ' tile elsewhere in this class.
                    .StationId = -1
                    .AttributesStationId = Nothing
                End With
            End If
            ' Cleared last, so the tile again satisfies the "not configured" check in
            ' SetupViewTile.
            .SharedSettings = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Releases a ribbon by calling RadRibbonView's non-public OnUnloaded method through
    ''' reflection, passing two Nothing arguments. Failures are swallowed, including First throwing
    ''' when no such method exists. The Finally block still turns off key tips for the ribbon.
    ''' </summary>
    Public Sub UnloadRibbon(ribbon As RadRibbonView)
        If ribbon Is Nothing Then Return
        Try
            Dim unloadedMethod As Reflection.MethodInfo = GetType(RadRibbonView).GetMethods(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Where(Function(m) m.Name = "OnUnloaded").First()
            unloadedMethod.Invoke(ribbon, {Nothing, Nothing})
        Catch ex As Exception
        Finally
            RibbonView.KeyTipService.SetIsKeyTipsEnabled(ribbon, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the last geometry of a media grid window. A Width of 0, as in the default Rect, means
    ''' no geometry is stored, and new windows are centred instead.
    ''' </summary>
    Friend MediaGridWindowLastPosition As Rect

    ''' <summary>
    ''' Opens or brings forward a media grid window for a station. A negative StationId is replaced
    ''' in the event args by the first active station. If a MediaGridWindow already shows that
    ''' station, it is reused. Otherwise a new window is created, set up as a view tile, placed and
    ''' shown. A MediaId above 0 is jumped to in either case. Nothing happens when e is Nothing.
    ''' </summary>
    Friend Sub DisplayMediaGridViewEventHandler(sender As FrameworkElement, e As IViewTileMediaEditable.DisplayMediaGridViewEventArgs)
        If e IsNot Nothing Then
            If e.StationId < 0 Then
                e.StationId = GetFirstActiveStationId()
            End If
            For Each myWindow In My.Application.Windows
                If TypeOf myWindow Is MediaGridWindow Then
                    With DirectCast(myWindow, MediaGridWindow)
                        ' At most one grid window per station is reused. The loop returns on the
                        ' first match.
                        If .MediaGridView.StationId = e.StationId Then
                            ' Failures while showing, restoring or focusing are ignored, so the
                            ' jump to the media item still happens.
                            Try
                                If Not .IsVisible Then .Show()
                                If .WindowState = WindowState.Minimized Then .WindowState = WindowState.Normal
                                .Focus()
                            Catch ex As Exception

                            End Try
                            If e.MediaId > 0 Then
                                .MediaGridView.JumpToMediaId(e.MediaId)
                            End If
                            Return
                        End If
                    End With
                End If
            Next
            Dim ownerWindow = My.Application.MainWindow
            Dim gridWindow = New MediaGridWindow With {.Owner = ownerWindow}
            With gridWindow
                ' The grid view is set up before the window is shown, so it has its database,
                ' station and services when it first loads.
                My.Application.SetupViewTile(.MediaGridView, e.Database, e.StationId)
                ' Restores the stored geometry and then pulls the window back onto a visible
                ' screen if needed. Without stored geometry, the window is centred over the
                ' sender, or over MainWindow when sender is Nothing.
                If MediaGridWindowLastPosition.Width > 0 Then
                    .Left = MediaGridWindowLastPosition.Left
                    .Top = MediaGridWindowLastPosition.Top
                    .Width = MediaGridWindowLastPosition.Width
                    .Height = MediaGridWindowLastPosition.Height
                    HelperWpf.EnsureWindowIsOnScreen(gridWindow)
                Else
                    HelperWpf.CenterOverElement(gridWindow, If(sender, MainWindow))
                End If
                .MediaGridView.TilePreferences = _MediaGridWindowPreferences
                gridWindow.Show()
                If e.MediaId > 0 Then
                    gridWindow.MediaGridView.JumpToMediaId(e.MediaId)
                End If
                ' MediaGridWindowUnloaded is hooked only on windows created here. Reused windows
                ' were hooked when they were first created.
                AddHandler gridWindow.Unloaded, AddressOf MediaGridWindowUnloaded
            End With
        End If
    End Sub

    Private _MediaGridWindowPreferences As MediaGridTilePreferences
    Public Property MediaGridWindowPreferences As MediaGridTilePreferences
        Get
            Return _MediaGridWindowPreferences
        End Get
        Set(value As MediaGridTilePreferences)
            ' Raises PropertyChanged only when the value differs by its own Equals. While the
            ' field is Nothing, any assignment notifies, including assigning Nothing.
            If _MediaGridWindowPreferences Is Nothing OrElse Not _MediaGridWindowPreferences.Equals(value) Then
                _MediaGridWindowPreferences = value
                NotifyPropertyChanged("MediaGridWindowPreferences")
            End If
        End Set
    End Property
    Private _LogWindowPreferences As LogWindowPreferences
    Public Property LogWindowPreferences As LogWindowPreferences
        Get
            ' Created lazily, so the getter never returns Nothing, even after Nothing was
            ' assigned. Creating the default here does not raise PropertyChanged.
            If _LogWindowPreferences Is Nothing Then
                _LogWindowPreferences = New LogWindowPreferences
            End If
            Return _LogWindowPreferences
        End Get
        Set(value As LogWindowPreferences)
            ' Uses the same change check as MediaGridWindowPreferences.
            If _LogWindowPreferences Is Nothing OrElse Not _LogWindowPreferences.Equals(value) Then
                _LogWindowPreferences = value
                NotifyPropertyChanged("LogWindowPreferences")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Opens the schedule log window owned by the window hosting the sender. The sender must be a
    ''' DependencyObject for the cast to succeed.
    ''' </summary>
    Private Sub ScheduleHoursEventHandler(sender As IViewTileScheduledLog, e As IViewTileScheduledLog.ScheduleHoursEventArgs)
        ShowScheduleLogWindow(Window.GetWindow(DirectCast(sender, DependencyObject)), e, False)
    End Sub

    ''' <summary>
    ''' The user handed to each tile in SetupViewTile.
    ''' </summary>
    Private _CurrentUser As MyriadUser
End Class
