Imports System.Data.SqlClient

Namespace GaldeLio.Common6
    ''' <summary>
    ''' How to reach a SQL Server: server\instance and the login. ConnectionString holds no
    ''' database; the Get*Connection methods open a connection to a named database.
    ''' </summary>
    Partial Public Class SqlConnectionSettings
        Public Enum AuthenticationModeEnum
            Windows
            UserPassword
        End Enum

        ''' <summary>
        ''' Defaults to the local SQL Express instance; ValidateConnectionString restores this value
        ''' when the server is blank.
        ''' </summary>
        Public Property ServerNameInstance As String = "localhost\SQLEXPRESS"
        Public Property AuthenticationMode As AuthenticationModeEnum = AuthenticationModeEnum.Windows
        ''' <summary>
        ''' LoginName and Password are used only in UserPassword mode; the ConnectionString getter
        ''' leaves them out in Windows mode.
        ''' </summary>
        Public Property LoginName As String = ""
        Public Property Password As String = ""

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The string is parsed through the ConnectionString setter; a blank string leaves all
        ''' defaults in place.
        ''' </summary>
        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>The server connection string (no database), ending with ";".</summary>
        Public Property ConnectionString As String
            Get
                ' The string is rebuilt from the parts on every read, so it reflects the current
                ' properties and never names a database.
                Dim builder As New SqlConnectionStringBuilder With {.DataSource = ServerNameInstance}
                If AuthenticationMode = AuthenticationModeEnum.Windows Then
                    builder.IntegratedSecurity = True
                Else
                    builder.UserID = LoginName
                    builder.Password = Password
                End If
                Return builder.ConnectionString & ";"
            End Get
            Set(value As String)
                ' A blank value is ignored, so the current server and login stay. A string without
                ' Data Source keeps the current server.
                If String.IsNullOrWhiteSpace(value) Then Return
                Dim builder As New SqlConnectionStringBuilder(value)
                If Not String.IsNullOrWhiteSpace(builder.DataSource) Then ServerNameInstance = builder.DataSource
                ' Integrated security, or no user ID, selects Windows. For example,
                ' "Server=db1;User ID=app;Password=x" gives UserPassword with login app. LoginName
                ' and Password are copied even in Windows mode, where the getter ignores them.
                AuthenticationMode = If(builder.IntegratedSecurity OrElse String.IsNullOrEmpty(builder.UserID), AuthenticationModeEnum.Windows, AuthenticationModeEnum.UserPassword)
                LoginName = builder.UserID
                Password = builder.Password
            End Set
        End Property

        ''' <summary>Fills in what the connection string lacks: a server, and a login when user/password is chosen.</summary>
        Public Sub ValidateConnectionString()
            ' Only blank parts are repaired; a named server that doesn't exist still passes.
            If String.IsNullOrWhiteSpace(ServerNameInstance) Then ServerNameInstance = "localhost\SQLEXPRESS"
            ' User/password without a login name falls back to Windows login rather than failing.
            If AuthenticationMode = AuthenticationModeEnum.UserPassword AndAlso String.IsNullOrWhiteSpace(LoginName) Then AuthenticationMode = AuthenticationModeEnum.Windows
        End Sub

        Public Function GetConnectionString(databaseName As String, Optional timeoutSeconds As Integer = 15) As String
            ' The server string is parsed, then the timeout and, when given, the database are
            ' added. GetConnectionString("Sales", 5) adds Initial Catalog=Sales and Connect
            ' Timeout=5; an empty name adds no catalog, so the login's default database is used.
            Dim builder As New SqlConnectionStringBuilder(ConnectionString) With {.ConnectTimeout = timeoutSeconds}
            If Not String.IsNullOrEmpty(databaseName) Then builder.InitialCatalog = databaseName
            Return builder.ConnectionString
        End Function

        ''' <summary>
        ''' An open connection to the database. A failure is thrown, or with silentMode logged and
        ''' Nothing returned.
        ''' </summary>
        Public Function GetDatabaseConnection(databaseName As String, silentMode As Boolean) As SqlConnection
            ' The caller owns the returned connection and must dispose it.
            Dim connection As New SqlConnection(GetConnectionString(databaseName))
            Try
                connection.Open()
                Return connection
            Catch ex As Exception When silentMode
                connection.Dispose()
                ReportError($"connecting to '{databaseName}' on '{ServerNameInstance}'", ex, True)
                Return Nothing
            End Try
        End Function

        Public Async Function GetDatabaseConnectionAsync(databaseName As String, silentMode As Boolean) As Threading.Tasks.Task(Of SqlConnection)
            Dim connection As New SqlConnection(GetConnectionString(databaseName))
            Try
                Await connection.OpenAsync()
                Return connection
            Catch ex As Exception When silentMode
                connection.Dispose()
                ReportError($"connecting to '{databaseName}' on '{ServerNameInstance}'", ex, True)
                Return Nothing
            End Try
        End Function

        ''' <summary>True when the database can be opened within timeoutSeconds; a failure is reported unless silent.</summary>
        Public Async Function TestDatabaseConnectionAsync(databaseName As String, timeoutSeconds As Integer, silentMode As Boolean) As Threading.Tasks.Task(Of Boolean)
            Try
                ' Unlike the Get methods, this one applies timeoutSeconds, and the connection is
                ' closed again as soon as it opens.
                Using connection As New SqlConnection(GetConnectionString(databaseName, timeoutSeconds))
                    Await connection.OpenAsync()
                    Return True
                End Using
            Catch ex As Exception
                ' Every failure, a timeout included, is caught here and becomes False; silentMode
                ' is only passed on to ReportError.
                ReportError($"connecting to '{databaseName}' on '{ServerNameInstance}'", ex, silentMode)
                Return False
            End Try
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, SqlConnectionSettings)
            ' Equality compares the derived strings, so two settings in Windows mode are equal
            ' even when their LoginName or Password differ.
            Return other IsNot Nothing AndAlso other.ConnectionString = ConnectionString
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' This hashes the same derived string that Equals compares, so equal settings hash
            ' alike.
            Return ConnectionString.GetHashCode
        End Function
    End Class
End Namespace
