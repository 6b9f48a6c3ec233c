Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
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

        Public Event StatusChanged(sender As ISplitManager, status As SplitStatus) Implements ISplitManager.StatusChanged
        Public Event SplitGroupsInformation(sender As ISplitManager, e As SplitGroupInfoEventArgs) Implements ISplitManager.SplitGroupsInformation
        Public Event SplitGroupNotification(sender As ISplitManager, e As SplitGroupNotificationEventArgs) Implements ISplitManager.SplitGroupNotification
        Public Event SplitBreakNotification(sender As ISplitManager, e As SplitBreakNotificationEventArgs) Implements ISplitManager.SplitBreakNotification
        Public Event SplitBreaksInformation(sender As ISplitManager, e As SplitBreakInfoEventArgs) Implements ISplitManager.SplitBreaksInformation

        Private ReadOnly _Database As MyriadDatabase
        Private ReadOnly _Players As New List(Of SplitPlayerBase)

        Sub New(database As MyriadDatabase, externalReference As String, stationId As Integer)
            MyBase.New(stationId)
            _Database = database
            Me.ExternalReference = externalReference
        End Sub

        Public ReadOnly Property ExternalReference As String

        Private Function AllPlayers() As List(Of SplitPlayerBase)
            SyncLock _Players
                Return _Players.ToList
            End SyncLock
        End Function

        Private Function RemotePlayers() As List(Of RemoteSplitPlayer)
            SyncLock _Players
                Return _Players.OfType(Of RemoteSplitPlayer).ToList
            End SyncLock
        End Function

        Public Function GetRemoteSlaveByContextId(connectionId As String) As RemoteSplitPlayer
            Return RemotePlayers.FirstOrDefault(Function(p) p.RemoteConnectionId = connectionId)
        End Function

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
            Return True
        End Function

        Public Sub RemoveSplit(player As SplitPlayerBase) Implements ISplitManager.RemoveSplit
            SyncLock _Players
                If Not _Players.Remove(player) Then Return
            End SyncLock
            Dim remote = TryCast(player, RemoteSplitPlayer)
            If remote IsNot Nothing Then
                RemoveHandler remote.SplitGroupNotification, AddressOf Player_SplitGroupNotification
                RemoveHandler remote.SplitBreakNotification, AddressOf Player_SplitBreakNotification
            End If
        End Sub

        Private Sub Player_SplitGroupNotification(sender As RemoteSplitPlayer, e As SplitGroupNotificationEventArgs)
            RaiseEvent SplitGroupNotification(Me, e)
        End Sub

        Private Sub Player_SplitBreakNotification(sender As RemoteSplitPlayer, e As SplitBreakNotificationEventArgs)
            RaiseEvent SplitBreakNotification(Me, e)
        End Sub

        Public Sub TriggerSplitBreakNotificationEvent(e As SplitBreakNotificationEventArgs) Implements ISplitManager.TriggerSplitBreakNotificationEvent
            RaiseEvent SplitBreakNotification(Me, e)
        End Sub

        ''' <summary>Passes a group action to every split player; False when there is none.</summary>
        Private Function PerformSplitGroupAction(e As SplitGroupActionEventArgs, actionType As SplitActionEventArgsBase.ActionTypeEnum) As Task(Of Boolean)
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
            Return PerformSplitGroupAction(e, If(e.ActionType = SplitActionEventArgsBase.ActionTypeEnum.CueGroupIntoEmptyOpenema, e.ActionType, SplitActionEventArgsBase.ActionTypeEnum.Cue))
        End Function

        Public Function DumpSplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean) Implements ISplitManager.DumpSplitGroupAsync
            Return PerformSplitGroupAction(e, SplitActionEventArgsBase.ActionTypeEnum.Dump)
        End Function

        Public Function DumpAllSplitGroupsAsync() As Task(Of Boolean) Implements ISplitManager.DumpAllSplitGroupsAsync
            Return PerformSplitGroupAction(New SplitGroupActionEventArgs(StationId, SplitActionEventArgsBase.ActionTypeEnum.DumpAll, -1, -1, Date.UtcNow), SplitActionEventArgsBase.ActionTypeEnum.DumpAll)
        End Function

        ''' <summary>Passes a break action to every split player; False when there is none.</summary>
        Private Function PerformSplitBreakAction(actionType As SplitActionEventArgsBase.ActionTypeEnum, breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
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
            Return PerformSplitBreakAction(SplitActionEventArgsBase.ActionTypeEnum.DumpAll, Date.MinValue, 0)
        End Function

        ''' <summary>Sends the show information to every remote player; False when one of them can't.</summary>
        Public Overrides Async Function SendCurrentShowInfoAsync() As Task(Of Boolean)
            Dim result = True
            For Each p In RemotePlayers()
                If Not Await p.SendCurrentShowInfoAsync() Then result = False
            Next
            Return result
        End Function

        Public Overrides Async Function SendCurrentAndNextLogItemsAsync() As Task
            For Each p In RemotePlayers()
                Await p.SendCurrentAndNextLogItemsAsync()
            Next
        End Function

        Public Overrides Async Function SendSocialMessageAsync(destinations As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean)
            Dim result = True
            For Each p In RemotePlayers()
                If Not Await p.SendSocialMessageAsync(destinations, message, source) Then result = False
            Next
            Return result
        End Function

#Region "Connection and controller"

        Public Property SplitController As ISplitManager.ControllerInformation Implements ISplitManager.SplitController
        ''' <summary>Serialises the registering and unregistering of the split controller.</summary>
        Public ReadOnly Property SplitControllerLockSemaphore As New Threading.SemaphoreSlim(1, 1)

        Public Function IsConnectionController(connectionId As String) As Boolean
            Return SplitController IsNot Nothing AndAlso String.Equals(SplitController.RemoteConnectionId, connectionId)
        End Function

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

        ''' <summary>Takes the split network into this station's control.</summary>
        Public Overrides Function RequestConnection(silentMode As Boolean) As Boolean
            IsConnectionRequested = True
            IsConnected = True
            Return True
        End Function

        Public Overrides Function ReleaseConnectionAsync(reason As OnAirControl.ReleaseReasonEnum) As Task
            IsConnectionRequested = False
            IsConnected = False
            Return Task.CompletedTask
        End Function

        ''' <summary>Drops the split players and the controller, and releases the connection.</summary>
        Public Overrides Async Function ShutdownAsync() As Task
            For Each p In AllPlayers()
                RemoveSplit(p)
            Next
            SplitController = Nothing
            Await ReleaseConnectionAsync(OnAirControl.ReleaseReasonEnum.StationClosed)
        End Function

#End Region
    End Class
End Namespace
