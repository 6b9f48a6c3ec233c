Namespace GaldeLio.Common6
    ''' <summary>What ran a command: a menu, a hardware input, or anything else.</summary>
    Public Enum DelegateCommandCallerTypeEnum
        DcctOther
        Menu
        HardwareEvent
    End Enum
End Namespace
