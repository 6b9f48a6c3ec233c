Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutSettingsCore
        ''' <summary>Which keys of a control surface need a held press (LEDOnly) or only show (DisplayOnly).</summary>
        Public Enum ButtonsSafetyModeEnum
            ''' <summary>
            ''' None is also what LoadFromXml falls back to when the profile has no
            ''' xKeysButtonSafetyMode element.
            ''' </summary>
            None
            LEDOnly
            DisplayOnly
        End Enum

        ''' <summary>
        ''' Filled by LoadFromXml and turned into elements by ToXElements. Both are Friend, so only
        ''' code of this assembly calls them, and their element names match one for one.
        ''' </summary>
        Public ReadOnly Property Connections As New ConnectionSettings

        ''' <summary>The program's connections to other devices and programs.</summary>
        Partial Public Class ConnectionSettings
            ''' <summary>The MIDI controllers the program knows.</summary>
            Public Enum MidiControllerDeviceTypeEnum
                None
                KorgNanoKontrol2
                XTouch
                FaderFox_EC4
                Novation_Headphone
            End Enum

            ''' <summary>The command processor's listeners: TCP and UDP ports and a serial port (e.g. "COM1").</summary>
            Public Property CmdProcessorTcpListenerEnabled As Boolean
            ''' <summary>
            ''' The defaults here (6950 TCP, 6951 UDP and COM1 below) are the same ones LoadFromXml
            ''' uses for missing elements, so a fresh instance and a profile without these elements
            ''' agree.
            ''' </summary>
            Public Property CmdProcessorTcpListenerPort As Integer = 6950
            Public Property CmdProcessorUdpListenerEnabled As Boolean
            Public Property CmdProcessorUdpListenerPort As Integer = 6951
            Public Property CmdProcessorSerialPortEnabled As Boolean
            Public Property CmdProcessorSerialPort As String = "COM1"
            ''' <summary>The name the web service host gives this program's engine.</summary>
            Public Property EngineReference As String = ""
            Public Property ShowAnywhereConnectionCount As Boolean
            Public Property XKeysSupportEnabled As Boolean
            Public Property XKeysButtonSafetyMode As ButtonsSafetyModeEnum
            Public Property XKeysShowEmptyFavourites As Boolean
            Public Property XKeysAllowOperationWhenLoggedOut As Boolean
            Public Property MidiControllerSupportEnabled As Boolean
            ''' <summary>The names of the MIDI devices the program may take.</summary>
            Public ReadOnly Property KnownMidiDevices As New List(Of String)

            ''' <summary>
            ''' Nothing or an empty name is never known. Any other name is checked against the list
            ''' with an invariant-culture, case-insensitive comparison, so a device named "Desk
            ''' Controller" matches a stored "DESK CONTROLLER". Surrounding spaces are not trimmed
            ''' and would prevent a match.
            ''' </summary>
            Public Function IsKnownMidiDevice(deviceName As String) As Boolean
                Return Not String.IsNullOrEmpty(deviceName) AndAlso KnownMidiDevices.Contains(deviceName, StringComparer.InvariantCultureIgnoreCase)
            End Function

            ''' <summary>
            ''' Reads every setting from its own element under connections, each with a default when
            ''' missing, including the service host and open API settings. No value is checked here,
            ''' so a port outside the valid range is kept as read.
            ''' </summary>
            Friend Sub LoadFromXml(xDoc As XDocument)
                ServiceHostHttpPort = ReadSettingFromXml(xDoc, "./connections/serviceHostHttpPort", 9180)
                OpenApiReadKey = ReadSettingFromXml(xDoc, "./connections/openApiReadKey", "")
                OpenApiWriteKey = ReadSettingFromXml(xDoc, "./connections/openApiWriteKey", "")
                CmdProcessorTcpListenerEnabled = ReadSettingFromXml(xDoc, "./connections/cmdProcessorTcpListenerEnabled", False)
                CmdProcessorTcpListenerPort = ReadSettingFromXml(xDoc, "./connections/cmdProcessorTcpListenerPort", 6950)
                CmdProcessorUdpListenerEnabled = ReadSettingFromXml(xDoc, "./connections/cmdProcessorUdpListenerEnabled", False)
                CmdProcessorUdpListenerPort = ReadSettingFromXml(xDoc, "./connections/cmdProcessorUdpListenerPort", 6951)
                CmdProcessorSerialPortEnabled = ReadSettingFromXml(xDoc, "./connections/cmdProcessorSerialPortEnabled", False)
                CmdProcessorSerialPort = ReadSettingFromXml(xDoc, "./connections/cmdProcessorSerialPort", "COM1")
                ServiceHostHttpEnabled = ReadSettingFromXml(xDoc, "./connections/serviceHostHttpEnabled", False)
                ServiceLoggingLevel = ReadSettingFromXml(xDoc, "./connections/serviceLoggingLevel", MediaEngCoreShared.LoggingLevelEnum.Information)
                RequireOpenApiReadKey = ReadSettingFromXml(xDoc, "./connections/requireOpenApiReadKey", False)
                RequireOpenApiWriteKey = ReadSettingFromXml(xDoc, "./connections/requireOpenApiWriteKey", False)
                EngineReference = ReadSettingFromXml(xDoc, "./connections/engineReference", "")
                ShowAnywhereConnectionCount = ReadSettingFromXml(xDoc, "./connections/showAnywhereConnectionCount", False)
                XKeysSupportEnabled = ReadSettingFromXml(xDoc, "./connections/xKeysSupportEnabled", False)
                XKeysButtonSafetyMode = ReadSettingFromXml(xDoc, "./connections/xKeysButtonSafetyMode", ButtonsSafetyModeEnum.None)
                XKeysShowEmptyFavourites = ReadSettingFromXml(xDoc, "./connections/xKeysShowEmptyFavourites", False)
                XKeysAllowOperationWhenLoggedOut = ReadSettingFromXml(xDoc, "./connections/xKeysAllowOperationWhenLoggedOut", False)
                MidiControllerSupportEnabled = ReadSettingFromXml(xDoc, "./connections/midiControllerSupportEnabled", False)
                ' The list is emptied, then filled with the text of each device element under
                ' connections/knownMidiDevices in profile order. Duplicates are kept, and a
                ' missing knownMidiDevices element leaves the list empty.
                KnownMidiDevices.Clear()
                KnownMidiDevices.AddRange(If(xDoc.Root?.Element("connections")?.Element("knownMidiDevices")?.Elements("device").Select(Function(d) d.Value), Enumerable.Empty(Of String)()))
            End Sub

            ''' <summary>
            ''' Returns the connection settings as elements named to fit LoadFromXml's paths, so
            ''' writing them under a connections element and reading them back gives the same
            ''' values. knownMidiDevices is written even with no devices and reads back as an empty
            ''' list; each name becomes the text of a device element.
            ''' </summary>
            Friend Function ToXElements() As XElement()
                Return {ServiceHostHttpPort.ToXElement("serviceHostHttpPort"), OpenApiReadKey.ToXElement("openApiReadKey"), OpenApiWriteKey.ToXElement("openApiWriteKey"),
                        CmdProcessorTcpListenerEnabled.ToXElement("cmdProcessorTcpListenerEnabled"), CmdProcessorTcpListenerPort.ToXElement("cmdProcessorTcpListenerPort"),
                        CmdProcessorUdpListenerEnabled.ToXElement("cmdProcessorUdpListenerEnabled"), CmdProcessorUdpListenerPort.ToXElement("cmdProcessorUdpListenerPort"),
                        CmdProcessorSerialPortEnabled.ToXElement("cmdProcessorSerialPortEnabled"), CmdProcessorSerialPort.ToXElement("cmdProcessorSerialPort"),
                        ServiceHostHttpEnabled.ToXElement("serviceHostHttpEnabled"), ServiceLoggingLevel.ToXElement("serviceLoggingLevel"),
                        RequireOpenApiReadKey.ToXElement("requireOpenApiReadKey"), RequireOpenApiWriteKey.ToXElement("requireOpenApiWriteKey"),
                        EngineReference.ToXElement("engineReference"), ShowAnywhereConnectionCount.ToXElement("showAnywhereConnectionCount"),
                        XKeysSupportEnabled.ToXElement("xKeysSupportEnabled"), XKeysButtonSafetyMode.ToXElement("xKeysButtonSafetyMode"),
                        XKeysShowEmptyFavourites.ToXElement("xKeysShowEmptyFavourites"), XKeysAllowOperationWhenLoggedOut.ToXElement("xKeysAllowOperationWhenLoggedOut"),
                        MidiControllerSupportEnabled.ToXElement("midiControllerSupportEnabled"),
                        New XElement("knownMidiDevices", KnownMidiDevices.Select(Function(d) New XElement("device", d)))}
            End Function
        End Class
    End Class
End Namespace
