' Handles remote split requests arriving over SignalR for the station currently selected in the
' playout application. It can release the split controller role, register and unregister remote
' split players, and report split status. Every method runs the same checks in order:
' authenticated caller, open database, selected station, and a station split manager of the
' concrete SplitManager type. Each returns a failed result for the first check that fails. The
' caller is identified throughout by its SignalR connection id, which keys the split manager's
' controller and remote-player lookups, the SplitPlayers dictionary and the station's split
' manager group membership.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.Common6.Helpers
Imports GaldeLio.Common6.PlayoutEngineHelpers
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.Extensions
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.Stations
Imports GaldeLio.Publishing6.ContentProfilers
Imports GaldeLio.Publishing6.Parser
Imports Grpc.Core
Imports Microsoft.AspNet.SignalR

Namespace Connections.SignalR
    Partial Public Class PlayoutManager
        Inherits EngineManagerBase(Of IPlayoutManagerCallback)
        Implements IPlayoutManager

        ''' <summary>
        ''' Clears the controller role only when the calling connection currently holds it. A call
        ''' from any other connection still returns success without changing anything. The change is
        ''' made while holding SplitControllerLockSemaphore, so it cannot interleave with other code
        ''' holding that lock.
        ''' </summary>
        Public Async Function SplitsUnRegisterAsController() As Task(Of BooleanResult) Implements IPlayoutManager.SplitsUnRegisterAsController
            ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2063)

            If Not IsAuthenticated() Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, GeneralResources.NotAuthenticatedText, "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2066)
                Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            End If
            ' The null-conditional operator makes a missing application object count the same as
            ' having no database open.
            If My.MyWpfExtension.Application?.MyriadDatabase Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "No database", "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2070)
                Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
            End If
            Dim currentStation = GetSelectedStation()
            If currentStation Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, DatabaseResources.StationNotOpenText, "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2076)
                Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
            End If

            ' TryCast yields Nothing for a split manager of another type, so the TypeOf test below
            ' rejects both a missing manager and a differently typed one.
            Dim splitMgr = TryCast(currentStation.SplitManager, SplitManager)
            If Not TypeOf splitMgr Is SplitManager Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "Not configured with a Split Manager", "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2082)
                Return New BooleanResult(False, PlayoutStringResources.NotConfiguredWithSplitManagerText)
            End If

            ' Waits up to 10000 milliseconds (ten seconds). On timeout it returns before entering
            ' the Try, so the Finally never releases a semaphore that was not acquired.
            If Not Await splitMgr.SplitControllerLockSemaphore.WaitAsync(10000) Then
                'Do not unregister if the lock times out
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "Failed to get SplitControllerLockSemaphore", "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2091)
                Return New BooleanResult(False, PlayoutStringResources.FailedToUnregisterAsSplitControllerTimeoutWaitingForLockText)
            End If
            Try
                ' The null check must come first, because otherwise reading RemoteConnectionId on
                ' a missing controller would throw and be reported by the Catch as an error.
                If splitMgr.SplitController IsNot Nothing AndAlso splitMgr.SplitController.RemoteConnectionId.Equals(Context.ConnectionId) Then
                    splitMgr.SplitController = Nothing
                    ' For a LAM station the connection is always released as Offline. For other
                    ' station types it is released only when OnAirControl has no control request
                    ' pending; otherwise it is left as it is.
                    If currentStation.StationInfo.StationType = MyriadDatabaseCore6.StationInfo.StationTypeEnum.LAM Then
                        Await splitMgr.ReleaseConnectionAsync(ReleaseReasonEnum.Offline)
                    Else
                        If Not splitMgr.OnAirControl.IsControlRequested Then
                            Await splitMgr.ReleaseConnectionAsync(ReleaseReasonEnum.Offline)
                        End If
                    End If
                End If
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "Success", "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2116)
                Return New BooleanResult(True)
            Catch ex As Exception
                ' Errors from releasing are reported and returned as a failed result carrying the
                ' exception, and the Finally still releases the lock.
                Dim errorText = ___BRDebug.ReportError("releasing connections", ex, True, False)
                ___BRDebug.ExitMethod2(DebugMode.Verbose, errorText, "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2121)
                Return New BooleanResult(errorText, ex)
            Finally
                ' Runs on success and failure alike, which is correct only because the lock was
                ' acquired before the Try.
                splitMgr.SplitControllerLockSemaphore.Release()
            End Try
        End Function

        ''' <summary>
        ''' Registers the caller as a remote split player. If the connection is already registered,
        ''' only its reported status is updated, so a repeat call from the same connection just
        ''' refreshes that status.
        ''' </summary>
        Public Async Function SplitsRegisterAsSlave(info As ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsRegisterAsSlave
            If Not IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            If My.MyWpfExtension.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
            Dim currentStation = GetSelectedStation()
            If currentStation Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

            Dim splitMgr = TryCast(currentStation.SplitManager, SplitManager)
            If Not TypeOf splitMgr Is SplitManager Then Return New BooleanResult(False, PlayoutStringResources.NotConfiguredWithSplitManagerText)
            Try
                'Locking not needed in this one
                Dim splitPlayer = splitMgr.GetRemoteSlaveByContextId(Context.ConnectionId)
                If splitPlayer IsNot Nothing Then
                    ' An existing registration gets no new handlers, no group join and no initial
                    ' sends.
                    splitPlayer.RemoteStatus = info.CurrentStatus
                    Return New BooleanResult(True)
                End If

                ' The new player is tied to this connection id and to the selected station's id.
                splitPlayer = New RemoteSplitPlayer(Context.ConnectionId, info, currentStation.StationInfo.StationId)
                ' Event handlers are attached only when the split manager accepts the player and
                ' the connection id is newly added to SplitPlayers, so a duplicate key never gets
                ' a second set of handlers. The group join and initial sends below still run when
                ' either add fails.
                If splitMgr.AddSplit(splitPlayer) = True Then
                    If SplitPlayers.TryAdd(Context.ConnectionId, splitPlayer) Then
                        AddHandler splitPlayer.SendSplitGroupAction, AddressOf HandleSendSplitGroupAction
                        AddHandler splitPlayer.SendSplitBreakAction, AddressOf HandleSendSplitBreakAction
                        AddHandler splitPlayer.SendNowPlayingInformation, AddressOf HandleSendSplitNowPlayingInformation
                        AddHandler splitPlayer.SendCurrentShowInformation, AddressOf HandleSendCurrentShowInformation
                        AddHandler splitPlayer.SendSocialMessage, AddressOf HandleSendSocialMessage
                    End If
                End If

                ' Joining the station's split manager group lets messages sent to that group reach
                ' this connection.
                Await Groups.Add(Context.ConnectionId, GaldeLio.MyriadCore6.Connections.SharedFn.GetSplitManagerGroupName(currentStation.StationInfo.StationId))

                ' These sends are not awaited, so the success result is returned without waiting
                ' for them to finish.
                splitPlayer.SendCurrentShowInfoAsync()
                splitPlayer.SendCurrentAndNextLogItemsAsync()
                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try

        End Function

        ''' <summary>
        ''' Removes the caller from the split manager and from SplitPlayers, then from the station's
        ''' split manager group. The removals run outside the Try, so errors there propagate instead
        ''' of becoming a failed result. A connection the split manager does not know is skipped
        ''' there but still passed to RemoveSplitPlayer.
        ''' </summary>
        Public Async Function SplitsUnRegisterAsSlave() As Task(Of BooleanResult) Implements IPlayoutManager.SplitsUnRegisterAsSlave
            If Not IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            If My.MyWpfExtension.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
            Dim currentStation = GetSelectedStation()
            If currentStation Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

            Dim splitMgr = TryCast(currentStation.SplitManager, SplitManager)
            If Not TypeOf splitMgr Is SplitManager Then Return New BooleanResult(False, PlayoutStringResources.NotConfiguredWithSplitManagerText)

            With splitMgr
                Dim splitPlayer = .GetRemoteSlaveByContextId(Context.ConnectionId)
                If splitPlayer IsNot Nothing Then
                    .RemoveSplit(splitPlayer)
                End If
            End With

            RemoveSplitPlayer(Context.ConnectionId)

            Try
                ' Only the group removal is guarded. If it fails, a failed result is returned even
                ' though the player was already removed above.
                Await Groups.Remove(Context.ConnectionId, GaldeLio.MyriadCore6.Connections.SharedFn.GetSplitManagerGroupName(currentStation.StationInfo.StationId))

                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        End Function

        ''' <summary>
        ''' Returns the split manager's current SplitManagerStatus after the same checks as the
        ''' other methods. Any exception raised while reading it is wrapped in the result.
        ''' </summary>
        Public Async Function SplitsGetSplitStatus() As Task(Of ObjectResult(Of SplitStatus)) Implements IPlayoutManager.SplitsGetSplitStatus
            If Not IsAuthenticated() Then Return New ObjectResult(Of SplitStatus)(Nothing, GeneralResources.NotAuthenticatedText)
            If My.MyWpfExtension.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of SplitStatus)(Nothing, DatabaseResources.NoDatabaseOpenText)
            Dim currentStation = GetSelectedStation()
            If currentStation Is Nothing Then Return New ObjectResult(Of SplitStatus)(Nothing, DatabaseResources.StationNotOpenText)

            Dim splitMgr = TryCast(currentStation.SplitManager, SplitManager)
            If Not TypeOf splitMgr Is SplitManager Then Return New ObjectResult(Of SplitStatus)(Nothing, PlayoutStringResources.NotConfiguredWithSplitManagerText)

            Try
                ' Completes at once; nothing asynchronous happens before the status is read.
                Await Task.CompletedTask
                Return New ObjectResult(Of SplitStatus)(splitMgr.SplitManagerStatus)
            Catch ex As Exception
                Return New ObjectResult(Of SplitStatus)(ex)
            End Try
        End Function

    End Class
End Namespace
