Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6
    Public Module TaskExtensions
        ''' <summary>
        ''' Waits for the task and rethrows its own exception rather than an AggregateException.
        ''' </summary>
        <Extension>
        Public Sub [Await](task As Threading.Tasks.Task)
            task.GetAwaiter().GetResult()
        End Sub
    End Module
End Namespace
