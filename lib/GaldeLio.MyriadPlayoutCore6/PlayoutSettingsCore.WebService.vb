Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutSettingsCore
        Partial Public Class ConnectionSettings
            ''' <summary>The HTTP port of the program's web service host (REST and SignalR).</summary>
            Public Property ServiceHostHttpPort As Integer = 9180
            ''' <summary>The keys the OpenAPI asks of readers and of writers.</summary>
            Public Property OpenApiReadKey As String = ""
            Public Property OpenApiWriteKey As String = ""
        End Class
    End Class
End Namespace
