Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6.Notifications

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadDatabase
        Inherits MyriadDatabaseBase

        Private _Media As MyriadMedia
        Private _NotificationManager As NotificationManager

        ''' <summary>Raised for each activity event the database records.</summary>
        Public Event LogActionEvent(sender As MyriadDatabase, logItem As EventItem)

        ''' <summary>The database's media; a media object set here works on this database.</summary>
        Public Property Media As MyriadMedia
            Get
                Return _Media
            End Get
            Set(value As MyriadMedia)
                _Media = value
                If value IsNot Nothing Then value.Database = Me
            End Set
        End Property

        Public ReadOnly Property NotificationManager As NotificationManager
            Get
                If _NotificationManager Is Nothing Then _NotificationManager = New NotificationManager(Me)
                Return _NotificationManager
            End Get
        End Property

        Protected Sub OnLogActionEvent(logItem As EventItem)
            RaiseEvent LogActionEvent(Me, logItem)
        End Sub
    End Class
End Namespace
