Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Common6.UI
    ''' <summary>Asks for a database: from a list, or from those on a SQL server.</summary>
    Public Class SelectDatabaseWindow
        Inherits Window

        ''' <summary>
        ''' Each entry is shown by its Description, while the name box and the returned name come
        ''' from DBName, so the two may differ.
        ''' </summary>
        Private ReadOnly _List As New ListBox With {.Height = 240, .DisplayMemberPath = NameOf(DatabaseDescription.Description)}
        Private ReadOnly _NameBox As New TextBox With {.Margin = New Thickness(0, 6, 0, 0)}

        ''' <summary>
        ''' Builds the list, the optional name box and the OK and Cancel buttons in code; the name
        ''' box, not the list's selection, carries the result that Show reads.
        ''' </summary>
        Private Sub New(databases As List(Of DatabaseDescription), title As String, params As SelectDatabaseParams)
            Me.Title = title
            Width = 420
            SizeToContent = SizeToContent.Height
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            _List.ItemsSource = databases
            ' Preselects the entry whose DBName equals the given name ignoring case, so "sales"
            ' selects "Sales"; with no match, nothing is selected.
            _List.SelectedItem = databases.FirstOrDefault(Function(d) String.Equals(d.DBName, params?.SelectedDatabase, StringComparison.OrdinalIgnoreCase))
            ' The box starts with the given name even when it is not in the list, so confirming
            ' without picking returns that name.
            _NameBox.Text = If(params?.SelectedDatabase, "")
            ' The box is collapsed unless AllowEditing is set, but its Text is still filled and
            ' still becomes the result.
            _NameBox.Visibility = If(params IsNot Nothing AndAlso params.AllowEditing, Visibility.Visible, Visibility.Collapsed)
            ' Every selection copies its DBName into the box, so the box always holds the last
            ' picked name or whatever was typed after it.
            AddHandler _List.SelectionChanged, Sub() If _List.SelectedItem IsNot Nothing Then _NameBox.Text = CType(_List.SelectedItem, DatabaseDescription).DBName
            ' A double-click confirms only when an entry is selected.
            AddHandler _List.MouseDoubleClick, Sub() If _List.SelectedItem IsNot Nothing Then DialogResult = True
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(0, 0, 6, 0)}
            ' OK confirms even with nothing selected; the result is then the box text as it
            ' stands, which may be "".
            AddHandler ok.Click, Sub() DialogResult = True
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
            buttons.Children.Add(ok)
            ' IsCancel closes the window with DialogResult False on Cancel or Escape.
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75})
            Dim panel As New StackPanel With {.Margin = New Thickness(10)}
            panel.Children.Add(_List)
            panel.Children.Add(_NameBox)
            panel.Children.Add(buttons)
            Content = panel
        End Sub

        ''' <summary>The chosen database's name, or "" when cancelled.</summary>
        Public Overloads Shared Function Show(owner As Window, databases As List(Of DatabaseDescription), title As String, params As SelectDatabaseParams) As String
            Dim window As New SelectDatabaseWindow(databases, title, params)
            ' WPF refuses an Owner that has never been shown, so an owner that is not visible is
            ' left out and the window centers without one.
            If owner IsNot Nothing AndAlso owner.IsVisible Then window.Owner = owner
            ' ShowDialog returns a nullable Boolean; both False and Nothing count as cancelled and
            ' give "".
            If window.ShowDialog() <> True Then Return ""
            Dim name = window._NameBox.Text.Trim
            ' Written back so the next call with the same params preselects this name.
            If params IsNot Nothing Then params.SelectedDatabase = name
            Return name
        End Function

        ''' <summary>Offers the databases on the server that this login can open.</summary>
        Public Overloads Shared Function Show(owner As Window, serverConnectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, title As String, params As SelectDatabaseParams) As String
            Dim databases As New List(Of DatabaseDescription)
            Try
                Using connection As New SqlConnection(serverConnectionString)
                    connection.Open()
                    ' database_id above 4 leaves out the system databases, and HAS_DBACCESS keeps
                    ' only those this login may open, in name order.
                    Using command As New SqlCommand("SELECT name FROM sys.databases WHERE database_id > 4 AND HAS_DBACCESS(name) = 1 ORDER BY name", connection)
                        Using reader = command.ExecuteReader()
                            While reader.Read()
                                ' The name serves as both label and DBName; each entry keeps the
                                ' server connection string and the requested type.
                                databases.Add(New DatabaseDescription With {.Description = reader.GetString(0), .DBName = reader.GetString(0), .DBConnect = serverConnectionString, .DatabaseType = databaseType})
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As SqlException
                ' Only SqlExceptions are caught; after the report the window still opens with
                ' whatever was read, possibly an empty list.
                ReportError(owner, "reading the databases on the server", ex)
            End Try
            ' The server list is then handled exactly like a list passed in by the caller.
            Return Show(owner, databases, title, params)
        End Function
    End Class
End Namespace
