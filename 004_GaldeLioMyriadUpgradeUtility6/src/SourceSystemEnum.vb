''' <summary>The playout systems the utility imports from; one button of SelectSystemWindow each.</summary>
Public Enum SourceSystemEnum
    Myriad4
    FortyTwoNet
    Dalet
    EncoDAD
    PlayoutONE
    PlayItLive
    mAirList
    RCSSelector
End Enum
