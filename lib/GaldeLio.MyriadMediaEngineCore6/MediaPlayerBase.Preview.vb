Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaPlayerBase
        ''' <summary>A console asked for this player to be previewed (PFL); kept while the player is not yet in preview mode.</summary>
        Public Property RequestPreviewMode As Boolean

        ''' <summary>The player plays to the preview (PFL) output; a change is told as PreviewModeChanged, NewValue 1 for on, 0 for off.</summary>
        Public Property PreviewMode As Boolean
            Get
                Return _PreviewMode
            End Get
            Set(value As Boolean)
                If _PreviewMode = value Then Return
                _PreviewMode = value
                RaiseActionEvent(New PlayerEventArgs With {.Action = PlayerEventArgs.ActionEnum.PreviewModeChanged, .NewValue = If(value, 1, 0), .MediaItem = State.MediaItem, .LogReference = LogReference})
            End Set
        End Property
        Private _PreviewMode As Boolean
    End Class
End Namespace
