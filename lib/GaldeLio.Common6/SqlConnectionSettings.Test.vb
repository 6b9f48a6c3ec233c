Namespace GaldeLio.Common6
    Partial Public Class SqlConnectionSettings
        ''' <summary>True when the SQL server answers within the timeout; a failure is reported unless silent.</summary>
        Public Function TestServerConnection(timeoutSeconds As Integer, silentMode As Boolean) As Boolean
            Return Threading.Tasks.Task.Run(Function() TestServerConnectionAsync(timeoutSeconds, silentMode)).Result
        End Function

        ''' <summary>The server\instance names of the list whose server answers within the timeout.</summary>
        Public Shared Function RefineServerInstancesWithTest(instances As IEnumerable(Of String), timeoutSeconds As Integer) As List(Of String)
            Return instances.Where(Function(i) New SqlConnectionSettings With {.ServerNameInstance = i}.TestServerConnection(timeoutSeconds, True)).ToList()
        End Function
    End Class
End Namespace
