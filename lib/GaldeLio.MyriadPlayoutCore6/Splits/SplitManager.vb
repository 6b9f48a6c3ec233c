Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Splits
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork

Namespace GaldeLio.MyriadPlayoutCore6.Splits
    ''' <summary>
    ''' A station's split manager: it keeps the station's split players, remote ones by their
    ''' connection id, passes group and break actions to them and raises their notices as its own.
    ''' </summary>
    Public Class SplitManager
        Inherits MyriadConnectionBase
        Implements ISplitManager

        ''' <summary>
        ''' Each event carries the manager as sender: StatusChanged comes from UpdateSplitStatus,
        ''' SplitGroupsInformation from ReportAvailableSplitGroupsAsync, the notifications are
        ''' relayed from the players or from TriggerSplitBreakNotificationEvent, and
        ''' SplitBreaksInformation from a local player's new breaks.
        ''' </summary>
        Public Event StatusChanged(sender As ISplitManager, status As SplitStatus) Implements ISplitManager.StatusChanged
        Public Event SplitGroupsInformation(sender As ISplitManager, e As SplitGroupInfoEventArgs) Implements ISplitManager.SplitGroupsInformation
        Public Event SplitGroupNotification(sender As ISplitManager, e As SplitGroupNotificationEventArgs) Implements ISplitManager.SplitGroupNotification
        Public Event SplitBreakNotification(sender As ISplitManager, e As SplitBreakNotificationEventArgs) Implements ISplitManager.SplitBreakNotification
        Public Event SplitBreaksInformation(sender As ISplitManager, e As SplitBreakInfoEventArgs) Implements ISplitManager.SplitBreaksInformation

        ''' <summary>
        ''' May be Nothing; ReportAvailableSplitGroupsAsync then returns without reading or
        ''' reporting anything.
        ''' </summary>
        Private ReadOnly _Database As MyriadDatabase
        ''' <summary>
        ''' Used from several threads, so every read and change takes a lock on the list itself;
        ''' readers take copies (AllPlayers, RemotePlayers) so that actions and sends run outside
        ''' the lock and players can be removed while a copy is looped over.
        ''' </summary>
        Private ReadOnly _Players As New List(Of SplitPlayerBase)

        ''' <summary>
        ''' The external reference is reported as ServerInformation; the station id goes to the base
        ''' connection and is used for the dump-all group action and the split group read.
        ''' </summary>
        Sub New(database As MyriadDatabase, externalReference As String, stationId As Integer)
            MyBase.New(stationId)
            _Database = database
            Me.ExternalReference = externalReference
        End Sub

        Public ReadOnly Property ExternalReference As String

        ''' <summary>
        ''' A copy in registration order, so callers can loop over it while RemoveSplit changes the
        ''' list, as ShutdownAsync and RemoveAllRemoteSplitMasters do.
        ''' </summary>
        Private Function AllPlayers() As List(Of SplitPlayerBase)
            SyncLock _Players
                Return _Players.ToList
            End SyncLock
        End Function

        ''' <summary>
        ''' Only RemoteSplitPlayer instances, in registration order; local players and remote
        ''' masters are left out of the status and of what is sent.
        ''' </summary>
        Private Function RemotePlayers() As List(Of RemoteSplitPlayer)
            SyncLock _Players
                Return _Players.OfType(Of RemoteSplitPlayer).ToList
            End SyncLock
        End Function

        ''' <summary>
        ''' Nothing when no remote player has that connection id. It takes the players' lock itself;
        ''' AddSplit calls it while already holding that lock, which works because a SyncLock
        ''' (Monitor) can be re-entered by the thread that holds it.
        ''' </summary>
        Public Function GetRemoteSlaveByContextId(connectionId As String) As RemoteSplitPlayer
            Return RemotePlayers.FirstOrDefault(Function(p) p.RemoteConnectionId = connectionId)
        End Function

        ''' <summary>
        ''' A player is refused, with False and no handlers attached, when the same instance is
        ''' registered or, for a remote player, when another remote player has the same connection
        ''' id. Handlers are attached after the lock is left; player types other than local and
        ''' remote players, such as RemoteSplitMaster, get none.
        ''' </summary>
        Public Function AddSplit(player As SplitPlayerBase) As Boolean Implements ISplitManager.AddSplit
            Dim remote = TryCast(player, RemoteSplitPlayer)
            SyncLock _Players
                If _Players.Contains(player) Then Return False
                If remote IsNot Nothing AndAlso GetRemoteSlaveByContextId(remote.RemoteConnectionId) IsNot Nothing Then Return False
                _Players.Add(player)
            End SyncLock
            If remote IsNot Nothing Then
                AddHandler remote.SplitGroupNotification, AddressOf Player_SplitGroupNotification
                AddHandler remote.SplitBreakNotification, AddressOf Player_SplitBreakNotification
            End If
            Dim local = TryCast(player, LocalSplitPlayer)
            If local IsNot Nothing Then
                AddHandler local.SplitAdvertBreakNotification, AddressOf LocalPlayer_SplitAdvertBreakNotification
                AddHandler local.SplitBreakInformationUpdated, AddressOf LocalPlayer_SplitBreakInformationUpdated
            End If
            Return True
        End Function

        ''' <summary>
        ''' A player that isn't registered is ignored, so handlers are detached only once. For a
        ''' RemoteSplitMaster the disconnect is started and not awaited, so RemoveSplit returns
        ''' before that connection is closed.
        ''' </summary>
        Public Sub RemoveSplit(player As SplitPlayerBase) Implements ISplitManager.RemoveSplit
            SyncLock _Players
                If Not _Players.Remove(player) Then Return
            End SyncLock
            TryCast(player, RemoteSplitMaster)?.DisconnectAsync()
            Dim remote = TryCast(player, RemoteSplitPlayer)
            If remote IsNot Nothing Then
                RemoveHandler remote.SplitGroupNotification, AddressOf Player_SplitGroupNotification
                RemoveHandler remote.SplitBreakNotification, AddressOf Player_SplitBreakNotification
            End If
            Dim local = TryCast(player, LocalSplitPlayer)
            If local IsNot Nothing Then
                RemoveHandler local.SplitAdvertBreakNotification, AddressOf LocalPlayer_SplitAdvertBreakNotification
                RemoveHandler local.SplitBreakInformationUpdated, AddressOf LocalPlayer_SplitBreakInformationUpdated
            End If
        End Sub

        ''' <summary>
        ''' A local player's break start and end are raised with the same arguments and the manager
        ''' as sender; unlike TriggerSplitBreakNotificationEvent, this leaves the current break
        ''' unchanged.
        ''' </summary>
        Private Sub LocalPlayer_SplitAdvertBreakNotification(sender As SplitPlayerBase, e As SplitBreakNotificationEventArgs)
            RaiseEvent SplitBreakNotification(Me, e)
        End Sub

        ''' <summary>The local player's breaks, reported as the manager's split breaks.</summary>
        Private Sub LocalPlayer_SplitBreakInformationUpdated(sender As SplitPlayerBase, breaks As List(Of AdvertBreak))
            ' The list is the one the local player built in SetAdvertBreaks, not its stored list,
            ' and holds only that player's breaks.
            RaiseEvent SplitBreaksInformation(Me, New SplitBreakInfoEventArgs With {.Breaks = breaks})
        End Sub

        ''' <summary>
        ''' Remote notices pass through unchanged except for the sender, which becomes the manager.
        ''' </summary>
        Private Sub Player_SplitGroupNotification(sender As RemoteSplitPlayer, e As SplitGroupNotificationEventArgs)
            RaiseEvent SplitGroupNotification(Me, e)
        End Sub

        ''' <summary>
        ''' Remote break notices reach the same event as the local player's, so handlers can't tell
        ''' them apart by sender.
        ''' </summary>
        Private Sub Player_SplitBreakNotification(sender As RemoteSplitPlayer, e As SplitBreakNotificationEventArgs)
            RaiseEvent SplitBreakNotification(Me, e)
        End Sub

        ''' <summary>The station's outgoing split break: its start makes it the current break, its end clears it.</summary>
        Public Sub TriggerSplitBreakNotificationEvent(e As SplitBreakNotificationEventArgs) Implements ISplitManager.TriggerSplitBreakNotificationEvent
            ' Only the two outgoing types change the current break; every notification is raised
            ' afterwards, whatever its type. An end clears the break only when it names the
            ' current one: start 10:00, start 10:30, end 10:00 leaves 10:30 current.
            Select Case e.NotificationType
                Case ISplitManager.NotificationTypeEnum.OutgoingBreakStart
                    _CurrentBreakUtc = e.BreakDateUtc
                Case ISplitManager.NotificationTypeEnum.OutgoingBreakEnd
                    If _CurrentBreakUtc = e.BreakDateUtc Then _CurrentBreakUtc = Date.MinValue
            End Select
            RaiseEvent SplitBreakNotification(Me, e)
        End Sub

        ''' <summary>
        ''' Date.MinValue means no break; only TriggerSplitBreakNotificationEvent sets it.
        ''' </summary>
        Private _CurrentBreakUtc As Date = Date.MinValue
        ''' <summary>The reference time of the split break the station plays; Date.MinValue when none plays.</summary>
        Public Function GetCurrentBreak() As Date
            Return _CurrentBreakUtc
        End Function

        ''' <summary>Passes a group action to every split player; False when there is none.</summary>
        Private Function PerformSplitGroupAction(e As SplitGroupActionEventArgs, actionType As SplitActionEventArgsBase.ActionTypeEnum) As Task(Of Boolean)
            ' ActionType is written into the caller's object, and that same object goes to every
            ' player. LocalSplitPlayer's and RemoteSplitMaster's overrides are Async Subs, so the
            ' loop doesn't wait for them, and the result says only whether any player was
            ' registered, not whether an action worked.
            e.ActionType = actionType
            Dim players = AllPlayers()
            For Each p In players
                p.PerformSplitGroupAction(e)
            Next
            Return Task.FromResult(players.Count > 0)
        End Function

        Public Function PlaySplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean) Implements ISplitManager.PlaySplitGroupAsync
            Return PerformSplitGroupAction(e, SplitActionEventArgsBase.ActionTypeEnum.Play)
        End Function

        ''' <summary>Cues a group; a cue into an empty player keeps its own action.</summary>
        Public Function CueSplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean) Implements ISplitManager.CueSplitGroupAsync
            ' Example: an args object with CueGroupIntoEmptyOpenema keeps that type; one with
            ' Play, Dump or anything else is sent as Cue.
            Return PerformSplitGroupAction(e, If(e.ActionType = SplitActionEventArgsBase.ActionTypeEnum.CueGroupIntoEmptyOpenema, e.ActionType, SplitActionEventArgsBase.ActionTypeEnum.Cue))
        End Function

        Public Function DumpSplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean) Implements ISplitManager.DumpSplitGroupAsync
            Return PerformSplitGroupAction(e, SplitActionEventArgsBase.ActionTypeEnum.Dump)
        End Function

        Public Function DumpAllSplitGroupsAsync() As Task(Of Boolean) Implements ISplitManager.DumpAllSplitGroupsAsync
            ' Dump-all has no single group, so the args carry -1 for group and item sequence, the
            ' station's id and the current UTC time.
            Return PerformSplitGroupAction(New SplitGroupActionEventArgs(StationId, SplitActionEventArgsBase.ActionTypeEnum.DumpAll, -1, -1, Date.UtcNow), SplitActionEventArgsBase.ActionTypeEnum.DumpAll)
        End Function

        ''' <summary>Passes a break action to every split player; False when there is none.</summary>
        Private Function PerformSplitBreakAction(actionType As SplitActionEventArgsBase.ActionTypeEnum, breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            ' A fresh args object is built for each call and shared by all players.
            ' LocalSplitPlayer finds the break by BreakDateUtc alone; Reference is only passed
            ' along.
            Dim e As New SplitBreakActionEventArgs With {.ActionType = actionType, .BreakDateUtc = breakDateUtc, .Reference = reference}
            Dim players = AllPlayers()
            For Each p In players
                p.PerformSplitBreakAction(e)
            Next
            Return Task.FromResult(players.Count > 0)
        End Function

        Public Function PlaySplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean) Implements ISplitManager.PlaySplitBreakAsync
            Return PerformSplitBreakAction(SplitActionEventArgsBase.ActionTypeEnum.Play, breakDateUtc, reference)
        End Function

        Public Function CueSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean) Implements ISplitManager.CueSplitBreakAsync
            Return PerformSplitBreakAction(SplitActionEventArgsBase.ActionTypeEnum.Cue, breakDateUtc, reference)
        End Function

        Public Function DumpSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean) Implements ISplitManager.DumpSplitBreakAsync
            Return PerformSplitBreakAction(SplitActionEventArgsBase.ActionTypeEnum.Dump, breakDateUtc, reference)
        End Function

        Public Function DumpAllSplitBreaksAsync() As Task(Of Boolean) Implements ISplitManager.DumpAllSplitBreaksAsync
            ' Date.MinValue and 0 name no break; LocalSplitPlayer handles DumpAll as a Dump and
            ' stops whatever break it has cued or playing.
            Return PerformSplitBreakAction(SplitActionEventArgsBase.ActionTypeEnum.DumpAll, Date.MinValue, 0)
        End Function

        ''' <summary>Sends the show information to every remote player; False when one of them can't.</summary>
        Public Overrides Async Function SendCurrentShowInfoAsync() As Task(Of Boolean)
            ' Every remote player is tried even after one fails; with no remote players the result
            ' is True.
            Dim result = True
            For Each p In RemotePlayers()
                If Not Await p.SendCurrentShowInfoAsync() Then result = False
            Next
            Return result
        End Function

        Public Overrides Async Function SendCurrentAndNextLogItemsAsync() As Task
            ' Sent to one player at a time, in registration order; each remote player only raises
            ' its event, so each task is already complete.
            For Each p In RemotePlayers()
                Await p.SendCurrentAndNextLogItemsAsync()
            Next
        End Function

        Public Overrides Async Function SendSocialMessageAsync(destinations As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean)
            ' Same rule as for the show information: True with no remote players, False if any one
            ' returns False.
            Dim result = True
            For Each p In RemotePlayers()
                If Not Await p.SendSocialMessageAsync(destinations, message, source) Then result = False
            Next
            Return result
        End Function

#Region "Status, groups and breaks"

        ''' <summary>
        ''' Nothing until UpdateSplitStatus finds a status, and again whenever no remote player
        ''' reports one.
        ''' </summary>
        Private _SplitManagerStatus As SplitStatus
        ''' <summary>The status the split players report, the first registered player's first.</summary>
        Public ReadOnly Property SplitManagerStatus As SplitStatus
            Get
                Return _SplitManagerStatus
            End Get
        End Property

        ''' <summary>Takes the players' status as the manager's own, and tells the station when it changed.</summary>
        Public Sub UpdateSplitStatus()
            ' Object.Equals treats two Nothing values as equal, so no event fires while no status
            ' is known; otherwise it uses SplitStatus's own equality. A status that turns to
            ' Nothing is raised as Nothing.
            Dim status = RemotePlayers.Select(Function(p) p.RemoteStatus).FirstOrDefault(Function(s) s IsNot Nothing)
            If Object.Equals(status, _SplitManagerStatus) Then Return
            _SplitManagerStatus = status
            RaiseEvent StatusChanged(Me, status)
        End Sub

        ''' <summary>
        ''' Replaced as a whole by ReportAvailableSplitGroupsAsync rather than changed in place;
        ''' readers copy whichever list they get.
        ''' </summary>
        Private _SplitGroups As New List(Of SplitGroup)

        ''' <summary>The station's split groups, as last reported.</summary>
        Public Function GetSplitGroupsInformation() As List(Of SplitGroup)
            Return _SplitGroups.ToList
        End Function

        ''' <summary>The ids of the station's split groups, consecutive ids joined into one range.</summary>
        Public Function GetSplitGroupRanges() As List(Of SplitGroupRange)
            Dim ranges As New List(Of SplitGroupRange)
            ' Example: group ids 7, 1, 3, 2, 2, 8 become 1, 2, 3, 7, 8 after Distinct and sorting,
            ' and give the ranges 1 to 3 and 7 to 8; with no groups the list is empty.
            For Each id In _SplitGroups.Select(Function(g) g.GroupId).Distinct.OrderBy(Function(i) i)
                ' A range grows only when the id follows its last one exactly; any gap starts a
                ' new range.
                If ranges.Count > 0 AndAlso ranges.Last.LastGroupId = id - 1 Then
                    ranges.Last.LastGroupId = id
                Else
                    ranges.Add(New SplitGroupRange With {.FirstGroupId = id, .LastGroupId = id})
                End If
            Next
            Return ranges
        End Function

        ''' <summary>Reads the station's split groups from the database and reports them to the station.</summary>
        Public Async Function ReportAvailableSplitGroupsAsync(allGroupsIncluded As Boolean) As Task Implements ISplitManager.ReportAvailableSplitGroupsAsync
            If _Database Is Nothing Then Return
            ' A Nothing result keeps the groups read before and reports nothing. The event gets a
            ' copy, so handlers can't change the stored list.
            Dim groups = Await _Database.ReadSplitGroupsAsync(StationId, True)
            If groups Is Nothing Then Return
            _SplitGroups = groups
            RaiseEvent SplitGroupsInformation(Me, New SplitGroupInfoEventArgs With {.GroupInfos = groups.ToList, .AllGroupsIncluded = allGroupsIncluded})
        End Function

        ''' <summary>The local split players' breaks at the given reference times (all their breaks when none are given).</summary>
        Public Function ReadSplitBreakLengthsAsync(breakDates As List(Of Date)) As Task(Of List(Of AdvertBreak))
            ' Breaks of all local players are merged, so two players with a break at the same time
            ' give two entries. A date matches only by exact equality, and a Nothing or empty list
            ' keeps every break. Example: dates {10:00} over breaks at 09:00, 10:00 and 10:00
            ' return the two 10:00 breaks.
            Dim breaks = AllPlayers.OfType(Of LocalSplitPlayer).SelectMany(Function(p) p.GetAdvertBreaks)
            If breakDates IsNot Nothing AndAlso breakDates.Count > 0 Then breaks = breaks.Where(Function(b) breakDates.Contains(b.ReferenceDateTimeUtc))
            Return Task.FromResult(breaks.OrderBy(Function(b) b.ReferenceDateTimeUtc).ToList)
        End Function

#End Region

#Region "Remote split master"

        ''' <summary>
        ''' WithEvents ties the Handles subs below to whatever client is assigned: setting a new one
        ''' moves them from the old client to the new, and Nothing detaches them.
        ''' </summary>
        Private WithEvents _RemoteSplitMasterConnection As SignalR.PlayoutManagerClient
        ''' <summary>This split station's connection to its split master in another program; the actions the master sends are performed by this manager's players.</summary>
        Public Property RemoteSplitMasterConnection As SignalR.PlayoutManagerClient
            Get
                Return _RemoteSplitMasterConnection
            End Get
            Set(value As SignalR.PlayoutManagerClient)
                _RemoteSplitMasterConnection = value
            End Set
        End Property

        Public ReadOnly Property IsConnectedToRemoteSplitMaster As Boolean
            Get
                Return _RemoteSplitMasterConnection IsNot Nothing AndAlso _RemoteSplitMasterConnection.IsConnected
            End Get
        End Property

        Private Async Sub RemoteSplitMaster_SplitGroupActionReceived(sender As SignalR.PlayoutManagerClient, e As SplitGroupActionEventArgs) Handles _RemoteSplitMasterConnection.SplitGroupActionReceived
            ' Actions the master sends are run on this station's players with their own type; the
            ' group args object is passed on as received.
            Await PerformSplitGroupAction(e, e.ActionType)
        End Sub

        Private Async Sub RemoteSplitMaster_SplitBreakActionReceived(sender As SignalR.PlayoutManagerClient, e As SplitBreakActionEventArgs) Handles _RemoteSplitMasterConnection.SplitBreakActionReceived
            ' The break args are rebuilt from their fields, so players here get a new object.
            Await PerformSplitBreakAction(e.ActionType, e.BreakDateUtc, e.Reference)
        End Sub

        ''' <summary>Drops the split masters in other programs that this manager passes its actions to.</summary>
        Public Sub RemoveAllRemoteSplitMasters() Implements ISplitManager.RemoveAllRemoteSplitMasters
            ' Loops over a copy, since RemoveSplit takes each master out of the player list; each
            ' master's disconnect is started there.
            For Each p In AllPlayers.OfType(Of RemoteSplitMaster)
                RemoveSplit(p)
            Next
        End Sub

#End Region

#Region "Connection and controller"

        Public Property SplitController As ISplitManager.ControllerInformation Implements ISplitManager.SplitController
        ''' <summary>Serialises the registering and unregistering of the split controller.</summary>
        Public ReadOnly Property SplitControllerLockSemaphore As New Threading.SemaphoreSlim(1, 1)

        Public Function IsConnectionController(connectionId As String) As Boolean
            ' String.Equals compares ordinally, case-sensitive, and counts two Nothing values as
            ' equal, so a controller with no connection id matches a Nothing id.
            Return SplitController IsNot Nothing AndAlso String.Equals(SplitController.RemoteConnectionId, connectionId)
        End Function

        ''' <summary>
        ''' Reported as an on-air mode connection, not a basic one, with the external reference as
        ''' its server information.
        ''' </summary>
        Public Overrides ReadOnly Property ConnectionType As ConnectionTypeEnum
            Get
                Return ConnectionTypeEnum.OnAirMode
            End Get
        End Property

        Public Overrides ReadOnly Property IsBasicConnection As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property ServerInformation As String
            Get
                Return ExternalReference
            End Get
        End Property

        ''' <summary>Takes the split network into this station's control; a split station is connected while its split master connection is.</summary>
        Public Overrides Function RequestConnection(silentMode As Boolean) As Boolean
            ' The request is recorded even when it fails. Example: with no master client set, the
            ' result is True at once; with a client set but disconnected, it is False.
            IsConnectionRequested = True
            IsConnected = _RemoteSplitMasterConnection Is Nothing OrElse IsConnectedToRemoteSplitMaster
            Return IsConnected
        End Function

        Public Overrides Function ReleaseConnectionAsync(reason As OnAirControl.ReleaseReasonEnum) As Task
            ' Only the flags are cleared; the players, controller and master client stay.
            IsConnectionRequested = False
            IsConnected = False
            Return Task.CompletedTask
        End Function

        ''' <summary>Drops the split players and the controller, and releases the connection.</summary>
        Public Overrides Async Function ShutdownAsync() As Task
            ' Players are removed first, over a copy, with their handlers detached and any remote
            ' master's disconnect started; the controller is cleared before the connection is
            ' released with StationClosed.
            For Each p In AllPlayers()
                RemoveSplit(p)
            Next
            SplitController = Nothing
            Await ReleaseConnectionAsync(OnAirControl.ReleaseReasonEnum.StationClosed)
        End Function

#End Region
    End Class
End Namespace
