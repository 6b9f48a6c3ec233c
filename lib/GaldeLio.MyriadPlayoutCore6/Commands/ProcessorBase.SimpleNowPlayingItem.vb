Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.Commands
    Partial Public Class ProcessorBase
        ''' <summary>
        ''' A now-playing item as OnAir.GetNowPlayingIds gives it and OnAir.SetNowPlaying (and the REST
        ''' API) take it, in JSON: the media id, title, artist, kind and length.
        ''' </summary>
        Public Class SimpleNowPlayingItem
            Public Property MediaId As Integer
            Public Property Title As String
            Public Property Artist As String
            Public Property ItemType As MyriadItemTypes
            Public Property Duration As TimeSpan

            Public Sub New()
            End Sub

            Public Sub New(item As LogItem)
                MediaId = item.MediaId
                Title = item.ItemTitle
                Artist = String.Join(", ", item.Artists.Select(Function(a) a.ArtistName))
                ItemType = item.ItemType
                Duration = If(item.MediaItem?.Duration, TimeSpan.Zero)
            End Sub

            ''' <summary>Puts the values given over the log item's.</summary>
            Public Sub FillLogItem(item As LogItem)
                If item.MediaItem Is Nothing Then item.MediaItem = New MediaItem With {.MediaId = MediaId}
                If Title > "" Then item.ItemTitle = Title
                If Duration > TimeSpan.Zero Then item.MediaItem.Duration = Duration
                If Artist > "" Then
                    item.Artists.Clear()
                    item.AddArtist(0, Artist)
                End If
                item.ItemType = ItemType
            End Sub
        End Class
    End Class
End Namespace
