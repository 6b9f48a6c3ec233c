Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>The timing points of a media item an editor shows as markers; each loop's marker follows LoopMarkersStart in the order of the item's loops.</summary>
    Public Enum MediaItemTimingPointsEnum
        MediaLength
        Intro
        Middle
        Hook
        Extro
        MusicStart
        MusicFinish
        [Loop]
        LoopInfo
        LoopMarkersStart
        Loop01 = LoopMarkersStart
    End Enum
End Namespace
