' A WPF tile that shows the current and next playout log items and the current show details for
' one station, lets the user edit them, and sends the edits out. Setting StationId, starting the
' tile or restarting it runs DoStartup. DoStartup resolves the station from
' My.Application.ActiveStations, loads its settings and creates two editor items, with index 0 for
' now playing and 1 for next. It then attaches to the station's shared StationCurrentInformation,
' whose events keep the editors and show fields in step. Commands and drag-drop fill the editors
' from the database, from the live list, or blank. The send button writes the edits back into the
' shared object under its lock and pushes them to the media engine, external links, the split
' manager and the billboard file.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports Newtonsoft.Json
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Data
Imports GongSolutions.Wpf.DragDrop
Imports Prism.Commands

''' <summary>
''' Acts as its own binding source through INotifyPropertyChanged, as a hosted tile that the host
''' starts, stops and persists as XML, and as a drop target for media dragged onto the two editor
''' areas.
''' </summary>
Public Class NowPlayingView
    Implements INotifyPropertyChanged
    Implements IViewTile
    Implements IViewTileStation
    Implements IDropTarget

#Region " Declarations "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises the event on the calling thread with the name as a plain string, so each name passed
    ''' must match its property exactly. When AllUsers is assigned inside the background task, its
    ''' notification is raised off the UI thread.
    ''' </summary>
    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region
#Region " IViewTile Interface"

    Private _CurrentUser As MyriadUser
    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(Value As MyriadUser)
            ' While the stored user is Nothing, any assignment passes, including Nothing. A new
            ' user overwrites whatever presenter login and full name are in the editor fields, or
            ' sets them to empty strings when the user is Nothing. IsManualUpdateAllowed is
            ' notified too, because it depends on the user.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(Value) Then

                _CurrentUser = Value
                PresenterLoginName = If(_CurrentUser?.LoginName, "")
                PresenterFullName = If(_CurrentUser?.Name, "")

                NotifyPropertyChanged("IsManualUpdateAllowed")
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property


    Private _HasRibbon As Boolean = False
    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return _HasRibbon
        End Get
    End Property

    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

    Private _TileTitle As String = Localisation.My.Resources.GeneralResources.NowText
    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return _TileTitle
        End Get
    End Property

    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

    Private _MetricsWatcher As New ViewWatcher(Me)
    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property

    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
    End Sub

