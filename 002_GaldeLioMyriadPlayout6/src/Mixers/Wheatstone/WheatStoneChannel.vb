' Groups a mixer channel index with a ChannelState and the player's SLIO settings, each kept in a
' ReadOnly field that only the constructor assigns.
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadPlayoutCore6.MixerInterface

Namespace Mixers.Wheatstone

  Public Class WheatStoneChannel

    Public ReadOnly ChannelState As GaldeLio.MyriadPlayoutCore6.MixerInterface.ChannelState
    Public ReadOnly MixerChannelIndex As Integer
    Public ReadOnly SlioChannelSettings As SlioChannelSettings

    ''' <summary>
    ''' No argument is checked, so state or settings can be stored as Nothing.
    ''' </summary>
    Public Sub New(mixerChannelIndex As Integer, state As GaldeLio.MyriadPlayoutCore6.MixerInterface.ChannelState, settings As SlioChannelSettings)
      Me.ChannelState = state
      Me.MixerChannelIndex = mixerChannelIndex
      Me.SlioChannelSettings = settings
    End Sub
  End Class

End Namespace
