Namespace GaldeLio.Common6
    ''' <summary>How much a part writes to the debug log, from nothing to every detail.</summary>
    Public Enum DebugModeEnum
        Off
        General
        DebugWithDetail
    End Enum
End Namespace
