Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Public Class LocalSyncStartTests

    ''' <summary>The playout program starts the sync program with a quoted profile name, which may hold spaces.</summary>
    <Fact>
    Public Sub QuotedProfileNameReachesTheProfileFolder()
        Dim commandLine = """C:\Myriad\MyriadPlayoutLocalSync6.exe"" /minimised /Profile=""Studio A"" /silent"
        Dim profileName = GetStringSection2(commandLine, "/Profile", "=", False, " ", True)

        Assert.Equal("Studio A", profileName)
        Assert.Contains(IO.Path.Combine("Profiles", "Studio A", "Myriad v6"), MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Version6))
        Assert.Equal("Profile1", GetStringSection2("x.exe /Profile=Profile1 /silent", "/Profile", "=", False, " ", True))
    End Sub

    ''' <summary>Invalidating a cached item reads its location first: a failed read must not pass for an item without one.</summary>
    <Fact>
    Public Sub FailedItemLocationReadThrows()
        Dim database As New MyriadDatabase With {.ServerConnectionString = "Data Source=127.0.0.1,1;Connect Timeout=2", .DatabaseName = "Myriad"}

        Assert.ThrowsAny(Of Exception)(Function() database.Media.ReadItemLocation(5, MyriadCore6.DataLocations.LocationTypeEnum.Cloud, False))
    End Sub
End Class
