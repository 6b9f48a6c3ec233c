Imports System.Web.Http
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports Owin



Namespace Connections

  ''' <summary>
  ''' Used to start the OWIN Web service (see main startup)
  ''' see: MainClass.InitialiseMediaEngineSubscriptionServer() for implementation (it also includes the PubSub connection)
  ''' </summary>
  Class StartupWebApp

    ''' <summary>
    ''' Configure the OWIN web service app including SignalR data and SignalR Hub(s)
    ''' </summary>
    ''' <param name="app"></param>
    Public Sub Configuration(app As IAppBuilder)


      ' Configure the data serialization (using payload reader/writer for proper serialization)
      Dim Serialize As JsonSerializer = DirectCast(GlobalHost.DependencyResolver.GetService(GetType(JsonSerializer)), JsonSerializer)
      Serialize.TypeNameHandling = TypeNameHandling.Auto
      Serialize.Binder = New AppTypeBinder()
      GlobalHost.DependencyResolver.Register(GetType(JsonSerializer), Function() Serialize)

      ' Configure WebApi for start url 
      Dim Config As New System.Web.Http.HttpConfiguration() ' Needs to be a your webapiconfig class
      Config.Routes.MapHttpRoute("BrMyriadPlayout5Api", "api/{controller}/{Action}")

      'Enable web api as intended
      app.UseWebApi(Config)

      app.UseCors(Microsoft.Owin.Cors.CorsOptions.AllowAll)
      app.MapSignalR("", New HubConfiguration())

      GlobalHost.Configuration.MaxIncomingWebSocketMessageSize = Nothing

    End Sub

    ''' <summary>
    ''' Resolves type metadata only to types of this program and its GaldeLio libraries (and generic
    ''' collections of them)
    ''' </summary>
    Private Class AppTypeBinder
      Inherits Newtonsoft.Json.Serialization.DefaultSerializationBinder

      Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
        Dim resolved As Type = MyBase.BindToType(assemblyName, typeName)
        If resolved Is Nothing OrElse Not IsAllowed(resolved) Then Throw New JsonSerializationException("Type not permitted: " & typeName)
        Return resolved
      End Function

      Private Shared Function IsAllowed(t As Type) As Boolean
        If t.IsArray Then Return IsAllowed(t.GetElementType())
        If t.IsPrimitive OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(DateTime) OrElse t Is GetType(Guid) Then Return True
        If t.IsGenericType Then
          For Each argument As Type In t.GetGenericArguments()
            If Not IsAllowed(argument) Then Return False
          Next
          If t.Assembly Is GetType(Object).Assembly AndAlso t.Namespace = "System.Collections.Generic" Then Return True
        End If
        Return t.Assembly.GetName().Name.StartsWith("GaldeLio")
      End Function
    End Class

  End Class


End Namespace
