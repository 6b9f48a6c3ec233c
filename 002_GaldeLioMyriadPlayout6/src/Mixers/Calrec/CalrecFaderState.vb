' Plain data holder for one Calrec fader's settings, with no logic of its own.
Namespace Mixers.Calrec
    Public Class CalrecFaderState
        Public Property FaderNumber As Integer
        ''' <summary>
        ''' Nullable, so it stays Nothing until assigned, whereas non-nullable FaderNumber defaults
        ''' to 0 and IsMicChannel to False.
        ''' </summary>
        Public Property Level As Integer?
        Public Property IsOn As Boolean?
        Public Property PflOn As Boolean?
        Public Property Label As String
        Public Property AudioType As Integer?
        Public Property AudioWidth As Integer?
        Public Property CalrecId As Integer?
        Public Property IsMicChannel As Boolean
        Public Property MyriadMixerChannelIndex As Integer
    End Class

End Namespace
