Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>The databases on a SQL server: whether one exists, and making a new Myriad database.</summary>
    Partial Public NotInheritable Class Databases
        ''' <summary>
        ''' The class has only shared members; the private constructor stops instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' HAS_DBACCESS counts a database only if this login can open it, so one that exists but
        ''' can't be opened reports False.
        ''' </summary>
        Private Const EXISTS_SQL As String = "SELECT COUNT(*) FROM sys.databases WHERE name = @Name AND HAS_DBACCESS(name) = 1"

        Public Shared Function CheckDatabaseExists(serverConnectionString As String, databaseName As String, silentMode As Boolean) As Boolean
            Try
                Using connection As New SqlConnection(serverConnectionString)
                    connection.Open()
                    Using command As New SqlCommand(EXISTS_SQL, connection)
                        command.Parameters.AddWithValue("@Name", databaseName)
                        ' COUNT(*) is 0 or 1 for a database name; any positive count means found.
                        Return CInt(command.ExecuteScalar()) > 0
                    End Using
                End Using
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                ' Errors are reported unless silent and read as "does not exist", so the result
                ' alone can't tell an unreachable server from a missing database.
                ReportError($"checking whether the database '{databaseName}' exists", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same query and failure handling as CheckDatabaseExists, without blocking the calling
        ''' thread.
        ''' </summary>
        Public Shared Async Function CheckDatabaseExistsAsync(serverConnectionString As String, databaseName As String, silentMode As Boolean) As Task(Of Boolean)
            Try
                Using connection As New SqlConnection(serverConnectionString)
                    Await connection.OpenAsync()
                    Using command As New SqlCommand(EXISTS_SQL, connection)
                        command.Parameters.AddWithValue("@Name", databaseName)
                        Return CInt(Await command.ExecuteScalarAsync()) > 0
                    End Using
                End Using
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                ReportError($"checking whether the database '{databaseName}' exists", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>Makes the database on the server and its Myriad tables (Schema/MyriadDatabase.sql).</summary>
        Public Shared Function CreateDatabase(serverConnectionString As String, databaseName As String, databaseType As DatabaseDescription.DatabaseTypeEnum, silentMode As Boolean) As Boolean
            Try
                Using connection As New SqlConnection(serverConnectionString)
                    connection.Open()
                    ' The name is quoted as an identifier because CREATE DATABASE can't take it as
                    ' a parameter.
                    Using command As New SqlCommand("CREATE DATABASE " & New SqlCommandBuilder().QuoteIdentifier(databaseName), connection)
                        command.ExecuteNonQuery()
                    End Using
                    ' Switching here makes the script's objects in the new database, not the
                    ' connection's default one.
                    connection.ChangeDatabase(databaseName)
                    ' The script is embedded in this assembly. If the resource name doesn't match,
                    ' stream is Nothing and StreamReader throws ArgumentNullException, an
                    ' ArgumentException, which is caught below.
                    Using stream = GetType(Databases).Assembly.GetManifestResourceStream("GaldeLio.MyriadDatabaseCore6.MyriadDatabase.sql"), reader As New IO.StreamReader(stream)
                        Using command As New SqlCommand(reader.ReadToEnd, connection)
                            ' The script receives the database type as a string parameter.
                            command.Parameters.AddWithValue("@DatabaseType", CInt(databaseType).ToInvariantString)
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                End Using
                Return True
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                ReportError($"creating the database '{databaseName}'", ex, silentMode)
                ' A failure after CREATE DATABASE leaves the new database in place; False only
                ' means the whole job didn't finish.
                Return False
            End Try
        End Function
    End Class
End Namespace
