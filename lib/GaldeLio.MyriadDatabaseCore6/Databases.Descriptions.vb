Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public NotInheritable Class Databases
        ''' <summary>
        ''' The databases on the server of the given kind (their Settings hold Database.Type; All
        ''' takes every kind), with when a Myriad program last registered with each. Nothing (reported
        ''' unless silent) when the server can't be read.
        ''' </summary>
        Public Shared Async Function ReadAllDatabaseDescriptionsAsync(serverConnectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, progress As ProgressItem, timeoutSeconds As Integer, silentMode As Boolean) As Task(Of List(Of DatabaseDescription))
            ' The builder parses the string, and a malformed one throws ArgumentException, which
            ' is caught below. A timeout of zero or less keeps the string's own connect timeout.
            Dim builder As New SqlConnectionStringBuilder(serverConnectionString)
            If timeoutSeconds > 0 Then builder.ConnectTimeout = timeoutSeconds
            Dim result As New List(Of DatabaseDescription)
            Try
                Using connection As New SqlConnection(builder.ConnectionString)
                    Await connection.OpenAsync()
                    Dim names As New List(Of String)
                    ' database_id > 4 skips the system databases (master, tempdb, model, msdb),
                    ' and HAS_DBACCESS keeps only those this login can open. All names are read
                    ' and the reader is closed before the per-database commands run on the same
                    ' connection.
                    Using command As New SqlCommand("SELECT name FROM sys.databases WHERE database_id > 4 AND HAS_DBACCESS(name) = 1 ORDER BY name", connection)
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                names.Add(reader.GetString(0))
                            End While
                        End Using
                    End Using
                    Dim quote As New SqlCommandBuilder
                    For i = 0 To names.Count - 1
                        ' A database can't be named by a parameter, so the name goes into the SQL
                        ' as a quoted identifier. OBJECT_ID takes its names as parameters instead.
                        Dim database = quote.QuoteIdentifier(names(i))
                        ' When either table is missing, the IF yields no row, ReadAsync returns
                        ' False, and the database is skipped.
                        Using command As New SqlCommand($"IF OBJECT_ID(@Settings) IS NOT NULL AND OBJECT_ID(@Locations) IS NOT NULL " &
                                                        $"SELECT (SELECT SettingValue FROM {database}.dbo.Settings WHERE SettingName = 'Database.Type'), (SELECT MAX(LastSeenUtc) FROM {database}.dbo.Locations)", connection)
                            command.Parameters.AddWithValue("@Settings", names(i) & ".dbo.Settings")
                            command.Parameters.AddWithValue("@Locations", names(i) & ".dbo.Locations")
                            Using reader = Await command.ExecuteReaderAsync()
                                If Await reader.ReadAsync() Then
                                    Dim type As Integer
                                    ' A missing or non-numeric Database.Type leaves type 0, so
                                    ' such a database matches only All or a type whose value is 0.
                                    Integer.TryParse(DatabaseMethods.SafeItem(reader, reader.GetName(0), ""), type)
                                    If databaseType = DatabaseDescription.DatabaseTypeEnum.All OrElse type = databaseType Then
                                        result.Add(New DatabaseDescription With {.Description = names(i), .DBName = names(i), .DBConnect = serverConnectionString,
                                                   .DatabaseType = CType(type, DatabaseDescription.DatabaseTypeEnum),
                                                   .LastAccessedDateTime = If(reader.IsDBNull(1), Date.MinValue, reader.GetDateTime(1))})
                                    End If
                                End If
                            End Using
                        End Using
                        ' Progress counts every database examined, matched or not; for example,
                        ' the 3rd of 12 reports 25.
                        If progress IsNot Nothing Then progress.Progress = (i + 1) * 100.0 / names.Count
                    Next
                End Using
                Return result
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                ' Any failure discards the partial list, so the caller gets Nothing rather than
                ' the databases read so far.
                ReportError("reading the databases on the SQL server", ex, silentMode)
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
