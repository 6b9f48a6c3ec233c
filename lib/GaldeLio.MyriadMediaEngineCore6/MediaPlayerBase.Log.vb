Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaPlayerBase
        ''' <summary>The player's settings from the engine's profile.</summary>
        Public Property Settings As PlayerSettings
        ''' <summary>The reference of the log item the player plays; 0 for an item played by hand.</summary>
        Public Property LogReference As Integer
        ''' <summary>The player has played while its station was on air here.</summary>
        Public Property HasEverBeenOnAir As Boolean
        ''' <summary>When (UTC) the cued item first started playing.</summary>
        Public Property FirstPlayStartDate As Date
    End Class

    Partial Public Class MediaPlayerState
        Partial Public Class PlayerEventArgs
            ''' <summary>The log item reference of the player that acted; 0 for an item played by hand.</summary>
            Public Property LogReference As Integer
            ''' <summary>Set by a handler that has dealt with the action.</summary>
            Public Property Handled As Boolean

            Public ReadOnly Property ActionEventType As ActionEnum
                Get
                    Return Action
                End Get
            End Property
        End Class
    End Class
End Namespace
