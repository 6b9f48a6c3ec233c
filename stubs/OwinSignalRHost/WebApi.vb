' Stand-in for Web API's OWIN host (Microsoft.AspNet.WebApi.Owin): requests that match a route
' of the configuration go to System.Web.Http's HttpServer.
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Web.Http
Imports System.Web.Http.Controllers

Namespace Owin
    Public Module WebApiAppBuilderExtensions
        <Extension>
        Public Function UseWebApi(app As IAppBuilder, configuration As HttpConfiguration) As IAppBuilder
            Dim invoker As New HttpMessageInvoker(New HttpServer(configuration))
            Return app.Use(Async Function(context, path)
                               Dim request As New HttpRequestMessage(New HttpMethod(context.Request.HttpMethod), context.Request.Url)
                               Dim root = context.Request.Url.AbsolutePath
                               root = root.Substring(0, root.Length - path.Length).TrimEnd("/"c)
                               request.SetRequestContext(New HttpRequestContext With {.Configuration = configuration, .VirtualPathRoot = If(root = "", "/", root)})
                               If configuration.Routes.GetRouteData(request) Is Nothing Then Return False
                               If context.Request.HasEntityBody Then
                                   request.Content = New StreamContent(context.Request.InputStream)
                                   If context.Request.ContentType IsNot Nothing Then request.Content.Headers.TryAddWithoutValidation("Content-Type", context.Request.ContentType)
                               End If
                               For Each name As String In context.Request.Headers
                                   request.Headers.TryAddWithoutValidation(name, context.Request.Headers(name))
                               Next
                               Dim response = Await invoker.SendAsync(request, Threading.CancellationToken.None)
                               ' Only the status code, content type and body are copied back to
                               ' the listener response. Other response headers, such as Location
                               ' or Set-Cookie, are dropped here, whereas the Web API OWIN host
                               ' passes them on.
                               context.Response.StatusCode = CInt(response.StatusCode)
                               If response.Content IsNot Nothing Then
                                   context.Response.ContentType = response.Content.Headers.ContentType?.ToString
                                   Dim body = Await response.Content.ReadAsByteArrayAsync()
                                   context.Response.OutputStream.Write(body, 0, body.Length)
                               End If
                               context.Response.Close()
                               Return True
                           End Function)
        End Function
    End Module
End Namespace
