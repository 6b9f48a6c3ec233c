Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ''' <summary>The hardware lines and devices of the program, and the events their actions raise.</summary>
    Partial Public MustInherit Class HardwareManagerBase
        ''' <summary>What a line or key is assigned to.</summary>
        Public Enum LineAssignmentTypeEnum
            None
            Player
            Recorder
            LogControl
            SegmentEditor
            DashboardView
            QaeControl
            QaeController
            MediaView
            MediaItem
            FromMediaEditor
            Layout
            CommandProcessor
            Other
            Automation
            OnAirControl
            OACControl = OnAirControl
            PreviewControl
            MyriadNetworkControl
            MyriadNetworkStatus
            OCPStatus
            Vox1Control
            Vox2Control
            HardwareLineDisplay
            ConsoleScreen
            GpiStatus
            OnAirMicrowaveStatus
        End Enum

        ''' <summary>A device key's action: Assignment is what it does, IsOn whether it was pressed.</summary>
        Public Class OtherDeviceLineEventArgs
            Inherits EventArgs

            Public Property Device As OtherDeviceBase
            Public Property Assignment As LineAssignmentBase
            Public Property IsOn As Boolean
            Public Property SourceReference As String
        End Class

        Public Event OtherDeviceLineEvent(sender As HardwareManagerBase, e As OtherDeviceLineEventArgs)

        Protected Sub RaiseOtherDeviceLineEvent(e As OtherDeviceLineEventArgs)
            RaiseEvent OtherDeviceLineEvent(Me, e)
        End Sub
    End Class
End Namespace
