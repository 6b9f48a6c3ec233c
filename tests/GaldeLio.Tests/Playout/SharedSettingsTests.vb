Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

''' <summary>
''' Saves a profile into a fresh temporary data folder, loads it back, and checks which load and
''' validate results come out as the folders and cache setting change.
''' </summary>
Public Class SharedSettingsTests

    ''' <summary>
    ''' The start runs the setup wizard when the profile has no shared settings, and the settings
    ''' window for any result but Success.
    ''' </summary>
    <Fact>
    Public Sub ProfileRoundTripAndTheResultsTheStartActsOn()
        ' The GUID suffix keeps the profile name unique per run, so a profile left by an earlier
        ' run cannot make the first load find anything; the same name also names the temporary
        ' data folder.
        Dim profileName = "Test" & Guid.NewGuid.ToString("N")
        Dim dataFolder = Path.Combine(Path.GetTempPath(), profileName)
        Directory.CreateDirectory(dataFolder)
        Try
            Dim saved As New SharedSettings
            ' A new profile has no saved settings yet, so loading reports NotFound, and validating
            ' the still-empty file locations reports Failed.
            Assert.Equal(SharedSettings.LoadSettingsResultEnum.NotFound, saved.LoadProfile(profileName, False, SharedSettings.LoadProfileReportingLevelFlags.None))
            Assert.Equal(SharedSettings.LoadSettingsResultEnum.Failed, saved.ValidateSettings(SharedSettings.LoadProfileReportingLevelFlags.None, False))
            With saved.FileLocations
                .Data = dataFolder
                .AdditionalMediaLocations = New List(Of SharedSettings.AdditionalMediaLocation) From {New SharedSettings.AdditionalMediaLocation With {.StartMediaId = 1, .EndMediaId = 9, .Path = Path.Combine(dataFolder, "More")}}
                .IsLocalCacheEnabled = True
                ' Neither this cache folder nor the extra media folder is ever created; the reload
                ' below reports SuccessWithWarnings while caching is on, and the test turns
                ' caching off before it expects plain Success.
                .LocalCache = Path.Combine(dataFolder, "NoCache")
                .SqlConnectionSettings.ConnectionString = "Data Source=sqlhost\MYRIAD;User ID=myriad;Password=secret"
            End With
            Assert.True(saved.SaveProfile())

            Dim loaded As New SharedSettings
            Assert.Equal(SharedSettings.LoadSettingsResultEnum.SuccessWithWarnings, loaded.LoadProfile(profileName, False, SharedSettings.LoadProfileReportingLevelFlags.None))
            With loaded.FileLocations
                Assert.Equal(dataFolder, .Data)
                ' Media is never set before saving, yet it reads back as a Media folder under
                ' Data.
                Assert.Equal(Path.Combine(dataFolder, "Media"), .Media)
                Assert.Equal({Path.Combine(dataFolder, "More")}, .AdditionalMediaLocations.Select(Function(l) l.Path).ToArray)
                Assert.True(.IsLocalCacheEnabled)
                Assert.Equal("sqlhost\MYRIAD", .SqlConnectionSettings.ServerNameInstance)
                Assert.Equal(SqlConnectionSettings.AuthenticationModeEnum.UserPassword, .SqlConnectionSettings.AuthenticationMode)
                ' The single connection string saved above comes back split into server and
                ' instance, authentication mode and password.
                Assert.Equal("secret", .SqlConnectionSettings.Password)
                .IsLocalCacheEnabled = False
            End With
            Assert.Equal(SharedSettings.LoadSettingsResultEnum.Success, loaded.ValidateSettings(SharedSettings.LoadProfileReportingLevelFlags.None, False))

            ' A non-recursive delete works because nothing was written into the data folder; once
            ' it is gone, validation reports LocationError rather than Failed.
            Directory.Delete(dataFolder)
            Assert.Equal(SharedSettings.LoadSettingsResultEnum.LocationError, loaded.ValidateSettings(SharedSettings.LoadProfileReportingLevelFlags.None, False))
        Finally
            If Directory.Exists(dataFolder) Then Directory.Delete(dataFolder, True)
            ' The profile is stored in its own local profile directory apart from the data folder,
            ' so both are removed even when an assertion fails.
            Dim profileFolder = Profiles.GetLocalProfileDirectory(profileName, "")
            If Directory.Exists(profileFolder) Then Directory.Delete(profileFolder, True)
        End Try
    End Sub
End Class
