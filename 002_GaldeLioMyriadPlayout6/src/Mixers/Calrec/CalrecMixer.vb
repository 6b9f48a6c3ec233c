' Connects the playout mixer interface to a Calrec console through a CalrecCscpClient and keeps
' cached fader states for the configured mic and Myriad channels. Setting ConnectionSettings fixes
' the channel counts and the shared index layout. StartConnectionAsync then builds the two slot
' lists from the same identifiers and opens the client, whose Connected event requests each
' fader's state. Console on/off and level events become FaderOpened and FaderClosed calls on those
' indexes and refresh MicLiveActive. Write methods update the cached state and send the command,
' media engine play, stop and pause events drive the Myriad channels' on/off, and StopConnection
' drops the client and resets every channel state.
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.MixerHelpers
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports Newtonsoft.Json

Namespace Mixers.Calrec


Public Class CalrecMixer

    Inherits MixerInterface

    ''' <summary>
    ''' These defaults give eight channels, with mics at 0 to 3 and Myriad channels at 4 to 7. They
    ''' hold only until ConnectionSettings is set, which recomputes all five counts together.
    ''' </summary>
    Private _NumberChannels As Short = 8
    Public Overrides ReadOnly Property NumberChannels As Short
        Get
            Return _NumberChannels
        End Get
    End Property

    Private _FirstMicChannel As Short = 0
    Public Overrides ReadOnly Property FirstMicChannel As Short
        Get
            Return _FirstMicChannel
        End Get
    End Property

    Private _NumberMicChannels As Short = 4
    Public Overrides ReadOnly Property NumberMicChannels As Short
        Get
            Return _NumberMicChannels
        End Get
    End Property

    Private _FirstMyriadChannel As Short = 4
    Public Overrides ReadOnly Property FirstMyriadChannel As Short
        Get
            Return _FirstMyriadChannel
        End Get
    End Property

    Private _NumberMyriadChannels As Short = 4
    Public Overrides ReadOnly Property NumberMyriadChannels As Short
        Get
            Return _NumberMyriadChannels
        End Get
    End Property

    Private _MixerType As String = "Calrec"
    Public Overrides ReadOnly Property MixerType As String
        Get
            Return _MixerType
        End Get
    End Property

    ''' <summary>
    ''' Settings are stored as an object and exposed as JSON text. The getter serializes on every
    ''' call, so callers get a string and never the stored object.
    ''' </summary>
    Private _ConnectionSettings As New CalrecConnectionSettings
    Public Overrides Property ConnectionSettings As String
        Get
            Return JsonConvert.SerializeObject(_ConnectionSettings)
        End Get
        Set(value As String)
            ' Text that throws while parsing is swallowed here, so the previous settings and
            ' channel counts stay in force.
            Try

                Dim newSettings = JsonConvert.DeserializeObject(Of CalrecConnectionSettings)(value)
                ' The JSON text null deserializes to Nothing, which is replaced by default
                ' settings so the field is never left empty.
                If newSettings Is Nothing Then newSettings = New CalrecConnectionSettings

                _ConnectionSettings = newSettings
                ' The total counts blank identifiers too, because each blank one still keeps a
                ' slot in the lists built by StartConnectionAsync.
                _NumberChannels = _ConnectionSettings.MicChannelIdentifiers.Count + _ConnectionSettings.MyriadChannelIdentifiers.Count
                If HasItems(_ConnectionSettings.MicChannelIdentifiers) Then
                    _FirstMicChannel = 0
                    _NumberMicChannels = _ConnectionSettings.MicChannelIdentifiers.Count
                Else
                    ' -1 marks that there are no mic channels, and the count of zero keeps every
                    ' mic number out of range.
                    _FirstMicChannel = -1
                    _NumberMicChannels = 0
                End If
                If HasItems(_ConnectionSettings.MyriadChannelIdentifiers) Then
                    ' Myriad channels follow the mic channels in one shared index space. For
                    ' example, 2 mic identifiers and 3 Myriad identifiers give mics at 0 to 1,
                    ' Myriad channels at 2 to 4, and NumberChannels 5. With no mics they start at 0.
                    _FirstMyriadChannel = NumberMicChannels
                    _NumberMyriadChannels = _ConnectionSettings.MyriadChannelIdentifiers.Count
                Else
                    _FirstMyriadChannel = -1
                    _NumberMyriadChannels = 0
                End If
                ' Raised with no property name, and only after every count is updated, so
                ' listeners see a consistent layout.
                NotifyPropertyChanged(Nothing)

            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Each list has one slot per configured identifier, in configuration order, and a blank
    ''' identifier's slot holds Nothing. Both are rebuilt by StartConnectionAsync and indexed by the
    ''' 1-based mic or player number minus one.
    ''' </summary>
    Private ReadOnly _MicChannels As New List(Of CalrecFaderState)
    Private ReadOnly _MyriadChannels As New List(Of CalrecFaderState)

    Public Overrides Function ReadMyriadChannelPFL(playerNumber As Integer) As BooleanResult
        ' Player numbers are 1-based. Player N is the Nth entry of _MyriadChannels, which holds
        ' the identifiers in configuration order, with Nothing for a blank one.
        If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then
            Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
        End If

        Try
            ' A blank slot holds Nothing, and a fader whose PFL state has not been received has no
            ' value. Either case throws here and comes back as a failure through the Catch.
            Dim myFaderState As CalrecFaderState = _MyriadChannels(playerNumber - 1)
            Return New BooleanResult(myFaderState.PflOn.Value)

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("reading the channel PFL state", ex, True, False)
            Return New BooleanResult(failMessage, ex)

        End Try
    End Function

    Public Overrides Function ReadMyriadChannelFaderPosition(playerNumber As Integer) As DoubleResult
        If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then
            Return New DoubleResult() With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
        End If

        Try
            ' A blank slot, or a level not yet received, throws here and is returned as a failure
            ' by the Catch below.
            Dim myFaderState As CalrecFaderState = _MyriadChannels(playerNumber - 1)
            Return New DoubleResult(myFaderState.Level.Value)

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError(DatabaseResources.ReadingMyriadChannelFaderPositionText, ex, True, False)
            Return New DoubleResult(failMessage, ex)

        End Try
    End Function

    ''' <summary>
    ''' Mic numbers are 1-based over _MicChannels, so mic 1 is index 0. The out-of-range message is
    ''' the same text the player methods use.
    ''' </summary>
    Public Overrides Function ReadMicChannelPFL(micNumber As Integer) As BooleanResult
        If Not IsInRange(micNumber, 1, _MicChannels.Count) Then
            Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
        End If

        Try
            Dim myFaderState As CalrecFaderState = _MicChannels(micNumber - 1)
            Return New BooleanResult(myFaderState.PflOn.Value)

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("reading the channel PFL state", ex, True, False)
            Return New BooleanResult(failMessage, ex)

        End Try
    End Function

    Public Overrides Function ReadMicChannelFaderPosition(micNumber As Integer) As DoubleResult
        If Not IsInRange(micNumber, 1, _MicChannels.Count) Then
            Return New DoubleResult() With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
        End If

        Try
            ' As for players, a blank mic slot or an unset level ends in the Catch and not in a
            ' value.
            Dim myFaderState As CalrecFaderState = _MicChannels(micNumber - 1)
            Return New DoubleResult(myFaderState.Level.Value)

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError(GeneralResources.ReadingMicChannelFaderPositionText, ex, True, False)
            Return New DoubleResult(failMessage, ex)

        End Try
    End Function

    ''' <summary>
    ''' Console reads find the fader by its console number and not by slot, so any fader the client
    ''' holds can be read. A fader whose PFL state has not arrived yet is reported as not found.
    ''' </summary>
    Public Overrides Function ReadConsoleChannelPFL(channelIdentifier As String) As BooleanResult
        Dim mySourceFader As CalrecFaderState = FindCalrecDeviceChannelByIdentifier(channelIdentifier)
        If mySourceFader Is Nothing OrElse mySourceFader.PflOn Is Nothing Then
            Return New BooleanResult() With {.FailMessage = GeneralResources.ChannelNotFoundText}
        End If
        Return New BooleanResult(mySourceFader.PflOn.Value)
    End Function

    Public Overrides Function ReadConsoleChannelOnOff(channelIdentifier As String) As BooleanResult
        Dim mySourceFader As CalrecFaderState = FindCalrecDeviceChannelByIdentifier(channelIdentifier)
        ' The fader must exist and must have an on state received from the console before a value
        ' is returned.
        If mySourceFader Is Nothing OrElse mySourceFader.IsOn Is Nothing Then
            Return New BooleanResult() With {.FailMessage = GeneralResources.ChannelNotFoundText}
        End If
        Return New BooleanResult(mySourceFader.IsOn.Value)
    End Function

    ''' <summary>
    ''' The cached IsOn is set right after the command is started, so reads return the new value
    ''' without waiting for the console's event.
    ''' </summary>
    Public Overrides Function WriteConsoleChannelOnOff(channelIdentifier As String, newState As Boolean) As BooleanResult
        Dim mySourceFader As CalrecFaderState = FindCalrecDeviceChannelByIdentifier(channelIdentifier)
        If mySourceFader Is Nothing Then
            Return New BooleanResult() With {.FailMessage = GeneralResources.ChannelNotFoundText}
        Else
            Try
                ___BRDebug.Append($"CalrecMixer:WriteConsoleChannelOnOff: setting Calrec.({channelIdentifier}).Channel_ON={newState}", 10, 0)
                _Mixer.SetFaderChannelOnAsync(CInt(channelIdentifier), newState)
                mySourceFader.IsOn = newState
                Return BooleanResult.TrueResult
            Catch ex As Exception
                Dim failMessage As String = ___BRDebug.ReportError(GeneralResources.TurningChannelOnOffText, ex, True, False)
                Return New BooleanResult(failMessage, ex)
            End Try
        End If
    End Function

    Public Overrides Function ReadConsoleChannelFaderPosition(channelIdentifier As String) As DoubleResult
        Dim mySourceFader As CalrecFaderState = FindCalrecDeviceChannelByIdentifier(channelIdentifier)
        If mySourceFader Is Nothing OrElse mySourceFader.Level Is Nothing Then
            Return New DoubleResult() With {.FailMessage = GeneralResources.ChannelNotFoundText}
        End If
        Return New DoubleResult(mySourceFader.Level.Value)
    End Function

    Public Overrides Function WriteConsoleChannelFaderPosition(channelIdentifier As String, newPosition As Double) As BooleanResult
        ' Like the on/off write, this looks the fader up by console number and updates the cached
        ' level after starting the send.
        Dim mySourceFader As CalrecFaderState = FindCalrecDeviceChannelByIdentifier(channelIdentifier)
        If mySourceFader Is Nothing Then
            Return New BooleanResult() With {.FailMessage = GeneralResources.ChannelNotFoundText}
        Else
            Try
                _Mixer.SetFaderLevelAsync(CInt(channelIdentifier), newPosition)
                mySourceFader.Level = newPosition
                Return BooleanResult.TrueResult
            Catch ex As Exception
                Dim failMessage As String = ___BRDebug.ReportError("setting the channel fader position", ex, True, False)
                Return New BooleanResult(failMessage, ex)
            End Try
        End If
    End Function

    ''' <summary>
    ''' WithEvents wires the handlers below to whichever client is assigned. Assigning Nothing
    ''' detaches them.
    ''' </summary>
    Private WithEvents _Mixer As CalrecCscpClient
    ''' <summary>
    ''' This stays True until the first Connected event, which turns off each Myriad fader channel
    ''' once. On reconnects the channels are left as the console has them.
    ''' </summary>
    Private _IsFirstConnection As Boolean = True

#Region "Mixer events"

    ''' <summary>
    ''' When a channel turns on, FaderOpened gets whether the cached level is above zero, and a
    ''' missing level counts as zero. Turning off always closes the channel index.
    ''' </summary>
    Private Sub _Mixer_FaderChannelOnOffChanged(fader As CalrecFaderState, isOn As Boolean) Handles _Mixer.FaderChannelOnOffChanged
        If isOn Then
            FaderOpened(fader.MyriadMixerChannelIndex, fader.Level.GetValueOrDefault > 0, True)
        Else
            FaderClosed(fader.MyriadMixerChannelIndex, False, False)
        End If

        ' Determine whether lines need to be flashed or unflashed
        If fader.IsMicChannel = True Then
            ' MicLiveActive is true while any non-blank mic slot is on with a level above zero. A
            ' blank slot or a missing level never counts.
            MicLiveActive = _MicChannels.Any(Function(c) c IsNot Nothing AndAlso c.IsOn = True AndAlso c.Level > 0 AndAlso c.IsOn)
        End If
    End Sub

    ''' <summary>
    ''' A level above zero opens the channel index with that level and the cached on state. Zero
    ''' closes it, so a fader pulled down is treated as closed even while its channel is on.
    ''' </summary>
    Private Sub _Mixer_FaderLevelChanged(fader As CalrecFaderState, level As Integer) Handles _Mixer.FaderLevelChanged
        If level > 0 Then
            FaderOpened(fader.MyriadMixerChannelIndex, level, fader.IsOn.GetValueOrDefault)
        Else
            FaderClosed(fader.MyriadMixerChannelIndex, False, fader.IsOn.GetValueOrDefault)
        End If

        ' Determine whether lines need to be flashed or unflashed
        If fader.IsMicChannel = True Then
            ' Uses the same MicLiveActive rule as the on/off handler, so level and on/off changes
            ' agree on when mics are live.
            MicLiveActive = _MicChannels.Any(Function(c) c IsNot Nothing AndAlso c.IsOn = True AndAlso c.Level > 0 AndAlso c.IsOn)
        End If
    End Sub

    ''' <summary>
    ''' These handlers take no action, so protocol errors, assignments, labels and PFL changes from
    ''' the console do not alter any channel state here.
    ''' </summary>
    Private Sub _Mixer_ProtocolError(message As String) Handles _Mixer.ProtocolError
    End Sub

    Private Sub _Mixer_FaderAssignmentReceived(fader As CalrecFaderState, audioType As Integer, audioWidth As Integer, calrecId As Integer) Handles _Mixer.FaderAssignmentReceived
    End Sub

    Private Sub _Mixer_FaderLabelReceived(fader As CalrecFaderState, label As String) Handles _Mixer.FaderLabelReceived
    End Sub

    Private Sub _Mixer_FaderPflChanged(fader As CalrecFaderState, pflOn As Boolean) Handles _Mixer.FaderPflChanged
    End Sub

#End Region  ' Mixer events

#Region "Mixer methods"

    ''' <summary>
    ''' Identifiers are console fader numbers as text, looked up in the client's FaderState
    ''' dictionary. The function returns Nothing before a connection, after StopConnection, or for a
    ''' number the client does not hold. CInt throws on text that is not numeric.
    ''' </summary>
    Private Function FindCalrecDeviceChannelByIdentifier(channelIdentifier As String) As CalrecFaderState
        If _Mixer Is Nothing Then Return Nothing
        If Not _Mixer.FaderState.ContainsKey((CInt(channelIdentifier))) Then Return Nothing
        Return _Mixer.FaderState.Item(CInt(channelIdentifier))
    End Function

