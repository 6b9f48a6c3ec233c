Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class MixerInterface
        ' The on states the Mixer.read_* commands ask for, as the console last reported them.

        Public Overridable Function ReadIsMicLive() As BooleanResult
            Return New BooleanResult(MicLiveActive)
        End Function

        ''' <summary>Whether the fader of the player's channel (player 1 at FirstMyriadChannel) is open.</summary>
        Public Overridable Function ReadMyriadChannelOnOff(playerNumber As Integer) As BooleanResult
            Return ReadChannelOpen(FirstMyriadChannel + playerNumber - 1, playerNumber <= NumberMyriadChannels)
        End Function

        ''' <summary>Whether the fader of the mic's channel (mic 1 at FirstMicChannel) is open.</summary>
        Public Overridable Function ReadMicChannelOnOff(micNumber As Integer) As BooleanResult
            Return ReadChannelOpen(FirstMicChannel + micNumber - 1, micNumber <= NumberMicChannels)
        End Function

        Private Function ReadChannelOpen(index As Integer, isKnown As Boolean) As BooleanResult
            If Not isKnown OrElse index < 0 OrElse index >= ChannelStates.Count Then Return New BooleanResult(False, $"The {MixerType} mixer has no channel {index + 1}.")
            Return New BooleanResult((ChannelStates(index).FaderState And ChannelState.FaderStateFlags.Open) <> 0)
        End Function
    End Class
End Namespace
