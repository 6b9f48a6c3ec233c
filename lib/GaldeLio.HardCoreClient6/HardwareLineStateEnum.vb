Namespace GaldeLio.HardCoreClient6
    ''' <summary>
    ''' The state of a hardware line: a GPI/GPO line (Off/On, Active for a pulse of a given length,
    ''' Pulse), a lamp or key LED (LedOff/LedOn/LedFlash, the display colours) or a status a line
    ''' shows (Idle/Busy/Playing/Fadeout). The lamp names that stand for a plain off, on or flash
    ''' share its value; the display colours have their own.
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
        Active = 15
        Executing = 14
        DisplayOFF = 16
        DisplayON = [On]
        DisplayRED = 17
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
