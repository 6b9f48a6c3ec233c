' Keeps the objects one station needs for playout (database, log, on-air control, split manager,
' web service host, external connections, hardware and directory database) and exposes them as
' change-notifying properties for binding. Setters that swap in a new on-air control or split
' manager pass its current status through that object's own handler, so station state catches up
' without waiting for the next event. Split manager events go to the web service host, and
' hardware line events go to ProcessHwLineEvent. The constructor wires the members that come from
' the database. Terminate drops the references, and an auto-schedule command cancels a pending run
' or shows the progress of a running one.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Security.AccessControl
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Directory6
Imports GaldeLio.Encoder1.Core.Model
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6.BoothTallyWindow
Imports GaldeLio.MyriadPlayout6.Connections
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.SmoothStream6
Imports System.Windows.Threading.DispatcherTimer
Imports GaldeLio.MyriadPlayout6.src.BreakFormat
Imports Microsoft.VisualBasic.Logging

Partial Public Class ActiveStationInfo
    Implements INotifyPropertyChanged

#Region "Telemetry Watcher"
    ''' <summary>
    ''' The watcher for this class.
    ''' </summary>
    Private _MetricsWatcher As New ObjectWatcher(Me)
#End Region

    'AutoSchedule
    Private _UpdateScheduledUntilCaptionCommand As New Prism.Commands.DelegateCommand(AddressOf UpdateScheduledUntilCaption, AddressOf CanUpdateScheduledUntilCaption)

    Private _ScheduledUntilCaption As String = Localisation.My.Resources.GeneralResources.NotApplicableInitialsText

    Public Property AutoScheduleStartCountDownCaption As String
        Get
            Return _AutoScheduleStartCountDownCaption
        End Get
        Set(value As String)
            ' Because the first test uses Or rather than OrElse, both sides are evaluated. While
            ' the field is Nothing, any value, even Nothing, is stored and raises change;
            ' otherwise only a different value does.
            If _AutoScheduleStartCountDownCaption Is Nothing Or (_AutoScheduleStartCountDownCaption IsNot Nothing AndAlso Not _AutoScheduleStartCountDownCaption.Equals(value)) Then
                _AutoScheduleStartCountDownCaption = value
                NotifyPropertyChanged("AutoScheduleStartCountDownCaption")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Whether this command is enabled follows _AutoScheduleStatus through
    ''' CanExecuteAutoScheduleAction.
    ''' </summary>
    Private _AutoScheduleActionCommand As New Prism.Commands.DelegateCommand(AddressOf ExecuteAutoScheduleAction, AddressOf CanExecuteAutoScheduleAction)
    ''' <summary>
    ''' An initial count of 1 lets only one holder in at a time when callers wait on it.
    ''' </summary>
    Private ReadOnly CheckScheduleAheadActive As New SemaphoreSlim(1)

    Public ReadOnly Property AutoScheduleActionCommand As Prism.Commands.DelegateCommand
        Get
            Return _AutoScheduleActionCommand
        End Get
    End Property

    ''' <summary>
    ''' NotStarted and Cancelled disable the action, and every other status, including Pending and
    ''' Running, enables it.
    ''' </summary>
    Private Function CanExecuteAutoScheduleAction() As Boolean

        Select Case _AutoScheduleStatus
            Case AutoScheduleStatusEnum.NotStarted, AutoScheduleStatusEnum.Cancelled
                Return False
            Case Else
                Return True
        End Select
    End Function


    ''' <summary>
    ''' A pending run is stopped twice over: its status is set to Cancelled, and its token source,
    ''' which may be Nothing, is signalled. For a running run, _IsAutoSchedulingProgressVisible
    ''' makes sure the docked progress bar is added only once, however often the command runs. Other
    ''' statuses do nothing.
    ''' </summary>
    Private Sub ExecuteAutoScheduleAction()
        Select Case _AutoScheduleStatus
            Case AutoScheduleStatusEnum.Pending
                AutoScheduleStatus = AutoScheduleStatusEnum.Cancelled
                AutoScheduleAheadCTS?.Cancel()
            Case AutoScheduleStatusEnum.Running
                If Not _IsAutoSchedulingProgressVisible Then
                    _IsAutoSchedulingProgressVisible = True
                    AppCallback?.DisplayDockedProgressBar(Me, _AutoSchedulingProgress)
                End If
        End Select
    End Sub

    Public Property SplitManager As ISplitManager
        Get
            Return _SplitManager
        End Get
        Set(value As ISplitManager)
            ' Same Or test as the caption setter. After the swap, the new manager's current
            ' connection status is replayed through the status handler, and HasOwnSplitManager is
            ' re-announced because it depends on the manager.
            If _SplitManager Is Nothing Or (_SplitManager IsNot Nothing AndAlso Not _SplitManager.Equals(value)) Then
                _SplitManager = value
                If _SplitManager IsNot Nothing Then
                    _SplitManager_ConnectionStatusChangedEvent(_SplitManager, _SplitManager.ConnectionStatus)
                End If
                NotifyPropertyChanged("SplitManager")
                NotifyPropertyChanged("HasOwnSplitManager")
            End If
        End Set
    End Property

    Public ReadOnly Property HasOwnSplitManager As Boolean
        Get
            If _SplitManager Is Nothing Then
                Return False
            End If
            ' True only when the manager's StationId matches this station's: a manager with id 3
            ' gives True on station 3 and False on station 5.
            Return (_SplitManager.StationId = StationInfo.StationId)
        End Get
    End Property

    Private Sub _Network_SplitGroupNotification(sender As ISplitManager, e As SplitGroupNotificationEventArgs) Handles _SplitManager.SplitGroupNotification
        ' Only concrete Splits.SplitManager senders are forwarded; other ISplitManager
        ' implementations are ignored here.
        If TypeOf sender Is Splits.SplitManager Then _WebServiceHost?.SendSplitManagerGroupNotification(sender, e)
    End Sub

    Private Sub _SplitManager_SplitAdvertBreakNotification(sender As ISplitManager, e As SplitBreakNotificationEventArgs) Handles _SplitManager.SplitBreakNotification
        If TypeOf sender Is Splits.SplitManager Then _WebServiceHost?.SendSplitManagerBreakNotification(sender, e)
    End Sub

    Private Sub _SplitManager_SplitBreaksInformation(sender As ISplitManager, e As SplitBreakInfoEventArgs) Handles _SplitManager.SplitBreaksInformation
        ' Breaks information is forwarded only for Main stations, and only once the database,
        ' station and web service host are all set.
        If MyriadDatabase IsNot Nothing AndAlso StationInfo IsNot Nothing AndAlso _WebServiceHost IsNot Nothing Then
            Select Case StationInfo.StationType
                Case StationInfo.StationTypeEnum.Main
                    _WebServiceHost.SendSplitManagerBreaksInformationNotification(sender, e)
            End Select
        End If
    End Sub

    Public ReadOnly Property ExternalConnections As ObservableCollection(Of MyriadConnectionBase)
        Get
            Return _ExternalConnections
        End Get
    End Property

    Public ReadOnly Property EnabledExternalConnections As ObservableCollection(Of MyriadConnectionBase)
        Get
            If _ExternalConnections Is Nothing Then Return Nothing
            ' Each read builds a new collection of the connections whose settings are enabled, so
            ' adding to or removing from the result does not change _ExternalConnections.
            Return New ObservableCollection(Of MyriadConnectionBase)(_ExternalConnections.Where(Function(c) c.Settings.EffectiveEnabled))
        End Get
    End Property

    ''' <summary>
    ''' Built fresh on each read. DirectCast throws if a connection typed Encoder1 is not a
    ''' BREncoder1ServiceConnection, and the same holds for Ocp6 in Ocps.
    ''' </summary>
    Public ReadOnly Property Encoders As List(Of BREncoder1ServiceConnection)
        Get
            If _ExternalConnections Is Nothing Then Return Nothing
            Return _ExternalConnections.Where(Function(e) e.ConnectionType = MyriadCore6.Connections.ConnectionTypeEnum.Encoder1).Select(Function(e) DirectCast(e, BREncoder1ServiceConnection)).ToList
        End Get
    End Property

    Public ReadOnly Property Ocps As List(Of Connections.Ocp6Connection)
        Get
            If _ExternalConnections Is Nothing Then Return Nothing
            Return _ExternalConnections.Where(Function(e) e.ConnectionType = MyriadCore6.Connections.ConnectionTypeEnum.Ocp6).Select(Function(e) DirectCast(e, Connections.Ocp6Connection)).ToList
        End Get
    End Property

    Private Sub _ExternalConnections_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _ExternalConnections.CollectionChanged
        ' These three lists are derived from the collection on each read, so announcing them makes
        ' bindings read them again.
        NotifyPropertyChanged("EnabledExternalConnections")
        NotifyPropertyChanged("Encoders")
        NotifyPropertyChanged("Ocps")
        ' A connection added while the station is on air (the station open adds them after taking
        ' control) connects at once; an OCP connection's status drives the OCP status lines.
        For Each connection In If(e.NewItems, New List(Of Object)).OfType(Of MyriadConnectionBase)()
            If TypeOf connection Is Connections.Ocp6Connection Then AddHandler connection.ConnectionStatusChangedEvent, AddressOf _OcpSE_ConnectionStatusChangedEvent
            If _OnAir IsNot Nothing AndAlso _OnAir.IsController Then connection.RequestConnection(True)
        Next
    End Sub

    Public Property WebServiceHost As Connections.WebServiceHost
        Get
            Return _WebServiceHost
        End Get
        Set(value As Connections.WebServiceHost)
            If _WebServiceHost Is Nothing OrElse Not _WebServiceHost.Equals(value) Then
                _WebServiceHost = value
                ' The station's Qae is given only to a host that has none yet, so a host that
                ' already carries one keeps it.
                If _Qae IsNot Nothing AndAlso _WebServiceHost IsNot Nothing AndAlso _WebServiceHost.Qae Is Nothing Then
                    _WebServiceHost.Qae = Qae
                End If
                NotifyPropertyChanged("WebServiceHost")
            End If
        End Set
    End Property

    Public Property MixerInterface As MixerInterface
        Get
            Return _MixerInterface
        End Get
        Set(value As MixerInterface)
            If _MixerInterface Is Nothing OrElse Not _MixerInterface.Equals(value) Then
                _MixerInterface = value
                NotifyPropertyChanged("MixerInterface")
            End If
        End Set
    End Property

    Public Property OnAir As OnAirControl
        Get
            Return _OnAir
        End Get
        Set(value As OnAirControl)
            ' Here OrElse is used, but the effect matches the Or setters: a Nothing field accepts
            ' any value.
            If _OnAir Is Nothing OrElse Not _OnAir.Equals(value) Then
                _OnAir = value
                If _OnAir IsNot Nothing Then
                    ' Replays the new control's current status through the status handler so
                    ' dependent state reflects it at once.
                    _OnAir_StatusChangedEvent(_OnAir, _OnAir.Status)
                End If

                NotifyPropertyChanged("OnAir")
            End If
        End Set
    End Property

    Private Sub _OnAir_IsControlRequestedChangedEvent(sender As OnAirControl) Handles _OnAir.IsControlRequestedChangedEvent
        ' An event is queued without waiting, only when control is being requested and a directory
        ' database is set. An empty name stands in when there is no station.
        If _DirectoryDatabase IsNot Nothing AndAlso sender.IsControlRequested Then My.Application.AddEventToDirectoryAsync(New EventItem(2001, 101, If(StationInfo?.StationName, ""), "", DirectoryEventStatusEnum.StandBy))
    End Sub

    Public Property HardwareManager As HardwareManager
        Get
            Return _HardwareManager
        End Get
        Set(value As HardwareManager)
            If _HardwareManager Is Nothing OrElse Not _HardwareManager.Equals(value) Then
                _HardwareManager = value
                NotifyPropertyChanged("HardwareManager")
            End If
        End Set
    End Property

    Private Sub _HardwareManager_LineEvent(sender As HardwareManager, lineAssignment As HardwareManagerBase.LineAssignment, ev As HardwareEvent) Handles _HardwareManager.LineEvent
        ' Both the station's own lines and other devices' lines end in ProcessHwLineEvent with the
        ' assignment and its on/off state, so they are handled alike.
        ProcessHwLineEvent(lineAssignment.Assignment, ev.IsOn)
    End Sub

    Private Sub _HardwareManager_OtherDeviceLineEvent(sender As HardwareManagerBase, e As HardwareManagerBase.OtherDeviceLineEventArgs) Handles _HardwareManager.OtherDeviceLineEvent
        ProcessHwLineEvent(e.Assignment, e.IsOn)
    End Sub

    Public Property DirectoryDatabase As DirectoryDatabase
        Get
            Return _DirectoryDatabase
        End Get
        Set(value As DirectoryDatabase)
            If _DirectoryDatabase Is Nothing OrElse Not _DirectoryDatabase.Equals(value) Then
                _DirectoryDatabase = value
                NotifyPropertyChanged("DirectoryDatabase")
            End If
        End Set
    End Property

    Public Sub New(database As MyriadDatabase, station As StationInfo, mediaEngine As MediaEngine, hardware As HardwareManagerBase, directory As DirectoryDatabase, appCallback As IAppCallback, silentMode As Boolean)
        ' Creating the collection first means EnabledExternalConnections, Encoders and Ocps return
        ' lists rather than Nothing from the start. Assigning the WithEvents field also attaches
        ' its CollectionChanged handler.
        _ExternalConnections = New ObservableCollection(Of MyriadConnectionBase)
        Me.AppCallback = appCallback
        Me.MyriadDatabase = database
        Me.StationInfo = station
        Me.MediaEngine = mediaEngine
        ' Without both a database and a station, the view model, log and on-air control stay unset
        ' and no API key is sent to the media engine.
        If database IsNot Nothing AndAlso station IsNot Nothing Then
            Me.StationInfoViewModel = database.GetStationInfoViewModel(station.StationId)
            Me.MyriadLog = database.GetSharedPlayoutLog(station.StationId, silentMode)
            Select Case station.StationType
                Case StationInfo.StationTypeEnum.Main
                    ' Only Main stations get an on-air control here, and one already set is kept.
                    ' Setting it runs the status handler through the OnAir setter.
                    If Me.OnAir Is Nothing Then Me.OnAir = New OnAirControl(database, station.StationId)
            End Select
            SendBRAPIKeyToMediaEngineAsync()
        End If

        Me.HardwareManager = hardware
        Me.DirectoryDatabase = directory
    End Sub

    ''' <summary>
    ''' Clears six references through their properties. OnAir, SplitManager, HardwareManager,
    ''' WebServiceHost and the external connections are left as they are.
    ''' </summary>
    Public Sub Terminate()
        MyriadDatabase = Nothing
        MediaEngine = Nothing
        StationInfo = Nothing
        StationInfoViewModel = Nothing
        AppCallback = Nothing
        DirectoryDatabase = Nothing
    End Sub

    Public Overrides Function ToString() As String
        ' Without a station, for example after Terminate, the base ToString returns the type name.
        If StationInfo Is Nothing Then Return MyBase.ToString
        Return StationInfo.ToString
    End Function

    ''' <summary>
    ''' The user is pushed to the split manager, to every external connection and to the web service
    ''' host; any of these that is Nothing is skipped.
    ''' </summary>
    Public Sub SetCurrentUser(currentUser As MyriadUser)
        If SplitManager IsNot Nothing Then SplitManager.CurrentUser = currentUser
        If ExternalConnections IsNot Nothing Then
            For Each conn In ExternalConnections
                conn.CurrentUser = currentUser
            Next
        End If
        If WebServiceHost IsNot Nothing Then WebServiceHost.CurrentUser = currentUser
    End Sub

    Private Sub TogglePreviewWindow()
        Try
            ' Any open MediaPreviewWindow found among the application's windows is closed. With
            ' none open, the application is asked to preview this station's id with item 0, forced
            ' into a popup. Repeated calls therefore open and close the window in turn. Exceptions
            ' are caught and dropped.
            Dim prevPreview As MediaPreviewWindow = CType(My.Application.Windows.Cast(Of Object).Where(Function(w) TypeOf w Is MediaPreviewWindow).FirstOrDefault, MediaPreviewWindow)
            If prevPreview Is Nothing Then
                My.Application.PreviewMediaItemHandler(Nothing, New IViewTileMediaPreviewSource.PreviewMediaItemEventArgs(StationInfo.StationId, 0) With {.ForcePopupWindow = True})
            ElseIf TypeOf prevPreview Is MediaPreviewWindow Then
                CType(prevPreview, MediaPreviewWindow).Close()
            End If
        Catch ex As Exception
        End Try

    End Sub


End Class
