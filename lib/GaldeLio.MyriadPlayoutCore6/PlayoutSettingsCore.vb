Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>
    ''' A profile's playout settings, kept as PlayoutSettings.xml in the profile's local folder.
    ''' Derived classes add their own elements through LoadSettingsFromXML and StoreSettingsIntoXML.
    ''' The last-run flags of each software type are kept in the registry, outside any profile.
    ''' </summary>
    Public Class PlayoutSettingsCore
        Implements INotifyPropertyChanged

        Public Const SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v6"
        Private Const SETTINGS_FILENAME As String = "PlayoutSettings.xml"
        Private Const ROOT_ELEMENT As String = "playoutSettings"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Raises PropertyChanged with this object as sender, for the property name given; being
        ''' Protected Friend, derived classes and other code of the assembly can call it.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Leaves SoftwareType at its default, the enum's zero value, since a ReadOnly
        ''' auto-property can only be set in a constructor.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' SoftwareType can only be set here; FillMetricsStatistics reports it.
        ''' </summary>
        Public Sub New(softwareType As LocationInfo.SoftwareTypeEnum)
            Me.SoftwareType = softwareType
        End Sub

        Public ReadOnly Property SoftwareType As LocationInfo.SoftwareTypeEnum
        ''' <summary>
        ''' Set only by LoadProfile through its backing field; while it is empty, SaveProfile writes
        ''' nothing and returns False.
        ''' </summary>
        Public ReadOnly Property ProfileName As String = ""
        ''' <summary>Identifies this profile's playout to the media engine; made once and kept in the file.</summary>
        Public Property Guid As Guid = Guid.NewGuid
        ''' <summary>
        ''' Startup, Directory and Updates are created once with the object, and LoadSettingsFromXML
        ''' fills their properties in place, so references to them held elsewhere stay valid across
        ''' loads.
        ''' </summary>
        Public ReadOnly Property Startup As New StartupSettings
        Public ReadOnly Property Directory As New DirectorySettings
        Public ReadOnly Property Updates As New Common6.Updates.UpdatesSettingsContainer
        ''' <summary>The database and station opened last, for the next start.</summary>
        Public Property LastDatabase As String = ""
        ''' <summary>
        ''' Zero when the file has no lastStationId element.
        ''' </summary>
        Public Property LastStationId As Integer
        Public Property MultiStationEnabled As Boolean

        ''' <summary>
        ''' Which station opens at the start. The default (0) opens the only enabled station, or asks.
        ''' </summary>
        Public Enum OpenOnStartupEnum
            ''' <summary>
            ''' The members start at 1, leaving 0 as the unnamed value that LoadSettingsFromXML
            ''' casts in when autoOpenStation is missing.
            ''' </summary>
            NeverOpen = 1
            OpendDefinedStation = 2
        End Enum

        ''' <summary>
        ''' Kept under the startup element, which StoreSettingsIntoXML empties and rebuilds on every
        ''' save.
        ''' </summary>
        Public Class StartupSettings
            Public Property AutoOpenDatabase As Boolean
            Public Property InitialDatabase As String = ""
            Public Property AutoOpenStation As OpenOnStartupEnum
            Public Property InitialStationId As Integer
            ''' <summary>The screens the windows use, when these are set; else from screen 1 on, all of them.</summary>
            Public Property UseFirstScreen As Boolean
            ''' <summary>
            ''' FirstScreen and NumberOfScreens default to 1, both here and when their elements are
            ''' missing from the file.
            ''' </summary>
            Public Property FirstScreen As Integer = 1
            Public Property UseNumberOfScreens As Boolean
            Public Property NumberOfScreens As Integer = 1
        End Class

        ''' <summary>How users log in and out.</summary>
        Public Class DirectorySettings
            Public Property AttemptAutoLoginOnStartup As Boolean
            ''' <summary>
            ''' RememberLastLoginName and AllowCustomisation default to True, both here and on load,
            ''' so a file without their elements turns both on.
            ''' </summary>
            Public Property RememberLastLoginName As Boolean = True
            Public Property OnlyLoggedInUsersCanQuit As Boolean
            Public Property CloseStationOnLogout As Boolean
            Public Property AllowCustomisation As Boolean = True
        End Class

        ''' <summary>
        ''' Worked out again on each use from _ProfileName, so it follows the name LoadProfile sets.
        ''' </summary>
        Private ReadOnly Property SettingsFilename As String
            Get
                Return Path.Combine(Profiles.GetLocalProfileDirectory(_ProfileName, ""), SETTINGS_FILENAME)
            End Get
        End Property

        ''' <summary>
        ''' Reads the profile's settings. A profile with no file yet keeps the defaults; False means
        ''' the file could not be read.
        ''' </summary>
        Public Function LoadProfile(profileName As String, silentMode As Boolean) As Boolean
            ' The name is kept before the existence check, so a profile with no file yet can still
            ' be saved, which then creates the file.
            _ProfileName = profileName
            ' With no file, every setting keeps its default, including the Guid made with this
            ' object, and the load counts as a success.
            If Not File.Exists(SettingsFilename) Then Return True
            Try
                Dim xDoc As XDocument
                ' Opened read-only while letting other processes read, write or delete the file,
                ' so one holding it open does not block this read.
                Using fs = File.Open(SettingsFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    xDoc = XDocument.Load(fs)
                End Using
                ' Any exception LoadSettingsFromXML throws lands in the Catch below; properties it
                ' had already set before the failure keep their new values.
                Return LoadSettingsFromXML(xDoc)
            Catch ex As Exception
                ReportError($"Reading the playout settings from {SettingsFilename}", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the settings into the profile's file. Elements this class doesn't know are kept.
        ''' </summary>
        Public Function SaveProfile() As Boolean
            ' Without a profile name there is no file to write.
            If _ProfileName = "" Then Return False
            Try
                Dim xDoc As XDocument = Nothing
                ' The existing file is read first so elements this class does not write survive
                ' the save; a file that fails to parse is dropped without a report and replaced by
                ' a new document, losing those elements.
                If File.Exists(SettingsFilename) Then
                    Try
                        xDoc = XDocument.Load(SettingsFilename)
                    Catch ex As Exception
                    End Try
                End If
                ' Covers a missing file, an unreadable one and a document without a root.
                If xDoc?.Root Is Nothing Then xDoc = New XDocument(New XElement(ROOT_ELEMENT))
                ' An override returning False stops the save before anything is written.
                If Not StoreSettingsIntoXML(xDoc.Root) Then Return False
                ' A new profile's folder may not exist yet; CreateDirectory does nothing when it
                ' already does.
                IO.Directory.CreateDirectory(Path.GetDirectoryName(SettingsFilename))
                xDoc.Save(SettingsFilename)
                Return True
            Catch ex As Exception
                ' Save errors are always reported in silent mode, unlike LoadProfile, which takes
                ' silentMode from its caller.
                ReportError($"Saving the playout settings to {SettingsFilename}", ex, True)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Each setting falls back to its default when its element is missing, so partial or older
        ''' files still load; the result is False only for a document that is Nothing.
        ''' </summary>
        Protected Overridable Function LoadSettingsFromXML(xDoc As XDocument) As Boolean
            If xDoc Is Nothing Then Return False
            Dim guidText As String = ReadSettingFromXml(xDoc, "./guid", "")
            ' A guid that is missing or does not parse is replaced by a new one; until a save
            ' writes it, each load of such a file gives a different Guid.
            If Not Guid.TryParse(guidText, Me.Guid) Then Me.Guid = Guid.NewGuid
            With Startup
                .AutoOpenDatabase = ReadSettingFromXml(xDoc, "./startup/autoOpenDatabase", False)
                .InitialDatabase = ReadSettingFromXml(xDoc, "./startup/initialDatabase", "")
                ' The default is cast from 0 because OpenOnStartupEnum has no member for it.
                .AutoOpenStation = ReadSettingFromXml(xDoc, "./startup/autoOpenStation", CType(0, OpenOnStartupEnum))
                .InitialStationId = ReadSettingFromXml(xDoc, "./startup/initialStationId", 0)
                .UseFirstScreen = ReadSettingFromXml(xDoc, "./startup/useFirstScreen", False)
                .FirstScreen = ReadSettingFromXml(xDoc, "./startup/firstScreen", 1)
                .UseNumberOfScreens = ReadSettingFromXml(xDoc, "./startup/useNumberOfScreens", False)
                .NumberOfScreens = ReadSettingFromXml(xDoc, "./startup/numberOfScreens", 1)
            End With
            With Directory
                .AttemptAutoLoginOnStartup = ReadSettingFromXml(xDoc, "./directory/attemptAutoLoginOnStartup", False)
                .RememberLastLoginName = ReadSettingFromXml(xDoc, "./directory/rememberLastLoginName", True)
                .OnlyLoggedInUsersCanQuit = ReadSettingFromXml(xDoc, "./directory/onlyLoggedInUsersCanQuit", False)
                .CloseStationOnLogout = ReadSettingFromXml(xDoc, "./directory/closeStationOnLogout", False)
                .AllowCustomisation = ReadSettingFromXml(xDoc, "./directory/allowCustomisation", True)
            End With
            LastDatabase = ReadSettingFromXml(xDoc, "./lastDatabase", "")
            LastStationId = ReadSettingFromXml(xDoc, "./lastStationId", 0)
            MultiStationEnabled = ReadSettingFromXml(xDoc, "./multiStationEnabled", False)
            With Updates
                ' Records whether the file has an updates element at all, apart from the values
                ' below, which fall back to disabled and Monthly when absent.
                .IsSettingsConfigured = xDoc.Root?.Element("updates") IsNot Nothing
                .Settings.IsEnabled = ReadSettingFromXml(xDoc, "./updates/isEnabled", False)
                .Settings.CheckFrequency = ReadSettingFromXml(xDoc, "./updates/checkFrequency", Common6.Updates.CheckFrequencyEnum.Monthly)
                .Settings.IncludeAlpha = ReadSettingFromXml(xDoc, "./updates/includeAlpha", False)
                .Settings.IncludeBeta = ReadSettingFromXml(xDoc, "./updates/includeBeta", False)
                .Settings.AppCastBaseUrl = ReadSettingFromXml(xDoc, "./updates/appCastBaseUrl", "")
            End With
            ' Both modes are read as integers and cast back, matching the CInt values
            ' StoreSettingsIntoXML writes; 0 when absent.
            OnAirControl.ControlMode = CType(ReadSettingFromXml(xDoc, "./onAirControlMode", 0), MyriadDatabaseCore6.OnAirControl.ControlModeEnum)
            OnAirControl.LockLevel = CType(ReadSettingFromXml(xDoc, "./onAirLockLevel", 0), MyriadDatabaseCore6.OnAirControl.LockLevelEnum)
            OnAirControl.TakeAtLogStart = ReadSettingFromXml(xDoc, "./onAirTakeAtLogStart", False)
            Qae.ForceQaeMode = ReadSettingFromXml(xDoc, "./qae/forceQaeMode", False)
            AudioEditor.UseTemporaryFilesPath = ReadSettingFromXml(xDoc, "./audioEditor/useTemporaryFilesPath", False)
            AudioEditor.TemporaryFilesPath = ReadSettingFromXml(xDoc, "./audioEditor/temporaryFilesPath", "")
            ' The connection settings read their own elements from the same document.
            Connections.LoadFromXml(xDoc)
            ' Cleared first so a second load does not add to the stations of an earlier one.
            MultiStation.Stations.Clear()
            ' A missing multiStation element gives an empty sequence, leaving the station list
            ' empty.
            For Each station In If(xDoc.Root?.Element("multiStation")?.Elements("station"), Enumerable.Empty(Of XElement)())
                ' CInt on an XAttribute throws when the attribute is missing or not a number;
                ' LoadProfile then reports the error and returns False.
                MultiStation.Stations.Add(New Global.GaldeLio.MyriadPlayoutCore6.MultiStation.MultiStationSettings With {.StationId = CInt(station.Attribute("id")), .MediaEngineMode = CType(CInt(station.Attribute("mediaEngineMode")), Global.GaldeLio.MyriadPlayoutCore6.MultiStation.MediaEngineModeEnum)})
            Next
            Return True
        End Function

        ''' <summary>
        ''' Whole sections (startup, directory, updates, multiStation) are emptied and rebuilt,
        ''' single values are set in place on existing or new children, and every other element of
        ''' the root is left as it was.
        ''' </summary>
        Protected Overridable Function StoreSettingsIntoXML(xml As XElement) As Boolean
            If xml Is Nothing Then Return False
            ' Written on each save, which fixes a Guid that LoadSettingsFromXML had to make.
            GetOrCreateElement(xml, "guid").Value = Guid.ToString
            With Startup
                Dim startupElement = GetOrCreateElement(xml, "startup")
                ' RemoveAll also drops the section's attributes and any children this class does
                ' not write.
                startupElement.RemoveAll()
                startupElement.Add(.AutoOpenDatabase.ToXElement("autoOpenDatabase"), .InitialDatabase.ToXElement("initialDatabase"),
                                   .AutoOpenStation.ToXElement("autoOpenStation"), .InitialStationId.ToXElement("initialStationId"),
                                   .UseFirstScreen.ToXElement("useFirstScreen"), .FirstScreen.ToXElement("firstScreen"),
                                   .UseNumberOfScreens.ToXElement("useNumberOfScreens"), .NumberOfScreens.ToXElement("numberOfScreens"))
            End With
            With Directory
                Dim directoryElement = GetOrCreateElement(xml, "directory")
                directoryElement.RemoveAll()
                directoryElement.Add(.AttemptAutoLoginOnStartup.ToXElement("attemptAutoLoginOnStartup"), .RememberLastLoginName.ToXElement("rememberLastLoginName"),
                                     .OnlyLoggedInUsersCanQuit.ToXElement("onlyLoggedInUsersCanQuit"), .CloseStationOnLogout.ToXElement("closeStationOnLogout"),
                                     .AllowCustomisation.ToXElement("allowCustomisation"))
            End With
            With Updates.Settings
                Dim updatesElement = GetOrCreateElement(xml, "updates")
                updatesElement.RemoveAll()
                updatesElement.Add(.IsEnabled.ToXElement("isEnabled"), .CheckFrequency.ToXElement("checkFrequency"), .IncludeAlpha.ToXElement("includeAlpha"),
                                   .IncludeBeta.ToXElement("includeBeta"), .AppCastBaseUrl.ToXElement("appCastBaseUrl"))
                ' After a save the updates element exists, so the next load finds the settings
                ' configured, as this flag now says.
                Updates.IsSettingsConfigured = True
            End With
            ' Each value is built as a temporary element only for its name and text form; these
            ' are copied into the existing or new child, which keeps its place in the file. The
            ' enums go in as integers to match the casts on load.
            For Each element In {LastDatabase.ToXElement("lastDatabase"), LastStationId.ToXElement("lastStationId"), MultiStationEnabled.ToXElement("multiStationEnabled"), CInt(OnAirControl.ControlMode).ToXElement("onAirControlMode"), CInt(OnAirControl.LockLevel).ToXElement("onAirLockLevel"), OnAirControl.TakeAtLogStart.ToXElement("onAirTakeAtLogStart")}
                GetOrCreateElement(xml, element.Name).Value = element.Value
            Next
            ' Only forceQaeMode is set inside qae; any other children of qae stay.
            GetOrCreateElement(GetOrCreateElement(xml, "qae"), "forceQaeMode").Value = Qae.ForceQaeMode.ToXElement("forceQaeMode").Value
            Dim connectionsElement = GetOrCreateElement(xml, "connections")
            For Each element In Connections.ToXElements
                ' GetOrCreateElement makes sure a child of that name exists, so ReplaceWith always
                ' has one to replace; children of connections with other names stay.
                GetOrCreateElement(connectionsElement, element.Name).ReplaceWith(element)
            Next
            Dim multiStationElement = GetOrCreateElement(xml, "multiStation")
            multiStationElement.RemoveAll()
            ' One station element per entry, with id and mediaEngineMode as integer attributes,
            ' the form LoadSettingsFromXML reads back.
            multiStationElement.Add(MultiStation.Stations.Select(Function(station) New XElement("station", New XAttribute("id", station.StationId), New XAttribute("mediaEngineMode", CInt(station.MediaEngineMode)))))
            Return True
        End Function

        ''' <summary>The settings of an older version's profile; what the base holds has no older form.</summary>
        Public Overridable Function LoadLegacyProfile(profile As String) As Boolean
            ' Nothing is read and the result is always True.
            Return True
        End Function

        Public Overridable Sub FillMetricsStatistics(props As Dictionary(Of String, String))
            ' Dictionary.Add throws on a key already present, so an override adding entries must
            ' not reuse these two keys.
            props.Add("softwareType", SoftwareType.ToString)
            props.Add("startup.AutoOpenDatabase", Startup.AutoOpenDatabase.ToString)
        End Sub

