Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>An image of a media item, with its thumbnails.</summary>
    Public Class MediaImage
        Public Enum ImageTypeEnum
            ItemImage
            ThumbSmall
            ThumbMedium
        End Enum

        Public Property Location As String
        Public Property SmallThumbnailLocation As String = ""
        Public Property MediumThumbnailLocation As String = ""
    End Class
End Namespace
