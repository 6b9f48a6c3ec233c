Namespace GaldeLio.Common6
    Partial Public Class DispatchService
        ''' <summary>Starts work on the application's UI thread (as InvokeAsyncFn) and gives the task that ends with it.</summary>
        Public Shared Function InvokeAsync(action As Action) As Task
            Return InvokeAsyncFn(action)
        End Function
    End Class
End Namespace
