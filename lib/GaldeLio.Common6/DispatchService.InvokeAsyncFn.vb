Namespace GaldeLio.Common6
    Partial Public Class DispatchService
        ''' <summary>Starts work on the application's UI thread and gives the task that ends with it; with no application it runs at once.</summary>
        Public Shared Function InvokeAsyncFn(action As Action) As Task
            Dim dispatcher = System.Windows.Application.Current?.Dispatcher
            If dispatcher Is Nothing Then
                action()
                Return Task.CompletedTask
            End If
            Return dispatcher.InvokeAsync(action).Task
        End Function

        Public Shared Function InvokeAsync(action As Action) As Task
            Return InvokeAsyncFn(action)
        End Function
    End Class
End Namespace
