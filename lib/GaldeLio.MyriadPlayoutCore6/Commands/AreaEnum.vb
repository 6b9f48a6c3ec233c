Namespace GaldeLio.MyriadPlayoutCore6.Commands
    ''' <summary>The part of the program a command line addresses: the text before its first dot.</summary>
    Public Enum AreaEnum
        None
        Ai
        Commands
        External
        Remote
        System
        Layouts
        Favourites
        Station
        Media
        Log
        PadView
        LogView
        SegEditView
        MediaItemInfoView
        Qae
        Players
        Recorder
        Hardware
        Mixer
        OnAir
        Splits
    End Enum

    ''' <summary>The script languages a command text can declare on its first line.</summary>
    Public Enum ScriptTypeEnum
        None
        v6_p1
    End Enum
End Namespace
