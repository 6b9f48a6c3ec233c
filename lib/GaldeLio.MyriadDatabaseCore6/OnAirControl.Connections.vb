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

        ''' <summary>This studio's part in the station: unknown, not in control, on air, or on air as the return studio.</summary>
        Public Enum StatusEnum
            Unknown
            NotInControl
            OnAir
            OnAirReturn
        End Enum

        Public Event StatusChangedEvent(sender As OnAirControl, newStatus As StatusEnum)

        Private _Status As StatusEnum
        Public Property Status As StatusEnum
            Get
                Return _Status
            End Get
            Set(value As StatusEnum)
                If _Status <> value Then
                    _Status = value
                    RaiseEvent StatusChangedEvent(Me, value)
                End If
            End Set
        End Property

        Public Event IsControllerChangedEvent(sender As OnAirControl)
        Public Event IsControlRequestedChangedEvent(sender As OnAirControl)

        Private _IsController As Boolean
        ''' <summary>True while this studio puts the station on air.</summary>
        Public Property IsController As Boolean
            Get
                Return _IsController
            End Get
            Set(value As Boolean)
                If _IsController <> value Then
                    _IsController = value
                    RaiseEvent IsControllerChangedEvent(Me)
                End If
            End Set
        End Property

        Private _IsControlRequested As Boolean
        ''' <summary>True while this studio asks to put the station on air.</summary>
        Public Property IsControlRequested As Boolean
            Get
                Return _IsControlRequested
            End Get
            Set(value As Boolean)
                If _IsControlRequested <> value Then
                    _IsControlRequested = value
                    RaiseEvent IsControlRequestedChangedEvent(Me)
                End If
            End Set
        End Property
        ''' <summary>Whether now-playing and show information go out to the outside connections.</summary>
        Public Property IsSendingInformationUpdatesEnabled As Boolean = True
    End Class
End Namespace
