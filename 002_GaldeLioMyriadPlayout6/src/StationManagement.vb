''' <summary>What a user changes about an open station.</summary>
Public Class StationManagement
    ''' <summary>Edits the list the station's auto player plays (media ids, one a line); the player then starts again on it.</summary>
    Public Shared Async Function EditAutoPlayerScheduleAsync(owner As Window, station As ActiveStationInfo) As Task
        Dim context = station?.AutoPlayerContext
        If context?.Settings Is Nothing Then Return
        Dim ids As New TextBox With {.Text = String.Join(Environment.NewLine, context.Settings.MediaIds), .AcceptsReturn = True, .Height = 300, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Dim ok As New Button With {.Content = "OK", .IsDefault = True, .Margin = New Thickness(0, 8, 0, 0)}
        Dim panel As New StackPanel With {.Margin = New Thickness(12)}
        panel.Children.Add(ids)
        panel.Children.Add(ok)
        Dim window As New Window With {.Title = $"{station.StationInfo.StationName} auto player", .Width = 300, .SizeToContent = SizeToContent.Height, .Content = panel, .Owner = owner}
        AddHandler ok.Click, Sub() window.DialogResult = True
        If window.ShowDialog() <> True Then Return
        Dim mediaId As Integer
        context.Settings.MediaIds.Clear()
        context.Settings.MediaIds.AddRange(ids.Text.Split({ControlChars.Cr, ControlChars.Lf, ","c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(t) Integer.TryParse(t.Trim, mediaId)).Select(Function(t) CInt(t.Trim)))
        If Not context.Settings.Write() OrElse context.AutoPlayerEngine Is Nothing Then Return
        Await context.AutoPlayerEngine.StopAsync()
        context.AutoPlayerEngine.Start()
    End Function

    ''' <summary>Opens the station's clock assignments (which clock plays in which hour) to edit.</summary>
    Public Shared Function EditClockAssignmentsAsync(owner As Window, station As ActiveStationInfo) As Task
        If station?.StationInfo Is Nothing Then Return Task.CompletedTask
        Dim window As New MyriadDatabaseCore6.UI.Schedule.ClockAssignmentSetWindow With {.Title = $"{station.StationInfo.StationName} clock assignments", .Owner = owner}
        window.Show()
        Return Task.CompletedTask
    End Function
End Class
