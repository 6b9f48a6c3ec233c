Namespace GaldeLio.MyriadAXWrappers
    ''' <summary>The PSQ audio editor control, with the play modes and states the editors use.</summary>
    Public Class PSQAudioEditorAx
        Inherits AxPSqAUDIOEDITOR2Lib.AxAudioEditor2

        ''' <summary>How the editor plays: all, not at all, the selected range, or to the next stop.</summary>
        Public Enum PlayModeEnum
            Play
            PlayOff
            AeRangePlay
            PlayAndStop
        End Enum

        Public Enum PSQAudioEditorStatus
            stopped
            playing
            paused
            recording
        End Enum
    End Class
End Namespace
