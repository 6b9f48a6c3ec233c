Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports PlayerStatus = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.StatusEnum

''' <summary>The consoles the playout follows, each against a listener on this machine.</summary>
Public Class MixerTests
    ''' <summary>
    ''' Four players unless asked otherwise; the Axia test asks for sixteen so that a player 16
    ''' exists for the console's channel 16.
    ''' </summary>
    Private Shared Async Function CreateEngineAsync(Optional numberPlayers As Integer = 4) As Task(Of MediaEngine)
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings With {.NumberPlayers = numberPlayers}}
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        Return engine
    End Function

    ''' <summary>Reads lines from the console's side of the link until one satisfies found.</summary>
    Private Shared Async Function ReadUntilAsync(reader As StreamReader, found As Func(Of String, Boolean)) As Task(Of List(Of String))
        Dim lines As New List(Of String)
        Do
            Dim reading = reader.ReadLineAsync()
            ' The read races a 10-second delay. On timeout, or when ReadLineAsync gives Nothing at
            ' end of stream, the lines read so far are returned, so the caller's Assert.Contains
            ' fails instead of the test hanging.
            If Await Task.WhenAny(reading, Task.Delay(10000)) IsNot reading OrElse reading.Result Is Nothing Then Return lines
            Dim line = reading.Result
            lines.Add(line)
            ' Reading stops at the first matching line, but the earlier lines are kept as well, so
            ' callers check the result with Assert.Contains.
            If found(line) Then Return lines
        Loop
    End Function

    <Fact>
    Public Async Function AxiaGpoOpensAndClosesTheFaderOfAPlayerAndLampsFollow() As Task
        Dim engine = Await CreateEngineAsync(16)
        Dim player = engine.MediaPlayers.Players(2)
        ' The cued item gives the console's GPO lines something to play and pause.
        Await player.CueItemAsync(New MediaItem With {.MediaId = 7, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        ' ConnectionSettings names only the host, so the listener waits on the fixed port 93 and
        ' the mixer is expected to dial that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 93)
        listener.Start()
        Dim mixer As New AxiaMixer(engine, New HardwareManager) With {.ConnectionSettings = "127.0.0.1"}
        Try
            mixer.Initialise()
            ' StartConnectionAsync returns a result object whose Result flag tells whether the
            ' link came up.
            Assert.True((Await mixer.StartConnectionAsync(False)).Result)
            Using console = Await listener.AcceptTcpClientAsync()
                Dim reader As New StreamReader(console.GetStream)
                Dim writer As New StreamWriter(console.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
                ' The playout opens the session with LOGIN, and nothing is sent from the console
                ' side until that line arrives.
                Assert.Contains("LOGIN", Await ReadUntilAsync(reader, Function(l) l = "LOGIN"))
                ' The version line's text after "VER " becomes MixerFWVersion, which is checked
                ' once the player is playing.
                Await writer.WriteLineAsync("VER LWRP:1.4")
                ' This GPO line and the next one name console channel 2 and differ only in their
                ' last two pin characters; the test expects the first to play player 2 and the
                ' second to pause it.
                Await writer.WriteLineAsync("GPO 2 HHHLH")

                Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePlaying))
                Assert.Equal("LWRP:1.4", mixer.MixerFWVersion)

                Await writer.WriteLineAsync("GPO 2 HHHHL")
                Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePaused))
                ' The playout reports the pause back to the console as a GPI line on the same
                ' channel number.
                Assert.Contains("GPI 2 HLxxL", Await ReadUntilAsync(reader, Function(l) l = "GPI 2 HLxxL"))

                ' A preview the program asks for lights the pre-fade lamp; the console's PFL reads back.
                player.PreviewMode = True
                ' Preview produces a GPI line that marks only the third pin, the same position the
                ' console's PFL GPO below sets low.
                Assert.Contains("GPI 2 xxLxx", Await ReadUntilAsync(reader, Function(l) l = "GPI 2 xxLxx"))
                Await writer.WriteLineAsync("GPO 2 HHLHH")
                ' PFL is polled because the console's GPO line is handled asynchronously after the
                ' write.
                Assert.True(Await WaitForAsync(Function() mixer.ReadMyriadChannelPFL(2).Result))

                ' The sixteenth player has its own channel on a sixteen-channel console.
                engine.MediaPlayers.Players(16).PreviewMode = True
                Assert.Contains("GPI 16 xxLxx", Await ReadUntilAsync(reader, Function(l) l = "GPI 16 xxLxx"))
            End Using
        Finally
            ' Stopping in Finally releases the connection and the port even when an assertion
            ' fails.
            mixer.StopConnectionAsync().Wait()
            listener.Stop()
        End Try
    End Function

    <Fact>
    Public Async Function SrmIdentityRepliesAndChannelButtonsStartAndStopItsPlayer() As Task
        Dim engine = Await CreateEngineAsync()
        Dim player = engine.MediaPlayers.Players(1)
        Await player.CueItemAsync(New MediaItem With {.MediaId = 3, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        Dim mixer As New SRMMixer(engine, New HardwareManager)
        mixer.Initialise()

        ' A one-character line, as line noise gives, is passed over.
        For Each reply In {"SER:0042", "UID:A1B2", "VER:3.11", "", "!"}
            ' Each reply is a prefix, a colon and a value, and the value is stored. The empty line
            ' and the single "!" change nothing.
            mixer.MessageFromMixer(reply)
        Next
        Assert.Equal({"0042", "A1B2", "3.11"}, {mixer.MixerSerialNumber, mixer.MixerUID, mixer.MixerFWVersion})

        ' Channel 5 is the first player channel; its button plays the cued item, then pauses it.
        mixer.MessageFromMixer("#15")
        ' The first "#15" starts the cued item. The status is polled because playback starts
        ' asynchronously.
        Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePlaying))
        ' Sending the same message again toggles the player to paused; it does not restart the
        ' item.
        mixer.MessageFromMixer("#15")
        Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePaused))
        ' A fader opened on the console doesn't start this console's players; mic live follows #6.
        mixer.MessageFromMixer("#25")
        mixer.MessageFromMixer("#62")
        ' This is checked directly because "#25" is expected to leave the player untouched.
        Assert.Equal(PlayerStatus.ePaused, player.State.Status)
        Assert.True(mixer.MicLiveActive)
    End Function

    <Fact>
    Public Async Function AeqFaderPacketsStartAndStopThePlayerOfTheirChannel() As Task
        Dim engine = Await CreateEngineAsync()
        Dim player = engine.MediaPlayers.Players(1)
        Await player.CueItemAsync(New MediaItem With {.MediaId = 6, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        Dim mixer As New AEQMixer(engine, New HardwareManager, Nothing)
        ' Fader start is forced on before Initialise, because the fader packets below are expected
        ' to drive the player.
        mixer.Behaviour.ForceUseFaderStart = True
        mixer.Initialise()
        ' Each test packet ends with the checksum the mixer itself computes over the bytes before
        ' it, so the test needs no copy of the checksum rule.
        Dim packet = Function(bytes As Byte()) bytes.Concat({mixer.GetChecksum(bytes)}).ToArray

        ' Fader 4 is the first player channel.
        mixer.ProcessBytes(packet({CByte(AscW("F"c)), 4, 1}))
        ' The 'F' packet for fader 4 sent above is expected to start player 1.
        Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePlaying))
        ' A labelled fader's packet whose checksum comes in a later read.
        Dim closed = packet({CByte(AscW("C"c))}.Concat(Text.Encoding.ASCII.GetBytes("Myr 1")).Concat({CByte(0), CByte(0)}).ToArray)
        ' Every byte but the checksum goes in first, so the mixer has to hold the incomplete
        ' packet until the next call.
        mixer.ProcessBytes(closed.Take(closed.Length - 1).ToArray)
        ' The lone checksum byte completes the buffered packet.
        mixer.ProcessBytes(closed.Skip(closed.Length - 1).ToArray)
        Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePaused))
    End Function

    ''' <summary>A CSCP frame as a console sends it: SOH, length, size, command and data, checksum.</summary>
    Private Shared Function CscpFrame(ParamArray commandAndData() As Byte) As Byte()
        ' The checksum is the two's complement of the byte sum, so the command and data bytes plus
        ' the checksum add up to zero modulo 256. For &H80,1,0,6,1 the sum is 136 and the checksum
        ' is 120.
        Dim checksum = CByte((-commandAndData.Sum(Function(b) CInt(b))) And &HFF)
        ' The frame starts with &HF1, then the count of command and data bytes (5 for an on/off
        ' frame, 6 for a level frame), then a zero byte.
        Return {CByte(&HF1), CByte(commandAndData.Length), CByte(0)}.Concat(commandAndData).Concat({checksum}).ToArray
    End Function

    ''' <summary>Reads the next CSCP frame's command and data from the playout.</summary>
    Private Shared Async Function ReadCscpFrameAsync(stream As NetworkStream) As Task(Of Byte())
        Dim one(0) As Byte
        ' Bytes before the &HF1 marker are skipped, so the reader lines itself up on the start of
        ' the next frame.
        Do
            Await stream.ReadAsync(one, 0, 1)
        Loop Until one(0) = &HF1
        Dim header(1) As Byte
        ' The two header bytes are the command-and-data count, then the byte that CscpFrame writes
        ' as zero.
        Await stream.ReadAsync(header, 0, 2)
        ' A VB array is sized by its upper bound, so body holds count + 1 bytes: the command, the
        ' data and the trailing checksum.
        Dim body(header(0)) As Byte
        Dim offset = 0
        ' ReadAsync can return fewer bytes than requested, so reading continues until the body is
        ' full.
        While offset < body.Length
            offset += Await stream.ReadAsync(body, offset, body.Length - offset)
        End While
        ' The checksum byte is dropped without being checked; callers compare only the command and
        ' data.
        Return body.Take(header(0)).ToArray
    End Function

    <Fact>
    Public Async Function CalrecFaderLevelWithChannelOnStartsThePlayerAndWritesReachTheConsole() As Task
        Dim engine = Await CreateEngineAsync()
        Dim player = engine.MediaPlayers.Players(1)
        Await player.CueItemAsync(New MediaItem With {.MediaId = 9, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        ' Port 0 lets the system pick a free port, which is read back and passed to the mixer in
        ' its JSON settings.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' The settings give one mic channel with identifier "0" and one Myriad channel with
        ' identifier "6", which serves as player 1's fader.
        Dim mixer As New Mixers.Calrec.CalrecMixer(engine, New HardwareManager) With {
            .ConnectionSettings = $"{{""Host"":""127.0.0.1"",""Port"":{port},""MicChannelIdentifiers"":[{{""Identifier"":""0""}}],""MyriadChannelIdentifiers"":[{{""Identifier"":""6""}}]}}"}
        mixer.Behaviour.ForceUseFaderStart = True
        Try
            mixer.Initialise()
            Assert.True((Await mixer.StartConnectionAsync(False)).Result)
            Using console = Await listener.AcceptTcpClientAsync()
                Dim stream = console.GetStream
                ' On its first connection the playout switches its player channel (fader 6) off.
                Dim frame As Byte()
                ' Other frames can come first, so frames are read until the exact off frame for
                ' fader 6 appears.
                Do
                    frame = Await ReadCscpFrameAsync(stream)
                Loop Until frame.SequenceEqual(New Byte() {&H80, 1, 0, 6, 0})

                ' First comes an on frame (second byte 1, last byte 1), then a level frame (second
                ' byte 0, then two level bytes). With the channel on and the fader up, the player
                ' starts.
                For Each sent In {CscpFrame(&H80, 1, 0, 6, 1), CscpFrame(&H80, 0, 0, 6, 2, 0)}
                    Await stream.WriteAsync(sent, 0, sent.Length)
                Next
                Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePlaying))
                ' A level frame with both level bytes zero closes the fader, and the player
                ' pauses.
                Dim closed = CscpFrame(&H80, 0, 0, 6, 0, 0)
                Await stream.WriteAsync(closed, 0, closed.Length)
                Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePaused))
                ' The fader raised while the channel is off, then the channel switched on, starts it too.
                For Each sent In {CscpFrame(&H80, 1, 0, 6, 0), CscpFrame(&H80, 0, 0, 6, 2, 0), CscpFrame(&H80, 1, 0, 6, 1)}
                    Await stream.WriteAsync(sent, 0, sent.Length)
                Next
                Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePlaying))

                ' Switching player 1's channel on succeeds and sends an on frame for fader 6 to
                ' the console.
                Assert.True((Await mixer.WriteMyriadChannelOnOffAsync(1, True)).Result)
                Do
                    frame = Await ReadCscpFrameAsync(stream)
                Loop Until frame(0) = &H80
                Assert.Equal(New Byte() {&H80, 1, 0, 6, 1}, frame)
                ' Only one Myriad channel identifier is configured, and the write for player 2 is
                ' expected to report False.
                Assert.False((Await mixer.WriteMyriadChannelOnOffAsync(2, True)).Result)
            End Using
        Finally
            mixer.StopConnectionAsync().Wait()
            listener.Stop()
        End Try
    End Function

    <Fact>
    Public Async Function CalrecWithoutMicsAndABlankFirstFaderFollowsPlayerTwoAgainAfterAStopAndASecondStart() As Task
        Dim engine = Await CreateEngineAsync()
        Dim player = engine.MediaPlayers.Players(2)
        Await player.CueItemAsync(New MediaItem With {.MediaId = 10, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim mixer As New Mixers.Calrec.CalrecMixer(engine, New HardwareManager) With {
            .ConnectionSettings = $"{{""Host"":""127.0.0.1"",""Port"":{port},""MicChannelIdentifiers"":[],""MyriadChannelIdentifiers"":[{{""Identifier"":""""}},{{""Identifier"":""6""}}]}}"}
        mixer.Behaviour.ForceUseFaderStart = True
        Try
            mixer.Initialise()
            ' Each connection: the fader is raised before its on state is known, then switched on.
            For Each level As Byte In {2, 5}
                Assert.True((Await mixer.StartConnectionAsync(False)).Result)
                Using console = Await listener.AcceptTcpClientAsync()
                    ' Here the level arrives before the on state, the reverse of the order in the
                    ' first Calrec test.
                    For Each sent In {CscpFrame(&H80, 0, 0, 6, 0, level), CscpFrame(&H80, 1, 0, 6, 1)}
                        Await console.GetStream.WriteAsync(sent, 0, sent.Length)
                    Next
                    Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePlaying))
                    ' The level byte sent last is read back as player 2's fader position, for
                    ' example 5 in the second pass.
                    Assert.Equal(CDbl(level), mixer.ReadMyriadChannelFaderPosition(2).Result)
                End Using
                ' The connection is stopped and then the player is paused, so the second pass
                ' begins with a paused player and its playing check needs a new start.
                Await mixer.StopConnectionAsync()
                Await player.PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eUser)
            Next
        Finally
            mixer.StopConnectionAsync().Wait()
            listener.Stop()
        End Try
    End Function

    <Fact>
    Public Async Function WheatstoneLampsShowEachPlayAndPauseOfThePlayer() As Task
        Dim engine = Await CreateEngineAsync()
        Dim player = engine.MediaPlayers.Players(1)
        Await player.CueItemAsync(New MediaItem With {.MediaId = 8, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim mixer As New Mixers.Wheatstone.WheatstoneMixer(engine, New HardwareManager) With {
            .ConnectionSettings = $"{{""Host"":""127.0.0.1"",""Port"":{port},""SlioChannels"":[{{""PlayerNumber"":1,""onss"":11,""ofss"":12}}]}}"}
        Try
            mixer.Initialise()
            Assert.True((Await mixer.StartConnectionAsync(False)).Result)
            Using console = Await listener.AcceptTcpClientAsync()
                ' The console keeps each SLIO's level. Under Mono the mixer's reader of replies (which names
                ' the WPF application) doesn't load, so its two requests on connecting each wait out their
                ' 5 seconds before the starting lamps go out.
                Dim levels As New Concurrent.ConcurrentDictionary(Of Integer, Integer)
                Dim stream = console.GetStream
                ' The background reader finds every "<SLIO:n|LVL:m>" in each chunk it receives and
                ' keeps the latest level for each SLIO, until the stream closes.
                Dim reading = Task.Run(Async Function()
                                           Dim buffer(4095) As Byte
                                           Dim count = Await stream.ReadAsync(buffer, 0, buffer.Length)
                                           While count > 0
                                               For Each slio As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(Text.Encoding.ASCII.GetString(buffer, 0, count), "<SLIO:(\d+)\|LVL:(\d+)>")
                                                   levels(CInt(slio.Groups(1).Value)) = CInt(slio.Groups(2).Value)
                                               Next
                                               count = Await stream.ReadAsync(buffer, 0, buffer.Length)
                                           End While
                                       End Function)
                ' The lamp state is the level of SLIO 11 followed by that of SLIO 12. GetOrAdd
                ' stores -1 for a SLIO not yet reported, so "01" or "10" can appear only after
                ' both SLIOs have been seen.
                Dim lamps = Function() $"{levels.GetOrAdd(11, -1)}{levels.GetOrAdd(12, -1)}"
                ' Ten seconds covers the two 5-second waits on connecting before the starting
                ' lamps settle.
                Await Task.Delay(TimeSpan.FromSeconds(10))
                ' "01" is the lamp state the test expects while the player is not playing; "10" is
                ' the state while it plays.
                Assert.True(Await WaitForAsync(Function() lamps() = "01"))

                ' Six rounds check that each play and each pause moves the lamps, not only the
                ' first.
                For play = 1 To 6
                    Assert.True(Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eUser))
                    ' A fixed 200 ms wait followed by an exact check requires the lamps to switch
                    ' within that time after a play.
                    Await Task.Delay(200)
                    Assert.Equal("10", lamps())
                    Await player.PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eUser)
                    Assert.True(Await WaitForAsync(Function() lamps() = "01"))
                Next

                ' With fader start, the console's stop key (its SLIO event closes the fader) pauses the player
                ' after the program's play and after the console's start key, and the lamps follow.
                mixer.Behaviour.ForceUseFaderStart = True
                Assert.True(Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eUser))
                Assert.True(Await WaitForAsync(Function() lamps() = "10"))
                For Each consoleStart In {False, True}
                    ' The first pass relies on the program's play above. The second pass opens the
                    ' fader from the console side before closing it.
                    If consoleStart Then mixer.FaderOpened(0, True, True)
                    Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePlaying AndAlso lamps() = "10"))
                    ' Closing the fader is expected to pause the player under fader start,
                    ' whichever way the play began.
                    mixer.FaderClosed(0, True, False)
                    Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePaused AndAlso lamps() = "01"))
                Next
            End Using
        Finally
            mixer.StopConnectionAsync().Wait()
            listener.Stop()
        End Try
    End Function
End Class
