Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class MixerInterface
        ''' <summary>A channel's fader state changed: the channel (from 0) and its state now.</summary>
        Public Class ChannelChangeEventArgs
            Inherits EventArgs

            Public ReadOnly Property ChannelIndex As Integer
            Public ReadOnly Property ChannelState As ChannelState

            Public Sub New(channelIndex As Integer, channelState As ChannelState)
                Me.ChannelIndex = channelIndex
                Me.ChannelState = channelState
            End Sub
        End Class

        ''' <summary>A microphone went live, or the last live one closed.</summary>
        Public Class MicLiveActiveChangeEventArgs
            Inherits EventArgs

            Public ReadOnly Property MicLiveActive As Boolean

            Public Sub New(micLiveActive As Boolean)
                Me.MicLiveActive = micLiveActive
            End Sub
        End Class

        Public Event ChannelFaderStateChangeEvent(sender As MixerInterface, e As ChannelChangeEventArgs)
        Public Event MicLiveActiveChangeEvent(sender As MixerInterface, e As MicLiveActiveChangeEventArgs)

        ''' <summary>
        ''' Marks an open microphone channel MicLiveActive, tells the channel's followers, and tells
        ''' them when the mics as a whole go live or dead (through MicLiveActive).
        ''' </summary>
        Private Sub NotifyChannelFaderStateChange(index As Integer)
            Dim state = ChannelStates(index)
            Dim isMic = index >= FirstMicChannel AndAlso index < FirstMicChannel + NumberMicChannels
            If isMic AndAlso (state.FaderState And ChannelState.FaderStateFlags.Open) <> 0 Then
                state.FaderState = state.FaderState Or ChannelState.FaderStateFlags.MicLiveActive
            Else
                state.FaderState = state.FaderState And Not ChannelState.FaderStateFlags.MicLiveActive
            End If
            RaiseEvent ChannelFaderStateChangeEvent(Me, New ChannelChangeEventArgs(index, state))

            If NumberMicChannels > 0 Then MicLiveActive = ChannelStates.Skip(FirstMicChannel).Take(NumberMicChannels).Any(Function(c) (c.FaderState And ChannelState.FaderStateFlags.MicLiveActive) <> 0)
        End Sub
    End Class
End Namespace