#End Region  ' Mixer methods

    ''' <summary>
    ''' _Mixer is cleared before the reset, so console lookups fail from here on. Each channel state
    ''' is notified as closed, its LED is set off and its received flag is cleared, so the next
    ''' connection starts from a known closed state.
    ''' </summary>
    Private Sub StopConnection()
        _Mixer?.StopConnection()
        _Mixer = Nothing

        ' With 2 mic and 3 Myriad identifiers, NumberChannels is 5 and indexes 0 to 4 are reset.
        For i As Integer = 0 To NumberChannels - 1
            Dim state As ChannelState = ChannelStates(i)
            ProcessFaderStateChangeNotification(i, ChannelState.FaderStateFlags.Closed)
            state.LedColor = ChannelState.LedColorEnum.Off
            state.FaderStateRecieved = False
        Next
        MicLiveActive = False
    End Sub

    ''' <summary>
    ''' These flags tell the base class how this mixer reports its faders. Only
    ''' SupportsBehaviourForceUseFaderState is True.
    ''' </summary>
    Protected Overrides ReadOnly Property UseChannelButtonsAsTrigger As Boolean = False
    Protected Overrides ReadOnly Property AlwaysUseFaderStateAsTrigger As Boolean = False
    Protected Overrides ReadOnly Property SupportsBehaviourForceUseFaderState As Boolean = True
    Protected Overrides ReadOnly Property FaderOpenIsOnOff As Boolean = False

    Protected Overrides Sub SendLEDColor(index As Integer, value As ChannelState.LedColorEnum)
        ' Not supported on this mixer
    End Sub

#Region "Setup and breakdown"

    Public Sub New(mediaEngine As MediaEngine, hardwareManager As HardwareManager)
        MyBase.New(mediaEngine, hardwareManager)
    End Sub

    Protected Overrides Sub SetStatusDisplayLine(line As OtherDeviceBase.StatusDisplayLine, newState As HardwareLineStateEnum, pulseDuration As TimeSpan)
    End Sub

#End Region  ' Setup and breakdown

#Region "Connect to the mixer"

    ''' <summary>
    ''' Only one StartConnectionAsync runs at a time, so two calls cannot interleave clearing and
    ''' refilling the slot lists. The Finally releases it on every return path, the early returns
    ''' included.
    ''' </summary>
    Private _Connecting As New SemaphoreSlim(1)
    ''' <summary>
    ''' Runs on every connect and reconnect, requesting the current state of each configured fader
    ''' so the cache matches the console. Blank identifiers are skipped in both loops. A failed
    ''' send, or a client stopped meanwhile, is reported and never escapes this Async Sub handler.
    ''' </summary>
    Private Async Sub _Mixer_Connected() Handles _Mixer.Connected
        ' The flag is read and cleared before the first Await. A second Connected event raised
        ' during these awaits therefore sees False and skips the turn-off.
        Dim myIsFirstConnection As Boolean = _IsFirstConnection
        _IsFirstConnection = False

        Try
            For myIndex As Integer = 0 To _ConnectionSettings.MicChannelIdentifiers.Count - 1
                Dim myChannelIdentifier = _ConnectionSettings.MicChannelIdentifiers(myIndex)
                If String.IsNullOrWhiteSpace(myChannelIdentifier?.Identifier) Then Continue For
                ' Val reads leading digits, so '12' requests fader 12, and text with no leading
                ' digits requests fader 0.
                Await _Mixer.ReadFaderStateAsync(Val(myChannelIdentifier.Identifier))
            Next
            For myIndex As Integer = 0 To _ConnectionSettings.MyriadChannelIdentifiers.Count - 1
                Dim myChannelIdentifier = _ConnectionSettings.MyriadChannelIdentifiers(myIndex)
                If String.IsNullOrWhiteSpace(myChannelIdentifier?.Identifier) Then Continue For
                If myIsFirstConnection Then
                    ' The turn-off is awaited before the state read, so the state read for that
                    ' fader comes after the off command.
                    Await _Mixer.SetFaderChannelOnAsync(Val(myChannelIdentifier?.Identifier), False).ConfigureAwait(True)
                End If
                Await _Mixer.ReadFaderStateAsync(Val(myChannelIdentifier?.Identifier))
            Next

        Catch ex As Exception
            ___BRDebug.ReportError("reading the Calrec fader states", ex, True, False)

        End Try
    End Sub

    ''' <summary>
    ''' The slot lists are built before the connection opens, so the Connected handler and fader
    ''' events find each fader's index and mic flag already set.
    ''' </summary>
    Public Overrides Async Function StartConnectionAsync(isReconnecting As Boolean) As Task(Of BooleanResult)
        ___BRDebug.EnterMethod2(5, "", "StartConnectionAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadPlayout6\ExternalConnections\MixerInterface\Calrec\CalrecMixer.vb", 521)
        Await _Connecting.WaitAsync
        Try
            Dim myConnectionSettings As CalrecConnectionSettings = Nothing
            Try
                ' Reading back through the JSON getter gives a separate copy for the host and
                ' port. The slot loops below use the stored settings object.
                myConnectionSettings = JsonConvert.DeserializeObject(Of CalrecConnectionSettings)(ConnectionSettings)
            Catch ex As Exception
                Dim failMessage As String = ___BRDebug.ReportError("getting the connection settings for the Calrec console", ex, True, False)
                Return New BooleanResult(failMessage, ex)
            End Try

            If myConnectionSettings Is Nothing Then
                ' Where there are no connection settings, no action is possible
                ___BRDebug.ExitMethod2(5, "No settings found", "StartConnectionAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadPlayout6\ExternalConnections\MixerInterface\Calrec\CalrecMixer.vb", 536)
                Return New BooleanResult() With {.FailMessage = DatabaseResources.NoConnectionSettingsFoundText}
            End If

            ' A new client is created on each start and wired to the event handlers through
            ' WithEvents.
            _Mixer = New CalrecCscpClient()
            MicLiveActive = False
            _MicChannels.Clear()
            _MyriadChannels.Clear()
            For myIndex As Integer = 0 To _ConnectionSettings.MicChannelIdentifiers.Count - 1
                Dim myChannelIdentifier As MixerChannelIdentifier = _ConnectionSettings.MicChannelIdentifiers(myIndex)
                If String.IsNullOrWhiteSpace(myChannelIdentifier?.Identifier) Then
                    ' A blank identifier keeps its entry, so later channels keep their number.
                    _MicChannels.Add(Nothing)
                    Continue For
                End If
                Dim myFaderState As CalrecFaderState = _Mixer.GetFaderState(myChannelIdentifier?.Identifier)
                myFaderState.IsMicChannel = True
                ' A mic fader's index is FirstMicChannel, which is 0, plus its slot position, and
                ' blank slots are counted. The event handlers read this index and the mic flag
                ' from the fader they receive.
                myFaderState.MyriadMixerChannelIndex = FirstMicChannel + myIndex
                _MicChannels.Add(myFaderState)
            Next
            For myIndex As Integer = 0 To _ConnectionSettings.MyriadChannelIdentifiers.Count - 1
                Dim myChannelIdentifier As MixerChannelIdentifier = _ConnectionSettings.MyriadChannelIdentifiers(myIndex)
                If String.IsNullOrWhiteSpace(myChannelIdentifier?.Identifier) Then
                    ' A blank identifier keeps its entry, so later channels keep their number.
                    _MyriadChannels.Add(Nothing)
                    Continue For
                End If
                Dim myFaderState As CalrecFaderState = _Mixer.GetFaderState(myChannelIdentifier?.Identifier)
                ' With 2 mic identifiers, FirstMyriadChannel is 2, so the first Myriad fader gets
                ' index 2 plus 0 and the third gets 4.
                myFaderState.MyriadMixerChannelIndex = FirstMyriadChannel + myIndex
                _MyriadChannels.Add(myFaderState)
            Next

            ' The connection opens only after both lists are filled. A failure here is caught
            ' below and returned as a failed result.
            Await _Mixer.StartConnectionAsync(myConnectionSettings.Host, myConnectionSettings.Port)
            ___BRDebug.ExitMethod("Success")
            Return New BooleanResult(True)

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("connecting to the Calrec console", ex, True, False)
            Return New BooleanResult(failMessage, ex)

        Finally
            _Connecting.Release()
        End Try
    End Function

    ''' <summary>
    ''' This completes synchronously. The awaited completed task only satisfies the Async signature.
    ''' </summary>
    Public Overrides Async Function StopConnectionAsync() As Task
        ___BRDebug.EnterMethod()
        Await Task.CompletedTask
        StopConnection()
        ___BRDebug.ExitMethod("Success")
    End Function

