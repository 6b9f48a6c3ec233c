Namespace GaldeLio.MyriadDatabaseCore6.Notifications
    Partial Public Class NotificationManager
        ''' <summary>A notification of this type: its title is the type's description (else its name), its text the texts given.</summary>
        Public Shared Function GetNotificationParams(notificationType As NotificationTypeEnum, ParamArray texts() As String) As NotificationParams
            Dim field = GetType(NotificationTypeEnum).GetField(notificationType.ToString)
            Dim description = CType(field?.GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False).FirstOrDefault, ComponentModel.DescriptionAttribute)?.Description
            Return New NotificationParams With {.Title = If(description, notificationType.ToString), .SimpleText = String.Join(" ", If(texts, {}))}
        End Function
    End Class
End Namespace
