Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>
    ''' The values a player's section notification carries: one range marks the now playing part of
    ''' an item at an index (start + index) as current, the range after it ends that part.
    ''' </summary>
    Public Enum MediaItemTimingPositionNotificationEnum
        CurrentSectionNowPlayingItemTimes0To999Start = 10000
        CurrentSectionNowPlayingItemTimes0To999End = 10999
        CurrentSectionNowPlayingItemTimes1000PlusStart = 11000
    End Enum

    ''' <summary>The parts of an item in playing order, as a player's current section is compared with them.</summary>
    Public Enum MediaItemSubSectionEnum
        Intro = MediaPlayerState.CurrentSectionEnum.Intro
        Extro = MediaPlayerState.CurrentSectionEnum.Extro
    End Enum
End Namespace
