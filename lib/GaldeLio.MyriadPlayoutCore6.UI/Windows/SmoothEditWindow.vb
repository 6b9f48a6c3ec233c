Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media editor's window: it can be asked to cancel the edit, and to close.</summary>
    Public Class SmoothEditWindow
        Inherits Window

        ''' <summary>True while the edit holds changes not saved.</summary>
        Public Property IsEdited As Boolean

        ''' <summary>
        ''' Asks the user whether unsaved changes are to be dropped; True when the user keeps
        ''' editing (the window stays), False when the edit is cancelled and the window hidden.
        ''' </summary>
        Public Function CancelHideAsync() As Task(Of Boolean)
            If IsEdited AndAlso MessageBox.Show(Me, "Discard the changes to this item?", Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                Return Task.FromResult(True)
            End If
            IsEdited = False
            Hide()
            Return Task.FromResult(False)
        End Function

        ''' <summary>Closes the window; with save False, unsaved changes are dropped.</summary>
        Public Function CloseMeAsync(save As Boolean) As Task
            If Not save Then IsEdited = False
            Close()
            Return Task.CompletedTask
        End Function
    End Class
End Namespace
