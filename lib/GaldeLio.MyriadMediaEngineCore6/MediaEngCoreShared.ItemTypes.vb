Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaEngCoreShared
        ''' <summary>The log item kind that plays a media item: a jingle is logged as a jingle, any other media as a media item.</summary>
        Public Shared Function GetMyriadItemTypeFromMediaItem(mediaItem As MediaItem) As MyriadItemTypes
            If mediaItem IsNot Nothing AndAlso mediaItem.ItemType = MediaItemTypes.Jingle Then Return MyriadItemTypes.Jingle
            Return MyriadItemTypes.MediaItem
        End Function
    End Class
End Namespace
