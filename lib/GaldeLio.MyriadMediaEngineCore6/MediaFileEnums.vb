Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>The kinds of file a media item has.</summary>
    Public Enum FileTypeEnum
        AudioFile = 0
        ImageFile = 1
        PreviewFile = 2
    End Enum

    Public Enum FileQualityEnum
        StandardQuality = 0
        PreviewQuality = 1
    End Enum

    ''' <summary>Whether a media item's content was found: not checked yet, missing, or there (a file).</summary>
    Public Enum ContentExistsEnum
        My_NotSet = 0
        No = 1
        OK = 2
        File_IsAFile = OK
    End Enum
End Namespace
