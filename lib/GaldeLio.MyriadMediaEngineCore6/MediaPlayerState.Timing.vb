Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaPlayerState
        ''' <summary>How far into the item the player is, as its player last told.</summary>
        Public Property PlayedTimeActual As TimeSpan

        ''' <summary>The time left until the item's extro (its end when it has none); zero once past it or with no item.</summary>
        Public ReadOnly Property RemainingTimeToExtro As TimeSpan
            Get
                If MediaItem Is Nothing Then Return TimeSpan.Zero
                Dim extro = If(MediaItem.Extro.Start > TimeSpan.Zero, MediaItem.Extro.Start, MediaItem.Duration)
                Return If(extro > PlayedTimeActual, extro - PlayedTimeActual, TimeSpan.Zero)
            End Get
        End Property

        ''' <summary>Whether completing the active loop jumps to the loop's end.</summary>
        Public ReadOnly Property ActiveLoopHasJumpToEnd As Boolean
            Get
                Return ActiveLoop IsNot Nothing AndAlso ActiveLoop.JumpToEnd
            End Get
        End Property
    End Class
End Namespace
