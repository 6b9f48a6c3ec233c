' Handles split-manager and connection events for the active station. OCP and Myriad network
' connection changes are mirrored onto hardware indicator lines, with each line switched to Green
' or Disabled according to the display it is assigned to. Split group information and split status
' are routed by station type: a StationMecc station forwards them to the web service host, and a
' Studio station writes split groups to the Myriad database. A StationMecc station also relays
' split status to a connected remote split master.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common.IO
Imports GaldeLio.Common6.Logging
Imports GaldeLio.Common6.Networking.FTP
Imports GaldeLio.Common6.Networking.HTTP
Imports GaldeLio.Encoder
Imports GaldeLio.Encoder.Core
Imports GaldeLio.Encoder.Core.Encoding
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadCore6.Automation
Imports GaldeLio.MyriadCore6.Enums
Imports GaldeLio.MyriadCore6.Exceptions
Imports GaldeLio.MyriadCore6.Splits
Imports GaldeLio.MyriadCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.IO.MCPPlaylistGridData
Imports GaldeLio.MyriadPlayoutCore6.LV2
Imports GaldeLio.MyriadPlayoutCore6.MediaServer
Imports GaldeLio.MyriadPlayoutCore6.Playback
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.Publishing6

''' <summary>
''' Active Station Info - Splits
''' - Split Management
''' </summary>
''' <remarks></remarks>
Partial Public Class ActiveStationInfo

    Implements INotifyPropertyChanged


#Region " Private Methods "

#Region " Event Handlers "

    ''' <summary>
    ''' handles OCP Connection Status Changed Events
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="newStatus"></param>
    ''' <remarks>Update Home Screen</remarks>
    Private Async Sub _OcpSE_ConnectionStatusChangedEvent(sender As MyriadPlayoutCore6.Connections.MyriadConnectionBase, newStatus As MyriadPlayoutCore6.Connections.IMyriadConnection.StatusEnum)

        ' Nothing happens without a hardware manager, so OCP status changes are then not reflected
        ' on any device.
        If Me.HardwareManager Is Nothing = False Then
            ' The manager is cast to HardwareManagerBase to reach its LineAssignments, and only
            ' lines assigned to OCP status are kept.
            Dim OcpLines As List(Of HardwareManagerBase.LineAssignment) = (From l As HardwareManagerBase.LineAssignment In CType(Me.HardwareManager, HardwareManagerBase).LineAssignments
                                                                   Where l.Assignment.AssignmentType = HardwareManagerBase.LineAssignmentTypeEnum.OCPStatus
                                                                   Select l).ToList
            If OcpLines.Count > 0 Then
                ' Two passes cover the two displays a line can be assigned. For example, newStatus
                ' = Disconnected leaves Connected-display lines Disabled and turns
                ' Disconnected-display lines Green. Any other status leaves both sets Disabled.
                Dim TaskConnected As Task = Me.SetOcpHardwareLineStatesAsync(OcpLines, OCPStatus.DisplayEnum.Connected, If(newStatus = MyriadPlayoutCore6.Connections.IMyriadConnection.StatusEnum.Connected, HardwareLineStateEnum.Green, HardwareLineStateEnum.Disabled))
                Dim TaskDisconnected As Task = Me.SetOcpHardwareLineStatesAsync(OcpLines, OCPStatus.DisplayEnum.Disconnected, If(newStatus = MyriadPlayoutCore6.Connections.IMyriadConnection.StatusEnum.Disconnected, HardwareLineStateEnum.Green, HardwareLineStateEnum.Disabled))
                ' Both passes run concurrently. Each pass only writes lines whose Display matches
                ' its own display, so the two never set the same line.
                Await Task.WhenAll(TaskConnected, TaskDisconnected)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends outgoing control command to update button/indicator device
    ''' </summary>
    ''' <param name="lines"></param>
    ''' <param name="display"></param>
    ''' <param name="newState"></param>
    ''' <remarks></remarks>
    Private Async Function SetOcpHardwareLineStatesAsync(lines As List(Of HardwareManagerBase.LineAssignment), display As OCPStatus.DisplayEnum, newState As HardwareLineStateEnum) As Task
        ' Null or empty line lists and a missing hardware manager are ignored without error.
        If lines Is Nothing = False AndAlso lines.Count > 0 AndAlso Me.HardwareManager Is Nothing = False Then
            For Each line As HardwareManagerBase.LineAssignment In lines
                ' Lines whose assignment is not an OCPStatus are skipped rather than raising an
                ' error.
                Dim status As OCPStatus = TryCast(line.Assignment, OCPStatus)

                If status Is Nothing = False Then
                    ' A write is only sent when the cached state differs, which avoids repeating
                    ' hardware commands for lines already in the requested state.
                    If status.Display = display And line.State <> newState Then
                        Await Me.HardwareManager.SetHardwareLineAsync(line.Address, newState, TimeSpan.FromSeconds(1))
                        ' Flash is sent but not cached, so line.State keeps the last steady state.
                        ' A later request for that same steady state is therefore skipped, while
                        ' another Flash request is sent again.
                        If newState <> HardwareLineStateEnum.Flash Then
                            line.State = newState
                        End If
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Handles SplitGroupsInformation events and forwards the information to the WebServiceHost
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Async Sub _SplitManager_SplitGroupsInformation(sender As ISplitManager, e As SplitGroupInfoEventArgs) Handles _SplitManager.SplitGroupsInformation
        ' All three must exist before either branch runs, even though the Studio branch uses only
        ' the database, so the event is dropped otherwise.
        If Me.MyriadDatabase IsNot Nothing AndAlso Me.StationInfo IsNot Nothing AndAlso _WebServiceHost IsNot Nothing Then
            Select Case Me.StationInfo.StationType
                Case StationInfo.StationTypeEnum.StationMecc
                    ' On a StationMecc station, group information is passed to the web service
                    ' host unchanged.
                    _WebServiceHost.SendSplitManagerGroupsInformationNotification(sender, e)
                Case StationInfo.StationTypeEnum.Studio
                    ' On a Studio station, groups are persisted only when the database is the
                    ' concrete MyriadDatabaseCore6.MyriadDatabase type.
                    If TypeOf Me.MyriadDatabase Is MyriadDatabaseCore6.MyriadDatabase Then
                        ' The group enumeration is materialised into a list before the
                        ' asynchronous write.
                        Dim groups As List(Of SplitGroup) = e.GroupInfos.ToList
                        ' AllGroupsIncluded is passed through so the write can tell a full group
                        ' set from a partial one.
                        Await Me.MyriadDatabase.WriteSplitGroupsAsync(Me.StationInfo.StationId, groups, e.AllGroupsIncluded, False)
                    End If
            End Select
        End If
    End Sub


#End Region

#End Region

#Region " Event Handlers "
    ''' <summary>
    ''' Status changes are only acted on for StationMecc stations, and the same three references
    ''' must be present as for group information.
    ''' </summary>
    Private Async Sub _SplitManager_StatusChanged(sender As ISplitManager, status As GaldeLio.MyriadCore6.Connections.SplitStatus) Handles _SplitManager.StatusChanged
        If Me.MyriadDatabase IsNot Nothing AndAlso Me.StationInfo IsNot Nothing AndAlso _WebServiceHost IsNot Nothing Then
            Select Case Me.StationInfo.StationType
                Case StationInfo.StationTypeEnum.StationMecc
                    _WebServiceHost.SendSplitManagerStatus(sender, status)

                    'If the SplitStatus is WaitingForList7Request, then the SplitMECC state was changed from Connected to Initialization. Hence
                    'it now is listening for a connection of a SplitMaster. To enable direct connections, the local SplitMaster needs to close
                    'any existing connection (which might be in an invalid or hanging state) and to immediately start a new connection to
                    'force the remote SplitMECC to send its list7 and a Playout Ready notification.

                    If TypeOf sender Is MyriadPlayoutCore6.Splits.SplitManager Then
                        ' Relaying needs the concrete SplitManager, because the remote split
                        ' master connection is reached through it. Other ISplitManager
                        ' implementations only get the web service notification.
                        Dim manager2 As SplitManager = DirectCast(sender, SplitManager)
                        ' The status is only sent when a remote split master connection is
                        ' reported as connected.
                        If manager2.IsConnectedToRemoteSplitMaster = True Then
                            Await manager2.RemoteSplitMasterConnection.SendSplitStatusAsync(status)
                        End If
                        manager2 = Nothing
                    End If
            End Select
        End If

    End Sub

    ''' <summary>
    ''' handles Myriad Network Connection Status Changed Events
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="newStatus"></param>
    ''' <remarks></remarks>
    Private Async Sub _SplitManager_ConnectionStatusChangedEvent(sender As MyriadPlayoutCore6.Connections.MyriadConnectionBase, newStatus As MyriadPlayoutCore6.Connections.IMyriadConnection.StatusEnum) _
        Handles _SplitManager.ConnectionStatusChangedEvent

        ' This mirrors the OCP handler but selects lines assigned to Myriad network status.
        If Me.HardwareManager Is Nothing = False Then
            Dim NetworkLines As List(Of HardwareManagerBase.LineAssignment) = (From l As HardwareManagerBase.LineAssignment In CType(Me.HardwareManager, HardwareManagerBase).LineAssignments
                                                                       Where l.Assignment.AssignmentType = HardwareManagerBase.LineAssignmentTypeEnum.MyriadNetworkStatus
                                                                       Select l).ToList
            If NetworkLines.Count > 0 Then
                ' The Connected-display lines go Green only on Connected, and the
                ' Disconnected-display lines go Green only on Disconnected. Otherwise each is
                ' Disabled.
                Dim TaskConnected As Task = Me.SetMyriadNetworkHardwareLineStatesAsync(NetworkLines, MyriadNetworkStatus.DisplayEnum.Connected, If(newStatus = MyriadPlayoutCore6.Connections.IMyriadConnection.StatusEnum.Connected, HardwareLineStateEnum.Green, HardwareLineStateEnum.Disabled))
                Dim TaskDisconnected As Task = Me.SetMyriadNetworkHardwareLineStatesAsync(NetworkLines, MyriadNetworkStatus.DisplayEnum.Disconnected, If(newStatus = MyriadPlayoutCore6.Connections.IMyriadConnection.StatusEnum.Disconnected, HardwareLineStateEnum.Green, HardwareLineStateEnum.Disabled))
                ' Both updates are awaited together, so the handler finishes only after each
                ' display's lines have been processed.
                Await Task.WhenAll(TaskConnected, TaskDisconnected)
            End If
        End If
    End Sub
#End Region

End Class
