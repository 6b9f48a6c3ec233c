Imports System.Threading

Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ''' <summary>
    ''' What a device key does when pressed and released. A delayed action fires only when the key
    ''' is held for the device's safety delay; DelayTriggerCts cancels the wait on release.
    ''' </summary>
    Public Class OtherDeviceLineActions
        Public Sub New(pressAction As LineAssignmentBase, Optional useDelayedAction As Boolean = False)
            PressActionAssignment = pressAction
            Me.UseDelayedAction = useDelayedAction
        End Sub

        Public Property PressActionAssignment As LineAssignmentBase
        Public Property ReleaseActionAssignment As LineAssignmentBase
        Public Property UseDelayedAction As Boolean
        Public Property PressActionIsActive As Boolean
        Public Property ReleaseActionIsActive As Boolean
        Public Property DelayTriggerCts As CancellationTokenSource

        Public Sub CancelDelayTrigger()
            Dim cts = Interlocked.Exchange(DelayTriggerCts, Nothing)
            If cts IsNot Nothing Then
                cts.Cancel()
                cts.Dispose()
            End If
        End Sub
    End Class

    ''' <summary>A key or lamp of a device; GetState gives the state shown on one of its displays.</summary>
    Public MustInherit Class OtherDeviceLineBase
        Public MustOverride Function GetState(displayReference As Integer) As HardCoreClient6.HardwareLineStateEnum
    End Class
End Namespace
