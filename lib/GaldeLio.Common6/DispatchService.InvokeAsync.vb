Namespace GaldeLio.Common6
    Partial Public Class DispatchService
        Public Shared Function InvokeAsync(action As Action) As Task
            Return InvokeAsyncFn(action)
        End Function
    End Class
End Namespace
