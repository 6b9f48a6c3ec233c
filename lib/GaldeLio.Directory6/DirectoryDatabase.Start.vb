Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports Microsoft.VisualBasic.ApplicationServices

Namespace GaldeLio.Directory6
    ''' <summary>The directory's own settings (table Settings of the directory database).</summary>
    Public Class DirectorySettingsClass
        ''' <summary>
        ''' Each property name is also a SettingName key in the Settings table, matched by exact
        ''' name when reading. The initial values apply when a setting has no row or a NULL value.
        ''' </summary>
        Public Property CompanyName As String = ""
        Public Property AutoRemoveLogEvents As Boolean
        Public Property AutomaticallyAddUsers As Boolean
        Public Property IsMFAEnabled As Boolean
        Public Property IsMFAEnabledLocalAuth As Boolean
        Public Property StoreReplicationInformation As Boolean
        Public Property AllowBlankPasswords As Boolean
        Public Property AllowLoginViaEmailAddress As Boolean = True
        Public Property PrimaryEmailAddressesMustBeUnique As Boolean = True
    End Class

    ''' <summary>What the program's start and end ask of the directory: opening it with its settings, its login contacts, and the start/end events.</summary>
    Partial Public Class DirectoryDatabase
        ''' <summary>The directory database's name on the server (a profile may name its own).</summary>
        Public Property DatabaseName As String = DirectorySQLDatabaseName
        ''' <summary>
        ''' This is Nothing until OpenDefaultDatabaseAsync or WriteSettings succeeds.
        ''' RunHouseKeepingAsync, CheckPasswordAsync and SendMetrics each check for Nothing.
        ''' </summary>
        Public Property DirectorySettings As DirectorySettingsClass

        ''' <summary>Opens (making, when missing) the directory database and reads its settings; False when the server can't be reached.</summary>
        Public Async Function OpenDefaultDatabaseAsync(createIfMissing As Boolean, silentMode As Boolean) As Task(Of Boolean)
            ' OpenDatabase makes blocking ADO.NET calls, so it runs on the thread pool. It also
            ' sets the ConnectionString used just below.
            If Not Await Task.Run(Function() OpenDatabase(DatabaseName)) Then Return False
            Try
                Using connection As New SqlConnection(ConnectionString)
                    Await connection.OpenAsync()
                    ' Creating the table when it is missing lets a new database read back as all
                    ' defaults.
                    Using command As New SqlCommand("IF OBJECT_ID('Settings') IS NULL CREATE TABLE Settings (SettingName NVARCHAR(200) NOT NULL PRIMARY KEY, SettingValue NVARCHAR(MAX) NULL)", connection)
                        Await command.ExecuteNonQueryAsync()
                    End Using
                    ' The settings are filled into a new object and assigned only after every row
                    ' is read, so a failed read leaves the previous DirectorySettings in place.
                    Dim settings As New DirectorySettingsClass
                    Using command As New SqlCommand("SELECT SettingName, SettingValue FROM Settings", connection)
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                Dim p = GetType(DirectorySettingsClass).GetProperty(reader.GetString(0))
                                ' Row names with no matching property are ignored, and NULL values
                                ' keep the default. The invariant culture turns the "True" or
                                ' "False" text that WriteSettings stores back into Boolean. Text
                                ' that cannot be converted throws an exception that is not caught
                                ' here.
                                If p IsNot Nothing AndAlso Not reader.IsDBNull(1) Then p.SetValue(settings, Convert.ChangeType(reader.GetString(1), p.PropertyType, Globalization.CultureInfo.InvariantCulture))
                            End While
                        End Using
                    End Using
                    DirectorySettings = settings
                End Using
                Return True
            Catch ex As SqlException
                ReportError("reading the directory settings", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>Writes every directory setting.</summary>
        Public Function WriteSettings(settings As DirectorySettingsClass) As Boolean
            Try
                Using connection As New SqlConnection(ConnectionString)
                    connection.Open()
                    For Each p In GetType(DirectorySettingsClass).GetProperties()
                        ' This is an upsert for each property: UPDATE first, then INSERT when no
                        ' row changed. Every property is written, so defaults become rows.
                        Using command As New SqlCommand("UPDATE Settings SET SettingValue = @Value WHERE SettingName = @Name; IF @@ROWCOUNT = 0 INSERT INTO Settings (SettingName, SettingValue) VALUES (@Name, @Value)", connection)
                            command.Parameters.AddWithValue("@Name", p.Name)
                            ' The invariant culture keeps the text culture-independent so the same
                            ' text reads back in OpenDefaultDatabaseAsync.
                            command.Parameters.AddWithValue("@Value", Convert.ToString(p.GetValue(settings), Globalization.CultureInfo.InvariantCulture))
                            command.ExecuteNonQuery()
                        End Using
                    Next
                End Using
                ' If a write fails partway, some rows are already written while DirectorySettings
                ' keeps its old value.
                DirectorySettings = settings
                Return True
            Catch ex As SqlException
                ReportError("writing the directory settings", ex, True)
                Return False
            End Try
        End Function

        ''' <summary>The number of contacts that can log in (every contact of the directory).</summary>
        Public Async Function ReadNumberLoginEnabledContactsAsync(loginEnabledOnly As Boolean, silentMode As Boolean) As Task(Of Integer)
            Try
                Using connection As New SqlConnection(ConnectionString)
                    Await connection.OpenAsync()
                    ' This counts every row of Contacts.
                    Using command As New SqlCommand("SELECT COUNT(*) FROM Contacts", connection)
                        Return CInt(Await command.ExecuteScalarAsync())
                    End Using
                End Using
            Catch ex As SqlException
                ReportError("counting the directory's login contacts", ex, silentMode)
                ' On a SQL error the count is 0.
                Return 0
            End Try
        End Function

        ''' <summary>Signs the current user out.</summary>
        Public Function LogoutAsync() As Task
            ' Only the in-memory user is cleared; no database call is made.
            CurrentUser = Nothing
            Return Task.CompletedTask
        End Function

        ''' <summary>Records that the program started.</summary>
        Public Function LogApplicationLoadedAsync(info As AssemblyInfo, silentMode As Boolean) As Task(Of Boolean)
            ' The notes are the title and version separated by a space.
            Return AddEventAsync(New EventItem With {.ApplicationAreaId = EventTemplates.CommonApplicationAreaEnum.PlayoutSystem,
                                 .EventId = EventTemplates.CommonActivityEventIdEnum.ApplicationStarted, .Notes = $"{info.Title} {info.Version}"})
        End Function

        ''' <summary>Records that the program ended.</summary>
        Public Function LogApplicationClosedAsync(info As AssemblyInfo, notes As String) As Task(Of Boolean)
            ' notes follow the version after a space, so empty notes leave a trailing space.
            Return AddEventAsync(New EventItem With {.ApplicationAreaId = EventTemplates.CommonApplicationAreaEnum.PlayoutSystem,
                                 .EventId = EventTemplates.CommonActivityEventIdEnum.ApplicationClosed, .Notes = $"{info.Title} {info.Version} {notes}"})
        End Function
    End Class
End Namespace
