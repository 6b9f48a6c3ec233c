Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>Helpers and types the playout programs share.</summary>
    Partial Public Class PlayoutCoreShared
        ''' <summary>
        ''' The screen shape a layout suits. Flags: a layout picker drops Triple (for Normal) or Touch
        ''' to find the next best layout; None suits any screen.
        ''' </summary>
        <Flags>
        Public Enum ScreenAspectRatioEnum
            None = 0
            r4x3 = 1
            Normal = 2
            Triple = 4
            Touch = 8
        End Enum
    End Class
End Namespace
