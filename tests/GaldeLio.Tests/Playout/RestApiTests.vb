Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadPlayout6.Connections

<Collection("ApiKeys")>
Public Class RestApiTests

    ''' <summary>
    ''' The playout program's REST API as its web service host starts it, with a write key set; the
    ''' preview actions open to user tokens still ask a caller without one for the key.
    ''' </summary>
    <Fact>
    Public Async Function SystemCallsNeedTheKeyWhenOneIsSet() As Task
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Add("w")
        AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Add("w")
        Try
            Using host = Microsoft.Owin.Hosting.WebApp.Start(Of StartupWebApp)($"http://127.0.0.1:{port}/{SharedFn.GetPlayoutServiceBasePath("")}/")
                Using client As New HttpClient With {.BaseAddress = New Uri($"http://127.0.0.1:{port}/{SharedFn.GetPlayoutServiceBasePath("")}/")}
                    Assert.Equal(HttpStatusCode.Unauthorized, (Await client.GetAsync("api/System/GetComputerName")).StatusCode)
                    Assert.Equal(HttpStatusCode.Unauthorized, (Await client.PostAsync("api/MediaPreview/ClearMediaPreview", Nothing)).StatusCode)
                    Assert.Equal(HttpStatusCode.Unauthorized, (Await client.PostAsync("api/MediaPreview/OpenMediaItem?mediaId=1&apiKey=x", Nothing)).StatusCode)
                    client.DefaultRequestHeaders.Add("ApiKey", "w")
                    Dim response = Await client.GetAsync("api/System/GetComputerName")
                    Assert.Equal(HttpStatusCode.OK, response.StatusCode)
                    Assert.Contains(Environment.MachineName, Await response.Content.ReadAsStringAsync())
                End Using
            End Using
        Finally
            AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Clear()
            AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Clear()
        End Try
    End Function

End Class
