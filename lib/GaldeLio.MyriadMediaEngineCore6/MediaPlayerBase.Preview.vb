Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaPlayerBase
        ''' <summary>A console asked for this player to be previewed (PFL); kept while the player is not yet in preview mode.</summary>
        Public Property RequestPreviewMode As Boolean
    End Class
End Namespace
