Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports Owin

''' <summary>
''' An OWIN startup that makes SignalR's shared JSON serializer write type names where needed,
''' limiting binding to this assembly's types. It also allows CORS from any origin and maps hubs at
''' the root path.
''' </summary>
Class StartupWebApp
    Public Sub Configuration(app As IAppBuilder)
        ' Ensure type name is shared across services
        ' Use our own serializer to write down type
        Dim serializer As JsonSerializer = DirectCast(GlobalHost.DependencyResolver.GetService(GetType(JsonSerializer)), JsonSerializer)
        serializer.TypeNameHandling = TypeNameHandling.Auto
        serializer.Binder = New AppTypesBinder()
        ' Re-registering the adjusted instance makes SignalR use these settings.
        GlobalHost.DependencyResolver.Register(GetType(JsonSerializer), Function() serializer)

        app.UseCors(Microsoft.Owin.Cors.CorsOptions.AllowAll)
        app.MapSignalR("", New HubConfiguration())

        ' Nothing lifts the WebSocket incoming message size limit.
        GlobalHost.Configuration.MaxIncomingWebSocketMessageSize = Nothing
    End Sub

    Private Class AppTypesBinder
        Inherits DefaultSerializationBinder

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Dim resolved As Type = MyBase.BindToType(assemblyName, typeName)
            ' Type names that fail to resolve, or that resolve outside this assembly, are rejected
            ' with an exception.
            If resolved Is Nothing OrElse resolved.Assembly IsNot GetType(StartupWebApp).Assembly Then
                Throw New JsonSerializationException("Type not allowed: " & typeName)
            End If
            Return resolved
        End Function
    End Class
End Class
