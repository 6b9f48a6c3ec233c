Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports PlayerStatus = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.StatusEnum

''' <summary>The DHD and DR Auron consoles over Ember+ (S101 on TCP), against a provider on this machine.</summary>
Public Class EmberMixerTests
    ''' <summary>
    ''' Encodes one BER element: the tag byte, then the length of all content parts joined, then
    ''' that content.
    ''' </summary>
    Friend Shared Function Ber(tag As Integer, ParamArray content()() As Byte) As Byte()
        Dim body = content.SelectMany(Function(c) c).ToArray
        ' A length under 128 takes the one-byte short form. A longer one takes &H82 and two
        ' big-endian bytes, so 300 becomes 82 01 2C. Bodies of 65536 bytes or more do not fit this
        ' form.
        Dim length = If(body.Length < 128, {CByte(body.Length)}, {CByte(&H82), CByte(body.Length >> 8), CByte(body.Length And &HFF)})
        Return {CByte(tag)}.Concat(length).Concat(body).ToArray
    End Function

    Friend Shared Function Int(value As Long) As Byte()
        ' Gives big-endian two's complement with redundant leading sign bytes dropped. For -16000
        ' the bytes FF..FF C1 80 shrink to C1 80.
        Dim bytes = BitConverter.GetBytes(value).Reverse.SkipWhile(Function(b) b = If(value < 0, &HFF, 0)).ToList
        ' A sign byte is put back when nothing is left or when the top bit no longer shows the
        ' sign. So 0 becomes 00 and 128 becomes 00 80, while C1 80 for -16000 already reads
        ' negative.
        If bytes.Count = 0 OrElse ((bytes(0) And &H80) <> 0) <> (value < 0) Then bytes.Insert(0, If(value < 0, CByte(&HFF), CByte(0)))
        Return Ber(2, bytes.ToArray)
    End Function

    Friend Shared Function Ctx(number As Integer, ParamArray content()() As Byte) As Byte()
        ' Builds a context-specific constructed tag. ORing the number into &HA0 fits only numbers
        ' 0 to 31 into the single tag byte.
        Return Ber(&HA0 Or number, content)
    End Function

    Friend Shared Function Node(number As Integer, identifier As String, ParamArray children()() As Byte) As Byte()
        ' The number goes under context 0, and the identifier as a UTF-8 string inside context 0
        ' of the contents set under context 1. Each child is wrapped in context 0 inside the
        ' children collection under context 2.
        Return Ber(&H63, Ctx(0, Int(number)), Ctx(1, Ber(&H31, Ctx(0, Ber(12, Encoding.UTF8.GetBytes(identifier))))),
                   Ctx(2, Ber(&H64, children.Select(Function(c) Ctx(0, c)).ToArray)))
    End Function

    Friend Shared Function Parameter(number As Integer, identifier As String, value As Byte()) As Byte()
        ' Same layout as Node, except that the contents set also carries the value under context 2
        ' and there are no children.
        Return Ber(&H61, Ctx(0, Int(number)), Ctx(1, Ber(&H31, Ctx(0, Ber(12, Encoding.UTF8.GetBytes(identifier))), Ctx(2, value))))
    End Function

    Friend Shared Function Bool(value As Boolean) As Byte()
        ' A BER boolean with one content byte: FF for True and 00 for False.
        Return Ber(1, {If(value, CByte(&HFF), CByte(0))})
    End Function

    ''' <summary>A Glow message in one S101 frame (escaped, with its CRC-CCITT).</summary>
    Friend Shared Function Frame(ParamArray elements()() As Byte) As Byte()
        ' The fixed S101 header bytes come first, then the Glow root with each element under
        ' context 0. The CRC below covers both.
        Dim message = New Byte() {0, &HE, 0, 1, &HC0, 1, 2, &H28, 2}.Concat(Ber(&H60, Ber(&H6B, elements.Select(Function(e) Ctx(0, e)).ToArray))).ToList
        ' Reflected CRC-CCITT: start at FFFF, shift right bit by bit with polynomial &H8408, and
        ' complement at the end.
        Dim crc = &HFFFF
        For Each b In message
            crc = crc Xor b
            For bit = 1 To 8
                crc = If((crc And 1) <> 0, (crc >> 1) Xor &H8408, crc >> 1)
            Next
        Next
        crc = (Not crc) And &HFFFF
        ' The CRC is appended low byte first and before escaping, so its bytes are escaped too
        ' when they are F8 or above.
        message.AddRange({CByte(crc And &HFF), CByte(crc >> 8)})
        ' FE opens the frame and FF closes it. Any byte from F8 up inside is sent as FD followed
        ' by the byte XOR 20, so FE becomes FD DE, and FF never appears inside a frame.
        Return {CByte(&HFE)}.Concat(message.SelectMany(Function(b) If(b >= &HF8, {CByte(&HFD), CByte(b Xor &H20)}, {b}))).Concat({CByte(&HFF)}).ToArray
    End Function

    ''' <summary>
    ''' Only the value goes into the contents, under context 2, the way a console reports a change
    ''' to one parameter.
    ''' </summary>
    Private Shared Function ChannelOn(value As Boolean) As Byte()
        ' The qualified parameter Device/Channels/1/Channel_ON (path 1.1.1.2).
        Return Frame(Ber(&H69, Ctx(0, Ber(13, {1, 1, 1, 2})), Ctx(1, Ber(&H31, Ctx(2, Bool(value))))))
    End Function

    ''' <summary>A parameter the console lets the playout write (access ReadWrite).</summary>
    Private Shared Function Writable(number As Integer, identifier As String, value As Byte()) As Byte()
        ' Differs from Parameter only by the Int(3) under context 5 of the contents, which is the
        ' access the summary describes.
        Return Ber(&H61, Ctx(0, Int(number)), Ctx(1, Ber(&H31, Ctx(0, Ber(12, Encoding.UTF8.GetBytes(identifier))), Ctx(2, value), Ctx(5, Int(3)))))
    End Function

    ''' <summary>Gives the mixer the consumer it reads its channels from, as its StartConnectionAsync does.</summary>
    Private Shared Sub JoinConsumer(mixer As Object, field As String, consumer As Object)
        ' The field is private, so it is set by name. If it were renamed, GetField would return
        ' Nothing and SetValue would throw.
        mixer.GetType.GetField(field, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(mixer, consumer)
    End Sub

    ''' <summary>Waits for the playout's S101 request and answers it with the console's Glow tree.</summary>
    Private Shared Async Function AnswerTreeAsync(stream As NetworkStream, tree As Byte()) As Task
        ' Reads one byte at a time until FF, which can only close a frame because escaping keeps
        ' it out of the body. So the tree goes out only after the consumer's whole request has
        ' arrived.
        Dim request(0) As Byte
        Do
            Await stream.ReadAsync(request, 0, 1)
        Loop Until request(0) = &HFF
        Await stream.WriteAsync(tree, 0, tree.Length)
    End Function

    ''' <summary>
    ''' DHDMixer.StartConnectionAsync holds a WPF progress window, so under Mono the test joins the
    ''' console's channel as that method does: its Ember+ tree read by the consumer, then its Myriad channel.
    ''' </summary>
    <Fact>
    Public Async Function DhdChannelOnStartsAndStopsThePlayerOfItsChannel() As Task
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        ' Creates the standard players so that Players(1) exists for the mixer's channel to drive.
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        Dim player = engine.MediaPlayers.Players(1)
        ' A one-minute item gives the channel something to start and pause without reaching its
        ' end during the test.
        Await player.CueItemAsync(New MediaItem With {.MediaId = 4, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        ' Port 0 lets the system pick a free port, which is read back when the client connects.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' No mic channels and one playout channel, whose identifier "1" matches the channel node
        ' in the tree sent below.
        Dim mixer As New Mixers.DHD.DHDMixer(engine, New HardwareManager) With {
            .ConnectionSettings = "{""MicChannelIdentifiers"":[],""MyriadChannelIdentifiers"":[{""Identifier"":""1""}]}"}
        ' Initialise runs before ChannelStates and FirstMyriadChannel are read.
        mixer.Initialise()
        Using client As New TcpClient
            Await client.ConnectAsync(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port)
            Dim clientStream = client.GetStream
            ' The S101 client reads and writes the client's TCP stream directly; the accepted
            ' socket is the console's end.
            Using ember As New Lawo.EmberPlusSharp.S101.S101Client(client, AddressOf clientStream.ReadAsync, AddressOf clientStream.WriteAsync),
                  console = Await listener.AcceptTcpClientAsync()
                ' The consumer starts before the tree is answered, because it sends the request
                ' that AnswerTreeAsync waits for.
                Dim reading = Lawo.EmberPlusSharp.Model.Consumer(Of Mixers.DHD.DHDDeviceRoot).CreateAsync(ember)
                Dim stream = console.GetStream
                Await AnswerTreeAsync(stream, Frame(Node(1, "Device", Node(1, "Channels", Node(1, "1",
                    Parameter(1, "Fader", Int(-16000)), Parameter(2, "Channel_ON", Bool(False)), Parameter(3, "PFL", Bool(False)))))))
                Dim consumer = Await reading
                Dim channel = consumer.Root.Device.Channels.Children.Single
                Assert.Equal("1", channel.Identifier)
                ' The -16000 fader value comes back unchanged through the two bytes Int gave it.
                Assert.Equal(-16000L, channel.Fader.Value)
                ' Wires the channel to the mixer's first playout channel and its state, as
                ' StartConnectionAsync does.
                channel.MixerInterface = mixer
                channel.MixerChannelNumber = mixer.FirstMyriadChannel
                channel.MixerChannelState = mixer.ChannelStates(channel.MixerChannelNumber)

                For Each isOn In {True, False}
                    Dim change = ChannelOn(isOn)
                    Await stream.WriteAsync(change, 0, change.Length)
                    ' Each change from the console must reach the player: on plays it and off
                    ' pauses it.
                    Assert.True(Await WaitForAsync(Function() player.State.Status = If(isOn, PlayerStatus.ePlaying, PlayerStatus.ePaused)))
                Next

                ' A program play switches the channel on, and its echo leaves the player playing.
                JoinConsumer(mixer, "_DHDDeviceConsumerRoot", consumer)
                Assert.True(Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eUser))
                ' A play started from the program side has switched Channel_ON to True by the time
                ' PlayAsync returns.
                Assert.True(channel.Channel_ON.Value)
                Assert.Equal(PlayerStatus.ePlaying, player.State.Status)
            End Using
        End Using
        listener.Stop()
    End Function

    ''' <summary>
    ''' The DR Auron's channels (module 1 a microphone, module 2 the first player) joined as its
    ''' StartConnectionAsync (which holds a WPF progress window) joins them.
    ''' </summary>
    <Fact>
    Public Async Function DrAuronMicStaysLiveAndItsPlayerChannelFollowsFaderStartAndProgramPlay() As Task
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        Dim player = engine.MediaPlayers.Players(1)
        Await player.CueItemAsync(New MediaItem With {.MediaId = 5, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Module "1" is the mic channel and module "2" the playout channel; no favourites model is
        ' passed.
        Dim mixer As New Mixers.DRAuron.DRAuronMixer(engine, New HardwareManager, Nothing) With {
            .ConnectionSettings = "{""MicChannelIdentifiers"":[{""Identifier"":""1""}],""MyriadChannelIdentifiers"":[{""Identifier"":""2""}]}"}
        mixer.Initialise()
        Using client As New TcpClient
            Await client.ConnectAsync(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port)
            Dim clientStream = client.GetStream
            Using ember As New Lawo.EmberPlusSharp.S101.S101Client(client, AddressOf clientStream.ReadAsync, AddressOf clientStream.WriteAsync),
                  console = Await listener.AcceptTcpClientAsync()
                Dim reading = Lawo.EmberPlusSharp.Model.Consumer(Of Mixers.DRAuron.DRAuronDeviceRoot).CreateAsync(ember)
                Dim stream = console.GetStream
                ' Two modules, each with name, level and a writable active parameter numbered 3,
                ' which matches the 1.1.n.3 paths set below.
                Await AnswerTreeAsync(stream, Frame(Node(1, "auron", Node(1, "modules",
                    Node(1, "1", Parameter(1, "name", Ber(12, Encoding.UTF8.GetBytes("Mic 1"))), Parameter(2, "level", Int(100)), Writable(3, "active", Bool(False))),
                    Node(2, "2", Parameter(1, "name", Ber(12, Encoding.UTF8.GetBytes("Player 1"))), Parameter(2, "level", Int(0)), Writable(3, "active", Bool(False)))))))
                Dim consumer = Await reading
                ' The console sends back each value the playout sets, as an Ember+ provider does.
                Dim echoing = Task.Run(Async Function()
                                           Dim buffer(4095) As Byte
                                           Dim count = Await stream.ReadAsync(buffer, 0, buffer.Length)
                                           While count > 0
                                               Await stream.WriteAsync(buffer, 0, count)
                                               count = Await stream.ReadAsync(buffer, 0, buffer.Length)
                                           End While
                                       End Function)
                ' Counts ActionEvent raises for the rest of the test. Interlocked is used because
                ' the handler can run on other threads.
                Dim actions = 0
                AddHandler engine.ActionEvent, Sub() Threading.Interlocked.Increment(actions)
                JoinConsumer(mixer, "_DRAuronConsumerRoot", consumer)
                Dim modules = consumer.Root.Auron.Channels.Children
                For Each channel In modules
                    ' Only module "1" is flagged as a mic, matching MicChannelIdentifiers.
                    channel.IsMicChannel = channel.Identifier = "1"
                    channel.MixerInterface = mixer
                    ' Mic channels take the mixer's first mic channel number, and the others take
                    ' its first playout channel number.
                    channel.MixerChannelNumber = If(channel.IsMicChannel, mixer.FirstMicChannel, mixer.FirstMyriadChannel)
                    channel.MixerChannelState = mixer.ChannelStates(channel.MixerChannelNumber)
                Next

                ' The module's active parameter, set on the console (path 1.1.n.3).
                Dim setActive = Async Function(moduleNumber As Byte, isOn As Boolean) As Task
                                    ' moduleNumber is the third path element, so 1 addresses the
                                    ' mic and 2 the player's module.
                                    Dim change = Frame(Ber(&H69, Ctx(0, Ber(13, {1, 1, moduleNumber, 3})), Ctx(1, Ber(&H31, Ctx(2, Bool(isOn))))))
                                    Await stream.WriteAsync(change, 0, change.Length)
                                End Function
                Await setActive(1, True)
                Assert.True(Await WaitForAsync(Function() mixer.MicLiveActive))
                ' The extra 100 ms checks that MicLiveActive stays set and was not set only
                ' briefly.
                Await Task.Delay(100)
                Assert.True(mixer.MicLiveActive)

                ' A console press and a program play after a pause each leave the player playing
                ' and its channel on, once the echoes of the playout's own writes are back.
                Dim playerChannel = modules.Single(Function(c) c.Identifier = "2")
                Await setActive(2, True)
                Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePlaying))
                ' 500 ms gives the echoes of the playout's own writes time to come back, and the
                ' player must still be playing afterwards.
                Await Task.Delay(500)
                Assert.Equal(PlayerStatus.ePlaying, player.State.Status)
                ' The module's active value, as the consumer holds it, stays True.
                Assert.True(playerChannel.Active.Value)
                Await setActive(2, False)
                Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePaused))

                ' A play from the program after the console's pause.
                Assert.True(Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eUser))
                Await Task.Delay(500)
                Assert.True(playerChannel.Active.Value)
                Assert.Equal(PlayerStatus.ePlaying, player.State.Status)
                ' At least one action must be raised and no more than 40; a write-and-echo cycle
                ' that kept firing would pass that ceiling.
                Assert.InRange(actions, 1, 40)
            End Using
        End Using
        listener.Stop()
    End Function
End Class
