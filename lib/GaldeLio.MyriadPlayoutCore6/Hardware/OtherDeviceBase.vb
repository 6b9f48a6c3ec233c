Imports GaldeLio.HardCoreClient6

Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ''' <summary>
    ''' A control surface added to the HardwareManager (mixer, X-keys, MIDI controller): its key
    ''' actions go out through LineActionEvent, and the statuses it shows come in through
    ''' SetStatusDisplayLine.
    ''' </summary>
    Public MustInherit Class OtherDeviceBase
        ''' <summary>A status shown on a display (DisplayReference) of a device line.</summary>
        Public Class StatusDisplayLine
            Public Sub New(owner As OtherDeviceBase, status As LineAssignmentBase, deviceLine As OtherDeviceLineBase, Optional displayReference As Integer = 0)
                Me.Owner = owner
                Me.Status = status
                Me.DeviceLine = deviceLine
                Me.DisplayReference = displayReference
            End Sub

            Public ReadOnly Property Owner As OtherDeviceBase
            Public ReadOnly Property Status As LineAssignmentBase
            Public ReadOnly Property DeviceLine As OtherDeviceLineBase
            Public ReadOnly Property DisplayReference As Integer

            Public Overrides Function ToString() As String
                Return $"{Status}:{DeviceLine}[{DisplayReference}]"
            End Function
        End Class

        Public Event LineActionEvent(sender As OtherDeviceBase, assignment As LineAssignmentBase, isOn As Boolean, sourceReference As String)

        Public Overridable Property Name As String = ""
        Public Overridable ReadOnly Property ApiName As String
            Get
                Return Me.GetType.Name
            End Get
        End Property

        Public ReadOnly Property StatusDisplayLines As New List(Of StatusDisplayLine)

        ''' <summary>Registers a status the device shows, and shows initialState on it.</summary>
        Public Sub AddStatusDisplayLine(line As StatusDisplayLine, Optional initialState As HardwareLineStateEnum = HardwareLineStateEnum.Off)
            SyncLock StatusDisplayLines
                StatusDisplayLines.Add(line)
            End SyncLock
            If initialState <> HardwareLineStateEnum.Off Then SetStatusDisplayLine(line, initialState, TimeSpan.Zero)
        End Sub

        ''' <summary>Shows the states on the device's status lines whose status is of type T and whose display value is display.</summary>
        Public Sub SetStatusLines(Of T As LineAssignmentBase)(display As Integer, newState As HardwareLineStateEnum, pulseDuration As TimeSpan, Optional reference As Integer? = Nothing)
            Dim lines As List(Of StatusDisplayLine)
            SyncLock StatusDisplayLines
                lines = StatusDisplayLines.Where(Function(l) TypeOf l.Status Is T AndAlso l.Status.Value = display AndAlso (Not reference.HasValue OrElse l.Status.Reference = reference.Value)).ToList
            End SyncLock
            For Each line In lines
                SetStatusDisplayLine(line, newState, pulseDuration)
            Next
        End Sub

        Protected MustOverride Sub SetStatusDisplayLine(line As StatusDisplayLine, newState As HardwareLineStateEnum, pulseDuration As TimeSpan)

        ''' <summary>A key's action fired (isOn: pressed); the HardwareManager hands it on as OtherDeviceLineEvent.</summary>
        Protected Sub TriggerItemEvent(assignment As LineAssignmentBase, isOn As Boolean, sourceReference As String)
            RaiseEvent LineActionEvent(Me, assignment, isOn, sourceReference)
        End Sub
    End Class
End Namespace
