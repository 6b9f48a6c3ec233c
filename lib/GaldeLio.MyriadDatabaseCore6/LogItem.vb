Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>An item of a station's log: the media it plays, its kind and the artists shown for it.</summary>
    Partial Public Class LogItem
        Public Property MediaItem As MediaItem
        Public Property ItemType As MyriadItemTypes
        Public Property Artists As New List(Of ArtistInfo)

        Public Sub AddArtist(artistId As Integer, artistName As String)
            Artists.Add(New ArtistInfo(artistId, artistName))
        End Sub
    End Class
End Namespace
