' Hub methods that let remote split clients command and query the selected station's split manager
' over SignalR. Each method runs the same checks in order: authenticated caller, open database,
' selected station, then a split manager of a usable type. At the first check that fails, it
' returns a failed result carrying a resource message. Commands play, dump, dump-all or cue split
' breaks, or store a client's reported status. Requests return split group ranges, group
' information and break lengths. The caller's Context.ConnectionId decides who may issue break
' actions and whose status is updated.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.Common6.IO
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadCore6.Connections

Namespace Connections.SignalR
Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager

#Region "Splits commands"

#Region "Server to Client"

    ''' <summary>
    ''' Runs one split break action for the calling connection and wraps the split manager's boolean
    ''' outcome in a BooleanResult. A null argument fails without a message.
    ''' </summary>
    Public Async Function SplitsPerformSplitBreakAction(e As SplitBreakActionEventArgs) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsPerformSplitBreakAction
        If e Is Nothing Then Return New BooleanResult(False)

        'if we are not logged in, return
        If Not IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)

        If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        'get the selected station
        Dim Station = GetSelectedStation()

        'make sure the station is still open
        If Station Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

        Dim SplitManager = Station.SplitManager

        If SplitManager Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NoSplitmanagerObjectAvailableText)

        ' When the manager is the concrete SplitManager, only its controlling connection may act,
        ' and any other caller gets the "no split manager" message. A manager of another type
        ' skips this check and accepts actions from any connection.
        If TypeOf SplitManager Is Splits.SplitManager AndAlso Not CType(SplitManager, SplitManager).IsConnectionController(Context.ConnectionId) Then Return New BooleanResult(False, PlayoutStringResources.NoSplitmanagerObjectAvailableText)

        'select action
        With e
            ' Play, Dump and Cue target one break by its UTC date and reference. DumpAll ignores
            ' both values and clears every break.
            Select Case .ActionType
                Case SplitActionEventArgsBase.ActionTypeEnum.Play
                    Return New BooleanResult(Await SplitManager.PlaySplitBreakAsync(.BreakDateUtc, .Reference))
                Case SplitActionEventArgsBase.ActionTypeEnum.Dump
                    Return New BooleanResult(Await SplitManager.DumpSplitBreakAsync(.BreakDateUtc, .Reference))
                Case SplitActionEventArgsBase.ActionTypeEnum.DumpAll
                    Return New BooleanResult(Await SplitManager.DumpAllSplitBreaksAsync())
                Case SplitActionEventArgsBase.ActionTypeEnum.Cue
                    Return New BooleanResult(Await SplitManager.CueSplitBreakAsync(.BreakDateUtc, .Reference))
            End Select
        End With

        ' Reached only when ActionType matches none of the four handled cases.
        Return New BooleanResult(False) With {
            .FailMessage = PlayoutStringResources.InvalidActiontypeText
        }
    End Function

    ''' <summary>
    ''' Records the status reported by a remote split player. The player is found by the caller's
    ''' connection id, so each client can only update its own entry.
    ''' </summary>
    Public Async Function SplitsSetSplitStatus(e As SplitStatus) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsSetSplitStatus
        If e Is Nothing Then Return New BooleanResult(False)

        'if we are not logged in, return
        If Not IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)

        If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        'get the selected station
        Dim Station = GetSelectedStation()

        'make sure the station is still open
        If Station Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

        'get our split manager
        Dim SplitManager As SplitManager = TryCast(Station.SplitManager, SplitManager)

        ' TryCast gives Nothing for a manager of any other type, so those managers are rejected
        ' here rather than failing later.
        If SplitManager Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NoSplitmanagerObjectAvailableText)

        'get the callers split player
        Dim SplitPlayer As RemoteSplitPlayer = SplitManager.GetRemoteSlaveByContextId(Context.ConnectionId)

        ' The status is assigned before UpdateSplitStatus so that the manager's recalculation sees
        ' the new value.
        If SplitPlayer IsNot Nothing Then
            SplitPlayer.RemoteStatus = e
            SplitManager.UpdateSplitStatus()
            Return BooleanResult.TrueResult
        End If

        ' A connection with no matching remote player gets FalseResult with no message. Awaiting
        ' the already completed task returns at once.
        SplitManager = Nothing
        Await Task.CompletedTask

        Return BooleanResult.FalseResult
    End Function

