Imports System.IO
Imports System.Threading
Imports GaldeLio.Common6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>Reading and saving a profile's media engine settings (MediaEngineSettings.json).</summary>
    Partial Public Class MediaEngineSettings
        Private _SettingsFileName As String

        ''' <summary>The profile's settings file: MediaEngineSettings{filenameSuffix}.json in its folder (a station's suffix, or "" for the profile's own).</summary>
        Public Shared Function GetSettingsFileName(profileName As String, filenameSuffix As String) As String
            Return Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Myriad6), $"MediaEngineSettings{filenameSuffix}.json")
        End Function

        ''' <summary>Reads the profile's settings (its settings file for filenameSuffix); a missing file keeps the defaults.</summary>
        Public Function LoadProfile(appType As LoadProfileAppTypeEnum, profileName As String, filenameSuffix As String, silentMode As Boolean) As Boolean
            _SettingsFileName = GetSettingsFileName(profileName, filenameSuffix)
            Me.ProfileName = profileName
            ApplicationType = appType
            Try
                If File.Exists(_SettingsFileName) Then JsonConvert.PopulateObject(File.ReadAllText(_SettingsFileName), Me)
                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is UnauthorizedAccessException
                ReportError(String.Format(My.Resources.MediaResources.LoadingTheMediaEngineSettingsValueErrorText, _SettingsFileName), ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>The player count of an older version's profile; False when it has none.</summary>
        Public Function LoadLegacyProfile(profileName As String, silentMode As Boolean) As Boolean
            Dim keyPath = "SOFTWARE\PrinoVik\Myriad v3\Profiles\" & profileName & "\Audio"
            If Not BRRegistry.KeyExists(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, keyPath) Then Return False
            NumberPlayers = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, keyPath, "NumberPlayers", NumberPlayers)
            Return True
        End Function

        Public Function SaveProfile() As Boolean
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(_SettingsFileName))
                File.WriteAllText(_SettingsFileName, JsonConvert.SerializeObject(Me, Formatting.Indented))
                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
                ReportError($"Saving the media engine settings to {_SettingsFileName}", ex, True)
                Return False
            End Try
        End Function
    End Class

    Partial Public NotInheritable Class MediaEngCoreShared
        ''' <summary>An existing Myriad data folder (\Myriad\Data on a fixed drive); "" when there is none.</summary>
        Public Shared Function FindDataLocation(silentMode As Boolean) As String
            For Each drive In DriveInfo.GetDrives().Where(Function(d) d.DriveType = DriveType.Fixed)
                Dim folder = Path.Combine(drive.Name, "Myriad", "Data")
                If Directory.Exists(folder) Then Return folder
            Next
            Return ""
        End Function
    End Class

    ''' <summary>Media engine helpers for the programs' progress displays.</summary>
    Public NotInheritable Class MediaEngineCoreMethods
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Moves the item's progress a little towards maxProgress every quarter second (for work
        ''' that reports none) until the token is cancelled.
        ''' </summary>
        Public Shared Async Function DoFakeProgressAsync(item As ProgressItem, maxProgress As Double, cancellationToken As CancellationToken) As Task
            While Not cancellationToken.IsCancellationRequested
                item.Progress += (maxProgress - item.Progress) / 10
                Try
                    Await Task.Delay(250, cancellationToken)
                Catch ex As TaskCanceledException
                End Try
            End While
        End Function
    End Class
End Namespace
