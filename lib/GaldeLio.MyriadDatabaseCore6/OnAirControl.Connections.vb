Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class OnAirControl
        ''' <summary>Why a studio gives up control of a station, or an outside connection is released.</summary>
        Public Enum ReleaseReasonEnum
            Manual
            ControlPanel
            MediaAutomation
            StationClosed
            SettingsChanged
            ControllerRelease
            ClientDisconnect
            External
            RemoteCommand
            Offline
            Relinquished
        End Enum

        ''' <summary>True while this studio puts the station on air.</summary>
        Public Property IsController As Boolean
        ''' <summary>Whether now-playing and show information go out to the outside connections.</summary>
        Public Property IsSendingInformationUpdatesEnabled As Boolean = True
    End Class
End Namespace
