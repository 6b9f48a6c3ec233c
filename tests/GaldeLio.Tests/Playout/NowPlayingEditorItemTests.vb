Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6

Public Class NowPlayingEditorItemTests

    <Fact>
    Public Sub EditingTheThirdArtistOfAnItemWithoutArtistsKeepsTheFirstTwoBlank()
        ' The LogItem starts with no artists.
        Dim item As New NowPlayingEditorItem(0, New LogItem)
        item.Artist3Name = "Third"
        ' Setting the third artist pads the list with two blank artists, so the new name sits at
        ' position three and the first name reads back as empty.
        Assert.Equal({"", "", "Third"}, item.LogItem.Artists.Select(Function(a) a.ArtistName).ToArray)
        Assert.Equal("", item.Artist1Name)
        Assert.Equal("Third", item.Artist3Name)
    End Sub

    <Fact>
    Public Sub ChoosingJingleMakesTheLogItemAJingle()
        Dim item As New NowPlayingEditorItem(1, New LogItem)
        Assert.NotNull(item.LogItem.MediaItem)
        ' The command takes a MediaItemTypes value and sets both the media item's type and the log
        ' item's own item type.
        item.SelectItemTypeCommand.Execute(MediaItemTypes.Jingle)
        Assert.Equal(MediaItemTypes.Jingle, item.LogItem.MediaItem.ItemType)
        Assert.Equal(MyriadItemTypes.Jingle, item.LogItem.ItemType)
    End Sub
End Class
