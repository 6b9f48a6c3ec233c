Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Splits

Namespace GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
    ''' <summary>A station's split manager: it reports split groups, breaks and its status to the split controller.</summary>
    Public Interface ISplitManager
        Inherits IMyriadConnection

        Enum NotificationTypeEnum
            BreaksUpdate
            OutgoingBreakStart
            OutgoingBreakEnd
        End Enum

        ''' <summary>What a split controller or a remote split player sends when it registers.</summary>
        Class SplitsRegisterInformation
            Public Property CurrentStatus As SplitStatus
        End Class

        ''' <summary>The client that controls the split manager, known by its SignalR connection id.</summary>
        Class ControllerInformation
            Public Sub New(remoteConnectionId As String, info As SplitsRegisterInformation)
                Me.RemoteConnectionId = remoteConnectionId
                Me.Info = info
            End Sub

            Public ReadOnly Property RemoteConnectionId As String
            Public ReadOnly Property Info As SplitsRegisterInformation
        End Class

        Event StatusChanged(sender As ISplitManager, status As SplitStatus)
        Event SplitGroupsInformation(sender As ISplitManager, e As SplitGroupInfoEventArgs)
        Event SplitGroupNotification(sender As ISplitManager, e As SplitGroupNotificationEventArgs)
        Event SplitBreakNotification(sender As ISplitManager, e As SplitBreakNotificationEventArgs)
        Event SplitBreaksInformation(sender As ISplitManager, e As SplitBreakInfoEventArgs)

        ''' <summary>The client that controls the split manager; Nothing when none has registered.</summary>
        Property SplitController As ControllerInformation
        ''' <summary>Adds a split player; False when it is already there.</summary>
        Function AddSplit(player As SplitPlayerBase) As Boolean
        Sub RemoveSplit(player As SplitPlayerBase)
        Function PlaySplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean)
        Function CueSplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean)
        Function DumpSplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean)
        Function DumpAllSplitGroupsAsync() As Task(Of Boolean)
        Function PlaySplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
        Function CueSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
        Function DumpSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
        Function DumpAllSplitBreaksAsync() As Task(Of Boolean)
        Sub TriggerSplitBreakNotificationEvent(e As SplitBreakNotificationEventArgs)
        ''' <summary>Reports the station's split groups to the station.</summary>
        Function ReportAvailableSplitGroupsAsync(allGroupsIncluded As Boolean) As Task
        ''' <summary>Drops the split masters in other programs that the manager passes its actions to.</summary>
        Sub RemoveAllRemoteSplitMasters()
    End Interface
End Namespace
