Imports System.ComponentModel
Imports System.Net
Imports System.Net.Http
Imports System.Net.Security
Imports System.Threading
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.Owin.Hosting
Imports Newtonsoft.Json

Namespace Connections

''' <summary>
''' Bridges local playout engine events to SignalR clients of the PlayoutManager hub. It also hosts
''' the OWIN web app that serves them and counts Anywhere client connections.
''' </summary>
Public Class WebServiceHost
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private ReadOnly Property MetricsWatcher As ObjectWatcher = New ObjectWatcher(Me)

    Private ReadOnly _PlayoutSettings As PlayoutSettings
    Private ReadOnly _MyriadDatabase As MyriadDatabase

#Region "From ServiceHostMultiStation"
    Public ReadOnly MultiStationId As Integer = -1
    Private _StationId As Integer = 0
    ''' <summary>
    ''' The station group name for QAE and log events comes from this value, so changing it
    ''' redirects those events to another group.
    ''' </summary>
    Public Property StationId As Integer
        Get
            Dim returnValue As Integer
            If MultiStationId < 0 Then
                returnValue = _StationId
            Else
                returnValue = MultiStationId
            End If
            Return returnValue
        End Get
        Set(ByVal value As Integer)
            ' In multi-station mode the stored value is forced to MultiStationId, and the getter
            ' ignores _StationId anyway. For example, with MultiStationId 3, setting 7 stores 3.
            ' Notification happens only when the stored value changes.
            If MultiStationId >= 0 Then value = MultiStationId
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Find the current base playout and then inform them that the MediaPlayers config has been updated
    ''' </summary>
    ''' <param name="stationId"></param>
    ''' <remarks></remarks>
    Public Sub SendMediaPlayersConfigurationUpdated(stationId As Integer)
        ' Sends only when some cached player belongs to the station. A cache key is (station id,
        ' player id).
        If MediaPlayerHostCache.Any(Function(p) p.Key.Item1 = stationId) Then
            Try
                ''get a dynamic type from the hub context
                Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                ''check: do we have a valid type?
                If playoutManagerHub IsNot Nothing Then
                    ''trigger the generic signature of the blindly typed object instance
                    playoutManagerHub.Clients.Group(SharedFn.GetMediaEngineGroupName(stationId, False), New String() {}).MediaPlayersConfigurationUpdated(stationId)
                End If
            Catch ex As Exception
                BRDebug.ReportError("sending the Players Configuradion Updated event to remote subscribers", ex, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Send to the remote subscribers when a station has been opened.
    ''' </summary>
    Public Sub SendStationOpened(stationInfo As StationInfo)
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                playoutManagerHub.Clients.All.StationOpened(stationInfo)
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the Station Opened Event to the remote subscribers", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Send to the remote subscribers when a station has been closed.
    ''' </summary>
    Public Sub SendStationClosed(stationId As Integer)
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                playoutManagerHub.Clients.All.StationClosed(stationId)
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the Station Closed Event to the remote subscribers", ex, True)
        End Try
    End Sub
#End Region

#Region "New From ServiceHostSingleStation / ServiceHostBase"
    ''' <summary>
    ''' An object reference to the Queen crossfade engine object
    ''' </summary>
    Private WithEvents _Qae As QnxtAudioEngine

    Public Property Qae As QnxtAudioEngine
        Get
            Return _Qae
        End Get
        Set(value As QnxtAudioEngine)
            ' Assigning the same instance is a no-op. While _Qae is Nothing, any assignment, even
            ' Nothing, notifies again. Reassigning the WithEvents fields below detaches handlers
            ' from the old objects and attaches them to the new ones.
            If _Qae Is Nothing OrElse Not _Qae.Equals(value) Then
                _Qae = value
                ' All three derived references follow the engine and become Nothing when the
                ' engine is cleared.
                _MyriadLog = _Qae?.FullLog
                _QaeActiveItems = _Qae?.ActiveItems
                _OnAirControl = _Qae?.OnAirControl
                NotifyPropertyChanged("Qae")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Send to the remote subscribers when we receive a QAE crossfade mode changed event.
    ''' </summary>
    Private Sub _Qae_ModeChangedEvent(sender As QnxtAudioEngine, e As QnxtAudioEngine.ModeChangedEventArgs) Handles _Qae.ModeChangedEvent
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                ''prepare incoming hub data
                Dim hubData As New IPlayoutManagerCallback.QaeCallbackParams With {.CallbackType = IPlayoutManagerCallback.QaeCallbackParams.CallbackTypeEnum.ModeUpdated, .QaeMode = sender.QaeState.Mode}
                ''trigger the generic signature of the blindly typed object instance
                playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId), New String() {}).QaeEventCallback(hubData)
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the QAE Mode Changed Event to the remote subscribers", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Send to the remote subscribers when we receive a QAE crossfade channel, index or percent update event.
    ''' </summary>
    Private _LastQaeActiveItemReference As Integer = 0
    ''' <summary>
    ''' Minus one second means nothing has been sent for the current item. A negative value forces
    ''' the next update through the check in the position handlers.
    ''' </summary>
    Private _LastQaeActiveItemPosition As TimeSpan = TimeSpan.FromSeconds(-1)
    Private _LastQaeActiveItemSecondaryPosition As TimeSpan = TimeSpan.FromSeconds(-1)
    Private Sub _Qae_CurrentItemPositionChanged(sender As QaeBaseItem, e As QaeBase.QaeItemPositionUpdate) Handles _Qae.CurrentItemPositionChanged
        ' With no log item, the trackers reset so the next item's first position is sent at once.
        ' The reset only runs when a reference was being tracked.
        If sender?.LogItem Is Nothing Then
            If _LastQaeActiveItemReference <> 0 Then
                _LastQaeActiveItemReference = 0
                _LastQaeActiveItemPosition = TimeSpan.FromSeconds(-1)
                _LastQaeActiveItemSecondaryPosition = TimeSpan.FromSeconds(-1)
            End If
        Else
            Dim sendUpdate As Boolean = False
            If _LastQaeActiveItemReference <> sender.LogItem.Reference Then
                _LastQaeActiveItemReference = sender.LogItem.Reference
                sendUpdate = True
            ElseIf _LastQaeActiveItemPosition < TimeSpan.Zero OrElse Not IsTimeNear(e.PlayedTs, _LastQaeActiveItemPosition, 4) Then
                sendUpdate = True
            End If
            If sendUpdate Then
                _LastQaeActiveItemPosition = e.PlayedTs
                SendQaeCurrentPosToSubscribersAsync(sender, e)
            End If
        End If
    End Sub

    Private Sub _QaeActiveItems_QaeItemStateChangeEvent(sender As QaeBaseItem, e As QaeBaseItem.StateChangeEventArgs) Handles _QaeActiveItems.QaeItemStateChangeEvent
        Select Case e.ChangeType
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.PositionChange
                Dim posArgs As QaeBaseItem.StateChangePositionEventArgs = TryCast(e, QaeBaseItem.StateChangePositionEventArgs)
                ' Secondary positions are only forwarded when the item has a secondary item and
                ' the args carry position data.
                If posArgs IsNot Nothing AndAlso sender?.SecondaryQaeItem IsNot Nothing Then
                    Dim sendUpdate As Boolean = False
                    ' Only the primary handler updates _LastQaeActiveItemReference. Here a
                    ' reference mismatch just forces a send, and the secondary position is tracked
                    ' separately.
                    If _LastQaeActiveItemReference <> sender.LogItem.Reference Then
                        sendUpdate = True
                    ElseIf _LastQaeActiveItemSecondaryPosition < TimeSpan.Zero OrElse Not IsTimeNear(posArgs.PlayedTimeActual, _LastQaeActiveItemSecondaryPosition, 4) Then
                        sendUpdate = True
                    End If
                    If sendUpdate Then
                        _LastQaeActiveItemSecondaryPosition = posArgs.PlayedTimeActual
                        Dim qaeUpdate As New QaeBase.QaeItemPositionUpdate(posArgs.PlayedTimeActual,
                                                                           posArgs.ReminingTimeToNext,
                                                                           posArgs.RemainingTimeActual,
                                                                           posArgs.CurrentSection,
                                                                           posArgs.PercentPlayedActual,
                                                                           posArgs.WarningSeconds)
                        ' Sent under the secondary item, so subscribers receive it keyed by the
                        ' secondary item's log reference, not the primary's.
                        SendQaeCurrentPosToSubscribersAsync(sender.SecondaryQaeItem, qaeUpdate)
                    End If
                End If
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Paused
                Try
                    Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                    'check: do we have a valid type?
                    If playoutManagerHub IsNot Nothing Then
                        Dim hubData As IPlayoutManagerCallback.QaeCallbackParams = New IPlayoutManagerCallback.QaeCallbackParams(IPlayoutManagerCallback.QaeCallbackParams.CallbackTypeEnum.ItemPaused)
                        If sender?.LogItem IsNot Nothing Then
                            hubData.Reference = sender.LogItem.Reference
                        End If
                        playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId), New String() {}).QaeEventCallback(hubData)
                    End If
                Catch ex As Exception
                    BRDebug.ReportError("sending the QAE Item Paused Event to the remote subscribers", ex, True)
                End Try
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Resumed
                Try
                    Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                    'check: do we have a valid type?
                    If playoutManagerHub IsNot Nothing Then
                        Dim hubData As IPlayoutManagerCallback.QaeCallbackParams = New IPlayoutManagerCallback.QaeCallbackParams(IPlayoutManagerCallback.QaeCallbackParams.CallbackTypeEnum.ItemResumed)
                        If sender?.LogItem IsNot Nothing Then
                            hubData.Reference = sender.LogItem.Reference
                        End If
                        playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId), New String() {}).QaeEventCallback(hubData)
                    End If
                Catch ex As Exception
                    BRDebug.ReportError("sending the QAE Item Resumed Event to the remote subscribers", ex, True)
                End Try
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.SecondaryStarted
                Try
                    Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                    'check: do we have a valid type?
                    If playoutManagerHub IsNot Nothing Then
                        Dim hubData As IPlayoutManagerCallback.QaeCallbackParams = New IPlayoutManagerCallback.QaeCallbackParams(IPlayoutManagerCallback.QaeCallbackParams.CallbackTypeEnum.ItemSecondaryStarted)
                        If sender?.LogItem IsNot Nothing Then
                            hubData.Reference = sender.LogItem.Reference
                        End If
                        playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId), New String() {}).QaeEventCallback(hubData)
                    End If
                Catch ex As Exception
                    BRDebug.ReportError("sending the QAE Item Secondary Started Event to the remote subscribers", ex, True)
                End Try
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.SecondaryCompleted
                Try
                    Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                    'check: do we have a valid type?
                    If playoutManagerHub IsNot Nothing Then
                        Dim hubData As IPlayoutManagerCallback.QaeCallbackParams = New IPlayoutManagerCallback.QaeCallbackParams(IPlayoutManagerCallback.QaeCallbackParams.CallbackTypeEnum.ItemSecondaryCompleted)
                        If sender?.LogItem IsNot Nothing Then
                            hubData.Reference = sender.LogItem.Reference
                        End If
                        playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId), New String() {}).QaeEventCallback(hubData)
                    End If
                Catch ex As Exception
                    BRDebug.ReportError("sending the QAE Item Secondary Completed Event to the remote subscribers", ex, True)
                End Try
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.PlaylistUpdated
                If sender?.LogItem IsNot Nothing Then
                    Try
                        Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                        'check: do we have a valid type?
                        If playoutManagerHub IsNot Nothing Then
                            ' A playlist update reaches subscribers as a log item media change,
                            ' carrying the item's media serialized to JSON.
                            playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId), New String() {}).LogItemChanged(sender.LogItem.Reference, ILog.ItemChangeTypeEnum.ItemMediaChanged, JsonConvert.SerializeObject(sender.LogItem.MediaItem))
                        End If
                    Catch ex As Exception
                        BRDebug.ReportError("sending the QAE Item Secondary Completed Event to the remote subscribers", ex, True)
                    End Try
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Send the active items to the remote subscribers when the list changes
    ''' </summary>
    Private Sub _QaeActiveItems_ListChanged(sender As QaeItems, e As Specialized.NotifyCollectionChangedEventArgs) Handles _QaeActiveItems.ListChanged
        SendQaeItemsToSubscribersAsync()
    End Sub

    ''' <summary>
    ''' Send to the remote subscribers when we receive a Qae Log Item Update change.
    ''' </summary>
    Private Sub _Qae_ActiveItemLogItemUpdatedEvent(sender As QnxtAudioEngine, e As QaeBase.QaeItemEventArgs) Handles _Qae.ActiveItemLogItemUpdatedEvent
        SendQaeItemsToSubscribersAsync()
    End Sub

    ''' <summary>
    ''' Send to the remote subscribers when we receive a Qae State timing refresh event.
    ''' </summary>
    Private Sub _Qae_QaeStateTimingUpdated(sender As Object, e As EventArgs) Handles _Qae.QaeStateTimingUpdated
        SendQaeStateToSubscribersAsync()
    End Sub

    Private Sub _Qae_LogPlaybackTransferred(sender As QnxtAudioEngine, destLocationId As Integer) Handles _Qae.LogPlaybackTransferred
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                ''prepare incoming hub data
                Dim hubData As New IPlayoutManagerCallback.QaeCallbackParams With {.CallbackType = IPlayoutManagerCallback.QaeCallbackParams.CallbackTypeEnum.LogPlaybackTransferred, .Reference = destLocationId}
                ''trigger the generic signature of the blindly typed object instance
                playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId), New String() {}).QaeEventCallback(hubData)
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the QAE Log Playback Transferred Event to the remote subscribers", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Send to the remote subscribers when we receive a Qae Log Go Pressed event.
    ''' </summary>
    Private Sub _Qae_GoPressedEvent(sender As QnxtAudioEngine, goReason As QnxtAudioEngine.QaeGoReasonEnum) Handles _Qae.GoPressedEvent
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                ''prepare incoming hub data
                Dim hubData As New IPlayoutManagerCallback.QaeCallbackParams With {.CallbackType = IPlayoutManagerCallback.QaeCallbackParams.CallbackTypeEnum.GoReceived}
                ''trigger the generic signature of the blindly typed object instance
                playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId), New String() {}).QaeEventCallback(hubData)
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the QAE Log Go Pressed Event to the remote subscribers", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Send to the remote subscribers the splitmanager/splitgroup status change.
    ''' </summary>
    Public Sub SendSplitManagerStatus(sender As ISplitManager, splitStatus As SplitStatus)
        ' Split notifications go only to the split controller's own connection. With no controller
        ' or a blank connection id, nothing is sent.
        If Not String.IsNullOrWhiteSpace(sender?.SplitController?.RemoteConnectionId) Then
            'send the event to remote connected subscribers.
            Try
                ''get a dynamic type from the hub context
                Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                ''check: do we have a valid type?
                If playoutManagerHub IsNot Nothing Then
                    ''trigger the generic signature of the blindly typed object instance
                    playoutManagerHub.Clients.Client(sender.SplitController.RemoteConnectionId).SplitManagerStatusUpdate(DirectCast(sender, IMyriadConnection).StationId, splitStatus)
                End If
            Catch ex As Exception
                BRDebug.ReportError("sending the SplitManagerStatus Event to the remote subscribers", ex, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Send information about the splitmanager available group splits
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub SendSplitManagerGroupsInformationNotification(sender As ISplitManager, e As SplitGroupInfoEventArgs)
        If Not String.IsNullOrWhiteSpace(sender?.SplitController?.RemoteConnectionId) Then
            'send the event to remote connected subscribers.
            Try
                ''get a dynamic type from the hub context
                Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                ''check: do we have a valid type?
                If playoutManagerHub IsNot Nothing Then
                    ''trigger the generic signature of the blindly typed object instance
                    playoutManagerHub.Clients.Client(sender.SplitController.RemoteConnectionId).SplitManagerSplitGroupsInformationNotification(DirectCast(sender, IMyriadConnection).StationId, e)
                End If
            Catch ex As Exception
                BRDebug.ReportError("sending the SplitManagerSplitGroupsInformationNotification Event to the remote subscribers", ex, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Send information about the splitmanager available Break Splitgroup tems
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub SendSplitManagerBreaksInformationNotification(sender As ISplitManager, e As SplitBreakInfoEventArgs)
        If Not String.IsNullOrWhiteSpace(sender?.SplitController?.RemoteConnectionId) Then
            'send the event to remote connected subscribers.
            Try
                ''get a dynamic type from the hub context
                Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                ''check: do we have a valid type?
                If playoutManagerHub IsNot Nothing Then
                    ''trigger the generic signature of the blindly typed object instance
                    playoutManagerHub.Clients.Client(sender.SplitController.RemoteConnectionId).SplitManagerSplitBreaksInformationNotification(DirectCast(sender, IMyriadConnection).StationId, e)
                End If
            Catch ex As Exception
                BRDebug.ReportError("sending the SplitBreaksInformationNotification to the remote subscribers", ex, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Send to the remote subscribers the GroupSplit Item Information change.
    ''' </summary>
    Public Sub SendSplitManagerGroupNotification(sender As ISplitManager, e As SplitGroupNotificationEventArgs)
        If Not String.IsNullOrWhiteSpace(sender?.SplitController?.RemoteConnectionId) Then
            'send the event to remote connected subscribers.
            Try
                ''get a dynamic type from the hub context
                Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                ''check: do we have a valid type?
                If playoutManagerHub IsNot Nothing Then
                    ''trigger the generic signature of the blindly typed object instance
                    playoutManagerHub.Clients.Client(sender.SplitController.RemoteConnectionId).SplitManagerSplitGroupNotification(DirectCast(sender, IMyriadConnection).StationId, e)
                End If
            Catch ex As Exception
                BRDebug.ReportError("sending the SplitManagerSplitGroupNotification Event to the remote subscribers", ex, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Send to the remote subscribers the BreakSplit Item Information change.
    ''' </summary>
    Public Sub SendSplitManagerBreakNotification(sender As ISplitManager, e As SplitBreakNotificationEventArgs)
        If Not String.IsNullOrWhiteSpace(sender?.SplitController?.RemoteConnectionId) Then
            'send the event to remote connected subscribers.
            Try
                ''get a dynamic type from the hub context
                Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                ''check: do we have a valid type?
                If playoutManagerHub IsNot Nothing Then
                    ''trigger the generic signature of the blindly typed object instance
                    playoutManagerHub.Clients.Client(sender.SplitController.RemoteConnectionId).SplitManagerSplitBreakNotification(DirectCast(sender, IMyriadConnection).StationId, e)
                End If
            Catch ex As Exception
                BRDebug.ReportError("sending the SplitManagerSplitBreakNotification Event to the remote subscribers", ex, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Send to the remote subscribers for a Break Splitlist the playnext selected item
    ''' </summary>
    Public Sub SendSplitPlayerBreakNotification(sender As Splits.SplitPlayerBase, e As SplitBreakNotificationEventArgs)
        If sender IsNot Nothing Then
            'send the event to remote connected subscribers.
            Try
                ''get a dynamic type from the hub context
                Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                ''check: do we have a valid type?
                If playoutManagerHub IsNot Nothing Then
                    ''trigger the generic signature of the blindly typed object instance
                    playoutManagerHub.Clients.Group(SharedFn.GetSplitPlayerGroupName(sender.StationId), New String() {}).SplitPlayerSplitBreakNotification(sender.StationId, e)
                End If
            Catch ex As Exception
                BRDebug.ReportError("sending the SplitPlayerSplitBreakNotification Event to the remote subscribers", ex, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' An object reference to the Myriad station application log file
    ''' </summary>
    Private WithEvents _MyriadLog As MyriadLog

    ''' <summary>
    ''' Send to the remote subscribers when we receive a Log Item changed event.
    ''' </summary>
    Private Sub _MyriadLog_ItemChangedEvent(sender As ILog, e As ILog.LogItemChangedEventArgs) Handles _MyriadLog.ItemChangedEvent
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                ''trigger the generic signature of the blindly typed object instance
                playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId), New String() {}).LogItemChanged(e.ItemSequence.Reference, e.ChangeType, JsonConvert.SerializeObject(e.Value))
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the Log Item Changed Event to the remote subscribers", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' The smart info engine
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _SmartInfoEngine As SmartInfoEngine
    Public ReadOnly Property SmartInfoEngine As SmartInfoEngine
        Get
            Return _SmartInfoEngine
        End Get
    End Property

    Private Sub _SmartInfoEngine_SmartInfoChanged(sender As SmartInfoEngine, e As SmartInfoEngine.SmartInfoChangedEventArgs) Handles _SmartInfoEngine.SmartInfoChanged
        SendSmartInfo(e.SmartInfo)
    End Sub

    Private Sub _SmartInfoEngine_SmartInfoUpdated(sender As SmartInfoEngine, e As SmartInfoEngine.SmartInfoChangedEventArgs) Handles _SmartInfoEngine.SmartInfoUpdated
        SendSmartInfo(e.SmartInfo)
    End Sub

    Private Sub _SmartInfoEngine_SmartInfoWeatherChanged(sender As SmartInfoEngine, e As SmartInfoEngine.SmartInfoWeatherChangedEventArgs) Handles _SmartInfoEngine.SmartInfoWeatherChanged
        SendSmartInfoWeather(e.SmartInfoWeatherReport)
    End Sub

    Private Sub SendSmartInfo(info As SmartInfoItem)
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                ''trigger the generic signature of the blindly typed object instance
                playoutManagerHub.Clients.All.SmartInfoCurrentItemUpdate(info)
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the Smart Info to the remote subscribers", ex, True)
        End Try
    End Sub

    Private Sub SendSmartInfoWeather(info As SmartInfo.Weather.WeatherReport)
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                ''trigger the generic signature of the blindly typed object instance
                playoutManagerHub.Clients.All.SmartInfoWeatherUpdate(info)
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the Smart Info Weather to the remote subscribers", ex, True)
        End Try
    End Sub

    Private Sub _SmartInfoEngine_SmartInfoTrafficChanged(sender As SmartInfoEngine, e As SmartInfoEngine.SmartInfoTrafficChangedEventArgs) Handles _SmartInfoEngine.SmartInfoTrafficChanged
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                ''trigger the generic signature of the blindly typed object instance
                playoutManagerHub.Clients.All.SmartInfoTrafficUpdate(e.TrafficReport)
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the Smart Info Traffic to the remote subscribers", ex, True)
        End Try
    End Sub

    Private Sub _SmartInfoEngine_CustomTabReportUpdated(sender As SmartInfoEngine, e As SmartInfoEngine.CustomTabReportUpdatedEventArgs) Handles _SmartInfoEngine.CustomTabReportUpdated
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                ''trigger the generic signature of the blindly typed object instance
                playoutManagerHub.Clients.All.SmartInfoCustomTabUpdate(e)
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the Smart Info Custom Report to the remote subscribers", ex, True)
        End Try
    End Sub

    Public Property CurrentUser As MyriadUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            ' While _CurrentUser is Nothing, every assignment, including Nothing, notifies and
            ' resends the user to all connections.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
                SendCurrentUser()
            End If
        End Set
    End Property
    Private _CurrentUser As MyriadUser

    Private Sub SendCurrentUser()
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                ''trigger the generic signature of the blindly typed object instance
                playoutManagerHub.Clients.All.CurrentUserChanged(CurrentUser)
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the Current User to the remote subscribers", ex, True)
        End Try
    End Sub

    Private _WebAppHost As IDisposable

    ''' <summary>
    ''' Start the HTTP listener that hosts the web service and SignalR hubs
    ''' </summary>
    Public Async Function StartupListenerAsync(engineReference As String, silentMode As Boolean) As Task(Of Boolean)
        BRDebug.EnterMethod2()
        If _PlayoutSettings Is Nothing Then
            BRDebug.ExitMethod2(, "no playout settings object")
            Return False
        End If
        ' _PlayoutSettings must be a PlayoutSettingsCore. The DirectCast sits outside any Try and
        ' throws InvalidCastException otherwise.
        Dim serviceConnections As PlayoutSettingsCore.ConnectionSettings = DirectCast(_PlayoutSettings, PlayoutSettingsCore).Connections
        ' Multi-station instances never host a listener and always return False here.
        If MultiStationId >= 0 Then
            BRDebug.ExitMethod2(, "Multi station,so no work to do ")
            Return False
        End If

        ' When HTTP is not switched on in the settings, the location must allow QAE smart transfer
        ' or remote display. A missing location also stops startup.
        If Not serviceConnections.ServiceHostHttpEnabled Then
            Dim stationLocation As LocationInfo = Await _MyriadDatabase.ReadLocationInfoAsync(_MyriadDatabase.LocationId, silentMode)
            If stationLocation Is Nothing Then
                BRDebug.ExitMethod2(, "Location information not found")
                Return False
            End If
            If Not stationLocation.HasQaeSmartTransferMode AndAlso Not stationLocation.ShowInRemote Then
                BRDebug.ExitMethod2(, "Not enabled for QAE SmartTransfer or Remote Connections")
                Return False
            End If
        End If

        Dim everyoneGroupName As String = BRGeneral.GetEveryoneSecurityGroupName()
        Dim baseAddress As String = String.Format("http://+:{0}/", serviceConnections.ServiceHostHttpPort.ToString())
        ' A nonzero registry value appends the profile name to the service path. Zero or a missing
        ' value gives an empty suffix.
        Dim profileSuffix As String = If(BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, PlayoutSettingsCore.SharedHkcuRegistryKey & "\ServiceConnections", "UseProfileAsServiceAddressSuffix", 0) <> 0, DirectCast(_PlayoutSettings, PlayoutSettingsCore).ProfileName, "")
        Dim servicePath As String = String.Format("{0}/", SharedFn.GetPlayoutServiceBasePath(profileSuffix))
        Dim serviceUrl As String = baseAddress & servicePath

        ' The key lists are cleared before each start, so a restart with changed settings keeps no
        ' earlier keys. A key is added only when its Require flag is on and the key string is not
        ' empty.
        AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Clear()
        AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Clear()
        If serviceConnections.RequireOpenApiReadKey AndAlso serviceConnections.OpenApiReadKey > "" Then
            AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Add(serviceConnections.OpenApiReadKey)
        End If
        If serviceConnections.RequireOpenApiWriteKey AndAlso serviceConnections.OpenApiWriteKey > "" Then
            ' The write key is added to both lists, so a client holding it can also read.
            AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Add(serviceConnections.OpenApiWriteKey)
            AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Add(serviceConnections.OpenApiWriteKey)
        End If

        Try
            ' The returned host is kept so ShutdownListeners can dispose it and stop listening.
            _WebAppHost = WebApp.Start(Of StartupWebApp)(serviceUrl)

            'warm up the web api
            Task.Run(Async Function()
                         ' The warm-ups are not awaited, so the method returns before they run.
                         ' The response is discarded and failures are ignored. servicePath ends in
                         ' "/", so the request path joins it directly to "api/...".
                         Await Task.Delay(1000)
                         Try
                             Using client As New HttpClient(New HttpClientHandler())
                                 Dim response As HttpResponseMessage = Await client.GetAsync(String.Format("http://127.0.0.1:{0}/{1}api/Application/GetStatus", serviceConnections.ServiceHostHttpPort.ToString(), servicePath))
                             End Using
                         Catch ex As Exception
                         End Try
                     End Function)

            ' This callback is process-wide through ServicePointManager. It accepts any
            ' certificate without policy errors. For an HttpWebRequest whose URI is loopback, it
            ' accepts the certificate despite errors.
            ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors)
                                                                          If policyErrors = SslPolicyErrors.None Then Return True
                                                                          Dim request As HttpWebRequest = TryCast(sender, HttpWebRequest)
                                                                          Return request IsNot Nothing AndAlso request.RequestUri.IsLoopback
                                                                      End Function

            'warm up the SignalR hub
            Task.Run(Async Function()
                         Await Task.Delay(1000)
                         ' Two attempts at most, leaving the loop on the first successful connect.
                         ' The proxy name must match the hub's registered name for Start to create
                         ' it.
                         For attempt As Integer = 1 To 2
                             Try
                                 Using warmupConnection As New HubConnection(String.Format("http://127.0.0.1:{0}/{1}", serviceConnections.ServiceHostHttpPort.ToString(), servicePath))
                                     warmupConnection.CreateHubProxy("PlayoutManager")
                                     Await warmupConnection.Start()
                                     warmupConnection.Stop()
                                 End Using
                                 Exit For
                             Catch ex As Exception
                             End Try
                         Next
                     End Function)
        Catch ex As Exception When TypeOf ex?.InnerException Is HttpListenerException
            BRDebug.ReportError("starting the WebApp HTTP listener", ex, True, False)
            ' In silent mode no prompt is shown and the firewall setup runs directly.
            If Not silentMode AndAlso Not Firewall.PromptForFirewallFix(baseAddress, everyoneGroupName) Then
                BRDebug.Append("User declined to try NETSH running automatically")
                ' No listener is running, so the method returns False.
                BRDebug.ExitMethod2(, "User declined firewall setup")
                Return False
            End If
            ' Both the configured port and the fixed second port are handed to the firewall setup.
            Dim ports As New List(Of Integer) From {serviceConnections.ServiceHostHttpPort, 9181}
            If Firewall.SetupFirewallOptions(baseAddress, ports, silentMode) Then
                Try
                    ' This is one retry only. If it fails, the method returns False after showing
                    ' the HTTP service information for the configured port.
                    _WebAppHost = WebApp.Start(Of StartupWebApp)(serviceUrl)
                Catch retryEx As Exception
                    BRDebug.ReportError(Localisation.My.Resources.GeneralResources.RequestWebListenerForHTTPRequestsErrorText, retryEx, silentMode)
                    Firewall.DisplayHttpServiceInformation(serviceConnections.ServiceHostHttpPort)
                    BRDebug.ExitMethod2(, "retry Failed")
                    Return False
                End Try
            Else
                BRDebug.ExitMethod2(, "Failed to SetupNetShOptions")
                Return False
            End If
        Catch ex As Exception
            BRDebug.ReportError(Localisation.My.Resources.GeneralResources.StartingTheHTTPListenerErrorText, ex, False)
            BRDebug.ExitMethod2(, "Failed")
            Return False
        End Try

        WriteToLogHistory(Localisation.My.Resources.GeneralResources.StartedText, MediaEngCoreShared.LoggingLevelEnum.Information)
        ' True means startup completed; any False return leaves no listener started by this call.
        BRDebug.ExitMethod2()
        Return True
    End Function

    Public Sub ShutdownListeners()
        BRDebug.EnterMethod2()

        WriteToLogHistory(Localisation.My.Resources.GeneralResources.ShuttingDownText, MediaEngCoreShared.LoggingLevelEnum.Information)

        Try
            ' Disposing the host stops the listener. Errors are ignored, and the field is always
            ' cleared, so a later start sets a fresh host. Calling with no host does nothing.
            _WebAppHost?.Dispose()
        Catch ex As Exception
        Finally
            _WebAppHost = Nothing
        End Try

        WriteToLogHistory(Localisation.My.Resources.GeneralResources.ShutdownText, MediaEngCoreShared.LoggingLevelEnum.Information)
        BRDebug.ExitMethod2()
    End Sub

    Private Sub WriteToLogHistory(details As String, requiredLoggingLevel As MediaEngCoreShared.LoggingLevelEnum)
        Dim methodStatus As String = "WriteToLogHistory : " & details
        BRDebug.Append(methodStatus)

        ' The trace line above is always written. The app log entry is added only when the level
        ' is at or below the configured ServiceLoggingLevel.
        If requiredLoggingLevel <= DirectCast(_PlayoutSettings, PlayoutSettingsCore).Connections.ServiceLoggingLevel Then
            MediaEngCoreShared.AppLog.Add(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.Connections, "StationId:" & StationId, details))
        End If
    End Sub

    ''' <summary>
    ''' Without a multi-station id, MultiStationId stays -1, so this instance runs as a single
    ''' station and can start the listener.
    ''' </summary>
    Sub New(playoutSettings As PlayoutSettings, database As MyriadDatabase, mediaEngine As MediaEngine, smartInfoEngine As SmartInfoEngine)
        _PlayoutSettings = playoutSettings
        _MyriadDatabase = database
        _SmartInfoEngine = smartInfoEngine
    End Sub

    ''' <summary>
    ''' initialize the Web Service host using the specified multi_station id
    ''' </summary>
    ''' <param name="playoutSettings"></param>
    ''' <param name="database"></param>
    ''' <param name="mediaEngine"></param>
    ''' <param name="multiStationId">-1 for single station.  >=0 for specific multi station id</param>
    ''' <remarks></remarks>
    Sub New(playoutSettings As PlayoutSettings, database As MyriadDatabase, mediaEngine As MediaEngine, multiStationId As Integer, smartInfoEngine As SmartInfoEngine)
        _PlayoutSettings = playoutSettings
        _MyriadDatabase = database
        Me.MultiStationId = multiStationId
        _SmartInfoEngine = smartInfoEngine
    End Sub
#End Region

#Region "New From PlayoutEngine / PlayoutEngineCore and ConnectionsBase"

    Private WithEvents _OnAirControl As OnAirControl

    Private Sub _OnAirControl_StatusChangedEvent(sender As OnAirControl, newStatus As OnAirControl.StatusEnum) Handles _OnAirControl.StatusChangedEvent
        'send the event to remote connected subscribers.
        Try
            ''get a dynamic type from the hub context
            Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
            ''check: do we have a valid type?
            If playoutManagerHub IsNot Nothing Then
                ''trigger the generic signature of the blindly typed object instance
                playoutManagerHub.Clients.All.OnAirStatusChanged(newStatus)
            End If
        Catch ex As Exception
            BRDebug.ReportError("sending the OnAir Status changed Event to the remote subscribers", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' The active items of the crossfade engine
    ''' </summary>
    Private WithEvents _QaeActiveItems As QaeItems

    ''' <summary>
    ''' Async Sub runs fire-and-forget. The outer empty Catch keeps any exception from escaping to
    ''' the caller's synchronization context, where an Async Sub exception would otherwise be
    ''' rethrown.
    ''' </summary>
    Private Async Sub SendQaeCurrentPosToSubscribersAsync(qaeItem As QaeBaseItem, e As QaeBase.QaeItemPositionUpdate)
        'send the event to remote connected subscribers.
        If qaeItem IsNot Nothing Then
            Try
                ' A 10 ms wait means a position update is dropped, not queued, while the previous
                ' send still holds the semaphore. A later update resends the current position.
                If Await _QaeSendPositionActiveSemaphore.WaitAsync(10) Then
                    Try
                        ''get a dynamic type from the hub context
                        Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                        ''check: do we have a valid type?
                        If playoutManagerHub IsNot Nothing Then
                            ''trigger the generic signature of the blindly typed object instance
                            playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId)).QaeItemPositionUpdate(qaeItem.LogItem.Reference, e)
                        End If
                    Catch ex As Exception
                        BRDebug.ReportError("sending the QAE Position Changed Event to the remote subscribers", ex, True)
                    Finally
                        _QaeSendPositionActiveSemaphore.Release()
                    End Try
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' One permit per send kind, so position, item list and state sends never overlap with
    ''' themselves, but can run alongside each other.
    ''' </summary>
    Private ReadOnly _QaeSendPositionActiveSemaphore As New SemaphoreSlim(1)

    Private Async Sub SendQaeItemsToSubscribersAsync()
        Try
            If Await _QaeSendItemsActiveSemaphore.WaitAsync(10) Then
                Try
                ' The 200 ms delay holds the semaphore, so list changes arriving meanwhile fail
                ' their 10 ms wait and are dropped. The snapshot below is read after the delay, so
                ' it still includes them and a burst of changes becomes one send.
                Await Task.Delay(200)
                Dim items As List(Of QaeBaseItem) = _QaeActiveItems.GetAllItems()
                'determine the maximum number of active items we can show together
                If items?.Count > 0 Then
                    If _Qae?.Log?.StationSettings?.Qae IsNot Nothing Then
                        ' Up to one more than the cued maximum is sent. For example,
                        ' MaxNumberCuedActiveItems 3 sends at most the first 4 items. Without
                        ' station QAE settings, the list is sent untrimmed.
                        Dim maxItems = _Qae.Log.StationSettings.Qae.MaxNumberCuedActiveItems + 1
                        If items IsNot Nothing AndAlso items.Count > maxItems Then
                            items = items.Take(maxItems).ToList()
                        End If
                    End If
                End If
                Dim sendItems = New QaeItems(items, False)
                    ''get a dynamic type from the hub context
                    Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                    ''check: do we have a valid type?
                    If playoutManagerHub IsNot Nothing Then
                        ''trigger the generic signature of the blindly typed object instance
                        playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId)).QaeItemsUpdate(sendItems)
                    End If
                Catch ex As Exception
                    BRDebug.ReportError("sending the QAE Position Changed Event to the remote subscribers", ex, True)
                Finally
                    _QaeSendItemsActiveSemaphore.Release()
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private ReadOnly _QaeSendItemsActiveSemaphore As New SemaphoreSlim(1)

    Private Async Sub SendQaeStateToSubscribersAsync()
        Try
            ' Like the other sends, a state update is dropped if the previous one still holds the
            ' semaphore after 10 ms.
            If Await _QaeSendStateActiveSemaphore.WaitAsync(10) Then
                Try
                    ''get a dynamic type from the hub context
                    Dim playoutManagerHub As IHubContext(Of IPlayoutManagerCallback) = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of SignalR.PlayoutManager, IPlayoutManagerCallback)()
                    ''check: do we have a valid type?
                    If playoutManagerHub IsNot Nothing Then
                        ''trigger the generic signature of the blindly typed object instance
                        playoutManagerHub.Clients.Group(SharedFn.GetStationGroupName(StationId)).QaeStateUpdate(_Qae.QaeState)
                    End If
                Catch ex As Exception
                    BRDebug.ReportError("sending the QAE State Event to the remote subscribers", ex, True)
                Finally
                    _QaeSendStateActiveSemaphore.Release()
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private ReadOnly _QaeSendStateActiveSemaphore As New SemaphoreSlim(1)

#End Region

#Region "From ServiceHostCore"

    ''' <summary>
    ''' Holds the collection of currently connected Media Players 
    ''' </summary>
    ''' <remarks></remarks>
    Friend MediaPlayerHostCache As New Dictionary(Of Tuple(Of Integer, Integer), MediaPlayerHost(Of SignalR.PlayoutManager))

    Public Sub UpdateMediaEngineHostCache(stationId As Integer, mediaEngine As MediaEngine)
        If mediaEngine IsNot Nothing Then
            For Each player In (From p In MediaPlayerHostCache Where p.Key.Item1 = stationId)
                Dim playerBase As MediaPlayerBase = Nothing
                ' Only players present in both the cache and the engine are rebound. Cached
                ' players the engine lacks keep their old MediaPlayer.
                If mediaEngine.MediaPlayers.Players.TryGetValue(player.Key.Item2, playerBase) Then
                    player.Value.MediaPlayer = playerBase
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the number of connections from ClientMode Anywhere Clients.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AnywhereConnectionsCount As Integer
        Get
            Dim returnValue As Integer = 0
            ' The HashSet is not thread-safe, and connects and disconnects can arrive on different
            ' threads, so every access goes through this lock.
            SyncLock _ConnectionIdsLock
                returnValue = _AnywhereConnectionIds.Count
            End SyncLock
            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Add the connection id to the list of currently active Anywhere connections.
    ''' </summary>
    ''' <param name="id"></param>
    ''' <remarks></remarks>
    Friend Sub AddAnywhereConnection(id As String)
        SyncLock _ConnectionIdsLock
            ' HashSet ignores a duplicate id, so the count reflects distinct connections. The
            ' change notification is raised outside the lock, even when nothing changed.
            _AnywhereConnectionIds.Add(id)
        End SyncLock
        NotifyPropertyChanged("AnywhereConnectionsCount")
    End Sub

    ''' <summary>
    ''' Remove the connection id from the list of currently active Anywhere connections.
    ''' </summary>
    ''' <param name="id"></param>
    ''' <remarks></remarks>
    Friend Sub RemoveConnection(id As String)
        SyncLock _ConnectionIdsLock
            ' Removing an unknown id is a no-op, but the count notification is still raised.
            _AnywhereConnectionIds.Remove(id)
        End SyncLock
        NotifyPropertyChanged("AnywhereConnectionsCount")
    End Sub

    Private ReadOnly _ConnectionIdsLock As Object = New Object()
    Private ReadOnly _AnywhereConnectionIds As New HashSet(Of String)
#End Region

End Class
End Namespace
