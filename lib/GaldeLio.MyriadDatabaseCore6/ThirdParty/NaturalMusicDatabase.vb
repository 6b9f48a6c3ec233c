Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>NaturalMusic scheduling databases on a SQL server: those holding its Categories table.</summary>
    Public NotInheritable Class NaturalMusicDatabase
        ''' <summary>
        ''' The constructor is private, so the class is only used through its shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>The names of the server's NaturalMusic databases.</summary>
        Public Shared Function EnumerateDatabases(settings As SqlConnectionSettings, progress As ProgressItem) As List(Of String)
            Dim result As New List(Of String)
            ' One connection serves both the listing query and the per-database check below.
            Using connection As New SqlConnection(settings.GetConnectionString(""))
                connection.Open()
                Dim names As New List(Of String)
                ' In SQL Server, database_id 1 to 4 are the system databases, so only user
                ' databases are listed. HAS_DBACCESS keeps only those the login can open.
                Using command As New SqlCommand("SELECT name FROM sys.databases WHERE database_id > 4 AND HAS_DBACCESS(name) = 1 ORDER BY name", connection)
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            names.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
                ' All names are read first. This closes the reader before the checks run on the
                ' same connection, which without MARS allows only one open reader.
                For i = 0 To names.Count - 1
                    Using command As New SqlCommand("SELECT OBJECT_ID(@Categories)", connection)
                        ' The name is quoted as an identifier, so a database named My DB is
                        ' checked as [My DB].dbo.Categories. OBJECT_ID returns NULL when that
                        ' table is absent.
                        command.Parameters.AddWithValue("@Categories", New SqlCommandBuilder().QuoteIdentifier(names(i)) & ".dbo.Categories")
                        If Not IsDBNull(command.ExecuteScalar()) Then result.Add(names(i))
                    End Using
                    ' Three of four databases checked gives 75. With no names the loop never runs,
                    ' so this never divides by zero.
                    If progress IsNot Nothing Then progress.Progress = (i + 1) * 100.0 / names.Count
                Next
            End Using
            Return result
        End Function

        ''' <summary>The song categories of the NaturalMusic database the connection string names.</summary>
        Public Shared Async Function ReadCategoriesAsync(connectionString As String) As Task(Of List(Of String))
            Dim categories As New List(Of String)
            Using connection As New SqlConnection(connectionString)
                Await connection.OpenAsync()
                ' The categories come back in name order, not in the table's stored order.
                Using command As New SqlCommand("SELECT Name FROM dbo.Categories ORDER BY Name", connection)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            categories.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
            End Using
            Return categories
        End Function
    End Class
End Namespace
