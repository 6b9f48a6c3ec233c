Imports GaldeLio.MyriadCore6.NowPlaying

Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

Namespace GaldeLio.MyriadPlayoutCore6.Connections
    ''' <summary>
    ''' An outside connection of one station (encoder service, OCP). Also keeps, per station, what is
    ''' playing now and the show information that the connections send.
    ''' </summary>
    Public MustInherit Class MyriadConnectionBase
        Implements INotifyPropertyChanged, IMyriadConnection

        Public MustOverride ReadOnly Property ConnectionType As ConnectionTypeEnum Implements IMyriadConnection.ConnectionType
        Public MustOverride ReadOnly Property IsBasicConnection As Boolean
        Public MustOverride ReadOnly Property ServerInformation As String
        ''' <summary>
        ''' The members below are the transport-specific half of the contract; the base class only
        ''' tracks state and raises notifications around them.
        ''' </summary>
        Public MustOverride Function RequestConnection(silentMode As Boolean) As Boolean Implements IMyriadConnection.RequestConnection
        Public MustOverride Function ReleaseConnectionAsync(reason As OnAirControl.ReleaseReasonEnum) As Task Implements IMyriadConnection.ReleaseConnectionAsync
        Public MustOverride Function SendCurrentShowInfoAsync() As Task(Of Boolean) Implements IMyriadConnection.SendCurrentShowInfoAsync
        Public MustOverride Function SendCurrentAndNextLogItemsAsync() As Task Implements IMyriadConnection.SendCurrentAndNextLogItemsAsync
        Public MustOverride Function SendSocialMessageAsync(destinations As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean) Implements IMyriadConnection.SendSocialMessageAsync

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event IsConnectionRequestedChangedEvent(sender As MyriadConnectionBase)
        Public Event ConnectionStatusChangedEvent(sender As MyriadConnectionBase, newStatus As IMyriadConnection.StatusEnum) Implements IMyriadConnection.ConnectionStatusChangedEvent

        Protected _Watcher As New Metrics.ObjectWatcher(Me)

        Public ReadOnly Property StationId As Integer Implements IMyriadConnection.StationId

        ''' <summary>
        ''' StationId is read-only and set once here, so a connection belongs to one station for its
        ''' whole life.
        ''' </summary>
        Sub New(stationId As Integer)
            Me.StationId = stationId
        End Sub

        ''' <summary>
        ''' With CallerMemberName, a setter that calls this with no argument reports its own
        ''' property name; derived values such as IsConnected must be named explicitly.
        ''' </summary>
        Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Protected _Settings As SettingsBase
        Public Property Settings As SettingsBase Implements IMyriadConnection.Settings
            Get
                Return _Settings
            End Get
            Set(value As SettingsBase)
                ' The setter has no equality check, so assigning the same settings object still
                ' runs the subclass work and raises PropertyChanged. The subclass work runs first,
                ' so listeners already see its results.
                _Settings = value
                DoSettingsChangedWork()
                NotifyPropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Hook for subclasses; the base does nothing.
        ''' </summary>
        Protected Overridable Sub DoSettingsChangedWork()
        End Sub

        Protected _OnAirControl As OnAirControl
        Public Property OnAirControl As OnAirControl Implements IMyriadConnection.OnAirControl
            Get
                Return _OnAirControl
            End Get
            Set(value As OnAirControl)
                ' Unlike CurrentUser, this notifies on every assignment, even when the value is
                ' unchanged.
                _OnAirControl = value
                NotifyPropertyChanged()
            End Set
        End Property

        Private _CurrentUser As MyriadUser
        Public Property CurrentUser As MyriadUser Implements IMyriadConnection.CurrentUser
            Get
                Return _CurrentUser
            End Get
            Set(value As MyriadUser)
                ' Object.Equals handles Nothing on either side, so re-assigning the same user, or
                ' Nothing over Nothing, neither notifies nor re-runs the user-changed work.
                If Not Object.Equals(_CurrentUser, value) Then
                    _CurrentUser = value
                    NotifyPropertyChanged()
                    ' This is a Sub called from inside the setter, after PropertyChanged, so the
                    ' setter returns only once it returns.
                    DoCurrentUserChangedWorkAsync()
                End If
            End Set
        End Property

        Protected Overridable Sub DoCurrentUserChangedWorkAsync()
        End Sub

        Private _IsConnectionRequested As Boolean
        Public Property IsConnectionRequested As Boolean
            Get
                Return _IsConnectionRequested
            End Get
            Protected Set(value As Boolean)
                ' The property and event are raised only on a real change; PropertyChanged comes
                ' before IsConnectionRequestedChangedEvent.
                If _IsConnectionRequested <> value Then
                    _IsConnectionRequested = value
                    NotifyPropertyChanged()
                    RaiseEvent IsConnectionRequestedChangedEvent(Me)
                End If
            End Set
        End Property

        ''' <summary>Connected or not; an issue caption turns a connected state into ErrorWithIssue.</summary>
        Public Property IsConnected As Boolean Implements IMyriadConnection.IsConnected
            Get
                ' Connecting and Disconnected both give False.
                Return ConnectionStatus = IMyriadConnection.StatusEnum.Connected OrElse ConnectionStatus = IMyriadConnection.StatusEnum.ErrorWithIssue
            End Get
            Protected Set(value As Boolean)
                ' False always maps to Disconnected. True maps to Connected when the issue caption
                ' is empty, otherwise to ErrorWithIssue. For example, with the caption "No
                ' licence", setting True yields ErrorWithIssue.
                ConnectionStatus = If(Not value, IMyriadConnection.StatusEnum.Disconnected,
                                      If(String.IsNullOrEmpty(_ConnectionStatusIssueCaption), IMyriadConnection.StatusEnum.Connected, IMyriadConnection.StatusEnum.ErrorWithIssue))
            End Set
        End Property

        Private _ConnectionStatus As IMyriadConnection.StatusEnum
        Public Property ConnectionStatus As IMyriadConnection.StatusEnum Implements IMyriadConnection.ConnectionStatus
            Get
                Return _ConnectionStatus
            End Get
            Protected Set(value As IMyriadConnection.StatusEnum)
                ' A change-only guard. IsConnected and StatusCaption are derived from this field,
                ' so they are notified too. The typed event is raised last, after all
                ' PropertyChanged notifications.
                If _ConnectionStatus <> value Then
                    _ConnectionStatus = value
                    NotifyPropertyChanged()
                    NotifyPropertyChanged(NameOf(IsConnected))
                    NotifyPropertyChanged(NameOf(StatusCaption))
                    RaiseEvent ConnectionStatusChangedEvent(Me, value)
                End If
            End Set
        End Property

        Private _ConnectionStatusIssueCaption As String
        Public Property ConnectionStatusIssueCaption As String
            Get
                Return _ConnectionStatusIssueCaption
            End Get
            Protected Set(value As String)
                ' VB's string <> treats Nothing and "" as equal, so changing the caption from
                ' Nothing to "" does nothing.
                If _ConnectionStatusIssueCaption <> value Then
                    _ConnectionStatusIssueCaption = value
                    NotifyPropertyChanged()
                    ' This re-applies the connected state so the status follows the new caption.
                    ' From Connected, setting a caption moves to ErrorWithIssue. From
                    ' ErrorWithIssue, clearing it moves back to Connected. A Disconnected or
                    ' Connecting status is left alone.
                    If IsConnected Then IsConnected = True
                    ' This is needed even when the status did not change, because while in
                    ' ErrorWithIssue the caption text itself is what StatusCaption shows.
                    NotifyPropertyChanged(NameOf(StatusCaption))
                End If
            End Set
        End Property

        Public Overridable ReadOnly Property StatusCaption As String
            Get
                ' In ErrorWithIssue the caption is shown; in any other state it is the enum name,
                ' such as "Connecting".
                Return If(ConnectionStatus = IMyriadConnection.StatusEnum.ErrorWithIssue, ConnectionStatusIssueCaption, ConnectionStatus.ToString)
            End Get
        End Property

        ''' <summary>Releases the connection as the station closes; a connection with clients of its own tells them first.</summary>
        Public Overridable Function ShutdownAsync() As Task Implements IMyriadConnection.ShutdownAsync
            ' The default shutdown is a plain release with reason StationClosed; overrides can
            ' tell their own clients first.
            Return ReleaseConnectionAsync(OnAirControl.ReleaseReasonEnum.StationClosed)
        End Function

        ''' <summary>Sends the show information, then the current and next items.</summary>
        Public Overridable Async Function SendAllInfoAsync() As Task
            ' The two sends run one after another, not in parallel. The Boolean returned by the
            ' show-info send is ignored, so the items are sent even if it fails.
            Await SendCurrentShowInfoAsync()
            Await SendCurrentAndNextLogItemsAsync()
        End Function

