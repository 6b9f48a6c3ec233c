' Handles the station's hardware control lines in both directions. One method pushes a new state
' to status lines whose on-air display matches, both cached hardware-manager lines and other
' device lines. The other receives a line change, branches on the assignment type, and turns it
' into on-air control changes, split-break notifications, log, dashboard, preview or audio engine
' actions. Both depend on instance state (the hardware manager, `_OnAir`, `_Qae`, `_SplitManager`)
' and skip their work when the object they need is Nothing. Several UI actions run through
' `DispatchService`.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Annotations
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore6.EventClasses
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.Web
Imports System.ComponentModel
Imports Telerik.Windows.Controls

Partial Public Class ActiveStationInfo
    Implements INotifyPropertyChanged

#Region "Private Methods"

    ''' <summary>
    ''' Sets lines only where the assignment is an `OACStatus` whose `Display` equals the given
    ''' display and whose current state differs from `newState`. Hardware-manager lines are awaited
    ''' one by one. Other device lines are set synchronously. Every call passes a one-second
    ''' `TimeSpan`.
    ''' </summary>
    Private Async Function SetOnAirHardwareLineStatesAsync(ByVal lines As List(Of HardwareManagerBase.LineAssignment),
                                                       ByVal otherLines As List(Of OtherDeviceBase.StatusDisplayLine),
                                                       ByVal display As OACStatus.DisplayEnum, ByVal newState As HardwareLineStateEnum) As Task
        ' The property is read once into a local so the check and the later calls use the same
        ' instance. With no hardware manager, neither list is processed, not even `otherLines`.
        Dim hwMgr = Me.HardwareManager
        If hwMgr Is Nothing Then
            Exit Function
        End If
        If HasItems(lines) Then
            For Each ln In lines
                ' Null entries and entries without an assignment are skipped, as are assignments
                ' of any type other than `OACStatus`.
                If ln?.Assignment Is Nothing Then
                    Continue For
                End If
                Dim os As OACStatus = TryCast(ln.Assignment, OACStatus)
                If os Is Nothing Then
                    Continue For
                End If
                ' Comparing against the cached `ln.State` stops a state the line already holds
                ' from being sent again. For example, with `State` On and `newState` On, nothing
                ' is sent.
                If os.Display = display And ln.State <> newState Then
                    Await hwMgr.SetHardwareLineAsync(ln.Address, newState, TimeSpan.FromSeconds(1))
                    ' Only set when we goto BLINK but we do not got flashing -- we go on or off
                    ' then cache will refresh the other programs (on simple web), the outputs don't necessarily match these states
                    If (newState <> HardwareLineStateEnum.Flash) Then
                        ' For Flash the cache keeps its old value. With `State` Off, a Flash
                        ' request is sent and `State` stays Off, so the next Flash request differs
                        ' again and is sent again.
                        ln.State = newState
                    End If
                End If
            Next
        End If
        If HasItems(otherLines) Then
            For Each ln In otherLines
                Dim os As OACStatus = TryCast(ln.Assignment, OACStatus)
                If os Is Nothing Then
                    Continue For
                End If
                ' Unlike the first loop, the current state is read from the device through
                ' `GetState` with the line's display reference, not from a cached field.
                If os.Display = display And ln.DeviceLine.GetState(ln.DisplayReference) <> newState Then
                    ' An exception from one device is swallowed, so the remaining lines are still
                    ' processed.
                    Try
                        ln.SetState(newState, TimeSpan.FromSeconds(1))
                    Catch ex As Exception

                    End Try
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Fires when a HWLineChangeEvent comes in on a line attached to an assignment of this instance
    ''' </summary>
    ''' <param name="assignment"></param>
    ''' <param name="isOn"></param>
    Private Async Sub ProcessHwLineEvent(ByVal assignment As LineAssignmentBase, ByVal isOn As Boolean)
        ' Off events only pass when the assignment has a clear action. This is what lets the
        ' latching actions below react to `isOn` being False.
        If isOn = False AndAlso assignment.HasClearAction = False Then
            Return  'only interested in going on
        End If
        ' Each branch casts the assignment to the concrete class its type implies. If the type
        ' value and the class disagree, `DirectCast` throws `InvalidCastException`.
        Select Case assignment.AssignmentType
            Case HardwareManagerBase.LineAssignmentTypeEnum.OnAirControl
                If Me._OnAir Is Nothing Then
                    Exit Select
                End If
                Dim control_ As OACControl = DirectCast(assignment, OACControl)
                Select Case control_.Action
                    Case OACControl.ActionEnum.RequestControl
                        Me._MetricsWatcher.TrackEvent("OACControl.RequestControl")
                        ' A request is only made when this instance is not already controller, so
                        ' repeated presses send no duplicate requests.
                        If Me._OnAir.IsController = False Then
                            Me._OnAir.RequestOnAirControl(OnAirControl.RequestReasonEnum.ControlPanel, False)
                        End If
                    Case OACControl.ActionEnum.ReleaseControl
                        Me._MetricsWatcher.TrackEvent("OACControl.ReleaseControl")
                        ' A release is only made when some control is held, i.e. the status is
                        ' anything other than `NotInControl`.
                        If Me._OnAir.Status <> OnAirControl.StatusEnum.NotInControl Then
                            Me._OnAir.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.ControlPanel, False)
                        End If
                    Case OACControl.ActionEnum.LatchingRequestReleaseControl
                        ' The metric records the status before the change. Line on requests
                        ' control when none is held, and line off releases it when any is held.
                        Me._MetricsWatcher.TrackEvent("OACControl.LatchingRequestReleaseControl", Metrics.GetPropertiesFromPairsArray({"currentStatus", Me._OnAir.Status.ToString}), Nothing)
                        If isOn = True Then
                            If Me._OnAir.Status = OnAirControl.StatusEnum.NotInControl Then
                                Me._OnAir.RequestOnAirControl(OnAirControl.RequestReasonEnum.ControlPanel, False)
                            End If
                        Else
                            If Me._OnAir.Status <> OnAirControl.StatusEnum.NotInControl Then
                                Me._OnAir.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.ControlPanel, False)
                            End If
                        End If
                    Case OACControl.ActionEnum.EnableNowPlaying
                        Me._MetricsWatcher.TrackEvent("OACControl.EnableNowPlaying")
                        Me._OnAir.IsSendingInformationUpdatesEnabled = True
                    Case OACControl.ActionEnum.DisableNowPlaying
                        Me._MetricsWatcher.TrackEvent("OACControl.DisableNowPlaying")
                        Me._OnAir.IsSendingInformationUpdatesEnabled = False
                    Case OACControl.ActionEnum.LatchingEnableNowPlaying
                        Me._MetricsWatcher.TrackEvent("OACControl.LatchingEnableNowPlaying", Metrics.GetPropertiesFromPairsArray({"currentStatus", Me._OnAir.IsSendingInformationUpdatesEnabled.ToString}), Nothing)
                        ' The latching variant copies the line state directly, so on enables
                        ' information updates and off disables them.
                        Me._OnAir.IsSendingInformationUpdatesEnabled = isOn
                End Select
            Case HardwareManagerBase.LineAssignmentTypeEnum.MyriadNetworkControl
                If Me._Qae Is Nothing Then
                    Exit Select
                End If
                ' Only the first active item is examined. Notifications are raised only while that
                ' item is a split break, carrying its log item's UTC reference time. If
                ' `_SplitManager` is Nothing, nothing is raised.
                Dim item As QaeBaseItem = Me._Qae.ActiveItems.QaeItems.FirstOrDefault
                If item IsNot Nothing AndAlso item.QaeType = QaeTypeEnum.SplitBreak Then
                    Dim control_ As MyriadNetworkControl = DirectCast(assignment, MyriadNetworkControl)
                    Select Case control_.Action
                        Case MyriadNetworkControl.ActionEnum.OutgoingBreakEnd
                            Me._SplitManager?.TriggerSplitBreakNotificationEvent(New SplitBreakNotificationEventArgs(ISplitManager.NotificationTypeEnum.OutgoingBreakEnd, item.LogItem.ReferenceDateTimeUtc))
                        Case MyriadNetworkControl.ActionEnum.OutgoingBreakStart
                            Me._SplitManager?.TriggerSplitBreakNotificationEvent(New SplitBreakNotificationEventArgs(ISplitManager.NotificationTypeEnum.OutgoingBreakStart, item.LogItem.ReferenceDateTimeUtc))
                    End Select
                End If
            Case HardwareManagerBase.LineAssignmentTypeEnum.LogControl
                If Me.Qae Is Nothing Then
                    Exit Select
                End If
                Dim qae As QnxtAudioEngine = Me.Qae
                ' The first log view tile may be Nothing, so each action checks it before
                ' executing a command.
                Dim logView As LogView = DirectCast(My.MyWpfExtension.Application.GetFirstViewTileOfType(Of LogView)(), LogView)
                Select Case DirectCast(assignment, LogControl).Action
                    Case LogControl.ActionEnum.JumpToNow
                        If logView IsNot Nothing Then
                            logView.JumpToNowCommand.Execute(DelegateCommandCallerTypeEnum.HardwareEvent)
                        End If

                    Case LogControl.ActionEnum.SoftDeleteRestoreItem
                        If logView IsNot Nothing Then
                            ' Soft-deletes or restores whichever item is currently highlighted in
                            ' the visible log items.
                            logView.SoftDeleteRestoreItemCommand.Execute(logView.VisibleLogViewItems.HighlitItem)
                        End If

                End Select
            Case HardwareManagerBase.LineAssignmentTypeEnum.DashboardView
                If Me.Qae Is Nothing Then
                    Exit Select
                End If
                Dim ctrl As DashboardControl = DirectCast(assignment, DashboardControl)
                Dim view As DashboardView
                ' -1 is passed when no station is selected. For example, with `UseStationId` True
                ' and `StationId` 3, the first dashboard tile for station 3 is looked up.
                Dim stationIdArg As Integer = If(ctrl.UseStationId = True, ctrl.StationId, -1)
                view = DirectCast(My.MyWpfExtension.Application.GetFirstViewTileOfType(Of DashboardView)(stationIdArg), DashboardView)
                If view IsNot Nothing Then
                    Select Case ctrl.Action
                        Case DashboardControl.ActionEnum.ClearException
                            Try
                                ' `ItemNumber` is 1-based, so item 1 reads index 0. An
                                ' out-of-range number throws, and the empty `Catch` below swallows
                                ' it. The command itself runs on the dispatcher.
                                Dim vm As QaeLogItemViewModel = view.ViewModel.ActiveItemsViewModels(ctrl.ItemNumber - 1)
                                DispatchService.Invoke(Sub() vm?.ClearExceptionCommand.Execute())
                            Catch ex As Exception

                            End Try
                    End Select
                End If
            Case HardwareManagerBase.LineAssignmentTypeEnum.SegmentEditor
                If Me.Qae Is Nothing Then
                    Exit Select
                End If
                Dim qae As QnxtAudioEngine = Me.Qae
                Dim segEditorView As SegueEditorView = DirectCast(My.MyWpfExtension.Application.GetFirstViewTileOfType(Of SegueEditorView)(), SegueEditorView)
                Dim logView As LogView = DirectCast(My.MyWpfExtension.Application.GetFirstViewTileOfType(Of LogView)(), LogView)
                Select Case DirectCast(assignment, SegEditorControl).Action
                    Case SegEditorControl.ActionEnum.FadeNow
                        If logView IsNot Nothing Then
                            ' `FadeNow` runs the log view's jump-to-now command, queued on the
                            ' dispatcher without waiting for it.
                            DispatchService.InvokeAsync(Sub() logView.JumpToNowCommand.Execute(DelegateCommandCallerTypeEnum.HardwareEvent))
                        End If

                    Case SegEditorControl.ActionEnum.AudioSourceRelease
                        If logView IsNot Nothing Then
                            DispatchService.InvokeAsync(Sub() logView.SoftDeleteRestoreItemCommand.Execute(logView.VisibleLogViewItems.HighlitItem))
                        End If

                End Select
            Case HardwareManagerBase.LineAssignmentTypeEnum.PreviewControl
                Dim previewView As MediaPreviewView = DirectCast(My.MyWpfExtension.Application.GetFirstViewTileOfType(Of MediaPreviewView)(), MediaPreviewView)
                Select Case DirectCast(assignment, MediaPreviewControl).Action
                    Case MediaPreviewControl.ActionEnum.PreviewCurrent
                        ' The preview toggles are queued on the dispatcher and not waited for.
                        DispatchService.InvokeAsync(Sub() Me.TogglePreviewWindow())

                    Case MediaPreviewControl.ActionEnum.PreviewInput
                        DispatchService.InvokeAsync(Sub() Me.TogglePreviewInput())

                End Select
            Case HardwareManagerBase.LineAssignmentTypeEnum.QaeControl
                If Me.Qae Is Nothing Then
                    Exit Select
                End If
                Dim qae As QnxtAudioEngine = Me.Qae
                ' `item` may be Nothing when nothing is active. It is passed as-is to the
                ' commands, and only `TogglePlayPause` checks it.
                Dim item As QaeBaseItem = qae.ActiveItems.QaeItems.FirstOrDefault
                Select Case DirectCast(assignment, QaeControl).Action
                    Case QaeControl.ActionEnum.Go
                        ' The Go press is awaited, so this handler resumes only after the audio
                        ' engine finishes the call.
                        Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.HardwareEvent)

                    Case QaeControl.ActionEnum.StartNow
                        qae.DumpItemCommand.Execute(item)

                    Case QaeControl.ActionEnum.Dub
                        qae.ToggleItemChainTypeCommand.Execute(item)

                    Case QaeControl.ActionEnum.TogglePlayPause
                        If item IsNot Nothing AndAlso item.IsPausable = True Then
                            item.TogglePlayPause()
                        End If

                    Case QaeControl.ActionEnum.ToggleAuto
                        qae.ToggleModeAsync()

                    Case QaeControl.ActionEnum.EnableAuto
                        qae.ChangeModeCommand.Execute(QaeModeEnum.Auto)

                    Case QaeControl.ActionEnum.DisableAuto
                        qae.ChangeModeCommand.Execute(QaeModeEnum.Standby)

                    Case QaeControl.ActionEnum.EnableFreeze
                        ' `EnableFreeze` goes through standby with the controller-freeze reason,
                        ' while `ToggleFreeze` requests `Frozen` mode through the mode command.
                        qae.ChangeToStandbyMode(IQae.ChangeModeReasonEnum.ControllerFreeze, True)

                    Case QaeControl.ActionEnum.ToggleFreeze
                        qae.ChangeModeCommand.Execute(QaeModeEnum.Frozen)

                End Select
            ' No action is taken in this handler for these assignment types, for `None`, or for
            ' any other value.
            Case HardwareManagerBase.LineAssignmentTypeEnum.Vox1Control
            Case HardwareManagerBase.LineAssignmentTypeEnum.Vox2Control

            Case HardwareManagerBase.LineAssignmentTypeEnum.HardwareLineDisplay
            Case HardwareManagerBase.LineAssignmentTypeEnum.ConsoleScreen
            Case HardwareManagerBase.LineAssignmentTypeEnum.GpiStatus
            Case HardwareManagerBase.LineAssignmentTypeEnum.OnAirMicrowaveStatus

            Case HardwareManagerBase.LineAssignmentTypeEnum.None
            Case Else
        End Select
    End Sub
#End Region

End Class
