Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.MyriadDatabaseCore6.UI.Reports
    ''' <summary>The stations' play history (table PlayLog), latest first.</summary>
    Public Class PlayLogsReportWindow
        Inherits Window

        ''' <summary>
        ''' The grid gets its columns from the result table, because AutoGenerateColumns keeps its
        ''' default. The rows are read only after the window has loaded.
        ''' </summary>
        Public Sub New(database As MyriadDatabase)
            Title = "Play Logs"
            Width = 900
            Height = 600
            Dim grid As New DataGrid With {.IsReadOnly = True}
            Content = grid
            AddHandler Loaded, Async Sub()
                                   Try
                                       Dim table As New DataTable
                                       ' Only the 1000 most recent rows by StartUtc are read;
                                       ' older plays are not shown.
                                       Using connection = Await database.GetConnectionAsync(), command As New SqlCommand("SELECT TOP 1000 StationId, MediaId, Title, StartUtc, EndUtc, PlayedMs, LoginName FROM PlayLog ORDER BY StartUtc DESC", connection)
                                           table.Load(Await command.ExecuteReaderAsync())
                                       End Using
                                       grid.ItemsSource = table.DefaultView
                                   Catch ex As SqlException
                                       ' Only SqlException is caught; it is reported as not silent
                                       ' and the grid stays empty.
                                       ReportError("reading the play logs", ex, False)
                                   End Try
                               End Sub
        End Sub
    End Class
End Namespace
