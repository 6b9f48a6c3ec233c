Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports GaldeLio.Common6

Namespace GaldeLio.Directory6
    ''' <summary>The directory's contacts and security groups, and logging a contact in.</summary>
    Partial Public Class DirectoryDatabase
        ''' <summary>
        ''' ReadContactsAsync reads these columns by position 0 to 5, so the order here must match
        ''' the reader. Name and CompanyName are not selected, so contacts read here keep them as
        ''' "".
        ''' </summary>
        Private Const CONTACT_COLUMNS As String = "ContactReference, LoginName, SecurityGroup, IsWindowsLogin, LoginDisableMFA, IsSystemAccount"

        ''' <summary>
        ''' This returns the first contact with that login name. It returns Nothing both when there
        ''' is no match and when the read fails.
        ''' </summary>
        Public Function ReadContactAsync(loginName As String, silentMode As Boolean) As Task(Of Contact)
            Return ReadFirstContactAsync("LoginName = @Key", loginName, silentMode)
        End Function

        Public Function ReadContactAsync(reference As Integer, silentMode As Boolean) As Task(Of Contact)
            Return ReadFirstContactAsync("ContactReference = @Key", reference, silentMode)
        End Function

        ''' <summary>Every contact that has a login name, by name.</summary>
        Public Function ReadContactsWithLoginNameAsync(silentMode As Boolean) As Task(Of List(Of Contact))
            ' The ORDER BY clause travels inside the where text because it is appended after
            ' WHERE. key is Nothing, so no @Key parameter is added.
            Return ReadContactsAsync("LoginName <> '' ORDER BY LoginName", Nothing, silentMode)
        End Function

        Private Async Function ReadFirstContactAsync(where As String, key As Object, silentMode As Boolean) As Task(Of Contact)
            ' The ?. operator turns a failed read (Nothing) into Nothing, and FirstOrDefault does
            ' the same for an empty list, so callers cannot tell "not found" from "failed".
            Return (Await ReadContactsAsync(where, key, silentMode))?.FirstOrDefault
        End Function

        Private Async Function ReadContactsAsync(where As String, key As Object, silentMode As Boolean) As Task(Of List(Of Contact))
            Try
                Dim result As New List(Of Contact)
                Using connection As New SqlConnection(ConnectionString)
                    Await connection.OpenAsync()
                    ' The where text is spliced into the SQL, and only the key travels as a
                    ' parameter. Callers in this file pass fixed text.
                    Using command As New SqlCommand($"SELECT {CONTACT_COLUMNS} FROM Contacts WHERE {where}", connection)
                        If key IsNot Nothing Then command.Parameters.AddWithValue("@Key", key)
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                result.Add(New Contact With {.Reference = reader.GetInt32(0), .LoginName = reader.GetString(1), .SecurityGroup = reader.GetInt32(2),
                                           .IsWindowsLogin = reader.GetBoolean(3), .LoginDisableMFA = reader.GetBoolean(4), .IsSystemAccount = reader.GetBoolean(5)})
                            End While
                        End Using
                    End Using
                End Using
                Return result
            Catch ex As SqlException
                ReportError("reading the directory's contacts", ex, silentMode)
                ' On a SQL error this returns Nothing, not an empty list, so callers must check
                ' for Nothing.
                Return Nothing
            End Try
        End Function

        ''' <summary>Writes the contact's name, group and login options (a reference of 0 adds it).</summary>
        Public Async Function WriteContactAsync(contact As Contact, silentMode As Boolean) As Task(Of Boolean)
            ' A reference of 0 picks INSERT, whose batch selects the new identity. UPDATE selects
            ' @Reference back instead. Either way ExecuteAsync hands the scalar to the last
            ' lambda, which stores it in contact.Reference. For example, inserting a contact with
            ' Reference 0 that gets identity 17 sets Reference to 17, and the next write updates
            ' row 17. Name and CompanyName are never written.
            Dim sql = If(contact.Reference = 0,
                "INSERT INTO Contacts (LoginName, SecurityGroup, IsWindowsLogin, LoginDisableMFA, IsSystemAccount) VALUES (@LoginName, @SecurityGroup, @IsWindowsLogin, @LoginDisableMFA, @IsSystemAccount); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                "UPDATE Contacts SET LoginName = @LoginName, SecurityGroup = @SecurityGroup, IsWindowsLogin = @IsWindowsLogin, LoginDisableMFA = @LoginDisableMFA, IsSystemAccount = @IsSystemAccount WHERE ContactReference = @Reference; SELECT @Reference")
            Return Await ExecuteAsync(sql, "writing a directory contact", silentMode,
                                      Sub(command)
                                          ' Both statements share one parameter lambda, so every
                                          ' parameter is added even where that SQL text does not
                                          ' use it.
                                          command.Parameters.AddWithValue("@Reference", contact.Reference)
                                          command.Parameters.AddWithValue("@LoginName", contact.LoginName)
                                          command.Parameters.AddWithValue("@SecurityGroup", contact.SecurityGroup)
                                          command.Parameters.AddWithValue("@IsWindowsLogin", contact.IsWindowsLogin)
                                          command.Parameters.AddWithValue("@LoginDisableMFA", contact.LoginDisableMFA)
                                          command.Parameters.AddWithValue("@IsSystemAccount", contact.IsSystemAccount)
                                      End Sub,
                                      Sub(value) contact.Reference = CInt(value))
        End Function

        ''' <summary>Makes the contact the current user; False for no contact.</summary>
        Public Function LoginContact(contact As Contact, silentMode As Boolean) As Boolean
            ' Passing Nothing, such as a failed lookup, leaves CurrentUser as it was.
            If contact Is Nothing Then Return False
            CurrentUser = contact
            Return True
        End Function

        ''' <summary>Whether the password is the contact's (a contact without one takes a blank password where the settings allow it).</summary>
        Public Async Function CheckPasswordAsync(reference As Integer, password As String) As Task(Of Boolean)
            ' stored stays Nothing when the row is missing, the hash is NULL or the read fails,
            ' because ExecuteAsync skips readValue for a missing or NULL value.
            Dim stored As String = Nothing
            Await ExecuteAsync("SELECT PasswordHash FROM Contacts WHERE ContactReference = @Reference", "reading a contact's password", True,
                               Sub(command) command.Parameters.AddWithValue("@Reference", reference), Sub(value) stored = TryCast(value, String))
            ' With no stored hash, only an empty or Nothing password passes, and only while
            ' settings are not loaded or AllowBlankPasswords is on. An unknown reference also
            ' takes this path.
            If String.IsNullOrEmpty(stored) Then Return String.IsNullOrEmpty(password) AndAlso (DirectorySettings Is Nothing OrElse DirectorySettings.AllowBlankPasswords)
            ' The stored text is "salt:hash", both in Base64 as WritePasswordAsync writes them.
            ' Base64 has no colon, so a well-formed value splits into exactly two parts.
            Dim parts = stored.Split(":"c)
            ' The password is hashed again with the stored salt and the Base64 texts are compared.
            ' A salt part that is not valid Base64 makes FromBase64String throw, and that
            ' exception is not caught here.
            Return parts.Length = 2 AndAlso HashPassword(password, Convert.FromBase64String(parts(0))) = parts(1)
        End Function

        Public Function WritePasswordAsync(reference As Integer, password As String) As Task(Of Boolean)
            ' A fresh 16-byte random salt is made on each write, so the same password is stored as
            ' different text each time.
            Dim salt(15) As Byte
            Using random = RandomNumberGenerator.Create()
                random.GetBytes(salt)
            End Using
            ' No readValue is passed because UPDATE returns no rows. The result is True even when
            ' no contact has that reference.
            Return ExecuteAsync("UPDATE Contacts SET PasswordHash = @Hash WHERE ContactReference = @Reference", "writing a contact's password", False,
                                Sub(command)
                                    command.Parameters.AddWithValue("@Hash", $"{Convert.ToBase64String(salt)}:{HashPassword(password, salt)}")
                                    command.Parameters.AddWithValue("@Reference", reference)
                                End Sub, Nothing)
        End Function

        Private Shared Function HashPassword(password As String, salt As Byte()) As String
            ' Rfc2898DeriveBytes with 10000 iterations and the constructor's default hash derives
            ' 32 bytes, which is 44 Base64 characters. Nothing is hashed as "". Changing the
            ' iterations or length would stop existing stored hashes from matching.
            Using derive As New Rfc2898DeriveBytes(If(password, ""), salt, 10000)
                Return Convert.ToBase64String(derive.GetBytes(32))
            End Using
        End Function

        ''' <summary>The key of the contact's one-time PIN ("" when none is set up).</summary>
        Public Async Function ReadUserOTPKeyAsync(reference As Integer) As Task(Of String)
            ' A missing row, a NULL key or a failed read all return "".
            Dim key As String = ""
            Await ExecuteAsync("SELECT OTPKey FROM Contacts WHERE ContactReference = @Reference", "reading a contact's one-time PIN key", True,
                               Sub(command) command.Parameters.AddWithValue("@Reference", reference), Sub(value) key = If(TryCast(value, String), ""))
            Return key
        End Function

        Public Function WriteUserOTPKeyAsync(reference As Integer, key As String) As Task(Of Boolean)
            Return ExecuteAsync("UPDATE Contacts SET OTPKey = @Key WHERE ContactReference = @Reference", "writing a contact's one-time PIN key", False,
                                Sub(command)
                                    ' Nothing is stored as NULL, which ReadUserOTPKeyAsync reads
                                    ' back as "". CObj gives If a common Object type with
                                    ' DBNull.Value.
                                    command.Parameters.AddWithValue("@Key", If(CObj(key), DBNull.Value))
                                    command.Parameters.AddWithValue("@Reference", reference)
                                End Sub, Nothing)
        End Function

        ''' <summary>The security groups of that name (every group for Nothing).</summary>
        Public Async Function ReadSecurityGroupsByNameAsync(name As String, silentMode As Boolean) As Task(Of List(Of SecurityGroup))
            Try
                Dim result As New List(Of SecurityGroup)
                Using connection As New SqlConnection(ConnectionString)
                    Await connection.OpenAsync()
                    ' A NULL @Name matches every row, and otherwise only an exact name matches.
                    Using command As New SqlCommand("SELECT SecurityGroupReference, Name FROM SecurityGroups WHERE @Name IS NULL OR Name = @Name ORDER BY SecurityGroupReference", connection)
                        command.Parameters.AddWithValue("@Name", If(CObj(name), DBNull.Value))
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                result.Add(New SecurityGroup With {.Reference = reader.GetInt32(0), .Name = reader.GetString(1)})
                            End While
                        End Using
                    End Using
                End Using
                Return result
            Catch ex As SqlException
                ReportError("reading the directory's security groups", ex, silentMode)
                ' On error this returns Nothing, whereas ReadEventsAsync returns an empty list.
                Return Nothing
            End Try
        End Function

        ''' <summary>The latest activity events, newest first.</summary>
        Public Async Function ReadEventsAsync(count As Integer, silentMode As Boolean) As Task(Of List(Of EventItem))
            Try
                Dim result As New List(Of EventItem)
                Using connection As New SqlConnection(ConnectionString)
                    Await connection.OpenAsync()
                    ' The column order must match the positions read below, and rows come newest
                    ' first.
                    Using command As New SqlCommand("SELECT TOP (@Count) ApplicationAreaId, EventId, Notes, ContactReference, EventDateUtc FROM Events ORDER BY EventDateUtc DESC", connection)
                        command.Parameters.AddWithValue("@Count", count)
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                ' The stored integers are cast to the enum types without checking
                                ' that they are defined values.
                                result.Add(New EventItem With {.ApplicationAreaId = CType(reader.GetInt32(0), EventTemplates.CommonApplicationAreaEnum), .EventId = CType(reader.GetInt32(1), EventTemplates.CommonActivityEventIdEnum),
                                           .Notes = reader.GetString(2), .ContactReference = reader.GetInt32(3), .EventDateUtc = reader.GetDateTime(4)})
                            End While
                        End Using
                    End Using
                End Using
                Return result
            Catch ex As SqlException
                ReportError("reading the directory's events", ex, silentMode)
                ' On error this returns an empty list, so callers cannot tell a failure from
                ' having no events.
                Return New List(Of EventItem)
            End Try
        End Function

        ''' <summary>Removes activity events older than 90 days where the settings ask for it.</summary>
        Public Function RunHouseKeepingAsync() As Task(Of Boolean)
            ' When settings are not loaded or the option is off, this returns a completed True
            ' without touching the database.
            If DirectorySettings Is Nothing OrElse Not DirectorySettings.AutoRemoveLogEvents Then Return Task.FromResult(True)
            Return ExecuteAsync("DELETE FROM Events WHERE EventDateUtc < @Before", "removing old directory events", True,
                                Sub(command) command.Parameters.AddWithValue("@Before", Date.UtcNow.AddDays(-90)), Nothing)
        End Function

        ''' <summary>Runs one command; its first value, if any, goes to readValue.</summary>
        Private Async Function ExecuteAsync(sql As String, what As String, silentMode As Boolean, setParameters As Action(Of SqlCommand), readValue As Action(Of Object)) As Task(Of Boolean)
            ' Only SqlException is caught; it is reported under what, and False is returned. Other
            ' exceptions reach the caller.
            Try
                Using connection As New SqlConnection(ConnectionString)
                    Await connection.OpenAsync()
                    Using command As New SqlCommand(sql, connection)
                        ' setParameters is called without a null check, so every caller must
                        ' supply it.
                        setParameters(command)
                        ' ExecuteScalarAsync gives the first column of the first row, or Nothing
                        ' when there are no rows. Nothing and DBNull both skip readValue, so the
                        ' caller's variable keeps its default.
                        Dim value = Await command.ExecuteScalarAsync()
                        If readValue IsNot Nothing AndAlso value IsNot Nothing AndAlso value IsNot DBNull.Value Then readValue(value)
                    End Using
                End Using
                Return True
            Catch ex As SqlException
                ReportError(what, ex, silentMode)
                Return False
            End Try
        End Function
    End Class
End Namespace
