Imports System.Threading.Tasks

Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class MixerInterface
        ' The console's channels read and written by the Mixer.* commands. A console that can't do
        ' one answers False with the reason.

        Protected Function NotSupported(what As String) As BooleanResult
            ' Builds the failure that each unsupported command returns. For example, MixerType
            ' "Demo" with what "switch a mic channel" gives "The Demo mixer can't switch a mic
            ' channel."
            Return New BooleanResult(False, $"The {MixerType} mixer can't {what}.")
        End Function

        ''' <summary>
        ''' Console-channel commands take the console's own identifier string rather than an index;
        ''' without an override they fail with the reason.
        ''' </summary>
        Public Overridable Function ReadConsoleChannelOnOff(channelIdentifier As String) As BooleanResult
            Return NotSupported("read a console channel's on state")
        End Function

        Public Overridable Function ReadConsoleChannelPFL(channelIdentifier As String) As BooleanResult
            Return NotSupported("read a console channel's PFL")
        End Function

        Public Overridable Function ReadConsoleChannelFaderPosition(channelIdentifier As String) As DoubleResult
            ' Only FailMessage is set, taken from the same NotSupported text, so fader reads fail
            ' with the same wording as the Boolean ones. The other members keep the DoubleResult
            ' defaults.
            Return New DoubleResult With {.FailMessage = NotSupported("read a console channel's fader").FailMessage}
        End Function

        Public Overridable Function ReadMyriadChannelFaderPosition(playerNumber As Integer) As DoubleResult
            Return New DoubleResult With {.FailMessage = NotSupported("read a player channel's fader").FailMessage}
        End Function

        Public Overridable Function ReadMicChannelFaderPosition(micNumber As Integer) As DoubleResult
            Return New DoubleResult With {.FailMessage = NotSupported("read a mic channel's fader").FailMessage}
        End Function

        ''' <summary>Whether the PFL of the player's channel (from 1) is on, as the console last reported it.</summary>
        Public Overridable Function ReadMyriadChannelPFL(playerNumber As Integer) As BooleanResult
            ' Player numbers count from 1 while channels count from 0: with FirstMyriadChannel 8,
            ' player 3 is channel 8 + 3 - 1 = 10. Numbers outside 1 to NumberMyriadChannels fail
            ' before any index is built.
            If playerNumber < 1 OrElse playerNumber > NumberMyriadChannels Then Return New BooleanResult(False, $"The {MixerType} mixer has no channel for player {playerNumber}.")
            Return ReadChannelPFL(FirstMyriadChannel + playerNumber - 1)
        End Function

        ''' <summary>Whether the PFL of the microphone's channel (from 1) is on, as the console last reported it.</summary>
        Public Overridable Function ReadMicChannelPFL(micNumber As Integer) As BooleanResult
            ' Microphones use the same mapping: with FirstMicChannel 2, mic 1 is channel 2 and mic
            ' 2 is channel 3.
            If micNumber < 1 OrElse micNumber > NumberMicChannels Then Return New BooleanResult(False, $"The {MixerType} mixer has no microphone channel {micNumber}.")
            Return ReadChannelPFL(FirstMicChannel + micNumber - 1)
        End Function

        Private Function ReadChannelPFL(index As Integer) As BooleanResult
            ' ChannelStates is only as long as Initialise (or the console) has made it, so an
            ' index that fits NumberChannels can still fail before Initialise. The message counts
            ' channels from 1.
            If index < 0 OrElse index >= ChannelStates.Count Then Return New BooleanResult(False, $"The {MixerType} mixer has not reported channel {index + 1}.")
            ' Reads the stored IsPreFadeActive flag without asking the console, so the answer is
            ' only as fresh as the last report.
            Return New BooleanResult(ChannelStates(index).IsPreFadeActive)
        End Function

        Public Overridable Function WriteConsoleChannelOnOff(channelIdentifier As String, newState As Boolean) As BooleanResult
            Return NotSupported("switch a console channel")
        End Function

        Public Overridable Function WriteConsoleChannelFaderPosition(channelIdentifier As String, newPosition As Double) As BooleanResult
            Return NotSupported("move a console channel's fader")
        End Function

        ''' <summary>
        ''' Task.FromResult wraps the failure in a task that is already complete, so awaiting a
        ''' write that isn't overridden returns at once.
        ''' </summary>
        Public Overridable Function WriteConsoleChannelPFLAsync(channelIdentifier As String, newState As Boolean) As Task(Of BooleanResult)
            Return Task.FromResult(NotSupported("set a console channel's PFL"))
        End Function

        ''' <summary>
        ''' Player and mic writes take numbers from 1, like the reads above. An override has to map
        ''' them to channel indexes itself, as ReadMyriadChannelPFL does.
        ''' </summary>
        Public Overridable Function WriteMyriadChannelOnOffAsync(playerNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
            Return Task.FromResult(NotSupported("switch a player channel"))
        End Function

        Public Overridable Function WriteMyriadChannelPFLAsync(playerNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
            Return Task.FromResult(NotSupported("set a player channel's PFL"))
        End Function

        Public Overridable Function WriteMyriadChannelFaderPositionAsync(playerNumber As Integer, newPosition As Double) As Task(Of BooleanResult)
            Return Task.FromResult(NotSupported("move a player channel's fader"))
        End Function

        Public Overridable Function WriteMicChannelOnOffAsync(micNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
            Return Task.FromResult(NotSupported("switch a mic channel"))
        End Function

        Public Overridable Function WriteMicChannelPFLAsync(micNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
            Return Task.FromResult(NotSupported("set a mic channel's PFL"))
        End Function

        Public Overridable Function WriteMicChannelFaderPositionAsync(micNumber As Integer, newPosition As Double) As Task(Of BooleanResult)
            Return Task.FromResult(NotSupported("move a mic channel's fader"))
        End Function
    End Class
End Namespace
