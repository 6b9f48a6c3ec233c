Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaListItem
        ''' <summary>The entry's item's kind; unknown for a pause.</summary>
        Public ReadOnly Property ContentType As MediaContentTypesEnum
            Get
                Return If(MediaItem?.ContentType, MediaContentTypesEnum.eUnknown)
            End Get
        End Property
    End Class
End Namespace