#End Region

#End Region

#Region "Split requests"

    ''' <summary>
    ''' Returns the split group ranges and per-group information together in one result, or a result
    ''' that holds only a failure message.
    ''' </summary>
    Public Async Function ReadSplitGroupInformation() As Task(Of IPlayoutManager.ReadSplitGroupInformationResult) Implements IPlayoutManager.ReadSplitGroupInformation
        If Not IsAuthenticated() Then Return New IPlayoutManager.ReadSplitGroupInformationResult(GeneralResources.NotAuthenticatedText)

        If My.Application?.MyriadDatabase Is Nothing Then Return New IPlayoutManager.ReadSplitGroupInformationResult(DatabaseResources.NoDatabaseOpenText)

        'get the selected station
        Dim Station = GetSelectedStation()

        'make sure the station is still open
        If Station Is Nothing Then Return New IPlayoutManager.ReadSplitGroupInformationResult(DatabaseResources.StationNotOpenText)

        'get our split manager
        If Not TypeOf Station.SplitManager Is Splits.SplitManager Then Return New IPlayoutManager.ReadSplitGroupInformationResult(PlayoutStringResources.NotConnectedToCompatibleSplitManagerText)

        ' The TypeOf check above ensures this cast succeeds for a non-null manager.
        Dim SplitManager As SplitManager = CType(Station.SplitManager, SplitManager)

        If SplitManager Is Nothing Then
            Await Task.CompletedTask
            Return New IPlayoutManager.ReadSplitGroupInformationResult(PlayoutStringResources.NoSplitmanagerObjectAvailableText)
        End If

        Return New IPlayoutManager.ReadSplitGroupInformationResult() With {
            .GroupRanges = SplitManager.GetSplitGroupRanges(),
            .Groups = SplitManager.GetSplitGroupsInformation()
        }
    End Function

    ''' <summary>
    ''' Returns the lengths of the split breaks at the given dates. The date list is passed to the
    ''' split manager as received.
    ''' </summary>
    Public Async Function ReadSplitBreakLengths(breakDates As List(Of Date)) As Task(Of IPlayoutManager.ReadSplitBreakLengthsResult) Implements IPlayoutManager.ReadSplitBreakLengths
        If Not IsAuthenticated() Then Return New IPlayoutManager.ReadSplitBreakLengthsResult(GeneralResources.NotAuthenticatedText)

        If My.Application?.MyriadDatabase Is Nothing Then Return New IPlayoutManager.ReadSplitBreakLengthsResult(DatabaseResources.NoDatabaseOpenText)

        'get the selected station
        Dim Station = GetSelectedStation()

        'make sure the station is still open
        If Station Is Nothing Then Return New IPlayoutManager.ReadSplitBreakLengthsResult(DatabaseResources.StationNotOpenText)

        'get our split manager
        If Not TypeOf Station.SplitManager Is Splits.SplitManager Then Return New IPlayoutManager.ReadSplitBreakLengthsResult(PlayoutStringResources.NotConnectedToCompatibleSplitManagerText)

        Dim SplitManager As SplitManager = CType(Station.SplitManager, SplitManager)

        If SplitManager Is Nothing Then Return New IPlayoutManager.ReadSplitBreakLengthsResult(PlayoutStringResources.NoSplitmanagerObjectAvailableText)

        ' The split manager's result is placed unchanged into Breaks, with no failure message set
        ' on success.
        Dim Breaks = Await SplitManager.ReadSplitBreakLengthsAsync(breakDates)

        Return New IPlayoutManager.ReadSplitBreakLengthsResult() With {
            .Breaks = Breaks
        }
    End Function

#End Region

End Class
End Namespace
