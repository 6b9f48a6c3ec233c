' Finds attached MIDI control surfaces, pairs each one with its output port, and starts or stops
' the handler built for it. ReadDevices scans NAudio input ports and creates an entry and a
' type-specific handler for each X-Touch or nanoKONTROL2 port. It then scans output ports and
' attaches each match to the first entry of the same type that still lacks an output. The result
' is kept in a shared field that ShutDownAsync walks, so ReadDevices must run first.
Imports NAudio
Imports NAudio.Midi
Imports GaldeLio.MyriadPlayoutCore6.PlayoutSettingsCore

Namespace Midi

    Public Class MidiManager

        ''' <summary>
        ''' One detected controller: the input port it was found on, the output port paired with it
        ''' later, and the handler that drives it.
        ''' </summary>
        Public Class SupportedMidiDevice

            Public DeviceType As ConnectionSettings.MidiControllerDeviceTypeEnum

            Public InDeviceIndex As Integer

            Public InDeviceInfo As MidiInCapabilities

            ''' <summary>
            ''' Stays 0 when no output was paired, and 0 is also a real port index, so OutDeviceInfo
            ''' is what tells whether pairing happened.
            ''' </summary>
            Public OutDeviceIndex As Integer

            Public OutDeviceInfo As MidiOutCapabilities

            Public MidiDevice As MidiDeviceBase

        End Class

        Public Structure GetDevicesResult

            Public Devices As List(Of SupportedMidiDevice)

            ''' <summary>
            ''' Must be called before use, because Devices is Nothing on a new structure value.
            ''' </summary>
            Public Sub Init()
                Devices = New List(Of SupportedMidiDevice)
            End Sub

        End Structure

        ''' <summary>
        ''' Holds the last result of ReadDevices; a later call replaces the list that shutdown
        ''' walks.
        ''' </summary>
        Private Shared _Devices As GetDevicesResult

        Public Shared Function ReadDevices() As GetDevicesResult

            Dim result As New GetDevicesResult()

            result.Init()

            ' An exception while enumerating inputs is swallowed, the entries added before it are
            ' kept, and the output scan still runs.
            Try

                For n As Integer = 0 To MidiIn.NumberOfDevices - 1

                    Dim device As MidiInCapabilities = MidiIn.DeviceInfo(n)

                    ' The only branch is Case Else, so every input port goes through the name
                    ' tests whatever its manufacturer.
                    Select Case device.Manufacturer
                        Case Else
                            ' "X-Touch" must begin the product name, while "nanoKONTROL2" may
                            ' appear anywhere in it.
                            If (device.ProductName.StartsWith("X-Touch", StringComparison.InvariantCultureIgnoreCase)) Then
                                result.Devices.Add(New SupportedMidiDevice With {.DeviceType = ConnectionSettings.MidiControllerDeviceTypeEnum.XTouch, .InDeviceInfo = device, .InDeviceIndex = n, .MidiDevice = New XTouchMidiDevice(My.Application.MediaEngine) With {.Name = device.ProductName}})
                            ElseIf (device.ProductName.IndexOf("nanoKONTROL2", StringComparison.InvariantCultureIgnoreCase) >= 0) Then
                                result.Devices.Add(New SupportedMidiDevice With {.DeviceType = ConnectionSettings.MidiControllerDeviceTypeEnum.KorgNanoKontrol2, .InDeviceInfo = device, .InDeviceIndex = n, .MidiDevice = New KorgMidiDevice(My.Application.MediaEngine) With {.Name = device.ProductName}})
                            End If
                    End Select

                Next

            Catch ex As Exception

            End Try

            Try

                For n As Integer = 0 To MidiOut.NumberOfDevices - 1

                    Dim device As MidiOutCapabilities = MidiOut.DeviceInfo(n)

                    Select Case device.Manufacturer
                        ' A Korg output port is matched only against nanoKONTROL2 entries,
                        ' whatever its name.
                        Case Manufacturers.Korg
                            Dim midiDevice As SupportedMidiDevice = result.Devices.Where(
                                Function(d)
                                    ' An entry whose output info still holds the zero manufacturer
                                    ' value is unpaired. Taking the first such entry pairs ports
                                    ' in order: nanoKONTROL2 inputs 0 and 1 with outputs 2 and 3
                                    ' give the pairs 0–2 and 1–3.
                                    Return d.DeviceType = ConnectionSettings.MidiControllerDeviceTypeEnum.KorgNanoKontrol2 AndAlso d.OutDeviceInfo.Manufacturer = CType(0, Manufacturers)
                                End Function).FirstOrDefault

                            ' If no unpaired entry of this type is left, the output port is
                            ' ignored.
                            If midiDevice IsNot Nothing Then
                                midiDevice.OutDeviceIndex = n
                                midiDevice.OutDeviceInfo = device
                            End If
                        Case Else

                            If (device.ProductName.StartsWith("X-Touch", StringComparison.InvariantCultureIgnoreCase)) Then
                                Dim midiDevice As SupportedMidiDevice = result.Devices.Where(
                                Function(d)
                                    Return d.DeviceType = ConnectionSettings.MidiControllerDeviceTypeEnum.XTouch AndAlso d.OutDeviceInfo.Manufacturer = CType(0, Manufacturers)
                                End Function).FirstOrDefault

                                If midiDevice IsNot Nothing Then
                                    midiDevice.OutDeviceIndex = n
                                    midiDevice.OutDeviceInfo = device
                                End If

                            ElseIf (device.ProductName.IndexOf("nanoKONTROL2", StringComparison.InvariantCultureIgnoreCase) >= 0) Then
                                Dim midiDevice As SupportedMidiDevice = result.Devices.Where(
                                Function(d)
                                    Return d.DeviceType = ConnectionSettings.MidiControllerDeviceTypeEnum.KorgNanoKontrol2 AndAlso d.OutDeviceInfo.Manufacturer = CType(0, Manufacturers)
                                End Function).FirstOrDefault

                                If midiDevice IsNot Nothing Then
                                    midiDevice.OutDeviceIndex = n
                                    midiDevice.OutDeviceInfo = device
                                End If
                            End If
                    End Select

                Next

            Catch ex As Exception

            End Try

            ' Stored even after a partial scan, so the shared list always matches the returned
            ' value.
            _Devices = result

            Return result

        End Function

        ''' <summary>
        ''' Starts the device made when it was found; returns False for Nothing, an unknown type or
        ''' any exception.
        ''' </summary>
        Public Async Function StartupAsync(ByVal device As SupportedMidiDevice, ByVal silentMode As Boolean) As Task(Of Boolean)

            Try

                If device Is Nothing Then
                    Return False
                End If

                ' Both known types forward the whole entry to the handler made in ReadDevices, so
                ' that handler can use the paired port indexes.
                Select Case device.DeviceType
                    Case ConnectionSettings.MidiControllerDeviceTypeEnum.KorgNanoKontrol2

                        Return Await device.MidiDevice.StartupAsync(device, silentMode)

                    Case ConnectionSettings.MidiControllerDeviceTypeEnum.XTouch

                        Return Await device.MidiDevice.StartupAsync(device, silentMode)

                    Case Else
                        Return False
                End Select

            Catch ex As NAudio.MmException

                ' NAudio port errors get a different message from other failures, and silentMode
                ' is passed to the reporter in both cases.
                ___BRDebug.ReportError(Global.GaldeLio.MyriadPlayout6.My.Resources.PlayoutStringResources.CreatingInputMidiDeviceHandlerErrorText, ex, silentMode)

                Return False

            Catch ex As Exception

                ___BRDebug.ReportError(Global.GaldeLio.MyriadPlayout6.My.Resources.PlayoutStringResources.CreatingInputMidiDeviceHandlerText, ex, silentMode)

                Return False

            End Try

            Return False

        End Function

        Public Async Function ShutDownAsync() As Task(Of Boolean)

            ' Nothing entries and handlers are skipped, each shutdown is awaited in turn, and the
            ' function returns True regardless.
            For Each device In _Devices.Devices
                If device?.MidiDevice IsNot Nothing Then
                    Await device.MidiDevice.ShutdownAsync()
                End If
            Next

            Return True

        End Function

    End Class


End Namespace
