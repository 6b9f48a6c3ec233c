Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadPlayout6.Connections
Imports GaldeLio.MyriadPlayoutCore6
Imports Newtonsoft.Json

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

    ''' <summary>
    ''' The answers of the REST API and the PlayoutManager hub read back as a client reads them with
    ''' Json.NET: a player's reference, the QAE's items, the current favourites set's slots.
    ''' </summary>
    <Fact>
    Public Sub AnswersReadBackAsSent()
        Dim player = JsonConvert.DeserializeObject(Of Common6.IntegerResult)(JsonConvert.SerializeObject(New Common6.IntegerResult(3)))
        Assert.Equal(3, player.Result)

        Dim items = New QaeItems({New QaeBaseItem(New MyriadDatabaseCore6.LogItem With {.ItemTitle = "One"})})
        Dim itemsRead = JsonConvert.DeserializeObject(Of QaeItems)(JsonConvert.SerializeObject(items))
        Assert.Equal("One", itemsRead.QaeItems.Single().LogItem.ItemTitle)

        Dim favourites As New FavouritesSet(MyriadDatabaseCore6.DbCoreShared.FavouritesTypeEnum.Personal, Nothing, 1)
        favourites.SetFavourite(3, New MyriadMediaEngineCore6.MediaItem With {.MediaId = 33})
        Dim favouritesRead = JsonConvert.DeserializeObject(Of FavouritesSet)(JsonConvert.SerializeObject(favourites))
        Assert.Equal(FavouritesSet.NumberFavourites, favouritesRead.FavouritesList.Count)
        Assert.Equal(33, favouritesRead.FavouritesList(2).MediaId)
    End Sub

End Class
