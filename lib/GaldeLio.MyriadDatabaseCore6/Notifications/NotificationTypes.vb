Namespace GaldeLio.MyriadDatabaseCore6.Notifications
    ''' <summary>The programs whose notifications can be subscribed to.</summary>
    Public Enum NotificationClassEnum
        None = 0
        Playout = 1
        ''' <summary>Every class: all notifications.</summary>
        GlobalNotificationClass = -1
    End Enum

    ''' <summary>
    ''' The notifications; each class has a block of a thousand values, and the round thousand
    ''' stands for the class itself.
    ''' </summary>
    Public Enum NotificationTypeEnum
        None = 0
        Playout = 1000
        <ComponentModel.Description("Media sync import failed")>
        MediaSyncImportFailed = 1001
        <ComponentModel.Description("Media sync import succeeded")>
        MediaSyncImportSucceeded = 1002
        LicenseExpiryWarning = 1003
        StationAutoRestartPublic = 1004
        StationAutomationPassedReminderPublic = 1005
    End Enum

    ''' <summary>What a notification says.</summary>
    Public Class NotificationParams
        Inherits Common6.XMLObjectDictionary

        Public Property Title As String
            Get
                Return GetText(NameOf(Title))
            End Get
            Set(value As String)
                Me(NameOf(Title)) = value
            End Set
        End Property

        Public Property SimpleText As String
            Get
                Return GetText(NameOf(SimpleText))
            End Get
            Set(value As String)
                Me(NameOf(SimpleText)) = value
            End Set
        End Property

        Public Property LongText As String
            Get
                Return GetText(NameOf(LongText))
            End Get
            Set(value As String)
                Me(NameOf(LongText)) = value
            End Set
        End Property
    End Class
End Namespace
