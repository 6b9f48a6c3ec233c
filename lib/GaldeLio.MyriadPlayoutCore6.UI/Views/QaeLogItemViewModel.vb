Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>One of the audio engine's items as a view shows it; its exception (an error it met) can be cleared.</summary>
    Public Class QaeLogItemViewModel
        Public ReadOnly Property Item As QaeBaseItem
        Public Property ExceptionMessage As String
        Public ReadOnly Property ClearExceptionCommand As New DelegateCommand(Sub() ExceptionMessage = Nothing)

        Sub New(item As QaeBaseItem)
            Me.Item = item
        End Sub
    End Class

    ''' <summary>The audio engine's items as the dashboard shows them, in the engine's order.</summary>
    Public Class QaeViewModel
        Public ReadOnly Property ActiveItemsViewModels As New List(Of QaeLogItemViewModel)

        ''' <summary>Takes the engine's items again, keeping the view models of those still there.</summary>
        Public Sub Update(qae As QnxtAudioEngine)
            Dim items = If(qae?.ActiveItems.GetAllItems, New List(Of QaeBaseItem))
            Dim kept = items.Select(Function(i) If(ActiveItemsViewModels.FirstOrDefault(Function(v) v.Item Is i), New QaeLogItemViewModel(i))).ToList
            ActiveItemsViewModels.Clear()
            ActiveItemsViewModels.AddRange(kept)
        End Sub
    End Class
End Namespace
