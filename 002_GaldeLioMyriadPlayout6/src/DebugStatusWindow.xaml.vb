' Builds a debug status window that exposes the application's media players, recorders, split
' managers, mixer interface and per-station queue data as bindable properties. When the window
' loads, it reads these from the running application and wraps each active station in a
' DebugActiveStationInfo. Each wrapper copies the station's active queue items and current
' information, then listens for their change events. Station list changes are replayed onto a
' local ObservableCollection one at a time, behind a semaphore. The shared DisplayCommand opens or
' reuses the window, and closing the window detaches every wrapper so station events stop reaching
' it.
Imports System.Collections.ObjectModel
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.SmoothStream6
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports Prism.Commands

Partial Public Class DebugStatusWindow
    Implements INotifyPropertyChanged

    Private ReadOnly _WindowWatcher = New WindowWatcher(Me)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _MediaPlayers As MediaPlayers
    Public Property MediaPlayers() As MediaPlayers
        Get
            Return _MediaPlayers
        End Get
        Set(ByVal value As GaldeLio.MyriadMediaEngineCore6.MediaPlayers)
            ' Notifies only when the value changes by Equals, but any assignment while the field
            ' is still Nothing notifies, even if the new value is also Nothing. The other setters
            ' in this file use the same pattern.
            If _MediaPlayers Is Nothing OrElse _MediaPlayers.Equals(value) = False Then
                _MediaPlayers = value
                NotifyPropertyChanged("MediaPlayers")
            End If
        End Set
    End Property

    Private _MediaRecorders As MediaDevices
    Public Property MediaRecorders() As MediaDevices
        Get
            Return _MediaRecorders
        End Get
        Set(ByVal value As MediaDevices)
            If _MediaRecorders Is Nothing OrElse _MediaRecorders.Equals(value) = False Then
                _MediaRecorders = value
                NotifyPropertyChanged("MediaRecorders")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Wraps one active station for binding, keeping a local mirror of its active queue items and
    ''' its current information, which can be refreshed on demand.
    ''' </summary>
    Public Class DebugActiveStationInfo
        Implements INotifyPropertyChanged

        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Private _ActiveStationInfo As ActiveStationInfo
        Public Property ActiveStationInfo() As ActiveStationInfo
            Get
                Return _ActiveStationInfo
            End Get
            Set(ByVal value As ActiveStationInfo)
                ' Unlike the other setters, this one raises no change notification, so bindings
                ' only see the value set in the constructor.
                _ActiveStationInfo = value
            End Set
        End Property

        ''' <summary>
        ''' Declared WithEvents so that assigning the station's QaeItems hooks
        ''' _StationQaeItems_ListChanged, and assigning Nothing unhooks it.
        ''' </summary>
        Private WithEvents _StationQaeItems As QaeItems
        Private _QaeItems As New ObservableCollection(Of QaeBaseItem)

        Public ReadOnly Property QaeItems() As ObservableCollection(Of QaeBaseItem)
            Get
                Return _QaeItems
            End Get
        End Property

        Public Sub New(station As ActiveStationInfo)
            Me.ActiveStationInfo = station

            ' Each null-conditional step yields Nothing if the station, its queue or its active
            ' items are missing, and then no items are copied.
            Dim activeItems As List(Of QaeBaseItem) = station?.Qae?.ActiveItems?.GetAllItems()
            If activeItems IsNot Nothing AndAlso activeItems.Count > 0 Then
                QaeItems.AddRange(activeItems)
            End If

            ' Loads current information before the queue subscription below, so CurrentInformation
            ' and CurrentOcpLogItems are filled as soon as the wrapper exists.
            RefreshCurrentInformation()

            ' Subscribes only after the snapshot has been copied, so later ListChanged events are
            ' applied on top of that starting content.
            _StationQaeItems = station?.Qae?.ActiveItems

        End Sub

        ''' <summary>
        ''' Releases the ListChanged and CurrentOCPItemsChanged handlers from the station's objects.
        ''' </summary>
        Friend Sub DetachFromStation()
            _StationQaeItems = Nothing
            _CurrentInformation = Nothing
        End Sub

        Private WithEvents _CurrentInformation As StationCurrentInformation
        Public Property CurrentInformation() As StationCurrentInformation
            Get
                Return _CurrentInformation
            End Get
            Set(ByVal value As StationCurrentInformation)
                If _CurrentInformation Is Nothing OrElse _CurrentInformation.Equals(value) = False Then
                    _CurrentInformation = value
                    NotifyPropertyChanged("CurrentInformation")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Whenever the station reports a change to its OCP items, the log item list is re-read
        ''' from the same object, replacing the bound list.
        ''' </summary>
        Private Sub _CurrentInformation_CurrentOCPItemsChanged(sender As StationCurrentInformation, e As EventArgs) Handles _CurrentInformation.CurrentOCPItemsChanged
            CurrentOcpLogItems = sender.GetCurrentOcpLogItems(False)
        End Sub

        Private _CurrentOcpLogItems As List(Of MyriadDatabaseCore6.LogItem)
        Public Property CurrentOcpLogItems() As List(Of MyriadDatabaseCore6.LogItem)
            Get
                Return _CurrentOcpLogItems
            End Get
            Set(ByVal value As List(Of MyriadDatabaseCore6.LogItem))
                If _CurrentOcpLogItems Is Nothing OrElse _CurrentOcpLogItems.Equals(value) = False Then
                    _CurrentOcpLogItems = value
                    NotifyPropertyChanged("CurrentOcpLogItems")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Built in a field initializer from an instance method, so each wrapper has its own
        ''' command bound to its own station.
        ''' </summary>
        Private _RefreshCurrentInformationCommand As New DelegateCommand(AddressOf RefreshCurrentInformation)
        Public ReadOnly Property RefreshCurrentInformationCommand() As DelegateCommand
            Get
                Return _RefreshCurrentInformationCommand
            End Get
        End Property

        Private Sub RefreshCurrentInformation()
            ' Fetches a fresh object by station id. Because _CurrentInformation is WithEvents,
            ' this assignment also moves the CurrentOCPItemsChanged subscription to the new
            ' object.
            CurrentInformation = MyriadConnectionBase.GetStationCurrentInfo(ActiveStationInfo.StationInfo.StationId)
            ' If the lookup returned Nothing, the log items become Nothing as well.
            CurrentOcpLogItems = CurrentInformation?.GetCurrentOcpLogItems(False)
        End Sub

        ''' <summary>
        ''' Initial count 1, so only one queued update runs against QaeItems at a time, even when
        ''' the async callbacks overlap.
        ''' </summary>
        Private _QaeActiveItemSemaphore As New SemaphoreSlim(1)
        Private Sub _StationQaeItems_ListChanged(sender As QaeItems, e As Specialized.NotifyCollectionChangedEventArgs) Handles _StationQaeItems.ListChanged
            ' Each change is handed to DispatchService rather than applied on the raising thread,
            ' and waits its turn on the semaphore before touching QaeItems.
            DispatchService.InvokeAsync(Async Sub()
                                            Await _QaeActiveItemSemaphore.WaitAsync()
                                            Try
                                                Select Case e.Action
                                                    Case Specialized.NotifyCollectionChangedAction.Add
                                                        ' Inserts each new item at consecutive positions
                                                        ' from NewStartingIndex. For example, two items at
                                                        ' index 3 land at 3 and 4, in the station's order.
                                                        For c As Integer = 0 To e.NewItems.Count - 1
                                                            QaeItems.Insert(e.NewStartingIndex + c, e.NewItems(c))
                                                        Next c
                                                    Case Specialized.NotifyCollectionChangedAction.Remove
                                                        For Each item In e.OldItems
                                                            QaeItems.Remove(item)
                                                        Next
                                                    Case Specialized.NotifyCollectionChangedAction.Replace
                                                        ' Re-reads the item from the station list at that
                                                        ' index instead of using e.NewItems. An index past
                                                        ' the end of the local copy is ignored.
                                                        If e.NewStartingIndex < QaeItems.Count Then QaeItems(e.NewStartingIndex) = sender.GetItem(e.NewStartingIndex)
                                                    Case Specialized.NotifyCollectionChangedAction.Move
                                                        ' Moves only when both indices exist in the local
                                                        ' copy; otherwise the change is dropped.
                                                        If e.OldStartingIndex < QaeItems.Count And e.NewStartingIndex < QaeItems.Count Then
                                                            QaeItems.Move(e.OldStartingIndex, e.NewStartingIndex)
                                                        End If
                                                    Case Specialized.NotifyCollectionChangedAction.Reset
                                                        ' Reset only empties the mirror; nothing is reloaded
                                                        ' from the station.
                                                        QaeItems.Clear()
                                                End Select
                                            Catch ex As Exception
                                            Finally
                                                ' Released in Finally so that a failed update cannot
                                                ' leave later queued updates waiting forever.
                                                _QaeActiveItemSemaphore.Release()
                                            End Try
                                        End Sub)
        End Sub

    End Class

    Private _AllStations As New ObservableCollection(Of DebugActiveStationInfo)
    Public ReadOnly Property AllStations() As ObservableCollection(Of DebugActiveStationInfo)
        Get
            Return _AllStations
        End Get
    End Property

    Private _AllSplitManagers As List(Of ISplitManager)
    Public Property AllSplitManagers() As List(Of ISplitManager)
        Get
            Return _AllSplitManagers
        End Get
        Set(ByVal value As List(Of ISplitManager))
            If _AllSplitManagers Is Nothing OrElse _AllSplitManagers.Equals(value) = False Then
                _AllSplitManagers = value
                NotifyPropertyChanged("AllSplitManagers")
            End If
        End Set
    End Property

    Private _MixerInterface As MixerInterface
    Public Property MixerInterface() As MixerInterface
        Get
            Return _MixerInterface
        End Get
        Set(ByVal value As MixerInterface)
            If _MixerInterface Is Nothing OrElse _MixerInterface.Equals(value) = False Then
                _MixerInterface = value
                NotifyPropertyChanged("MixerInterface")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes through the shared AudioPlayer.SMXVersion and raises no notification of its own.
    ''' </summary>
    Public ReadOnly Property SMXVersion() As AudioPlayer.SmxVersionEnum
        Get
            Return AudioPlayer.SMXVersion
        End Get
    End Property

    ''' <summary>
    ''' hooks up the switch between light and dark modes
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' The background hook is only applied in the dark theme.
        If TelerikMethods.Current.IsDarkTheme Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

    Private Sub DebugStatusWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        'This enure that WPF window has the correct layout direction
        Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

        ' These values come from the running application at load time and stay the same until code
        ' assigns them again.
        MediaPlayers = My.Application.MediaEngine.MediaPlayers
        MediaRecorders = My.Application.MediaEngine.MediaRecorders

        ' One wrapper per active station. Each wrapper subscribes to its station's events until
        ' DetachFromStation is called on close.
        For Each activeStation In My.Application.ActiveStations.Values
            AllStations.Add(New DebugActiveStationInfo(activeStation))
        Next

        Dim allrouters As List(Of ISplitManager) = SplitManagers.GetAllSplitManagers
        ' With no split managers, AllSplitManagers stays Nothing rather than becoming an empty
        ' list.
        If allrouters IsNot Nothing AndAlso allrouters.Count > 0 Then
            AllSplitManagers = allrouters
        End If

        MixerInterface = My.Application.MixerInterface

    End Sub

    Public Shared Property DisplayCommand() As New DelegateCommand(Of Window)(AddressOf ExecuteDisplay)
    ''' <summary>
    ''' Reuses an already open DebugStatusWindow if GetExistingWindow finds one, so at most one is
    ''' shown through this path. Owner is set only on a newly created window.
    ''' </summary>
    Public Shared Sub ExecuteDisplay(owner As Window)
        Dim f As DebugStatusWindow = GetExistingWindow(Of DebugStatusWindow)("")
        If f Is Nothing Then
            f = New DebugStatusWindow() With {.Owner = owner}
        End If
        f.Show()
        ' Restores a minimized window before bringing it forward and activating it.
        f.WindowState = WindowState.Normal
        f.BringIntoView()
        f.Activate()
    End Sub

    Private Sub DebugStatusWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Clearing each wrapper's WithEvents fields removes its handlers from station objects that
        ' outlive this window.
        For Each stationWrapper In AllStations
            stationWrapper.DetachFromStation()
        Next
        AllStations.Clear()
    End Sub
End Class
