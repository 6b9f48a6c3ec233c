Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports PlayerStatus = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.StatusEnum

''' <summary>The consoles the playout follows, each against a listener on this machine.</summary>
Public Class MixerTests
    Private Shared Async Function CreateEngineAsync() As Task(Of MediaEngine)
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        Return engine
    End Function

    Private Shared Async Function WaitForAsync(condition As Func(Of Boolean)) As Task(Of Boolean)
        Dim until = DateTime.UtcNow.AddSeconds(10)
        While Not condition() AndAlso DateTime.UtcNow < until
            Await Task.Delay(20)
        End While
        Return condition()
    End Function

    ''' <summary>Reads lines from the console's side of the link until one satisfies found.</summary>
    Private Shared Async Function ReadUntilAsync(reader As StreamReader, found As Func(Of String, Boolean)) As Task(Of List(Of String))
        Dim lines As New List(Of String)
        Do
            Dim reading = reader.ReadLineAsync()
            If Await Task.WhenAny(reading, Task.Delay(10000)) IsNot reading OrElse reading.Result Is Nothing Then Return lines
            Dim line = reading.Result
            lines.Add(line)
            If found(line) Then Return lines
        Loop
    End Function

    <Fact>
    Public Async Function AxiaGpoOpensAndClosesTheFaderOfAPlayerAndLampsFollow() As Task
        Dim engine = Await CreateEngineAsync()
        Dim player = engine.MediaPlayers.Players(2)
        Await player.CueItemAsync(New MediaItem With {.MediaId = 7, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        Dim listener As New TcpListener(IPAddress.Loopback, 93)
        listener.Start()
        Dim mixer As New AxiaMixer(engine, New HardwareManager) With {.ConnectionSettings = "127.0.0.1"}
        Try
            mixer.Initialise()
            Assert.True((Await mixer.StartConnectionAsync(False)).Result)
            Using console = Await listener.AcceptTcpClientAsync()
                Dim reader As New StreamReader(console.GetStream)
                Dim writer As New StreamWriter(console.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
                Assert.Contains("LOGIN", Await ReadUntilAsync(reader, Function(l) l = "LOGIN"))
                Await writer.WriteLineAsync("VER LWRP:1.4")
                Await writer.WriteLineAsync("GPO 2 HHHLH")

                Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePlaying))
                Assert.Equal("LWRP:1.4", mixer.MixerFWVersion)

                Await writer.WriteLineAsync("GPO 2 HHHHL")
                Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePaused))
                Assert.Contains("GPI 2 LHxxL", Await ReadUntilAsync(reader, Function(l) l = "GPI 2 LHxxL"))
            End Using
        Finally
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

        For Each reply In {"SER:0042", "UID:A1B2", "VER:3.11", ""}
            mixer.MessageFromMixer(reply)
        Next
        Assert.Equal({"0042", "A1B2", "3.11"}, {mixer.MixerSerialNumber, mixer.MixerUID, mixer.MixerFWVersion})

        ' Channel 5 is the first player channel; its button plays the cued item, then pauses it.
        mixer.MessageFromMixer("#15")
        Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePlaying))
        mixer.MessageFromMixer("#15")
        Assert.True(Await WaitForAsync(Function() player.State.Status = PlayerStatus.ePaused))
        ' A fader opened on the console doesn't start this console's players; mic live follows #6.
        mixer.MessageFromMixer("#25")
        mixer.MessageFromMixer("#62")
        Assert.Equal(PlayerStatus.ePaused, player.State.Status)
        Assert.True(mixer.MicLiveActive)
    End Function
End Class
