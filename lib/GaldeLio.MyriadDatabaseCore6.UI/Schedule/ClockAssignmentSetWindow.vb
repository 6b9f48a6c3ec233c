Namespace GaldeLio.MyriadDatabaseCore6.UI.Schedule
    ''' <summary>A set of clock assignments (which clock plays in which hour) being edited.</summary>
    Public Class ClockAssignmentSet
        ''' <summary>True while the set holds changes not saved.</summary>
        Public Property IsEdited As Boolean
        Public Property StationId As Integer
        Public Property Assignments As New List(Of MyriadDatabaseCore6.Schedule.ClockAssignment)

        ''' <summary>Assigns the clock to the hour of the day; a clock id of 0 leaves the hour without one.</summary>
        Public Sub Assign(day As DayOfWeek, hour As Integer, clockId As Integer)
            Assignments.RemoveAll(Function(a) a.DayOfWeek = day AndAlso a.Hour = hour)
            If clockId > 0 Then Assignments.Add(New MyriadDatabaseCore6.Schedule.ClockAssignment With {.DayOfWeek = day, .Hour = hour, .ClockId = clockId})
            IsEdited = True
        End Sub
    End Class

    ''' <summary>The clock assignment set a window edits.</summary>
    Public Class ClockAssignmentViewModel
        Public Property ClockAssignmentSet As New ClockAssignmentSet
    End Class

    ''' <summary>
    ''' The window where a station's clock assignments are edited: a clock of the station for each
    ''' hour of the week, read from the database and written back when the window closes edited.
    ''' </summary>
    Public Class ClockAssignmentSetWindow
        Inherits Window

        Public Property AssignmentViewModel As New ClockAssignmentViewModel
        Private ReadOnly _Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase, stationId As Integer)
            _Database = database
            AssignmentViewModel.ClockAssignmentSet.StationId = stationId
            Width = 900
            Height = 700
        End Sub

        Private Async Sub ClockAssignmentSetWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            Dim assignmentSet = AssignmentViewModel.ClockAssignmentSet
            Dim clocks = Await _Database.ScheduleStorage.ReadClocksAsync(_Database.GetStationAttributesId(assignmentSet.StationId), False)
            Dim assignments = Await _Database.ScheduleStorage.ReadClockAssignmentsAsync(assignmentSet.StationId, False)
            If clocks Is Nothing OrElse assignments Is Nothing Then Return
            clocks.Insert(0, New MyriadDatabaseCore6.Schedule.Clock)
            assignmentSet.Assignments = assignments
            Dim table As New Grid
            For column As Integer = 0 To 7
                table.ColumnDefinitions.Add(New ColumnDefinition)
            Next
            For row As Integer = 0 To 24
                table.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            Next
            For day As Integer = 0 To 6
                AddCell(table, New TextBlock With {.Text = CType(day, DayOfWeek).ToString}, 0, day + 1)
            Next
            For hour As Integer = 0 To 23
                AddCell(table, New TextBlock With {.Text = $"{hour:00}:00"}, hour + 1, 0)
                For day As Integer = 0 To 6
                    Dim cellDay = CType(day, DayOfWeek), cellHour = hour
                    Dim box As New ComboBox With {.ItemsSource = clocks, .DisplayMemberPath = NameOf(MyriadDatabaseCore6.Schedule.Clock.Name), .SelectedValuePath = NameOf(MyriadDatabaseCore6.Schedule.Clock.ClockId),
                                                  .SelectedValue = If(assignments.FirstOrDefault(Function(a) a.DayOfWeek = cellDay AndAlso a.Hour = cellHour)?.ClockId, 0)}
                    AddHandler box.SelectionChanged, Sub() assignmentSet.Assign(cellDay, cellHour, CInt(box.SelectedValue))
                    AddCell(table, box, hour + 1, day + 1)
                Next
            Next
            Content = New ScrollViewer With {.Content = table}
        End Sub

        Private Shared Sub AddCell(table As Grid, cell As UIElement, row As Integer, column As Integer)
            Grid.SetRow(cell, row)
            Grid.SetColumn(cell, column)
            table.Children.Add(cell)
        End Sub

        ''' <summary>An edited set is written back as the window closes.</summary>
        Private Async Sub ClockAssignmentSetWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
            With AssignmentViewModel.ClockAssignmentSet
                If .IsEdited AndAlso Await _Database.ScheduleStorage.WriteClockAssignmentsAsync(.StationId, .Assignments, False) Then .IsEdited = False
            End With
        End Sub

        ''' <summary>
        ''' Before the window is closed: True when the user keeps editing (unsaved changes not to be
        ''' dropped), False when it may close.
        ''' </summary>
        Public Function PromptCancelCloseAsync() As Task(Of Boolean)
            If Not AssignmentViewModel.ClockAssignmentSet.IsEdited Then Return Task.FromResult(False)
            Return Task.FromResult(MessageBox.Show(Me, "Discard the changes to the clock assignments?", Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No)
        End Function
    End Class
End Namespace
