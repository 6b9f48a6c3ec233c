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

  End Class


End Namespace
