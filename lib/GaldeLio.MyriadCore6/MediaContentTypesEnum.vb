Namespace GaldeLio.MyriadCore6
    ''' <summary>
    ''' What a media item is. The custom select kinds stand for a choice that is made only when
    ''' the item is about to play.
    ''' </summary>
    Public Enum MediaContentTypesEnum
        eUnknown
        eCustomSelectRotationFromPool
        eCustomSelectRotationFromGroup
        eCustomSelectRotationCollection
        eCustomSelectTypeCollection
        Audio
        Command
        Floor
        Voicetracking
        NotSpecified
        MediaList
        RandomList
        SequenceList
        SmartList
        Advert
        anad
        AdFIL
        Link
        Waveform
        DataFile_AudioSilenceMask
        media
        LiveFeed
        LiveStream
        Placeholder
        Voicetrack
        AudioCart
        Graphic
        PlaylistFile
        SimpleAudio
        RotatingList
    End Enum
End Namespace
