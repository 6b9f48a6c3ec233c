Namespace GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
    ''' <summary>How a media editor's waveform view is zoomed.</summary>
    Public Enum SmoothEditZoomModeEnum
        FullAllSounds
        ZoomIn
        ZoomOut
        ToSelection
        ToSelectionStart
        ToSelectionEnd
        Broadcast
    End Enum
End Namespace