#Region " Last run, per software type (registry) "

        Private Shared Function LastRunKey(softwareType As LocationInfo.SoftwareTypeEnum) As String
            ' The software type is interpolated by its ToString name, so each type gets its own
            ' subkey, for example SharedHkcuRegistryKey\LastRun\ followed by that name.
            Return $"{SharedHkcuRegistryKey}\LastRun\{softwareType}"
        End Function

        Public Shared Function GetLastProfile(softwareType As LocationInfo.SoftwareTypeEnum) As String
            ' Passes an empty string as the default for a type with no profile recorded.
            Return ReadString(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "Profile", "")
        End Function

        Public Shared Sub SetLastProfile(softwareType As LocationInfo.SoftwareTypeEnum, profileName As String)
            WriteString(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "Profile", profileName)
        End Sub

        Public Shared Function GetLastQaeWasRunning(softwareType As LocationInfo.SoftwareTypeEnum) As Boolean
            ' Stored as a DWORD: any nonzero value reads as True, and 0 is passed as the default
            ' for a missing value.
            Return ReadDWord(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "QaeWasRunning", 0) <> 0
        End Function

        Public Shared Sub SetLastQaeWasRunning(softwareType As LocationInfo.SoftwareTypeEnum, value As Boolean)
            ' Written as 1 or 0, the form GetLastQaeWasRunning reads.
            WriteDWord(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "QaeWasRunning", If(value, 1, 0))
        End Sub

        Public Shared Function GetLastHadOnAirControl(softwareType As LocationInfo.SoftwareTypeEnum) As Boolean
            ' Same DWORD form as QaeWasRunning, in a value of its own under the same subkey.
            Return ReadDWord(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "HadOnAirControl", 0) <> 0
        End Function

        Public Shared Sub SetLastHadOnAirControl(softwareType As LocationInfo.SoftwareTypeEnum, value As Boolean)
            WriteDWord(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "HadOnAirControl", If(value, 1, 0))
        End Sub

        ''' <summary>Until when the support-expired warning stays hidden; Nothing shows it.</summary>
        Public Shared Property SuppressSupportExpiredWarningUntilUtc As Date?
            Get
                ' Kept as text in the shared key itself, once for all software types.
                Dim text = ReadString(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "SuppressSupportExpiredWarningUntilUtc", "")
                Dim value As Date
                ' RoundtripKind keeps the Kind carried by the "o" text the setter writes, so a UTC
                ' value reads back as UTC; text that does not parse, an empty one included, gives
                ' Nothing.
                If Date.TryParse(text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, value) Then Return value
                Return Nothing
            End Get
            Set(value As Date?)
                ' Nothing is written as an empty string, which the getter turns back into Nothing.
                WriteString(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "SuppressSupportExpiredWarningUntilUtc", If(value?.ToString("o"), ""))
            End Set
        End Property

#End Region
    End Class
End Namespace
