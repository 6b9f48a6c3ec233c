Imports GaldeLio.MyriadCore6.Connections

Namespace GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
    ''' <summary>A station's split manager: it reports split groups, breaks and its status to the split controller.</summary>
    Public Interface ISplitManager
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
    End Interface
End Namespace
