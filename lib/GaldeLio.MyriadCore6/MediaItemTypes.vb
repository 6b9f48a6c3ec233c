Namespace GaldeLio.MyriadCore6
    ''' <summary>The kinds of media item a Myriad database holds.</summary>
    Public Enum MediaItemTypes
        NotSet = 0
        Song = 1
        Jingle = 2
        Commercial = 3
        Sweeper = 4
        Music = 5
        Media = 6
        MediaMusic = 7
        MediaAudio = 8
        VoiceByTracking = 9
        Extro = 10
        Titles = 11
        SerialLinks = 12
        AdvertNetMediaTraffic = 13
        All = -1
    End Enum
End Namespace
