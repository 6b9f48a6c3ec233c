Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadDatabaseCore6.Notifications

Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    Partial Public Class HardwareManagerBase
        ''' <summary>What a hardware line is assigned to, and the state it was last seen in.</summary>
        Public Class LineAssignment
            ''' <summary>
            ''' Starts as 0,0, an address that LineAddress.IsEmpty reports and GetDevice rejects.
            ''' </summary>
            Public Property Address As New LineAddress
            Public Property Assignment As LineAssignmentBase
            ''' <summary>
            ''' Updated from device events in Connection_LineStateChanged and by
            ''' SetHardwareStatusLines, so it holds the last state seen or sent.
            ''' </summary>
            Public Property State As HardwareLineStateEnum
        End Class

        ''' <summary>A hardware server's device the profile connects to.</summary>
        Public Class DeviceConnectionSettings
            Public Property ServerAddress As String = ""
            Public Property DeviceReference As Integer
        End Class

        ''' <summary>
        ''' Pairs stored settings with the live server connection that StartHardwareManagerAsync
        ''' creates for them.
        ''' </summary>
        Public Class DeviceConnectionInfo
            Public Property DeviceConnection As DeviceConnectionSettings
            Public Property ServerConnection As HardwareServerConnection

            ''' <summary>
            ''' Reads through DeviceConnection, so that must be set before this is used.
            ''' </summary>
            Public ReadOnly Property DeviceReference As Integer
                Get
                    Return DeviceConnection.DeviceReference
                End Get
            End Property
        End Class

        ''' <summary>
        ''' The property is read-only but the list is not: StartHardwareManagerAsync fills it and
        ''' StopHardwareManager clears it.
        ''' </summary>
        Public ReadOnly Property LineAssignments As New List(Of LineAssignment)
        ''' <summary>The connected devices; a LineAddress's DeviceConnectionIndex counts them from 1.</summary>
        Public ReadOnly Property DeviceConnections As New List(Of DeviceConnectionInfo)
    End Class

    Partial Public Class HardwareManager
        ''' <summary>A hardware line with an assignment changed state.</summary>
        Public Event LineEvent(sender As HardwareManager, lineAssignment As LineAssignment, e As HardwareEvent)

        Public Property NotificationManager As NotificationManager
        ''' <summary>
        ''' Set only through its backing field, True after a start and False after a stop.
        ''' </summary>
        Public ReadOnly Property IsRunning As Boolean

        ''' <summary>Connects to the profile's hardware devices (by index) and takes its line assignments.</summary>
        Public Function StartHardwareManagerAsync(deviceConnections As IDictionary(Of Integer, DeviceConnectionInfo), lineAssignments As IEnumerable(Of LineAssignment), instanceDescription As String, silentMode As Boolean) As Task(Of Boolean)
            ' Stopping first drops the old handlers, devices and lines, so a restart neither
            ' doubles them nor keeps stale ones.
            StopHardwareManager()
            ' Ordered by key, and the position counts, not the key: keys 3 and 7 become device
            ' indices 1 and 2. A Nothing dictionary starts no devices.
            For Each pair In If(deviceConnections, New Dictionary(Of Integer, DeviceConnectionInfo)).OrderBy(Function(p) p.Key)
                ' A new connection per entry, even where two entries share a server address.
                Dim connection As New HardwareServerConnection(pair.Value.DeviceConnection.ServerAddress)
                AddHandler connection.LineStateChanged, AddressOf Connection_LineStateChanged
                Me.DeviceConnections.Add(New DeviceConnectionInfo With {.DeviceConnection = pair.Value.DeviceConnection, .ServerConnection = connection})
            Next
            ' Nothing means no lines; the assignments are added by reference, not copied.
            If lineAssignments IsNot Nothing Then Me.LineAssignments.AddRange(lineAssignments)
            Append($"Hardware manager started for {instanceDescription}: {Me.DeviceConnections.Count} devices, {Me.LineAssignments.Count} lines")
            _IsRunning = True
            ' Nothing here is awaited, so the task is already complete and its result is always
            ' True.
            Return Task.FromResult(True)
        End Function

        ''' <summary>
        ''' Leaves the other devices in place; RemoveAllConnections removes those as well.
        ''' </summary>
        Public Sub StopHardwareManager()
            For Each device In DeviceConnections
                RemoveHandler device.ServerConnection.LineStateChanged, AddressOf Connection_LineStateChanged
            Next
            DeviceConnections.Clear()
            LineAssignments.Clear()
            _IsRunning = False
        End Sub

        ''' <summary>Stops the hardware devices and lets go of the other devices.</summary>
        Public Sub RemoveAllConnections()
            StopHardwareManager()
            ' OtherDevices returns a copy taken under its lock, so RemoveOtherDevice can change
            ' the list inside this loop.
            For Each device In OtherDevices
                RemoveOtherDevice(device)
            Next
        End Sub

        Private Function GetDevice(address As LineAddress) As DeviceConnectionInfo
            ' Turns the 1-based index into a list position: with one device, index 1 gives
            ' DeviceConnections(0) and index 2 gives Nothing, as does an unset or negative index.
            If address Is Nothing OrElse Not address.HasValidLineSettings OrElse address.DeviceConnectionIndex > DeviceConnections.Count Then Return Nothing
            Return DeviceConnections(address.DeviceConnectionIndex - 1)
        End Function

        Public Async Function GetHardwareLineStateAsync(address As LineAddress) As Task(Of HardwareLineStateEnum)
            Dim device = GetDevice(address)
            ' Lines with no device read as Unknown instead of failing.
            If device Is Nothing Then Return HardwareLineStateEnum.Unknown
            Return Await device.ServerConnection.GetLineStateAsync(device.DeviceReference, address.LineIndex)
        End Function

        Public Async Function SetHardwareLineAsync(address As LineAddress, newState As HardwareLineStateEnum, pulseDuration As TimeSpan) As Task(Of Boolean)
            Dim device = GetDevice(address)
            If device Is Nothing Then Return False
            ' True only when the server answers Success; a missing device gives False without a
            ' call.
            Return Await device.ServerConnection.SetHardwareLineAsync(device.DeviceReference, address.LineIndex, newState, pulseDuration) = HardwareReturnCodeEnum.Success
        End Function

        Public Shared Function GetCopyOfLineAssignment(line As LineAssignment) As LineAssignment
            ' The address is new, so editing the copy's address leaves the original alone, but
            ' both copies share the same Assignment object.
            Return New LineAssignment With {.Address = New LineAddress(line.Address.DeviceConnectionIndex, line.Address.LineIndex), .Assignment = line.Assignment, .State = line.State}
        End Function

        Public Sub SendMetricsStatistics(properties As Dictionary(Of String, String))
            Append($"Metrics HardwareManager devices={DeviceConnections.Count} lines={LineAssignments.Count} otherDevices={OtherDevices.Count}", DebugMode.Trace)
        End Sub

        Private Sub Connection_LineStateChanged(sender As HardwareServerConnection, e As HardwareEvent)
            ' Finds the device by both connection and device reference, then adds 1 to match
            ' LineAddress counting; an unknown sender gives 0, the unset index.
            Dim deviceIndex = DeviceConnections.FindIndex(Function(d) d.ServerConnection Is sender AndAlso d.DeviceReference = e.DeviceReference) + 1
            ' A snapshot of matching lines, so handlers of LineEvent can change LineAssignments;
            ' several assignments on one line each get updated and raised.
            For Each line In LineAssignments.Where(Function(l) l.Address.DeviceConnectionIndex = deviceIndex AndAlso l.Address.LineIndex = e.LineIndex).ToList
                ' The state is recorded before the status check, so status lines also track what
                ' the device reports.
                line.State = e.State
                ' A status line (StatusAssignments.vb) is one the program sets; its change is no key press.
                If line.Assignment.GetType.Name.EndsWith("Status") Then Continue For
                RaiseEvent LineEvent(Me, line, e)
            Next
        End Sub
    End Class
End Namespace
