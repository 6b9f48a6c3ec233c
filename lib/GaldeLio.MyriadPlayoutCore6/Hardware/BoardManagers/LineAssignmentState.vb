Imports GaldeLio.HardCoreClient6

Namespace GaldeLio.MyriadPlayoutCore6.Hardware.BoardManagers
    ''' <summary>A hardware line's state as the board managers count it: Free while nothing drives it.</summary>
    Public Enum LineAssignmentState
        Free = HardwareLineStateEnum.Off
    End Enum
End Namespace
