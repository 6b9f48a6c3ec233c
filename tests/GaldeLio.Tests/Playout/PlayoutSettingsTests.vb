Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayout6

Public Class PlayoutSettingsTests

    Private Shared Sub WithNewProfile(test As Action(Of String))
        ' The GUID in "N" format (hex digits with no hyphens) gives every run its own profile
        ' name, so runs don't share files.
        Dim profileName = "Test" & Guid.NewGuid.ToString("N")
        Try
            test(profileName)
        Finally
            ' The profile's folder is removed even when the test fails, so no files are left
            ' behind.
            Dim folder = Profiles.GetLocalProfileDirectory(profileName, "")
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ProfileXmlRoundTripKeepsMixerAndSmartInfoSettings()
        WithNewProfile(
            Sub(profileName)
                Dim saved As New PlayoutSettings(LocationInfo.SoftwareTypeEnum.Playout)
                ' Loading a profile that has no settings file yet still succeeds and leaves every
                ' setting at its default.
                Assert.True(saved.LoadProfile(profileName, True))
                ' Values are chosen against the defaults where the second test shows them
                ' (RestorePreviewOnFaderClose and RecuePreviewPlayersOnButtonPress default to
                ' True), so the round trip can't pass just by reading defaults back.
                With saved.Mixer
                    .MixerType = PlayoutSettings.MixerTypeEnum.DHD
                    .Connection = "mixer.local:2008"
                    .Settings = "channels=8"
                    .Behaviour.RestorePreviewOnFaderClose = False
                    .Behaviour.RecuePlayersOnButtonPress = True
                    .Behaviour.RecuePreviewPlayersOnButtonPress = False
                    .Behaviour.ForceUseFaderStart = True
                    .Behaviour.IgnoreMixerEventsInAutoFade = True
                End With
                saved.SmartInfo.DownloadItemInformation = False
                saved.SmartInfo.AlwaysLoadInformation = True
                saved.Startup.AutoOpenStation = PlayoutSettings.OpenOnStartupEnum.OpendDefinedStation
                saved.Startup.InitialStationId = 5
                saved.LastDatabase = "Myriad6"
                saved.Directory.RememberLastLoginName = False
                ' What the setup wizard writes: on-air control mode and automatic login.
                saved.OnAirControl.ControlMode = OnAirControl.ControlModeEnum.ScheduleTypeIndependant
                saved.Directory.AttemptAutoLoginOnStartup = True
                ' What the playout settings window writes: the stations opened in multi-station mode and the web service.
                saved.MultiStation.Stations.Add(New GaldeLio.MyriadPlayoutCore6.MultiStation.MultiStationSettings With {.StationId = 2, .MediaEngineMode = GaldeLio.MyriadPlayoutCore6.MultiStation.MediaEngineModeEnum.PerStation})
                saved.Connections.ServiceHostHttpPort = 9190
                saved.Connections.OpenApiReadKey = "read-key"
                saved.MediaEngineConnection.MediaEngineType = GaldeLio.MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.Remote
                ' The command processor's listeners, the MIDI devices and the hardware devices the settings windows write.
                saved.Connections.CmdProcessorTcpListenerEnabled = True
                saved.Connections.CmdProcessorTcpListenerPort = 7000
                ' The device name is stored in mixed case. It is looked up below in lower case.
                saved.Connections.KnownMidiDevices.Add("X-Touch")
                saved.Logging.LogGoPressesInDirectory = True
                saved.HardwareDeviceConnections.Add(1, New GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManagerBase.DeviceConnectionInfo With {
                    .DeviceConnection = New GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManagerBase.DeviceConnectionSettings With {.ServerAddress = "hw.local", .DeviceReference = 3}})
                saved.HardwareLineAssignments.Add(New GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManagerBase.LineAssignment With {
                    .Address = New GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManagerBase.LineAddress(1, 4),
                    .Assignment = New GaldeLio.MyriadPlayoutCore6.Hardware.PlayerControl(GaldeLio.MyriadPlayoutCore6.Hardware.PlayerControl.ActionEnum.Play, 2)})
                saved.MediaEngineConnection.RemoteEngineHostAddress = "enginehost:9181"
                ' The profile is saved twice, so the raw-file check at the end can show that the
                ' second save replaces the mixer element rather than adding another.
                Assert.True(saved.SaveProfile())
                Assert.True(saved.SaveProfile())

                ' A fresh instance reads the values back from the file, not from memory.
                Dim loaded As New PlayoutSettings(LocationInfo.SoftwareTypeEnum.Playout)
                Assert.True(loaded.LoadProfile(profileName, True))
                With loaded.Mixer
                    Assert.Equal(PlayoutSettings.MixerTypeEnum.DHD, .MixerType)
                    Assert.Equal("mixer.local:2008", .Connection)
                    Assert.Equal("channels=8", .Settings)
                    Assert.False(.Behaviour.RestorePreviewOnFaderClose)
                    Assert.True(.Behaviour.RecuePlayersOnButtonPress)
                    Assert.False(.Behaviour.RecuePreviewPlayersOnButtonPress)
                    Assert.True(.Behaviour.ForceUseFaderStart)
                    Assert.True(.Behaviour.IgnoreMixerEventsInAutoFade)
                End With
                Assert.False(loaded.SmartInfo.DownloadItemInformation)
                Assert.True(loaded.SmartInfo.AlwaysLoadInformation)
                ' The profile's Guid is written out and survives the reload.
                Assert.Equal(saved.Guid, loaded.Guid)
                Assert.Equal(PlayoutSettings.OpenOnStartupEnum.OpendDefinedStation, loaded.Startup.AutoOpenStation)
                Assert.Equal(5, loaded.Startup.InitialStationId)
                Assert.Equal("Myriad6", loaded.LastDatabase)
                Assert.False(loaded.Directory.RememberLastLoginName)
                Assert.Equal(OnAirControl.ControlModeEnum.ScheduleTypeIndependant, loaded.OnAirControl.ControlMode)
                Assert.True(loaded.Directory.AttemptAutoLoginOnStartup)
                Dim station = Assert.Single(loaded.MultiStation.Stations)
                Assert.Equal(2, station.StationId)
                Assert.Equal(GaldeLio.MyriadPlayoutCore6.MultiStation.MediaEngineModeEnum.PerStation, station.MediaEngineMode)
                Assert.Equal(9190, loaded.Connections.ServiceHostHttpPort)
                Assert.Equal("read-key", loaded.Connections.OpenApiReadKey)
                Assert.Equal(GaldeLio.MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.Remote, loaded.MediaEngineConnection.MediaEngineType)
                Assert.Equal("enginehost:9181", loaded.MediaEngineConnection.RemoteEngineHostAddress)
                Assert.True(loaded.Connections.CmdProcessorTcpListenerEnabled)
                Assert.Equal(7000, loaded.Connections.CmdProcessorTcpListenerPort)
                ' The lookup matches "x-touch" against the stored "X-Touch", so the test shows
                ' that name matching ignores case. An unlisted device name is not known.
                Assert.True(loaded.Connections.IsKnownMidiDevice("x-touch"))
                Assert.False(loaded.Connections.IsKnownMidiDevice("nanoKONTROL2"))
                Assert.True(loaded.Logging.LogGoPressesInDirectory)
                Assert.Equal("hw.local", loaded.HardwareDeviceConnections(1).DeviceConnection.ServerAddress)
                Assert.Equal(3, loaded.HardwareDeviceConnections(1).DeviceConnection.DeviceReference)
                Dim line = Assert.Single(loaded.HardwareLineAssignments)
                ' LineAddress(1, 4) reads back as the address string "1,4".
                Assert.Equal("1,4", line.Address.AddressString)
                ' The assignment comes back as a PlayerControl, not only as its base type, and
                ' still holds its action and player index.
                Dim playerControl = Assert.IsType(Of GaldeLio.MyriadPlayoutCore6.Hardware.PlayerControl)(line.Assignment)
                Assert.Equal(GaldeLio.MyriadPlayoutCore6.Hardware.PlayerControl.ActionEnum.Play, playerControl.Action)
                Assert.Equal(2, playerControl.PlayerIndex)
                Assert.Equal(GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManagerBase.LineAssignmentTypeEnum.Player, playerControl.AssignmentType)

                ' Saving twice rebuilds the mixer element instead of adding a second one.
                Dim file = XDocument.Load(Path.Combine(Profiles.GetLocalProfileDirectory(profileName, ""), "PlayoutSettings.xml"))
                Assert.Single(file.Root.Elements("mixer"))
                Assert.Single(file.Root.Element("mixer").Elements("behaviour"))
            End Sub)
    End Sub

    <Fact>
    Public Sub MissingValuesKeepDefaultsAndAnUnreadableFileFails()
        WithNewProfile(
            Sub(profileName)
                Dim folder = Profiles.GetLocalProfileDirectory(profileName, "")
                Directory.CreateDirectory(folder)
                Dim fileName = Path.Combine(folder, "PlayoutSettings.xml")
                ' This file holds only an unknown mixerType value and no other settings.
                File.WriteAllText(fileName, "<playoutSettings><mixer><mixerType>NoSuchMixer</mixerType></mixer></playoutSettings>")

                Dim settings As New PlayoutSettings(LocationInfo.SoftwareTypeEnum.Playout)
                ' Loading still succeeds: the unknown mixer type falls back to None, and every
                ' missing value keeps its default.
                Assert.True(settings.LoadProfile(profileName, True))
                Assert.Equal(PlayoutSettings.MixerTypeEnum.None, settings.Mixer.MixerType)
                Assert.True(settings.Mixer.Behaviour.RestorePreviewOnFaderClose)
                Assert.True(settings.Mixer.Behaviour.RecuePreviewPlayersOnButtonPress)
                Assert.True(settings.SmartInfo.DownloadItemInformation)
                Assert.False(settings.SmartInfo.AlwaysLoadInformation)

                ' The truncated XML can't be parsed.
                File.WriteAllText(fileName, "<playoutSettings><mixer>")
                ' A fresh instance is used, so no earlier state hides the failure; LoadProfile
                ' reports it by returning False.
                Assert.False(New PlayoutSettings(LocationInfo.SoftwareTypeEnum.Playout).LoadProfile(profileName, True))
            End Sub)
    End Sub
    ''' <summary>Update settings: not configured in a new profile (the start then sets them up), kept once saved.</summary>
    <Fact>
    Public Sub UpdateSettingsAreConfiguredOnceSaved()
        WithNewProfile(
            Sub(profileName)
                Dim saved As New PlayoutSettings(LocationInfo.SoftwareTypeEnum.Playout)
                Assert.True(saved.LoadProfile(profileName, True))
                ' A new profile starts with its update settings marked as not configured.
                Assert.False(saved.Updates.IsSettingsConfigured)
                saved.Updates.Settings.IsEnabled = True
                saved.Updates.Settings.CheckFrequency = GaldeLio.Common6.Updates.CheckFrequencyEnum.Daily
                saved.Updates.Settings.IncludeBeta = True
                ' Saving marks the update settings as configured for the next load.
                Assert.True(saved.SaveProfile())

                Dim loaded As New PlayoutSettings(LocationInfo.SoftwareTypeEnum.Playout)
                Assert.True(loaded.LoadProfile(profileName, True))
                Assert.True(loaded.Updates.IsSettingsConfigured)
                Assert.True(loaded.Updates.Settings.IsEnabled)
                Assert.Equal(GaldeLio.Common6.Updates.CheckFrequencyEnum.Daily, loaded.Updates.Settings.CheckFrequency)
                ' With IncludeBeta set, the app-cast URL points to the beta feed, so its path ends
                ' in "/beta.xml".
                Assert.EndsWith("/beta.xml", loaded.Updates.Settings.GetAppCastUrl("00000000-0000-0000-0000-000000000000"))
            End Sub)
    End Sub
End Class
