Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class MixerInterface
        ''' <summary>How players follow the mixer's faders and buttons; kept in the profile's mixer settings.</summary>
        Public Class BehaviourSettings
            Public Property RestorePreviewOnFaderClose As Boolean = True
            Public Property RecuePlayersOnButtonPress As Boolean
            Public Property RecuePreviewPlayersOnButtonPress As Boolean = True
            Public Property ForceUseFaderStart As Boolean
            Public Property IgnoreMixerEventsInAutoFade As Boolean
        End Class
    End Class
End Namespace