#Region "Per station current information"

        ''' <summary>
        ''' Shared across all connection instances and keyed by station id, so every connection of
        ''' one station reads and writes the same StationCurrentInformation.
        ''' </summary>
        Private Shared ReadOnly _StationsCurrentInfo As New ConcurrentDictionary(Of Integer, StationCurrentInformation)

        Public Shared Sub CheckAddStation(stationId As Integer)
            ' Idempotent: an existing entry is kept. Under concurrent calls the factory may run
            ' more than once, but only one instance is stored and returned.
            _StationsCurrentInfo.GetOrAdd(stationId, Function(id) New StationCurrentInformation(id))
        End Sub

        ''' <summary>Nothing for a station that was never added.</summary>
        Public Shared Function GetStationCurrentInfo(stationId As Integer) As StationCurrentInformation
            Dim info As StationCurrentInformation = Nothing
            ' TryGetValue leaves info as Nothing when the id is absent.
            _StationsCurrentInfo.TryGetValue(stationId, info)
            Return info
        End Function

        ''' <summary>Tells the station's views that its items and/or show information changed.</summary>
        Public Shared Sub SynchroniseStationCurrentInfo(stationId As Integer, logItemsChanged As Boolean, Optional showInfoChanged As Boolean = False, Optional sender As MyriadConnectionBase = Nothing)
            Dim info = GetStationCurrentInfo(stationId)
            ' Stations never passed to CheckAddStation are ignored silently; this also applies to
            ' every setter below that goes through GetStationCurrentInfo.
            If info Is Nothing Then Exit Sub
            If logItemsChanged Then info.RaiseCurrentOCPItemsChanged()
            If showInfoChanged Then info.RaiseShowInfoChanged()
        End Sub

        ''' <summary>Replaces the station's now-playing items with the current item and the next ones.</summary>
        Public Shared Sub SetCurrentLogItems(database As MyriadDatabase, stationId As Integer, currentItem As LogItem, nextItems As List(Of LogItem))
            Dim info = GetStationCurrentInfo(stationId)
            If info Is Nothing Then Exit Sub
            ' Clearing and refilling happen under one lock, so anyone taking the same lock never
            ' sees a half-built list.
            SyncLock info.CurrentOcpLogItemsLock
                info.CurrentOcpLogItems.Clear()
                ' With no current item, the list holds only the next items.
                If currentItem IsNot Nothing Then info.CurrentOcpLogItems.Add(currentItem)
                info.CurrentOcpLogItems.AddItems(nextItems)
            End SyncLock
            ' The change notification is raised after the lock is released, so handlers that read
            ' the list under the same lock do not run while it is held.
            SynchroniseStationCurrentInfo(stationId, True)
        End Sub

        Public Shared Sub SetShowInformation(stationId As Integer, info As ShowInformation)
            Dim current = GetStationCurrentInfo(stationId)
            If current Is Nothing Then Exit Sub
            ' Only the show-info notification is raised; logItemsChanged is passed as False, so
            ' item views are not refreshed.
            current.ShowInformation = info
            SynchroniseStationCurrentInfo(stationId, False, True)
        End Sub

        ''' <summary>Puts a player's own item before the log's items; False when the station is unknown.</summary>
        Public Shared Function SetCurrentLogItemOverride(player As Object, database As MyriadDatabase, stationId As Integer, logItem As LogItem) As Boolean
            Dim info = GetStationCurrentInfo(stationId)
            If info Is Nothing OrElse player Is Nothing Then Return False
            SyncLock info.CurrentOcpLogItemsLock
                ' The player object is the key, so calling this again for the same player replaces
                ' its earlier item instead of adding a second one.
                info.OverrideLogItems(player) = logItem
            End SyncLock
            SynchroniseStationCurrentInfo(stationId, True)
            Return True
        End Function

        ''' <summary>Removes a player's own item; False when it had none.</summary>
        Public Shared Function ClearCurrentLogItemOverride(player As Object, stationId As Integer) As Boolean
            Dim info = GetStationCurrentInfo(stationId)
            If info Is Nothing OrElse player Is Nothing Then Return False
            Dim removed As Boolean
            SyncLock info.CurrentOcpLogItemsLock
                removed = info.OverrideLogItems.Remove(player)
            End SyncLock
            ' Views are notified only when an override was actually removed, so clearing a player
            ' that had none raises nothing.
            If removed Then SynchroniseStationCurrentInfo(stationId, True)
            Return removed
        End Function

#End Region
    End Class
End Namespace
