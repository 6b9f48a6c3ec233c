Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class MixerInterface
        ' The on states the Mixer.* read commands ask for, as the console last reported its channels.

        ''' <summary>Whether any microphone is live.</summary>
        Public Overridable Function ReadIsMicLive() As BooleanResult
            Return New BooleanResult(MicLiveActive)
        End Function

        ''' <summary>Whether the fader of the player's channel (from 1) is open.</summary>
        Public Overridable Function ReadMyriadChannelOnOff(playerNumber As Integer) As BooleanResult
            If playerNumber < 1 OrElse playerNumber > NumberMyriadChannels Then Return New BooleanResult(False, $"The {MixerType} mixer has no channel for player {playerNumber}.")
            Return ReadChannelOpen(FirstMyriadChannel + playerNumber - 1)
        End Function

        ''' <summary>Whether the fader of the microphone's channel (from 1) is open.</summary>
        Public Overridable Function ReadMicChannelOnOff(micNumber As Integer) As BooleanResult
            If micNumber < 1 OrElse micNumber > NumberMicChannels Then Return New BooleanResult(False, $"The {MixerType} mixer has no microphone channel {micNumber}.")
            Return ReadChannelOpen(FirstMicChannel + micNumber - 1)
        End Function

        Private Function ReadChannelOpen(index As Integer) As BooleanResult
            If index < 0 OrElse index >= ChannelStates.Count Then Return New BooleanResult(False, $"The {MixerType} mixer has not reported channel {index + 1}.")
            Return New BooleanResult((ChannelStates(index).FaderState And ChannelState.FaderStateFlags.Open) <> 0)
        End Function
    End Class
End Namespace
