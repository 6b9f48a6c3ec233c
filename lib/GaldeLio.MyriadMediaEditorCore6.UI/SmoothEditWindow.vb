Imports System.Windows
Imports GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit

Namespace GaldeLio.MyriadMediaEditorCore6.UI
    ''' <summary>The window a media item is edited in (the editor's state is its ViewModel).</summary>
    Public Class SmoothEditWindow
        Inherits Window

        Public ReadOnly Property ViewModel As New SmoothEditViewModel

        ''' <summary>When the item has been changed, asks whether to keep editing; True when the user keeps editing (the window stays).</summary>
        Public Function CancelHideAsync() As Task(Of Boolean)
            If Not ViewModel.IsEdited Then Return Task.FromResult(False)
            Return Task.FromResult(MessageBox.Show(Me, "The media item has been changed. Keep editing it?", Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes)
        End Function

        ''' <summary>Closes the editor; unsaved changes are dropped unless save.</summary>
        Public Function CloseMeAsync(save As Boolean) As Task
            If Not save Then ViewModel.IsEdited = False
            Close()
            Return Task.CompletedTask
        End Function
    End Class
End Namespace
