Imports System.Windows
Imports GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit

Namespace GaldeLio.MyriadMediaEditorCore6.UI
    ''' <summary>
    ''' The window a media item is edited in (the editor's state is its ViewModel): the program puts
    ''' the item's command script editor in CommandEditorGrid; Save writes the item and closes.
    ''' </summary>
    Public Class SmoothEditWindow
        Inherits Window

        Public ReadOnly Property ViewModel As New SmoothEditViewModel
        Public ReadOnly Property CommandEditorGrid As New Grid

        Sub New()
            Width = 800
            Height = 600
            Dim saveButton As New Button With {.Content = "Save", .IsDefault = True, .Margin = New Thickness(8), .MinWidth = 75, .HorizontalAlignment = HorizontalAlignment.Right}
            AddHandler saveButton.Click, Async Sub() Await CloseMeAsync(True)
            Dim panel As New DockPanel
            DockPanel.SetDock(saveButton, Dock.Bottom)
            panel.Children.Add(saveButton)
            panel.Children.Add(CommandEditorGrid)
            Content = panel
        End Sub

        ''' <summary>When the item has been changed, asks whether to keep editing; True when the user keeps editing (the window stays).</summary>
        Public Function CancelHideAsync() As Task(Of Boolean)
            If Not ViewModel.IsEdited Then Return Task.FromResult(False)
            Return Task.FromResult(MessageBox.Show(Me, "The media item has been changed. Keep editing it?", Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes)
        End Function

        ''' <summary>Closes the editor; with save the item is written first (the editor stays open when it can't be), else unsaved changes are dropped.</summary>
        Public Async Function CloseMeAsync(save As Boolean) As Task
            If save AndAlso Not Await ViewModel.SaveAsync() Then Return
            ViewModel.IsEdited = False
            Close()
        End Function
    End Class
End Namespace