#End Region

#Region "Handle control input"

    ''' <summary>
    ''' Write methods set the cached value before sending, so a read straight afterwards sees the
    ''' new value before the console answers. If the send throws, the cache keeps the new value and
    ''' a failure is returned.
    ''' </summary>
    Public Overrides Async Function WriteMyriadChannelPFLAsync(playerNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
        If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then
            Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
        End If

        Try
            Dim myState As CalrecFaderState = _MyriadChannels(playerNumber - 1)
            ___BRDebug.Append($"CalrecMixer:WriteMyriadChannelPfl: setting Calrec.({myState.FaderNumber}).PFL={newState}", 10, 0)
            myState.PflOn = newState
            Await _Mixer.SetFaderPFLAsync(myState.FaderNumber, newState)
            Return BooleanResult.TrueResult

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("turning the channel PFL on/off", ex, True, False)
            Return New BooleanResult(failMessage, ex)

        End Try
    End Function

    Public Overrides Async Function WriteMyriadChannelOnOffAsync(playerNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
        If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then
            Await Task.CompletedTask
            Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
        End If

        Try
            Dim myState As CalrecFaderState = _MyriadChannels(playerNumber - 1)
            ___BRDebug.Append($"CalrecMixer:WriteMyriadChannelOnOff: setting Calrec.({myState.FaderNumber}).IsOn={newState}", 10, 0)
            ' This writes through the list to the same object held in myState.
            _MyriadChannels(playerNumber - 1).IsOn = newState
            Await _Mixer.SetFaderChannelOnAsync(myState.FaderNumber, newState)
            Return BooleanResult.TrueResult

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("turning the channel on/off", ex, True, False)
            Return New BooleanResult(failMessage, ex)

        End Try
    End Function

    Public Overrides Async Function WriteMyriadChannelFaderPositionAsync(playerNumber As Integer, newPosition As Double) As Task(Of BooleanResult)
        If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then
            Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
        End If

        Try
            Dim myState As CalrecFaderState = _MyriadChannels(playerNumber - 1)
            ___BRDebug.Append($"CalrecMixer:WriteMyriadChannelFaderPosition: setting Calrec.({myState.FaderNumber}).Level={newPosition}", 10, 0)
            myState.Level = newPosition
            ' CInt rounds to the nearest whole number with halves going to even, so 62.5 sends 62
            ' and 63.5 sends 64. The cached Level is set from the unrounded value.
            Await _Mixer.SetFaderLevelAsync(myState.FaderNumber, CInt(newPosition))
            Return BooleanResult.TrueResult

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError(DatabaseResources.SettingMyriadChannelFaderPositionText, ex, True, False)
            Return New BooleanResult(failMessage, ex)

        End Try
    End Function

    Public Overrides Async Function WriteMicChannelPFLAsync(micNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
        If Not IsInRange(micNumber, 1, _MicChannels.Count) Then
            Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
        End If

        Try
            Dim myState As CalrecFaderState = _MicChannels(micNumber - 1)
            ___BRDebug.Append($"CalrecMixer:WriteMicChannelPfl: setting Calrec.({myState.FaderNumber}).PFL={newState}", 10, 0)
            ' This mirrors the Myriad PFL write, but over the mic slots.
            myState.PflOn = newState
            Await _Mixer.SetFaderPFLAsync(myState.FaderNumber, newState)
            Return BooleanResult.TrueResult

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("turning the channel PFL on/off", ex, True, False)
            Return New BooleanResult(failMessage, ex)

        End Try
    End Function

    ''' <summary>
    ''' A completed task is awaited first. The on/off send is then started, and the method returns
    ''' without waiting for it.
    ''' </summary>
    Public Overrides Async Function WriteMicChannelOnOffAsync(micNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
        Await Task.CompletedTask
        If Not IsInRange(micNumber, 1, _MicChannels.Count) Then
            Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
        End If

        Try
            Dim myState As CalrecFaderState = _MicChannels(micNumber - 1)
            ___BRDebug.Append($"CalrecMixer:WriteMicChannelOnOff: setting Calrec.({myState.FaderNumber}).IsOn={newState}", 10, 0)
            myState.IsOn = newState
            _Mixer.SetFaderChannelOnAsync(myState.FaderNumber, newState)
            Return BooleanResult.TrueResult

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("turning the channel on/off", ex, True, False)
            Return New BooleanResult(failMessage, ex)

        End Try
    End Function

    Public Overrides Async Function WriteMicChannelFaderPositionAsync(micNumber As Integer, newPosition As Double) As Task(Of BooleanResult)
        If Not IsInRange(micNumber, 1, _MicChannels.Count) Then
            Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
        End If

        Try
            Dim myState As CalrecFaderState = _MicChannels(micNumber - 1)
            ___BRDebug.Append($"CalrecMixer:WriteMicChannelFaderPosition: setting Calrec.({myState.FaderNumber}).Level={newPosition}", 10, 0)
            myState.Level = newPosition
            ' The level sent is rounded by CInt the same way as for Myriad faders.
            Await _Mixer.SetFaderLevelAsync(myState.FaderNumber, CInt(newPosition))
            Return BooleanResult.TrueResult

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError(GeneralResources.SettingMicChannelFaderPositionText, ex, True, False)
            Return New BooleanResult(failMessage, ex)

        End Try
    End Function

    ''' <summary>
    ''' The fader is found by console number, and the PFL command is sent to that fader's own
    ''' number.
    ''' </summary>
    Public Overrides Async Function WriteConsoleChannelPFLAsync(channelIdentifier As String, newState As Boolean) As Task(Of BooleanResult)
        Dim mySourceFader As CalrecFaderState = FindCalrecDeviceChannelByIdentifier(channelIdentifier)
        If mySourceFader Is Nothing Then
            Return New BooleanResult() With {.FailMessage = GeneralResources.ChannelNotFoundText}
        Else
            With mySourceFader
                Try
                    ___BRDebug.Append($"CalrecMixer:WriteConsoleChannelPfl: setting Calrec.({channelIdentifier}).PFL={newState}", 10, 0)
                    .PflOn = newState
                    Await _Mixer.SetFaderPFLAsync(.FaderNumber, newState)
                    Return BooleanResult.TrueResult

                Catch ex As Exception
                    Dim failMessage As String = ___BRDebug.ReportError("turning the channel PFL on/off", ex, True, False)
                    Return New BooleanResult(failMessage, ex)

                End Try
            End With
        End If
    End Function

    ''' <summary>
    ''' Maps 1-based player references onto the shared index space and ignores players that have no
    ''' mixer channel. For example, with FirstMyriadChannel 2 and NumberChannels 5, player 3 maps to
    ''' 4 and is handled, while player 4 maps to 5 and is ignored. Play turns the player's channel
    ''' on, and stop and pause turn it off.
    ''' </summary>
    Private Async Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent
        Try

            If Not IsInRange(FirstMyriadChannel + player.Reference - 1, 0, NumberChannels - 1) Then
                Exit Sub
            End If
            ' Any other action leaves the channel unchanged. The Catch keeps errors from escaping
            ' this Async Sub handler.
            Select Case e.Action
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.StopAudio, MediaPlayerState.PlayerEventArgs.ActionEnum.PauseAudio
                    Await WriteMyriadChannelOnOffAsync(player.Reference, False)

                Case MediaPlayerState.PlayerEventArgs.ActionEnum.PlayAudio
                    Await WriteMyriadChannelOnOffAsync(player.Reference, True)

                Case Else
                    ' Do nothing

            End Select

        Catch ex As Exception

        End Try
    End Sub

#End Region  ' Handle control input

End Class


End Namespace
