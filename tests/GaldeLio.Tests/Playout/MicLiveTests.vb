Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports FaderFlags = GaldeLio.MyriadPlayoutCore6.MixerInterface.ChannelState.FaderStateFlags

''' <summary>What a simple mixer tile follows: a console's microphone channels going live and dead.</summary>
Public Class MicLiveTests
    <Fact>
    Public Async Function OpeningAndClosingAMicFaderTellsTheTilesOfTheChannelAndOfMicLive() As Task
        ' The mixer is never connected, and the lists are checked straight after each
        ' MessageFromMixer call, so the test relies on the events being raised during that call.
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        Dim mixer As New SRMMixer(engine, New HardwareManager)
        mixer.Initialise()
        Dim channels As New List(Of String)
        Dim micLive As New List(Of Boolean)
        ' Each fader event is stored as "index:flag", so one string holds both the channel that
        ' changed and whether MicLiveActive was set on it.
        AddHandler mixer.ChannelFaderStateChangeEvent, Sub(s, e) channels.Add($"{e.ChannelIndex}:{e.ChannelState.FaderState.HasFlag(FaderFlags.MicLiveActive)}")
        AddHandler mixer.MicLiveActiveChangeEvent, Sub(s, e) micLive.Add(e.MicLiveActive)

        mixer.MessageFromMixer("#22")
        mixer.MessageFromMixer("#32")
        ' Channel 6 is a player channel, not a microphone.
        mixer.MessageFromMixer("#26")

        ' Traced: "#22" and "#32" both report zero-based index 1 (console channel 2), first with
        ' the mic-live flag and then without it. "#26" reports index 5 without it.
        Assert.Equal({"1:True", "1:False", "5:False"}, channels.ToArray)
        ' Only the two microphone changes raise MicLiveActiveChangeEvent; the player channel's
        ' message adds nothing here.
        Assert.Equal({True, False}, micLive.ToArray)
        Assert.False(mixer.MicLiveActive)
    End Function
End Class
