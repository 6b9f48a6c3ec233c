Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports Owin

Class StartupWebApp
    Public Sub Configuration(app As IAppBuilder)
        ' Ensure type name is shared across services
        ' Use our own serializer to write down type
        Dim serializer As JsonSerializer = DirectCast(GlobalHost.DependencyResolver.GetService(GetType(JsonSerializer)), JsonSerializer)
        serializer.TypeNameHandling = TypeNameHandling.Auto
        GlobalHost.DependencyResolver.Register(GetType(JsonSerializer), Function() serializer)

        app.UseCors(Microsoft.Owin.Cors.CorsOptions.AllowAll)
        app.MapSignalR("", New HubConfiguration())

        GlobalHost.Configuration.MaxIncomingWebSocketMessageSize = Nothing
    End Sub
End Class
