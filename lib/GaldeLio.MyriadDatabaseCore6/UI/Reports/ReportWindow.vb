Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.MyriadDatabaseCore6.UI.Reports
    ''' <summary>A window a report of the database is shown in: its rows in a grid; a double click opens the row's item through the program.</summary>
    Public Class ReportWindow
        Inherits Window

        Private ReadOnly _Grid As New DataGrid With {.IsReadOnly = True}

        Public Sub New(title As String, rows As IEnumerable, Optional openItem As IAppCallback.OpenReportItemMethod = Nothing)
            Me.Title = title
            Width = 900
            Height = 600
            _Grid.ItemsSource = rows
            If openItem IsNot Nothing Then AddHandler _Grid.MouseDoubleClick, Async Sub() If _Grid.SelectedItem IsNot Nothing Then Await openItem(Me, _Grid.SelectedItem)
            Content = _Grid
        End Sub

        ''' <summary>The rows of a query on the database (values as parameters); Nothing, reported, when it can't be read.</summary>
        Public Shared Async Function QueryAsync(database As MyriadDatabase, sql As String, ParamArray parameters() As SqlParameter) As Task(Of DataView)
            Try
                Dim table As New DataTable
                Using connection = Await database.GetConnectionAsync(), command As New SqlCommand(sql, connection)
                    command.Parameters.AddRange(parameters)
                    table.Load(Await command.ExecuteReaderAsync())
                End Using
                Return table.DefaultView
            Catch ex As SqlException
                ReportError("reading a report", ex, False)
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
