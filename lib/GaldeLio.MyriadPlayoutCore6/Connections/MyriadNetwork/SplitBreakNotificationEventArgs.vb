Namespace GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
    ''' <summary>A notice about split breaks: an update of the list, or an outgoing break's start or end.</summary>
    Public Class SplitBreakNotificationEventArgs
        Inherits EventArgs

        Public Sub New(notificationType As ISplitManager.NotificationTypeEnum, breakDateUtc As Date)
            Me.NotificationType = notificationType
            Me.BreakDateUtc = breakDateUtc
        End Sub

        Public Property NotificationType As ISplitManager.NotificationTypeEnum
        Public Property BreakDateUtc As Date
    End Class
End Namespace
