' Finds attached PIE HID devices, wraps each recognized one in an XKeysDevice, registers the
' wrappers with the HardwareManager and reports the outcome through metrics. StartupAsync
' enumerates, filters, starts each wrapper and only then registers the whole list, while Shutdown
' unregisters and shuts down every wrapper and empties the list. The shared _ShuttingDown flag
' stops a startup that arrives during a shutdown, and RestartManagerAsync calls the two in that
' order so the list is empty before it is rebuilt.
Imports PIEHid32Net
Imports System.ComponentModel
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics

Public Class XKeysManager
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Receives the Startup and RestartManager events and any startup exception.
    ''' </summary>
    Private ReadOnly _MetricsWatcher As New ObjectWatcher(Me)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _IsRunning As Boolean
    Public Property IsRunning As Boolean
        Get
            Return _IsRunning
        End Get
        Private Set(value As Boolean)
            ' Notifies only on a real change, so setting the same value twice raises
            ' PropertyChanged once.
            If _IsRunning.Equals(value) = False Then
                _IsRunning = value
                NotifyPropertyChanged(NameOf(IsRunning))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The safety mode is handed to every XKeysDevice created during startup.
    ''' </summary>
    Public Sub New(dangerMode As PlayoutSettingsCore.ButtonsSafetyModeEnum)
        _DangerButtonsSafetyMode = dangerMode
    End Sub

    Private ReadOnly _DangerButtonsSafetyMode As PlayoutSettingsCore.ButtonsSafetyModeEnum

    Private ReadOnly _XKeyDevices As New List(Of XKeysDevice)
    ''' <summary>
    ''' Returns the live list rather than a copy, so callers see later additions and the Clear in
    ''' Shutdown.
    ''' </summary>
    Friend ReadOnly Property XKeyDevices As List(Of XKeysDevice)
        Get
            Return _XKeyDevices
        End Get
    End Property

    Public Sub Shutdown(hardwareManager As HardwareManager)
        Using _BRDebug.EnterMethod()
            ' Held True for the whole loop so a StartupAsync call made meanwhile returns False
            ' instead of adding devices.
            _ShuttingDown = True
            For Each PIEDevice In _XKeyDevices
                ' With no hardware manager, devices are still shut down, just not unregistered.
                hardwareManager?.RemoveOtherDevice(PIEDevice)
                PIEDevice.Shutdown()
            Next
            ' Cleared after the loop because changing a list inside For Each over it would throw.
            _XKeyDevices.Clear()
            IsRunning = False
            _ShuttingDown = False
        End Using
    End Sub

    Private _ShuttingDown As Boolean

    ''' <summary>
    ''' Returns False when a shutdown is in progress or enumeration throws, and True otherwise, even
    ''' when no device qualifies (IsRunning is then False). The list is not cleared here, so
    ''' Shutdown must run first.
    ''' </summary>
    Public Async Function StartupAsync(hardwareManager As HardwareManager) As Task(Of Boolean)
        Using _BRDebug.EnterMethod()
            'First check if we are processing Shutdown
            If _ShuttingDown Then
                'yup, OK bail out
                _BRDebug.Append("XKeysManager: Shutting down, not starting up, so exiting")
                Return False
            End If

            ' Main Menu:Tools:MenuTimers:XKeysStartup
            Dim _properties As New Dictionary(Of String, String)
            Dim _metrics As New Dictionary(Of String, Double)

            'Next Find the attached Xkeys
            Try
                Dim piDevice() As PIEDevice
                piDevice = PIEDevice.EnumeratePIE()
                ' Seeded before the loop so the metric reads 0 when nothing matches.
                _metrics("devicesCount") = 0

                For Index As Integer = 0 To piDevice.Length - 1
                    If (piDevice(Index).HidUsagePage = 12 And piDevice(Index).WriteLength = 36) Then
                        ' Counted before the PID check, so a skipped PID still counts: two
                        ' matching devices, one with PID 1064, give devicesCount 2 but one
                        ' wrapper.
                        _metrics("devicesCount") += 1

                        Dim displayTextToReadback As String = String.Empty
                        Select Case piDevice(Index).Pid
                            Case 1089
                                displayTextToReadback = "XK-80 (" + piDevice(Index).Pid.ToString + "=PID #1)"
                            Case 1090
                                displayTextToReadback = "XK-80 (" + piDevice(Index).Pid.ToString + "=PID #2)"
                            Case 1091
                                displayTextToReadback = "XK-80 (" + piDevice(Index).Pid.ToString + "=PID #3)"
                            Case 1250
                                displayTextToReadback = "XK-80 (" + piDevice(Index).Pid.ToString + "=PID #4)"
                            Case 1062
                                displayTextToReadback = "XK-12-JS (" + piDevice(Index).Pid.ToString + "=PID #1)"
                            Case 1121
                                displayTextToReadback = "XK-60 (" + piDevice(Index).Pid.ToString + "=PID #1)"
                            Case 1122
                                displayTextToReadback = "XK-60 (" + piDevice(Index).Pid.ToString + "=PID #2)"
                            Case 1123
                                displayTextToReadback = "XK-60 (" + piDevice(Index).Pid.ToString + "=PID #3)"
                            Case 1254
                                displayTextToReadback = "XK-60 (" + piDevice(Index).Pid.ToString + "=PID #4)"
                            ' These PIDs and every unlisted one skip to the next device without
                            ' creating a wrapper.
                            Case 1064, 1192 To 1195, 1221 To 1224
                                Continue For
                            Case Else
                                'ignore
                                Continue For
                        End Select
                        ' Overwritten per device, so only the last recognized device's name
                        ' reaches the Startup event.
                        _properties("deviceName") = displayTextToReadback

                        Dim xkey As New XKeysDevice(_DangerButtonsSafetyMode)

                        ' Each wrapper is awaited in turn, so devices start one after another
                        ' before being added.
                        Dim result = Await xkey.StartupASync(piDevice(Index))

                        _XKeyDevices.Add(xkey)
                    End If
                Next
                IsRunning = _XKeyDevices.Count > 0

                ' Registration waits until every wrapper has started.
                If IsRunning And hardwareManager IsNot Nothing Then
                    For Each device In Me.XKeyDevices
                        hardwareManager.AddOtherDevice(device)
                    Next
                End If

                _MetricsWatcher.TrackEvent("Startup", _properties, _metrics)

                Return True
            Catch ex As Exception
                _properties("result") = "failedToEnumerate"
                _properties("exception") = ex.Message
                _MetricsWatcher.TrackEvent("Startup", _properties, _metrics)
                _MetricsWatcher.TrackException(ex, "XKeys Startup", _properties, _metrics)

                _BRDebug.ReportError("enumerating the list of Pie Devices", ex, False)
                Return False
            End Try
        End Using

    End Function

    Public Async Function RestartManagerAsync(hardwareManager As HardwareManager) As Task(Of Boolean)
        ' Shutdown runs first so StartupAsync rebuilds the list from empty.
        _MetricsWatcher.TrackEvent("RestartManager")
        Shutdown(hardwareManager)
        Return Await StartupAsync(hardwareManager)
    End Function

End Class
