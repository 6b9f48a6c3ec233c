Namespace GaldeLio.MyriadCore6
    ''' <summary>The kinds of item a Myriad log or wall can hold.</summary>
    Public Enum MyriadItemTypes
        ''' <summary>
        ''' The values run 0 to 24 with no gaps. None is 19, not 0, so an unset or default
        ''' MyriadItemTypes value is MediaItem rather than None.
        ''' </summary>
        MediaItem = 0
        Jingle = 1
        CartLink = 2
        LiveNewsStream = 3
        NativeLiveNewsStream = 4
        Note = 5
        Command = 6
        VoiceLink = 7
        AnalogueAudio = 8
        AnalogueCart = 9
        Timeline = 10
        CartCommand = 11
        Hour = 12
        Script = 13
        Song = 14
        Advert = 15
        AiVoiceLink = 16
        AllPropsTypes = 17
        Network = 18
        None = 19
        Prerecorded = 20
        Program = 21
        SerialLinks = 22
        Titles = 23
        TransitionOutro = 24
    End Enum
End Namespace
