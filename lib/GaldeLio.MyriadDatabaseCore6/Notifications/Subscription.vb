Namespace GaldeLio.MyriadDatabaseCore6.Notifications
    ''' <summary>Who gets a notification (e-mail addresses or "pushover:" keys), and through which channel.</summary>
    Public Class Subscription
        Public Property NotificationType As NotificationTypeEnum
        Public Property NotificationReference As String
        Public Property ChannelReference As String = ""
        Public Property Recipients As New List(Of String)

        Public ReadOnly Property NotificationClass As NotificationClassEnum
            Get
                Return GetNotificationClassForType(NotificationType)
            End Get
        End Property

        Public Shared Function GetNotificationClassForType(notificationType As NotificationTypeEnum) As NotificationClassEnum
            Return CType(CInt(notificationType) \ 1000, NotificationClassEnum)
        End Function

        ''' <summary>The notification types of the class (every type for GlobalNotificationClass), not the class's own round value.</summary>
        Public Shared Function GetAllNotificationTypesForClass(notificationClass As NotificationClassEnum) As List(Of NotificationTypeEnum)
            Return [Enum].GetValues(GetType(NotificationTypeEnum)).Cast(Of NotificationTypeEnum).
                Where(Function(t) CInt(t) Mod 1000 <> 0 AndAlso (notificationClass = NotificationClassEnum.GlobalNotificationClass OrElse GetNotificationClassForType(t) = notificationClass)).ToList
        End Function
    End Class
End Namespace
