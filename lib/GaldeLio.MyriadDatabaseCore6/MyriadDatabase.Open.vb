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
    Public Class RegisterLocationParams
        Public Property MachineName As String
        Public Property SoftwareType As LocationInfo.SoftwareTypeEnum
        Public Property Version As String
        Public Property Description As String
        Public Property Tag As Object

        Public Sub New(machineName As String, softwareType As LocationInfo.SoftwareTypeEnum, version As String, description As String, tag As Object)
            Me.MachineName = machineName
            Me.SoftwareType = softwareType
            Me.Version = version
            Me.Description = description
            Me.Tag = tag
        End Sub
    End Class

    Partial Public Class MyriadDatabase
        Inherits MyriadDatabaseBase

        Private _Media As MyriadMedia

        ''' <summary>Raised for each activity event the database records.</summary>
        Public Event LogActionEvent(sender As MyriadDatabase, logItem As EventItem)

        Public Property LocationId As Integer
        ''' <summary>The highest media id the database hands out.</summary>
        Public Property MaxMediaId As Integer = 99999999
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
        Public Async Function OpenDatabaseAsync(databaseName As String, serverConnectionString As String, params As OpenDatabaseParams) As Task(Of Boolean)
            Me.DatabaseName = databaseName
            ServerConnectionString = serverConnectionString
            Try
                Using connection = Await GetConnectionAsync()
                End Using
                _NotificationManager = New NotificationManager(Me)
                Return True
            Catch ex As Exception
                ReportError($"Opening the Myriad database {databaseName}", ex, params Is Nothing OrElse params.SilentMode)
                Me.DatabaseName = Nothing
                Return False
            End Try
        End Function

        Public Sub CloseDatabase()
            _NotificationManager = Nothing
            DatabaseName = Nothing
            SqlConnection.ClearAllPools()
        End Sub

        ''' <summary>
        ''' The id of this computer and program in the Locations table, added there when new; its
        ''' version and last registration time are kept up to date.
        ''' </summary>
        Public Async Function RegisterLocationAsync(params As RegisterLocationParams) As Task(Of ObjectResult(Of Integer))
            Try
                Using connection = Await GetConnectionAsync()
                    Using command As New SqlCommand("UPDATE Locations SET Version = @Version, LastRegisteredUtc = @Now OUTPUT inserted.LocationId WHERE MachineName = @MachineName AND SoftwareType = @SoftwareType; " &
                                                    "IF @@ROWCOUNT = 0 INSERT INTO Locations (MachineName, SoftwareType, Version, LastRegisteredUtc) OUTPUT inserted.LocationId VALUES (@MachineName, @SoftwareType, @Version, @Now)", connection)
                        command.Parameters.AddWithValue("@MachineName", params.MachineName)
                        command.Parameters.AddWithValue("@SoftwareType", CInt(params.SoftwareType))
                        command.Parameters.AddWithValue("@Version", If(params.Version, ""))
                        command.Parameters.AddWithValue("@Now", Date.UtcNow)
                        Return New ObjectResult(Of Integer)(CInt(Await command.ExecuteScalarAsync()))
                    End Using
                End Using
            Catch ex As Exception
                Return New ObjectResult(Of Integer)(ex)
            End Try
        End Function

        Protected Sub OnLogActionEvent(logItem As EventItem)
            RaiseEvent LogActionEvent(Me, logItem)
        End Sub
    End Class
End Namespace
