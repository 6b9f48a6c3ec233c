Imports System.IO
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6

Public Class PreferencesTests

    <Fact>
    Public Sub SavedPreferencesAreReadBackAtTheNextLogin()
        ' Each run gets its own temporary users folder, so no earlier preferences can be read
        ' back.
        Dim usersFolder = Path.Combine(Path.GetTempPath(), "Users" & Guid.NewGuid.ToString("N"))
        Try
            Dim saved = Preferences.LoadUserPreferences("presenter", usersFolder, True)
            ' Each user's preferences live in a subfolder named after that user inside the users
            ' folder.
            Assert.Equal(Path.Combine(usersFolder, "presenter"), saved.BaseDirectory)
            saved.Players.ShowMediaId = True
            saved.Recorders.LevelTriggerPercent = 35
            saved.General.PlayoutTheme = TelerikMethods.ThemeEnum.Light
            Assert.True(saved.SavePreferences(True))

            ' A second load stands in for the next login and reads back the values that were
            ' saved.
            Dim loaded = Preferences.LoadUserPreferences("presenter", usersFolder, True)
            Assert.True(loaded.Players.ShowMediaId)
            Assert.Equal(35, loaded.Recorders.LevelTriggerPercent)
            Assert.Equal(TelerikMethods.ThemeEnum.Light, loaded.General.PlayoutTheme)
            ' A different user's folder holds no saved file, so that user gets the default value
            ' False.
            Assert.False(Preferences.LoadUserPreferences("other", usersFolder, True).Players.ShowMediaId)
        Finally
            ' The temporary folder is deleted whether or not the test passed.
            If Directory.Exists(usersFolder) Then Directory.Delete(usersFolder, True)
        End Try
    End Sub
End Class
