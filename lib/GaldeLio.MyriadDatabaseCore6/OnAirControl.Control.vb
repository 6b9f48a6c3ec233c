Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class OnAirControl
        ''' <summary>Why a studio asks to put a station on air.</summary>
        Public Enum RequestReasonEnum
            Manual
            Startup
            ControlPanel
            ControllerRequest
            MediaAutomation
            RemoteCommand
            External
        End Enum

        ''' <summary>Whether the studio in control keeps it when another studio asks for it.</summary>
        Public Enum LockLevelEnum
            None
            Locked
        End Enum

        ''' <summary>The studio that puts a station on air, as the database keeps it (location 0: none).</summary>
        Public Class OnAirControllerInformation
            Public Property StationId As Integer
            Public Property OnAirControllerLocationId As Integer
            Public Property LocationNetworkName As String = ""
            Public Property OnAirControllerQaeMode As DbCoreShared.QaeModeEnum
            Public Property LockLevel As LockLevelEnum
        End Class

        Private ReadOnly _Database As MyriadDatabase
        Private _NotificationsTimer As Threading.Timer

        Sub New(database As MyriadDatabase, stationId As Integer)
            _Database = database
            Me.StationId = stationId
        End Sub

        Public ReadOnly Property StationId As Integer
        ''' <summary>This studio's location.</summary>
        Public Property LocationId As Integer
        Public Property LockLevel As LockLevelEnum
        Public Property ControlMode As ControlModeEnum
        ''' <summary>The mode of this studio's audio engine, registered with the control.</summary>
        Public Property CurrentQaeMode As DbCoreShared.QaeModeEnum
        ''' <summary>The controller as last read or registered; Nothing before.</summary>
        Public Property CurrentController As OnAirControllerInformation

        ''' <summary>Reads the station's controller; this studio is in control when the record names its location.</summary>
        Public Function ReadCurrentController(silentMode As Boolean) As OnAirControllerInformation
            Dim info = _Database?.ReadOnAirController(StationId, silentMode)
            If info Is Nothing Then Return Nothing
            CurrentController = info
            SetIsController(info.OnAirControllerLocationId <> 0 AndAlso info.OnAirControllerLocationId = LocationId)
            Return info
        End Function

        Private Sub SetIsController(value As Boolean)
            IsController = value
            Status = If(value, StatusEnum.OnAir, StatusEnum.NotInControl)
        End Sub

        ''' <summary>Registers this studio as the station's controller; False while another studio holds it locked, or the database can't be written.</summary>
        Public Function RequestOnAirControl(reason As RequestReasonEnum, silentMode As Boolean) As Boolean
            IsControlRequested = True
            Dim current = ReadCurrentController(silentMode)
            If current IsNot Nothing AndAlso current.OnAirControllerLocationId <> 0 AndAlso current.OnAirControllerLocationId <> LocationId AndAlso current.LockLevel <> LockLevelEnum.None Then Return False
            Dim info As New OnAirControllerInformation With {.StationId = StationId, .OnAirControllerLocationId = LocationId, .LocationNetworkName = Environment.MachineName, .OnAirControllerQaeMode = CurrentQaeMode, .LockLevel = LockLevel}
            If _Database Is Nothing OrElse Not _Database.WriteOnAirController(info, silentMode) Then Return False
            CurrentController = info
            SetIsController(True)
            Return True
        End Function

        ''' <summary>Gives up the request and, where this studio is in control, the control.</summary>
        Public Sub ReleaseOnAirControl(reason As ReleaseReasonEnum, silentMode As Boolean)
            IsControlRequested = False
            If Not IsController Then Return
            _Database?.DeleteOnAirController(StationId, LocationId, silentMode)
            CurrentController = Nothing
            SetIsController(False)
        End Sub

        ''' <summary>Writes this studio's registration again, with its current audio engine mode.</summary>
        Public Sub RenewRegistration()
            If Not IsController OrElse _Database Is Nothing Then Return
            Dim info As New OnAirControllerInformation With {.StationId = StationId, .OnAirControllerLocationId = LocationId, .LocationNetworkName = Environment.MachineName, .OnAirControllerQaeMode = CurrentQaeMode, .LockLevel = LockLevel}
            If _Database.WriteOnAirController(info, True) Then CurrentController = info
        End Sub

        ''' <summary>Follows the controller that other studios register, by reading it from the database.</summary>
        Public Sub RequestDatabaseNotifications()
            DatabaseNotificationsEnabled = True
        End Sub

        Public Property DatabaseNotificationsEnabled As Boolean
            Get
                Return _NotificationsTimer IsNot Nothing
            End Get
            Set(value As Boolean)
                If value = DatabaseNotificationsEnabled Then Return
                If value Then
                    _NotificationsTimer = New Threading.Timer(Sub() ReadCurrentController(True), Nothing, TimeSpan.FromSeconds(5), TimeSpan.FromSeconds(5))
                Else
                    _NotificationsTimer.Dispose()
                    _NotificationsTimer = Nothing
                End If
            End Set
        End Property
    End Class
End Namespace
