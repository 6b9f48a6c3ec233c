Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutSettingsCore
        Partial Public Class ConnectionSettings
            ''' <summary>The HTTP port of the program's web service host (REST and SignalR).</summary>
            Public Property ServiceHostHttpPort As Integer = 9180
            ''' <summary>The keys the OpenAPI asks of readers and of writers.</summary>
            Public Property OpenApiReadKey As String = ""
            Public Property OpenApiWriteKey As String = ""
            ''' <summary>Whether readers and writers must give their key.</summary>
            Public Property RequireOpenApiReadKey As Boolean
            Public Property RequireOpenApiWriteKey As Boolean
            ''' <summary>Serve HTTP even where the location neither transfers nor shows in remote programs.</summary>
            Public Property ServiceHostHttpEnabled As Boolean
            ''' <summary>The most detailed level the web service host writes to the application log.</summary>
            Public Property ServiceLoggingLevel As MyriadMediaEngineCore6.MediaEngCoreShared.LoggingLevelEnum = MyriadMediaEngineCore6.MediaEngCoreShared.LoggingLevelEnum.Information
        End Class
    End Class
End Namespace
