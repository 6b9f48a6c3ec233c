Namespace GaldeLio.MyriadDatabaseCore6.UI.Schedule
    ''' <summary>A set of clock assignments (which clock plays in which hour) being edited.</summary>
    Public Class ClockAssignmentSet
        ''' <summary>True while the set holds changes not saved.</summary>
        Public Property IsEdited As Boolean
    End Class

    ''' <summary>The clock assignment set a window edits.</summary>
    Public Class ClockAssignmentViewModel
        Public Property ClockAssignmentSet As New ClockAssignmentSet
    End Class

    ''' <summary>The window where a set of clock assignments is edited.</summary>
    Public Class ClockAssignmentSetWindow
        Inherits Window

        Public Property AssignmentViewModel As New ClockAssignmentViewModel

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
