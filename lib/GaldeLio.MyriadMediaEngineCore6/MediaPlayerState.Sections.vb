Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaPlayerState
        ''' <summary>The part of the item being played (intro, middle, ending, a wait...).</summary>
        Public Enum CurrentSectionEnum
            None
            NoSection = None
            Stopped
            PreRoll
            PreIntro
            Intro
            Middle
            Ending
            Extro
            PostExtro
            Mix
            Audio1
            Audio2
            AudioCd
            CueSection2
            PlayToTime
            PostFadeSection
            WaitA
            WaitB
        End Enum

        Partial Public Class PlayerEventArgs
            ''' <summary>The new value an action sets (a volume, or 1/0 for a preview switched on/off).</summary>
            Public Property NewValue As Integer
        End Class

        Public Property CurrentSection As CurrentSectionEnum
        ''' <summary>A close has been asked for and the player hasn't reported it yet.</summary>
        Public Property ClosingInProgress As Boolean

        Public ReadOnly Property IsPlaying As Boolean
            Get
                Return Status = StatusEnum.ePlaying
            End Get
        End Property

        Public ReadOnly Property HasContent As Boolean
            Get
                Return MediaItem IsNot Nothing
            End Get
        End Property
    End Class
End Namespace
