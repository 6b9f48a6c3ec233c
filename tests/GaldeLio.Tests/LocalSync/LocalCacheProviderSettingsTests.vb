Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadPlayoutLocalSync6
Imports GaldeLio.MyriadSyncCore6
Imports Newtonsoft.Json

Public Class LocalCacheProviderSettingsTests

    ''' <summary>
    ''' The settings file keeps the provider's settings under localCache/settings, as
    ''' LocalSyncSettings writes them; the settings window copies a group through JSON.
    ''' </summary>
    <Fact>
    Public Sub SettingsAndSyncGroupsRoundTripThroughTheSettingsFileAndJson()
        Dim saved As New LocalCacheProviderSettings With {.AutoStart = False, .CheckInterval = TimeSpan.FromSeconds(90), .KeepDeletedRemoteItems = False, .TransferDBBackups = True, .TransferDBBackupsSourcePath = "D:\Backups"}
        ' Two kinds of sync group go in, so reading back must rebuild each as its own class and
        ' keep the saved order.
        saved.MediaSyncItems.Add(New MediaSyncGroupMediaRange With {.MediaStartID = 1000, .MediaEndID = 1999})
        saved.MediaSyncItems.Add(New MediaSyncGroupMediaType With {.MediaItemType = MediaItemTypes.Jingle})
        Dim root As New XElement("syncSettings", New XElement("localCache", saved.ToXElement("settings")))

        Dim loaded As New LocalCacheProviderSettings
        ' Parsing the text rather than passing root checks the saved XML itself, not the object
        ' graph built in memory.
        loaded.ReadFromXElement(XElement.Parse(root.ToString))

        Assert.False(loaded.AutoStart)
        Assert.Equal(TimeSpan.FromSeconds(90), loaded.CheckInterval)
        Assert.False(loaded.KeepDeletedRemoteItems)
        Assert.Equal("D:\Backups", loaded.TransferDBBackupsSourcePath)
        Dim range = Assert.IsType(Of MediaSyncGroupMediaRange)(loaded.MediaSyncItems(0))
        ' The loaded range keeps the saved group's GUID, so a group stays the same group across a
        ' save and a load.
        Assert.Equal({saved.MediaSyncItems(0).GUID, 1000, 1999}, {CObj(range.GUID), range.MediaStartID, range.MediaEndID})
        Assert.Equal(MediaItemTypes.Jingle, Assert.IsType(Of MediaSyncGroupMediaType)(loaded.MediaSyncItems(1)).MediaItemType)
        ' After loading, a range group reports ItemRange as its sync item type.
        Assert.Equal(SyncItemTypesEnum.ItemRange, range.SyncItemType)

        ' A Newtonsoft round trip must keep the GUID and both ends, as copying a group through
        ' JSON relies on it.
        Dim copy = JsonConvert.DeserializeObject(Of MediaSyncGroupMediaRange)(JsonConvert.SerializeObject(range))
        Assert.Equal({range.GUID, 1000, 1999}, {CObj(copy.GUID), copy.MediaStartID, copy.MediaEndID})
    End Sub
End Class
