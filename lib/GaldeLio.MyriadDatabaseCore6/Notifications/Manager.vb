Namespace GaldeLio.MyriadDatabaseCore6.Notifications
    ''' <summary>Makes the text of a notification from its type and values.</summary>
    Public NotInheritable Class Manager
        Private Sub New()
        End Sub

        ''' <summary>The notification's title is its type's description (else its name); its text the values, one a line.</summary>
        Public Shared Function GetNotificationParams(notificationType As NotificationTypeEnum, ParamArray values() As String) As NotificationParams
            Dim description = GetType(NotificationTypeEnum).GetField(notificationType.ToString)?.GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False).OfType(Of ComponentModel.DescriptionAttribute).FirstOrDefault
            Dim title = If(description?.Description, notificationType.ToString)
            Dim text = String.Join(Environment.NewLine, If(values, New String() {}))
            Return New NotificationParams With {.Title = title, .SimpleText = text, .LongText = text}
        End Function
    End Class
End Namespace
