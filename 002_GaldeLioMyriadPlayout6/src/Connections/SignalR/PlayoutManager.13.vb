' Handles split-related calls that arrive over SignalR for the playout manager hub. Each of the
' three methods first refuses the call unless the connection is authenticated, a Myriad database
' is open and a station is selected. A refused call gets a BooleanResult carrying a localised
' failure text rather than an exception. The two notification methods pass a peer's split event to
' the remote slave that the station's SplitManager links to the caller's SignalR connection id.
' The action method lets only the connection controller cue, play or dump split groups, and turns
' the manager's asynchronous Boolean outcome into a BooleanResult.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Database
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.Localisation
Imports GaldeLio.Licensing
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6.WebService.Models
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineCore6.Encoders
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.Players
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports Lawo.EmberPlusSharp
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports System.Web.Http
Imports sched = GaldeLio.Common6.Schedule
Imports Newtonsoft.Json

Namespace Connections.SignalR

    Partial Public Class PlayoutManager
        Inherits EngineManagerBase(Of IPlayoutManagerCallback)
        Implements IPlayoutManager

#Region "Splits"

        ''' <summary>
        ''' Receives a split group notification from a remote connection and forwards it to that
        ''' connection's remote slave. The checks run in a fixed order, so the first failing
        ''' precondition decides the returned message.
        ''' </summary>
        Public Async Function SplitsSplitGroupNotification(ByVal e As SplitGroupNotificationEventArgs) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsSplitGroupNotification
            If Not IsAuthenticated() Then Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)

            If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)

            Dim station As ActiveStationInfo = GetSelectedStation()
            If station Is Nothing Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotOpenText)
            End If

            ' TryCast yields Nothing when the station has no split manager or uses another
            ' implementation, and TypeOf on Nothing is False. The following test therefore rejects
            ' both cases with the same not-configured message.
            Dim manager As SplitManager = TryCast(station.SplitManager, SplitManager)
            If TypeOf (manager) IsNot SplitManager Then
                ' This completes at once, so the method never actually suspends on this path.
                Await Task.CompletedTask
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotConfiguredWithSplitManagerText)
            End If

            ' The slave is looked up by the caller's SignalR connection id. If none is registered
            ' for it, the null-conditional call does nothing and the method still reports success.
            manager.GetRemoteSlaveByContextId(Context.ConnectionId)?.HandlePlayerSplitGroupNotification(e)
            Return New BooleanResult(True)
        End Function

        ''' <summary>
        ''' Applies the same gating as the split group notification, but hands a split break event
        ''' to the caller's remote slave through HandleSplitBreakNotification.
        ''' </summary>
        Public Async Function SplitsSplitBreakNotification(ByVal e As SplitBreakNotificationEventArgs) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsSplitBreakNotification
            If Not IsAuthenticated() Then Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)

            If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)

            Dim station As ActiveStationInfo = GetSelectedStation()
            If station Is Nothing Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotOpenText)
            End If

            Dim manager As SplitManager = TryCast(station.SplitManager, SplitManager)
            If TypeOf (manager) IsNot SplitManager Then
                Await Task.CompletedTask
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotConfiguredWithSplitManagerText)
            End If

            ' As in the group handler, an unknown connection id is passed over quietly and True is
            ' still returned.
            manager.GetRemoteSlaveByContextId(Context.ConnectionId)?.HandleSplitBreakNotification(e)
            Return New BooleanResult(True)
        End Function

        ''' <summary>
        ''' Perform a SplitGroup based Action at the Network
        ''' </summary>
        ''' <param name="e">Parameters</param>
        ''' <returns>Result</returns>
        Public Async Function SplitsPerformSplitGroupAction(ByVal e As SplitGroupActionEventArgs) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsPerformSplitGroupAction
            ' Entry is logged with e rendered through a null-conditional ToString, so this logging
            ' call works even before the null check below.
            ___BRDebug.EnterMethod2(DebugMode.Verbose, $"{e?.ToString}", "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2450)

            ' The null check comes before authentication. A missing argument therefore yields a
            ' plain False with no fail message, whatever the caller's state.
            If e Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "No params", "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2453)
                Return New BooleanResult(False)
            End If

            If Not IsAuthenticated() Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, My.Resources.GeneralResources.NotAuthenticatedText, "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2458)
                Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
            End If

            If My.Application?.MyriadDatabase Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "No DB open", "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2462)
                Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If

            Dim station As ActiveStationInfo = GetSelectedStation()
            If station Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, My.Resources.DatabaseResources.StationNotOpenText, "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2468)
                Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotOpenText)
            End If

            ' Unlike the notification handlers, this method accepts any split manager
            ' implementation and rejects only a null manager.
            Dim manager = station.SplitManager
            If manager Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "No SplitManager", "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2474)
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoSplitmanagerObjectAvailableText)
            End If

            ' Only the concrete SplitManager is asked about the connection controller, so this
            ' gate applies to it alone, and any other implementation lets every authenticated
            ' caller perform actions. For example, a second client connected to a station with a
            ' SplitManager, which is not the controller, receives NotConnectionControllerText.
            If TypeOf (manager) Is SplitManager AndAlso Not (DirectCast(manager, SplitManager).IsConnectionController(Context.ConnectionId)) Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "Not the Connection Controller", "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2479)
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotConnectionControllerText)
            End If

            Try
                ' Each handled action awaits the manager, wraps its Boolean outcome in a
                ' BooleanResult, logs it and returns it. DumpAll passes nothing from e to the
                ' manager.
                Select Case e.ActionType
                    Case Splits.SplitActionEventArgsBase.ActionTypeEnum.Cue
                        Dim result As New BooleanResult(Await manager.CueSplitGroupAsync(e))
                        ___BRDebug.ExitMethod2(DebugMode.Verbose, $"Result: {result?.ToString}", "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2488)
                        Return result

                    Case Splits.SplitActionEventArgsBase.ActionTypeEnum.Play
                        Dim result As New BooleanResult(Await manager.PlaySplitGroupAsync(e))
                        ___BRDebug.ExitMethod2(DebugMode.Verbose, $"Result: {result?.ToString}", "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2493)
                        Return result

                    Case Splits.SplitActionEventArgsBase.ActionTypeEnum.Dump
                        Dim result As New BooleanResult(Await manager.DumpSplitGroupAsync(e))
                        ___BRDebug.ExitMethod2(DebugMode.Verbose, $"Result: {result?.ToString}", "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2498)
                        Return result

                    Case Splits.SplitActionEventArgsBase.ActionTypeEnum.DumpAll
                        Dim result As New BooleanResult(Await manager.DumpAllSplitGroupsAsync())
                        ___BRDebug.ExitMethod2(DebugMode.Verbose, $"Result: {result?.ToString}", "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2503)
                        Return result

                    ' Any other ActionType value produces a failed result with the invalid action
                    ' text instead of an exception.
                    Case Else
                        Dim result As New BooleanResult(False) With {.FailMessage = My.Resources.PlayoutStringResources.InvalidActiontypeText}
                        ___BRDebug.ExitMethod2(DebugMode.Verbose, $"Result: {result?.ToString}", "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2508)
                        Return result
                End Select

            Catch ex As Exception
                ' Exceptions from the manager calls are reported through the debug helper. The
                ' message it returns becomes the FailMessage of a BooleanResult built from the
                ' exception, so the SignalR caller receives a failed result rather than a hub
                ' error.
                Dim msg = ___BRDebug.ReportError("processing SplitGroupAction", ex, True)
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "Failed", "SplitsPerformSplitGroupAction", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2516)
                Return New BooleanResult(ex) With {.FailMessage = msg}
            End Try
        End Function
#End Region

    End Class

End Namespace
