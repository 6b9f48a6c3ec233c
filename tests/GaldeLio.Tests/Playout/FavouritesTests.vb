Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports PlayerStatus = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.StatusEnum

''' <summary>The favourites and the consoles that fire them, on this machine.</summary>
Public Class FavouritesTests
    Private Shared Async Function WaitForAsync(condition As Func(Of Boolean)) As Task(Of Boolean)
        Dim until = DateTime.UtcNow.AddSeconds(10)
        While Not condition() AndAlso DateTime.UtcNow < until
            Await Task.Delay(20)
        End While
        Return condition()
    End Function

    <Fact>
    Public Async Function AeqRunMessageFiresTheFavouriteOnAnAvailablePlayer() As Task
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        Dim favourites As New FavouritesModel(Nothing, Nothing) With {.MediaEngine = engine}
        Dim favouriteSet As New FavouritesSet(DbCoreShared.FavouritesTypeEnum.SharedSet, Nothing, 0)
        favouriteSet.SetFavourite(3, New MediaItem With {.MediaId = 12, .FileName = "12.wav", .Duration = TimeSpan.FromMinutes(1)})
        favourites.CurrentSet = favouriteSet
        Dim listener As New TcpListener(IPAddress.Loopback, 2600)
        listener.Start()
        Dim mixer As New AEQMixer(engine, New HardwareManager, favourites) With {.ConnectionSettings = "127.0.0.1"}
        Try
            mixer.Initialise()
            Assert.True((Await mixer.StartConnectionAsync(False)).Result)
            Using udp As New UdpClient
                ' Favourite 2 is empty and plays nothing; favourite 3 plays on the first free player.
                For Each favourite In {2, 3}
                    Dim message = Encoding.ASCII.GetBytes("AEQ_RUN:" & ChrW(favourite) & ChrW(1))
                    Await udp.SendAsync(message, message.Length, New IPEndPoint(IPAddress.Loopback, 2001))
                Next
            End Using
            Assert.True(Await WaitForAsync(Function() engine.MediaPlayers.Players(1).State.Status = PlayerStatus.ePlaying))
            Assert.Equal(12, engine.MediaPlayers.Players(1).State.MediaItem.MediaId)
            Assert.Equal(PlayerStatus.eReady, engine.MediaPlayers.Players(2).State.Status)
        Finally
            mixer.StopConnectionAsync().Wait()
            listener.Stop()
        End Try
    End Function
End Class
