Namespace GaldeLio.Common6
    Partial Public Class SqlConnectionSettings
        ''' <summary>True when the SQL server answers within the timeout (no database is opened).</summary>
        Public Function TestServerConnectionAsync(timeoutSeconds As Integer, silentMode As Boolean) As Threading.Tasks.Task(Of Boolean)
            Return TestDatabaseConnectionAsync("", timeoutSeconds, silentMode)
        End Function
    End Class
End Namespace
