Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports NAudio.Midi

''' <summary>Hardware lines that show a player's status, and a MIDI fader that sets its volume.</summary>
Public Class HardwareTests
    ''' <summary>
    ''' Shared setup: an engine with its standard players, so that Players(1) exists.
    ''' </summary>
    Private Shared Async Function CreateEngineAsync() As Task(Of MediaEngine)
        Dim engine As New MediaEngine With {.Settings = New MediaEngineSettings}
        Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.eStandard, True)
        Return engine
    End Function

    <Fact>
    Public Async Function PlayerStatusLinesFollowThePlayerAndReadBackTheirState() As Task
        Dim engine = Await CreateEngineAsync()
        ' The manager gets the engine so that its PlayerStatus lines can follow the players.
        Dim manager As New HardwareManager With {.MediaEngine = engine}
        ' Three distinct line addresses: player 1's status line, its PFL line and an on-air
        ' control line.
        Dim status As New HardwareManagerBase.LineAddress(1, 5), pfl As New HardwareManagerBase.LineAddress(1, 6), oacEnable As New HardwareManagerBase.LineAddress(1, 7)
        Await manager.StartHardwareManagerAsync(New Dictionary(Of Integer, HardwareManagerBase.DeviceConnectionInfo) From {
            {0, New HardwareManagerBase.DeviceConnectionInfo With {.DeviceConnection = New HardwareManagerBase.DeviceConnectionSettings With {.ServerAddress = "127.0.0.1", .DeviceReference = 1}}}},
            {New HardwareManagerBase.LineAssignment With {.Address = status, .Assignment = New PlayerStatus(PlayerStatus.DisplayEnum.Status, 1)},
             New HardwareManagerBase.LineAssignment With {.Address = pfl, .Assignment = New PlayerStatus(PlayerStatus.DisplayEnum.Pfl, 1)},
             New HardwareManagerBase.LineAssignment With {.Address = oacEnable, .Assignment = New OACControl(OACControl.ActionEnum.Enable)}}, "test", True)
        Dim player = engine.MediaPlayers.Players(1)
        ' The program's line handlers take each LineEvent as a key press: the status lines it sets raise none.
        Dim lineEvents As New List(Of HardwareManagerBase.LineAssignment)
        AddHandler manager.LineEvent, Sub(sender, line, e) lineEvents.Add(line)

        ' Playing an item turns the status line On.
        Await player.PlayItemAsync(New MediaItem With {.MediaId = 2, .Duration = TimeSpan.FromMinutes(1)}, Nothing)
        ' Preview mode turns the PFL line On.
        player.PreviewMode = True
        ' The status line is compared through ToString, and the PFL line against the enum.
        Assert.Equal("On", (Await manager.GetHardwareLineStateAsync(status)).ToString)
        Assert.Equal(HardwareLineStateEnum.On, Await manager.GetHardwareLineStateAsync(pfl))

        ' Closing the player turns the status line Off.
        Await player.CloseAsync()
        Assert.Equal("Off", (Await manager.GetHardwareLineStateAsync(status)).ToString)
        ' Lines that the manager sets from player status raise no LineEvent.
        Assert.Empty(lineEvents)

        ' An OACControl line switched on reads On, as the on-air control's Enable rule reads it, and is of
        ' the type the station's key handler acts on.
        Assert.True(Await manager.SetHardwareLineAsync(oacEnable, HardwareLineStateEnum.On, TimeSpan.Zero))
        Assert.Equal(HardwareLineStateEnum.On, lineEvents.Single.State)
        ' The event's assignment type is OnAirControl.
        Assert.Equal(HardwareManagerBase.LineAssignmentTypeEnum.OnAirControl, lineEvents.Single.Assignment.AssignmentType)
    End Function

    <Fact>
    Public Async Function AMidiFaderSetsThePlayersVolumeOnItsScale() As Task
        Dim engine = Await CreateEngineAsync()
        Dim player = engine.MediaPlayers.Players(1)
        ' A channel driving player 1 with the XTouch device type; its first argument is Nothing.
        Dim channel As New GaldeLio.MyriadPlayout6.Midi.MidiDeviceChannel(Nothing, 1, player, GaldeLio.MyriadPlayoutCore6.PlayoutSettingsCore.ConnectionSettings.MidiControllerDeviceTypeEnum.XTouch)

        ' 8192 is the middle of the 14-bit pitch-wheel range of 0 to 16383. It sets CurrentVolume
        ' to 50 and OutputVolume to 0.5.
        channel.FaderPositionChanged(New PitchWheelChangeEvent(0, 1, 8192))
        Assert.Equal(50.0F, player.CurrentVolume)
        Assert.Equal(0.5F, player.OutputVolume)
    End Function
End Class
