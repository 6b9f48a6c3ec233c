Imports System.Data.SqlClient
Imports System.Windows

Namespace GaldeLio.MyriadDatabaseCore6.UI.Reports
    ''' <summary>Reports on the database: its files, the programs using it, the server's databases.</summary>
    Public NotInheritable Class Database
        Private Sub New()
        End Sub

        ''' <summary>
        ''' This is an Async Sub, so callers can't wait on it. QueryAsync reports its own errors and
        ''' returns Nothing, and then no window opens. The report window is owned by the window that
        ''' contains owner, or by no window when owner is Nothing.
        ''' </summary>
        Friend Shared Async Sub ShowAsync(owner As FrameworkElement, title As String, database As MyriadDatabase, sql As String)
            Dim rows = Await ReportWindow.QueryAsync(database, sql)
            If rows IsNot Nothing Then Call New ReportWindow(title, rows) With {.Owner = If(owner Is Nothing, Nothing, Window.GetWindow(owner))}.Show()
        End Sub

        Public Shared Sub RunDatabaseFileStatsReport(owner As FrameworkElement, database As MyriadDatabase, silentMode As Boolean)
            ' size counts 8 KB pages, so size * 8 / 1024 gives whole megabytes. SQL integer
            ' division truncates: for example, 1000 pages gives 8000 / 1024 = 7.
            ShowAsync(owner, "Database Files", database, "SELECT name AS FileName, physical_name AS Location, size * 8 / 1024 AS SizeMb, type_desc AS Type FROM sys.database_files")
        End Sub

        Public Shared Sub RunSoftwareVersionSummaryReport(owner As FrameworkElement, database As MyriadDatabase, silentMode As Boolean)
            ' Lists every place the software has been seen, sorted by machine name.
            ShowAsync(owner, "Software Locations", database, "SELECT LocationId, MachineName, SoftwareType, ProfileName, Version, LastSeenUtc FROM Locations ORDER BY MachineName")
        End Sub

        ''' <summary>The files of every database on the server.</summary>
        Public Shared Async Sub RunDatabaseFilesInformationReport(owner As FrameworkElement, settings As SqlConnectionSettings, silentMode As Boolean)
            ' Connects with the settings' own connection string rather than through a
            ' MyriadDatabase, because sys.master_files covers every database on the server.
            Try
                Dim table As New System.Data.DataTable
                Using connection As New SqlConnection(settings.ConnectionString), command As New SqlCommand("SELECT DB_NAME(database_id) AS DatabaseName, name AS FileName, physical_name AS Location, size * 8 / 1024 AS SizeMb FROM sys.master_files ORDER BY DatabaseName", connection)
                    Await connection.OpenAsync()
                    table.Load(Await command.ExecuteReaderAsync())
                End Using
                Call New ReportWindow("Database Files on the Server", table.DefaultView) With {.Owner = If(owner Is Nothing, Nothing, Window.GetWindow(owner))}.Show()
            Catch ex As SqlException
                ' Only SqlException is caught, and silentMode is passed on; in that case no report
                ' window opens.
                ReportError("reading the server's database files", ex, silentMode)
            End Try
        End Sub
    End Class

    ''' <summary>Reports on the database's stations.</summary>
    Public NotInheritable Class Station
        Private Sub New()
        End Sub

        Public Shared Sub RunStationInformationReport(owner As FrameworkElement, database As MyriadDatabase, silentMode As Boolean)
            ' Goes through Database.ShowAsync, so failures and the owner window are handled the
            ' same way as in the database reports.
            Reports.Database.ShowAsync(owner, "Stations", database, "SELECT StationId, StationName, Tagline, LogoFilename FROM Stations ORDER BY StationId")
        End Sub
    End Class
End Namespace
