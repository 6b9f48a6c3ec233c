Namespace GaldeLio.MyriadCore6
    ''' <summary>Which of a media item's additional details are read or written.</summary>
    <Flags>
    Public Enum MediaItemAdditionalInfoEnum
        None = 0
        Images = 1
        Notes = 2
        Attributes = 4
        ItemInfoEverything = 7
        All = ItemInfoEverything
        AllInfo = ItemInfoEverything
    End Enum
End Namespace
