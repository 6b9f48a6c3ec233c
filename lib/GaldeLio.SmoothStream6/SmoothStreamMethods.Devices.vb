Imports GaldeLio.Smx6
Imports NAudio.Wave

Namespace GaldeLio.SmoothStream6
    Partial Public Module SmoothStreamMethods
        ''' <summary>The wave number of the output device with that endpoint id; -1 when there is none.</summary>
        Public Function GetSMXRenderDeviceIdFromUid(uid As String) As Integer
            Return If(SmxDeviceEnumerator.RenderDevices.FirstOrDefault(Function(d) d.Uid IsNot Nothing AndAlso d.Uid = uid)?.WaveDeviceId, -1)
        End Function

        ''' <summary>The wave number of the input device with that endpoint id (matched by name); -1 when there is none.</summary>
        Public Function GetWaveInDeviceIdFromCaptureUid(uid As String) As Integer
            Try
                Dim endpoint = New NAudio.CoreAudioApi.MMDeviceEnumerator().EnumerateAudioEndPoints(NAudio.CoreAudioApi.DataFlow.Capture, NAudio.CoreAudioApi.DeviceState.Active).FirstOrDefault(Function(e) e.ID = uid)
                If endpoint Is Nothing Then Return -1
                For waveId = 0 To WaveInEvent.DeviceCount - 1
                    If endpoint.FriendlyName.StartsWith(WaveInEvent.GetCapabilities(waveId).ProductName, StringComparison.OrdinalIgnoreCase) Then Return waveId
                Next
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is TypeInitializationException OrElse TypeOf ex Is Runtime.InteropServices.COMException OrElse TypeOf ex Is EntryPointNotFoundException
            End Try
            Return -1
        End Function
    End Module
End Namespace
