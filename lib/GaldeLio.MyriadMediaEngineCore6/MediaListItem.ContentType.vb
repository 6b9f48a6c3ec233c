Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaListItem
        ''' <summary>The kind of the entry's item (unknown for a pause).</summary>
        Public ReadOnly Property ContentType As MediaContentTypesEnum
            Get
                Return If(MediaItem Is Nothing, MediaContentTypesEnum.eUnknown, MediaItem.ContentType)
            End Get
        End Property
    End Class
End Namespace
