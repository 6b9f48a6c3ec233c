Imports GaldeLio.Common6

Public Class SqlConnectionSettingsTests

    <Fact>
    Public Sub ConnectionStringRoundTripsLoginAndDatabase()
        Dim settings As New SqlConnectionSettings("Data Source=dalet\SQL;User ID=reader;Password=pw;Initial Catalog=Ignored")
        Assert.Equal("dalet\SQL", settings.ServerNameInstance)
        Assert.Equal(SqlConnectionSettings.AuthenticationModeEnum.UserPassword, settings.AuthenticationMode)
        Dim copy As New SqlConnectionSettings(settings.ConnectionString)
        ' A settings object rebuilt from its own ConnectionString must compare equal.
        Assert.True(copy.Equals(settings))
        Assert.EndsWith(";", settings.ConnectionString)
        Assert.DoesNotContain("Ignored", settings.ConnectionString)
        Assert.Contains("Initial Catalog=Galaxy", settings.GetConnectionString("Galaxy"))

        Dim windows As New SqlConnectionSettings("Data Source=.;Integrated Security=True")
        Assert.Equal(SqlConnectionSettings.AuthenticationModeEnum.Windows, windows.AuthenticationMode)
        ' After the mode is changed by hand, ValidateConnectionString is expected to restore
        ' Windows mode, because the string still says Integrated Security=True.
        windows.AuthenticationMode = SqlConnectionSettings.AuthenticationModeEnum.UserPassword
        windows.ValidateConnectionString()
        Assert.Equal(SqlConnectionSettings.AuthenticationModeEnum.Windows, windows.AuthenticationMode)
    End Sub

    <Fact>
    Public Sub CommandLineSwitchWrittenIsReadBack()
        Dim line = AddStringSection2("/Import42Net", "/SqlServerOverride", "db\P1", "=", False, " ")
        Assert.Equal("/Import42Net /SqlServerOverride=db\P1", line)
        Assert.Equal("db\P1", GetStringSection2(line, "/SqlServerOverride", "=", False, " ", True))
        Assert.Equal("/Import42Net /SqlServerOverride=other", AddStringSection2(line, "/SqlServerOverride", "other", "=", False, " "))
    End Sub
End Class
