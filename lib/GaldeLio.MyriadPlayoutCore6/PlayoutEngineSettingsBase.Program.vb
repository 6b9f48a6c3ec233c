Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManagerBase

Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutEngineSettingsBase
        ''' <summary>
        ''' Read by LoadProgramSettings and written by StoreProgramSettings, each group under an
        ''' element of its own name below the profile root.
        ''' </summary>
        Public ReadOnly Property Keyboard As New KeyboardSettings
        Public ReadOnly Property Logging As New LoggingSettings
        Public ReadOnly Property AudioEditor As New AudioEditorSettings
        Public ReadOnly Property GeneralPreferences As New GeneralPreferencesSettings
        ''' <summary>The hardware servers' devices the program connects to, by their index (from 0).</summary>
        Public ReadOnly Property HardwareDeviceConnections As New Dictionary(Of Integer, DeviceConnectionInfo)
        ''' <summary>What the devices' lines are assigned to (the hardware settings window edits them).</summary>
        Public ReadOnly Property HardwareLineAssignments As New List(Of LineAssignment)

        Public Class KeyboardSettings
            Public Property UseLegacyPlayerShortcuts As Boolean
        End Class

        Public Class LoggingSettings
            Public Property LogGoPressesInDirectory As Boolean
        End Class

        Public Class AudioEditorSettings
            ''' <summary>The audio editor's temporary files go to TemporaryFilesPath, else to the system's temporary folder.</summary>
            Public Property UseTemporaryFilesPath As Boolean
            Public Property TemporaryFilesPath As String = ""
        End Class

        Public Class GeneralPreferencesSettings
            ''' <summary>A media item clicked for preview goes to the first playout player, not the preview window.</summary>
            Public Property PreviewClickLoadsAsPrimary As Boolean
        End Class

        ''' <summary>
        ''' Reads each value by a path below the profile root and falls back to the given default
        ''' when the element is missing; it runs after the base and media engine settings have
        ''' loaded. The hardware dictionary and list are emptied and rebuilt, so nothing from an
        ''' earlier load survives.
        ''' </summary>
        Private Sub LoadProgramSettings(xDoc As XDocument)
            Keyboard.UseLegacyPlayerShortcuts = ReadSettingFromXml(xDoc, "./keyboard/useLegacyPlayerShortcuts", False)
            Logging.LogGoPressesInDirectory = ReadSettingFromXml(xDoc, "./logging/logGoPressesInDirectory", False)
            AudioEditor.UseTemporaryFilesPath = ReadSettingFromXml(xDoc, "./audioEditor/useTemporaryFilesPath", False)
            AudioEditor.TemporaryFilesPath = ReadSettingFromXml(xDoc, "./audioEditor/temporaryFilesPath", "")
            GeneralPreferences.PreviewClickLoadsAsPrimary = ReadSettingFromXml(xDoc, "./generalPreferences/previewClickLoadsAsPrimary", False)
            HardwareDeviceConnections.Clear()
            For Each device In If(xDoc.Root?.Element("hardware")?.Elements("device"), Enumerable.Empty(Of XElement)())
                ' Each device is keyed by its index attribute (0 when missing), so a later device
                ' with the same index replaces an earlier one: two devices both with index 2 leave
                ' only the second. The address defaults to an empty string and the device
                ' reference to 0.
                HardwareDeviceConnections(ReadSettingFromXml(device, "@index", 0)) = New DeviceConnectionInfo With {.DeviceConnection = New DeviceConnectionSettings With {
                    .ServerAddress = ReadSettingFromXml(device, "@serverAddress", ""), .DeviceReference = ReadSettingFromXml(device, "@deviceReference", 0)}}
            Next
            HardwareLineAssignments.Clear()
            For Each line In If(xDoc.Root?.Element("hardware")?.Elements("line"), Enumerable.Empty(Of XElement)())
                ' A missing reference reads as -1. A type name that no class matches gives Nothing
                ' and the line is dropped, so StoreProgramSettings does not write it back either.
                Dim assignment = NewLineAssignment(ReadSettingFromXml(line, "@type", ""), ReadSettingFromXml(line, "@value", 0), ReadSettingFromXml(line, "@reference", -1))
                If assignment Is Nothing Then Continue For
                assignment.HasClearAction = ReadSettingFromXml(line, "@clear", False)
                HardwareLineAssignments.Add(New LineAssignment With {.Address = New LineAddress With {.AddressString = ReadSettingFromXml(line, "@address", "")}, .Assignment = assignment})
            Next
        End Sub

        ''' <summary>The assignment of this type (a class of the hardware namespace), made by its fullest constructor, with its value and reference.</summary>
        Public Shared Function NewLineAssignment(typeName As String, value As Integer, reference As Integer) As LineAssignmentBase
            ' The type is looked up by name in the assembly and namespace of LineAssignmentBase,
            ' so typeName must be a bare class name, the form StoreProgramSettings writes with
            ' GetType.Name.
            Dim assignmentType = GetType(LineAssignmentBase).Assembly.GetType($"{GetType(LineAssignmentBase).Namespace}.{typeName}")
            Dim constructor = assignmentType?.GetConstructors.OrderByDescending(Function(c) c.GetParameters.Length).FirstOrDefault
            ' The public constructor with the most parameters is used; the result is Nothing when
            ' the type or such a constructor is missing, or when the type does not derive from
            ' LineAssignmentBase.
            If constructor Is Nothing OrElse Not GetType(LineAssignmentBase).IsAssignableFrom(assignmentType) Then Return Nothing
            ' An enum parameter gets value converted to that enum; any other parameter gets value
            ' if it comes first and reference if it comes later. With value 5 and reference 3, a
            ' constructor (Integer, Integer) gets (5, 3), (SomeEnum, Integer) gets (SomeEnum 5, 3)
            ' and (Integer, SomeEnum) gets (5, SomeEnum 5).
            Dim arguments = constructor.GetParameters.Select(Function(p, i) If(p.ParameterType.IsEnum, [Enum].ToObject(p.ParameterType, value), CObj(If(i = 0, value, reference)))).ToArray
            Dim assignment = DirectCast(constructor.Invoke(arguments), LineAssignmentBase)
            ' Value and Reference are set again whatever the constructor did with its arguments,
            ' so the assignment carries the profile's numbers.
            assignment.Value = value
            assignment.Reference = reference
            Return assignment
        End Function

        ''' <summary>
        ''' Builds each group as a fresh element and swaps it for the one of the same name under
        ''' xml, so other elements stay and the group's old children go. Devices are written in
        ''' index order and lines without an assignment are skipped. The clear attribute takes the
        ''' text a Boolean element would have, so it matches how LoadProgramSettings reads it.
        ''' </summary>
        Private Sub StoreProgramSettings(xml As XElement)
            For Each element In {New XElement("keyboard", Keyboard.UseLegacyPlayerShortcuts.ToXElement("useLegacyPlayerShortcuts")),
                                 New XElement("logging", Logging.LogGoPressesInDirectory.ToXElement("logGoPressesInDirectory")),
                                 New XElement("audioEditor", AudioEditor.UseTemporaryFilesPath.ToXElement("useTemporaryFilesPath"), AudioEditor.TemporaryFilesPath.ToXElement("temporaryFilesPath")),
                                 New XElement("generalPreferences", GeneralPreferences.PreviewClickLoadsAsPrimary.ToXElement("previewClickLoadsAsPrimary")),
                                 New XElement("hardware", HardwareDeviceConnections.OrderBy(Function(d) d.Key).Select(Function(d) New XElement("device",
                                     New XAttribute("index", d.Key), New XAttribute("serverAddress", If(d.Value.DeviceConnection?.ServerAddress, "")), New XAttribute("deviceReference", If(d.Value.DeviceConnection?.DeviceReference, 0)))),
                                     HardwareLineAssignments.Where(Function(l) l.Assignment IsNot Nothing).Select(Function(l) New XElement("line",
                                     New XAttribute("address", l.Address.AddressString), New XAttribute("type", l.Assignment.GetType.Name), New XAttribute("value", l.Assignment.Value),
                                     New XAttribute("reference", l.Assignment.Reference), New XAttribute("clear", l.Assignment.HasClearAction.ToXElement("clear").Value))))}
                GetOrCreateElement(xml, element.Name).ReplaceWith(element)
            Next
        End Sub
    End Class
End Namespace
