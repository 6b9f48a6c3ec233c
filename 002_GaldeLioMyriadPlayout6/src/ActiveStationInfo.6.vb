' Reacts to changes in the station's on-air control by driving hardware status lines, outside
' connections, the remote media engine key and directory events. When the controller flag changes,
' the handler sets the on-air-controller status line, connects or releases external and SFN split
' connections, sends the API key and logs an event, in that order. When the on-air status changes,
' the other handler records the last-held control, flags playing players and switches Primary and
' Secondary automation lines. The network-status helper writes only lines that need a new state.
Option Strict On

Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.HardCoreClient6.MyriadHardCore
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Interfaces
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DatabaseObjects
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Scheduler
Imports GaldeLio.MyriadPlayoutCore6.Settings
Imports GaldeLio.MyriadPlayoutCore6.UI.My.Resources
Imports GaldeLio.Publishing6
Imports NetSparkleUpdater
Imports Telerik.Windows.Controls

Partial Public Class ActiveStationInfo
    Implements INotifyPropertyChanged

#Region "Hardware Manager"

    ''' <summary>
    ''' Only lines whose assignment is a MyriadNetworkStatus are written, because TryCast yields
    ''' Nothing for other assignment types. Example: three matching lines cached as On, Off and
    ''' Flash with newState On: only the Off and Flash lines are written.
    ''' </summary>
    Private Async Function SetMyriadNetworkHardwareLineStatesAsync(lines As List(Of HardwareManagerBase.LineAssignment),
                                                             display As MyriadNetworkStatus.DisplayEnum, newState As GaldeLio.HardCoreClient6.HardwareLineStateEnum) As Threading.Tasks.Task
        ' A null or empty list returns at once with no hardware call.
        If lines Is Nothing OrElse lines.Count = 0 Then Return

        ' With no hardware manager the cached states stay unchanged, so a later call still sees
        ' the difference and writes it.
        If HardwareManager Is Nothing Then Return

        For Each LA As HardwareManagerBase.LineAssignment In lines
            Dim mns As MyriadNetworkStatus = TryCast(LA.Assignment, MyriadNetworkStatus)

            ' Only lines whose display matches and whose cached state differs are written, so
            ' repeating a steady request does not resend it to the hardware.
            If mns IsNot Nothing AndAlso (mns.Display = display And (Not LA.State = newState OrElse newState = GaldeLio.HardCoreClient6.HardwareLineStateEnum.Flash)) Then
                ' Awaiting inside the loop sends the writes one at a time in list order, each
                ' passing a one-second TimeSpan.
                Await HardwareManager.SetHardwareLineAsync(LA.Address, newState, System.TimeSpan.FromSeconds(1))

                ' A Flash request is sent again on every call, and the cached state records the
                ' last request so a steady state after Flash is always sent.
                LA.State = newState
            End If
        Next

    End Function

#End Region


    Private Async Sub _OnAir_IsControllerChangedEvent(sender As OnAirControl) Handles _OnAir.IsControllerChangedEvent


        ' The controller status line follows IsController directly: On while controller, Off
        ' otherwise.
        HardwareManager?.SetHardwareStatusLines(Of OACStatus)(OACStatus.DisplayEnum.IsPlayoutOnAirController, If(sender.IsController, GaldeLio.HardCoreClient6.HardwareLineStateEnum.On, GaldeLio.HardCoreClient6.HardwareLineStateEnum.Off), TimeSpan.Zero, "OnAirControllerChanged")

        ' The station's outside connections (encoders, OCP) connect while it is on air and are let
        ' go when it no longer is.
        For Each connection In ExternalConnections.ToList()
            ' Connection requests are not awaited, while each release is awaited before the next
            ' connection is handled.
            If sender.IsController Then
                connection.RequestConnection(True)
            Else
                Await connection.ReleaseConnectionAsync(OnAirControl.ReleaseReasonEnum.Relinquished)
            End If
        Next

        ''Update API key on media engine
        Dim SI = StationInfo
        ' With no station info this exits after the status line and connections have already
        ' changed, so the API key, split and directory steps are skipped.
        If SI Is Nothing Then Exit Sub

        ' The helper picks the key from the current controller state rather than from sender.
        Await SendBRAPIKeyToMediaEngineAsync()

        If SI.StationType = StationInfo.StationTypeEnum.FM Then

            If SplitManager IsNot Nothing Then
                ' Only FM stations with a hardware or software SFN split type touch the split
                ' connection; any other split type does nothing.
                Select Case MyriadLog.StationSettings.Split.SplitType

                    Case StationSettings.SplitSettingsClass.SplitTypeEnum.HardwareSFNConnection,
                         StationSettings.SplitSettingsClass.SplitTypeEnum.SoftwareSFNConnection

                        If sender.IsController Then
                            SplitManager?.RequestConnection(True)
                        Else
                            SplitManager?.ReleaseConnectionAsync(OnAirControl.ReleaseReasonEnum.Relinquished)
                        End If


                End Select
            End If


        End If

        If DirectoryDatabase IsNot Nothing Then
            ' The event type follows IsController: acquired when controller, released otherwise.
            My.Application.AddEventToDirectoryAsync(New GaldeLio.Directory6.EventItem(
                                                   CType(GaldeLio.Directory6.StationEvents.SourceEnum.Station, Integer),
                                                   If(sender.IsController, GaldeLio.Directory6.StationEvents.EventTypeEnum.OnAirControllerAcquired, GaldeLio.Directory6.StationEvents.EventTypeEnum.OnAirControllerReleased),
                                                   If(SI?.StationName, ""), "",
                                                       GaldeLio.Directory6.DirectoryEventStatusEnum.Alert))
        End If

    End Sub


    Private Async Function SendBRAPIKeyToMediaEngineAsync() As Threading.Tasks.Task

        ' Only a GrpcRemote media engine receives the key; other player types are left alone.
        If MediaEngine IsNot Nothing AndAlso MediaEngine.PlayersType = MediaEngine.PlayerTypeEnum.GrpcRemote Then

            Dim sAPIKey As String = Nothing
            ' The "= True" comparison treats a missing _OnAir as not controller, so a
            ' non-controller sends Nothing instead of the key.
            If _OnAir?.IsController = True Then sAPIKey = MyriadLog?.StationInfo?.BRApiKey

            Await MediaEngine.RemoteMediaEngineClient.SetBRAPIKeyAsync(sAPIKey)
        End If

    End Function

    Private Async Sub _OnAir_StatusChangedEvent(sender As OnAirControl, newStatus As OnAirControl.StatusEnum) Handles _OnAir.StatusChangedEvent


        ' Only OnAir records True as the last-held control; OnAirReturn and every other status
        ' record False.
        If newStatus = OnAirControl.StatusEnum.OnAir Then
            ResetScheduleAheadNextCheckDue()
            PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.MyriadPlayout, True)
            If MediaEngine?.MediaPlayers?.Players IsNot Nothing Then
                For Each MP As MediaPlayerBase In MediaEngine.MediaPlayers.Players.Values
                    ' An exception from one player is swallowed so the remaining players are still
                    ' checked.
                    Try
                        ' Only players already playing when the station goes on air are flagged as
                        ' having been on air.
                        If MP?.State IsNot Nothing AndAlso MP.State.IsPlaying Then
                            MP.HasEverBeenOnAir = True
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        Else
            PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.MyriadPlayout, False)
        End If

        Dim lHM As HardwareManager = HardwareManager
        If lHM Is Nothing Then Exit Sub

        ' Automation lines are gathered both from the manager's own assignments and from each
        ' other device's status display lines.
        Dim lAutomationLines = (From l In lHM.LineAssignments Where l.Assignment.AssignmentType = HardwareManagerBase.LineAssignmentTypeEnum.Automation Select l).ToList

        Dim otherDeviceLines As New List(Of OtherDeviceBase.StatusDisplayLine)

        For Each OD In lHM.OtherDevices
            otherDeviceLines.AddRange((From l In OD.StatusDisplayLines Where l.Assignment.AssignmentType = HardwareManagerBase.LineAssignmentTypeEnum.Automation Select l).ToList)
        Next

        ' Returns when neither source has an automation line.
        If lAutomationLines.Count <= 0 AndAlso otherDeviceLines.Count = 0 Then Exit Sub

        ' Example: OnAir gives Primary On and Secondary Off; OnAirReturn gives Primary Off and
        ' Secondary On; any other status turns both Off.
        Dim tOnAir = SetOnAirHardwareLineStatesAsync(lAutomationLines, otherDeviceLines, OACStatus.DisplayEnum.Primary, If(newStatus = OnAirControl.StatusEnum.OnAir, GaldeLio.HardCoreClient6.HardwareLineStateEnum.On, GaldeLio.HardCoreClient6.HardwareLineStateEnum.Off))
        Dim tReturn = SetOnAirHardwareLineStatesAsync(lAutomationLines, otherDeviceLines, OACStatus.DisplayEnum.Secondary, If(newStatus = OnAirControl.StatusEnum.OnAirReturn, GaldeLio.HardCoreClient6.HardwareLineStateEnum.On, GaldeLio.HardCoreClient6.HardwareLineStateEnum.Off))

        ' Both displays are updated concurrently, and the handler finishes only when both writes
        ' complete.
        Await Threading.Tasks.Task.WhenAll(tOnAir, tReturn)

    End Sub


End Class
