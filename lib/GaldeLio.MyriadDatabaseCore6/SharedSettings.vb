Imports System.IO
Imports System.Xml.Linq

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' The settings a profile's Myriad programs share: where the data files are and how the SQL
    ''' server is reached. Kept as SharedSettings.xml in the profile's local folder.
    ''' </summary>
    Partial Public Class SharedSettings
        Public Const SharedHkcuRegistryKeyBase As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v6"
        Private Const SETTINGS_FILENAME As String = "SharedSettings.xml"
        Private Const DEBUG_REGISTRY_KEY As String = "SOFTWARE\GaldeLio"

        ''' <summary>
        ''' The result of loading or checking the settings. Callers compare the order: a value above
        ''' SettingsFileNotFound lets them go on. Where the programs name one result two ways, both
        ''' names stand for it.
        ''' </summary>
        Public Enum LoadSettingsResultEnum
            Failed = 0
            SettingsFileNotFound = 1
            NotFound = SettingsFileNotFound
            NoSettingsFound = SettingsFileNotFound
            LocationError = 2
            SuccessWithWarnings = 3
            Success = 4
            Good = Success
        End Enum

        ''' <summary>None only logs the problems found; any other level also shows them to the user.</summary>
        <Flags>
        Public Enum LoadProfileReportingLevelFlags
            None = 0
            MediaEngine = 1
            All = &HFFFF
        End Enum

        ''' <summary>Raised when a test of the SQL server connection starts (True) and ends (False).</summary>
        Public Event TestingSqlServerConnection(sender As SharedSettings, isTesting As Boolean)

        Public ReadOnly Property ProfileName As String = ""
        Public ReadOnly Property FileLocations As New FileLocationsClass
        ''' <summary>This computer's location in the Myriad database, once registered.</summary>
        Public Property LocationId As Integer

        Public ReadOnly Property MyriadLocalFileDirectory As String
            Get
                Return Profiles.GetLocalProfileDirectory(_ProfileName, "")
            End Get
        End Property

        Private ReadOnly Property SettingsFilename As String
            Get
                Return Path.Combine(MyriadLocalFileDirectory, SETTINGS_FILENAME)
            End Get
        End Property

        ''' <summary>The debug level the settings window keeps in the registry.</summary>
        Public Shared ReadOnly Property DebugMode As Integer
            Get
                Return ReadDWord(HiveConstants.HKEY_LOCAL_MACHINE, DEBUG_REGISTRY_KEY, "DebugMode", 0)
            End Get
        End Property

        Public Shared ReadOnly Property DebugAsynchronousWriteMode As Boolean
            Get
                Return ReadDWord(HiveConstants.HKEY_LOCAL_MACHINE, DEBUG_REGISTRY_KEY, "DebugAsynchronousWriteMode", 0) <> 0
            End Get
        End Property

        ''' <summary>
        ''' Reads the profile's settings and checks them. With testSqlServerConnection the SQL server
        ''' is also tried in the background, raising TestingSqlServerConnection.
        ''' </summary>
        Public Function LoadProfile(profileName As String, testSqlServerConnection As Boolean, reportingLevel As LoadProfileReportingLevelFlags) As LoadSettingsResultEnum
            _ProfileName = profileName
            FileLocations.ProfileName = profileName
            If Not File.Exists(SettingsFilename) Then Return LoadSettingsResultEnum.SettingsFileNotFound
            Try
                Dim xDoc As XDocument
                Using fs = File.Open(SettingsFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    xDoc = XDocument.Load(fs)
                End Using
                FileLocations.LoadFromXml(xDoc)
            Catch ex As Exception
                ReportError($"Reading the shared settings from {SettingsFilename}", ex, reportingLevel = LoadProfileReportingLevelFlags.None)
                Return LoadSettingsResultEnum.Failed
            End Try
            If testSqlServerConnection Then
                Dim unused = TestSqlServerConnectionAsync()
            End If
            Return ValidateSettings(reportingLevel, False)
        End Function

        Public Function SaveProfile() As Boolean
            If _ProfileName = "" Then Return False
            Try
                Directory.CreateDirectory(MyriadLocalFileDirectory)
                Dim xDoc As New XDocument(New XElement("sharedSettings"))
                FileLocations.StoreIntoXml(xDoc.Root)
                xDoc.Save(SettingsFilename)
                Return True
            Catch ex As Exception
                ReportError($"Saving the shared settings to {SettingsFilename}", ex, True)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Checks the settings: Failed without a data location (or, when asked, a reachable SQL
        ''' server), LocationError when the data folder is missing, SuccessWithWarnings when the
        ''' enabled local cache folder is missing.
        ''' </summary>
        Public Function ValidateSettings(reportingLevel As LoadProfileReportingLevelFlags, testSqlServerConnection As Boolean) As LoadSettingsResultEnum
            Dim silent = reportingLevel = LoadProfileReportingLevelFlags.None
            If String.IsNullOrWhiteSpace(FileLocations.Data) Then
                ReportError("No location is set for the data files.", Nothing, silent)
                Return LoadSettingsResultEnum.Failed
            End If
            If testSqlServerConnection AndAlso Not Task.Run(Function() TestSqlServerConnectionAsync()).Result Then
                ReportError($"The SQL server {FileLocations.SqlConnectionSettings.ServerNameInstance} could not be reached.", Nothing, silent)
                Return LoadSettingsResultEnum.Failed
            End If
            If Not Directory.Exists(FileLocations.Data) Then
                ReportError($"The data folder {FileLocations.Data} could not be found.", Nothing, silent)
                Return LoadSettingsResultEnum.LocationError
            End If
            If FileLocations.IsLocalCacheEnabled AndAlso Not Directory.Exists(FileLocations.LocalCache) Then
                ReportError($"The local cache folder {FileLocations.LocalCache} could not be found.", Nothing, silent)
                Return LoadSettingsResultEnum.SuccessWithWarnings
            End If
            Return LoadSettingsResultEnum.Success
        End Function

        Private Async Function TestSqlServerConnectionAsync() As Task(Of Boolean)
            RaiseEvent TestingSqlServerConnection(Me, True)
            Try
                Return Await FileLocations.SqlConnectionSettings.TestDatabaseConnectionAsync("", 10, True).ConfigureAwait(False)
            Finally
                RaiseEvent TestingSqlServerConnection(Me, False)
            End Try
        End Function

        ''' <summary>The data location of an older version's profile; False when it has none.</summary>
        Public Function LoadLegacyProfile(profileName As String) As Boolean
            Dim keyPath = "SOFTWARE\PrinoVik\Myriad v3\Profiles\" & profileName & "\FileLocations"
            If Not KeyExists(HiveConstants.HKEY_LOCAL_MACHINE, keyPath) Then Return False
            FileLocations.Data = ReadString(HiveConstants.HKEY_LOCAL_MACHINE, keyPath, "Data", FileLocations.Data)
            Return True
        End Function

        Public Sub FillMetricsStatistics(props As Dictionary(Of String, String))
            props.Add("sharedSettings.IsLocalCacheEnabled", FileLocations.IsLocalCacheEnabled.ToString)
            props.Add("sharedSettings.UseCustomDirectoryName", FileLocations.UseCustomDirectoryName.ToString)
        End Sub
    End Class
End Namespace