#End Region
#Region " IViewTileStation Interface "

    ''' <summary>
    ''' A value of -1 or any other negative value means unlocked. A value of zero or more pins
    ''' StationId to this value and, through the StationId setter, may start the tile on that
    ''' station.
    ''' </summary>
    Private _LockToStationId As Integer = -1 'Stops user from changing station Id
    Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set(Value As Integer)
            If Not _LockToStationId.Equals(Value) Then
                _LockToStationId = Value
                ' Goes through the StationId setter, so DoStartup runs only when the pinned id
                ' differs from the stored one.
                If _LockToStationId >= 0 Then StationId = _LockToStationId 'Set active station
                NotifyPropertyChanged("LockToStationId")
            End If
        End Set
    End Property

    Private _StationId As Integer = -1
    ''' <summary>
    ''' While locked, the getter returns the lock value and the setter replaces any incoming value
    ''' with it. For example, with the lock at 5, setting 3 stores 5, and nothing happens if 5 is
    ''' already stored.
    ''' </summary>
    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            If _LockToStationId < 0 Then Return _StationId
            Return _LockToStationId
        End Get
        Set(Value As Integer)
            If _LockToStationId >= 0 Then Value = _LockToStationId 'Hold to locked station
            If Not _StationId.Equals(Value) Then
                _StationId = Value
                ' Startup runs on any change to a non-negative id, whether or not StartTile has
                ' been called. Setting a negative id only stores it and leaves the current station
                ' objects in place.
                If _StationId >= 0 Then DoStartup()
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passed as the attributes station to the media browser and to media reads, and otherwise only
    ''' stored.
    ''' </summary>
    Private _AttributesStationId As Integer
    Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId

        Get
            Return _AttributesStationId
        End Get
        Set(Value As Integer)
            If Not _AttributesStationId.Equals(Value) Then
                _AttributesStationId = Value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property

    Private _IsStarted As Boolean = False
    ''' <summary>
    ''' Runs startup at most once between stops, because StopTile clears the flag so a later
    ''' StartTile starts again.
    ''' </summary>
    Public Sub StartTile() Implements IViewTile.StartTile

        If _IsStarted Then Return
        _IsStarted = True

        DoStartup()
    End Sub

    ''' <summary>
    ''' A station id that is not found in ActiveStations clears the station objects but leaves the
    ''' editors and the show and presenter fields as they were. A negative id still takes the first
    ''' branch, with Activeinfo as Nothing, so the settings become Nothing and the editors get plain
    ''' LogItems.
    ''' </summary>
    Private Sub DoStartup()
        Dim Activeinfo As ActiveStationInfo = Nothing

        If StationId < 0 OrElse My.Application.ActiveStations.TryGetValue(StationId, Activeinfo) Then
            ActiveStationInfo = Activeinfo

            'Make sure we get full settings - hopefully the one thing loading up the full settings!
            StationSettings = Activeinfo _
            ?.MyriadDatabase _
            ?.GetStationSettings(StationId, False)

            If Activeinfo?.MyriadLog IsNot Nothing Then
                ' Each editor gets a new instance. Its index (0 or 1) is the position in the live
                ' OCP list that FillWithCurrentItem later reads from.
                NowPlayingItem = New NowPlayingEditorItem(0, Activeinfo.MyriadLog.GetNewLogItemFromMediaItem(New MediaItem))
                NextToPlayItem = New NowPlayingEditorItem(1, Activeinfo.MyriadLog.GetNewLogItemFromMediaItem(New MediaItem))
            Else
                NowPlayingItem = New NowPlayingEditorItem(0, New LogItem)
                NextToPlayItem = New NowPlayingEditorItem(1, New LogItem)
            End If

            ' Because the field is WithEvents, assigning it moves the ShowInfoChanged and
            ' CurrentOCPItemsChanged handlers from the previous object to this one.
            _StationCurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(StationId)
            PresenterLoginName = If(_StationCurrentInfo?.ShowInformation?.UserLoginName, "")
            PresenterFullName = If(_StationCurrentInfo?.ShowInformation?.UserFullName, "")

            ' The handlers are called directly to seed the editors and show fields with the
            ' present state, because the events fire only on later changes. This must come after
            ' the editors are created, since the OCP handler writes into them.
            _StationCurrentInfo_CurrentOCPItemsChanged(_StationCurrentInfo, EventArgs.Empty)
            _StationCurrentInfo_ShowInfoChanged(_StationCurrentInfo, EventArgs.Empty)
            NotifyPropertyChanged("IsManualUpdateAllowed")
        Else
            ActiveStationInfo = Nothing
            _StationCurrentInfo = Nothing
        End If
    End Sub

    Public Sub RestartTile() Implements IViewTileStation.RestartTile
        DoStartup()
    End Sub

    ''' <summary>
    ''' Clears only the flag and the active station. _StationCurrentInfo stays assigned, so its
    ''' events still update the editors after the tile stops.
    ''' </summary>
    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        If Not _IsStarted Then Return

        _IsStarted = False
        ActiveStationInfo = Nothing

    End Sub

    ''' <summary>
    ''' A missing element stops the tile and reports failure. Otherwise the lock id is read with a
    ''' default of -1, and assigning it can immediately start the tile on that station.
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml

        If x Is Nothing Then
            StopTile(False)
            Return False
        End If

        If x Is Nothing Then Return False

        LockToStationId = XmlFn.ReadSettingFromXml(Of Integer)(x, "lockToStationId", -1)

        Return True
    End Function

    ''' <summary>
    ''' Only the lock id is saved, under the same element name that SetXml reads. A station chosen
    ''' without a lock is therefore not restored.
    ''' </summary>
    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Dim x As New XElement("nowPlayingViewSettings")

        x.Add(XmlFn.ToXElement(LockToStationId, "lockToStationId"))

        Return x
    End Function
#End Region
#Region " Private Properties "

    Private _ActiveStationInfo As ActiveStationInfo
    Public Property ActiveStationInfo As ActiveStationInfo
        Get
            Return _ActiveStationInfo
        End Get
        Set(Value As ActiveStationInfo)
            ' Every non-null station triggers a background load of the contacts that have login
            ' names. The lambda uses Value rather than the field, so it always loads for the
            ' station that started it.
            If _ActiveStationInfo Is Nothing OrElse Not _ActiveStationInfo.Equals(Value) Then
                _ActiveStationInfo = Value
                NotifyPropertyChanged("ActiveStationInfo")
                If Value IsNot Nothing Then
                    Task.Run(Async Function()
                                 AllUsers = Await Value.DirectoryDatabase.ReadContactsWithLoginNameAsync(True)
                             End Function)
                End If
            End If
        End Set
    End Property

    Private _StationSettings As StationSettings
    Public Property StationSettings As StationSettings
        Get
            Return _StationSettings
        End Get
        Set(Value As StationSettings)
            If _StationSettings Is Nothing OrElse Not _StationSettings.Equals(Value) Then
                _StationSettings = Value
                NotifyPropertyChanged("StationSettings")
            End If
        End Set
    End Property

#Region " Current OCP Items "


    Private WithEvents _StationCurrentInfo As StationCurrentInformation
#End Region


#End Region
#Region " Public Properties "

    Private _AllUsers As List(Of Contact)
    Public Property AllUsers As List(Of Contact)
        Get
            Return _AllUsers
        End Get
        Set(Value As List(Of Contact))
            ' Stores a copy sorted by Name. The combo box work is sent to the UI thread because
            ' the setter normally runs on the background task. ItemsSource is set before the
            ' selection is rebuilt so that the selected contacts exist in the source.
            If _AllUsers Is Nothing OrElse Not _AllUsers.Equals(Value) Then
                _AllUsers = Value
                If _AllUsers IsNot Nothing Then
                    _AllUsers = _AllUsers.OrderBy(Function(c) c.Name).ToList
                    DispatchService.InvokeAsync(Sub()
                                                    ShowPresenterComboBox.ItemsSource = _AllUsers
                                                    UpdatePresentersFromAllUsers()


                                                End Sub)

                End If
                NotifyPropertyChanged("AllUsers")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies the shared title and reference into the editable fields, replacing any unsent edits,
    ''' or clears them when there is no show info. The presenter names and the combo selection are
    ''' not refreshed here.
    ''' </summary>
    Private Sub _StationCurrentInfo_ShowInfoChanged(sender As StationCurrentInformation, e As EventArgs) Handles _StationCurrentInfo.ShowInfoChanged
        Dim ShowInfo As ShowInformation = sender?.ShowInformation

        If ShowInfo IsNot Nothing Then

            With ShowInfo
                ShowTitle = ShowInfo.ShowTitle
                ShowReference = ShowInfo.Reference
            End With

        Else
            ShowTitle = ""
            ShowReference = ""

        End If

    End Sub

    ''' <summary>
    ''' The editors receive deep copies, so edits do not touch the shared list until the user sends
    ''' them. For example, with 3 live items, items 0 and 1 are copied and item 2 is ignored. With 1
    ''' live item, next becomes a blank log item, or Nothing when no station log exists. With an
    ''' empty list, now playing becomes Nothing.
    ''' </summary>
    Private Sub _StationCurrentInfo_CurrentOCPItemsChanged(sender As StationCurrentInformation, e As EventArgs) Handles _StationCurrentInfo.CurrentOCPItemsChanged
        If sender?.CurrentOcpLogItems Is Nothing Then Return

        Dim CurrentItems = sender.GetCurrentOcpLogItems(True)
        NowPlayingItem.LogItem = CurrentItems.FirstOrDefault?.DeepCopy
        If CurrentItems.Count > 1 Then

            NextToPlayItem.LogItem = CurrentItems.Skip(1).First?.DeepCopy

        Else

            NextToPlayItem.LogItem = _ActiveStationInfo? _
                                  .MyriadLog? _
                                  .GetNewLogItemFromMediaItem(New MediaItem)
        End If
        CurrentItems = Nothing
    End Sub

    ''' <summary>
    ''' Placeholders so that bindings have an object before DoStartup replaces them.
    ''' </summary>
    Private _NowPlayingItem As New NowPlayingEditorItem(0, New LogItem With {.MediaItem = New MediaItem})
    Public Property NowPlayingItem As NowPlayingEditorItem
        Get
            Return _NowPlayingItem
        End Get
        Set(value As NowPlayingEditorItem)
            If _NowPlayingItem Is Nothing OrElse Not _NowPlayingItem.Equals(value) Then

                _NowPlayingItem = value
                NotifyPropertyChanged("NowPlayingItem")
            End If
        End Set
    End Property

    Private _NextToPlayItem As New NowPlayingEditorItem(1, New LogItem With {.MediaItem = New MediaItem})
    Public Property NextToPlayItem As NowPlayingEditorItem
        Get
            Return _NextToPlayItem
        End Get
        Set(value As NowPlayingEditorItem)
            If _NextToPlayItem Is Nothing OrElse Not _NextToPlayItem.Equals(value) Then

                _NextToPlayItem = value
                NotifyPropertyChanged("NextToPlayItem")
            End If
        End Set
    End Property

    Private _BrowseForMediaItemCommand As New DelegateCommand(Of NowPlayingEditorItem)(AddressOf BrowseForMediaItem, AddressOf CanBrowseForMediaItem)
    Public ReadOnly Property BrowseForMediaItemCommand As DelegateCommand(Of NowPlayingEditorItem)
        Get
            Return _BrowseForMediaItemCommand
        End Get
    End Property

    Private Function CanBrowseForMediaItem(item As NowPlayingEditorItem) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Expects ActiveStationInfo to be set. Only the MediaId of the edited log item changes, and
    ''' its other details stay stale until the fill command reloads them from that id.
    ''' </summary>
    Private Sub BrowseForMediaItem(item As NowPlayingEditorItem)
        If item Is Nothing Then Return

        Dim newmediaitem = DbCoreUIShared.BrowseForMediaItem(ActiveStationInfo.MyriadDatabase, AttributesStationId, CurrentUser, Me, item.LogItem.MediaId, MediaContentTypesEnum.Audio)
        If newmediaitem Is Nothing Then
            Return
        End If

        item.LogItem.MediaId = newmediaitem.MediaId
    End Sub

    Private _FillWithMediaItemCommand As New DelegateCommand(Of NowPlayingEditorItem)(AddressOf FillWithMediaItemAsync, AddressOf CanFillWithMediaItem)
    Public ReadOnly Property FillWithMediaItemCommand As DelegateCommand(Of NowPlayingEditorItem)
        Get
            Return _FillWithMediaItemCommand
        End Get
    End Property

    Private Function CanFillWithMediaItem(item As NowPlayingEditorItem) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Reloads the media item for the editor's MediaId and builds a fresh LogItem from it. It uses
    ''' the station log's builder when there is one, and otherwise fills a blank LogItem statically,
    ''' giving up if that fill fails. The station is captured before the await so that a station
    ''' change during the read does not mix stations.
    ''' </summary>
    Private Async Sub FillWithMediaItemAsync(item As NowPlayingEditorItem)
        If item Is Nothing Then Return

        Dim activeinfo = ActiveStationInfo
        Dim newmediaitem As MediaItem = (Await activeinfo.MyriadDatabase.MediaBasic.ReadItemAsync(item.LogItem.MediaId, StationId, AttributesStationId, MediaItemAdditionalInfoEnum.None, MediaItemExtraInfoEnum.None, True))?.Result

        If newmediaitem IsNot Nothing Then
            Dim newlogitem As LogItem
            If activeinfo.MyriadLog IsNot Nothing Then
                newlogitem = activeinfo.MyriadLog.GetNewLogItemFromMediaItem(newmediaitem)
            Else
                newlogitem = New LogItem
                ' The static fill needs the database and both the station and family ids, because
                ' no log instance supplies them.
                If Not MyriadLog.FillLogItemFromMediaItem(newlogitem, newmediaitem, newmediaitem.ItemType, MyriadLog.FillLogItemChainTypeEnum.UseMediaItemSetting, activeinfo.MyriadDatabase, activeinfo.StationInfo.StationId, activeinfo.StationInfo.FamilyStationId) Then
                    Return
                End If
            End If

            If newlogitem IsNot Nothing Then item.LogItem = newlogitem
            activeinfo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Looks up the live info again instead of using the cached field, and reads under the same
    ''' lock that the send button writes under.
    ''' </summary>
    Private Sub FillWithCurrentItem(item As NowPlayingEditorItem)
        If item Is Nothing Then Return
        Dim activeinfo = ActiveStationInfo
        If activeinfo Is Nothing Then Return
        Dim connection = MyriadConnectionBase.GetStationCurrentInfo(activeinfo.StationInfo.StationId)
        If connection Is Nothing Then
            MessageBox.Show(MyriadDatabaseCore6.My.Resources.DatabaseResources.NowPlayingInformationForThisStationCouldNotBeFoundText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            ExitMethod2(DebugMode.Framework, $"Could not get current station Info for {activeinfo.StationInfo.StationId}")
            Return
        End If

        With connection
            SyncLock .CurrentOcpLogItemsLock
                ' The editor's index selects the slot. For example, the next editor (index 1) with
                ' a single live entry finds 1 > 1 is false and gets a blank item.
                If Not .CurrentOcpLogItems.Count > item.ItemIndex Then
                    item.LogItem = Me.ActiveStationInfo _
                                  ?.MyriadLog _
                                  ?.GetNewLogItemFromMediaItem(New MediaItem)
                Else
                    ' This assigns a DeepCopy of the list entry, like the change handler.
                    item.LogItem = .CurrentOcpLogItems.Skip(item.ItemIndex).FirstOrDefault?.DeepCopy
                End If

            End SyncLock
        End With

        activeinfo = Nothing

    End Sub

    Private Function CanFillWithCurrentItem(item As NowPlayingEditorItem) As Boolean
        Return True
    End Function

    Private _FillWithCurrentItemCommand As New DelegateCommand(Of NowPlayingEditorItem)(AddressOf FillWithCurrentItem, AddressOf CanFillWithCurrentItem)
    Public ReadOnly Property FillWithCurrentItemCommand As DelegateCommand(Of NowPlayingEditorItem)
        Get
            Return _FillWithCurrentItemCommand
        End Get
    End Property

    ''' <summary>
    ''' Produces a blank log item, or Nothing when there is no station log.
    ''' </summary>
    Private Sub ClearItem(item As NowPlayingEditorItem)
        If item IsNot Nothing Then item.LogItem = Me.ActiveStationInfo?.MyriadLog?.GetNewLogItemFromMediaItem(New MediaItem)
    End Sub

    Private Function CanClearItem(item As NowPlayingEditorItem) As Boolean
        Return True
    End Function

    Private _ClearItemCommand As New DelegateCommand(Of NowPlayingEditorItem)(AddressOf ClearItem, AddressOf CanClearItem)
    Public ReadOnly Property ClearItemCommand As DelegateCommand(Of NowPlayingEditorItem)
        Get
            Return _ClearItemCommand
        End Get
    End Property

    ''' <summary>
    ''' All four checks must pass: a user is set, now-playing settings exist, manual update is
    ''' enabled there, and the user's station-connection permission allows it. Change notice is
    ''' raised only from the CurrentUser setter and from DoStartup.
    ''' </summary>
    Public ReadOnly Property IsManualUpdateAllowed As Boolean
        Get
            If CurrentUser Is Nothing Then Return False
            If StationSettings?.NowPlaying Is Nothing Then Return False
            If StationSettings?.NowPlaying.AllowManualUpdate = False Then Return False

            If Not CurrentUser.MyriadPermissions.StationConnections.CanUpdateNowPlayingInformation Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The selected tab decides what is sent: tab 0 sends now playing, tab 1 sends next to play,
    ''' and tab 2 sends show info. With any other index nothing is written, but the billboard step
    ''' and the metric still run.
    ''' </summary>
    Private Sub SendUpdateButton_Click(sender As Object, e As RoutedEventArgs) Handles SendUpdateButton.Click
        EnterMethod2(DebugMode.Framework, "")
        If ActiveStationInfo Is Nothing Then
            ExitMethod2(DebugMode.Framework, "No ActiveStation Info")
            Return
        End If

        Dim metricproperties As New Dictionary(Of String, String)
        Dim activeinfo = ActiveStationInfo
        Dim connection = MyriadConnectionBase.GetStationCurrentInfo(activeinfo.StationInfo.StationId)
        If connection Is Nothing Then
            MessageBox.Show(MyriadDatabaseCore6.My.Resources.DatabaseResources.NowPlayingInformationForThisStationCouldNotBeFoundText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            ExitMethod2(DebugMode.Framework, $"Could not get current station Info for {activeinfo.StationInfo.StationId}")
            Return
        End If
        Select Case NowPlayingItemTabControl.SelectedIndex

            Case 0, 1

                With connection
                    SyncLock .CurrentOcpLogItemsLock
                        If NowPlayingItemTabControl.SelectedIndex = 0 Then

                            'Always return the current OCP items
                            NowPlayingItem.LogItem.EstimatedStartDateTimeUtc = DateTime.UtcNow

                            If Not .CurrentOcpLogItems.Count > 0 Then
                                .CurrentOcpLogItems.Add(NowPlayingItem.LogItem)
                            Else
                                .CurrentOcpLogItems(0) = NowPlayingItem.LogItem
                            End If

                        ElseIf NowPlayingItemTabControl.SelectedIndex = 1 Then

                            'Always return the current OCP items
                            If Not .CurrentOcpLogItems.Count > 1 Then
                                ' Pads slot 0 with a blank item so that next lands at index 1. For
                                ' example, sending next into an empty list gives [blank, next].
                                If .CurrentOcpLogItems.Count = 0 Then .CurrentOcpLogItems.Add(New LogItem With {.MediaItem = New MediaItem})
                                .CurrentOcpLogItems.Add(NextToPlayItem.LogItem)
                            Else
                                .CurrentOcpLogItems(1) = NextToPlayItem.LogItem
                            End If

                        End If

                    End SyncLock
                End With

                ' The first flag is set here for the OCP items, while the show-info branch sets
                ' the second flag instead. The broadcasts that follow are started without being
                ' awaited.
                MyriadConnectionBase.SynchroniseStationCurrentInfo(activeinfo.StationInfo.StationId, True, False, Nothing)

                ' The media engine receives the whole current list serialised as JSON, not only
                ' the edited entry.
                activeinfo.MediaEngine?.RemoteMediaEngineClient?.SetNowPlayingAsync(JsonConvert.SerializeObject(connection.GetCurrentOcpLogItems(True)))

                For Each link As MyriadConnectionBase In activeinfo.ExternalConnections
                    link.SendCurrentAndNextLogItemsAsync()
                Next
                activeinfo.SplitManager?.SendCurrentAndNextLogItemsAsync()

            Case 2

                With connection
                    .ShowInformation.UserFullName = PresenterFullName
                    .ShowInformation.UserLoginName = PresenterLoginName
                    .ShowInformation.ShowTitle = ShowTitle
                    .ShowInformation.Reference = ShowReference

                    ' The presenter list is rebuilt from scratch, so the contacts selected in the
                    ' combo box replace any earlier presenters.
                    .ShowInformation.ShowPresenters = New List(Of Integer)
                    For Each item As Contact In ShowPresenterComboBox.SelectedItems
                        .ShowInformation.ShowPresenters.Add(item.Reference)
                    Next
                End With

                MyriadConnectionBase.SynchroniseStationCurrentInfo(activeinfo.StationInfo.StationId, False, True, Nothing)

                For Each link As MyriadConnectionBase In activeinfo.ExternalConnections
                    link.SendCurrentShowInfoAsync()
                Next
                activeinfo.SplitManager?.SendCurrentShowInfoAsync()

        End Select

        If activeinfo.MyriadLog IsNot Nothing Then
            If activeinfo.MyriadLog.StationSettings.NowPlaying.WriteBillboardFile Then
                ' Runs after either kind of update and writes the live item list as it stands
                ' after the edits.
                activeinfo.MyriadLog.WriteBillboardFileAsync(connection.GetCurrentOcpLogItems(True))
            End If
        End If
        activeinfo = Nothing

        MetricsWatcher.TrackEvent("SendUpdate", metricproperties, Nothing)
        ExitMethod2(DebugMode.Framework, "")
    End Sub

    Private _ShowReference As String
    Public Property ShowReference As String
        Get
            Return _ShowReference
        End Get
        Set(value As String)
            ' A Nothing backing value always passes the check, so the first assignment raises
            ' PropertyChanged even when the value is Nothing. The other text properties below
            ' follow the same rule.
            If _ShowReference Is Nothing OrElse Not _ShowReference.Equals(value) Then

                _ShowReference = value
                NotifyPropertyChanged("ShowReference")
            End If
        End Set
    End Property

    Private _ShowTitle As String
    Public Property ShowTitle As String
        Get
            Return _ShowTitle
        End Get
        Set(value As String)
            If _ShowTitle Is Nothing OrElse Not _ShowTitle.Equals(value) Then

                _ShowTitle = value
                NotifyPropertyChanged("ShowTitle")
            End If
        End Set
    End Property

    Private _PresenterLoginName As String
    Public Property PresenterLoginName As String
        Get
            Return _PresenterLoginName
        End Get
        Set(value As String)
            If _PresenterLoginName Is Nothing OrElse Not _PresenterLoginName.Equals(value) Then

                _PresenterLoginName = value
                NotifyPropertyChanged("PresenterLoginName")
            End If
        End Set
    End Property

    Private _PresenterFullName As String
    Public Property PresenterFullName As String
        Get
            Return _PresenterFullName
        End Get
        Set(value As String)
            If _PresenterFullName Is Nothing OrElse Not _PresenterFullName.Equals(value) Then

                _PresenterFullName = value
                NotifyPropertyChanged("PresenterFullName")
            End If
        End Set
    End Property

#End Region
#Region " IDropTarget Interface "

    ''' <summary>
    ''' Offers Copy only when the item under the pointer is a favourite item and the dragged data
    ''' resolves to a media item. NotHandled leaves the drop to default handling.
    ''' </summary>
    Private Sub IDropTarget_DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
            Return
        End If

        If Not TypeOf (dropInfo.TargetItem) Is MyriadPlayoutCore6.FavouriteItemViewModel Then
            dropInfo.NotHandled = True
            Return
        End If

        Dim dragitem = DbCoreUIShared.GetMediaItemFromObject(dropInfo.Data)
        If dragitem Is Nothing Then
            dropInfo.Effects = DragDropEffects.None
            Return
        End If

        dropInfo.Effects = DragDropEffects.Copy
    End Sub

    ''' <summary>
    ''' Which editor is filled depends on the visual target, either the now-playing or the
    ''' next-to-play content control. Any other target accepts the copy but changes nothing.
    ''' </summary>
    Private Sub IDropTarget_Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
            Return
        End If

        Dim mediaitem = DbCoreUIShared.GetMediaItemFromObject(dropInfo.Data)
        If mediaitem Is Nothing Then
            dropInfo.Effects = DragDropEffects.None
            Return
        End If

        Dim mediaid = mediaitem.MediaId

        ' A negative total length makes the builder receive Nothing instead of the media item.
        If mediaitem.TotalLength < TimeSpan.Zero Then
            'Patch for unknown length
            mediaitem = Nothing
        End If

        dropInfo.Effects = DragDropEffects.Copy

        If dropInfo.VisualTarget Is NowPlayingContentControl Then

            ' A deep copy keeps the new log item from sharing the dragged media object.
            NowPlayingItem.LogItem = ActiveStationInfo _
                ?.MyriadLog _
                ?.GetNewLogItemFromMediaItem(mediaitem?.DeepCopy)

        ElseIf dropInfo.VisualTarget Is NextToPlayContentControl Then

            NextToPlayItem.LogItem = ActiveStationInfo _
                ?.MyriadLog _
                ?.GetNewLogItemFromMediaItem(mediaitem?.DeepCopy)

        End If

    End Sub

#End Region

    Private Sub NowPlayingView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Sets the control's language from the thread culture, so bound dates and numbers are
        ' formatted for that culture.
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        ' Covers the case where the users finished loading before the control was loaded.
        UpdatePresentersFromAllUsers()
    End Sub
    ''' <summary>
    ''' Each presenter reference selects the first contact with the same Reference, and references
    ''' with no matching contact are skipped. For example, presenters [7, 12] with only contact 12
    ''' loaded select that one contact. The selection is cleared only when a presenter list exists.
    ''' </summary>
    Private Sub UpdatePresentersFromAllUsers()
        If AllUsers Is Nothing OrElse ActiveStationInfo Is Nothing Then Return

        If _StationCurrentInfo?.ShowInformation?.ShowPresenters IsNot Nothing Then
            ShowPresenterComboBox.SelectedItems.Clear()
            For Each presenter In _StationCurrentInfo.ShowInformation.ShowPresenters

                For Each user In AllUsers
                    If user.Reference = presenter Then
                        ShowPresenterComboBox.SelectedItems.Add(user)
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub

End Class
