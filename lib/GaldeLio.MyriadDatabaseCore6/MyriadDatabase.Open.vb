Imports System.Data.SqlClient
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6.Notifications

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>How a database is opened: whether the user may be asked, or told of failures.</summary>
    Public Class OpenDatabaseParams
        Public Property AllowPrompts As Boolean
        Public Property SilentMode As Boolean

        Public Sub New(allowPrompts As Boolean, silentMode As Boolean)
            Me.AllowPrompts = allowPrompts
            Me.SilentMode = silentMode
        End Sub
    End Class

    ''' <summary>The computer and program that register as a location of the database.</summary>
    Partial Public Class MyriadDatabase
        Inherits MyriadDatabaseBase

        Private _Media As MyriadMedia

        ''' <summary>Raised for each activity event the database records.</summary>
        Public Event LogActionEvent(sender As MyriadDatabase, logItem As EventItem)

        Public Property LocationId As Integer
        ''' <summary>The highest media id the database hands out.</summary>
        Public ReadOnly Property DirectoryDatabase As DirectoryDatabase
        Public ReadOnly Property NotificationManager As NotificationManager

        ''' <summary>A database whose files are at fileLocations; owner is not used.</summary>
        Public Sub New(owner As Object, fileLocations As SharedSettings.FileLocationsClass, directoryDatabase As DirectoryDatabase)
            Me.New()
            Me.FileLocations = fileLocations
            _DirectoryDatabase = directoryDatabase
        End Sub

        Public Property Media As MyriadMedia
            Get
                Return _Media
            End Get
            Set(value As MyriadMedia)
                _Media = value
                If value IsNot Nothing Then value.Database = Me
            End Set
        End Property

        ''' <summary>Opens the database on the server and checks it can be reached.</summary>

        Public Sub CloseDatabase()
            _NotificationManager = Nothing
            DatabaseName = Nothing
            SqlConnection.ClearAllPools()
        End Sub

        ''' <summary>
        ''' The id of this computer and program in the Locations table, added there when new; its
        ''' version and last registration time are kept up to date.
        ''' </summary>

        Protected Sub OnLogActionEvent(logItem As EventItem)
            RaiseEvent LogActionEvent(Me, logItem)
        End Sub
    End Class
End Namespace
