' Maps a DHD mixer's Ember+ tree (root, device, channel collection) onto classes the Lawo
' EmberPlusSharp model fills in. Each channel reacts to changes in its fader, channel-on and PFL
' parameters by updating a shared ChannelState and reporting opens, closes and button presses to a
' MixerInterface. The handlers do nothing until MixerInterface is assigned. MixerChannelState and
' MixerChannelNumber should therefore be set before it or together with it.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadPlayout6.Mixers.SlowMonitoringPot
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Classes
Imports GaldeLio.MyriadPlayoutCore6.Enums
Imports GaldeLio.MyriadPlayoutCore6.MixerInterface
Imports Lawo.EmberPlusSharp.IO
Imports Lawo.EmberPlusSharp.Model
Imports Lawo.EmberPlusSharp.Model.Application

Namespace Mixers.DHD
    Public Class DHDDeviceRoot : Inherits Root(Of DHDDeviceRoot)

        Public Property Device As DHDDevice

    End Class

    Public NotInheritable Class DHDDevice : Inherits FieldNode(Of DHDDevice)

        Public Property Channels As CollectionNode(Of Channel)

    End Class

    Public NotInheritable Class Channel : Inherits FieldNode(Of Channel)
        Public Active As BooleanParameter

        Public Label As StringParameter

        Public WithEvents Fader As IntegerParameter

        Private Sub Fader_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles Fader.PropertyChanged
            If Not MixerInterface Is Nothing Then
                UpdateFaderState()
            End If
        End Sub


        Private Sub UpdateFaderState()
            ' The fader counts as open when its value is above the parameter's Minimum, or above
            ' -16000 when no minimum is reported. MIC_ON follows Channel_ON.
            Dim newFaderFlags As ChannelState.FaderStateFlags = ChannelState.FaderStateFlags.NONE

            'Fader
            If Fader.Value > Fader.Minimum.GetValueOrDefault(-16000) Then
                newFaderFlags = newFaderFlags Or ChannelState.FaderStateFlags.FADER_OPEN
            End If

            'Mic
            If IsMicChannel Then
                'only for mic channels here
                If Channel_ON.Value Then
                    newFaderFlags = newFaderFlags Or ChannelState.FaderStateFlags.MIC_ON
                End If
            Else
                If Channel_ON.Value Then
                    newFaderFlags = newFaderFlags Or ChannelState.FaderStateFlags.MIC_ON
                End If
            End If

            ' The mixer is told about a close only if the previous state still had a flag. For
            ' example, a state of FADER_OPEN followed by the fader reaching its minimum with the
            ' channel off gives one FaderClosed call, and further changes in that state send
            ' nothing.
            If Not CBool(newFaderFlags And ChannelState.FaderStateFlags.MIC_ON) AndAlso Not CBool(newFaderFlags And ChannelState.FaderStateFlags.FADER_OPEN) Then
                'neither fader nor mic on
                If CBool(MixerChannelState.FaderState And ChannelState.FaderStateFlags.FADER_OPEN) OrElse CBool(MixerChannelState.FaderState And ChannelState.FaderStateFlags.MIC_ON) Then
                    'fader or mic was still on, needs closing
                    MixerInterface.FaderClosed(MixerChannelNumber, False, False)
                End If
            Else
                'either fader or mic on, check if we need to set state in MCR
                If (CInt(MixerChannelState.FaderState And newFaderFlags) <> CInt(newFaderFlags)) Then
                    'we need to update the flags
                    MixerInterface.FaderOpened(MixerChannelNumber, Fader.Value > Fader.Minimum.GetValueOrDefault(-16000), Channel_ON.Value)
                End If
            End If
        End Sub

        Public WithEvents PFL As BooleanParameter

        Private Sub PFL_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles PFL.PropertyChanged
            If Not MixerInterface Is Nothing Then
                ___BRDebug.Append(String.Format("DHDMixer:PFL_PropertyChanged.{0}", PFL.Value), DebugMode.Mixers, DebugIndent.None)
                Dim paramBool As BooleanParameter = TryCast(sender, BooleanParameter)
                ' PFL changes only update IsPreFadeActive and make no MixerInterface call.
                MixerChannelState.IsPreFadeActive = paramBool.Value
            End If
        End Sub

        Public WithEvents Channel_ON As BooleanParameter

        Private Sub Channel_ON_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles Channel_ON.PropertyChanged
            If Not MixerInterface Is Nothing Then
                ___BRDebug.Append(String.Format("DHDMixer:Channel_ON_PropertyChanged.{0}", Channel_ON.Value), DebugMode.Mixers, DebugIndent.None)
                ' The button press is reported before the fader state is recomputed.
                MixerInterface.ChannelButtonPressed(MixerChannelNumber, Channel_ON.Value)
                UpdateFaderState()
            End If
        End Sub

        Public Faderstart As BooleanParameter


        ''' <summary>
        ''' These are assigned outside the Ember+ model. UpdateFaderState reads MixerChannelState,
        ''' so it must not be Nothing once MixerInterface is set.
        ''' </summary>
        Public MixerChannelNumber As Integer
        Public MixerChannelState As ChannelState
        Public MixerInterface As MixerInterface
        Public IsMicChannel As Boolean
    End Class

End Namespace
