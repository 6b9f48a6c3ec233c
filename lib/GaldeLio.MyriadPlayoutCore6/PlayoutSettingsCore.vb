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
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(softwareType As LocationInfo.SoftwareTypeEnum)
            Me.SoftwareType = softwareType
        End Sub

        Public ReadOnly Property SoftwareType As LocationInfo.SoftwareTypeEnum
        Public ReadOnly Property ProfileName As String = ""
        ''' <summary>Identifies this profile's playout to the media engine; made once and kept in the file.</summary>
        Public Property Guid As Guid = Guid.NewGuid
        Public ReadOnly Property Startup As New StartupSettings

        Public Class StartupSettings
            Public Property AutoOpenDatabase As Boolean
            Public Property InitialDatabase As String = ""
        End Class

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
            _ProfileName = profileName
            If Not File.Exists(SettingsFilename) Then Return True
            Try
                Dim xDoc As XDocument
                Using fs = File.Open(SettingsFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    xDoc = XDocument.Load(fs)
                End Using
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
            If _ProfileName = "" Then Return False
            Try
                Dim xDoc As XDocument = Nothing
                If File.Exists(SettingsFilename) Then
                    Try
                        xDoc = XDocument.Load(SettingsFilename)
                    Catch ex As Exception
                    End Try
                End If
                If xDoc?.Root Is Nothing Then xDoc = New XDocument(New XElement(ROOT_ELEMENT))
                If Not StoreSettingsIntoXML(xDoc.Root) Then Return False
                Directory.CreateDirectory(Path.GetDirectoryName(SettingsFilename))
                xDoc.Save(SettingsFilename)
                Return True
            Catch ex As Exception
                ReportError($"Saving the playout settings to {SettingsFilename}", ex, True)
                Return False
            End Try
        End Function

        Protected Overridable Function LoadSettingsFromXML(xDoc As XDocument) As Boolean
            If xDoc Is Nothing Then Return False
            Dim guidText As String = ReadSettingFromXml(xDoc, "./guid", "")
            If Not Guid.TryParse(guidText, Me.Guid) Then Me.Guid = Guid.NewGuid
            Startup.AutoOpenDatabase = ReadSettingFromXml(xDoc, "./startup/autoOpenDatabase", False)
            Startup.InitialDatabase = ReadSettingFromXml(xDoc, "./startup/initialDatabase", "")
            Return True
        End Function

        Protected Overridable Function StoreSettingsIntoXML(xml As XElement) As Boolean
            If xml Is Nothing Then Return False
            GetOrCreateElement(xml, "guid").Value = Guid.ToString
            Dim startupElement = GetOrCreateElement(xml, "startup")
            startupElement.RemoveAll()
            startupElement.Add(Startup.AutoOpenDatabase.ToXElement("autoOpenDatabase"))
            startupElement.Add(Startup.InitialDatabase.ToXElement("initialDatabase"))
            Return True
        End Function

        ''' <summary>The settings of an older version's profile; what the base holds has no older form.</summary>
        Public Overridable Function LoadLegacyProfile(profile As String) As Boolean
            Return True
        End Function

        Public Overridable Sub FillMetricsStatistics(props As Dictionary(Of String, String))
            props.Add("softwareType", SoftwareType.ToString)
            props.Add("startup.AutoOpenDatabase", Startup.AutoOpenDatabase.ToString)
        End Sub

#Region " Last run, per software type (registry) "

        Private Shared Function LastRunKey(softwareType As LocationInfo.SoftwareTypeEnum) As String
            Return $"{SharedHkcuRegistryKey}\LastRun\{softwareType}"
        End Function

        Public Shared Function GetLastProfile(softwareType As LocationInfo.SoftwareTypeEnum) As String
            Return ReadString(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "Profile", "")
        End Function

        Public Shared Sub SetLastProfile(softwareType As LocationInfo.SoftwareTypeEnum, profileName As String)
            WriteString(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "Profile", profileName)
        End Sub

        Public Shared Function GetLastQaeWasRunning(softwareType As LocationInfo.SoftwareTypeEnum) As Boolean
            Return ReadDWord(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "QaeWasRunning", 0) <> 0
        End Function

        Public Shared Sub SetLastQaeWasRunning(softwareType As LocationInfo.SoftwareTypeEnum, value As Boolean)
            WriteDWord(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "QaeWasRunning", If(value, 1, 0))
        End Sub

        Public Shared Function GetLastHadOnAirControl(softwareType As LocationInfo.SoftwareTypeEnum) As Boolean
            Return ReadDWord(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "HadOnAirControl", 0) <> 0
        End Function

        Public Shared Sub SetLastHadOnAirControl(softwareType As LocationInfo.SoftwareTypeEnum, value As Boolean)
            WriteDWord(HiveConstants.HKEY_CURRENT_USER, LastRunKey(softwareType), "HadOnAirControl", If(value, 1, 0))
        End Sub

        ''' <summary>Until when the support-expired warning stays hidden; Nothing shows it.</summary>
        Public Shared Property SuppressSupportExpiredWarningUntilUtc As Date?
            Get
                Dim text = ReadString(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "SuppressSupportExpiredWarningUntilUtc", "")
                Dim value As Date
                If Date.TryParse(text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, value) Then Return value
                Return Nothing
            End Get
            Set(value As Date?)
                WriteString(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "SuppressSupportExpiredWarningUntilUtc", If(value?.ToString("o"), ""))
            End Set
        End Property

#End Region
    End Class
End Namespace
