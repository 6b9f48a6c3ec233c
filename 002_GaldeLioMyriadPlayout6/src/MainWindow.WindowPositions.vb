Partial Class MainWindow
    ''' <summary>Keeps where the clock editor was, in the user's schedule edit preferences, for the next one to open there.</summary>
    Private Sub ClockEditorWindow_OnClosed(sender As Object, e As EventArgs)
        Dim window = TryCast(sender, Window)
        Dim preferences = CurrentUser?.Preferences?.ScheduleEdit
        If window Is Nothing OrElse preferences Is Nothing Then Return
        preferences.ClockEditorWindowLastPosition = New Rect(window.Left, window.Top, window.ActualWidth, window.ActualHeight)
    End Sub

    ''' <summary>Keeps where the live read script window was, for the next one to open there.</summary>
    Private Sub SimpleWindow_OnClose(sender As Object, e As RoutedEventArgs)
        Dim window = TryCast(sender, Window)
        If window Is Nothing OrElse My.Application Is Nothing Then Return
        My.Application.LiveScriptWindowLastPosition = New Rect(window.Left, window.Top, window.ActualWidth, window.ActualHeight)
    End Sub
End Class
