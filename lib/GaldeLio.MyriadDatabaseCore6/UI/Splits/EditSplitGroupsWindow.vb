Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.MyriadCore6.Splits

Namespace GaldeLio.MyriadDatabaseCore6.UI.Splits
    ''' <summary>Edits the split groups of the database's stations: pick a station, change its groups' ids and names, save.</summary>
    Public Class EditSplitGroupsWindow
        Inherits Window

        Private ReadOnly _Database As MyriadDatabase
        Private ReadOnly _Stations As New ComboBox With {.DisplayMemberPath = NameOf(StationInfo.StationName), .Margin = New Thickness(5)}
        ''' <summary>
        ''' Rows added or deleted in the grid change the collection that SaveGroupsAsync writes.
        ''' </summary>
        Private ReadOnly _Grid As New DataGrid With {.AutoGenerateColumns = False, .CanUserAddRows = True, .CanUserDeleteRows = True, .Margin = New Thickness(5)}
        Private ReadOnly _Save As New Button With {.Content = "Save", .Margin = New Thickness(5), .HorizontalAlignment = HorizontalAlignment.Right, .Width = 80}

        Public Sub New(database As MyriadDatabase)
            _Database = database
            Title = $"Split Groups - {database.DatabaseName}"
            Width = 480
            Height = 480
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            ' Columns are bound by SplitGroup property name, so edits go straight into the listed
            ' objects.
            _Grid.Columns.Add(New DataGridTextColumn With {.Header = "Group", .Binding = New Data.Binding(NameOf(SplitGroup.GroupId))})
            _Grid.Columns.Add(New DataGridTextColumn With {.Header = "Name", .Binding = New Data.Binding(NameOf(SplitGroup.Name)), .Width = New DataGridLength(1, DataGridLengthUnitType.Star)})
            Dim panel As New DockPanel
            DockPanel.SetDock(_Stations, Dock.Top)
            DockPanel.SetDock(_Save, Dock.Bottom)
            panel.Children.Add(_Stations)
            panel.Children.Add(_Save)
            panel.Children.Add(_Grid)
            Content = panel
            ' Changing the station reloads its groups, which throws away any unsaved edits in the
            ' grid.
            AddHandler _Stations.SelectionChanged, Async Sub() Await LoadGroupsAsync()
            AddHandler _Save.Click, Async Sub() Await SaveGroupsAsync()
        End Sub

        Private ReadOnly Property SelectedStationId As Integer
            Get
                ' -1 when no station is selected.
                Return If(TryCast(_Stations.SelectedItem, StationInfo)?.StationId, -1)
            End Get
        End Property

        ''' <summary>Lists the database's stations and shows the first one's groups.</summary>
        Public Async Function LoadDetailsAsync() As Task
            ' The stations come from the database's Stations collection, sorted by id. This method
            ' must be called after construction, because the constructor lists none.
            _Stations.ItemsSource = _Database.Stations.Values.OrderBy(Function(s) s.StationId).ToList
            ' Setting SelectedIndex raises SelectionChanged, which loads the groups. With no
            ' stations, the groups are loaded directly, which clears the grid.
            If _Stations.Items.Count > 0 Then _Stations.SelectedIndex = 0 Else Await LoadGroupsAsync()
        End Function

        Private Async Function LoadGroupsAsync() As Task
            Dim stationId = SelectedStationId
            ' With no station selected, or when the read returns Nothing, the grid gets an empty
            ' list.
            Dim groups = If(stationId < 0, Nothing, Await _Database.ReadSplitGroupsAsync(stationId, False))
            ' A new ObservableCollection is made on each load, so the grid can add and remove rows
            ' in it.
            _Grid.ItemsSource = New ObjectModel.ObservableCollection(Of SplitGroup)(If(groups, New List(Of SplitGroup)))
        End Function

        ''' <summary>Writes the station's groups as listed: groups no longer listed are removed.</summary>
        Private Async Function SaveGroupsAsync() As Task
            Dim stationId = SelectedStationId
            ' Nothing is written when no station is selected.
            If stationId < 0 Then Return
            ' Commits the row being edited, so the last value typed is in the collection before it
            ' is read.
            _Grid.CommitEdit(DataGridEditingUnit.Row, True)
            ' The cast holds because LoadGroupsAsync always sets ItemsSource to an
            ' ObservableCollection of SplitGroup.
            Dim groups = CType(_Grid.ItemsSource, IEnumerable(Of SplitGroup)).ToList
            Await _Database.WriteSplitGroupsAsync(stationId, groups, True, False)
        End Function
    End Class
End Namespace
