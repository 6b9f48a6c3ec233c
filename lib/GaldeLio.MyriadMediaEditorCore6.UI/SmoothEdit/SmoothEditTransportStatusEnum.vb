Namespace GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
    ''' <summary>What a media editor's transport is doing.</summary>
    Public Enum SmoothEditTransportStatusEnum
        None
        Initialing
        Loading
        Stopped
        Playing
        Paused
        Seeking
        Recording
    End Enum
End Namespace
