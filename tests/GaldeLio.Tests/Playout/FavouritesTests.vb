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
    <Fact>
    Public Async Function AeqRunMessageFiresTheFavouriteOnAnAvailablePlayer() As Task
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        ' Both constructor arguments are Nothing, and only MediaEngine is set; that engine is
        ' where fired favourites play.
        Dim favourites As New FavouritesModel(Nothing, Nothing) With {.MediaEngine = engine}
        Dim favouriteSet As New FavouritesSet(DbCoreShared.FavouritesTypeEnum.SharedSet, Nothing, 0)
        ' Favourite 3 holds a one-minute item with MediaId 12, and favourite 2 is left empty.
        favouriteSet.SetFavourite(3, New MediaItem With {.MediaId = 12, .MediaLocation = "12.wav", .Duration = TimeSpan.FromMinutes(1)})
        favourites.CurrentSet = favouriteSet
        ' A fixed port 2600, unlike the other tests' port 0, so this test cannot start if another
        ' process holds that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 2600)
        listener.Start()
        ' ConnectionSettings here is a plain address, not JSON.
        Dim mixer As New AEQMixer(engine, New HardwareManager, favourites) With {.ConnectionSettings = "127.0.0.1"}
        Try
            mixer.Initialise()
            ' StartConnectionAsync(False) must report success before any UDP message is sent.
            Assert.True((Await mixer.StartConnectionAsync(False)).Result)
            Using udp As New UdpClient
                ' Another broadcast is passed over; favourite 2 is empty and plays nothing; favourite 3
                ' plays on the first free player.
                For Each sent In {"OTHER", "AEQ_RUN:" & ChrW(2) & ChrW(1), "AEQ_RUN:" & ChrW(3) & ChrW(1)}
                    Dim message = Encoding.ASCII.GetBytes(sent)
                    ' Each message goes to UDP port 2001 on loopback, in the order listed.
                    Await udp.SendAsync(message, message.Length, New IPEndPoint(IPAddress.Loopback, 2001))
                Next
            End Using
            ' Players(1) playing MediaId 12 shows that favourite 3 fired.
            Assert.True(Await WaitForAsync(Function() engine.MediaPlayers.Players(1).State.Status = PlayerStatus.ePlaying))
            Assert.Equal(12, engine.MediaPlayers.Players(1).State.MediaItem.MediaId)
            ' Players(2) still being eReady shows that neither the other broadcast nor the empty
            ' favourite 2 started anything.
            Assert.Equal(PlayerStatus.eReady, engine.MediaPlayers.Players(2).State.Status)
        Finally
            ' Visual Basic allows no Await inside Finally, so the stop is waited for
            ' synchronously.
            mixer.StopConnectionAsync().Wait()
            listener.Stop()
        End Try
    End Function
    ''' <summary>
    ''' DRAuronMixer.StartConnectionAsync holds a WPF progress window, so under Mono the test joins the
    ''' console's channel and keys as that method does, after the consumer has read the Ember+ tree.
    ''' </summary>
    <Fact>
    Public Async Function DrAuronChannelStartsItsPlayerAndAKeyFiresItsFavourite() As Task
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        Dim channelPlayer = engine.MediaPlayers.Players(1)
        ' Players(1) is cued for the channel, so the fired favourite has to land on Players(2).
        Await channelPlayer.CueItemAsync(New MediaItem With {.MediaId = 4, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        Dim favourites As New FavouritesModel(Nothing, Nothing) With {.MediaEngine = engine}
        Dim favouriteSet As New FavouritesSet(DbCoreShared.FavouritesTypeEnum.SharedSet, Nothing, 0)
        ' Favourite 11 holds MediaId 12; key b_3 reaches it as 8 + 3.
        favouriteSet.SetFavourite(11, New MediaItem With {.MediaId = 12, .FileName = "12.wav", .Duration = TimeSpan.FromMinutes(1)})
        favourites.CurrentSet = favouriteSet
        ' No ConnectionSettings is set, because the channel and the key are wired by hand below
        ' instead of by StartConnectionAsync.
        Dim mixer As New Mixers.DRAuron.DRAuronMixer(engine, New HardwareManager, favourites)
        mixer.Initialise()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Using client As New TcpClient
            Await client.ConnectAsync(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port)
            Dim clientStream = client.GetStream
            Using ember As New Lawo.EmberPlusSharp.S101.S101Client(client, AddressOf clientStream.ReadAsync, AddressOf clientStream.WriteAsync),
                  console = Await listener.AcceptTcpClientAsync()
                Dim reading = Lawo.EmberPlusSharp.Model.Consumer(Of Mixers.DRAuron.DRAuronDeviceRoot).CreateAsync(ember)
                Dim stream = console.GetStream
                ' The same wait as AnswerTreeAsync: read until the FF that closes the consumer's
                ' request frame.
                Dim request(0) As Byte
                Do
                    Await stream.ReadAsync(request, 0, 1)
                Loop Until request(0) = &HFF
                Dim tree = EmberMixerTests.Frame(EmberMixerTests.Node(1, "auron",
                    EmberMixerTests.Node(1, "modules", EmberMixerTests.Node(1, "1", EmberMixerTests.Parameter(1, "name", EmberMixerTests.Ber(12, Encoding.UTF8.GetBytes("Myr 1"))),
                        EmberMixerTests.Parameter(2, "level", EmberMixerTests.Int(0)), EmberMixerTests.Parameter(3, "active", EmberMixerTests.Bool(False)))),
                    EmberMixerTests.Node(2, "amu", EmberMixerTests.Node(1, "control", EmberMixerTests.Node(1, "b_3", EmberMixerTests.Parameter(1, "state", EmberMixerTests.Bool(False)))))))
                Await stream.WriteAsync(tree, 0, tree.Length)
                Dim root = (Await reading).Root
                Dim channel = root.Auron.Channels.Children.Single
                ' Wires the single module to the mixer's first playout channel and its state.
                channel.MixerChannelNumber = mixer.FirstMyriadChannel
                channel.MixerChannelState = mixer.ChannelStates(channel.MixerChannelNumber)
                channel.MixerInterface = mixer
                ' The single key under the master control section is wired to the mixer, so its
                ' state changes can fire favourites.
                root.Auron.Master.Control.Children.Single.MixerInterface = mixer

                ' The channel switched on (path auron.modules.1.active) plays its player; key b_3
                ' (auron.amu.control.b_3.state) fires favourite 8 + 3 on the next free player.
                For Each change In {({1, 1, 1, 3}), ({1, 2, 1, 1, 1})}
                    ' Both changes set their value to True: the channel's active first, then the
                    ' key's state.
                    Dim frame = EmberMixerTests.Frame(EmberMixerTests.Ber(&H69, EmberMixerTests.Ctx(0, EmberMixerTests.Ber(13, change.Select(Function(n) CByte(n)).ToArray)),
                        EmberMixerTests.Ctx(1, EmberMixerTests.Ber(&H31, EmberMixerTests.Ctx(2, EmberMixerTests.Bool(True))))))
                    Await stream.WriteAsync(frame, 0, frame.Length)
                Next
                Assert.True(Await WaitForAsync(Function() channelPlayer.State.Status = PlayerStatus.ePlaying))
                ' The favourite plays on Players(2) because Players(1) is taken by the channel.
                Assert.True(Await WaitForAsync(Function() engine.MediaPlayers.Players(2).State.Status = PlayerStatus.ePlaying))
                Assert.Equal(12, engine.MediaPlayers.Players(2).State.MediaItem.MediaId)
            End Using
        End Using
        listener.Stop()
    End Function
    <Fact>
    Public Async Function DrAirLiteWithoutItsNativeLibraryFailsToConnectAndStaysDisconnected() As Task
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        ' The test expects connecting this mixer to fail in this environment.
        Dim mixer As New DRAirLite.DRAirLiteMixer(engine, New HardwareManager, New FavouritesModel(Nothing, Nothing)) With {.ConnectionSettings = "{""MixerType"":1}"}
        ' The failure comes back as a False Result rather than as an exception.
        Dim result = Await mixer.StartConnectionAsync(False)
        Assert.False(result.Result)
        ' IsConnected stays False after the failed start.
        Assert.False(mixer.IsConnected)
    End Function
End Class
