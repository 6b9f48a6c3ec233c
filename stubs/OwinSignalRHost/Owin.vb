' Stand-in for Owin, Microsoft.Owin.Hosting and Microsoft.Owin.Cors: WebApp.Start runs the
' startup class's Configuration on an app whose handlers serve an HttpListener.
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Owin
    ''' <summary>The app that a startup class configures: handlers tried in order.</summary>
    Public Interface IAppBuilder
        ''' <summary>Adds a handler; it returns True when it has answered the request.</summary>
        Function Use(handler As Func(Of HttpListenerContext, String, Task(Of Boolean))) As IAppBuilder
    End Interface

    Public Module CorsExtensions
        ''' <summary>Lets pages of any origin call the app.</summary>
        <Extension>
        Public Function UseCors(app As IAppBuilder, options As Microsoft.Owin.Cors.CorsOptions) As IAppBuilder
            ' The options argument is ignored, so any CorsOptions acts as AllowAll: each request's
            ' Origin is echoed back with credentials allowed. The Microsoft.Owin.Cors middleware
            ' instead applies the policy from the options' PolicyProvider.
            Return app.Use(Function(context, path)
                               Dim origin = context.Request.Headers("Origin")
                               If origin Is Nothing Then Return Task.FromResult(False)
                               context.Response.AddHeader("Access-Control-Allow-Origin", origin)
                               context.Response.AddHeader("Access-Control-Allow-Credentials", "true")
                               If context.Request.HttpMethod <> "OPTIONS" Then Return Task.FromResult(False)
                               context.Response.AddHeader("Access-Control-Allow-Methods", context.Request.Headers("Access-Control-Request-Method"))
                               context.Response.AddHeader("Access-Control-Allow-Headers", If(context.Request.Headers("Access-Control-Request-Headers"), ""))
                               context.Response.Close()
                               Return Task.FromResult(True)
                           End Function)
        End Function
    End Module
End Namespace

Namespace Microsoft.Owin.Cors
    Public Class CorsOptions
        Public Shared ReadOnly Property AllowAll As New CorsOptions
    End Class
End Namespace

Namespace Microsoft.Owin.Hosting
    Public NotInheritable Class WebApp
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Listens on url (an HttpListener prefix) and serves the app that TStartup's
        ''' Configuration builds. A listener that can't start throws a TargetInvocationException
        ''' holding the HttpListenerException.
        ''' </summary>
        Public Shared Function Start(Of TStartup)(url As String) As IDisposable
            Dim app As New AppHost(url)
            Dim startup = Activator.CreateInstance(GetType(TStartup))
            GetType(TStartup).GetMethod("Configuration").Invoke(startup, {app})
            Try
                app.Listener.Start()
            Catch ex As HttpListenerException
                Throw New TargetInvocationException(ex)
            End Try
            app.ListenAsync()
            Return app
        End Function

        Private Class AppHost
            Implements Global.Owin.IAppBuilder, IDisposable

            Public ReadOnly Listener As New HttpListener
            Private ReadOnly _BasePath As String
            Private ReadOnly _Handlers As New List(Of Func(Of HttpListenerContext, String, Task(Of Boolean)))

            Public Sub New(url As String)
                Listener.Prefixes.Add(url)
                _BasePath = "/" & String.Join("/", url.Split("/"c).Skip(3)).Trim("/"c)
            End Sub

            Public Function Use(handler As Func(Of HttpListenerContext, String, Task(Of Boolean))) As Global.Owin.IAppBuilder Implements Global.Owin.IAppBuilder.Use
                _Handlers.Add(handler)
                Return Me
            End Function

            Public Async Sub ListenAsync()
                While Listener.IsListening
                    Dim context As HttpListenerContext
                    Try
                        context = Await Listener.GetContextAsync()
                    Catch ex As Exception
                        Exit While
                    End Try
                    Dim ignored = Task.Run(Function() ServeAsync(context))
                End While
            End Sub

            ''' <summary>Hands the request to each handler with the path below the base path.</summary>
            Private Async Function ServeAsync(context As HttpListenerContext) As Task
                Try
                    Dim path = context.Request.Url.AbsolutePath
                    If path.StartsWith(_BasePath, StringComparison.OrdinalIgnoreCase) Then path = path.Substring(_BasePath.Length)
                    path = path.Trim("/"c)
                    For Each handler In _Handlers
                        If Await handler(context, path) Then Return
                    Next
                    context.Response.StatusCode = 404
                    context.Response.Close()
                Catch ex As Exception
                    Try
                        context.Response.StatusCode = 500
                        context.Response.Close()
                    Catch
                    End Try
                End Try
            End Function

            Public Sub Dispose() Implements IDisposable.Dispose
                Listener.Close()
            End Sub
        End Class
    End Class
End Namespace
