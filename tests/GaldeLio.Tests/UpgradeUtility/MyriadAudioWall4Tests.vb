Imports System.IO
Imports System.Text
Imports GaldeLio.MyriadDatabaseCore6.LegacyMyriad4
Imports GaldeLio.MyriadMediaEngineCore6

''' <summary>
''' Writes binary cart files and checks how MyriadAudioWall4 reads them, fills a MediaItem from them
''' and from a sidecar inf file, and handles missing or short files.
''' </summary>
Public Class MyriadAudioWall4Tests

    ''' <summary>
    ''' Each text field is a fixed 50-byte ASCII block padded with zeros; text longer than 50 bytes
    ''' makes CopyTo throw.
    ''' </summary>
    Private Shared Sub WriteText(writer As BinaryWriter, text As String)
        Dim bytes(49) As Byte
        Encoding.ASCII.GetBytes(text).CopyTo(bytes, 0)
        writer.Write(bytes)
    End Sub

    ''' <summary>
    ''' Layout: title and artist (50 bytes each), category and file type (Int16), total length,
    ''' intro end and extro start (Int32 milliseconds), then a Double OLE date, 124 bytes in all;
    ''' the extended part adds an Int32 category, a 50-byte album and an Int16 year.
    ''' </summary>
    Private Shared Function WriteCart(extended As Boolean) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), $"cart-{Guid.NewGuid:N}.lst")
        Using writer As New BinaryWriter(File.Create(path))
            WriteText(writer, "Cart Title") : WriteText(writer, "Cart Artist")
            writer.Write(CShort(3)) : writer.Write(CShort(2))
            ' The order is total length, then intro end, then extro start, matching the assertions
            ' below.
            writer.Write(185000) : writer.Write(9000) : writer.Write(180000)
            writer.Write(New Date(2009, 5, 4, 10, 30, 0).ToOADate)
            ' In a single-line If every colon-separated statement belongs to Then, so all three
            ' extended writes are skipped together.
            If extended Then writer.Write(12) : WriteText(writer, "Album") : writer.Write(CShort(1999))
        End Using
        Return path
    End Function

    <Fact>
    Public Sub CartFilesReadWithAndWithoutExtendedPart()
        Dim path = WriteCart(True)
        Try
            Dim cart = MyriadAudioWall4.GetCartFromFile(path)
            Assert.Equal("Cart Title", cart.Classic.Title)
            Assert.Equal("Cart Artist", cart.Classic.Artist)
            Assert.Equal(CShort(3), cart.Classic.CategoryNumber)
            Assert.Equal(CShort(2), cart.Classic.FileType)
            Assert.Equal(185000, cart.Classic.TotalFileLength)
            Assert.Equal(180000, cart.Classic.ExtroStart)
            Assert.Equal(New Date(2009, 5, 4, 10, 30, 0), cart.Classic.LastModified)
            Assert.True(cart.HasExtendedInformation)
            ' The extended category (12) is kept apart from the classic one (3).
            Assert.Equal(12, cart.CategoryNumber)
            Assert.Equal("Album", cart.AlbumTitle)
        Finally
            File.Delete(path)
        End Try
        path = WriteCart(False)
        Try
            Dim cart = MyriadAudioWall4.GetCartFromFile(path)
            Assert.False(cart.HasExtendedInformation)
            Assert.Equal(9000, cart.Classic.IntroEnd)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub CartAndInfFileFillTheMediaItem()
        Dim path = WriteCart(True)
        Dim inf = IO.Path.ChangeExtension(path, "inf")
        Try
            Dim item As New MediaItem
            ' With the last argument True the extended part is used: category 12 becomes the
            ' single attribute and the album title is copied. With False the classic category 3 is
            ' used and there is no album.
            Assert.True(MyriadAudioWall4.FillMediaFromCart(MyriadAudioWall4.GetCartFromFile(path), item, True))
            Assert.Equal("Cart Title", item.Title)
            Assert.Equal({"Cart Artist"}, item.ArtistNames.ToArray)
            Assert.Equal(TimeSpan.FromMilliseconds(185000), item.TotalLength)
            Assert.Equal(TimeSpan.FromMilliseconds(180000), item.Extro.Start)
            Assert.Equal(12, item.Attributes.Single.AttributeNumber)
            Assert.Equal("Album", item.AlbumTitle)

            Dim classicOnly As New MediaItem
            Assert.True(MyriadAudioWall4.FillMediaFromCart(MyriadAudioWall4.GetCartFromFile(path), classicOnly, False))
            Assert.Equal(3, classicOnly.Attributes.Single.AttributeNumber)
            Assert.Null(classicOnly.AlbumTitle)
            ' A missing cart file makes FillMediaFromCart return False.
            Assert.False(MyriadAudioWall4.FillMediaFromCart(MyriadAudioWall4.GetCartFromFile(path & ".missing"), New MediaItem, True))

            ' Inf values are expected to override the cart title. "One / Two" splits into two
            ' artists, an empty Composer gives Nothing, and Year fills FirstReleaseYear.
            File.WriteAllLines(inf, {"[Info]", "Title=Better Title", "Artist=One / Two", "Year=1987", "Composer=", "ISRC=GBXXX0000001"})
            MyriadAudioWall4.FillMediaFromInfFile(inf, item)
            Assert.Equal("Better Title", item.Title)
            Assert.Equal({"One", "Two"}, item.ArtistNames.ToArray)
            Assert.Equal(1987, item.FirstReleaseYear)
            Assert.Null(item.Composer)
            Assert.Equal("GBXXX0000001", item.ISRC)
        Finally
            File.Delete(path)
            File.Delete(inf)
        End Try
    End Sub

    <Fact>
    Public Sub MissingOrShortCartFileHasNegativeLength()
        ' A missing file does not throw; it yields a cart with TotalFileLength -1.
        Assert.Equal(-1, MyriadAudioWall4.GetCartFromFile(IO.Path.Combine(IO.Path.GetTempPath(), "no-such-cart.lst")).Classic.TotalFileLength)
        Dim path = IO.Path.GetTempFileName()
        Try
            ' 21 bytes is shorter than the 124-byte classic part, which gives the same -1 result.
            File.WriteAllBytes(path, New Byte(20) {})
            Assert.Equal(-1, MyriadAudioWall4.GetCartFromFile(path).Classic.TotalFileLength)
        Finally
            File.Delete(path)
        End Try
    End Sub
End Class
