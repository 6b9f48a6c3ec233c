Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadMedia
        ''' <summary>Where the item's images are; Nothing when the item can't be read.</summary>
        Public Function ReadItemImages(mediaId As Integer) As List(Of MediaImage)
            Return ReadItem(mediaId, True)?.ImageLocations
        End Function
    End Class
End Namespace
