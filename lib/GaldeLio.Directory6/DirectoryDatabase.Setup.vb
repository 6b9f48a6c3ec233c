Imports System.Data.SqlClient
Imports GaldeLio.Common6

Namespace GaldeLio.Directory6
    ''' <summary>The program that opens the directory: its name, code, description and product id.</summary>
    Public Class ProductInfo
        Public ReadOnly Property Name As String
        Public ReadOnly Property Code As String
        Public ReadOnly Property Description As String
        Public ReadOnly Property ProductId As Integer

        Public Sub New(name As String, code As String, description As String, productId As Integer)
            Me.Name = name
            Me.Code = code
            Me.Description = description
            Me.ProductId = productId
        End Sub
    End Class

    Public Module DirectoryDatabaseNames
        ''' <summary>The directory (security) database's name on the SQL server.</summary>
        Public Const DirectorySQLDatabaseName As String = "DirectorySQL"
    End Module

    ''' <summary>Opening (and on first use making) the directory database, and its login contacts (table Contacts).</summary>
    Partial Public Class DirectoryDatabase
        Public ReadOnly Property ProductInfo As ProductInfo
        Public ReadOnly Property ProfileName As String = ""
        ''' <summary>The SQL server the directory database is on.</summary>
        Public Property SqlConnectionSettings As New SqlConnectionSettings

        Public Sub New(productInfo As ProductInfo)
            Me.ProductInfo = productInfo
        End Sub

        ''' <summary>The profile the directory is opened for; its caller sets the SQL server.</summary>
        Public Sub LoadProfile(profileName As String, silentMode As Boolean)
            _ProfileName = profileName
        End Sub

        ''' <summary>
        ''' Opens the directory database on the SQL server, making it and its tables when they are
        ''' missing. False (logged) when the server can't be reached.
        ''' </summary>
        Public Function OpenDatabase(databaseName As String) As Boolean
            Try
                Using connection As New SqlConnection(SqlConnectionSettings.GetConnectionString(""))
                    connection.Open()
                    Using command As New SqlCommand("IF DB_ID(@Name) IS NULL BEGIN DECLARE @Sql NVARCHAR(400) = N'CREATE DATABASE ' + QUOTENAME(@Name); EXEC (@Sql) END", connection)
                        command.Parameters.AddWithValue("@Name", databaseName)
                        command.ExecuteNonQuery()
                    End Using
                    connection.ChangeDatabase(databaseName)
                    Using command As New SqlCommand("IF OBJECT_ID('Events') IS NULL CREATE TABLE Events (EventKey INT IDENTITY(1,1) PRIMARY KEY, ApplicationAreaId INT NOT NULL, EventId INT NOT NULL, Notes NVARCHAR(MAX) NOT NULL, ContactReference INT NOT NULL, EventDateUtc DATETIME2 NOT NULL); " &
                                                    "IF OBJECT_ID('Contacts') IS NULL CREATE TABLE Contacts (ContactReference INT IDENTITY(1,1) PRIMARY KEY, LoginName NVARCHAR(400) NOT NULL UNIQUE, IsWindowsLogin BIT NOT NULL, " &
                                                    "SecurityGroup INT NOT NULL DEFAULT 1, PasswordHash NVARCHAR(200) NULL, OTPKey NVARCHAR(200) NULL, LoginDisableMFA BIT NOT NULL DEFAULT 0, IsSystemAccount BIT NOT NULL DEFAULT 0); " &
                                                    "IF OBJECT_ID('SecurityGroups') IS NULL BEGIN CREATE TABLE SecurityGroups (SecurityGroupReference INT NOT NULL PRIMARY KEY, Name NVARCHAR(200) NOT NULL); " &
                                                    "INSERT INTO SecurityGroups (SecurityGroupReference, Name) VALUES (1, 'Users'), (2, 'Admin') END", connection)
                        command.ExecuteNonQuery()
                    End Using
                End Using
                ConnectionString = SqlConnectionSettings.GetConnectionString(databaseName)
                Return True
            Catch ex As SqlException
                ReportError($"opening the directory database '{databaseName}'", ex, True)
                Return False
            End Try
        End Function

        Public Function OpenDatabaseAsync() As Task(Of Boolean)
            Return Task.Run(Function() OpenDatabase(DirectorySQLDatabaseName))
        End Function

        ''' <summary>Adds a contact that logs in as the current Windows user, unless there is one.</summary>
        Public Async Function CreateContactForWindowsLoginAsync(silentMode As Boolean) As Task
            Try
                Using connection As New SqlConnection(ConnectionString)
                    Await connection.OpenAsync()
                    Using command As New SqlCommand("IF NOT EXISTS (SELECT 1 FROM Contacts WHERE LoginName = @LoginName) INSERT INTO Contacts (LoginName, IsWindowsLogin) VALUES (@LoginName, 1)", connection)
                        command.Parameters.AddWithValue("@LoginName", $"{Environment.UserDomainName}\{Environment.UserName}")
                        Await command.ExecuteNonQueryAsync()
                    End Using
                End Using
            Catch ex As SqlException When silentMode
                ReportError("adding the Windows login contact", ex, True)
            End Try
        End Function
    End Class
End Namespace
