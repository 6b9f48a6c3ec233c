Imports System.Net.Http
Imports System.Security.Claims
Imports System.Threading
Imports System.Web.Http
Imports System.Web.Http.Dispatcher
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports Owin

Namespace Connections

    ''' <summary>
    ''' Configures the web service the WebServiceHost starts: the REST API (api/{controller}/{action})
    ''' and the SignalR hubs (PlayoutManager).
    ''' </summary>
    Public Class StartupWebApp

        Public Sub Configuration(app As IAppBuilder)

            Dim serializer As JsonSerializer = DirectCast(GlobalHost.DependencyResolver.GetService(GetType(JsonSerializer)), JsonSerializer)
            serializer.TypeNameHandling = TypeNameHandling.Auto
            serializer.Binder = New ProgramTypesBinder()
            GlobalHost.DependencyResolver.Register(GetType(JsonSerializer), Function() serializer)

            Dim config As New HttpConfiguration()
            config.Routes.MapHttpRoute("MyriadPlayoutApi", "api/{controller}/{action}")
            ' Every caller counts as signed in for <Authorize>, as "ApiKey" (no user token); AuthorizeByApiKey decides who passes.
            config.MessageHandlers.Add(New ApiCallerAuthenticationHandler())
            ' The API is this program's controllers (Connections.Api).
            config.Services.Replace(GetType(IHttpControllerTypeResolver), New ProgramControllerTypeResolver())
            app.UseWebApi(config)

            app.UseCors(Microsoft.Owin.Cors.CorsOptions.AllowAll)
            app.MapSignalR("", New HubConfiguration())

        End Sub


        ''' <summary>The controllers of Connections.Api, found by name alone.</summary>
        Private Class ProgramControllerTypeResolver
            Implements IHttpControllerTypeResolver

            Public Function GetControllerTypes(assembliesResolver As IAssembliesResolver) As ICollection(Of Type) Implements IHttpControllerTypeResolver.GetControllerTypes
                Dim types As Type()
                Try
                    types = GetType(StartupWebApp).Assembly.GetTypes()
                Catch ex As Reflection.ReflectionTypeLoadException
                    types = ex.Types
                End Try
                Return types.Where(Function(t) t IsNot Nothing AndAlso t.Namespace = GetType(Api.SystemController).Namespace AndAlso t.Name.EndsWith("Controller")).ToList()
            End Function
        End Class

        ''' <summary>A type named in a hub message resolves only to the program's own (GaldeLio) types.</summary>
        Private Class ProgramTypesBinder
            Inherits Serialization.DefaultSerializationBinder

            Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
                Dim resolved As Type = MyBase.BindToType(assemblyName, typeName)
                If Not resolved.Assembly.GetName.Name.StartsWith("GaldeLio") Then
                    Throw New JsonSerializationException("Type not allowed: " & typeName)
                End If
                Return resolved
            End Function
        End Class

        Private Class ApiCallerAuthenticationHandler
            Inherits DelegatingHandler

            Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
                request.GetRequestContext().Principal = New ClaimsPrincipal(New ClaimsIdentity("ApiKey"))
                Return MyBase.SendAsync(request, cancellationToken)
            End Function
        End Class

    End Class

End Namespace
