Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class QaeBaseItem
        ''' <summary>What a request to cue an item came to: nothing, a cue, or a cue it already had.</summary>
        Public Enum CueResultEnum
            None
            Cued
            AlreadyCued
        End Enum
    End Class
End Namespace
