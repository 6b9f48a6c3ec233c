Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>How a media item ends.</summary>
    Public Enum MediaEndingEnum
        NotSet
        FadingEnd
        SharpEnd
        Segueing
    End Enum
End Namespace
