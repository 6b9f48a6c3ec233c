Imports System.Windows

Namespace GaldeLio.MyriadDatabaseCore6.UI.Schedule
    ''' <summary>A set of clock assignments being edited, and whether it has been changed.</summary>
    Public Class ClockAssignmentSet
        Public Property IsEdited As Boolean
    End Class

    Public Class ClockAssignmentViewModel
        Public Property ClockAssignmentSet As New ClockAssignmentSet
    End Class

    ''' <summary>The window a set of clock assignments is edited in.</summary>
    Public Class ClockAssignmentSetWindow
        Inherits Window

        Public ReadOnly Property AssignmentViewModel As New ClockAssignmentViewModel

        ''' <summary>When the set has been changed, asks whether to keep editing; True when the user keeps editing (the window stays).</summary>
        Public Function PromptCancelCloseAsync() As Task(Of Boolean)
            If Not AssignmentViewModel.ClockAssignmentSet.IsEdited Then Return Task.FromResult(False)
            Return Task.FromResult(MessageBox.Show(Me, "The clock assignments have been changed. Keep editing them?", Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes)
        End Function
    End Class
End Namespace
