Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace GaldeLio.MyriadPlayoutCore6.UI.Hardware
    ''' <summary>
    ''' The hardware settings: the device connections and line assignments it is handed (copies of
    ''' the live ones), edited in two grids (rows added, changed and deleted). OK gives the edited
    ''' lists back in DeviceConnections and LineAssignments; Cancel leaves them as they were.
    ''' </summary>
    Public Class HardwareSettingsWindow
        Inherits Window

        ''' <summary>A device connection as its grid edits it.</summary>
        Public Class DeviceRow
            Public Property ServerAddress As String = ""
            Public Property DeviceReference As Integer
        End Class

        ''' <summary>A line assignment as its grid edits it: the line ("device,line"), the kind of assignment (a class of the hardware namespace) and its values.</summary>
        Public Class LineRow
            Public Property Address As String = ""
            Public Property AssignmentType As String = ""
            Public Property Value As Integer
            ''' <summary>
            ''' -1 is also what Loaded puts here when a line has no assignment.
            ''' </summary>
            Public Property Reference As Integer = -1
            Public Property HasClearAction As Boolean
        End Class

        ''' <summary>
        ''' The caller fills these before the window is shown. After OK they hold new objects built
        ''' from the rows, not the ones passed in.
        ''' </summary>
        Public ReadOnly Property DeviceConnections As New List(Of DeviceConnectionViewModel)
        Public ReadOnly Property LineAssignments As New List(Of HardwareManagerBase.LineAssignment)

        ''' <summary>
        ''' The grids edit only these rows. The public lists are copied into them on Loaded and
        ''' rebuilt from them on OK.
        ''' </summary>
        Private ReadOnly _DeviceRows As New ObservableCollection(Of DeviceRow)
        Private ReadOnly _LineRows As New ObservableCollection(Of LineRow)
        ''' <summary>
        ''' This grid generates its columns from DeviceRow's properties. The lines grid has its
        ''' columns built by hand in the constructor.
        ''' </summary>
        Private ReadOnly _DevicesGrid As New DataGrid With {.ItemsSource = _DeviceRows, .Height = 150}
        Private ReadOnly _LinesGrid As New DataGrid With {.ItemsSource = _LineRows, .AutoGenerateColumns = False, .Height = 300}

        Sub New()
            Title = "Hardware Settings"
            Width = 700
            SizeToContent = SizeToContent.Height
            _LinesGrid.Columns.Add(New DataGridTextColumn With {.Header = "Line", .Binding = New Binding(NameOf(LineRow.Address))})
            ' Offers the sorted names of every non-abstract LineAssignmentBase subclass in that
            ' class's assembly. The chosen name is what OkButton_Click hands to NewLineAssignment.
            _LinesGrid.Columns.Add(New DataGridComboBoxColumn With {.Header = "Assignment", .SelectedItemBinding = New Binding(NameOf(LineRow.AssignmentType)),
                                   .ItemsSource = GetType(LineAssignmentBase).Assembly.GetTypes.Where(Function(t) t.IsSubclassOf(GetType(LineAssignmentBase)) AndAlso Not t.IsAbstract).Select(Function(t) t.Name).OrderBy(Function(n) n).ToList})
            ' These are plain text columns; the binding converts the typed text to the rows'
            ' Integer properties.
            For Each column In {NameOf(LineRow.Value), NameOf(LineRow.Reference)}
                _LinesGrid.Columns.Add(New DataGridTextColumn With {.Header = column, .Binding = New Binding(column)})
            Next
            _LinesGrid.Columns.Add(New DataGridCheckBoxColumn With {.Header = "Clear action", .Binding = New Binding(NameOf(LineRow.HasClearAction))})
            ' IsDefault lets Enter click OK. The Cancel button's IsCancel closes the dialog on
            ' Escape with DialogResult False, and both lists stay as they were.
            Dim okButton As New Button With {.Content = "OK", .IsDefault = True, .Margin = New Thickness(8), .MinWidth = 75}
            AddHandler okButton.Click, AddressOf OkButton_Click
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(okButton)
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .Margin = New Thickness(8), .MinWidth = 75})
            Dim panel As New StackPanel
            panel.Children.Add(New TextBlock With {.Text = "Devices", .Margin = New Thickness(8, 8, 8, 0)})
            panel.Children.Add(_DevicesGrid)
            panel.Children.Add(New TextBlock With {.Text = "Lines", .Margin = New Thickness(8, 8, 8, 0)})
            panel.Children.Add(_LinesGrid)
            panel.Children.Add(buttons)
            Content = panel
        End Sub

        ''' <summary>
        ''' The rows are built here rather than in New, because the caller fills the lists after
        ''' constructing the window.
        ''' </summary>
        Private Sub HardwareSettingsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            For Each device In DeviceConnections
                ' With no connection, the address is Nothing and the reference is 0.
                _DeviceRows.Add(New DeviceRow With {.ServerAddress = device.DeviceConnection?.DeviceConnection?.ServerAddress, .DeviceReference = If(device.DeviceConnection?.DeviceConnection?.DeviceReference, 0)})
            Next
            For Each line In LineAssignments
                ' A line with no assignment gets no type name, value 0, reference -1 and no clear
                ' action.
                _LineRows.Add(New LineRow With {.Address = line.Address.AddressString, .AssignmentType = line.Assignment?.GetType.Name, .Value = If(line.Assignment?.Value, 0),
                                                .Reference = If(line.Assignment?.Reference, -1), .HasClearAction = If(line.Assignment?.HasClearAction, False)})
            Next
        End Sub

        ''' <summary>The grids' rows become the device connections and line assignments; a line of no known kind is dropped.</summary>
        Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
            ' Commits a row still being edited so its values are read below; True also ends
            ' editing mode.
            _DevicesGrid.CommitEdit(DataGridEditingUnit.Row, True)
            _LinesGrid.CommitEdit(DataGridEditingUnit.Row, True)
            ' Rebuilt from scratch: each connection gets its grid position as Index. Only
            ' ServerAddress and DeviceReference are carried into the new settings objects.
            DeviceConnections.Clear()
            For Each row In _DeviceRows
                DeviceConnections.Add(New DeviceConnectionViewModel(DeviceConnections.Count, New HardwareManagerBase.DeviceConnectionInfo With {
                                      .DeviceConnection = New HardwareManagerBase.DeviceConnectionSettings With {.ServerAddress = row.ServerAddress, .DeviceReference = row.DeviceReference}}))
            Next
            LineAssignments.Clear()
            For Each row In _LineRows
                ' A Nothing result is skipped, so rows with an empty or unmatched type name are
                ' dropped without notice.
                Dim assignment = PlayoutEngineSettingsBase.NewLineAssignment(row.AssignmentType, row.Value, row.Reference)
                If assignment Is Nothing Then Continue For
                assignment.HasClearAction = row.HasClearAction
                LineAssignments.Add(New HardwareManagerBase.LineAssignment With {.Address = New HardwareManagerBase.LineAddress With {.AddressString = row.Address}, .Assignment = assignment})
            Next
            ' Setting DialogResult closes the window and makes ShowDialog return True.
            DialogResult = True
        End Sub
    End Class
End Namespace
