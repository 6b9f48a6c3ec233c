Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>An artist of an item: its database id (0 where it has none) and its name.</summary>
    Public Class ArtistInfo
        Public Property ArtistId As Integer
        Public Property ArtistName As String

        Public Sub New(artistId As Integer, artistName As String)
            Me.ArtistId = artistId
            Me.ArtistName = artistName
        End Sub
    End Class
End Namespace
