Namespace GaldeLio.HardCoreClient6
    ''' <summary>
    ''' The state of a hardware line: a GPI/GPO line (Off/On/Pulse), a lamp or key LED (LedOff/LedOn/
    ''' LedFlash, the display colours) or a status a line shows (Idle/Busy/Playing/Fadeout).
    ''' Names that the callers use for one state share its value.
    ''' </summary>
    Public Enum HardwareLineStateEnum
        Unknown = -1
        Off = 0
        [On] = 1
        Pulse = 2
        PulseOnOff = 3
        Flash = 4
        Disabled = 5
        LedOff = Off
        LedOn = [On]
        LedFlash = Flash
        Flashing = Flash
        OnFlash = Flash
        Active = [On]
        Executing = 14
        DisplayOFF = Off
        DisplayON = [On]
        DisplayRED = [On]
        DisplayYELLOW = 6
        Green = 7
        StrobeOff = 8
        StrobeOn = 9
        IdleState = 10
        BusyState = 11
        PlayingState = 12
        FadeoutState = 13
    End Enum

    ''' <summary>What a hardware call gave back.</summary>
    Public Enum HardwareReturnCodeEnum
        Success = 0
        Failed = 1
    End Enum
End Namespace
