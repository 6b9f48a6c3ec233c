Namespace GaldeLio.Common6
    Partial Public Class DispatchService
        ''' <summary>Queues work on the application's UI thread without waiting for it (as InvokeAsyncFn, whose task may be awaited).</summary>
        Public Shared Function InvokeAsync(action As Action) As Task
            Return InvokeAsyncFn(action)
        End Function
    End Class
End Namespace
